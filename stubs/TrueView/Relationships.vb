' Stand-in for the TrueView framework: the relationships between entity templates.
Imports Dordania.TrueView.Domain.Templates

Namespace Domain.Relationships

    ''' <summary>
    ''' How the class of an entity or entity-list property relates to the class that holds it.
    ''' </summary>
    Public MustInherit Class Relationship
        Private m_sourceClass As EntityTemplate
        Private m_targetClass As EntityTemplate
        Private m_sourceProperty As PropertyTemplate

        ''' <summary>
        ''' A list of a class that holds a list back is ManyToMany, else OneToMany; a reference to a
        ''' class that holds a reference back is OneToOne, else ManyToOne.
        ''' </summary>
        Friend Shared Function Create(ByVal sourceClass As EntityTemplate, ByVal sourceProperty As PropertyTemplate) As Relationship
            Dim r As Relationship
            Dim targetClass As EntityTemplate
            If sourceProperty.IsEntityList Then
                targetClass = DirectCast(sourceProperty.InnerClass, EntityListTemplate).InnerClass
                If sourceProperty.GetManyToManyClass() Is Nothing Then
                    r = New OneToMany
                Else
                    r = New ManyToMany
                End If
            Else
                targetClass = DirectCast(sourceProperty.InnerClass, EntityTemplate)
                If targetClass.Properties.Exists(Function(p) p.IsEntity AndAlso p.PropertyType Is sourceClass.EntityType) Then
                    r = New OneToOne
                Else
                    r = New ManyToOne
                End If
            End If
            r.m_sourceClass = sourceClass
            r.m_targetClass = targetClass
            r.m_sourceProperty = sourceProperty
            Return r
        End Function

        Public ReadOnly Property SourceClass() As EntityTemplate
            Get
                Return m_sourceClass
            End Get
        End Property

        Public ReadOnly Property TargetClass() As EntityTemplate
            Get
                Return m_targetClass
            End Get
        End Property

        Friend ReadOnly Property SourceProperty() As PropertyTemplate
            Get
                Return m_sourceProperty
            End Get
        End Property

    End Class

    Public Class OneToOne
        Inherits Relationship
    End Class

    Public Class OneToMany
        Inherits Relationship
    End Class

    Public Class ManyToOne
        Inherits Relationship
    End Class

    Public Class ManyToMany
        Inherits Relationship
    End Class

    Public Class RelationshipList
        Inherits List(Of Relationship)

        ''' <summary>
        ''' The relationship of the given property of the given class; Nothing when there is none.
        ''' </summary>
        Public Function GetRelationship(ByVal classTemplate As EntityTemplate, ByVal propertyTemplate As PropertyTemplate) As Relationship
            Return Find(Function(r) r.SourceClass Is classTemplate AndAlso r.SourceProperty Is propertyTemplate)
        End Function

    End Class

End Namespace
