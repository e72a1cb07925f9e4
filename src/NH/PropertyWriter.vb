Imports System.Xml
Imports Dordania.TrueView.Domain
Imports Dordania.TrueView.Domain.Attributes
Imports Dordania.TrueView.Domain.Templates
Imports Dordania.TrueView.Persistence
Imports Dordania.TrueView.Persistence.NH
Imports NHibernate.Util

Namespace NH
    ''' <summary>
    ''' This class is responsible to write a property content to XML
    ''' </summary>
    ''' <remarks>
    ''' The property content holds by the input object must be compatible
    ''' with a NHibernate one.
    ''' </remarks>
    Friend Class PropertyWriter
        ''' <summary>
        ''' The model property being mapped. Its ParentClass supplies the sibling properties and the
        ''' owning class name used in column, index and foreign-key names.
        ''' </summary>
        Private m_property As ClassProperty
        ''' <summary>
        ''' Both fields are cached from the property in the constructor. m_propertyType is the
        ''' declared CLR type, and it drives every branch in writeXml and every type name written.
        ''' </summary>
        Private m_tProperty As PropertyTemplate
        Private m_propertyType As Type


        ''' <summary>
        ''' The property's Template must be set, because its PropertyType is read here at once.
        ''' </summary>
        Friend Sub New(ByVal classProperty As ClassProperty)
            m_property = classProperty
            m_tProperty = classProperty.Template
            m_propertyType = m_tProperty.PropertyType
        End Sub

        ''' <summary>
        ''' Writes at most one mapping element for the property into the element the writer
        ''' currently has open. It writes nothing when the template cannot persist or no case
        ''' matches. Select Case True takes the first case that holds, so the order decides the
        ''' result: many-to-many lists, then lists sent to the link writer, then plain one-to-many,
        ''' then composed entities, interface entities, other entities, and finally primitives with
        ''' a defined kind.
        ''' </summary>
        Friend Sub writeXml(ByVal xmlWriter As XmlTextWriter)
            If Not m_tProperty.CanPersist Then Exit Sub

            Dim EntityAttr As EntityAttribute = m_tProperty.Attributes.Get(Of EntityAttribute)()

            Select Case True
                Case m_tProperty.IsEntityList AndAlso Not m_tProperty.GetManyToManyClass Is Nothing
                    Dim writer As New Many2ManyWriter(m_property)
                    writer.writeXml(xmlWriter)
                ' Reached only when no many-to-many class exists. A second property of the same
                ' list type sends the list to the link writer even when the element class refers
                ' back.
                Case m_tProperty.IsEntityList AndAlso Me.HasAnotherPropertyOfSameType
                    Dim writer As New One2ManyLinkWriter(m_property)
                    writer.writeXml(xmlWriter)
                ' A list whose element class has no property typed as the owning class also goes
                ' through the link writer. Only lists with a back reference and no same-typed
                ' sibling reach One2ManyWriter.
                Case m_tProperty.IsEntityList AndAlso Not Me.InnerClassHasReferenceToOuterClass
                    Dim writer As New One2ManyLinkWriter(m_property)
                    writer.writeXml(xmlWriter)
                Case m_tProperty.IsEntityList
                    Dim writer As New One2ManyWriter(m_property)
                    writer.writeXml(xmlWriter)
                ' A composed entity is inlined as a component when it is AccessDetails or a
                ' registered class whose strategy is Unmapped. A composed class that is mapped, or
                ' not registered at all, becomes a many-to-one reference instead.
                Case m_tProperty.IsEntity AndAlso EntityAttr.Relationship = EntityAttribute.RelationshipType.Composition
                    Dim innerClass As EntityClass = DataBridge.Instance.EntityClasses.GetItem(m_propertyType)
                    If m_propertyType Is GetType(Persistence.AccessDetails) Then
                        writeComponentProperty(xmlWriter)
                    ElseIf Not innerClass Is Nothing AndAlso innerClass.TableMappingStrategy = EntityClass.MappingStrategy.Unmapped Then
                        writeComponentProperty(xmlWriter)
                    Else
                        writeObjectProperty(xmlWriter)
                    End If
                ' Interface-typed references are written as an any mapping by
                ' writeInterfaceProperty.
                Case m_tProperty.IsEntity AndAlso m_tProperty.PropertyType.IsInterface
                    writeInterfaceProperty(xmlWriter)
                Case m_tProperty.IsEntity
                    writeObjectProperty(xmlWriter)
                ' Primitives whose template kind is Undefined fall through to Case Else and are
                ' left out of the mapping.
                Case m_tProperty.IsPrimitive AndAlso DirectCast(m_tProperty.InnerClass, PrimitiveTemplate).KindOf <> TypeKind.Undefined
                    writePrimitiveProperty(xmlWriter)
                Case Else
                    'Don't persist
            End Select
        End Sub

        ''' <summary>
        ''' Counts the other properties of the owning class whose declared type is the same Type
        ''' object, skipping this property itself by reference, and returns true when at least one
        ''' exists. Example: a class with Billing and Shipping, both of type Address, gives true for
        ''' each of them.
        ''' </summary>
        Private Function HasAnotherPropertyOfSameType() As Boolean
            Dim counter As Integer = 0
            For Each _property As ClassProperty In m_property.ParentClass.Properties
                If _property Is m_property Then Continue For
                If _property.Template.PropertyType Is m_tProperty.PropertyType Then
                    counter += 1
                End If
            Next

            Return counter > 0
        End Function

        ''' <summary>
        ''' Resolves the list template to the element entity class and returns true when any
        ''' property of that class is typed as the owning class. An element class not registered in
        ''' DataBridge gives false, which sends the list to One2ManyLinkWriter in writeXml.
        ''' </summary>
        Private Function InnerClassHasReferenceToOuterClass() As Boolean
            ' Called only for entity lists, so the template is cast to EntityListTemplate.
            Dim listTemplate As EntityListTemplate = CType(MyApplication.TemplateFactory.GetTemplate(m_propertyType), EntityListTemplate)
            Dim innerClass As EntityClass = DataBridge.Instance.EntityClasses.GetItem(listTemplate.InnerClass.EntityType)

            If Not innerClass Is Nothing Then
                For Each _property As ClassProperty In innerClass.Properties
                    If _property.Template.PropertyType Is m_property.ParentClass.Template.EntityType Then Return True
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Writes the composed type inline as a component element and recurses. Each of its
        ''' properties gets its own PropertyWriter writing into this element, so a nested
        ''' composition becomes a nested component. All attributes are written before the first
        ''' child, because XmlWriter accepts attributes only directly after the start tag.
        ''' </summary>
        Private Sub writeComponentProperty(ByVal xmlWriter As XmlTextWriter)
            xmlWriter.WriteStartElement("component")

            writeAccessorMethod(xmlWriter)

            'Class attribute
            xmlWriter.WriteAttributeString("class", getFullyQualifiedName(m_propertyType))

            'Insert and Update attributes
            xmlWriter.WriteAttributeString("insert", "true")
            xmlWriter.WriteAttributeString("update", "true")

            'Write properties
            Dim componentClass As EntityClass = Nothing

            ' A type missing from the registered entity classes gets a throwaway EntityClass built
            ' from its template, so its properties can still be enumerated.
            If Not DataBridge.Instance.EntityClasses.TryGetValue(m_propertyType, componentClass) Then
                componentClass = New EntityClass(MyApplication.TemplateFactory.GetTemplate(m_propertyType))
            End If
            For Each _property As ClassProperty In componentClass.Properties
                ' Properties named OID and AccessDetails are skipped, so they produce no columns
                ' inside the component.
                If _property.Name = "OID" Then Continue For
                If _property.Name = "AccessDetails" Then Continue For

                Dim propertyWriter As New PropertyWriter(_property)
                propertyWriter.writeXml(xmlWriter)
            Next

            xmlWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes a many-to-one reference. If the target type has no registered entity class, a
        ''' warning is traced and the element is closed with only name and access, and no column or
        ''' class.
        ''' </summary>
        Private Sub writeObjectProperty(ByVal xmlWriter As XmlTextWriter)
            xmlWriter.WriteStartElement("many-to-one")

            writeAccessorMethod(xmlWriter)

            Dim propertyInnerClass As EntityClass = DataBridge.Instance.EntityClasses.GetItem(m_propertyType)
            Dim PrimaryKeyName As String = ""
            If propertyInnerClass Is Nothing Then
                Trace.TraceWarning("Cannot find a matching class for [" & m_tProperty.FullName & "]")
                xmlWriter.WriteEndElement()
                Exit Sub
            End If

            PrimaryKeyName = propertyInnerClass.Template.PrimaryKey.Name

            Dim columnName As String
            ' The column name joins the property name, the type name and the target's primary-key
            ' name, dropping the type when it equals the property name. Example: Customer of type
            ' Customer with key OID gives Customer_OID, while Buyer of type Customer gives
            ' Buyer_Customer_OID.
            If m_property.Name = m_propertyType.Name Then
                columnName = String.Format("{0}_{1}", m_property.Name, PrimaryKeyName)
            Else
                columnName = String.Format("{0}_{1}_{2}", m_property.Name, m_propertyType.Name, PrimaryKeyName)
            End If

            ' trimTableName adapts the name for the target database before withBackticks wraps it.
            columnName = DataBridge.Instance.TargetDatabase.trimTableName(columnName)
            xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))

            xmlWriter.WriteAttributeString("class", getFullyQualifiedName(m_propertyType))

            'Optimistic lock
            writeOptimisticLock(m_property, xmlWriter)

            Dim relationAttr As EntityAttribute = m_tProperty.Attributes.Get(Of EntityAttribute)()
            ' Every relationship kind writes cascade none. Aggregation and composition also ask
            ' for fetch join unless the attribute marks them lazy, and association never adds
            ' fetch. A value outside these three writes neither attribute.
            Select Case relationAttr.Relationship
                Case EntityAttribute.RelationshipType.Association
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Not a joined element
                Case EntityAttribute.RelationshipType.Aggregation
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Is it lazy?
                    If Not relationAttr.IsLazyLoaded Then
                        xmlWriter.WriteAttributeString("fetch", "join")
                    End If
                Case EntityAttribute.RelationshipType.Composition
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Is it lazy?
                    If Not relationAttr.IsLazyLoaded Then
                        xmlWriter.WriteAttributeString("fetch", "join")
                    End If
            End Select

            ' The foreign-key name is the parent class plus the target type. When a sibling shares
            ' the type, the property name is appended so both constraints get distinct names.
            ' Example: Order with Billing and Shipping of type Address gives
            ' Order__Address_Billing and Order__Address_Shipping.
            If HasAnotherPropertyOfSameType() Then
                writeForeignKey(m_property.ParentClass.Name, m_propertyType.Name & "_" & m_property.Name, xmlWriter)
            Else
                writeForeignKey(m_property.ParentClass.Name, m_propertyType.Name, xmlWriter)
            End If

            'Close many-to-one element
            xmlWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes an any mapping for an interface-typed reference: a string meta-type, an id-type
        ''' taken from the primary key of the interface's registered class, one meta-value per
        ''' subclass, then two columns. NHibernate reads the first column as the type and the second
        ''' as the identifier, so their order must stay.
        ''' </summary>
        Private Sub writeInterfaceProperty(ByVal xmlWriter As XmlTextWriter)
            xmlWriter.WriteStartElement("any")

            Me.writeAccessorMethod(xmlWriter)

            'Class attributes
            'meta-type attribute
            xmlWriter.WriteAttributeString("meta-type", GetType(String).Name)

            'id-type attribute
            Call New PropertyWriter(DataBridge.Instance.EntityClasses.GetItem(m_propertyType).PrimaryKey).writeTypeDef("id-type", xmlWriter)

            'Optimistic lock
            writeOptimisticLock(m_property, xmlWriter)

            'Lazy load
            Dim relationAttr As EntityAttribute = m_tProperty.Attributes.Get(Of EntityAttribute)()
            Select Case relationAttr.Relationship
                Case EntityAttribute.RelationshipType.Association
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Not a joined element
                Case EntityAttribute.RelationshipType.Aggregation
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Is it lazy?
                    If Not relationAttr.IsLazyLoaded Then
                        xmlWriter.WriteAttributeString("fetch", "join")
                    End If
                Case EntityAttribute.RelationshipType.Composition
                    xmlWriter.WriteAttributeString("cascade", "none")
                    'Is it lazy?
                    If Not relationAttr.IsLazyLoaded Then
                        xmlWriter.WriteAttributeString("fetch", "join")
                    End If
            End Select

            'Write meta-value elements for objects that match the property type
            Dim propertyBaseClass As EntityClass = DataBridge.Instance.EntityClasses.GetItem(m_tProperty.PropertyType)
            ' Each subclass of the interface's registered class becomes a meta-value. It pairs the
            ' template FullName, stored in the type column, with the assembly-qualified class.
            For Each subClass As EntityClass In propertyBaseClass.SubClasses
                xmlWriter.WriteStartElement("meta-value")

                xmlWriter.WriteAttributeString("value", subClass.Template.FullName)

                xmlWriter.WriteAttributeString("class", getFullyQualifiedName(subClass.Template.EntityType))

                'Close .meta-value
                xmlWriter.WriteEndElement()
            Next

            'Write columns
            xmlWriter.WriteStartElement("column")

            ' The type column is the property name plus _Type, e.g. Owner_Type. Unlike the id
            ' column, it is neither trimmed nor wrapped.
            xmlWriter.WriteAttributeString("name", m_property.Name & "_Type")

            'Close column
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("column")
            Dim columnName As String
            ' The id column follows the same naming as writeObjectProperty, using the primary key
            ' of the interface's registered class.
            Dim PrimaryKeyName As String = DataBridge.Instance.EntityClasses.GetItem(m_propertyType).Template.PrimaryKey.Name
            If m_property.Name = m_propertyType.Name Then
                columnName = String.Format("{0}_{1}", m_property.Name, PrimaryKeyName)
            Else
                columnName = String.Format("{0}_{1}_{2}", m_property.Name, m_propertyType.Name, PrimaryKeyName)
            End If

            columnName = DataBridge.Instance.TargetDatabase.trimTableName(columnName)
            xmlWriter.WriteAttributeString("name", ClassWriter.withBackticks(columnName))

            'Close column
            xmlWriter.WriteEndElement()

            'Close any
            xmlWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes a property element for a scalar value: column, optimistic lock, CLR type name,
        ''' length for strings and enums, nullability and, for store-generated values, a nested
        ''' column element. Every attribute comes before that nested element, because XmlWriter
        ''' cannot add attributes once a child has been started.
        ''' </summary>
        Private Sub writePrimitiveProperty(ByVal xmlWriter As XmlTextWriter)
            xmlWriter.WriteStartElement("property")

            writeAccessorMethod(xmlWriter)

            Dim propertyAttr As Attributes.PropertyAttribute = m_tProperty.Attributes.Get(Of Attributes.PropertyAttribute)()
            Dim columnName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_property.Name)
            ' A store-generated value names its column in the nested column element further down
            ' instead of in this attribute.
            If Not propertyAttr.IsGeneratedByPersistenceStore Then
                xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))
            End If


            'Optimistic lock
            writeOptimisticLock(m_property, xmlWriter)

            Dim isString As Boolean
            Dim stringLen As Integer = Nothing
            Dim typeName As String = ""
            ' Enums use the assembly-qualified name. Generic types such as Nullable(Of Integer)
            ' map to their first type argument, System.Int32, and every other type uses its
            ' FullName.
            Select Case True
                Case m_propertyType.IsEnum
                    typeName = getFullyQualifiedName(m_propertyType)
                Case m_propertyType.IsGenericType
                    typeName = m_propertyType.GetGenericArguments()(0).FullName
                Case Else
                    typeName = m_propertyType.FullName
            End Select

            isString = Domain.Templates.TypeInspector.IsDerivedFrom(m_propertyType, GetType(String))
            If isString Then
                ' Strings take their length from StringAttribute. A MaxLength above the target's
                ' MaxVarCharSize switches the type to StringClob, and the length is still written.
                stringLen = m_tProperty.Attributes.Get(Of StringAttribute)().MaxLength
                If stringLen > DataBridge.Instance.TargetDatabase.MaxVarCharSize Then
                    typeName = "StringClob"
                End If
            ElseIf m_propertyType.IsEnum Then
                ' Enums get twice the length of their longest item name, with stringLen starting
                ' at 0. Example: items Red, Green and Blue give 5, so the length is 10.
                Dim enumTemplate As New EnumTemplate(m_propertyType)
                For Each item As EnumItemTemplate In enumTemplate.EnumItems.Values
                    If item.Name.Length > stringLen Then stringLen = item.Name.Length
                Next
                stringLen *= 2
            End If
            xmlWriter.WriteAttributeString("type", typeName)

            If isString Or m_propertyType.IsEnum Then
                xmlWriter.WriteStartAttribute("length")
                xmlWriter.WriteValue(stringLen.ToString)
                xmlWriter.WriteEndAttribute()
            End If

            ' With table per class hierarchy, all subclasses share one table, so columns are never
            ' marked not-null there. Elsewhere a non-nullable type gets not-null unless the store
            ' generates it.
            If m_property.ParentClass.TableMappingStrategy <> EntityClass.MappingStrategy.TablePerClassHierarchy Then
                If Not m_tProperty.IsNullableType AndAlso Not propertyAttr.IsGeneratedByPersistenceStore Then
                    xmlWriter.WriteAttributeString("not-null", "true")
                End If
            End If

            ' Store-generated values are marked generated on insert and excluded from insert and
            ' update. The nested column carries a fixed sql-type and an index named IDX_ plus
            ' class and column, e.g. IDX_OrderNumber for Number on Order.
            If propertyAttr.IsGeneratedByPersistenceStore Then
                xmlWriter.WriteAttributeString("generated", "insert")
                xmlWriter.WriteAttributeString("insert", "false")
                xmlWriter.WriteAttributeString("update", "false")
                xmlWriter.WriteStartElement("column")
                xmlWriter.WriteAttributeString("name", ClassWriter.withBackticks(columnName))
                xmlWriter.WriteAttributeString("not-null", "true")
                xmlWriter.WriteAttributeString("sql-type", "BIGINT IDENTITY(1,1)")
                xmlWriter.WriteAttributeString("index", "IDX_" & m_property.ParentClass.Name & columnName)
                xmlWriter.WriteEndElement()
            End If

            xmlWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes name and access. With a BackingFieldName, the field itself is mapped with access
        ''' field. Otherwise the property name is used and getAccessorMethod picks the access
        ''' strategy.
        ''' </summary>
        Private Sub writeAccessorMethod(ByVal xmlWriter As XmlTextWriter)
            Dim accessorMethod As String = m_tProperty.BackingFieldName
            If String.IsNullOrEmpty(accessorMethod) Then
                xmlWriter.WriteAttributeString("name", m_tProperty.Name)
                xmlWriter.WriteAttributeString("access", getAccessorMethod(m_tProperty))
            Else
                xmlWriter.WriteAttributeString("name", accessorMethod)
                xmlWriter.WriteAttributeString("access", "field")
            End If
        End Sub

        ''' <summary>
        ''' Writes optimistic-lock false only when the property's attribute disables it. Otherwise
        ''' the attribute is omitted and NHibernate's default applies.
        ''' </summary>
        Friend Shared Sub writeOptimisticLock(ByVal classProperty As ClassProperty, ByVal xmlWriter As XmlTextWriter)
            Dim propertyAttr As Attributes.PropertyAttribute = classProperty.Template.Attributes.Get(Of Attributes.PropertyAttribute)()

            If Not propertyAttr.UseOptimisticLock Then
                xmlWriter.WriteAttributeString("optimistic-lock", "false")
            End If
        End Sub

        ''' <summary>
        ''' Maps a property to an NHibernate access string. An interface owner or a missing backing
        ''' field gives property, and entity lists get the assembly-qualified name of
        ''' PropertyAccessor. Otherwise each naming strategy is tried in order, and the first whose
        ''' field name equals the backing field wins. Example: for Name, camelcase and lowercase
        ''' both give name, so camelcase is chosen; for FirstName, m_FirstName gives
        ''' field.pascalcase-m-underscore.
        ''' </summary>
        Friend Shared Function getAccessorMethod(ByVal tProperty As PropertyTemplate) As String
            ' A Static local keeps one accessor for all calls, and only its type is used.
            Static accessor As New PropertyAccessor
            Dim backingFieldName As String = ""
            If Not tProperty.BackingField Is Nothing Then
                backingFieldName = tProperty.BackingField.Name
            End If

            Dim strategy As String = ""
            Select Case True
                Case tProperty.OuterClass.EntityType.IsInterface
                    strategy = "property"
                Case tProperty.BackingField Is Nothing
                    strategy = "property"
                Case tProperty.IsEntityList
                    strategy = accessor.GetType.FullName & ", " & accessor.GetType.Assembly.GetName.Name
                Case New NHibernate.Properties.CamelCaseStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.camelcase"
                Case New NHibernate.Properties.LowerCaseStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.lowercase"
                Case New NHibernate.Properties.CamelCaseUnderscoreStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.camelcase-underscore"
                Case New NHibernate.Properties.LowerCaseUnderscoreStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.lowercase-underscore"
                Case New NHibernate.Properties.PascalCaseMUnderscoreStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.pascalcase-m-underscore"
                Case New NHibernate.Properties.PascalCaseUnderscoreStrategy().GetFieldName(tProperty.Name) = backingFieldName
                    strategy = "field.pascalcase-underscore"
                Case Else
                    'By default use acces via property
                    strategy = "property"
            End Select

            Return strategy
        End Function

        ''' <summary>
        ''' Returns the type name plus the assembly's simple name, without version or culture, e.g.
        ''' MyApp.Customer, MyApp.
        ''' </summary>
        Friend Shared Function getFullyQualifiedName(ByVal classType As Type) As String
            Return classType.FullName & ", " & classType.Assembly.GetName.Name
        End Function

        ''' <summary>
        ''' Writes attributeName as this property's CLR type. A Guid is written as Guid when the
        ''' target supports it; otherwise String is written with a length of 40.
        ''' </summary>
        Friend Sub writeTypeDef(ByVal attributeName As String, ByRef xmlWriter As XmlTextWriter)
            If m_propertyType.Equals(GetType(Guid)) Then
                If DataBridge.Instance.TargetDatabase.IsGuidSupported Then
                    xmlWriter.WriteAttributeString(attributeName, GetType(Guid).FullName)
                Else
                    xmlWriter.WriteAttributeString(attributeName, GetType(String).FullName)
                    xmlWriter.WriteAttributeString("length", 40.ToString)
                End If
            Else
                xmlWriter.WriteAttributeString(attributeName, m_propertyType.FullName)
            End If
        End Sub

        ''' <summary>
        ''' Same Guid handling as writeTypeDef, for callers that hold no PropertyWriter.
        ''' </summary>
        Friend Shared Sub writeGuidTypeDef(ByVal attributeName As String, ByRef xmlWriter As XmlTextWriter)
            If DataBridge.Instance.TargetDatabase.IsGuidSupported Then
                xmlWriter.WriteAttributeString(attributeName, GetType(Guid).FullName)
            Else
                xmlWriter.WriteAttributeString(attributeName, GetType(String).FullName)
                xmlWriter.WriteAttributeString("length", 40.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Joins source and target with a double underscore, e.g. Order__Customer.
        ''' </summary>
        Friend Shared Sub writeForeignKey(ByVal source As String, ByVal target As String, ByVal xmlWriter As XmlTextWriter)
            Dim fkName As String = String.Format("{0}__{1}", source, target)
            xmlWriter.WriteAttributeString("foreign-key", fkName)
        End Sub
    End Class
End Namespace
