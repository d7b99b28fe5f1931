' Builds a point-of-sale transaction record from an invoice, sends it as JSON with an HTTP PUT,
' and returns the service reply as a string dictionary. SubmitInvoice merges matching invoice
' lines, renders and decodes the invoice document, trims and formats it, and then reads VAT totals
' from it with ParseVatSummary. Payments of one configured type are summed into the transaction
' amount. The totals are copied into the transaction only when that sum is above a configured
' threshold. A WebException does not propagate: it becomes a dictionary flagged with an error
' entry.
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.IO
Imports TeldaTec.MyDataApi.SendInvoices
Imports Singletons

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix


    ''' <summary>
    ''' The category argument is replaced by B2G or E1S when its numeric value (via Val) equals one
    ''' of two configured numbers, and is otherwise sent unchanged.
    ''' </summary>
    Private Function SubmitInvoice(ByVal inv As invoice, _
                                   ByVal terminalId As String, _
                                   ByVal username As String, _
                                   ByVal pass As String, _
                                   Optional ByVal invCategory As String = "DEFAULT") As Dictionary(Of String, String)
        Dim cipher As New DataQueryService

        ' The merged copy feeds only the rendered document, while the payment sum and the issuer,
        ' series and type fields below read the original inv.
        Dim myMappedInv As invoice = MergeMatchingLines(inv)

        Dim myLink As String = BuildInvoiceDocument(myMappedInv, username, pass)

        Dim attempts As Integer = EmbeddedResources.ReadInt32(212684)
        myLink = cipher.DecodeValue(EmbeddedResources.ReadInt32(212688), myLink)
        ' Each pass adds a configured step to attempts, and reaching the configured limit blanks
        ' the document and exits, so every later step then works on an empty string.
        Do While If(myLink.Contains(""), 1, 0) = EmbeddedResources.ReadInt32(212700)
            attempts += EmbeddedResources.ReadInt32(212692)
            If attempts = EmbeddedResources.ReadInt32(212696) Then
                myLink = ""
                Exit Do
            End If
        Loop
        ' InStr returns a 1-based position, which Mid takes directly as its start, dropping the
        ' text before the match.
        Dim startPos As String = InStr(myLink, "")
        myLink = Mid(myLink, startPos)

        myLink = FormatXml(myLink)
        If Val(invCategory) = EmbeddedResources.ReadDouble(212708) Then
            invCategory = "B2G"
        ElseIf Val(invCategory) = EmbeddedResources.ReadDouble(212716) Then
            invCategory = "E1S"
        End If

        ' Rounding after every addition keeps the running sum at the configured number of
        ' decimals, so float drift cannot build up across many payments.
        Dim currentPosPack As Double = EmbeddedResources.ReadDouble(212724)
        For i = 0 To inv.payments.Count - 1
            Dim payment As paymentMethod = inv.payments(i)
            If payment.type = EmbeddedResources.ReadInt32(212740) Then currentPosPack = Math.Round(currentPosPack + payment.amount, EmbeddedResources.ReadInt32(212744))
        Next

        Dim myposTrans As New posTransaction
        Dim dict As Dictionary(Of String, Double)
        ' The keys total_netValue, vatAmount and total_grossValue are read from this dictionary
        ' only inside the threshold branch below.
        dict = ParseVatSummary(myLink)

        ' At or below the threshold, myposTrans keeps its default field values, and the payload is
        ' still built and sent with them.
        If Math.Round(currentPosPack, EmbeddedResources.ReadInt32(212752)) > EmbeddedResources.ReadDouble(212756) Then
            myposTrans.amount = Math.Round(currentPosPack, EmbeddedResources.ReadInt32(212764))
            myposTrans.netValue = dict("total_netValue")
            myposTrans.vatAmount = dict("vatAmount")
            myposTrans.grossValue = dict("total_grossValue")
            myposTrans.issuerVatNumber = inv.issuer.vatNumber
            myposTrans.series = inv.elements.series
            myposTrans.invoiceType = inv.elements.invoiceType
            myposTrans.issuerBranch = inv.issuer.branch
            myposTrans.terminalId = terminalId
        End If
        Dim custId1SubUrl = ""
        ' _useTestEnvironment chooses between the test and production endpoints.
        If _useTestEnvironment = True Then
            custId1SubUrl = "http://test.onlinepos.valnelix.com/api/api.php?username=testuser&pass={pass}"
        Else
            custId1SubUrl = "https://onlinepos.valnelix.com/api/api.php"
        End If

        Dim aa() As Object = {New JProperty("amount", myposTrans.amount), New JProperty("netValue", myposTrans.netValue), _
                              New JProperty("vatAmount", myposTrans.vatAmount), New JProperty("grossValue", myposTrans.grossValue), _
                              New JProperty("issuerVatNumber", myposTrans.issuerVatNumber), New JProperty("series", myposTrans.series), _
                              New JProperty("type", myposTrans.invoiceType), New JProperty("branch", myposTrans.issuerBranch), _
                              New JProperty("terminalId", myposTrans.terminalId), New JProperty("category", invCategory)}
        ' The JSON properties appear in the same order as the array above.
        Dim payload As JObject = New JObject(aa)

        ' Create a request using a URL that can receive a post. 
        ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(212812), SecurityProtocolType)
        Dim request As HttpWebRequest = CType(WebRequest.Create(custId1SubUrl), HttpWebRequest)
        request.Headers.Add("IdentityNo", _providerUserName)
        request.Headers.Add("AuthToken", _subscriptionKey)
        Try
            Dim data() As Byte = Text.Encoding.UTF8.GetBytes(payload.ToString)

            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json; charset=utf-8"
            request.Method = "PUT"
            ' ContentLength is the UTF-8 byte count rather than the character count, and it must
            ' be set before the request stream is opened.
            request.ContentLength = data.Length

            With request.GetRequestStream()
                .Write(data, 0, data.Length)
                .Close()
            End With

            ' A non-success HTTP status makes GetResponse throw a WebException, which leads to the
            ' error dictionary below.
            Dim response As WebResponse = request.GetResponse
            Dim streamIn As New StreamReader(response.GetResponseStream)
            Dim inString = streamIn.ReadToEnd
            streamIn.Close()
            response.Close()

            Dim tempDict As Dictionary(Of String, String)

            tempDict = ParseJsonToDictionary(inString)
            ' Assigning to an existing key keeps the key order, so indexing by i2 stays aligned
            ' while values are rewritten. A value that ConvertLongToDate maps to the default Date
            ' keeps its original text.
            For i2 = 0 To tempDict.Count - 1
                If tempDict.Keys.ElementAtOrDefault(i2) = "" Or tempDict.Keys.ElementAtOrDefault(i2) = "" Then
                    Dim dateToChange As Date = ConvertLongToDate(CLng(tempDict.Values.ElementAtOrDefault(i2)))
                    Dim myTime As String = ""
                    If dateToChange = Nothing Then
                        myTime = tempDict.Values.ElementAtOrDefault(i2)
                    Else
                        myTime = Format(dateToChange, "")
                    End If
                    tempDict(tempDict.Keys.ElementAtOrDefault(i2)) = myTime
                End If
            Next
            ' Dictionary.Add throws if the reply already contained a Provider_Path key.
            tempDict.Add("Provider_Path", cipher.DecodeValue(EmbeddedResources.ReadInt32(212848), payload.ToString))
            Return tempDict
        Catch ex As WebException
            ' Only a WebException is turned into a result here, and any other exception propagates
            ' to the caller.
            Dim tempDict As New Dictionary(Of String, String)
            tempDict.Clear()
            tempDict.Add("ValnelixError", "True")
            tempDict.Add("Provider_Path", cipher.DecodeValue(EmbeddedResources.ReadInt32(212852), payload.ToString))
            tempDict.Add("Error", cipher.DecodeValue(EmbeddedResources.ReadInt32(212856), ex.Message))
            Return tempDict
        End Try
    End Function

End Class
End Namespace
