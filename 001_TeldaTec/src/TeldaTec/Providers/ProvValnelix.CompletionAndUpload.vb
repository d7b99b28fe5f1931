' Calls a remote payment and invoice web service over HTTPS and builds invoice documents for it.
' The endpoint host is chosen by _useTestEnvironment, and _providerUserName and _subscriptionKey
' are sent as request headers. The shared _qrUrl field is cleared by BuildInvoiceDocument and
' filled from a DeferredTransactionId in a later response. SendTransactionComplete posts a JSON
' payment record, and UploadInvoiceFile streams a local file as multipart form data.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi
Imports Singletons

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' Returns the parsed response fields plus a "Result" entry holding the request body cut to
    ''' 4000 characters. On a WebException it returns "Error", "Result" and "Message" entries
    ''' instead, and any other exception propagates to the caller.
    ''' </summary>
    Private Function SendTransactionComplete(objJson As posDeferredTransactionComplete) As Dictionary(Of String, String)

        Dim dictRet As Dictionary(Of String, String)
        Dim dataService As New DataQueryService()

        ' The body holds the invoice id and a one-element payment array whose type is fixed at 1,
        ' with the amount, terminal, signature and transaction fields copied from objJson.
        Dim dicFullRequest As New JObject(
            New JProperty("invoiceId", objJson.invoiceID),
            New JProperty("payment", New JArray(New JObject(
                New JProperty("type", 1),
                New JProperty("amount", objJson.amount),
                New JProperty("terminalId", objJson.terminalId),
                New JProperty("signature", objJson.signature),
                New JProperty("signingAuthor", objJson.signingAuthor),
                New JProperty("transactionId", objJson.transactionId)))))

        Dim sPost As String = dicFullRequest.ToString()

        Dim sTo As String = ""

        If _useTestEnvironment Then
            sTo = "https://devws.valnelix.com.cy/devpos/pos.asmx/DeferredTransactionCreate"
        Else
            sTo = "https://webservices.valnelix.com.cy/pos/pos.asmx/DeferredTransactionCreate"
        End If

        ' SecurityProtocol is a process-wide setting, so this also governs every other request
        ' created later in the process.
        ServicePointManager.SecurityProtocol =
                      SecurityProtocolType.Tls12

        Dim req As HttpWebRequest = CType(WebRequest.Create(sTo), HttpWebRequest)

        req.Headers.Add("CertCode", _providerUserName)
        req.Headers.Add("PrivateKey", _subscriptionKey)

        Dim sHeaders As String = req.Headers.ToString()

        Try

            req.ContentType = "application/json; charset=utf-8"
            req.Accept = "application/json; charset=utf-8"
            req.Method = WebRequestMethods.Http.Post

            Dim bytes = Encoding.UTF8.GetBytes(sPost)
            ' ContentLength must be the UTF-8 byte count, not the character count. These differ
            ' for non-ASCII text: "é" is one character but two bytes.
            req.ContentLength = bytes.Length

            Dim reqStream = req.GetRequestStream

            reqStream.Write(bytes, 0, bytes.Length)

            reqStream.Close()

            ' HttpWebRequest throws a WebException for error status codes, which sends control to
            ' the Catch block below.
            Dim resp As WebResponse = req.GetResponse()

            Dim sr As StreamReader = New StreamReader(resp.GetResponseStream())
            Dim sResponse As String = sr.ReadToEnd()
            sr.Close()
            resp.Close()
            Dim ch As String = ""

            Dim dictResponse As Dictionary(Of String, String) = ParseJsonToDictionary(sResponse)

            ' If the parsed response already has a "Result" key, Dictionary.Add throws an
            ' ArgumentException, which the WebException handler does not catch.
            dictResponse.Add("Result", dataService.TruncateText(4000, sPost))

            ' _qrUrl changes only when the key is present; otherwise it keeps whatever value it
            ' held before this call.
            If dictResponse.ContainsKey("DeferredTransactionId") Then
                _qrUrl = dictResponse("DeferredTransactionId")
            End If

            dictRet = dictResponse

        Catch ex As WebException
            Dim ret As New Dictionary(Of String, String)
            With ret
                .Clear()
                .Add("Error", "WebException")
                .Add("Result", dataService.TruncateText(4000, sPost))
                .Add("Message", dataService.TruncateText(4000, ex.Message))
            End With
            dictRet = ret
        End Try

        Return dictRet
    End Function

    ''' <summary>
    ''' Clears _qrUrl, then runs PrepareInvoiceAsXml twice on the same sender with opposite flag
    ''' pairs. It returns the base64 text the sender holds after both calls.
    ''' </summary>
    Private Function BuildInvoiceDocument(invoiceJson As SendInvoices.invoice, InvoiceText As String, Parameters As String) As String

        _qrUrl = ""
        Dim invoiceSender As New SendInvoices("", "", InvoiceText, Parameters, False, False)

        Dim dataXML = invoiceSender.PrepareInvoiceAsXml(invoiceJson, True, False)
        Dim Signature = invoiceSender.PrepareInvoiceAsXml(invoiceJson, False, True)

        Return invoiceSender.GetInvoiceAsBase64()

    End Function

    Private Function UploadInvoiceFile(sFilename As String, sTrans As String) As Boolean

        Dim sTo As String = ""

        If _useTestEnvironment Then
            sTo = String.Format("https://devws.valnelix.com.cy/wltbp/ws.asmx/CheckTransaction?sTransaction={0}", sTrans)
        Else
            sTo = String.Format("https://c-tapws.valnelix.com.cy/wltbp/ws.asmx/CheckTransaction?sTransaction={0}", sTrans)
        End If

        ServicePointManager.SecurityProtocol =
                      SecurityProtocolType.Tls12

        Dim req As HttpWebRequest = CType(WebRequest.Create(sTo), HttpWebRequest)

        req.Headers.Add("CertCode", _providerUserName)
        req.Headers.Add("PrivateKey", _subscriptionKey)

        Dim sHeaders As String = req.Headers.ToString()

        Try

            Dim sBoundaryFormat As String = "---------------------------{0}"
            Dim sBoundary As String
            Dim postStream As MemoryStream
            Dim byteStart, byteEnd As Byte()
            Dim sFileHeader As String
            Dim byteFileHeader As Byte()
            Dim resp As WebResponse

            Dim dtNow As Date = Date.Now
            Dim iDate As Long = dtNow.Ticks
            ' The boundary is the current tick count in hex after a run of dashes. For example,
            ' 255 ticks would give "---------------------------ff", while real tick counts give
            ' about 15 hex digits.
            sBoundary = String.Format(sBoundaryFormat, iDate.ToString("x"))

            req.ContentType = String.Format("multipart/form-data; boundary={0}", sBoundary)
            req.Method = WebRequestMethods.Http.Post

            postStream = New MemoryStream
            byteStart = Encoding.ASCII.GetBytes(String.Format("--{0}{1}", sBoundary, vbCrLf))
            ' The closing marker starts with CRLF, which ends the file content before the
            ' "--boundary--" terminator.
            byteEnd = Encoding.ASCII.GetBytes(String.Format("{1}--{0}--{1}", sBoundary, vbCrLf))
            postStream.Write(byteStart, 0, byteStart.Length)

            ' The part header ends with two CRLFs, and that blank line separates the headers from
            ' the raw file bytes. Only the bare file name is sent, without the directory.
            sFileHeader = String.Format("Content-Disposition: form-data; name=""file""; filename=""{0}""{1}Content-Type: application/octet-stream{1}{1}", Path.GetFileName(sFilename), vbCrLf)
            byteFileHeader = Encoding.UTF8.GetBytes(sFileHeader)
            postStream.Write(byteFileHeader, 0, byteFileHeader.Length)

            ' Copies the file into memory in 4096-byte chunks. The whole body is buffered so its
            ' length is known before the request stream opens.
            Using fstreamstart As FileStream = File.Open(sFilename, FileMode.Open, FileAccess.Read)
                Dim bufferstart As Byte() = New Byte(4095) {}
                Dim byteCountstart As Integer = 0

                Do
                    byteCountstart = fstreamstart.Read(bufferstart, 0, bufferstart.Length)
                    If byteCountstart > 0 Then postStream.Write(bufferstart, 0, byteCountstart)
                Loop While byteCountstart > 0
            End Using

            postStream.Write(byteEnd, 0, byteEnd.Length)

            req.ContentLength = postStream.Length

            Using ReqStream As Stream = req.GetRequestStream
                ' The writes above left the position at the end of the buffer. Without this
                ' rewind, the first Read would return 0 and no body bytes would be sent.
                postStream.Position = 0
                Dim bufferSend As Byte() = New Byte(4095) {}
                Dim byteCountSend As Integer = 0

                Do
                    byteCountSend = postStream.Read(bufferSend, 0, bufferSend.Length)
                    If byteCountSend > 0 Then ReqStream.Write(bufferSend, 0, byteCountSend)
                Loop While byteCountSend > 0
            End Using

            resp = req.GetResponse()

            Using sr As StreamReader = New StreamReader(resp.GetResponseStream())
                Dim sResponse As String = sr.ReadToEnd()
                Dim dictRet As Dictionary(Of String, String) = ParseJsonToDictionary(sResponse)
                ' As in SendTransactionComplete, _qrUrl is set only if the response carries a
                ' DeferredTransactionId, and True is returned whether or not it does.
                If dictRet.ContainsKey("DeferredTransactionId") Then
                    _qrUrl = dictRet("DeferredTransactionId")
                End If

                Return True

            End Using

        Catch ex As WebException
            ' Only a WebException maps to False. A missing file makes File.Open throw an
            ' IOException, which propagates to the caller.
            Dim ret As New Dictionary(Of String, String)
            With ret
                .Clear()
                .Add("Error", "UploadInvoiceFile")
            End With
            Return False

        End Try

    End Function

End Class
End Namespace
