' Writes the bag or idbag element for a many-to-many collection property, stored in a link table
' whose name comes from the property's relationship. writeXml resolves the parent class, the list
' template and the class at the other end and keeps them in fields; only then does it call
' writeList, which reads them. The fields are set again on each writeXml call, and whether this
' property is the relationship's target decides which kind of element it gets.
Imports System
Imports System.Xml

Namespace NH

  Friend Class Many2ManyWriter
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
      m_ManyToManyClass = DataBridge.Instance.EntityClasses.GetItem(m_tProperty.GetManyToManyClass.EntityType)
      writeList(xmlWriter)
    End Sub

    Private Sub writeList(ByVal xmlWriter As XmlTextWriter)
      ' When this property is not the relationship's target it gets an idbag with its own row id;
      ' when it is the target it gets a bag marked inverse, so NHibernate writes the link rows
      ' only from the other end.
      Dim isInverse As Boolean = Not m_property.Relationship.Target Is m_property
      Dim columnName As String
      Dim tableName As String
      Select Case isInverse
        Case True
          xmlWriter.WriteStartElement("idbag")
        Case Else
          xmlWriter.WriteStartElement("bag")
      End Select
      ' With no backing field, the property is reached through the accessor chosen by
      ' PropertyWriter; otherwise the field is named directly and read by field access.
      If String.IsNullOrEmpty(m_tProperty.BackingFieldName) Then
        xmlWriter.WriteAttributeString("name", m_tProperty.Name)
        xmlWriter.WriteAttributeString("access", PropertyWriter.getAccessorMethod(m_tProperty))
      Else
        xmlWriter.WriteAttributeString("name", m_tProperty.BackingFieldName)
        xmlWriter.WriteAttributeString("access", "field")
      End If
      xmlWriter.WriteAttributeString("generic", "true")
      ' The link table name is the relationship's string form trimmed by the target database, and
      ' it is reused in the foreign key names of both columns.
      tableName = m_property.Relationship.ToString
      tableName = DataBridge.Instance.TargetDatabase.trimTableName(tableName)
      xmlWriter.WriteAttributeString("table", ClassWriter.withBackticks(tableName))
      xmlWriter.WriteAttributeString("cascade", "none")
      If Not isInverse Then
        xmlWriter.WriteAttributeString("inverse", "true")
      End If

      xmlWriter.WriteAttributeString("lazy", "true")

      PropertyWriter.writeOptimisticLock(m_property, xmlWriter)

      ' An idbag needs a surrogate key for each link row; here it is a GUID column UID filled by
      ' NHibernate's guid.comb generator.
      If isInverse Then
        ' Start: <collection-id>.
        xmlWriter.WriteStartElement("collection-id")
        xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks("UID"))
        PropertyWriter.writeGuidTypeDef("type", xmlWriter)
        ' Start: <generator>...</generator>.
        xmlWriter.WriteStartElement("generator")
        xmlWriter.WriteAttributeString("class", "guid.comb")
        xmlWriter.WriteEndElement() '</generator>
        ' Finish: <collection-id>.
        xmlWriter.WriteEndElement()
      End If


      columnName = m_parentClass.Template.Name & "_" & m_parentClass.PrimaryKey.Name

      ' Start: <key>, column and foreign-key.
      xmlWriter.WriteStartElement("key")
      ' When the parent is also the class at the other end, the prefixes keep the two columns
      ' apart, for example Outer_Person_UCID and Inner_Person_UCID for a Person list on Person
      ' with key UCID.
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
      ' The element class is the list template's inner class, and its column is built from that
      ' class's name and primary key name.
      xmlWriter.WriteAttributeString("class", PropertyWriter.getFullyQualifiedName(m_tEntityList.InnerClass.EntityType))

      columnName = m_tEntityList.InnerClass.Name & "_" & m_tEntityList.InnerClass.PrimaryKey.Name
      If m_parentClass Is m_ManyToManyClass Then
        columnName = "Inner_" & columnName
      End If
      columnName = DataBridge.Instance.TargetDatabase.trimColumnName(columnName)
      xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))

      ' fetch join loads the referred rows with a join through the link table instead of a
      ' separate select.
      xmlWriter.WriteAttributeString("fetch", "join")
      PropertyWriter.writeForeignKey(tableName, m_parentClass.Name, xmlWriter)

      xmlWriter.WriteEndElement() '</many-to-many>

      xmlWriter.WriteEndElement() '</idbag> or </bag>
    End Sub

  End Class

End Namespace
