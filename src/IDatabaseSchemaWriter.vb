' Contract for writing a database schema for entity classes and a selected database into a folder.
Imports Dordania.TrueView.Domain

Public Interface IDatabaseSchemaWriter

    Sub writeSchemaFor(ByVal classes As EntityClassList, ByVal selectedDatabase As Dordania.TrueView.DataBridge.Databases.AbstractDatabase, ByVal outputFolder As String)

End Interface
