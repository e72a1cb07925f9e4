' Stand-in for the TrueView framework: the domain attributes that the DataBridge reads.
Namespace Domain.Attributes

    ''' <summary>
    ''' Marks a class or interface as an entity of the domain model.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface)> _
    Public Class EntityClassAttribute
        Inherits Attribute
        Public IsCreatable As Boolean = True
    End Class

    ''' <summary>
    ''' How a property that holds an entity relates to it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)> _
    Public Class EntityAttribute
        Inherits Attribute

        Public Enum RelationshipType
            Association
            Aggregation
            Composition
        End Enum

        Public Relationship As RelationshipType = RelationshipType.Association
        Public IsLazyLoaded As Boolean = True
    End Class

    ''' <summary>
    ''' How a property is persisted.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)> _
    Public Class PropertyAttribute
        Inherits Attribute
        Public IsGeneratedByPersistenceStore As Boolean
        Public UseOptimisticLock As Boolean = True
    End Class

    ''' <summary>
    ''' The longest text a string property holds.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)> _
    Public Class StringAttribute
        Inherits Attribute
        Public MaxLength As Integer = 255
    End Class

End Namespace
