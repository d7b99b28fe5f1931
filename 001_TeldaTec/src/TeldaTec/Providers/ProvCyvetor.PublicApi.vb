' Submits invoices and point-of-sale operations to a remote service and exposes the resulting QR
' images and addresses. SendRequest posts a JSON body to a token endpoint and keeps the raw reply
' in _authToken. sendInvoice, completePOSTransaction and getPOSSignature each pass the same three
' gates before handing off to a helper: a non-empty path value from _apiClient, a false
' DataQueryService.ProcessedFlag, then a DataQueryService.CategoryCode of "OK". The first gate
' that fails returns a dictionary with one "error" entry. The structures at the end are the input
' shapes for these calls.
Imports System.Net
Imports System.IO
Imports System.Drawing
Imports System.Text

Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    ''' <summary>
    ''' Returns the reply body unparsed, or "" when a WebException occurs. _authToken is cleared
    ''' first, so a failed call leaves it empty rather than holding an older token. Other exception
    ''' types are not caught and reach the caller.
    ''' </summary>
    Private Function SendRequest(ByVal afm As String, ByVal authentication As String) As String
        Dim govuid As String = ""
        _authToken = ""
        Dim x As String = ""

        If _isTestMode Then
            x = "https://mydataapidev.aade.gr/TransmittedDocs/requestDocs"
        Else
            x = "https://mydataapi.aade.gr/myDATA/requestDocs"

        End If
        ' The address used comes from ProviderSettings.Address, which is given the
        ' "CyvetorTokenAddress" key and the test or live default chosen above.
        x = ProviderSettings.Address("CyvetorTokenAddress", x)

        ' This is a process-wide setting, so it also applies to every later connection made
        ' through ServicePointManager, not just this request.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(x), HttpWebRequest)
        Dim uriText As String = request.RequestUri.ToString()

        'Define request data.
        Dim RequestData(1) As Object
        ' Together these produce the body {"afm": ..., "authentication": ...}.
        RequestData(0) = New JProperty("afm", afm)
        RequestData(1) = New JProperty("authentication", authentication)
        Dim xx As JObject = New JObject(RequestData)
        Dim xString As String = xx.ToString()

        Try
            request.ContentType = "application/json"
            request.Accept = "application/json"
            request.Method = "POST"

            Dim data() As Byte = Encoding.UTF8.GetBytes(xString)

            ' The length is the count of UTF-8 bytes, not characters; for example, "ab" gives 2,
            ' while one Greek letter alone also gives 2.
            request.ContentLength = data.Length

            ' The body must be written and the stream closed before GetResponse is called.
            Dim rqs As Stream = request.GetRequestStream()
            rqs.Write(data, 0, data.Length)
            rqs.Close()

            ' HTTP Get Response.
            Dim response As WebResponse = request.GetResponse()
            Dim LogReader As StreamReader = New StreamReader(response.GetResponseStream())
            Dim codeContent As String = LogReader.ReadToEnd()
            LogReader.Close()
            response.Close()
            _authToken = codeContent
            govuid = codeContent

        Catch ex1 As WebException
            govuid = ""
        End Try

        Return govuid
    End Function

    ''' <summary>
    ''' Clears _qrUrl, prepares the invoice on a SendInvoices object built from AFM and
    ''' authentication, and returns that object's ToString.
    ''' </summary>
    Private Function BuildInvoiceRequest(ByVal invoiceXML As MyDataApi.SendInvoices.invoice, ByVal AFM As String, ByVal authentication As String) As String
        _qrUrl = ""
        Dim sendInvoices As MyDataApi.SendInvoices = New MyDataApi.SendInvoices("", "", AFM, authentication, False, False)
        sendInvoices.PrepareInvoiceAsXml(invoiceXML, False, True)
        Dim sendData As String = sendInvoices.PrepareInvoiceAsXml(invoiceXML, False, True)
        Return sendInvoices.ToString()
    End Function

    ''' <summary>
    ''' Clears _lastError, checks the line counts, runs the gates, then builds the payload, passes
    ''' it through ReformatJson and returns ParseResult's dictionary. posProtocol defaults to 3 and
    ''' is forwarded to BuildInvoicePayload unchanged.
    ''' </summary>
    Public Function sendInvoice(ByVal inv As MyDataApi.SendInvoices.invoice, ByVal cyvetorData As MyDataApi.SendInvoices.cyvetorData, Optional ByVal appInfo As ProvCyvetor.appInfo = Nothing, Optional ByVal posProtocol As Integer = 3) As Dictionary(Of String, String)
        _lastError = ""
        If IsNothing(appInfo) Then appInfo = Nothing
        ' Precondition: an invoice with 3 lines and provider data with 2 lines throws here, before
        ' any gate is checked.
        If (inv.lines.Count = cyvetorData.invoiceLines.Count) = False Then Throw New Exception("The invoice lines do not match the provider data lines.")

        Dim query As New DataQueryService()
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)
        result.Clear()
        Dim pathValue As Object = _apiClient.GetPathValue()
        If pathValue = "" Then
            result.Add("error", "No valid licence was found.")
            Return result
        Else
            ' ProcessedFlag and CategoryCode are read through the type name, so the values checked
            ' are shared rather than tied to the query created above.
            If DataQueryService.ProcessedFlag Then
                result.Add("error", "The service is not available.")
                Return result
            Else
                ' Any category other than "OK" is passed back as the error text itself.
                If DataQueryService.CategoryCode <> "OK" Then
                    result.Add("error", DataQueryService.CategoryCode)
                    Return result
                Else
                    Dim payload As String = BuildInvoicePayload(inv, cyvetorData, appInfo, posProtocol)
                    payload = ReformatJson(payload)
                    Dim response As Dictionary(Of String, String) = ParseResult(payload)
                    Return response
                End If
            End If
        End If
    End Function

    Public Function getQRImage(ByVal size As Integer) As System.Drawing.Image
        ' Sizes up to and including 100 are accepted. Zero and negative sizes pass this check and
        ' go on to CreateQRImage.
        If size > 100 Then Throw New Exception("Invalid QR image size.")
        Return CreateQRImage(size, False)
    End Function

    Public Function getQRAadeImage(ByVal size As Integer) As System.Drawing.Image
        If size > 100 Then Throw New Exception("Invalid QR image size.")
        ' Differs from getQRImage only in passing True to CreateQRImage.
        Return CreateQRImage(size, True)
    End Function

    Public Function getQRUrl() As String
        ' BuildInvoiceRequest resets this QR address to "".
        Return _qrUrl
    End Function

    Public Function getQRAadeURL() As String
        ' Nothing here sets this QR address.
        Return _qrAadeUrl
    End Function

    ''' <summary>
    ''' Runs the same three gates as sendInvoice, in the same order, before handing off to
    ''' CompletePOSRequest.
    ''' </summary>
    Public Function completePOSTransaction(ByVal posComplete As ProvCyvetor.posComplete) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)
        result.Clear()
        Dim pathValue As Object = _apiClient.GetPathValue()
        If pathValue = "" Then
            result.Add("error", "No valid licence was found.")
            Return result
        Else
            If DataQueryService.ProcessedFlag Then
                result.Add("error", "The service is not available.")
                Return result
            Else
                If DataQueryService.CategoryCode <> "OK" Then
                    result.Add("error", DataQueryService.CategoryCode)
                    Return result
                Else
                    Return CompletePOSRequest(posComplete)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs the same gates, then hands off to RequestPOSSignature.
    ''' </summary>
    Public Function getPOSSignature(ByVal posTransaction As ProvCyvetor.posTransaction) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)
        result.Clear()
        Dim pathValue As Object = _apiClient.GetPathValue()
        If pathValue = "" Then
            result.Add("error", "No valid licence was found.")
            Return result
        Else
            If DataQueryService.ProcessedFlag Then
                result.Add("error", "The service is not available.")
                Return result
            Else
                If DataQueryService.CategoryCode <> "OK" Then
                    result.Add("error", DataQueryService.CategoryCode)
                    Return result
                Else
                    Return RequestPOSSignature(posTransaction)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike the POS and invoice calls, this goes to its helper with no licence or availability
    ''' gates.
    ''' </summary>
    Public Function resendB2G(ByVal correctB2G As ProvCyvetor.correctB2G) As Dictionary(Of String, String)
        Return ResendB2GRequest(correctB2G)
    End Function

    ''' <summary>
    ''' Also skips the gates. The delivery note is identified only by its numeric mark.
    ''' </summary>
    Public Function cancelDeliveryNote(ByVal mark As Long) As Dictionary(Of String, String)
        Return CancelDeliveryNoteRequest(mark)
    End Function

    Public Structure appInfo
        Public appCode As String
        Public appVendor As String
    End Structure

    Public Structure correctB2G
        Public mark As String
        Public BuyerReference As String
        Public ProjectReference As String
        Public ContractReference As String
        Public PurchaseOrderReference As String
        Public govID As String
    End Structure

    Public Structure posComplete
        Public paymentID As String
        Public transactionID As String
        Public paidAmount As Double
        Public invoiceID As String
    End Structure

    Public Structure posTransaction
        Public invoiceID As String
        Public paidAmount As Double
        Public terminalID As String
        ''' <summary>
        ''' Nullable, so a transaction can leave the protocol unset, unlike sendInvoice, whose
        ''' parameter defaults to 3.
        ''' </summary>
        Public posProtocol As Integer?
        Public cancelAllPending As Boolean
    End Structure

End Class
End Namespace
