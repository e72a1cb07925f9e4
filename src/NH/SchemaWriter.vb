Imports Dordania.TrueView.DataBridge.Databases
Imports Dordania.TrueView.Domain.Assemblies
Imports Dordania.TrueView.Domain.Templates
Imports NHibernate.Tool.hbm2ddl

Namespace NH
    ''' <summary>
    ''' Produces a SQL schema script for the classes. It loads their hbm.xml files from the output
    ''' folder into an NHibernate configuration and runs SchemaExport on it.
    ''' </summary>
    Friend Class SchemaWriter
        Implements IDatabaseSchemaWriter

        ''' <summary>
        ''' Assembly path taken from DataBridge at the start of writeSchemaFor.
        ''' assemblyResolve_handler reads it to find the directory to search.
        ''' </summary>
        Private m_assemblyFilePath As String = ""

        Public Sub writeSchemaFor(ByVal classes As EntityClassList, ByVal selectedDatabase As AbstractDatabase, ByVal outputFolder As String) Implements IDatabaseSchemaWriter.writeSchemaFor
            m_assemblyFilePath = DataBridge.Instance.AssemblyFilePath

            ' handling AssemblyResolved Event of AppDomain
            Dim appDomain As AppDomain = AppDomain.CurrentDomain
            ' The handler is attached before LoadFrom and before mappings are read, so assemblies
            ' the target depends on can be found next to it while types are resolved.
            AddHandler appDomain.AssemblyResolve, AddressOf assemblyResolve_handler

            Dim targetAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(m_assemblyFilePath)

            'Adds config properties
            Dim configurationProperties As New Dictionary(Of String, String)
            ' Dialect, driver and connection provider must be in the configuration before
            ' SchemaExport is built from it.
            setConfigProperties(selectedDatabase, configurationProperties)

            'Instantiate schema generator
            Dim nhConfig As New NHibernate.Cfg.Configuration
            nhConfig.AddProperties(configurationProperties)

            'Load mappings documents (hbm.xml) in proper order
            loadHbmFiles(classes, outputFolder, nhConfig)

            Dim schema As New SchemaExport(nhConfig)

            ' The script name is the assembly name plus the database name with spaces removed.
            ' Example: Shop and My Db give Shop_MyDb.sql in the output folder.
            Dim outputFile As String = String.Format("{0}_{1}.sql", targetAssembly.GetName().Name, selectedDatabase.Name.Replace(" ", ""))
            outputFile = System.IO.Path.Combine(outputFolder, outputFile)
            schema.SetOutputFile(outputFile)

            ' Execute(True, False, False) prints the script, does not run it against a database,
            ' and creates rather than only drops. SetOutputFile also writes the script to the
            ' file.
            Trace.TraceInformation("Generating schema...")
            'Export schema
            schema.Execute(True, False, False)
            ' Detaching balances the AddHandler above, so later resolves in this AppDomain no
            ' longer search this path.
            RemoveHandler appDomain.AssemblyResolve, AddressOf assemblyResolve_handler
        End Sub

        ''' <summary>
        ''' Handles a failed assembly load by letting AssemblyResolver search the directory of
        ''' m_assemblyFilePath.
        ''' </summary>
        Private Function assemblyResolve_handler(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
            ' getting full path of an assembly that cannot resolve
            Dim resolver As New AssemblyResolver
            Return resolver.Resolve(sender, args, System.IO.Path.GetDirectoryName(m_assemblyFilePath))
        End Function

        ''' <summary>
        ''' Adds one mapping file per class, named from the template FullName plus .hbm.xml, in the
        ''' order GetClassesInDependencyOrder returns. A missing file is traced as a warning and
        ''' skipped, so the script lacks that class's mapping.
        ''' </summary>
        Private Sub loadHbmFiles(ByVal classes As EntityClassList, ByVal hbmDirectory As String, ByVal nhConfig As NHibernate.Cfg.Configuration)
            For Each cls As EntityClass In classes.GetClassesInDependencyOrder
                Console.WriteLine(cls.FullName)

                Dim xmlFile As String = System.IO.Path.Combine(hbmDirectory, cls.Template.FullName & ".hbm.xml")

                'Load Hbm file
                If System.IO.File.Exists(xmlFile) Then
                    Trace.TraceInformation("Loading {0}...", xmlFile)
                    nhConfig.AddXmlFile(xmlFile)
                Else
                    Trace.TraceWarning("{0} is missing. The final schema may be incomplete.", xmlFile)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Picks the NHibernate dialect and driver from the concrete database class. Select Case
        ''' True uses the first TypeOf match, and any other database falls back to the generic
        ''' dialect with the ODBC driver. Add throws on a duplicate key, so the dictionary must not
        ''' already hold these entries.
        ''' </summary>
        Private Sub setConfigProperties( _
            ByVal targetDatabase As AbstractDatabase, _
            ByRef configProperties As Dictionary(Of String, String))

            Dim dialect As Type
            Dim driverClass As Type
            Select Case True
                Case TypeOf targetDatabase Is DB2
                    dialect = GetType(NHibernate.Dialect.DB2Dialect)
                    driverClass = GetType(NHibernate.Driver.DB2Driver)
                Case TypeOf targetDatabase Is Firebird
                    dialect = GetType(NHibernate.Dialect.FirebirdDialect)
                    driverClass = GetType(NHibernate.Driver.FirebirdDriver)
                Case TypeOf targetDatabase Is SQLServer2005
                    dialect = GetType(NHibernate.Dialect.MsSql2005Dialect)
                    driverClass = GetType(NHibernate.Driver.SqlClientDriver)
                Case TypeOf targetDatabase Is SQLServer2000
                    dialect = GetType(NHibernate.Dialect.MsSql2000Dialect)
                    driverClass = GetType(NHibernate.Driver.SqlClientDriver)
                Case TypeOf targetDatabase Is SQLServer7
                    dialect = GetType(NHibernate.Dialect.MsSql7Dialect)
                    driverClass = GetType(NHibernate.Driver.SqlClientDriver)
                Case TypeOf targetDatabase Is MySQL
                    dialect = GetType(NHibernate.Dialect.MySQLDialect)
                    driverClass = GetType(NHibernate.Driver.MySqlDataDriver)
                Case TypeOf targetDatabase Is Oracle
                    dialect = GetType(NHibernate.Dialect.Oracle8iDialect)
                    driverClass = GetType(NHibernate.Driver.OracleClientDriver)
                Case TypeOf targetDatabase Is Oracle9i
                    dialect = GetType(NHibernate.Dialect.Oracle9iDialect)
                    driverClass = GetType(NHibernate.Driver.OracleClientDriver)
                Case TypeOf targetDatabase Is PostgreSQL
                    dialect = GetType(NHibernate.Dialect.PostgreSQLDialect)
                    driverClass = GetType(NHibernate.Driver.NpgsqlDriver)
                Case TypeOf targetDatabase Is PostgreSQL81
                    dialect = GetType(NHibernate.Dialect.PostgreSQL81Dialect)
                    driverClass = GetType(NHibernate.Driver.NpgsqlDriver)
                Case TypeOf targetDatabase Is SQLite
                    dialect = GetType(NHibernate.Dialect.SQLiteDialect)
                    driverClass = GetType(NHibernate.Driver.SQLiteDriver)
                Case TypeOf targetDatabase Is Sybase
                    dialect = GetType(NHibernate.Dialect.SybaseASE15Dialect)
                    driverClass = GetType(NHibernate.Driver.SybaseAseClientDriver)
                Case Else
                    dialect = GetType(NHibernate.Dialect.GenericDialect)
                    driverClass = GetType(NHibernate.Driver.OdbcDriver)
            End Select
            configProperties.Add("dialect", dialect.FullName)
            configProperties.Add("connection.driver_class", driverClass.FullName)

            configProperties.Add("connection.provider", "NHibernate.Connection.DriverConnectionProvider")
        End Sub

    End Class
End Namespace
