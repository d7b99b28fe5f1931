' Fetches invoice records from the myDATA REST service and hands every outcome back through
' _apiClient.SetSeparator rather than a return value. The method builds a URL-encoded query from
' the issuer VAT number, an optional datespan filter array and the receiver values. It sends the
' request with the aade-user-id and subscription-key headers. It then parses the XML reply in the
' myDATA invoice namespace. One branch packs each Response's statusCode and invoiceMark into a
' "║"-joined string; the other reads continuation values and calls itself for the next batch. A
' WebException is turned into a short status text chosen by the HTTP code found in its message.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Xml
Imports Newtonsoft.Json
Imports Singletons
Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    ''' <summary>
    ''' When datespan is not Nothing, indexes 0 through 5 are read, so it must hold at least six
    ''' elements or an IndexOutOfRangeException follows.
    ''' </summary>
    Private Sub FetchInvoiceBatch(aade_user_id As String, subscription_key As String, issu_afm As String, RF As String, RFD As String, mh As Boolean, iPage As Integer, iTy As Integer, Optional mark As String = "", Optional datespan As String() = Nothing, Optional backwards As Boolean = False)

        Dim queryService As DataQueryService = _apiClient.CreateEntry()
        Dim aadeuser As Object = _apiClient.GetPathValue()
        Dim QueryString As Specialized.NameValueCollection
        Dim request As WebRequest
        If aadeuser = "" Then
            _apiClient.SetSeparator("")
        ElseIf DataQueryService.CategoryCode.StartsWith("") Then
            _apiClient.SetSeparator(DataQueryService.CategoryCode)
        Else
            ' Clamps the page counter so that only 1 or 2 survive, e.g. 0 becomes 1, 3 becomes 1
            ' and 2 stays 2.
            If iPage < 1 Then iPage = 1 Else If iPage > 2 Then iPage = 1

            ' ParseQueryString on an empty string yields a collection whose ToString URL-encodes
            ' the pairs and joins them with "&", e.g. issuerVatNumber=123&dateFrom=yyyy-MM-dd.
            QueryString = HttpUtility.ParseQueryString(String.Empty)
            QueryString.Add("issuerVatNumber", issu_afm)

            If Not datespan Is Nothing Then
                If Not String.IsNullOrWhiteSpace(datespan(0)) Then
                    ' The string is converted to Date with implicit late-bound conversion under
                    ' the current culture, and unparsable text throws outside the Try block.
                    Dim tdate As Date = datespan(0)
                    QueryString.Add("dateFrom", tdate.ToString("yyyy-MM-dd"))
                End If
                If Not String.IsNullOrWhiteSpace(datespan(1)) Then
                    Dim tdate As Date = datespan(1)
                    QueryString.Add("dateTo", tdate.ToString("yyyy-MM-dd"))
                End If
                ' datespan(2) only acts as a switch here, because the value sent for AA comes from
                ' _apiClient.GetDefaultNote.
                If datespan(2) <> "" Then QueryString.Add("AA", CStr(_apiClient.GetDefaultNote()))
                If datespan(3) <> "" Then
                    If datespan(3) = "" Then datespan(3) = ""
                    QueryString.Add("invoiceStatus", datespan(3))
                End If
                If datespan(4) <> "" Then QueryString.Add("incomeClassificationType", datespan(4))
                If datespan(5) <> "" Then QueryString.Add("mark", datespan(5))
            End If

            ' In a recursive call RF and RFD carry the continuation values read from the previous
            ' reply, so they are sent as these receiver parameters.
            If RF <> "" Then QueryString.Add("ReceiverVatNumber", RF)
            If RFD <> "" Then QueryString.Add("ReceiverCountry", RFD)

            Dim probe As ConnectionProbe = _apiClient.CreateBuilder()
            Dim uriString As String = ""
            ' mh and iTy pick among four URL concatenations; an iTy other than 1 or 2 leaves
            ' uriString empty, and WebRequest.Create then throws a UriFormatException outside the
            ' Try.
            If mh Then
                If iTy = 1 Then uriString = "" & QueryString.ToString() Else If iTy = 2 Then uriString = "" & QueryString.ToString()
            Else
                If iTy = 1 Then uriString = "" & QueryString.ToString() Else If iTy = 2 Then uriString = "" & QueryString.ToString()
            End If
            '=====================================================================
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            '=====================================================================
            request = WebRequest.Create(uriString)
            '=====================================================================
            request.Headers("aade-user-id") = aade_user_id
            request.Headers("Ocp-Apim-Subscription-Key") = subscription_key
            '=====================================================================

            Try
                ' GetResponse throws a WebException for non-success HTTP statuses, which the Catch
                ' below maps to text.
                Dim response As WebResponse = request.GetResponse()
                Dim ReadStream As StreamReader = New StreamReader(response.GetResponseStream())
                _apiClient.SetSeparator(ReadStream.ReadToEnd)
                ReadStream.Close()
                response.Close()
                If _apiClient.GetMetaValue() <> "" Then
                    ' XDocument.Parse throws an XmlException on a non-XML body, and the
                    ' WebException handler does not catch it.
                    Dim xmlString As XDocument = XDocument.Parse(CStr(_apiClient.GetMetaValue()))
                    If _apiClient.GetMetaValue().ToString().Contains("") Then
                        Dim xmlread As XmlReader = xmlString.CreateReader()
                        Dim xmlDoc As New XmlDocument
                        Dim nsmgr As XmlNamespaceManager
                        xmlDoc.Load(xmlread)
                        _apiClient.SetBoxedValue(xmlDoc)
                        RF = ""
                        RFD = ""
                        nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)
                        ' The asd prefix must be mapped, because XPath cannot match elements in a
                        ' default namespace without a prefix.
                        nsmgr.AddNamespace("asd", "http://www.aade.gr/myDATA/invoice/v1.0")

                        Dim xmlCatcher As XmlNodeList = xmlDoc.SelectNodes("asd:ResponseDoc/asd:Response", nsmgr)

                        Dim cont As String = ""
                        Dim bCount As Integer
                        For Each Repoinsa As XmlNode In xmlCatcher
                            Dim invMARK As String = Repoinsa.SelectSingleNode("asd:invoiceMark", nsmgr)?.InnerText.Trim()
                            If invMARK Is Nothing Then invMARK = ""
                            ' A missing statusCode becomes 0, but non-numeric text makes CInt
                            ' throw.
                            Dim STATUSCODE As Object = Repoinsa.SelectSingleNode("asd:statusCode", nsmgr)?.InnerText.Trim()
                            If STATUSCODE Is Nothing Then STATUSCODE = 0
                            bCount = CInt(STATUSCODE)
                            ' The first node gives "code║mark", and each later node appends
                            ' "║code║" plus probe.ToTextValue of its mark. For example, codes 0
                            ' and 1 with marks A and B give "0║A║1║" followed by the converted B.
                            If cont = "" Then
                                cont = "" & bCount & "║" & invMARK
                            Else
                                cont = cont & "║" & bCount & "║" & probe.ToTextValue(invMARK)
                            End If
                        Next
                        ' The combined text replaces the raw body only when at least one Response
                        ' node was found.
                        If cont <> "" Then _apiClient.SetSeparator(cont)
                    Else
                        Dim xmlread As XmlReader = xmlString.CreateReader()
                        Dim xmlDoc As New XmlDocument
                        Dim nsmgr As XmlNamespaceManager
                        xmlDoc.Load(xmlread)
                        _apiClient.SetBoxedValue(xmlDoc)
                        nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)
                        nsmgr.AddNamespace("asd", "http://www.aade.gr/myDATA/invoice/v1.0")
                        nsmgr.AddNamespace("", "")
                        nsmgr.AddNamespace("", "")
                        RF = ""
                        RFD = ""

                        Dim xmlCatcher As XmlNodeList = xmlDoc.SelectNodes("", nsmgr)

                        ' Each node overwrites RF and RFD, so only the last continuation node's
                        ' values are kept.
                        For Each continuation As XmlNode In xmlCatcher
                            RF = continuation.SelectSingleNode("", nsmgr).InnerText
                            RFD = continuation.SelectSingleNode("", nsmgr).InnerText
                        Next
                        request.Abort()
                        ' The method recurses for the next batch only when both continuation
                        ' values are present and the row list count differs from iPage. Because
                        ' And does not short-circuit, GetRowList is evaluated every time, and
                        ' every further page adds another stack frame.
                        If RF <> "" And RFD <> "" And Not (_apiClient.GetRowList().Count = iPage) Then FetchInvoiceBatch(aade_user_id, subscription_key, issu_afm, RF, RFD, mh, iPage, iTy, mark, datespan, backwards)
                        RF = ""
                        RFD = ""
                        request.Abort()
                        ' This runs after any recursive call returns, so it replaces whatever text
                        ' that call passed to SetSeparator.
                        _apiClient.SetSeparator(StringHolder.Text)
                    End If
                End If

            Catch exc As System.Net.WebException

                ' The status is found by searching the exception text for the code in parentheses,
                ' e.g. "(401)".
                If exc.Message.Contains("(400)") Then
                    If backwards Then _apiClient.SetSeparator("Erroneous request. 400") Else _apiClient.SetSeparator("Erroneous request. 400")
                ElseIf exc.Message.Contains("(401)") Then
                    If backwards Then _apiClient.SetSeparator("Ticket expired. 401") Else _apiClient.SetSeparator("Ticket expired. 401")
                ElseIf exc.Message.Contains("(405)") Then
                    If backwards Then _apiClient.SetSeparator("Data occurance exceeded. 405") Else _apiClient.SetSeparator("Data occurance exceeded. 405")
                ElseIf exc.Message.Contains("(500)") Then
                    If backwards Then _apiClient.SetSeparator("Critical error on invoice processing. 500") Else _apiClient.SetSeparator("Critical error on invoice processing. 500")
                ElseIf exc.Message.Contains("") Then
                    If backwards Then _apiClient.SetSeparator("") Else _apiClient.SetSeparator("")
                ElseIf exc.Message.Contains("") Then
                    If backwards Then _apiClient.SetSeparator("") Else _apiClient.SetSeparator("")
                Else
                    ' When no pattern matches, the exception's own message is passed on unchanged.
                    _apiClient.SetSeparator(exc.Message)
                End If

            End Try
        End If
    End Sub

End Class
End Namespace
