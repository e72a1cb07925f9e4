Imports Dordania.TrueView.DataBridge

Partial Public Class DataBridgeTests

    <Fact()> _
    Public Sub LoadingTheAssemblyFillsTheGrids()
        Dim bridge As DataBridge = DataBridge.Instance
        bridge.AssemblyFilePath = GetType(Shop.Order).Assembly.Location
        Assert.Equal(10, bridge.EntityClasses.Count)
        Assert.Equal(9, bridge.Relationships.Count)
    End Sub

End Class
