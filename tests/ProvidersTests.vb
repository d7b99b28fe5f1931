Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports TeldaTec.MyDataApi
Imports TeldaTec.Providers

' The providers' jobs, run against the token service stand-in, which a setting puts on this machine.
Public Class ProvidersTests
    Implements IDisposable

    ''' <summary>
    ''' Dispose puts this culture back, so a change a provider job makes to the thread's culture
    ''' cannot reach the next test.
    ''' </summary>
    Private ReadOnly _culture As CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test has its own service on a free
    ''' loopback port. TokensOf therefore only sees tokens issued during that test.
    ''' </summary>
    Private ReadOnly _service As TokenService = TokenService.StartOnFreePort()

    Public Sub New()
        ' ProviderSettings.Address returns this setting instead of the fixed address. It must be
        ' set before any ProvCyvetor is built, because building one signs in.
        Registry.SetValue(ProviderSettings.Key, "CyvetorTokenAddress", _service.Address)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Address treats an empty value as unset, so the fixed address applies again once the
        ' service has stopped.
        Registry.SetValue(ProviderSettings.Key, "CyvetorTokenAddress", "")
        _service.Dispose()
        Thread.CurrentThread.CurrentCulture = _culture
    End Sub

    Private Shared Function AuthToken(provider As ProvCyvetor) As String
        ' The private _authToken field is read by reflection.
        Return CStr(GetType(ProvCyvetor).GetField("_authToken", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(provider))
    End Function

    Private Shared Function SignIn() As ProvCyvetor
        Return New ProvCyvetor("provider-user", "provider-password", "licence-user", "licence-key", True)
    End Function

    <Fact>
    Public Sub SignInKeepsTheTokenTheServiceIssued()
        Dim provider As ProvCyvetor = SignIn()
        Dim issued As String() = _service.TokensOf("provider-user")
        ' Exactly one token shows that the constructor posted to the service once.
        Assert.Single(issued)
        Assert.Equal(issued(0), AuthToken(provider))
    End Sub

    <Fact>
    Public Sub RefusedSignInLeavesNoToken()
        ' With an empty password the service answers 400 and records nothing, so the token stays
        ' empty.
        Dim provider As New ProvCyvetor("provider-user", "", "licence-user", "licence-key", True)
        Assert.Empty(_service.TokensOf("provider-user"))
        Assert.Equal("", AuthToken(provider))
    End Sub

    <Fact>
    Public Sub SendInvoiceStopsAtTheLicenceCheck()
        Dim inv As New SendInvoices.invoice With {.lines = New List(Of SendInvoices.invoiceLine)}
        Dim data As New SendInvoices.cyvetorData With {.invoiceLines = New List(Of SendInvoices.provLine)}
        Dim result As Dictionary(Of String, String) = SignIn().sendInvoice(inv, data)
        Assert.StartsWith("Licence refused", result("error"))
    End Sub

    <Fact>
    Public Sub SendInvoiceRefusesUnmatchedProviderLines()
        Dim inv As New SendInvoices.invoice With {.lines = New List(Of SendInvoices.invoiceLine)}
        Dim data As New SendInvoices.cyvetorData With {.invoiceLines = New List(Of SendInvoices.provLine) From {New SendInvoices.provLine}}
        ' One provider line with no invoice line to match it. Assert.Throws needs exactly
        ' Exception, not a subclass of it.
        Assert.Throws(Of Exception)(Function() SignIn().sendInvoice(inv, data))
    End Sub

    <Fact>
    Public Sub CompletePOSTransactionStopsAtTheLicenceCheck()
        Dim result As Dictionary(Of String, String) = SignIn().completePOSTransaction(New ProvCyvetor.posComplete With {.paidAmount = 10})
        Assert.StartsWith("Licence refused", result("error"))
    End Sub

    <Fact>
    Public Sub GetPOSSignatureStopsAtTheLicenceCheck()
        Dim result As Dictionary(Of String, String) = SignIn().getPOSSignature(New ProvCyvetor.posTransaction With {.paidAmount = 10})
        Assert.StartsWith("Licence refused", result("error"))
    End Sub

    <Fact>
    Public Sub QRGettersHaveNothingBeforeAnInvoiceIsSent()
        Dim provider As ProvCyvetor = SignIn()
        Assert.Null(provider.getQRUrl())
        Assert.Null(provider.getQRAadeURL())
        Assert.Null(provider.getQRImage(100))
        Assert.Null(provider.getQRAadeImage(100))
        ' ThrowsAny accepts any subclass, unlike Assert.Throws. The tests only expect some
        ' exception for size 101, where size 100 gave Nothing.
        Assert.ThrowsAny(Of Exception)(Function() provider.getQRImage(101))
    End Sub

    ' The embedded libraries' resource name is a hidden value, so every ProvValnelix job stops in
    ' its constructor.
    <Fact>
    Public Sub ValnelixStopsAtItsHiddenLibraryName()
        ' The exception must be exactly ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New ProvValnelix("provider-user", "provider-password", "licence-user", "licence-key", True))
    End Sub
End Class
