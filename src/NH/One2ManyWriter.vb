' Writes an inverse bag with a one-to-many element for a list property whose elements keep the
' foreign key in their own table. writeXml resolves the parent class, the list template and the
' element class into fields before writeList reads them. The key column name is derived from how
' the element class refers back to the class that declares the property.
Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Xml

Namespace NH

  Friend Class One2ManyWriter
    Private m_property As ClassProperty
    Private m_tProperty As Domain.Templates.PropertyTemplate
    Private m_parentClass As EntityClass
    Private m_innerClass As EntityClass
    Private m_tEntityList As Domain.Templates.EntityListTemplate


    Friend Sub New(ByVal listProperty As ClassProperty)
      Me.m_property = listProperty
      m_tProperty = listProperty.Template
    End Sub


    Friend Sub writeXml(ByVal xmlWriter As XmlTextWriter)
      m_parentClass = m_property.ParentClass
      m_tEntityList = MyApplication.TemplateFactory.GetTemplate(m_property.Template.PropertyType)
      m_innerClass = DataBridge.Instance.EntityClasses.GetItem(m_tEntityList.InnerClass.EntityType)
      writeList(xmlWriter)
    End Sub

    Private Sub writeList(ByVal xmlWriter As XmlTextWriter)
      xmlWriter.WriteStartElement("bag")
      If String.IsNullOrEmpty(m_tProperty.BackingFieldName) Then
        xmlWriter.WriteAttributeString("name", m_tProperty.Name)
        xmlWriter.WriteAttributeString("access", PropertyWriter.getAccessorMethod(m_tProperty))
      Else
        xmlWriter.WriteAttributeString("name", m_tProperty.BackingFieldName)
        xmlWriter.WriteAttributeString("access", "field")
      End If
      xmlWriter.WriteAttributeString("generic", "true")
      xmlWriter.WriteAttributeString("cascade", "none")
      ' Because the bag is inverse, the element side writes the foreign key and this collection
      ' does not.
      xmlWriter.WriteAttributeString("inverse", "true")
      xmlWriter.WriteAttributeString("lazy", "true")
      PropertyWriter.writeOptimisticLock(m_property, xmlWriter)

      ' When the element class and its first superclass both use table-per-class-hierarchy, they
      ' share one table, so the where clause keeps only rows whose OBJECT_TYPE is the element
      ' class's FullName, the discriminator value ClassWriter writes.
      If Me.m_innerClass.SuperClasses.Count > 0 Then
        Dim superClass As EntityClass = Me.m_innerClass.SuperClasses(0)
        If m_innerClass.TableMappingStrategy = EntityClass.MappingStrategy.TablePerClassHierarchy AndAlso superClass.TableMappingStrategy = EntityClass.MappingStrategy.TablePerClassHierarchy Then


          xmlWriter.WriteAttributeString("where", "OBJECT_TYPE='" & Me.m_innerClass.FullName & "'")

        End If
      End If

      xmlWriter.WriteStartElement("key")
      Dim columnName As String
      Dim declaredByClass As EntityClass = m_property.GetDeclaringClass
      Dim declaredByType As Type = declaredByClass.Template.EntityType
      Dim innerClassProperty As ClassProperty = m_innerClass.Properties.GetProperty(declaredByType, True)
      ' Select Case True takes the first case that holds. For declaring class Order with key UCID,
      ' no back-reference gives Order_UCID, a back-reference named Order also gives Order_UCID,
      ' and one named Buyer gives Buyer_Order_UCID.
      Select Case True
        Case innerClassProperty Is Nothing
          columnName = String.Format("{0}_{1}", declaredByType.Name, declaredByClass.PrimaryKey.Name)

        Case innerClassProperty.Name = declaredByType.Name
          columnName = String.Format("{0}_{1}", innerClassProperty.Name, declaredByClass.PrimaryKey.Name)

        Case Else
          columnName = String.Format("{0}_{1}_{2}", innerClassProperty.Name, declaredByType.Name, declaredByClass.PrimaryKey.Name)
      End Select
      columnName = DataBridge.Instance.TargetDatabase.trimColumnName(columnName)

      xmlWriter.WriteAttributeString("column", ClassWriter.withBackticks(columnName))
      ' The foreign key is named from the element type's name and the parent class.
      PropertyWriter.writeForeignKey(m_innerClass.Template.EntityType.Name, m_property.ParentClass.Name, xmlWriter)
      xmlWriter.WriteEndElement()

      xmlWriter.WriteStartElement("one-to-many")
      xmlWriter.WriteAttributeString("class", PropertyWriter.getFullyQualifiedName(m_innerClass.Template.EntityType))

      xmlWriter.WriteEndElement()
      xmlWriter.WriteEndElement() '</bag>
    End Sub


  End Class

End Namespace
