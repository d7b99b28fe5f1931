' Reads invoice data from a myDATA-style XML string into the class's result types: the income
' classification, the payment method amounts, and the invoice summary totals. Each reader parses
' the string with XDocument, loads it into an XmlDocument, and queries it with XPath through a
' namespace manager. Numeric fields pass through a character replacement and query.Normalize
' before Double.TryParse. The readers share no state beyond _apiClient, which supplies the
' DataQueryService, so they can be called in any order.
Imports System.Xml
Imports Singletons

Namespace TeldaTec.MyDataApi

    Partial Public Class RequestInvoices

        ''' <summary>
        ''' Returns the classification from the last incomeClassification node. Each loop pass
        ''' overwrites both fields, so earlier nodes are discarded. Absent elements give "".
        ''' </summary>
        Private Function ReadIncomeClassification(ByVal p_xmlStr As String) As incomeClassification
            Dim query As DataQueryService = _apiClient.CreateEntry()
            Dim retVal As incomeClassification = CreateIncomeClassification()

            If p_xmlStr = String.Empty Then
                Return retVal
            End If

            ' Parsing into an XDocument and then loading its reader into an XmlDocument gives a
            ' DOM that SelectNodes can query with the namespace manager below.
            Dim doc As XDocument = XDocument.Parse(p_xmlStr)

            Dim reader As XmlReader = doc.CreateReader()
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(reader)

            ' The prefixes exist only for these XPath queries; a node matches only when its
            ' namespace URI equals the one mapped here, so a URI that differs from the document's
            ' by one character finds nothing.
            Dim nm As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            nm.AddNamespace("m", "http://www.aade.gr/myDATA/invoice/v1.0")
            nm.AddNamespace("aade-book", "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nm.AddNamespace("xsd2", "http://www.w3.org/2001/XMLSchema")

            ' The leading "//" finds incomeClassification elements at any depth, unlike the
            ' absolute paths used by the other readers.
            Dim incomeClassificationRequest As XmlNodeList = xmlDoc.SelectNodes("//m:incomeClassification", nm)

            For Each node As XmlNode In incomeClassificationRequest
                Dim n1 As XmlNode = node.SelectSingleNode("aade-book:classificationType", nm)
                retVal.classificationType = If(n1 Is Nothing, "", n1.InnerText.Trim)

                Dim n2 As XmlNode = node.SelectSingleNode("aade-book:classificationCategory", nm)
                retVal.classificationCategory = If(n2 Is Nothing, "", n2.InnerText.Trim)
            Next
            Return retVal
        End Function

        ''' <summary>
        ''' Builds one CodeAmountPair per paymentMethodDetails element, in document order; an empty
        ''' result means the document had no such elements under the invoicesDoc root.
        ''' </summary>
        Private Function ReadInvoiceDetails(ByVal p_xmlStr As String) As List(Of CodeAmountPair)
            Dim query As DataQueryService = _apiClient.CreateEntry()
            Dim retVal As List(Of CodeAmountPair) = New List(Of CodeAmountPair)()

            Dim doc As XDocument = XDocument.Parse(p_xmlStr)

            Dim reader As XmlReader = doc.CreateReader()
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(reader)

            Dim nm As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            nm.AddNamespace("m", "http://www.aade.gr/myDATA/invoice/v1.0")
            nm.AddNamespace("ic", "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nm.AddNamespace("xsd2", "http://www.w3.org/2001/XMLSchema")

            Dim paymentRequest As XmlNodeList = xmlDoc.SelectNodes("/m:invoicesDoc/m:paymentMethods/m:paymentMethodDetails", nm)

            For Each node As XmlNode In paymentRequest
                Dim p1 As CodeAmountPair = CreateCodeAmountPair()

                Dim n1 As XmlNode = node.SelectSingleNode("m:type", nm)
                ' A missing type element gives an empty code rather than skipping the entry.
                p1.Code = If(n1 Is Nothing, "", n1.InnerText.Trim)

                Dim n2 As XmlNode = node.SelectSingleNode("m:amount", nm)
                ' The null-conditional yields Nothing when the amount element is absent, instead
                ' of throwing.
                Dim amount As String = n2?.InnerText.Trim
                ' TryParse writes straight into p1.Amount and sets it to 0 whenever the normalized
                ' text does not parse, so a bad amount is stored as 0, not reported.
                Double.TryParse(query.Normalize(Replace(amount, StringTable.GetString(7685), StringTable.GetString(7727))), p1.Amount)

                ' Each entry is added even when its code is empty or its amount is 0.
                retVal.Add(p1)

            Next
            Return retVal
        End Function

        ''' <summary>
        ''' Fills the eight summary totals from invoiceSummary; fields keep the values set by
        ''' CreateInvoiceTotals only when no summary node matches.
        ''' </summary>
        Private Function ReadInvoiceTotals(ByVal p_xmlStr As String) As invoiceTotals
            Dim query As DataQueryService = _apiClient.CreateEntry()
            Dim retVal As invoiceTotals = CreateInvoiceTotals()

            Dim doc As XDocument = XDocument.Parse(p_xmlStr)

            Dim reader As XmlReader = doc.CreateReader()
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(reader)

            Dim nm As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            nm.AddNamespace("m", "http://www.aade.gr/myDATA/invoice/v1.0")
            nm.AddNamespace("aade-book", "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")
            nm.AddNamespace("xsd2", "http://www.w3.org/2001/XMLSchema")

            ' The absolute path matches only an invoiceSummary that is a direct child of the
            ' invoicesDoc root; any other root gives an empty list.
            Dim summaryRequest As XmlNodeList = xmlDoc.SelectNodes("/m:invoicesDoc/m:invoiceSummary", nm)

            ' Each pass rewrites all eight fields, so with two summary nodes the second one's
            ' values win, and a total whose text fails to parse in it becomes 0 even if the first
            ' node set it.
            For Each node As XmlNode In summaryRequest
                Dim n1 As XmlNode = node.SelectSingleNode("m:totalNetValue", nm)
                Dim n1val As String = n1?.InnerText.Trim
                ' The same replace, normalize and parse steps apply to every total, so a change to
                ' number handling must be made in all eight places here and in ReadInvoiceDetails.
                Double.TryParse(query.Normalize(Replace(n1val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.netValue)

                Dim n2 As XmlNode = node.SelectSingleNode("m:totalVatAmount", nm)
                Dim n2val As String = n2?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n2val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.vatAmount)

                Dim n3 As XmlNode = node.SelectSingleNode("m:totalWithheldAmount", nm)
                Dim n3val As String = n3?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n3val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.withHeldAmount)

                Dim n4 As XmlNode = node.SelectSingleNode("m:totalFeesAmount", nm)
                Dim n4val As String = n4?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n4val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.feesAmount)

                Dim n5 As XmlNode = node.SelectSingleNode("m:totalStampDutyAmount", nm)
                Dim n5val As String = n5?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n5val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.stampDutyAmount)

                Dim n6 As XmlNode = node.SelectSingleNode("m:totalOtherTaxesAmount", nm)
                Dim n6val As String = n6?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n6val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.otherTaxesAmount)

                Dim n7 As XmlNode = node.SelectSingleNode("m:totalDeductionsAmount", nm)
                Dim n7val As String = n7?.InnerText.Trim
                Double.TryParse(query.Normalize(Replace(n7val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.deductionsAmount)

                Dim n8 As XmlNode = node.SelectSingleNode("m:totalGrossValue", nm)
                Dim n8val As String = n8?.InnerText.Trim
                ' grossValue is read from the document as given; it is not checked against the
                ' other totals.
                Double.TryParse(query.Normalize(Replace(n8val, StringTable.GetString(7685), StringTable.GetString(7727))), retVal.grossValue)
            Next
            Return retVal
        End Function

    End Class

End Namespace
