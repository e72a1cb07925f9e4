Imports System.Reflection
Imports Dordania.TrueView.Domain
Imports Dordania.TrueView.Domain.Templates
Imports Dordania.TrueView.DataBridge.Databases

''' <summary>
''' The entity that the workbench explores: loads the entity classes of a domain assembly and
''' writes their mapping files and the schema script into the output directory.
''' </summary>
Public Class DataBridge
    Inherits TransientEntity

    Private Shared s_instance As DataBridge
    Private m_entityClasses As New EntityClassList
    Private m_targetDatabase As AbstractDatabase = AbstractDatabase.All(0)

    ''' <summary>
    ''' Loads the assembly that the settings kept from the last start, when it is still there.
    ''' </summary>
    Private Sub New()
        If IO.File.Exists(AssemblyFilePath) Then m_entityClasses = loadEntityClasses(AssemblyFilePath)
    End Sub

    Public Shared ReadOnly Property Instance() As DataBridge
        Get
            If s_instance Is Nothing Then s_instance = New DataBridge
            Return s_instance
        End Get
    End Property

#Region " Properties "

    ''' <summary>
    ''' Setting it loads the assembly and makes an entity class of each exported type whose
    ''' template is an entity or entity-list template.
    ''' </summary>
    Public Property AssemblyFilePath() As String
        Get
            Return My.Settings.AssemblyFilePath
        End Get
        Set(ByVal value As String)
            m_entityClasses = loadEntityClasses(value)
            My.Settings.AssemblyFilePath = value
        End Set
    End Property

    Public Property OutputDirectory() As String
        Get
            Return My.Settings.OutputDirectory
        End Get
        Set(ByVal value As String)
            My.Settings.OutputDirectory = value
        End Set
    End Property

    Public Property TargetDatabase() As AbstractDatabase
        Get
            Return m_targetDatabase
        End Get
        Set(ByVal value As AbstractDatabase)
            m_targetDatabase = value
        End Set
    End Property

    Public ReadOnly Property EntityClasses() As EntityClassList
        Get
            Return m_entityClasses
        End Get
    End Property

    ''' <summary>
    ''' The rows of the relationship grid: the relationship of every entity or entity-list
    ''' property, a relationship that two properties share once.
    ''' </summary>
    Public ReadOnly Property Relationships() As List(Of PropertyRelationship)
        Get
            Dim rows As New List(Of PropertyRelationship)
            For Each cls As EntityClass In m_entityClasses
                For Each prop As ClassProperty In cls.Properties
                    If (prop.Template.IsEntity Or prop.Template.IsEntityList) AndAlso Not rows.Contains(prop.Relationship) Then rows.Add(prop.Relationship)
                Next
            Next
            Return rows
        End Get
    End Property

#End Region

#Region " Actions "

    ''' <summary>
    ''' Writes one mapping file per entity class, when the classes hold what the mappings need;
    ''' else tells why and writes nothing.
    ''' </summary>
    Public Sub WriteMappings()
        Dim writer As IAssemblyWriter = New NH.AssemblyWriter
        Dim warnings As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(warnings)
        Trace.Listeners.Add(listener)
        Try
            If Not writer.ValidateMappings(m_entityClasses) Then
                listener.Flush()
                Throw New InvalidOperationException("No mapping was written:" & Environment.NewLine & warnings.ToString())
            End If
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        writer.writeMappingsFor(m_entityClasses, m_targetDatabase, OutputDirectory)
    End Sub

    ''' <summary>
    ''' Writes the schema script of the mapping files in the output directory.
    ''' </summary>
    Public Sub WriteSchema()
        Dim writer As IDatabaseSchemaWriter = New NH.SchemaWriter
        writer.writeSchemaFor(m_entityClasses, m_targetDatabase, OutputDirectory)
    End Sub

#End Region

    Private Shared Function loadEntityClasses(ByVal assemblyFile As String) As EntityClassList
        Dim classes As New EntityClassList
        For Each exportedType As Type In Assembly.LoadFrom(assemblyFile).GetExportedTypes()
            Dim template As EntityTemplate = TryCast(MyApplication.TemplateFactory.GetTemplate(exportedType), EntityTemplate)
            If template IsNot Nothing Then classes.Add(New EntityClass(template))
        Next
        Return classes
    End Function

End Class
