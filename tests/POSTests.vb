Imports Singletons
Imports TeldaTec.POS

Public Class POSTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        DataQueryService.CategoryCode = ""
    End Sub

    ' The terminal loads its embedded logging library, asks the licence service (it refuses), and
    ' then stops where it reads its settings under a hidden registry key.
    <Fact>
    Public Sub VivaWalletAsksTheLicenceThenStopsAtItsHiddenSettings()
        Assert.Throws(Of ArgumentException)(Function() New VivaWalletPOS("user", "key", "client", "secret", True))
        Assert.StartsWith("Licence refused", DataQueryService.CategoryCode)
    End Sub

    ' The terminal's library resource name is hidden, so it stops before it asks the licence service.
    <Fact>
    Public Sub MellonStopsAtItsHiddenLibraryName()
        DataQueryService.CategoryCode = ""
        Assert.Throws(Of ArgumentException)(Function() New MellonGroupPOS("user", "key", 1, True))
        Assert.Equal("", DataQueryService.CategoryCode)
    End Sub
End Class
