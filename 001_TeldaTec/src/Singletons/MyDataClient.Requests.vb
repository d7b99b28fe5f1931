Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi

Namespace Singletons
Partial Friend Class MyDataClient

    ''' <summary>
    ''' Posts the invoice, its lines merged, as the sender's document with the extra details.
    ''' </summary>
    Private Function PostInvoice(invoice As SendInvoices.invoice, primerData As SendInvoices.primerData, credentials As MyDataClient.Credentials, userName As String, userKey As String) As Dictionary(Of String, String)
        Dim merged As SendInvoices.invoice = MergeInvoiceLines(invoice)
        Dim body As New JObject(New JProperty("invoice", SerializeInvoice(merged, userName, userKey)), BuildExtraDetailsJson(merged, primerData, credentials))
        Return SendRequest("POST", "", body.ToString())
    End Function

    ''' <summary>
    ''' Posts the invoice's data for an invoice the service already holds under mark.
    ''' </summary>
    Private Function PostInvoiceData(invoice As SendInvoices.invoice, mark As String) As Dictionary(Of String, String)
        Dim body As New JObject(New JProperty("mark", mark), New JProperty("invoice", SerializeInvoice(invoice, _reportGateway.GetCaption(), _reportGateway.GetTitle())))
        Return SendRequest("POST", "", body.ToString())
    End Function

    Private Function QueryRequestId(requestId As String) As Dictionary(Of String, String)
        Return SendRequest("GET", "?requestId=" & Uri.EscapeDataString(requestId), Nothing)
    End Function

    ''' <summary>
    ''' One call to the service at the gateway's target address, with the user id and subscription
    ''' key as headers. The reply (or the error's reply) is kept as the last response and comes
    ''' back flattened.
    ''' </summary>
    Private Function SendRequest(method As String, query As String, body As String) As Dictionary(Of String, String)
        Dim request As HttpWebRequest = CType(WebRequest.Create(_reportGateway.GetHeaderValue() & query), HttpWebRequest)
        request.Method = method
        request.Headers.Add("aade-user-id", _userId)
        request.Headers.Add("Ocp-Apim-Subscription-Key", _subscriptionKey)
        If body IsNot Nothing Then
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            request.ContentType = "application/json"
            request.ContentLength = bytes.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            _lastResponse = reader.ReadToEnd()
        End Using
        response.Close()
        Return FlattenJson(_lastResponse)
    End Function

    ''' <summary>
    ''' The reply laid out for reading: XML or JSON, by its first character.
    ''' </summary>
    Private Function ParseResponse(response As String) As String
        If response.TrimStart().StartsWith("<") Then Return FormatXml(response)
        Return FormatJson(response)
    End Function

    ''' <summary>
    ''' An amount node's number in the current culture; 0 for a missing or unreadable node.
    ''' </summary>
    Private Function ParseNodeValue(node As XmlNode) As Double
        Dim value As Double
        If node IsNot Nothing Then Double.TryParse(node.InnerText, value)
        Return value
    End Function

    ''' <summary>
    ''' The image held in the assembly's resources at that position.
    ''' </summary>
    Private Function GetImage(index As Integer) As Image
        Dim assembly As Reflection.Assembly = GetType(MyDataClient).Assembly
        Return Image.FromStream(assembly.GetManifestResourceStream(assembly.GetManifestResourceNames()(index)))
    End Function

    Private Function IsReportHeaderValid(header As MyDataClient.ReportHeader) As Boolean
        Return Not String.IsNullOrEmpty(header.IssuerVat) AndAlso Not String.IsNullOrEmpty(header.CounterpartVat) AndAlso header.Items IsNot Nothing
    End Function

    Private Function IsRequestIdValid(requestId As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(requestId) AndAlso requestId.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c)
    End Function

End Class
End Namespace
