' Writes an idbag that maps a one-to-many collection through a link table, with a many-to-many
' element pointing at the far side. writeXml resolves the parent class, the list template and the
' class at the other end into fields, then calls writeList, which reads them. When no class
' matches, a warning is logged and nothing is written for the property.
Imports System
Imports System.Xml

Namespace NH

  Friend Class One2ManyLinkWriter
    Private m_property As ClassProperty
    Private m_tProperty As Domain.Templates.PropertyTemplate
    Private m_parentClass As EntityClass
    Private m_ManyToManyClass As EntityClass
    Private m_tEntityList As Domain.Templates.EntityListTemplate


    Friend Sub New(ByVal collectionProperty As ClassProperty)
      m_property = collectionProperty
      m_tProperty = m_property.Template
    End Sub


    Friend Sub writeXml(ByVal xmlWriter As XmlTextWriter)
      m_parentClass = m_property.ParentClass
      m_tEntityList = MyApplication.TemplateFactory.GetTemplate(m_tProperty.PropertyType)
      ' Without a target property, the other end is the list's element class; with one, it is the
      ' class that owns the target property.
      If m_property.Relationship.Target Is Nothing Then
        m_ManyToManyClass = DataBridge.Instance.EntityClasses.GetItem(m_tEntityList.InnerClass.EntityType)
      Else
        m_ManyToManyClass = DataBridge.Instance.EntityClasses.GetItem(m_property.Relationship.Target.ParentClass.Template.EntityType)
      End If

      If m_ManyToManyClass Is Nothing Then
        Trace.TraceWarning("Cannot find a matching class for [" & m_tProperty.FullName & "]")
        Return
      End If

      writeList(xmlWriter)
    End Sub

    Private Sub writeList(ByVal xmlWriter As XmlTextWriter)
      Dim columnName As String
      Dim tableName As String

      xmlWriter.WriteStartElement("idbag")

      If String.IsNullOrEmpty(m_tProperty.BackingFieldName) Then
        xmlWriter.WriteAttributeString("name", m_tProperty.Name)
        xmlWriter.WriteAttributeString("access", PropertyWriter.getAccessorMethod(m_tProperty))
      Else
        xmlWriter.WriteAttributeString("name", m_tProperty.BackingFieldName)
        xmlWriter.WriteAttributeString("access", "field")
      End If
      xmlWriter.WriteAttributeString("generic", "true")
      tableName = m_property.Relationship.ToString
      tableName = DataBridge.Instance.TargetDatabase.trimTableName(tableName)
      xmlWriter.WriteAttributeString("table", ClassWriter.withBackticks(tableName))
      xmlWriter.WriteAttributeString("cascade", "none")
      ' Unlike Many2ManyWriter, this idbag always has inverse false and no optimistic-lock
      ' attribute, so this side is the one that writes the link rows.
      xmlWriter.WriteAttributeString("inverse", "false")

      xmlWriter.WriteAttributeString("lazy", "true")

      ' Start: <collection-id>.
      xmlWriter.WriteStartElement("collection-id")
      ' Each link row gets a GUID key in column UID from guid.comb, since an idbag needs one per
      ' row.
      xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks("UID"))
      PropertyWriter.writeGuidTypeDef("type", xmlWriter)
      ' Start: <generator>...</generator>.
      xmlWriter.WriteStartElement("generator")
      xmlWriter.WriteAttributeString("class", "guid.comb")
      xmlWriter.WriteEndElement() '</generator>
      ' Finish: <collection-id>.
      xmlWriter.WriteEndElement()

      columnName = m_parentClass.Template.Name & "_" & m_parentClass.PrimaryKey.Name

      ' Start: <key>, column and foreign-key.
      xmlWriter.WriteStartElement("key")
      ' The prefixes separate the two columns when the parent is also the class at the other end,
      ' for example Outer_Node_UCID and Inner_Node_UCID for a Node list on Node with key UCID.
      If m_parentClass Is m_ManyToManyClass Then
        columnName = "Outer_" & columnName
      End If
      columnName = DataBridge.Instance.TargetDatabase.trimColumnName(columnName)
      xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))

      PropertyWriter.writeForeignKey(tableName, m_ManyToManyClass.Name, xmlWriter)
      ' Finish: <key>.
      xmlWriter.WriteEndElement()

      ' Start: <many-to-many>.
      xmlWriter.WriteStartElement("many-to-many")
      xmlWriter.WriteAttributeString("class", PropertyWriter.getFullyQualifiedName(m_tEntityList.InnerClass.EntityType))

      ' The element column names the element class and its key, for example Item_UCID for element
      ' class Item with key UCID.
      columnName = m_tEntityList.InnerClass.Name & "_" & m_tEntityList.InnerClass.PrimaryKey.Name
      If m_parentClass Is m_ManyToManyClass Then
        columnName = "Inner_" & columnName
      End If
      columnName = DataBridge.Instance.TargetDatabase.trimColumnName(columnName)

      xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))
      xmlWriter.WriteAttributeString("fetch", "join")
      ' The element side's foreign key is named from the link table and the parent class, so the
      ' two foreign keys of the table get different names.
      PropertyWriter.writeForeignKey(tableName, m_parentClass.Name, xmlWriter)

      xmlWriter.WriteEndElement() '</many-to-many>

      xmlWriter.WriteEndElement() '</idbag>
    End Sub

    
  End Class

End Namespace
