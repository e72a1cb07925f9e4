' Stand-in for the TrueView framework: the base class of entities that live in memory only.
Imports Dordania.TrueView.Domain.Templates

Namespace Domain

    ''' <summary>
    ''' An entity that is never persisted. Link and Unlink keep a two-sided association.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class TransientEntity

        Public Overridable ReadOnly Property Summary() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ''' <summary>
        ''' Called from a property's setter: Link(Me).With(value).
        ''' </summary>
        Protected Function Link(ByVal source As Object) As Association
            Return New Association(source)
        End Function

        ''' <summary>
        ''' Called from a property's setter: Unlink(Me).From(oldValue).
        ''' </summary>
        Protected Function Unlink(ByVal source As Object) As Association
            Return New Association(source)
        End Function

    End Class

    ''' <summary>
    ''' The association kept by the property whose setter called Link or Unlink.
    ''' </summary>
    Public Class Association
        Private ReadOnly m_source As Object
        Private ReadOnly m_field As FieldInfo

        Friend Sub New(ByVal source As Object)
            m_source = source
            For Each frame As StackFrame In New StackTrace().GetFrames()
                Dim method As MethodBase = frame.GetMethod()
                If method.Name.StartsWith("set_") AndAlso method.DeclaringType.IsInstanceOfType(source) Then
                    m_field = TypeInspector.GetBackingField(method.DeclaringType.GetProperty(method.Name.Substring(4), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic))
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' The property's backing field gets target, and target's field of the source's type gets
        ''' the source; the old target loses it.
        ''' </summary>
        Public Sub [With](ByVal target As Object)
            setPartner(m_field.GetValue(m_source), Nothing)
            m_field.SetValue(m_source, target)
            setPartner(target, m_source)
        End Sub

        ''' <summary>
        ''' The property's backing field is cleared when it holds target, and target loses the source.
        ''' </summary>
        Public Sub From(ByVal target As Object)
            If m_field.GetValue(m_source) Is target Then m_field.SetValue(m_source, Nothing)
            setPartner(target, Nothing)
        End Sub

        Private Sub setPartner(ByVal partner As Object, ByVal value As Object)
            If partner Is Nothing Then Return
            For Each field As FieldInfo In partner.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If field.FieldType.IsInstanceOfType(m_source) Then
                    If value IsNot Nothing OrElse field.GetValue(partner) Is m_source Then field.SetValue(partner, value)
                    Return
                End If
            Next
        End Sub

    End Class

End Namespace
