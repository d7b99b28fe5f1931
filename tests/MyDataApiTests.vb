Imports Singletons
Imports TeldaTec.MyDataApi

Public Class MyDataApiTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        DataQueryService.CategoryCode = ""
    End Sub

    ' Each request asks the licence service about the user and key first (it refuses), and then
    ' stops where it reads its settings under hidden names: the registry or settings store with an
    ' empty key (RequestInvoices, CancelInvoice, RequestE3Info, RequestMyIncome, RequestMyExpenses),
    ' or character arithmetic on an empty text (RequestVatInfo).
    <Fact>
    Public Sub RequestsAskTheLicenceThenStopAtTheirHiddenSettings()
        Dim requests As New List(Of Func(Of Object)) From {
            Function() New RequestInvoices("userId", "subscriptionKey", "094019245", "user", "key", True),
            Function() New CancelInvoice("userId", "subscriptionKey", "094019245", "user", "key", True),
            Function() New RequestE3Info("userId", "subscriptionKey", "094019245", "user", "key", True),
            Function() New RequestMyIncome("userId", "subscriptionKey", "094019245", "user", "key", True),
            Function() New RequestMyExpenses("userId", "subscriptionKey", "094019245", "user", "key", True),
            Function() New RequestVatInfo("userId", "subscriptionKey", "094019245", "user", "key", True)}
        For Each request As Func(Of Object) In requests
            DataQueryService.CategoryCode = ""
            Assert.Throws(Of ArgumentException)(request)
            Assert.StartsWith("Licence refused", DataQueryService.CategoryCode)
        Next
    End Sub

    ' MyDataClient loads an assembly from a resource whose name is hidden, before it asks the
    ' licence service.
    <Fact>
    Public Sub MyDataClientStopsAtItsHiddenResourceName()
        Assert.Throws(Of ArgumentException)(Function() New MyDataClient("userId", "subscriptionKey", "user", "key", True))
        Assert.Equal("", DataQueryService.CategoryCode)
    End Sub
End Class
