' Turns an XML response string into a list of invoiceLine objects, one for each invoice element
' found anywhere in the document. The string is parsed, loaded into an XmlDocument, and each
' matched node is then read child by child. Text fields go through GetValueStr or are assigned
' directly. Numeric fields go through IsNum, with monetary amounts first passed through the query
' service's Normalize, and the dienergia date goes through IsDate. Each child value passes through
' EraseCRLF first, while the income and expense classifications are handed to their own helpers
' along with the node's whole markup.
Imports System.Xml

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices


    ''' <summary>
    ''' για να παρει τα χαρακτηριστικά
    ''' </summary>
    Private Function ParseInvoiceLines(ByVal p_ResponseDoc As String) As List(Of invoiceLine)
        ' One query service is created per call and shared by every line in the loop; within this
        ' method it is used only to normalize the amount fields before IsNum reads them.
        Dim queryService As Global.Singletons.DataQueryService = _apiClient.CreateEntry()
        Dim invLines As New List(Of invoiceLine)

        '' XML to invoiceLine
        Dim xmlDoc As XmlDocument

        Dim nsmgr As XmlNamespaceManager
        '' Select e-invoice nodes
        Dim nodelist As XmlNodeList
        '' Branches
        Dim nodeLine As XmlNode
        '' Initialize Invoice object
        Dim newInvLine As invoiceLine

        Dim xmlNodeList As ArrayList = New ArrayList

        ' Going through XDocument.Parse means a malformed response throws here, before any line is
        ' built; nothing in this method catches it, so the caller gets the exception and no
        ' partial list.
        Dim xmlReader As XmlReader = Xml.Linq.XDocument.Parse(p_ResponseDoc).CreateReader
        xmlDoc = New XmlDocument
        xmlDoc.Load(xmlReader)
        '' enforce default NS urn   
        nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)

        nsmgr.AddNamespace("dd", "")
        nsmgr.AddNamespace("ec", "")
        nsmgr.AddNamespace("", "")
        ' The "//" descendant axis matches invoice elements at any depth, in document order, so
        ' the returned list keeps that order; when nothing matches, the loop body never runs and
        ' an empty list is returned.
        nodelist = xmlDoc.DocumentElement.SelectNodes("//dd:invoice", nsmgr)

        '' Loop on child nodes

        For Each nodeLine In nodelist
            ' A new object per node keeps values from one invoice out of the next; a field whose
            ' element is missing ends up as CreateInvoiceLine left it or as GetValueStr, IsNum or
            ' IsDate handle Nothing.
            newInvLine = CreateInvoiceLine()
            With newInvLine
                Dim c1 As XmlNode
                ' Paths without a leading slash are relative to the current invoice node and
                ' search only its direct children; SelectSingleNode returns the first match, so
                ' any repeated child element after the first is ignored.
                c1 = nodeLine.SelectSingleNode("dd:lineNumber", nsmgr)
                ' InnerXml keeps child markup and escaped entities, so text such as "&" arrives as
                ' "&amp;". A missing element passes Nothing on to GetValueStr.
                Dim c1Val As String = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                GetValueStr(c1Val, .lineNumber)

                c1 = nodeLine.SelectSingleNode("dd:recType", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                Dim dum As Boolean = GetValueStr(c1Val, .RecType)

                c1 = nodeLine.SelectSingleNode("dd:fuelCode", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                GetValueStr(c1Val, .fuelCode)

                c1 = nodeLine.SelectSingleNode("dd:quantity", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' Quantity is passed to IsNum without the Normalize step that the amount fields
                ' below use, so its text reaches the conversion exactly as EraseCRLF left it.
                IsNum(Replace(c1Val, "", ""), .Quantity)

                c1 = nodeLine.SelectSingleNode("dd:measurementUnit", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .measurementUnit)

                '2xml:string(//dd:invoiceDetailType) => .invoiceDetailType
                c1 = nodeLine.SelectSingleNode("dd:invoiceDetailType", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                GetValueStr(c1Val, .invoiceDetailType)

                '2xml:string(//dd:netValue) => .net Value
                c1 = nodeLine.SelectSingleNode("dd:netValue", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' For amounts, Normalize runs on the text before IsNum converts it into the field;
                ' the same Normalize-then-IsNum chain is repeated for each amount field below.
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .netValue)

                '2xml:string(//dd:vatCategory)=> .VatCategory
                c1 = nodeLine.SelectSingleNode("dd:vatCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .VatCategory)

                '2xml:string(//dd:vatAmount)=> .VatAmount
                c1 = nodeLine.SelectSingleNode("dd:vatAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .VatAmount)

                '2xml:string(//dd:vatExemptionCategory)=> .vatExemptionCategory
                c1 = nodeLine.SelectSingleNode("dd:vatExemptionCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                GetValueStr(c1Val, .vatExemptionCategory)

                '2xml:string(//dd:dienergia/dd:applicationId)=> .dienergia.applicationId
                c1 = nodeLine.SelectSingleNode("dd:dienergia/dd:applicationId", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' Plain text fields are assigned directly instead of through GetValueStr, with a
                ' missing element mapped to an empty string so the field never holds Nothing.
                If c1Val Is Nothing Then c1Val = ""
                .dienergia.applicationId = c1Val

                '2xml:string(//dd:dienergia/dd:applicationDate)=> .dienergia.applicationDate
                c1 = nodeLine.SelectSingleNode("dd:dienergia/dd:applicationDate", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' The date goes through IsDate rather than being stored as text, so how IsDate
                ' treats Nothing or an unparsable value decides what a missing or bad date
                ' becomes.
                dum = IsDate(c1Val, .dienergia.applicationDate)

                '2xml:string(//dd:dienergia/dd:doy)=> .dienergia.doy
                c1 = nodeLine.SelectSingleNode("dd:dienergia/dd:doy", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .dienergia.doy = c1Val

                '2xml:string(//dd:dienergia/dd:shipID)=> .dienergia.shipID
                c1 = nodeLine.SelectSingleNode("dd:dienergia/dd:shipID", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .dienergia.shipID = c1Val

                '2xml:string(//dd:discountOption)=> .discountOption
                c1 = nodeLine.SelectSingleNode("dd:discountOption", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .discountOption)

                '2xml:string(//dd:withheldAmount)=> .withheldAmount
                c1 = nodeLine.SelectSingleNode("dd:withheldAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .withheldAmount)

                '2xml:string(//dd:withheldPercentCategory)=> .withheldPercentCategory
                c1 = nodeLine.SelectSingleNode("dd:withheldPercentCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .withheldPercentCategory)

                '2xml:string(//dd:stampDutyAmount)=> .stampDutyAmount
                c1 = nodeLine.SelectSingleNode("dd:stampDutyAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                IsNum(queryService.Normalize(Replace(c1Val, "", "")), .stampDutyAmount)

                '2xml:string(//dd:stampDutyPercentCategory)=> .stampDutyPercentCategory
                c1 = nodeLine.SelectSingleNode("dd:stampDutyPercentCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .stampDutyPercentCategory)

                '2xml:string(//dd:feesAmount)=> .feesAmount
                c1 = nodeLine.SelectSingleNode("dd:feesAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .feesAmount)

                '2xml:string(//dd:feesPercentCategory)=> .feesPercentCategory
                c1 = nodeLine.SelectSingleNode("dd:feesPercentCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                GetValueStr(c1Val, .feesPercentCategory)

                '2xml:string(//dd:otherTaxesPercentCategory)=> .otherTaxesPercentCategory
                c1 = nodeLine.SelectSingleNode("dd:otherTaxesPercentCategory", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = GetValueStr(c1Val, .otherTaxesPercentCategory)

                '2xml:string(//dd:otherTaxesAmount)=> .otherTaxesAmount
                c1 = nodeLine.SelectSingleNode("dd:otherTaxesAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .otherTaxesAmount)

                '2xml:string(//dd:deductionsAmount)=> .deductionsAmount
                c1 = nodeLine.SelectSingleNode("dd:deductionsAmount", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .deductionsAmount)

                '2xml:string(//dd:lineComments)=> .lineComments
                c1 = nodeLine.SelectSingleNode("dd:lineComments", nsmgr)
                ' Because InnerXml is used, free-text fields such as comments keep any entity
                ' escaping from the response rather than the decoded characters.
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .lineComments = c1Val

                '2xml:string(//dd:quantity15)=> .quantity15
                c1 = nodeLine.SelectSingleNode("dd:quantity15", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' quantity15 is treated as an amount and normalized before conversion, unlike the
                ' plain quantity field read earlier.
                dum = IsNum(queryService.Normalize(Replace(c1Val, "", "")), .quantity15)

                '2xml:string(//dd:itemDescr)=> .itemDescr
                c1 = nodeLine.SelectSingleNode("dd:itemDescr", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .itemDescr = c1Val

                '2xml:string(//dd:taricNo)=> .taricNo
                c1 = nodeLine.SelectSingleNode("dd:taricNo", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .taricNo = c1Val

                '2xml:string(//dd:itemCode)=> .itemCode
                c1 = nodeLine.SelectSingleNode("dd:itemCode", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .itemCode = c1Val

                '2xml:string(//dd:otherQuantity)=> .otherQuantity
                c1 = nodeLine.SelectSingleNode("dd:otherQuantity", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                ' otherQuantity is read as text through GetValueStr, not through IsNum, so no
                ' Normalize step or numeric conversion applies to it.
                dum = GetValueStr(c1Val, .otherQuantity)

                '2xml:string(//dd:otherMeasurementTitle)=> .otherMeasurementTitle
                c1 = nodeLine.SelectSingleNode("dd:otherMeasurementTitle", nsmgr)
                c1Val = If(c1 Is Nothing, Nothing, EraseCRLF(c1.InnerXml))
                If c1Val Is Nothing Then c1Val = ""
                .otherMeasurementTitle = c1Val

                ' Both classifications receive this node's markup as a string and parse it
                ' themselves, so nsmgr does not apply to them.
                .incomeClassification = ReadIncomeClassification(nodeLine.OuterXml)
                ' OuterXml includes the invoice element's own tag, so both classification helpers
                ' see the whole invoice node rather than only its children.
                .expensesClassification = getExpenseClass(nodeLine.OuterXml)

                ' The line is added only after every field has been filled; an exception from any
                ' helper above aborts the whole call instead of skipping just this node.
                invLines.Add(newInvLine)
            End With
        Next

        ' The list holds one entry per matched invoice element, in the order those elements appear
        ' in the response.
        Return invLines

    End Function

End Class
End Namespace
