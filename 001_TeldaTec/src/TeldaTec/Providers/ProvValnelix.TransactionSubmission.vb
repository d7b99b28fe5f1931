Imports System.Net
Imports System.Text
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Singletons
Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' Posts the invoice and returns the reply fields. Only WebException becomes an error record,
    ''' so a non-numeric value in either date field throws to the caller.
    ''' </summary>
    Private Function SubmitInvoice(transDetails As posTransaction, Optional Invtype As String = "DEFAULT") As Dictionary(Of String, String)
        Dim myutils As New DataQueryService
        Dim URL As String = ""
        If _useTestEnvironment = True Then
            ' The test environment flag alone picks which of two stored endpoint addresses the
            ' request is sent to.
            URL = StringTable.GetString(261802)
        Else
            URL = StringTable.GetString(261873)
        End If
        '---------------------------------------------
        If Val(Invtype) = EmbeddedResources.ReadDouble(212860) Then
            Invtype = StringTable.GetString(261774)
        ElseIf Val(Invtype) = EmbeddedResources.ReadDouble(212868) Then
            Invtype = StringTable.GetString(261789)
        End If
        ' The array length must cover every index assigned below, or the assignment throws.
        Dim jsontemplate As Object() = New Object(EmbeddedResources.ReadInt32(212876) - 1) {}
        ' Each field of the transaction goes into a fixed slot of the array, and the finished
        ' array becomes the properties of the request body.
        jsontemplate(EmbeddedResources.ReadInt32(212880)) = New JProperty(StringTable.GetString(19589), transDetails.amount)
        jsontemplate(EmbeddedResources.ReadInt32(212884)) = New JProperty(StringTable.GetString(255031), transDetails.netValue)
        jsontemplate(EmbeddedResources.ReadInt32(212888)) = New JProperty(StringTable.GetString(19602), transDetails.vatAmount)
        jsontemplate(EmbeddedResources.ReadInt32(212892)) = New JProperty(StringTable.GetString(261934), transDetails.grossValue)
        jsontemplate(EmbeddedResources.ReadInt32(212896)) = New JProperty(StringTable.GetString(261957), transDetails.issuerVatNumber)
        jsontemplate(EmbeddedResources.ReadInt32(212900)) = New JProperty(StringTable.GetString(14443), transDetails.series)
        jsontemplate(EmbeddedResources.ReadInt32(212904)) = New JProperty(StringTable.GetString(259308), transDetails.invoiceType)
        jsontemplate(EmbeddedResources.ReadInt32(212908)) = New JProperty(StringTable.GetString(261976), transDetails.issuerBranch)
        jsontemplate(EmbeddedResources.ReadInt32(212912)) = New JProperty(StringTable.GetString(244573), transDetails.terminalId)
        jsontemplate(EmbeddedResources.ReadInt32(212916)) = New JProperty(StringTable.GetString(262001), Invtype)
        ' This one body string is both sent and, after DecodeValue, returned with the reply, so
        ' both carry the same content.
        Dim data As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject(jsontemplate)
        ' ------ Basic parameters -----
        ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(212920), SecurityProtocolType)
        ' The user name and subscription key go out as two request headers, set before any body is
        ' written.
        Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
        request.Headers.Add(StringTable.GetString(258297), _providerUserName)
        request.Headers.Add(StringTable.GetString(258328), _subscriptionKey)
        '---------- Send data ----------
        Try
            Dim dataInBytes As Byte() = Encoding.UTF8.GetBytes(data.ToString())
            request.ContentType = StringTable.GetString(237421)
            request.Accept = StringTable.GetString(237421)
            request.Method = StringTable.GetString(1637)
            ' This is the byte count, not the character count: a two-byte UTF-8 character adds
            ' two. It must be set before the request stream opens.
            request.ContentLength = dataInBytes.Length
            ' -------------------------
            Dim requestStream As System.IO.Stream = request.GetRequestStream()
            ' The whole byte array is written in one call; closing the stream completes the body
            ' before GetResponse is called.
            requestStream.Write(dataInBytes, EmbeddedResources.ReadInt32(212924), dataInBytes.Length)
            requestStream.Close()
            '-------------------------
            Dim response As WebResponse = request.GetResponse()
            '------------------------
            Dim myReqResp As New System.IO.StreamReader(response.GetResponseStream())
            ' The full reply text is read before the reader and response are closed, so the parser
            ' below never touches an open stream.
            Dim ReqResp As String = myReqResp.ReadToEnd()
            myReqResp.Close()
            response.Close()
            Dim responseStr As String = ""
            Dim jsonDeserialized As Dictionary(Of String, String) = ParseJsonToDictionary(ReqResp)
            Dim dk As Integer = 0
            ' The walk is by index over the parsed keys, with start, end offset and step taken
            ' from stored numbers.
            For dk = EmbeddedResources.ReadInt32(212932) To jsonDeserialized.Count - EmbeddedResources.ReadInt32(212928) Step EmbeddedResources.ReadInt32(212952)
                If (jsonDeserialized.Keys(dk) = StringTable.GetString(262024)) Or (jsonDeserialized.Keys(dk) = StringTable.GetString(262113)) Then
                    Dim OutDate As Date = ConvertLongToDate(CLng(jsonDeserialized.Values(dk)))
                    Dim senddate As String = ""
                    ' Comparing a Date to Nothing tests for the default value 01/01/0001, so a
                    ' conversion that yields it keeps the original number text instead of
                    ' formatted text.
                    If OutDate = Nothing Then
                        senddate = jsonDeserialized.Values(dk)
                    Else
                        senddate = Format(OutDate, StringTable.GetString(262172))
                    End If
                    ' Overwriting an existing key keeps the count, so the loop bounds stay valid.
                    jsonDeserialized(jsonDeserialized.Keys(dk)) = senddate
                End If
            Next
            ' Add throws if the reply already holds this key.
            jsonDeserialized.Add(StringTable.GetString(237490), myutils.DecodeValue(EmbeddedResources.ReadInt32(212956), data.ToString()))
            Return jsonDeserialized
        Catch ex As WebException
            Dim toout As Dictionary(Of String, String) = New Dictionary(Of String, String)
            toout.Clear()
            toout.Add(StringTable.GetString(251806), StringTable.GetString(237603))
            toout.Add(StringTable.GetString(237490), myutils.DecodeValue(EmbeddedResources.ReadInt32(212960), data.ToString()))
            toout.Add(StringTable.GetString(260840), myutils.DecodeValue(EmbeddedResources.ReadInt32(212964), ex.Message))
            Return toout
        End Try
    End Function


End Class
End Namespace
