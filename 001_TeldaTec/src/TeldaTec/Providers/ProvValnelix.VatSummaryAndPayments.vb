' Turns invoice data into pieces of a provider request. It reads the tax totals from a myDATA XML
' document into a dictionary keyed "0" to "7". It also builds JSON properties for the invoice's
' payments, for a payment-method marker and for the item lines. Each builder walks its list in
' order and returns one named JProperty for the caller to place into a larger JSON object.
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml

Namespace TeldaTec.Providers

    Partial Public Class ProvValnelix


#Region "Invlice details"

        Private Function ParseVatSummary(ByVal myDataXML As String) As Dictionary(Of String, Double)
            ' Stays Nothing when no tax-total node matches, so callers get Nothing rather than an
            ' empty dictionary.
            Dim result As Dictionary(Of String, Double) = Nothing
            Dim t As New Dictionary(Of String, Double)

            ' Loads the text through an XDocument reader into an XmlDocument so XPath queries with
            ' a namespace manager can run on it.
            Dim myDataAgile As XDocument = XDocument.Parse(myDataXML)
            Dim s As XmlReader = myDataAgile.CreateReader
            Dim doc As New XmlDocument
            doc.Load(s)

            Dim ns As New XmlNamespaceManager(doc.NameTable)
            Dim al As Dictionary(Of String, String) = MyDataOptions.AadeActionsUrl
            ' The child queries below use the prefix "ns", and they only resolve if that prefix is
            ' registered here.
            ns.AddNamespace(MyDataOptions.nsKey, al(ActionNames.SendDocTypes))
            ns.AddNamespace("icls", "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            ns.AddNamespace("ecls", "https://www.aade.gr/myDATA/expensesClassificaton/v1.0")

            Dim tL As XmlNodeList = doc.DocumentElement.SelectNodes(XPathTaxTotals, ns)
            For Each i As XmlNode In tL
                Dim total As Double = GetNodeValue(i.SelectSingleNode("ns:taxTotalsUnit", ns))
                Dim vatValue As Double = GetNodeValue(i.SelectSingleNode("ns:categoryVatValue", ns))
                Dim basedOn As Double = GetNodeValue(i.SelectSingleNode("ns:basedOn", ns))
                Dim vatCategory As Double = GetNodeValue(i.SelectSingleNode("ns:categoryVatNumber", ns))
                Dim vatExemptionCategory As Double = GetNodeValue(i.SelectSingleNode("ns:categoryVatExemptionCaseNumber", ns))
                Dim vatOtherCategory As Double = GetNodeValue(i.SelectSingleNode("ns:taxTypeNumber", ns))
                Dim vatOtherAmount As Double = GetNodeValue(i.SelectSingleNode("ns:taxRateUnit", ns))
                Dim taxAmount As Double = GetNodeValue(i.SelectSingleNode("ns:taxAmount", ns))

                ' Every matched node writes the same eight keys into the one dictionary t, so with
                ' several nodes only the last node's values remain. Each value is rounded to two
                ' decimals, category numbers included; for example, a taxAmount of 3.456 is stored
                ' under "7" as 3.46.
                t("0") = Math.Round(total, 2)
                t("1") = Math.Round(vatValue, 2)
                t("2") = Math.Round(basedOn, 2)
                t("3") = Math.Round(vatCategory, 2)
                t("4") = Math.Round(vatExemptionCategory, 2)
                t("5") = Math.Round(vatOtherCategory, 2)
                t("6") = Math.Round(vatOtherAmount, 2)
                t("7") = Math.Round(taxAmount, 2)
                result = t
            Next

            Return result
        End Function

        ''' <summary>
        ''' Builds one JSON object per payment, in list order, and puts them in a "payments" array.
        ''' </summary>
        Private Function BuildPaymentsProperty(ByVal inv As invoice, ByVal options As extraDetails) As JProperty
            Dim payArray As JArray = New JArray
            For i As Integer = 0 To inv.payments.Count - 1

                Dim pay As paymentMethod = inv.payments(i)
                Dim terminalid As String = options.paymentTerminalID
                ' Type 7 payments send an empty terminal ID. Every other type gets the terminal ID
                ' from options.
                If pay.type = 7 Then terminalid = ""

                Dim payO As Object() = New Object() _
                {
                    New JProperty("tipAmount", Math.Round(pay.tipAmount, 2)),
                    New JProperty("amount", Math.Round(pay.amount, 2)),
                    New JProperty("type", pay.type),
                    New JProperty("paymentMethodInfo", pay.paymentMethodInfo),
                    New JProperty("tid", terminalid),
                    New JProperty("authorization", pay.transactionID),
                    New JProperty("signingAuthor", pay.ProviderSignature.SigningAuthor),
                    New JProperty("signature", pay.ProviderSignature.Signature)
                    }

                payArray.Add(New JObject(payO))
            Next
            Return New JProperty("payments", New JArray(payArray))
        End Function

        Private Function BuildPaymentTypeProperty(ByVal inv As invoice) As JProperty

            ' Starts as a null-valued property, so an empty payment list returns "paymentMethods"
            ' with a null value.
            Dim val As JProperty = New JProperty("paymentMethods", Nothing)
            For i As Integer = 0 To inv.payments.Count - 1
                ' Any type 3 payment sets the marker and ends the scan. For payment types [1, 3,
                ' 7], the loop stops at the second entry and returns "MYDATA_PAY_WEB".
                If inv.payments(i).type = 3 Then
                    val = New JProperty("paymentMethods", "MYDATA_PAY_WEB")
                    Exit For
                End If
                val = New JProperty("paymentMethods", Nothing)
            Next

            Return val
        End Function

        Private Function BuildItemsProperty(ByVal lines As List(Of peppolItemClass)) As JProperty

            Dim items As JArray = New JArray
            For i As Integer = 0 To lines.Count - 1
                Dim l As peppolItemClass = lines(i)

                ' Each line sends only its ID and class, and itemName is always null.
                Dim dataO As Object() = New Object() _
                {
                    New JProperty("itemID", l.itemID),
                    New JProperty("itemClass", l.itemClass),
                    New JProperty("itemName", Nothing)
                    }

                items.Add(New JObject(dataO))
            Next

            ' An empty lines list gives an empty "peppolItems" array.
            Return New JProperty("peppolItems", New JArray(items))
        End Function

#End Region

    End Class

End Namespace
