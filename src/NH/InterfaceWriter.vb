' Writes the mapping for an interface as a hierarchy root and nests each implementing class inside
' it, so the whole hierarchy lands in the interface's file. It reuses ClassWriter's dispatch and
' helpers and replaces only the root and subclass elements. writeImplementorClasses creates one
' InterfaceWriter per non-interface subclass and passes this interface as its superclass. That
' writer's dispatch then picks the element from the implementor's own mapping strategy.
Imports System.Xml


Namespace NH

  Friend Class InterfaceWriter
    Inherits ClassWriter
    ''' <summary>
    ''' The base class keeps its fields private, so these copies give the overrides the same class
    ''' and superclass.
    ''' </summary>
    Private m_class As EntityClass
    Private m_superClass As EntityClass


    Friend Sub New(ByVal entityClass As EntityClass, ByVal superClass As EntityClass)
      MyBase.New(entityClass, superClass)
      m_class = entityClass
      m_superClass = superClass
    End Sub


    ''' <summary>
    ''' Unlike the base version, this root writes no header, no active-record filter and no
    ''' properties, only id, discriminator, version and the nested implementors.
    ''' </summary>
    Protected Overrides Sub writeClassForTableHierarchy(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("class")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      xmlWriter.WriteAttributeString("discriminator-value", m_class.FullName)
      writeOptimisticLockAttribute(xmlWriter)
      writeCommonClassAttributes(xmlWriter)
      writePrimaryKeyColumn(xmlWriter)
      xmlWriter.WriteStartElement("discriminator")
      xmlWriter.WriteAttributeString("column", withBackticks("OBJECT_TYPE"))
      xmlWriter.WriteAttributeString("type", GetType(String).FullName)
      xmlWriter.WriteEndElement() '</discriminator>
      writeVersionColumn(xmlWriter)
      ' Implementors are written while the class element is still open, so they end up nested
      ' inside it.
      writeImplementorClasses(xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub

    Protected Overrides Sub writeClassForSubclasses(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("class")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      writeOptimisticLockAttribute(xmlWriter)
      writeCommonClassAttributes(xmlWriter)
      writePrimaryKeyColumn(xmlWriter)
      writeVersionColumn(xmlWriter)
      writeImplementorClasses(xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub

    Private Sub writeImplementorClasses(ByVal xmlWriter As XmlTextWriter)
      ' Sub-interfaces are skipped; only concrete implementors are nested.
      For Each cls As EntityClass In m_class.SubClasses
        If Not cls.Template.EntityType.IsInterface Then
          Dim clsWriter As New InterfaceWriter(cls, m_class)
          clsWriter.writeXml(xmlWriter)
        End If
      Next
    End Sub

    Protected Overrides Sub writeSubclass(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("subclass")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      xmlWriter.WriteAttributeString("extends", m_superClass.FullyQualifiedName)
      xmlWriter.WriteAttributeString("discriminator-value", m_class.FullName)
      writeCommonClassAttributes(xmlWriter)
      ' All properties, inherited ones included, are written because the interface root maps none
      ' of its own.
      writeProperties(m_class.Properties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub

    Protected Overrides Sub writeJoinedSubclass(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("joined-subclass")
      xmlWriter.WriteAttributeString("name", m_class.FullyQualifiedName)
      xmlWriter.WriteAttributeString("extends", m_superClass.FullyQualifiedName)
      Dim tableName As String = DataBridge.Instance.TargetDatabase.trimTableName(m_class.Name)
      xmlWriter.WriteAttributeString("table", withBackticks(tableName))
      writeCommonClassAttributes(xmlWriter)
      xmlWriter.WriteStartElement("key")
      ' The key column is named from the implementor and its primary key, for example
      ' `Customer_UCID`, and links the implementor's table to the interface's table.
      xmlWriter.WriteAttributeString("column", withBackticks(m_class.Name & "_" & m_class.PrimaryKey.Name))
      PropertyWriter.writeForeignKey(m_class.Name, m_superClass.Name, xmlWriter)
      xmlWriter.WriteEndElement()
      writeProperties(m_class.Properties, xmlWriter)
      xmlWriter.WriteEndElement()
    End Sub


  End Class

End Namespace
