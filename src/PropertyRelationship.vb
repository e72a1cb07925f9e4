' Models a link from one class property to a property of another entity class. Setting Target
' first checks it against the relationships declared between the two classes' templates, which
' also records the relationship kind, and then links or unlinks the pair. Grid styling flags
' entity-typed properties that still lack a target. ToString and Summary build a name from the
' class and property names.
Imports Dordania.TrueView.Domain
Imports Dordania.TrueView.Domain.Relationships
Imports Dordania.TrueView.Domain.Templates
Imports Dordania.TrueView.Domain.Attributes
Imports System.Text

<Serializable(), EntityClass(IsCreatable:=False)> _
Public Class PropertyRelationship
    Inherits TransientEntity
    Implements UI.IStylable

#Region " Local variables and Enums "

    ''' <summary>
    ''' Property the relationship starts from. It is set by the constructor and dereferenced without
    ''' null checks by styling, validation and ToString.
    ''' </summary>
    Private m_source As ClassProperty
    ''' <summary>
    ''' Property at the other end. It is Nothing while the source is not yet related, which is the
    ''' case ApplyStyle highlights.
    ''' </summary>
    Private m_target As ClassProperty
    Private m_relationshipType As RelationshipType
    Private m_isInverseEnd As Boolean

    Enum RelationshipType
        OneToOne
        OneToMany
        ManyToOne
        ManyToMany
    End Enum

#End Region

#Region " Control the style in the Relationship grid"

    Public Sub ApplyStyle(ByVal entityStyle As Dordania.TrueView.UI.IStyleArgs) Implements Dordania.TrueView.UI.IStylable.ApplyStyle
        'Here we highlight the rows that corresponds to Entity or EntityList classes and haven't yet been related 
        If (m_source.Template.IsEntity Or m_source.Template.IsEntityList) And m_target Is Nothing Then
            ' A property named AccessDetails is exempt from the highlight even when it has no
            ' target.
            If m_source.Name = "AccessDetails" Then
                Return
            End If
            entityStyle.BackColor = Color.MistyRose
            entityStyle.ToolTipText = "This property doesn't have a relationship with any other Entity class"
        End If
    End Sub

    ''' <summary>
    ''' The per-member overload applies no styling.
    ''' </summary>
    Public Sub ApplyStyle(ByVal memberName As String, ByVal memberStyle As Dordania.TrueView.UI.IStyleArgs) Implements Dordania.TrueView.UI.IStylable.ApplyStyle

    End Sub

#End Region

#Region " Constructor "

    Friend Sub New(ByVal source As ClassProperty)
        m_source = source
    End Sub

#End Region

#Region " Properties "

    Friend ReadOnly Property Source() As ClassProperty
        Get
            Return m_source
        End Get
    End Property

    Public Property Type() As RelationshipType
        Get
            Return m_relationshipType
        End Get
        Friend Set(ByVal value As RelationshipType)
            m_relationshipType = value
        End Set
    End Property

    Public Property Target() As ClassProperty
        Get
            Return m_target
        End Get
        Set(ByVal value As ClassProperty)
            'Validate the relationship first
            If Not ValidateTarget(value) Then
                Return
            End If

            If value IsNot Nothing Then
                'When we set the target, we need to establish an association
                'between the PropertyRelationship and this relationship
                Link(Me).With(value)
            Else
                ' Clearing passes the current m_target as the other end of the unlink.
                Unlink(Me).From(m_target)
            End If
        End Set
    End Property

    Private Function ValidateTarget(ByVal newTarget As ClassProperty) As Boolean

        ' Nothing is always accepted so that the target can be cleared.
        If newTarget Is Nothing Then
            Return True
        End If

        Dim r As Relationship

        'Validates if there is really a relationship between both classes of the properties
        If Not m_source.ParentClass.Template.HasRelationshipWith(newTarget.ParentClass.Template) Then
            Return False
        End If

        'Get the relationship between both classes of the properties and gets the type (One to Many, Many to Many, etc)
        r = m_source.ParentClass.Template.Relationships.GetRelationship(m_source.ParentClass.Template, m_source.Template)
        If r Is Nothing Then
            Return False
        End If

        ' Each case compares exact runtime types, so a subclass of these relationship types
        ' matches none, keeps the previous type and still returns True.
        Select Case True
            Case r.GetType() Is GetType(OneToOne)
                m_relationshipType = RelationshipType.OneToOne
            Case r.GetType() Is GetType(OneToMany)
                m_relationshipType = RelationshipType.OneToMany
            Case r.GetType() Is GetType(ManyToOne)
                m_relationshipType = RelationshipType.ManyToOne
            Case r.GetType() Is GetType(ManyToMany)
                m_relationshipType = RelationshipType.ManyToMany
        End Select
        Return True
    End Function

#End Region

#Region " Customised string representations "

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return ToString()
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim s As New StringBuilder

        ' Counts the relationships declared from the source class to the target class to decide
        ' the form of the name.
        If m_target IsNot Nothing Then
            Dim num As Integer = 0

            For Each r As Relationship In m_source.ParentClass.Template.Relationships
                If r.SourceClass Is m_source.ParentClass.Template And r.TargetClass Is m_target.ParentClass.Template Then
                    num += 1
                End If
            Next r

            ' A count of zero, like a count of two or more, selects the long form.
            Dim MoreThanOneRelationship As Boolean = (num <> 1)

            ' For example, source Order.BillTo with target Address.Owner gives
            ' Order_BillTo__Address_Owner when Order has two relationships to Address, and
            ' Order_Address when it has exactly one.
            If MoreThanOneRelationship Then
                s.Append(m_source.ParentClass.Name).Append("_")
                s.Append(m_source.Name).Append("__")
                s.Append(m_target.ParentClass.Name).Append("_")
                s.Append(m_target.Name)
            Else
                s.Append(m_source.ParentClass.Name).Append("_").Append(m_target.ParentClass.Name)
            End If
        Else
            ' Without a target the name is the source class and property, e.g. Order_BillTo.
            s.Append(m_source.ParentClass.Name).Append("_").Append(m_source.Name)
        End If

        Return s.ToString()
    End Function

#End Region

End Class
