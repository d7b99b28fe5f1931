' Turns an XML invoices document into one elements object by reading the header fields of each
' invoice node. The text is parsed into an XDocument, then replayed through a reader into an
' XmlDocument so that prefixed XPath queries can run against a namespace manager. Every invoice
' node writes into the same object, so after the loop it holds the header values of the last
' invoice in document order. Missing text fields become empty strings, while numeric, date and
' Boolean fields go through TryParse and take their type's default when parsing fails.
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Cryptography
Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports System.Xml.Serialization
Imports Formatting = Newtonsoft.Json.Formatting
Imports JsonConvert = Newtonsoft.Json.JsonConvert

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    ''' <summary>
    ''' Throws when xmlInvoice is not well-formed XML, because XDocument.Parse raises on malformed
    ''' text; the node reads that follow do not throw when an element is missing.
    ''' </summary>
    Private Function ParseInvoices(ByVal xmlInvoice As String) As elements
        Dim dbRequests As Global.Singletons.DataQueryService = _apiClient.CreateEntry()
        Dim Invoice As elements = CreateElements()

        Dim xmlDoc As XDocument = XDocument.Parse(xmlInvoice)
        Dim xr As XmlReader = xmlDoc.CreateReader()

        ' Loading from the XDocument's reader builds an XmlDocument whose NameTable the namespace
        ' manager below shares.
        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(xr)

        Dim nsMgr As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)
        ' The root and invoice elements must be in this namespace, or the query below matches
        ' nothing and the loop body never runs.
        nsMgr.AddNamespace("ns", "http://www.aade.gr/myDATA/invoice/v1.0")
        nsMgr.AddNamespace("ext", "http://www.aade.gr/myDATA/incomeClassificaton/v1.0")
        nsMgr.AddNamespace("icls", "https://www.aade.gr/myDATA/incomeClassificaton/v1.0")

        ' The absolute path selects only invoice elements that are direct children of an
        ' InvoicesDoc root.
        Dim xmlInvoices As XmlNodeList = doc.SelectNodes("/ns:InvoicesDoc/ns:invoice", nsMgr)
        Dim list As ArrayList = New ArrayList()
        list.Sort()
        For Each xmlInvoice1 As XmlNode In xmlInvoices
            ' The ?. operator turns a missing element into Nothing instead of an exception, and
            ' the next line maps that to an empty string; every text field below uses the same
            ' pattern.
            Dim series As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:series", nsMgr)?.InnerText
            If series Is Nothing Then series = ""
            Invoice.series = series

            Dim aa As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:aa", nsMgr)?.InnerText
            ' TryParse writes its default on failure, so a missing aa or text such as "A12" gives
            ' SequenceNumber 0.
            Long.TryParse(aa, Invoice.SequenceNumber)

            Dim issueDate As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:issueDate", nsMgr)?.InnerText
            ' This is parsed with the current thread culture, and failure stores
            ' DateTime.MinValue.
            DateTime.TryParse(issueDate, Invoice.issueDate)

            Dim invoiceType As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:invoiceType", nsMgr)?.InnerText
            If invoiceType Is Nothing Then invoiceType = ""
            Invoice.invoiceType = invoiceType

            Dim VPO As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:vatPaymentSuspension", nsMgr)?.InnerText
            ' Boolean.TryParse accepts only true or false, in any letter case, so "1" yields
            ' False.
            Boolean.TryParse(VPO, Invoice.vatPaymentSuspension)

            Dim currency As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:currency", nsMgr)?.InnerText
            If currency Is Nothing Then currency = ""
            Invoice.currency = currency

            Dim exchangeRate As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:exchangeRate", nsMgr)?.InnerText
            ' The rate is read in the invariant culture, so "1.0865" is 1.0865 under any culture; a
            ' failed parse leaves 0.
            Decimal.TryParse(dbRequests.Normalize(exchangeRate), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Invoice.exchangeRate)

            Dim correlatedInvoices As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:correlatedInvoices", nsMgr)?.InnerText
            If correlatedInvoices Is Nothing Then correlatedInvoices = ""
            Invoice.correlatedInvoices = correlatedInvoices

            Dim selfPricingText As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:selfPricing", nsMgr)?.InnerText
            Boolean.TryParse(selfPricingText, Invoice.selfPricing)

            Dim dispatchDate As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:dispatchDate", nsMgr)?.InnerText
            DateTime.TryParse(dispatchDate, Invoice.dispatchDate)
            Dim dispatchTime As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:dispatchTime", nsMgr)?.InnerText
            If dispatchTime Is Nothing Then dispatchTime = ""
            Invoice.dispatchTime = dispatchTime
            Dim vehicleNumber As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:vehicleNumber", nsMgr)?.InnerText
            If vehicleNumber Is Nothing Then vehicleNumber = ""
            Invoice.vehicleNumber = vehicleNumber

            Dim movePurpose As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:movePurpose", nsMgr)?.InnerText
            ' An absent or non-numeric code stores 0, which callers cannot tell apart from an
            ' explicit 0 in the document.
            Integer.TryParse(movePurpose, Invoice.movePurpose)

            Dim fuelInvoice As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:fuelInvoice", nsMgr)?.InnerText
            Boolean.TryParse(fuelInvoice, Invoice.fuelInvoice)

            Dim specialInvoiceCategory As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:specialInvoiceCategory", nsMgr)?.InnerText
            Integer.TryParse(specialInvoiceCategory, Invoice.specialInvoiceCategory)
            Dim invoiceVariationType As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:invoiceVariationType", nsMgr)?.InnerText
            Integer.TryParse(invoiceVariationType, Invoice.invoiceVariationType)
            Dim isDeliveryNote As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:isDeliveryNote", nsMgr)?.InnerText
            Boolean.TryParse(isDeliveryNote, Invoice.isDeliveryNote)

            Dim otherMovePurposeTitle As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:otherMovePurposeTitle", nsMgr)?.InnerText
            If otherMovePurposeTitle Is Nothing Then otherMovePurposeTitle = ""
            Invoice.otherMovePurposeTitle = otherMovePurposeTitle

            Dim thirdPartyCollection As String = xmlInvoice1.SelectSingleNode("ns:invoiceHeader/ns:thirdPartyCollection", nsMgr)?.InnerText
            ' This is the last header field read, so any other fields of Invoice keep what
            ' CreateElements or an earlier invoice left in them.
            Boolean.TryParse(thirdPartyCollection, Invoice.thirdPartyCollection)
        Next

        Return Invoice
    End Function

End Class
End Namespace
