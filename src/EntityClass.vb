Imports Dordania.TrueView.Domain.Templates

''' <summary>
''' One entity class of the domain assembly, with the table layout chosen for it.
''' </summary>
Public Class EntityClass

    ''' <summary>
    ''' Unmapped is where value objects and interfaces start, and the setter accepts any value for
    ''' any class.
    ''' </summary>
    Enum MappingStrategy
        Unmapped
        TablePerClassHierarchy
        TablePerSubClass
    End Enum

    Private m_template As EntityTemplate
    Private m_properties As New ClassPropertyList
    ''' <summary>
    ''' The default, which the constructor keeps for classes that have a key.
    ''' </summary>
    Private m_tableMappingStrategy As MappingStrategy = MappingStrategy.TablePerSubClass

    ''' <summary>
    ''' Value objects and interfaces start Unmapped, the other classes TablePerSubClass.
    ''' </summary>
    Public Sub New(ByVal template As EntityTemplate)
        m_template = template
        ' Inherited properties get their own ClassProperty here too, so Customer holds OID and
        ' Name from Party with Customer as their ParentClass.
        For Each p As PropertyTemplate In template.Properties
            m_properties.Add(New ClassProperty(Me, p))
        Next
        ' Address, which lacks OID, and IPayment, an interface, both start Unmapped, and Or
        ' evaluates both sides.
        If template.IsValueObject Or template.EntityType.IsInterface Then
            m_tableMappingStrategy = MappingStrategy.Unmapped
        End If
    End Sub

    Public ReadOnly Property Template() As EntityTemplate
        Get
            Return m_template
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_template.Name
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return m_template.FullName
        End Get
    End Property

    ''' <summary>
    ''' "FullName, AssemblyName", as the mappings name a class.
    ''' </summary>
    Public ReadOnly Property FullyQualifiedName() As String
        Get
            ' Adds the assembly's short name, for example "Shop.Order, Shop" for a class
            ' Shop.Order in an assembly named Shop.
            Return FullName & ", " & m_template.EntityType.Assembly.GetName().Name
        End Get
    End Property

    Public ReadOnly Property PrimaryKey() As ClassProperty
        Get
            ' Matches by reference to the template's key, which works because both come from the
            ' template's one cached property list. It is Nothing for a value object.
            Return m_properties.Find(Function(p) p.Template Is m_template.PrimaryKey)
        End Get
    End Property

    Public ReadOnly Property Properties() As ClassPropertyList
        Get
            Return m_properties
        End Get
    End Property

    ''' <summary>
    ''' The loaded classes that derive from this one or implement it.
    ''' </summary>
    Public ReadOnly Property SubClasses() As EntityClassList
        Get
            Dim classes As New EntityClassList
            ' IsAssignableFrom is true for the type itself, hence the exclusion of Me. It also
            ' counts implementers, so IPayment's subclasses are CardPayment and CashPayment.
            classes.AddRange(DataBridge.Instance.EntityClasses.FindAll(Function(c) c IsNot Me AndAlso TypeInspector.IsDerivedFrom(c.Template.EntityType, m_template.EntityType)))
            Return classes
        End Get
    End Property

    ''' <summary>
    ''' The loaded classes that this one derives from, nearest base class first, then the
    ''' interfaces it implements.
    ''' </summary>
    Public ReadOnly Property SuperClasses() As EntityClassList
        Get
            Dim classes As New EntityClassList
            Dim superTypes As New List(Of Type)
            ' For Customer the chain is Party, then Object, and since Object has no loaded class,
            ' only Party is kept.
            Dim baseType As Type = m_template.EntityType.BaseType
            While baseType IsNot Nothing
                superTypes.Add(baseType)
                baseType = baseType.BaseType
            End While
            ' All the interfaces, inherited ones included, go after the base classes.
            superTypes.AddRange(m_template.EntityType.GetInterfaces())
            For Each superType As Type In superTypes
                Dim superClass As EntityClass = Nothing
                If DataBridge.Instance.EntityClasses.TryGetValue(superType, superClass) Then classes.Add(superClass)
            Next
            Return classes
        End Get
    End Property

    Public ReadOnly Property IsSuperClass() As Boolean
        Get
            ' IsSuperClass and IsSubClass both rescan every loaded class on each call.
            Return SubClasses.Count > 0
        End Get
    End Property

    Public ReadOnly Property IsSubClass() As Boolean
        Get
            Return SuperClasses.Count > 0
        End Get
    End Property

    Public ReadOnly Property IsEntityList() As Boolean
        Get
            ' EntityListTemplate derives from EntityTemplate, which is how a list template reaches
            ' this constructor.
            Return TypeOf m_template Is EntityListTemplate
        End Get
    End Property

    Public Property TableMappingStrategy() As MappingStrategy
        Get
            Return m_tableMappingStrategy
        End Get
        Set(ByVal value As MappingStrategy)
            m_tableMappingStrategy = value
        End Set
    End Property

End Class
