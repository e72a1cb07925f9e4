''' <summary>
''' The properties of an entity class.
''' </summary>
Public Class ClassPropertyList
    Inherits List(Of ClassProperty)

    ''' <summary>
    ''' The properties that the class declares itself, without the inherited ones.
    ''' </summary>
    Public Function GetDeclaredOnlyProperties() As ClassPropertyList
        Dim declared As New ClassPropertyList
        declared.AddRange(FindAll(Function(p) p.Template.OuterClass Is p.ParentClass.Template))
        Return declared
    End Function

    ''' <summary>
    ''' The first property of the given type, among all properties when inherited is True, else
    ''' among the declared ones; Nothing when there is none.
    ''' </summary>
    Public Function GetProperty(ByVal propertyType As Type, ByVal inherited As Boolean) As ClassProperty
        Dim candidates As ClassPropertyList = Me
        If Not inherited Then candidates = GetDeclaredOnlyProperties()
        Return candidates.Find(Function(p) p.Template.PropertyType Is propertyType)
    End Function

End Class
