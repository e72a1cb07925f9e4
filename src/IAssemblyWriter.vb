' Contract for producing mappings of entity classes for a selected database into an output folder,
' and validating them.
Imports Dordania.TrueView.Domain

Public Interface IAssemblyWriter

    Sub writeMappingsFor(ByVal classes As EntityClassList, ByVal selectedDatabase As Dordania.TrueView.DataBridge.Databases.AbstractDatabase, ByVal outputFolder As String)

    Function ValidateMappings(ByVal classes As EntityClassList) As Boolean

End Interface
