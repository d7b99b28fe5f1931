Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace TeldaTec.MyDataApi

    ''' <summary>
    ''' The invoice model that MyDataClient and the providers fill, and its writer: an invoice
    ''' becomes a myDATA InvoicesDoc (the document RequestInvoices reads back). The nested types
    ''' that match a RequestInvoices structure keep its field names and types.
    ''' </summary>
    Public Class SendInvoices

        Private ReadOnly _aadeUserId As String
        Private ReadOnly _subscriptionKey As String
        Private ReadOnly _user As String
        Private ReadOnly _key As String
        Private ReadOnly _testEnv As Boolean
        Private ReadOnly _greekErrors As Boolean
        Private _lastXml As String = ""

        Public Const InvoiceNamespace As String = "http://www.aade.gr/myDATA/invoice/v1.0"
        Public Const IncomeClassificationNamespace As String = "https://www.aade.gr/myDATA/incomeClassificaton/v1.0"
        Public Const ExpensesClassificationNamespace As String = "https://www.aade.gr/myDATA/expensesClassificaton/v1.0"

        Sub New(AADEUserID As String, OcpApimSubscriptionKey As String, User As String, Key As String, Test_env As Boolean, GreekErrors As Boolean)
            _aadeUserId = AADEUserID
            _subscriptionKey = OcpApimSubscriptionKey
            _user = User
            _key = Key
            _testEnv = Test_env
            _greekErrors = GreekErrors
        End Sub

        ''' <summary>
        ''' Writes the invoice as an InvoicesDoc and keeps the text for ToString and
        ''' GetInvoiceAsBase64. withDeclaration puts the XML declaration first; compact writes
        ''' the document on one line, as it is signed.
        ''' </summary>
        Public Function PrepareInvoiceAsXml(inv As invoice, withDeclaration As Boolean, compact As Boolean) As String
            Dim settings As New XmlWriterSettings With {
                .OmitXmlDeclaration = Not withDeclaration,
                .Indent = Not compact,
                .Encoding = New UTF8Encoding(False)
            }
            Using stream As New MemoryStream()
                Using w As XmlWriter = XmlWriter.Create(stream, settings)
                    w.WriteStartElement("InvoicesDoc", InvoiceNamespace)
                    w.WriteAttributeString("xmlns", "icls", Nothing, IncomeClassificationNamespace)
                    w.WriteAttributeString("xmlns", "ecls", Nothing, ExpensesClassificationNamespace)
                    w.WriteStartElement("invoice", InvoiceNamespace)
                    If inv.elements.transmissionFailure > 0 Then Value(w, "transmissionFailure", inv.elements.transmissionFailure.ToString(CultureInfo.InvariantCulture))
                    WriteParty(w, "issuer", inv.issuer.vatNumber, inv.issuer.country, inv.issuer.branch, inv.issuer.name, inv.issuer.street, inv.issuer.streetNo, inv.issuer.postalCode, inv.issuer.city)
                    If Not String.IsNullOrEmpty(inv.counterpart.vatNumber) Then
                        WriteParty(w, "counterpart", inv.counterpart.vatNumber, inv.counterpart.country, inv.counterpart.branch, inv.counterpart.name, inv.counterpart.street, inv.counterpart.streetNo, inv.counterpart.postalCode, inv.counterpart.city)
                    End If
                    WriteHeader(w, inv.elements)
                    If inv.payments IsNot Nothing AndAlso inv.payments.Count > 0 Then
                        w.WriteStartElement("paymentMethods", InvoiceNamespace)
                        For Each pay As paymentMethod In inv.payments
                            WritePayment(w, pay)
                        Next
                        w.WriteEndElement()
                    End If
                    Dim totals(7) As Double
                    If inv.lines IsNot Nothing Then
                        For i As Integer = 0 To inv.lines.Count - 1
                            WriteLine(w, i + 1, inv.lines(i), totals)
                        Next
                    End If
                    WriteSummary(w, totals)
                    w.WriteEndElement()
                    w.WriteEndElement()
                End Using
                _lastXml = Encoding.UTF8.GetString(stream.ToArray())
            End Using
            Return _lastXml
        End Function

        ''' <summary>
        ''' The last document PrepareInvoiceAsXml wrote, as Base64 of its UTF-8 bytes.
        ''' </summary>
        Public Function GetInvoiceAsBase64() As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(_lastXml))
        End Function

        ''' <summary>
        ''' The last document PrepareInvoiceAsXml wrote.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _lastXml
        End Function

        Private Shared Sub Value(w As XmlWriter, name As String, text As String)
            w.WriteElementString(name, InvoiceNamespace, text)
        End Sub

        Private Shared Function Amount(number As Double) As String
            Return Math.Round(number, 2).ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        Private Shared Sub WriteParty(w As XmlWriter, element As String, vatNumber As String, country As String, branch As Integer, name As String, street As String, streetNo As String, postalCode As String, city As String)
            w.WriteStartElement(element, InvoiceNamespace)
            Value(w, "vatNumber", vatNumber)
            Value(w, "country", country)
            Value(w, "branch", branch.ToString(CultureInfo.InvariantCulture))
            If Not String.IsNullOrEmpty(name) Then Value(w, "name", name)
            If Not String.IsNullOrEmpty(postalCode) OrElse Not String.IsNullOrEmpty(city) Then
                w.WriteStartElement("address", InvoiceNamespace)
                If Not String.IsNullOrEmpty(street) Then Value(w, "street", street)
                If Not String.IsNullOrEmpty(streetNo) Then Value(w, "number", streetNo)
                Value(w, "postalCode", postalCode)
                Value(w, "city", city)
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        End Sub

        Private Shared Sub WriteHeader(w As XmlWriter, e As elements)
            w.WriteStartElement("invoiceHeader", InvoiceNamespace)
            Value(w, "series", e.series)
            Value(w, "aa", e.aa.ToString(CultureInfo.InvariantCulture))
            Value(w, "issueDate", e.issueDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            Value(w, "invoiceType", e.invoiceType)
            If e.selfPricing Then Value(w, "selfPricing", "true")
            If e.specialInvoiceCategory > 0 Then Value(w, "specialInvoiceCategory", e.specialInvoiceCategory.ToString(CultureInfo.InvariantCulture))
            w.WriteEndElement()
        End Sub

        Private Shared Sub WritePayment(w As XmlWriter, pay As paymentMethod)
            w.WriteStartElement("paymentMethodDetails", InvoiceNamespace)
            Value(w, "type", pay.type.ToString(CultureInfo.InvariantCulture))
            Value(w, "amount", Amount(pay.amount))
            If Not String.IsNullOrEmpty(pay.paymentMethodInfo) Then Value(w, "paymentMethodInfo", pay.paymentMethodInfo)
            If pay.tipAmount <> 0 Then Value(w, "tipAmount", Amount(pay.tipAmount))
            If Not String.IsNullOrEmpty(pay.transactionID) Then Value(w, "transactionId", pay.transactionID)
            If Not String.IsNullOrEmpty(pay.ProviderSignature.Signature) Then
                w.WriteStartElement("ProvidersSignature", InvoiceNamespace)
                Value(w, "SigningAuthor", pay.ProviderSignature.SigningAuthor)
                Value(w, "Signature", pay.ProviderSignature.Signature)
                w.WriteEndElement()
            End If
            If Not String.IsNullOrEmpty(pay.ECRToken.SessionNumber) Then
                w.WriteStartElement("ECRToken", InvoiceNamespace)
                Value(w, "SigningAuthor", pay.ECRToken.SigningAuthor)
                Value(w, "SessionNumber", pay.ECRToken.SessionNumber)
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        End Sub

        ''' <summary>
        ''' One invoiceDetails row; adds its amounts to totals (net, vat, withheld, fees, stamp
        ''' duty, other taxes, deductions).
        ''' </summary>
        Private Shared Sub WriteLine(w As XmlWriter, lineNumber As Integer, line As invoiceLine, totals As Double())
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            w.WriteStartElement("invoiceDetails", InvoiceNamespace)
            Value(w, "lineNumber", lineNumber.ToString(inv))
            If line.RecType > 0 Then Value(w, "recType", line.RecType.ToString(inv))
            If Not String.IsNullOrEmpty(line.taricNo) Then Value(w, "TaricNo", line.taricNo)
            If Not String.IsNullOrEmpty(line.itemCode) Then Value(w, "itemCode", line.itemCode)
            If Not String.IsNullOrEmpty(line.itemDescr) Then Value(w, "itemDescr", line.itemDescr)
            If line.fuelCode > 0 Then Value(w, "fuelCode", line.fuelCode.ToString(inv))
            If line.Quantity <> 0 Then Value(w, "quantity", line.Quantity.ToString(inv))
            If line.measurementUnit > 0 Then Value(w, "measurementUnit", line.measurementUnit.ToString(inv))
            If line.invoiceDetailType > 0 Then Value(w, "invoiceDetailType", line.invoiceDetailType.ToString(inv))
            Value(w, "netValue", Amount(line.netValue))
            Value(w, "vatCategory", line.VatCategory.ToString(inv))
            Value(w, "vatAmount", Amount(line.VatAmount))
            If line.vatExemptionCategory > 0 Then Value(w, "vatExemptionCategory", line.vatExemptionCategory.ToString(inv))
            If Not String.IsNullOrEmpty(line.dienergia.shipID) Then
                w.WriteStartElement("dienergia", InvoiceNamespace)
                Value(w, "applicationId", line.dienergia.applicationId)
                Value(w, "applicationDate", line.dienergia.applicationDate.ToString("yyyy-MM-dd", inv))
                If Not String.IsNullOrEmpty(line.dienergia.doy) Then Value(w, "doy", line.dienergia.doy)
                Value(w, "shipId", line.dienergia.shipID)
                w.WriteEndElement()
            End If
            If line.discountOption Then Value(w, "discountOption", "true")
            If line.withheldAmount <> 0 Then Value(w, "withheldAmount", Amount(line.withheldAmount))
            If line.withheldPercentCategory > 0 Then Value(w, "withheldPercentCategory", line.withheldPercentCategory.ToString(inv))
            If line.stampDutyAmount <> 0 Then Value(w, "stampDutyAmount", Amount(line.stampDutyAmount))
            If line.stampDutyPercentCategory > 0 Then Value(w, "stampDutyPercentCategory", line.stampDutyPercentCategory.ToString(inv))
            If line.feesAmount <> 0 Then Value(w, "feesAmount", Amount(line.feesAmount))
            If line.feesPercentCategory > 0 Then Value(w, "feesPercentCategory", line.feesPercentCategory.ToString(inv))
            If line.otherTaxesPercentCategory > 0 Then Value(w, "otherTaxesPercentCategory", line.otherTaxesPercentCategory.ToString(inv))
            If line.otherTaxesAmount <> 0 Then Value(w, "otherTaxesAmount", Amount(line.otherTaxesAmount))
            If line.deductionsAmount <> 0 Then Value(w, "deductionsAmount", Amount(line.deductionsAmount))
            If Not String.IsNullOrEmpty(line.lineComments) Then Value(w, "lineComments", line.lineComments)
            ' Income categories are category1_*, expense categories category2_*.
            Dim c As classification = line.classification
            If Not String.IsNullOrEmpty(c.Category) OrElse Not String.IsNullOrEmpty(c.Type) Then
                Dim expenses As Boolean = c.Category IsNot Nothing AndAlso c.Category.StartsWith("category2", StringComparison.Ordinal)
                Dim ns As String = If(expenses, ExpensesClassificationNamespace, IncomeClassificationNamespace)
                w.WriteStartElement(If(expenses, "expensesClassification", "incomeClassification"), InvoiceNamespace)
                If Not String.IsNullOrEmpty(c.Type) Then w.WriteElementString("classificationType", ns, c.Type)
                If Not String.IsNullOrEmpty(c.Category) Then w.WriteElementString("classificationCategory", ns, c.Category)
                w.WriteElementString("amount", ns, Amount(line.netValue))
                If expenses AndAlso Not String.IsNullOrEmpty(c.vatCategory) Then w.WriteElementString("vatCategory", ns, c.vatCategory)
                w.WriteEndElement()
            End If
            If line.otherQuantity <> 0 Then Value(w, "otherMeasurementUnitQuantity", line.otherQuantity.ToString(inv))
            If Not String.IsNullOrEmpty(line.otherMeasurementTitle) Then Value(w, "otherMeasurementUnitTitle", line.otherMeasurementTitle)
            w.WriteEndElement()
            totals(0) += line.netValue : totals(1) += line.VatAmount : totals(2) += line.withheldAmount : totals(3) += line.feesAmount
            totals(4) += line.stampDutyAmount : totals(5) += line.otherTaxesAmount : totals(6) += line.deductionsAmount
        End Sub

        Private Shared Sub WriteSummary(w As XmlWriter, totals As Double())
            w.WriteStartElement("invoiceSummary", InvoiceNamespace)
            Value(w, "totalNetValue", Amount(totals(0)))
            Value(w, "totalVatAmount", Amount(totals(1)))
            Value(w, "totalWithheldAmount", Amount(totals(2)))
            Value(w, "totalFeesAmount", Amount(totals(3)))
            Value(w, "totalStampDutyAmount", Amount(totals(4)))
            Value(w, "totalOtherTaxesAmount", Amount(totals(5)))
            Value(w, "totalDeductionsAmount", Amount(totals(6)))
            Value(w, "totalGrossValue", Amount(totals(0) + totals(1) - totals(2) + totals(3) + totals(4) + totals(5) - totals(6)))
            w.WriteEndElement()
        End Sub

#Region "Structures"

        ''' <summary>
        ''' lines and payments are lists, so copying an invoice shares them with the copy.
        ''' </summary>
        Public Structure invoice
            Dim issuer As issuer
            Dim counterpart As counterpart
            Dim elements As elements
            Dim lines As List(Of invoiceLine)
            Dim payments As List(Of paymentMethod)
        End Structure

        Public Structure elements
            Dim transmissionFailure As Integer
            Dim series As String
            Dim aa As Long
            Dim issueDate As Date
            Dim invoiceType As String
            ''' <summary>
            ''' Kept for the caller's own storage; not written to the document.
            ''' </summary>
            Dim isDeliveryNote As Boolean
            Dim selfPricing As Boolean
            Dim specialInvoiceCategory As Integer
            ''' <summary>
            ''' The taxes come from the invoice lines.
            ''' </summary>
            Dim lineData As Boolean
        End Structure

        ''' <summary>
        ''' A Class, so a line read from List(Of invoiceLine) is the line in the list.
        ''' </summary>
        Public Class invoiceLine
            Public RecType As Integer
            Public fuelCode As Integer
            Public Quantity As Double
            Public measurementUnit As Integer
            Public invoiceDetailType As Integer
            Public netValue As Double
            Public VatCategory As Integer
            Public VatAmount As Double
            Public vatExemptionCategory As Integer
            Public dienergia As dienergia
            Public discountOption As Boolean
            Public withheldAmount As Double
            Public withheldPercentCategory As Integer
            Public stampDutyAmount As Double
            Public stampDutyPercentCategory As Integer
            Public feesAmount As Double
            Public feesPercentCategory As Integer
            Public otherTaxesPercentCategory As Integer
            Public otherTaxesAmount As Double
            Public deductionsAmount As Double
            Public lineComments As String
            Public classification As classification
            Public itemDescr As String
            Public taricNo As String
            Public itemCode As String
            Public otherQuantity As Integer
            Public otherMeasurementTitle As String
        End Class

        Public Structure classification
            Dim Category As String
            Dim Type As String
            Dim vatCategory As String
        End Structure

        Public Structure ECRTokens
            Dim SigningAuthor As String
            Dim SessionNumber As String
        End Structure

        Public Structure ProvidersSignature
            Dim SigningAuthor As String
            Dim Signature As String
        End Structure

        Public Structure dienergia
            Dim applicationId As String
            Dim applicationDate As Date
            Dim doy As String
            Dim shipID As String
        End Structure

        Public Structure paymentMethod
            Dim type As Integer
            Dim amount As Double
            Dim paymentMethodInfo As String
            Dim tipAmount As Double
            Dim transactionID As String
            Dim ProviderSignature As ProvidersSignature
            Dim ECRToken As ECRTokens
        End Structure

        Public Structure issuer
            Dim vatNumber As String
            Dim country As String
            Dim branch As Integer
            Dim name As String
            Dim street As String
            Dim streetNo As String
            Dim postalCode As String
            Dim city As String
            Dim documentNo As String
            Dim supplyAccountNo As String
            Dim countryDocumentId As String
        End Structure

        Public Structure counterpart
            Dim vatNumber As String
            Dim country As String
            Dim branch As Integer
            Dim name As String
            Dim street As String
            Dim streetNo As String
            Dim postalCode As String
            Dim city As String
            Dim documentNo As String
            Dim supplyAccountNo As String
            Dim countryDocumentId As String
        End Structure

        ''' <summary>
        ''' The invoice types compared by name; invoiceType is text, so these are text too.
        ''' </summary>
        Public NotInheritable Class enumInvoiceType
            Public Const Issued_2_1 As String = "2.1"
        End Class

        ''' <summary>
        ''' Names, addresses and references a provider sends beside the myDATA invoice. A Class,
        ''' so what a provider writes into it is seen by its caller.
        ''' </summary>
        Public Class extraDetails
            Public b2g As Boolean
            Public b2gAddDocs As New List(Of B2GDocs)
            Public paymentTerminalID As String
            Public correlatedInvoice As String
            Public invoiceName As String
            Public invoiceNotes As String
            Public purchaseOrderReference As String
            Public buyerReference As String
            Public paymentTerms As String
            Public projectReference As String
            Public contractReference As String
            Public dispatchPlace As String
            Public dispatchDateAndTime As String
            Public movePurpose As String
            Public govID As String
            Public counterpartName As String
            Public counterpartAddress As String
            Public counterpartCity As String
            Public counterpartPostalCode As String
            Public counterpartPhone As String
            Public counterpartEmail As String
            Public counterpartJob As String
            Public counterpartTaxOffice As String
            Public counterpartCode As String
            Public partyName As String
            Public partyAddress As String
            Public partyCity As String
            Public partyPostalCode As String
            Public partyCountryCode As String
            Public issuerName As String
            Public issuerAddress As String
            Public issuerCity As String
            Public issuerPostalCode As String
            Public issuerPhone As String
            Public issuerEmail As String
            Public issuerGemh As String
        End Class

        Public Structure B2GDocs
            Dim ID As Long
            Dim amount As Double
        End Structure

        Public Structure peppolItemClass
            Dim itemID As String
            Dim itemClass As String
        End Structure

        ''' <summary>
        ''' A provider's data for one invoice line, read by the same index as invoice.lines.
        ''' </summary>
        Public Structure provLine
            Dim itemName As String
            Dim itemCode As String
            Dim itemClass As List(Of peppolItemClass)
            Dim peppolTaxCategory As String
            Dim peppolExemptionCode As String
            Dim peppolExemptionText As String
            Dim peppolMeasurementUnit As String
            Dim itemMeasurementUnit As String
            Dim isService As Boolean
            Dim discountPercentage As Double?
            Dim discountAmount As Double?
            Dim countryOfOrigin As String
        End Structure

        Public Class primerData
            Public extraDetails As New extraDetails
        End Class

        Public Class cyvetorData
            Public extraDetails As New extraDetails
            Public invoiceLines As New List(Of provLine)
        End Class

        Public Class valnelixData
            Public extraDetails As New extraDetails
            Public invoiceLines As New List(Of provLine)
        End Class

#End Region

    End Class

End Namespace
