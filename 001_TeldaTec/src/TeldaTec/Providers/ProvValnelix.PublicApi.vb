' Public operations of the Valnelix provider: sending invoices, getting POS signatures, deferred
' and completed POS transactions, QR codes, PDF uploads, invoice lookup and delivery-note
' cancellation. sendInvoice and both getPOSSignature overloads run the same three gates in order:
' _arbClient.GetPathValue must be "OK", DataQueryService.ProcessedFlag must be false, and
' DataQueryService.CategoryCode must be Nothing. If a gate fails, they return a cleared dictionary
' holding only a Message. BuildDeferredSignature posts JSON itself with HttpWebRequest; most other
' members pass their arguments, plus _arbClient's caption and title where needed, to private
' helpers of the class.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.Providers
    Partial Public Class ProvValnelix


        ''' <summary>
        ''' Posts amount, mark, terminal and method path as JSON to the development or production
        ''' endpoint, chosen by _useTestEnvironment. It returns the parsed response with date fields
        ''' rewritten and a RequestSignature entry added. Only WebException is caught; any other
        ''' exception leaves the method.
        ''' </summary>
        Private Function BuildDeferredSignature(ByVal posDeferredTransaction As posDeferredTransaction) As Dictionary(Of String, String)
            Dim r As Dictionary(Of String, String)
            Dim api As New DataQueryService

            Dim endpoint As String = ""
            If _useTestEnvironment Then
                endpoint = api.endpoint_DalnonoPOSILYDADev
            Else
                endpoint = api.endpoint_DalnonoPOSILYDA
            End If
            ' The path is sent only as the body's Method field; the request URL is the bare
            ' endpoint.
            Dim method As String = "/Api/PosTransactions"

            Dim PostBody As JObject
            Dim Req_Post As HttpWebRequest
            Dim deferred As Boolean?

            ' If reading posProtocol throws, the exception is swallowed and the non-deferred path
            ' is kept.
            Try
                ' Only protocol 103 selects the deferred path; every other value keeps the
                ' default.
                deferred = posDeferredTransaction.posProtocol = 103

                If deferred = True Then
                    method = "/Api/PosTransactions/Deferred"
                End If
            Catch ex As Exception
            End Try

            PostBody = New JObject(
            New JProperty("Amount", posDeferredTransaction.amount),
            New JProperty("TransactionMark", posDeferredTransaction.mark),
            New JProperty("TerminalID", posDeferredTransaction.terminalId),
            New JProperty("Method", method)
            )

            ' TLS 1.2. ServicePointManager is
            ' process-wide, so this applies to every later request in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Req_Post = DirectCast(WebRequest.Create(EndPoint), HttpWebRequest)
            api.SetHeaders(Req_Post, DataQueryService.HeaderType.MDSignatureKey, _providerUserName)
            api.SetHeaders(Req_Post, DataQueryService.HeaderType.MDApiKey, _subscriptionKey)

            Try
                ' ContentLength is set from the UTF-8 byte count, not the character count, so
                ' multi-byte text gets the correct length.
                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(PostBody.ToString())
                Req_Post.ContentType = "application/json;charset=UTF-8"
                Req_Post.Accept = "application/json;charset=UTF-8"
                Req_Post.Method = "POST"
                Req_Post.ContentLength = byteArray.Length
                Dim dataStream As Stream = Req_Post.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()
                ' GetResponse throws WebException for failed HTTP statuses as well as network
                ' errors, which sends control to the Rejected branch below.
                Dim Resp_Post As WebResponse = Req_Post.GetResponse()
                Dim sr As StreamReader = New StreamReader(Resp_Post.GetResponseStream())
                Dim Resp_Text As String = sr.ReadToEnd()
                sr.Close()
                Resp_Post.Close()
                Dim respParams As String = ""
                r = ParseJsonToDictionary(Resp_Text)

                'new datetime method for aade
                For i As Integer = 0 To r.Count - 1 Step +1
                    ' Only the keys "<Date>" and "<DateTime>" are converted. Their values must
                    ' parse with CLng, or the resulting exception escapes the method.
                    If r.Keys.ElementAtOrDefault(i) = "<Date>" Or r.Keys.ElementAtOrDefault(i) = "<DateTime>" Then
                        Dim dt As DateTime = ConvertLongToDate(CLng(r.Values.ElementAtOrDefault(i)))
                        Dim tempRes As String = ""
                        ' In VB, comparing a DateTime with Nothing tests for DateTime.MinValue; in
                        ' that case the raw numeric string is kept.
                        If dt = Nothing Then
                            tempRes = r.Values.ElementAtOrDefault(i)
                        Else
                            tempRes = Format(dt, "yyyy-MM-ddTHH:mm:sszzzz")
                        End If
                        r.Item(r.Keys.ElementAtOrDefault(i)) = (tempRes)
                    End If
                Next

                ' Added after the date loop, so the signature text is never date-converted. Add
                ' throws if the parsed response already holds this key.
                r.Add("RequestSignature", api.DecodeValue(1, PostBody.ToString))

            Catch wex As WebException
                ' The rejected result is built fresh, so no partial response data from r is
                ' returned.
                Dim wxr As New Dictionary(Of String, String)
                ClearResult(wxr)
                wxr.Add("Status", "Rejected")
                wxr.Add("RequestSignature", api.DecodeValue(1, PostBody.ToString))
                wxr.Add("MDMessage", api.DecodeValue(2, wex.Message))
                r = wxr
            End Try

            Return r
        End Function


        ''' <summary>
        ''' Send invoice to VALNELIX and parse the response
        ''' </summary>
        Public Function sendInvoice(inv As MyDataApi.SendInvoices.invoice, ByVal valnelixData As MyDataApi.SendInvoices.valnelixData) As Dictionary(Of String, String)

            ' This check runs before any gate, so a line-count mismatch throws instead of
            ' returning a Message dictionary.
            If (inv.lines.Count() = valnelixData.invoiceLines.Count) = False Then
                Throw New Exception("Num of lines of inv and invoice Lines do not match")
            End If

            Dim api As New DataQueryService

            Dim parsedResultFinal As New Dictionary(Of String, String)
            ClearResult(parsedResultFinal)

            ' The first failing gate returns the cleared dictionary plus a Message, and no service
            ' call is made.
            Dim OKver As Object = _arbClient.GetPathValue()
            If OKver <> "OK" Then
                parsedResultFinal.Add("Message", "Bad verification code")
                Return parsedResultFinal
            End If

            If DataQueryService.ProcessedFlag Then
                parsedResultFinal.Add("Message", "Cote is in test mode.. No calls to services are allowed...")
                Return parsedResultFinal
            End If


            ' A non-Nothing CategoryCode is itself returned as the message text.
            If Not DataQueryService.CategoryCode = Nothing Then
                parsedResultFinal.Add("Message", DataQueryService.CategoryCode)
                Return parsedResultFinal
            End If

            ' Only the server request uses the merged copy; parseInvoiceResponse later receives
            ' the original inv.
            Dim valnelixInvoice As MyDataApi.SendInvoices.invoice = MergeMatchingLines(inv)
            Dim jsonServerResult As String = BuildInvoiceDocument(valnelixInvoice, _arbClient.GetCaption(), _arbClient.GetTitle())

            Dim attempts As Integer = 0
            ' Each pass reprocesses the response with DecodeValue(3, ...). After the tenth pass, a
            ' response still containing "<ErrorCode>" is replaced by "<ErrorCode>MD0160", so the
            ' loop runs at most ten times.
            Do While jsonServerResult.Contains("<ErrorCode>") = True
                jsonServerResult = api.DecodeValue(3, jsonServerResult)
                attempts += 1
                If attempts = 10 And jsonServerResult.Contains("<ErrorCode>") Then
                    jsonServerResult = "<ErrorCode>MD0160"
                    Exit Do
                End If
            Loop

            ' The mark is the text between <InvoiceMark> and </InvoiceMark>, or "0" when the tag is
            ' absent.
            Dim mark As String = CStr(InStr(jsonServerResult, "<InvoiceMark>"))
            ' InStr gives a 1-based position. For "<InvoiceMark>123</InvoiceMark>", InStr returns
            ' 1, Mid from 1+13 yields "123</InvoiceMark>", and Split keeps "123".
            If mark <> "0" Then mark = Split(Mid(jsonServerResult, CInt(mark) + Len("<InvoiceMark>")), "</InvoiceMark>")(0)
            ' cacheInvoice's result is appended to the response text, and the result of each
            ' following step feeds the next one.
            jsonServerResult = jsonServerResult & cacheInvoice(mark)

            jsonServerResult = getMydataParams(jsonServerResult, valnelixData)
            jsonServerResult = FormatXml(jsonServerResult)

            Dim parsedResult As Dictionary(Of String, String) =
                parseInvoiceResponse(inv, jsonServerResult, valnelixData, _arbClient.GetCaption(), _arbClient.GetTitle())

            Return parsedResult

        End Function


        ''' <summary>
        ''' getQRImage
        ''' </summary>
        Public Function getQRImage(ByVal size As Integer) As Image
            ' Sizes above 200 are rejected; no lower bound is checked here.
            If size > 200 Then
                Throw New Exception("Maximum size for QR code image is 200 pixels.")
            End If

            ' The Boolean selects the variant; getQRAadeImage passes True with the same size
            ' limit.
            Return CreateQRImage(size, False)
        End Function

        Public Function getQRAadeImage(ByVal size As Integer) As Image
            If size > 200 Then
                Throw New Exception("Maximum size for QR code image is 200 pixels.")
            End If

            Return CreateQRImage(size, True)
        End Function

        ''' <summary>
        ''' Returns the stored field as it stands, without recomputing it.
        ''' </summary>
        Public Function getQRUrl() As String
            Return _qrUrl
        End Function

        Public Function getQRAadeUrl() As String
            Return _qrAadeUrl
        End Function


        ''' <summary>
        ''' Uploads physical document in PDF form to Valnelix
        ''' </summary>
        Public Function uploadPhysicalDocument(ByVal filePath As String, ByVal invoiceId As String) As Boolean
            ' The result is passed through unchanged.
            Return UploadInvoiceFile(filePath, invoiceId)
        End Function

        ''' <summary>
        ''' Send POS invoice to VALNELIX and parse the response
        ''' </summary>
        Public Function getPOSSignature(ByVal inv As MyDataApi.SendInvoices.invoice,
                                        ByVal terminalID As String,
                                        Optional ByVal posProtocol As Integer = 1) As Dictionary(Of String, String)

            ' No line-count check here, unlike sendInvoice; the gates are the same.
            Dim parsedResultFinal As New Dictionary(Of String, String)
            ClearResult(parsedResultFinal)

            Dim OKver As Object = _arbClient.GetPathValue()
            If OKver <> "OK" Then
                parsedResultFinal.Add("Message", "Bad verification code")
                Return parsedResultFinal
            End If

            If DataQueryService.ProcessedFlag Then
                parsedResultFinal.Add("Message", "Cote is in test mode.. No calls to services are allowed...")
                Return parsedResultFinal
            End If


            If Not DataQueryService.CategoryCode = Nothing Then
                parsedResultFinal.Add("Message", DataQueryService.CategoryCode)
                Return parsedResultFinal
            End If


            ' posProtocol goes to SubmitInvoice as a string, "1" by default.
            Return SubmitInvoice(inv, terminalID, _arbClient.GetCaption(), _arbClient.GetTitle(), CStr(posProtocol))
        End Function

        Public Function getPOSSignature(ByVal posTransaction As posTransaction, Optional ByVal posProtocol As Integer = 1) As Dictionary(Of String, String)

            Dim parsedResultFinal As New Dictionary(Of String, String)
            ClearResult(parsedResultFinal)

            Dim OKver As Object = _arbClient.GetPathValue()
            If OKver <> "OK" Then
                parsedResultFinal.Add("Message", "Bad verification code")
                Return parsedResultFinal
            End If

            If DataQueryService.ProcessedFlag Then
                parsedResultFinal.Add("Message", "Cote is in test mode.. No calls to services are allowed...")
                Return parsedResultFinal
            End If

            If Not DataQueryService.CategoryCode = Nothing Then
                parsedResultFinal.Add("Message", DataQueryService.CategoryCode)
                Return parsedResultFinal
            End If


            ' Same gates as the other overload, but only the transaction and protocol string are
            ' passed on.
            Return SubmitInvoice(posTransaction, CStr(posProtocol))
        End Function


        Public Function getPOSDeferredSignature(ByVal posDeferredTransaction As posDeferredTransaction) As Dictionary(Of String, String)
            ' Calls BuildDeferredSignature directly, without the gates that getPOSSignature runs
            ' first.
            Return BuildDeferredSignature(posDeferredTransaction)
        End Function


        ''' <summary>
        ''' complete POS invoice(s) to VALNELIX and parse the response
        ''' </summary>
        Public Function completePOSTransaction(ByVal posDeferredTransactionComplete As posDeferredTransactionComplete) As Dictionary(Of String, String)
            ' Passes the completion object on unchanged, with no gates applied.
            Return SendTransactionComplete(posDeferredTransactionComplete)
        End Function


        ''' <summary>
        ''' get invoice from VALNELIX and parse the response
        ''' </summary>
        Public Function getInvoice(ByVal uid As String) As Object
            ' Adds _arbClient's caption and title to the lookup, as sendInvoice does.
            Return getInvoice_morePreviews(uid, _arbClient.GetCaption(), _arbClient.GetTitle())
        End Function

        ''' <summary>
        ''' cancel a delivery note in Valnelix system
        ''' </summary>
        Public Function cancelDeliveryNote(ByVal vatNumber As String, ByVal Mark As String) As Dictionary(Of String, String)
            ' Arguments are passed on unchanged.
            Return cancelAPIdeliveryNote(vatNumber, Mark)
        End Function

    End Class

End Namespace
