' Writes NHibernate .hbm.xml mapping files, one per entity class, from the program's entity model.
' AssemblyWriter.writeMappingsFor walks the class list in three passes: first the interfaces that
' are not value objects, through InterfaceWriter, then classes that have subclasses, then every
' class not yet written, each paired with its first non-interface superclass. A list of written
' classes lets each later pass skip what an earlier pass already covered. Each ClassWriter picks
' an element kind from the class's mapping strategy and its place in the hierarchy. Subclass
' elements name their superclass in an extends attribute, so they can sit in files of their own,
' and properties are handed to PropertyWriter.
Imports System
Imports System.Xml
Imports System.Text
Imports System.IO


Namespace NH

  Friend Class AssemblyWriter
    Implements IAssemblyWriter

    ''' <summary>
    ''' The passes must run in this order. The first pass marks the implementors of mapped
    ''' interfaces as written, because InterfaceWriter nests them in the interface's file, and the
    ''' second marks hierarchy roots, so the third writes only what is left.
    ''' </summary>
    Friend Overloads Sub writeMappingsFor(ByVal classes As EntityClassList, ByVal selectedDatabase As Databases.AbstractDatabase, ByVal outputFolder As String) Implements IAssemblyWriter.writeMappingsFor
      Dim writtenClasses As New EntityClassList
      For Each cls As EntityClass In classes
        ' Value-object interfaces are not written in this pass; they fall through to the later
        ' passes, and writeHeader also repeats the mapped ones in other files.
        If cls.Template.EntityType.IsInterface Then
          If cls.Template.IsValueObject Then
            Continue For
          End If

          Trace.TraceInformation("Processing {0}...", cls.Template.EntityType.FullName)
          Dim ifWriter As New InterfaceWriter(cls, Nothing)
          ifWriter.writeXml(outputFolder)
          writtenClasses.Add(cls)
          ' A mapped interface's file holds its implementing classes too.
          If cls.TableMappingStrategy <> EntityClass.MappingStrategy.Unmapped Then writtenClasses.AddRange(cls.SubClasses)
        End If
      Next

      For Each cls As EntityClass In classes
        If writtenClasses.Contains(cls) Then Continue For
        ' A class with subclasses is written as a hierarchy root with no superclass passed, even
        ' when it has superclasses of its own.
        If cls.SubClasses.Count = 0 Then Continue For

        Trace.TraceInformation("Processing {0}...", cls.Template.EntityType.FullName)
        Dim clsWriter As New ClassWriter(cls, Nothing)
        clsWriter.writeXml(outputFolder)
        writtenClasses.Add(cls)
      Next

      For Each cls As EntityClass In classes
        If writtenClasses.Contains(cls) Then Continue For

        ' Takes the first superclass that is not an interface. With none it is Nothing, and
        ' writeXml treats the class as having no mapped superclass.
        Dim superClass As EntityClass = Nothing
        For Each superClass In cls.SuperClasses
          If superClass.Template.EntityType.IsInterface = False Then
            Exit For
          End If
        Next
        ' A full loop without Exit For leaves the loop variable on the last superclass, which is
        ' then an interface, so it is cleared here.
        If superClass IsNot Nothing AndAlso superClass.Template.EntityType.IsInterface Then superClass = Nothing
        Trace.TraceInformation("Processing {0}...", cls.Template.EntityType.FullName)
        Dim clsWriter As New ClassWriter(cls, superClass)
        clsWriter.writeXml(outputFolder)
      Next
    End Sub

    ''' <summary>
    ''' False, with a warning for each fault, when a class to be mapped has no primary key, or one
    ''' of its entity or entity-list properties that is not a Composition refers to a class that is
    ''' not among the classes.
    ''' </summary>
    Public Function ValidateMappings(ByVal classes As EntityClassList) As Boolean Implements IAssemblyWriter.ValidateMappings
      Dim isValid As Boolean = True
      For Each cls As EntityClass In classes
        ' Unmapped classes and entity lists get no table of their own, so they are not checked.
        If cls.TableMappingStrategy = EntityClass.MappingStrategy.Unmapped OrElse cls.IsEntityList Then Continue For
        If cls.PrimaryKey Is Nothing Then
          Trace.TraceWarning("{0} has no primary key.", cls.FullName)
          isValid = False
        End If
        For Each prop As ClassProperty In cls.Properties
          If Not (prop.Template.IsEntity Or prop.Template.IsEntityList) Then Continue For
          ' Composition references are skipped, so their referred class need not be in the list.
          If prop.Template.Attributes.Get(Of Domain.Attributes.EntityAttribute)().Relationship = Domain.Attributes.EntityAttribute.RelationshipType.Composition Then Continue For
          Dim referredType As Type = prop.Template.PropertyType
          ' For a list property the class that must be present is the list's element class, not
          ' the list type itself.
          If prop.Template.IsEntityList Then referredType = DirectCast(prop.Template.InnerClass, Domain.Templates.EntityListTemplate).InnerClass.EntityType
          If classes.GetItem(referredType) Is Nothing Then
            Trace.TraceWarning("{0} refers to {1}, which is not among the classes.", prop.Template.FullName, referredType.FullName)
            isValid = False
          End If
        Next
      Next
      ' Checking goes on after a fault, so one run logs every warning.
      Return isValid
    End Function

  End Class


  ''' <summary>
  ''' Writes the mapping element for one entity class; m_superClass is the parent used for subclass
  ''' and joined-subclass elements and may be Nothing.
  ''' </summary>
  Friend Class ClassWriter
    Private m_class As EntityClass
    Private m_superClass As EntityClass
    Private Shared s_isExpired As Boolean

    Friend Sub New(ByVal entityClass As EntityClass, ByVal superClass As EntityClass)
      m_class = entityClass
      m_superClass = superClass
      s_isExpired = MyApplication.IsStarted
    End Sub


    ''' <summary>
    ''' Opens the hibernate-mapping root element and leaves it open; the caller must close it with
    ''' WriteEndElement after the class elements. The comment carries the current time, so files
    ''' from runs at different times differ.
    ''' </summary>
    Friend Shared Sub writeHbmRootXml(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteComment("Created by TrueView DataBridge at " + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"))
      xmlWriter.WriteStartElement("hibernate-mapping")
      xmlWriter.WriteAttributeString("xmlns", "urn:nhibernate-mapping-2.2")
    End Sub

    Friend Sub writeXml(ByVal outputFolder As String)
      ' Entity lists get no file, so the dispatch in writeXml(xmlWriter) never sees them when
      ' called from here.
      If m_class.IsEntityList Then
        Return
      End If
      ' For example a template whose FullName is Sales.Order gives Sales.Order.hbm.xml in
      ' outputFolder; an existing file of that name is overwritten.
      Dim fileName As String = Path.Combine(outputFolder, m_class.Template.FullName & ".hbm.xml")
      Dim xmlWriter As New XmlTextWriter(fileName, Encoding.Default)
      xmlWriter.Formatting = Formatting.Indented
      ' The Finally closes the file even when writing throws, and whatever was written so far
      ' stays on disk.
      Try
        writeHbmRootXml(xmlWriter)
        writeXml(xmlWriter)
        ' Closes the hibernate-mapping element opened by writeHbmRootXml.
        xmlWriter.WriteEndElement()
      Finally
        xmlWriter.Flush()
        xmlWriter.Close()
      End Try
    End Sub

    Friend Sub writeXml(ByVal xmlWriter As XmlTextWriter)
      ' A superclass counts only when it is mapped; an absent or unmapped one makes a subclass
      ' fall back to a standalone class element.
      Dim hasSuperClass As Boolean = Not m_superClass Is Nothing AndAlso m_superClass.TableMappingStrategy <> EntityClass.MappingStrategy.Unmapped
      ' An unmapped class still gets a file holding only the root element, since
      ' writeXml(outputFolder) writes the root before this dispatch.
      Select Case m_class.TableMappingStrategy
        Case EntityClass.MappingStrategy.Unmapped
          ' Skip this class

        Case EntityClass.MappingStrategy.TablePerClassHierarchy
          ' A hierarchy root gets the class element with the discriminator column; its subclasses
          ' are written by their own writers as subclass elements whose discriminator-value is
          ' their FullName.
          Select Case m_class.IsSuperClass
            Case True
              writeClassForTableHierarchy(xmlWriter)
            Case Else
              Select Case m_class.IsSubClass AndAlso hasSuperClass
                Case True
                  writeSubclass(xmlWriter)
                Case Else
                  writeConcreteClass(xmlWriter)
              End Select
          End Select

        ' Under table-per-subclass the root is a plain class element, and each subclass with a
        ' mapped superclass becomes a joined-subclass in its own table, keyed to the superclass.
        Case EntityClass.MappingStrategy.TablePerSubClass
          Select Case m_class.IsSuperClass
            Case True
              writeClassForSubclasses(xmlWriter)
            Case Else
              Select Case m_class.IsSubClass AndAlso hasSuperClass
                Case True
                  writeJoinedSubclass(xmlWriter)
                Case Else
                  writeConcreteClass(xmlWriter)
              End Select
          End Select

      End Select
    End Sub


    ''' <summary>
    ''' Repeats a class element for every mapped value-object interface in the model at the top of
    ''' each file that asks for a header. AssemblyWriter writes the other interfaces to files of
    ''' their own, so repeating them would map them twice.
    ''' </summary>
    Protected Overridable Sub writeHeader(ByVal xmlWriter As XmlTextWriter)
      ' Reads the global class set of DataBridge.Instance, not the list given to AssemblyWriter.
      For Each cls As EntityClass In DataBridge.Instance.EntityClasses
        Select Case cls.Template.EntityType.IsInterface AndAlso cls.Template.IsValueObject
          Case False
            Continue For
          Case True
            Select Case (cls.TableMappingStrategy = EntityClass.MappingStrategy.Unmapped)
              Case True
                Continue For
              Case Else
                Dim clsWriter As New ClassWriter(cls, Nothing)
                ' Passing False stops the nested writer from calling writeHeader again; with True
                ' each value-object mapping would write the header anew and recurse without end.
                clsWriter.writeConcreteClass(xmlWriter, False)
            End Select
        End Select
      Next
    End Sub

    Protected Overridable Sub writeClassForTableHierarchy(ByVal xmlWriter As XmlTextWriter)
      writeHeader(xmlWriter)
      xmlWriter.WriteStartElement("class")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      ' The table name is the class Name passed through the target database's trimTableName.
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      ' Rows of the root class carry its FullName in OBJECT_TYPE; subclass elements use the same
      ' rule, and One2ManyWriter filters on it.
      xmlWriter.WriteAttributeString("discriminator-value", m_class.FullName)
      writeOptimisticLockAttribute(xmlWriter)
      writeCommonClassAttributes(xmlWriter)
      writeFilterForActiveRecords(xmlWriter)
      writePrimaryKeyColumn(xmlWriter)
      ' The discriminator comes after id and before version, the element order the NHibernate
      ' mapping schema requires.
      xmlWriter.WriteStartElement("discriminator")
      xmlWriter.WriteAttributeString("column", withBackticks("OBJECT_TYPE"))
      xmlWriter.WriteAttributeString("type", GetType(String).FullName)
      xmlWriter.WriteEndElement() '</discriminator>
      writeVersionColumn(xmlWriter)
      writeProperties(m_class.Properties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub

    Protected Overridable Sub writeClassForSubclasses(ByVal xmlWriter As XmlTextWriter)
      writeConcreteClass(xmlWriter)
    End Sub

    Protected Sub writePrimaryKeyColumn(ByVal xmlWriter As XmlTextWriter)
      ' <id name="UCID" column="`Class_UCID`" type="System.Int32">
      '   <generator class="native" />
      ' </id>
      xmlWriter.WriteStartElement("id")
      xmlWriter.WriteAttributeString("name", m_class.PrimaryKey.Name)
      ' The column joins the class and key names, for example class Order with key UCID gives
      ' `Order_UCID`; the joined-subclass key columns are built the same way.
      xmlWriter.WriteAttributeString("column", withBackticks(m_class.Name & "_" & m_class.PrimaryKey.Name))
      Dim propWriter As New PropertyWriter(m_class.PrimaryKey)
      propWriter.writeTypeDef("type", xmlWriter)
      xmlWriter.WriteStartElement("generator")

      ' Only the listed integer type names get a database-generated native id; any other key type,
      ' such as System.Guid, must be assigned by the application before saving.
      Select Case m_class.PrimaryKey.Type
        Case "System.Int", "System.Int16", "System.Int32", "System.Int64"
          xmlWriter.WriteAttributeString("class", "native")

        Case Else
          xmlWriter.WriteAttributeString("class", "assigned")

      End Select
      xmlWriter.WriteEndElement() '</generator>
      xmlWriter.WriteEndElement() '</id>
    End Sub

    Protected Sub writeVersionColumn(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("version")
      xmlWriter.WriteAttributeString("name", "Version")  ' via IHasVersion
      xmlWriter.WriteAttributeString("column", withBackticks("VERSION"))  ' via IHasVersion
      xmlWriter.WriteAttributeString("type", GetType(Int64).FullName)
      ' With unsaved-value -1, NHibernate treats an instance whose Version is -1 as new and
      ' inserts it instead of updating it.
      xmlWriter.WriteAttributeString("unsaved-value", "-1")
      xmlWriter.WriteEndElement()
    End Sub

    Protected Overridable Sub writeSubclass(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("subclass")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      xmlWriter.WriteAttributeString("extends", m_superClass.FullyQualifiedName)
      xmlWriter.WriteAttributeString("discriminator-value", m_class.FullName)
      writeCommonClassAttributes(xmlWriter)
      ' Only declared properties are written, because the superclass's element already maps the
      ' inherited ones.
      writeProperties(m_class.Properties.GetDeclaredOnlyProperties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub
    
    Protected Overridable Sub writeJoinedSubclass(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("joined-subclass")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      xmlWriter.WriteAttributeString("extends", m_superClass.FullyQualifiedName)
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      writeCommonClassAttributes(xmlWriter)
      xmlWriter.WriteStartElement("key")
      ' The key column is the subclass's own primary key column, which joins each row to its
      ' superclass row.
      xmlWriter.WriteAttributeString("column", withBackticks(m_class.Name & "_" & m_class.PrimaryKey.Name))
      PropertyWriter.writeForeignKey(m_class.Name, m_superClass.Name, xmlWriter)
      xmlWriter.WriteEndElement()
      writeProperties(m_class.Properties.GetDeclaredOnlyProperties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub
    
    Protected Sub writeConcreteClass(ByVal xmlWriter As XmlTextWriter)
      ' Standalone classes and table-per-subclass roots come through here, so their files carry
      ' the value-object interface header.
      writeConcreteClass(xmlWriter, True)
    End Sub


    Protected Sub writeConcreteClass(ByVal xmlWriter As XmlTextWriter, ByVal includeHeader As Boolean)
      If includeHeader Then
        writeHeader(xmlWriter)
      End If
      xmlWriter.WriteStartElement("class")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      writeOptimisticLockAttribute(xmlWriter)
      writeCommonClassAttributes(xmlWriter)
      writeFilterForActiveRecords(xmlWriter)
      writePrimaryKeyColumn(xmlWriter)
      writeVersionColumn(xmlWriter)
      writeProperties(m_class.Properties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Optimistic locking checks the column written by writeVersionColumn, so every element that
    ''' writes this attribute also writes a version.
    ''' </summary>
    Protected Sub writeOptimisticLockAttribute(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteAttributeString("optimistic-lock", "version")
    End Sub

    ''' <summary>
    ''' NHibernate adds this condition when loading the class, so rows with a DeletedAt value are
    ''' not returned.
    ''' </summary>
    Friend Sub writeFilterForActiveRecords(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteAttributeString("where", "DeletedAt IS NULL")
    End Sub

    ''' <summary>
    ''' dynamic-update sends only changed columns in UPDATE statements, inserts list every column,
    ''' and lazy lets NHibernate hand out proxies that load on first use.
    ''' </summary>
    Protected Sub writeCommonClassAttributes(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteAttributeString("dynamic-update", "true")
      xmlWriter.WriteAttributeString("dynamic-insert", "false")
      xmlWriter.WriteAttributeString("lazy", "true")
    End Sub

    Protected Sub writeProperties(ByVal properties As ClassPropertyList, ByVal xmlWriter As XmlTextWriter)
      For Each prop As ClassProperty In properties
        ' The key is skipped because writePrimaryKeyColumn already mapped it as the id element.
        If prop Is m_class.PrimaryKey Then Continue For
        Dim propWriter As New PropertyWriter(prop)
        propWriter.writeXml(xmlWriter)
      Next
    End Sub


    ''' <summary>
    ''' NHibernate turns a backticked name into one quoted for the database dialect, for example
    ''' Order becomes `Order`.
    ''' </summary>
    Friend Shared Function withBackticks(ByVal value As String) As String
      Return "`" & value & "`"
    End Function


  End Class  'ClassWriter

End Namespace
