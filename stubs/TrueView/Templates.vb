' Stand-in for the TrueView framework: templates that describe the domain types, read by
' reflection.
Imports Dordania.TrueView.Domain.Attributes
Imports Dordania.TrueView.Domain.Relationships

Namespace Domain.Templates

    ''' <summary>
    ''' The kind of column that a primitive type fits; Undefined when no column can hold it.
    ''' </summary>
    Public Enum TypeKind
        Undefined
        Text
        Number
        Logical
        DateTime
        Identifier
    End Enum

    ''' <summary>
    ''' Makes one template per type and keeps it.
    ''' </summary>
    Public Class TemplateFactory
        Private ReadOnly m_templates As New Dictionary(Of Type, AbstractClassTemplate)

        ''' <summary>
        ''' An entity template for a class or interface marked EntityClass, an entity-list template
        ''' for an IEnumerable(Of T) of an entity, else an enum or primitive template.
        ''' </summary>
        Public Function GetTemplate(ByVal type As Type) As AbstractClassTemplate
            Dim template As AbstractClassTemplate = Nothing
            If m_templates.TryGetValue(type, template) Then Return template

            If type.IsDefined(GetType(EntityClassAttribute), True) Then
                template = New EntityTemplate(type)
            ElseIf type.IsEnum Then
                template = New EnumTemplate(type)
            Else
                template = New PrimitiveTemplate(type)
                Dim candidates As New List(Of Type)(type.GetInterfaces())
                candidates.Add(type)
                For Each candidate As Type In candidates
                    If candidate.IsGenericType AndAlso candidate.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )) Then
                        Dim innerClass As EntityTemplate = TryCast(GetTemplate(candidate.GetGenericArguments()(0)), EntityTemplate)
                        If innerClass IsNot Nothing AndAlso Not TypeOf innerClass Is EntityListTemplate Then template = New EntityListTemplate(type, innerClass)
                    End If
                Next
            End If
            m_templates(type) = template
            Return template
        End Function

    End Class

    ''' <summary>
    ''' Describes one type of the domain.
    ''' </summary>
    Public MustInherit Class AbstractClassTemplate
        Private ReadOnly m_entityType As Type

        Protected Sub New(ByVal entityType As Type)
            m_entityType = entityType
        End Sub

        Public ReadOnly Property EntityType() As Type
            Get
                Return m_entityType
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_entityType.Name
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return m_entityType.FullName
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return FullName
        End Function

    End Class

    ''' <summary>
    ''' A type that one column holds.
    ''' </summary>
    Public Class PrimitiveTemplate
        Inherits AbstractClassTemplate

        Friend Sub New(ByVal primitiveType As Type)
            MyBase.New(primitiveType)
        End Sub

        Public ReadOnly Property KindOf() As TypeKind
            Get
                Dim valueType As Type = If(Nullable.GetUnderlyingType(EntityType), EntityType)
                If valueType Is GetType(Guid) Then Return TypeKind.Identifier
                Select Case System.Type.GetTypeCode(valueType)
                    Case TypeCode.String, TypeCode.Char
                        Return TypeKind.Text
                    Case TypeCode.Boolean
                        Return TypeKind.Logical
                    Case TypeCode.DateTime
                        Return TypeKind.DateTime
                    Case TypeCode.Object, TypeCode.Empty, TypeCode.DBNull
                        Return TypeKind.Undefined
                    Case Else
                        Return TypeKind.Number
                End Select
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An enum type, with one item template per member.
    ''' </summary>
    Public Class EnumTemplate
        Inherits PrimitiveTemplate
        Private ReadOnly m_enumItems As New Dictionary(Of String, EnumItemTemplate)

        Public Sub New(ByVal enumType As Type)
            MyBase.New(enumType)
            For Each name As String In [Enum].GetNames(enumType)
                m_enumItems.Add(name, New EnumItemTemplate(name))
            Next
        End Sub

        Public ReadOnly Property EnumItems() As Dictionary(Of String, EnumItemTemplate)
            Get
                Return m_enumItems
            End Get
        End Property

    End Class

    Public Class EnumItemTemplate
        Private ReadOnly m_name As String

        Friend Sub New(ByVal name As String)
            m_name = name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A class or interface marked EntityClass. Its key is the property named OID; without one it
    ''' is a value object.
    ''' </summary>
    Public Class EntityTemplate
        Inherits AbstractClassTemplate
        Private m_properties As List(Of PropertyTemplate)
        Private m_relationships As RelationshipList

        Friend Sub New(ByVal entityType As Type)
            MyBase.New(entityType)
        End Sub

        ''' <summary>
        ''' The public properties without index parameters, inherited ones included.
        ''' </summary>
        Public ReadOnly Property Properties() As List(Of PropertyTemplate)
            Get
                If m_properties Is Nothing Then
                    m_properties = New List(Of PropertyTemplate)
                    For Each info As PropertyInfo In EntityType.GetProperties()
                        If info.GetIndexParameters().Length = 0 Then m_properties.Add(New PropertyTemplate(info))
                    Next
                End If
                Return m_properties
            End Get
        End Property

        Public ReadOnly Property PrimaryKey() As PropertyTemplate
            Get
                Return Properties.Find(Function(p) p.Name = "OID")
            End Get
        End Property

        Public ReadOnly Property IsValueObject() As Boolean
            Get
                Return PrimaryKey Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' One relationship for each entity or entity-list property.
        ''' </summary>
        Public ReadOnly Property Relationships() As RelationshipList
            Get
                If m_relationships Is Nothing Then
                    m_relationships = New RelationshipList
                    For Each p As PropertyTemplate In Properties
                        If p.IsEntity Or p.IsEntityList Then m_relationships.Add(Relationship.Create(Me, p))
                    Next
                End If
                Return m_relationships
            End Get
        End Property

        Public Function HasRelationshipWith(ByVal other As EntityTemplate) As Boolean
            Return Relationships.Exists(Function(r) r.TargetClass Is other)
        End Function

    End Class

    ''' <summary>
    ''' A collection of entities: an IEnumerable(Of T) whose T is an entity.
    ''' </summary>
    Public Class EntityListTemplate
        Inherits EntityTemplate
        Private ReadOnly m_innerClass As EntityTemplate

        Friend Sub New(ByVal listType As Type, ByVal innerClass As EntityTemplate)
            MyBase.New(listType)
            m_innerClass = innerClass
        End Sub

        Public ReadOnly Property InnerClass() As EntityTemplate
            Get
                Return m_innerClass
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One property of an entity class.
    ''' </summary>
    Public Class PropertyTemplate
        Private ReadOnly m_info As PropertyInfo
        Private ReadOnly m_backingField As FieldInfo

        Friend Sub New(ByVal info As PropertyInfo)
            m_info = info
            m_backingField = TypeInspector.GetBackingField(info)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_info.Name
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return m_info.DeclaringType.FullName & "." & m_info.Name
            End Get
        End Property

        Public ReadOnly Property PropertyType() As Type
            Get
                Return m_info.PropertyType
            End Get
        End Property

        ''' <summary>
        ''' The template of the type that declares the property.
        ''' </summary>
        Public ReadOnly Property OuterClass() As AbstractClassTemplate
            Get
                Return MyApplication.TemplateFactory.GetTemplate(m_info.DeclaringType)
            End Get
        End Property

        ''' <summary>
        ''' The template of the property's type.
        ''' </summary>
        Public ReadOnly Property InnerClass() As AbstractClassTemplate
            Get
                Return MyApplication.TemplateFactory.GetTemplate(m_info.PropertyType)
            End Get
        End Property

        Public ReadOnly Property IsEntity() As Boolean
            Get
                Return TypeOf InnerClass Is EntityTemplate AndAlso Not IsEntityList
            End Get
        End Property

        Public ReadOnly Property IsEntityList() As Boolean
            Get
                Return TypeOf InnerClass Is EntityListTemplate
            End Get
        End Property

        Public ReadOnly Property IsPrimitive() As Boolean
            Get
                Return TypeOf InnerClass Is PrimitiveTemplate
            End Get
        End Property

        Public ReadOnly Property IsNullableType() As Boolean
            Get
                Return Nullable.GetUnderlyingType(m_info.PropertyType) IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CanPersist() As Boolean
            Get
                Return m_info.CanWrite OrElse m_backingField IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BackingField() As FieldInfo
            Get
                Return m_backingField
            End Get
        End Property

        ''' <summary>
        ''' The backing field of a property without a setter, which is mapped in its place; empty
        ''' otherwise.
        ''' </summary>
        Public ReadOnly Property BackingFieldName() As String
            Get
                If m_info.CanWrite OrElse m_backingField Is Nothing Then Return ""
                Return m_backingField.Name
            End Get
        End Property

        Public ReadOnly Property Attributes() As PropertyAttributes
            Get
                Return New PropertyAttributes(m_info)
            End Get
        End Property

        ''' <summary>
        ''' For an entity list whose class holds a list of the declaring class, that class;
        ''' Nothing otherwise.
        ''' </summary>
        Public Function GetManyToManyClass() As EntityTemplate
            If Not IsEntityList Then Return Nothing
            Dim otherClass As EntityTemplate = DirectCast(InnerClass, EntityListTemplate).InnerClass
            For Each p As PropertyTemplate In otherClass.Properties
                If p.IsEntityList AndAlso DirectCast(p.InnerClass, EntityListTemplate).InnerClass.EntityType Is m_info.DeclaringType Then Return otherClass
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' The attributes declared on a property.
    ''' </summary>
    Public Class PropertyAttributes
        Private ReadOnly m_info As PropertyInfo

        Friend Sub New(ByVal info As PropertyInfo)
            m_info = info
        End Sub

        ''' <summary>
        ''' The attribute of type T declared on the property, or a default one; never Nothing.
        ''' </summary>
        Public Function [Get](Of T As {Attribute, New})() As T
            Dim declared As T = CType(Attribute.GetCustomAttribute(m_info, GetType(T)), T)
            If declared Is Nothing Then Return New T
            Return declared
        End Function

    End Class

    Public NotInheritable Class TypeInspector

        Private Sub New()
        End Sub

        Public Shared Function IsDerivedFrom(ByVal type As Type, ByVal baseType As Type) As Boolean
            Return baseType.IsAssignableFrom(type)
        End Function

        ''' <summary>
        ''' The field of the property's type whose name is the property's, but for an m_ or _
        ''' prefix and the case; Nothing when there is none.
        ''' </summary>
        Friend Shared Function GetBackingField(ByVal info As PropertyInfo) As FieldInfo
            For Each field As FieldInfo In info.DeclaringType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim name As String = field.Name.TrimStart("_"c)
                If field.Name.StartsWith("m_") Then name = field.Name.Substring(2)
                If field.FieldType Is info.PropertyType AndAlso String.Equals(name, info.Name, StringComparison.OrdinalIgnoreCase) Then Return field
            Next
            Return Nothing
        End Function

    End Class

End Namespace
