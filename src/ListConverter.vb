Imports System.ComponentModel

''' <summary>
''' Offers and parses the values that the user picks in the workbench: a database for the target,
''' a property of the loaded classes for a relationship's partner.
''' </summary>
Friend Class ListConverter
    Inherits TypeConverter
    Private m_type As Type

    Public Sub New(ByVal type As Type)
        m_type = type
    End Sub

    Private Function getValues() As Collections.IList
        If m_type IsNot GetType(ClassProperty) Then Return Databases.AbstractDatabase.All
        Dim properties As New List(Of ClassProperty)
        For Each cls As EntityClass In DataBridge.Instance.EntityClasses
            properties.AddRange(cls.Properties)
        Next
        Return properties
    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection(getValues())
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    ''' <summary>
    ''' The value whose text is the given one; Nothing for an empty text.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String AndAlso CStr(value) = "" Then Return Nothing
        For Each item As Object In getValues()
            If item.ToString() = CStr(value) Then Return item
        Next
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

End Class
