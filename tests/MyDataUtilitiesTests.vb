Imports Singletons
Imports TeldaTec.MyDataUtilities

' The licence service's answer is shared by every service, so these tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MyDataUtilitiesTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        DataQueryService.CategoryCode = ""
    End Sub

    ' The code lists and the exchange rates read their settings under a hidden registry key first.
    <Fact>
    Public Sub NewStopsAtTheHiddenSettingsKey()
        Assert.Throws(Of ArgumentException)(Function() New myDATATools("user", "key"))
        Assert.Throws(Of ArgumentException)(Function() New ExchangeRates("user", "key", 1, "EUR", "USD"))
    End Sub

    ' The licence service refuses the user and key, and its answer is the registry's reply: every
    ' field comes out empty, and the tax id stops at its hidden start position.
    <Fact>
    Public Sub TaxRegistryLookupAnswersTheLicenceRefusal()
        Dim search As New VatSearchTaxis("taxisUser", "taxisKey", "094019245", "094019245", "user", "key")
        Assert.Equal("", search.Gonomasia())
        Assert.Equal("", search.GNomos("10431"))
        Assert.Throws(Of ArgumentException)(Function() search.TaxId())
    End Sub

    <Fact>
    Public Sub ViesSearchStopsAtItsHiddenSettingsKey()
        Dim search As New VatSearchVIES("EL", "094019245", "user", "key")
        Assert.False(search.checkVAT_Format())
        Assert.Throws(Of ArgumentException)(Function() search.searchVIES())
    End Sub
End Class
