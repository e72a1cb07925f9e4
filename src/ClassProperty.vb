Imports Dordania.TrueView.Domain.Templates

''' <summary>
''' One property of an entity class. Its Relationship is its row in the relationship grid.
''' </summary>
<ComponentModel.TypeConverter(GetType(ListConverter))> _
Public Class ClassProperty
    Private m_parentClass As EntityClass
    Private m_template As PropertyTemplate
    Private m_relationship As PropertyRelationship

    Friend Sub New(ByVal parentClass As EntityClass, ByVal template As PropertyTemplate)
        m_parentClass = parentClass
        m_template = template
    End Sub

    Public ReadOnly Property Template() As PropertyTemplate
        Get
            Return m_template
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_template.Name
        End Get
    End Property

    ''' <summary>
    ''' The full name of the property's type, e.g. "System.Int32".
    ''' </summary>
    Public ReadOnly Property Type() As String
        Get
            Return m_template.PropertyType.FullName
        End Get
    End Property

    Public ReadOnly Property ParentClass() As EntityClass
        Get
            Return m_parentClass
        End Get
    End Property

    ''' <summary>
    ''' The loaded class that declares the property; the parent class when that one is not loaded.
    ''' </summary>
    Public Function GetDeclaringClass() As EntityClass
        Dim declaringClass As EntityClass = DataBridge.Instance.EntityClasses.GetItem(m_template.OuterClass.EntityType)
        If declaringClass Is Nothing Then Return m_parentClass
        Return declaringClass
    End Function

    ''' <summary>
    ''' Made on first use. Pairing the property with a partner makes both share one.
    ''' </summary>
    Public ReadOnly Property Relationship() As PropertyRelationship
        Get
            If m_relationship Is Nothing Then m_relationship = New PropertyRelationship(Me)
            Return m_relationship
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_parentClass.Name & "." & Name
    End Function

End Class
