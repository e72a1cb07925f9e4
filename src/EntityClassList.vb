''' <summary>
''' The entity classes of the domain assembly.
''' </summary>
Public Class EntityClassList
    Inherits List(Of EntityClass)

    ''' <summary>
    ''' The class of the given type; Nothing when it is not in the list.
    ''' </summary>
    Public Function GetItem(ByVal type As Type) As EntityClass
        Return Find(Function(c) c.Template.EntityType Is type)
    End Function

    Public Function TryGetValue(ByVal type As Type, ByRef entityClass As EntityClass) As Boolean
        entityClass = GetItem(type)
        Return entityClass IsNot Nothing
    End Function

    ''' <summary>
    ''' The classes, each one after its superclasses.
    ''' </summary>
    Public Function GetClassesInDependencyOrder() As EntityClassList
        Dim ordered As New EntityClassList
        For Each cls As EntityClass In Me
            addAfterSuperClasses(cls, ordered)
        Next
        Return ordered
    End Function

    Private Shared Sub addAfterSuperClasses(ByVal cls As EntityClass, ByVal ordered As EntityClassList)
        If ordered.Contains(cls) Then Return
        For Each superClass As EntityClass In cls.SuperClasses
            addAfterSuperClasses(superClass, ordered)
        Next
        ordered.Add(cls)
    End Sub

End Class
