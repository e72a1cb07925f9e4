' Stand-in for the TrueView framework: the persistence types that the mappings name.
Imports Dordania.TrueView.Domain.Attributes
Imports Dordania.TrueView.Domain.Templates
Imports NHibernate.Properties

Namespace Persistence

    ''' <summary>
    ''' A value that each entity holds; a row whose DeletedAt is set counts as deleted.
    ''' </summary>
    <EntityClass()> _
    Public Class AccessDetails
        Private m_deletedAt As Nullable(Of DateTime)

        Public Property DeletedAt() As Nullable(Of DateTime)
            Get
                Return m_deletedAt
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                m_deletedAt = value
            End Set
        End Property

    End Class

End Namespace

Namespace Persistence.NH

    ''' <summary>
    ''' NHibernate's access to an entity-list property, through the field that backs it.
    ''' </summary>
    Public Class PropertyAccessor
        Implements IPropertyAccessor

        Public Function GetGetter(ByVal theClass As Type, ByVal propertyName As String) As IGetter Implements IPropertyAccessor.GetGetter
            Return New FieldAccessor().GetGetter(theClass, getFieldName(theClass, propertyName))
        End Function

        Public Function GetSetter(ByVal theClass As Type, ByVal propertyName As String) As ISetter Implements IPropertyAccessor.GetSetter
            Return New FieldAccessor().GetSetter(theClass, getFieldName(theClass, propertyName))
        End Function

        Public ReadOnly Property CanAccessThroughReflectionOptimizer() As Boolean Implements IPropertyAccessor.CanAccessThroughReflectionOptimizer
            Get
                Return True
            End Get
        End Property

        Private Shared Function getFieldName(ByVal theClass As Type, ByVal propertyName As String) As String
            Return TypeInspector.GetBackingField(theClass.GetProperty(propertyName)).Name
        End Function

    End Class

End Namespace

Namespace Domain.Assemblies

    ''' <summary>
    ''' Finds the assemblies of a domain in its folder.
    ''' </summary>
    Public Class AssemblyResolver

        ''' <summary>
        ''' The assembly asked for by name, loaded from its file in folder; Nothing when there is no
        ''' such file.
        ''' </summary>
        Public Function Resolve(ByVal sender As Object, ByVal args As ResolveEventArgs, ByVal folder As String) As Assembly
            Dim file As String = IO.Path.Combine(folder, New AssemblyName(args.Name).Name & ".dll")
            If Not IO.File.Exists(file) Then Return Nothing
            Return Assembly.LoadFrom(file)
        End Function

    End Class

End Namespace
