' Builds default-filled invoice records and reads fetched invoices back out of the API client's
' response data. Each Create function fills a structure with empty strings, Date.MinValue, or
' numbers read from EmbeddedResources at fixed offsets, and every call returns a fresh value.
' Request clears the client's row list, makes sure a search-parameter array exists, then hands
' everything to FetchInvoiceBatch. The get functions are meant to be called after that to read the
' results. getInvoice parses one response row's columns into issuer, counterpart, elements, lines,
' payments and transport parts, and merges the parsed totals into elements.
Imports Singletons

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    ''' <summary>
    ''' Every numeric field comes from its own EmbeddedResources offset. Offsets here advance by 4
    ''' after a ReadInt32 and by 8 after a ReadDouble, so a new field needs an offset that does not
    ''' overlap its neighbours. Text fields start as empty strings and the dienergia date as
    ''' Date.MinValue.
    ''' </summary>
    Private Function CreateInvoiceLine() As invoiceLine
        Dim line As invoiceLine
        line.lineNumber = EmbeddedResources.ReadInt32(5264)
        line.RecType = EmbeddedResources.ReadInt32(5268)
        line.fuelCode = EmbeddedResources.ReadInt32(5272)
        line.Quantity = EmbeddedResources.ReadDouble(5276)
        line.measurementUnit = EmbeddedResources.ReadInt32(5284)
        line.invoiceDetailType = EmbeddedResources.ReadInt32(5288)
        line.netValue = EmbeddedResources.ReadDouble(5292)
        line.VatCategory = EmbeddedResources.ReadInt32(5300)
        line.VatAmount = EmbeddedResources.ReadDouble(5304)
        line.vatExemptionCategory = EmbeddedResources.ReadInt32(5312)
        line.dienergia.applicationId = ""
        line.dienergia.applicationDate = Date.MinValue
        line.dienergia.doy = ""
        line.dienergia.shipID = ""
        ' Any stored value other than zero makes discountOption True. The Boolean fields in
        ' CreateElements use the same nonzero test.
        line.discountOption = EmbeddedResources.ReadInt32(5316) <> 0
        line.withheldAmount = EmbeddedResources.ReadDouble(5320)
        line.withheldPercentCategory = EmbeddedResources.ReadInt32(5328)
        line.stampDutyAmount = EmbeddedResources.ReadDouble(5332)
        line.stampDutyPercentCategory = EmbeddedResources.ReadInt32(5340)
        line.feesAmount = EmbeddedResources.ReadDouble(5344)
        line.feesPercentCategory = EmbeddedResources.ReadInt32(5352)
        line.otherTaxesPercentCategory = EmbeddedResources.ReadInt32(5356)
        line.otherTaxesAmount = EmbeddedResources.ReadDouble(5360)
        line.deductionsAmount = EmbeddedResources.ReadDouble(5368)
        line.lineComments = ""
        line.incomeClassification.classificationType = ""
        line.incomeClassification.classificationCategory = ""
        line.expensesClassification.classificationType = ""
        line.expensesClassification.classificationCategory = ""
        line.expensesClassification.vatCategory = ""
        line.quantity15 = EmbeddedResources.ReadDouble(5376)
        line.itemDescr = ""
        line.taricNo = ""
        line.itemCode = ""
        line.otherQuantity = EmbeddedResources.ReadInt32(5384)
        ' otherMeasurementTitle is text, so the stored integer becomes its decimal digits through
        ' CStr.
        line.otherMeasurementTitle = CStr(EmbeddedResources.ReadInt32(5388))
        Return line
    End Function

    Private Function CreateElements() As elements
        ' issueDate takes the current local time at each call, and currency comes from StringTable
        ' rather than EmbeddedResources. taxes gets a new dictionary, so callers never share one.
        ' isDeliveryNote, otherCorrelatedEntities, noteAddress, otherMovePurposeTitle and
        ' thirdPartyCollection are not set, so they keep False or Nothing.
        Return New elements With {
            .transmissionFailure = EmbeddedResources.ReadInt32(5392),
            .series = "",
            .SequenceNumber = EmbeddedResources.ReadInt32(5396),
            .issueDate = Now,
            .invoiceType = "",
            .vatPaymentSuspension = EmbeddedResources.ReadInt32(5400) <> 0,
            .currency = StringTable.GetString(21412),
            .exchangeRate = EmbeddedResources.ReadDouble(5404),
            .correlatedInvoices = "",
            .selfPricing = EmbeddedResources.ReadInt32(5412) <> 0,
            .dispatchDate = Date.MinValue,
            .dispatchTime = "",
            .vehicleNumber = "",
            .movePurpose = EmbeddedResources.ReadInt32(5416),
            .fuelInvoice = EmbeddedResources.ReadInt32(5420) <> 0,
            .specialInvoiceCategory = EmbeddedResources.ReadInt32(5424),
            .invoiceVariationType = EmbeddedResources.ReadInt32(5428),
            .netValue = EmbeddedResources.ReadDouble(5432),
            .vatAmount = EmbeddedResources.ReadDouble(5440),
            .withHeldAmount = EmbeddedResources.ReadDouble(5448),
            .feesAmount = EmbeddedResources.ReadDouble(5456),
            .stampDutyAmount = EmbeddedResources.ReadDouble(5464),
            .otherTaxesAmount = EmbeddedResources.ReadDouble(5472),
            .deductionsAmount = EmbeddedResources.ReadDouble(5480),
            .grossValue = EmbeddedResources.ReadDouble(5488),
            .taxes = New Dictionary(Of String, Object)
        }
    End Function

    ''' <summary>
    ''' Only branch is numeric and read from resources; every other listed field is an empty string.
    ''' </summary>
    Private Function CreateIssuer() As issuer
        Return New issuer With {
            .vatNumber = "",
            .country = "",
            .branch = EmbeddedResources.ReadInt32(5496),
            .name = "",
            .street = "",
            .streetNo = "",
            .postalCode = "",
            .city = "",
            .documentNo = "",
            .supplyAccountNo = ""
        }
    End Function

    ''' <summary>
    ''' countryDocumentId is not in the initializer, so it stays Nothing rather than an empty
    ''' string. Code that reads it must allow for that.
    ''' </summary>
    Private Function CreateCounterpart() As counterpart
        Return New counterpart With {
            .vatNumber = "",
            .country = "",
            .branch = EmbeddedResources.ReadInt32(5500),
            .name = "",
            .street = "",
            .streetNo = "",
            .postalCode = "",
            .city = "",
            .documentNo = "",
            .supplyAccountNo = ""
        }
    End Function

    ''' <summary>
    ''' getInvoice copies these eight amounts into elements, so the two structures must keep
    ''' matching field names.
    ''' </summary>
    Private Function CreateInvoiceTotals() As invoiceTotals
        Return New invoiceTotals With {
            .netValue = EmbeddedResources.ReadDouble(5504),
            .vatAmount = EmbeddedResources.ReadDouble(5512),
            .withHeldAmount = EmbeddedResources.ReadDouble(5520),
            .feesAmount = EmbeddedResources.ReadDouble(5528),
            .stampDutyAmount = EmbeddedResources.ReadDouble(5536),
            .otherTaxesAmount = EmbeddedResources.ReadDouble(5544),
            .deductionsAmount = EmbeddedResources.ReadDouble(5552),
            .grossValue = EmbeddedResources.ReadDouble(5560)
        }
    End Function

    ''' <summary>
    ''' This is Friend, unlike the other Create functions, so code elsewhere in the assembly can
    ''' call it too.
    ''' </summary>
    Friend Function CreateIncomeClassification() As incomeClassification
        Return New incomeClassification With {.classificationType = "", .classificationCategory = ""}
    End Function

    Private Function CreateExpensesClassification() As expensesclassification
        Return New expensesclassification With {.classificationType = "", .classificationCategory = "", .vatCategory = ""}
    End Function

    ''' <summary>
    ''' ProvidersSignature and ECRTokens are structures. Assigning them into payment copies them, so
    ''' the locals have no link to the returned value afterward.
    ''' </summary>
    Private Function CreatePaymentMethod() As paymentMethod
        Dim payment As paymentMethod
        Dim signature As ProvidersSignature
        signature.Signature = ""
        signature.SigningAuthor = ""
        Dim tokens As ECRTokens
        tokens.SigningAuthor = ""
        tokens.SessionNumber = ""
        signature.Signature = ""
        signature.SigningAuthor = ""
        tokens.SessionNumber = ""
        tokens.SigningAuthor = ""
        payment.type = EmbeddedResources.ReadInt32(5568)
        payment.amount = EmbeddedResources.ReadDouble(5572)
        payment.paymentMethodInfo = ""
        payment.tipAmount = EmbeddedResources.ReadDouble(5580)
        payment.transactionID = ""
        payment.ProviderSignature = signature
        payment.ECRToken = tokens
        Return payment
    End Function

    Private Function CreateCodeAmountPair() As CodeAmountPair
        ' Code is read as an Int32 and Amount as a Double from neighbouring offsets, 8 bytes apart
        ' in line with the other reads.
        Return New CodeAmountPair With {.Code = EmbeddedResources.ReadInt32(5588), .Amount = EmbeddedResources.ReadDouble(5592)}
    End Function

    Private Function CreateAddress() As address
        Return New address With {.street = "", .streetNo = "", .postalCode = "", .city = ""}
    End Function

    ''' <summary>
    ''' Two separate CreateAddress calls fill the two address slots. Because address is a structure,
    ''' each slot holds its own copy either way.
    ''' </summary>
    Private Function CreateDeliveryNoteAddresses() As deliveryNoteAddresses
        Return New deliveryNoteAddresses With {
            .loaAdd = CreateAddress(),
            .delAdd = CreateAddress(),
            .loaBranch = EmbeddedResources.ReadInt32(5600),
            .delBranch = EmbeddedResources.ReadInt32(5604)
        }
    End Function

    ''' <summary>
    ''' Fetches invoices starting at initialMark using the client's default key, name, label and
    ''' note. SearchParam is passed through only when it is present and long enough; otherwise a
    ''' default array replaces it.
    ''' </summary>
    Public Sub Request(initialMark As String, maxPages As Integer, method As Integer, Optional SearchParam As String() = Nothing, Optional GreekErrors As Boolean = False)
        ' The row list is cleared before any parameter handling, so it is empty even if the fetch
        ' that follows throws.
        _apiClient.GetRowList().Clear()
        If IsNothing(SearchParam) Then
            ' New String(n - 1) {} declares an upper bound, so the array's length equals the
            ' stored value itself. Slots not assigned below stay Nothing.
            Dim defaultParams As String() = New String(EmbeddedResources.ReadInt32(5608) - 1) {}
            defaultParams(EmbeddedResources.ReadInt32(5612)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5616)) = ""
            ' This is the only non-empty default slot; it holds the client's default note as text,
            ' and the same note is also passed separately to FetchInvoiceBatch.
            defaultParams(EmbeddedResources.ReadInt32(5620)) = CStr(_apiClient.GetDefaultNote())
            defaultParams(EmbeddedResources.ReadInt32(5624)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5628)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5632)) = ""
            SearchParam = defaultParams
        ElseIf SearchParam.Count() < EmbeddedResources.ReadInt32(5636) Then
            Dim defaultParams As String() = New String(EmbeddedResources.ReadInt32(5640) - 1) {}
            defaultParams(EmbeddedResources.ReadInt32(5644)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5648)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5652)) = CStr(_apiClient.GetDefaultNote())
            defaultParams(EmbeddedResources.ReadInt32(5656)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5660)) = ""
            defaultParams(EmbeddedResources.ReadInt32(5664)) = ""
            SearchParam = defaultParams
        End If
        ' The two empty strings fill FetchInvoiceBatch's fourth and fifth parameters. CBool on the
        ' client's label throws if that value cannot convert to Boolean.
        FetchInvoiceBatch(CStr(_apiClient.GetDefaultKey()), CStr(_apiClient.GetDefaultName()), initialMark, "", "", CBool(_apiClient.GetDefaultLabel()), maxPages, method, CStr(_apiClient.GetDefaultNote()), SearchParam, GreekErrors)
    End Sub

    Public Function getErrorMessage() As String
        ' Returns the client's meta value converted to text. It reflects whatever the client holds
        ' after the most recent Request.
        Return CStr(_apiClient.GetMetaValue())
    End Function

    ''' <summary>
    ''' With hideMultipleUID set, rows whose compared cells are equal are thinned out so only one
    ''' row of each matching pair is kept. Row order is otherwise left as BuildInvoicesTable
    ''' produced it.
    ''' </summary>
    Public Function getInvoices(Optional hideMultipleUID As Boolean = False) As DataTable
        Dim table As DataTable = BuildInvoicesTable()
        If hideMultipleUID Then
            ' Each removal restarts the scan from the top. A For loop evaluates its bounds once at
            ' entry, and RemoveAt shifts later rows down, so continuing would read past the end or
            ' skip rows. Exit Do is reached only after a full pass finds no match.
            Do
                For i As Integer = table.Rows.Count - EmbeddedResources.ReadInt32(5668) To EmbeddedResources.ReadInt32(5700) Step EmbeddedResources.ReadInt32(5696)
                    For j As Integer = i - EmbeddedResources.ReadInt32(5672) To EmbeddedResources.ReadInt32(5692) Step EmbeddedResources.ReadInt32(5688)
                        ' The comparison uses Visual Basic late-bound equality on two cells. Its
                        ' third argument selects text comparison when the stored value is nonzero.
                        ' On a match, row j is removed and row i is kept.
                        If CompilerServices.Operators.ConditionalCompareObjectEqual(table.Rows(i)(EmbeddedResources.ReadInt32(5676)), table.Rows(j)(EmbeddedResources.ReadInt32(5680)), EmbeddedResources.ReadInt32(5684) <> 0) Then
                            table.Rows.RemoveAt(j)
                            Continue Do
                        End If
                    Next
                Next
                Exit Do
            Loop
        End If
        Return table
    End Function

    Public Function getCancellationHistory() As DataTable
        ' Returns the table from BuildPaymentSignatureTable unchanged.
        Return BuildPaymentSignatureTable()
    End Function

    Public Function getClassificationHistory() As DataTable
        Return BuildClassificationHistoryTable()
    End Function

    Public Function getInvoice(index As Integer) As invoice
        ' index selects a row of the client's response table, and an out-of-range index throws.
        ' Each column is converted with CStr before parsing, so a DBNull cell throws
        ' InvalidCastException. GetResponseTable is called again for every column.
        Dim invIssuer As issuer = ParseIssuer(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5704))))
        Dim invCounterpart As counterpart = ParseCounterpart(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5708))))
        Dim invElements As elements = ParseInvoices(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5712))))
        Dim invLines As List(Of invoiceLine) = ParseInvoiceLines(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5716))))
        Dim invPayments As List(Of paymentMethod) = ParsePaymentMethods(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5720))))
        Dim invTotals As invoiceTotals = ReadInvoiceTotals(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5724))))
        Dim invCorrelated As List(Of otherCorrelatedEntities) = ParseOtherCorrelatedEntities(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5728))))
        Dim invTransport As List(Of otherTransportDetails) = ParseOtherTransportDetails(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5732))))
        Dim invAddresses As deliveryNoteAddresses = ParseDeliveryNoteAddresses(CStr(_apiClient.GetResponseTable().Rows(index)(EmbeddedResources.ReadInt32(5736))))
        ' The parsed totals overwrite whatever amounts ParseInvoices put into elements, so the
        ' totals column is the one that counts for these eight fields.
        invElements.netValue = invTotals.netValue
        invElements.vatAmount = invTotals.vatAmount
        invElements.withHeldAmount = invTotals.withHeldAmount
        invElements.feesAmount = invTotals.feesAmount
        invElements.stampDutyAmount = invTotals.stampDutyAmount
        invElements.otherTaxesAmount = invTotals.otherTaxesAmount
        invElements.deductionsAmount = invTotals.deductionsAmount
        invElements.grossValue = invTotals.grossValue
        ' Correlated entities and delivery-note addresses are stored on elements, while transport
        ' details go on the invoice itself.
        invElements.otherCorrelatedEntities = invCorrelated
        invElements.noteAddress = invAddresses
        Return New invoice With {
            .issuer = invIssuer,
            .counterpart = invCounterpart,
            .elements = invElements,
            .lines = invLines,
            .payments = invPayments,
            .transportDetails = invTransport
        }
    End Function

#Region "Structures"

    ''' <summary>
    ''' Stored in paymentMethod.ECRToken; CreatePaymentMethod fills both fields with empty strings.
    ''' </summary>
    Public Structure ECRTokens
        Dim SigningAuthor As String
        Dim SessionNumber As String
    End Structure

    ''' <summary>
    ''' Stored in paymentMethod.ProviderSignature and copied by value when assigned there.
    ''' </summary>
    Public Structure ProvidersSignature
        Dim SigningAuthor As String
        Dim Signature As String
    End Structure

    ''' <summary>
    ''' CreateInvoiceLine sets applicationDate to Date.MinValue and the text fields to empty
    ''' strings.
    ''' </summary>
    Public Structure dienergia
        Dim applicationId As String
        Dim applicationDate As Date
        Dim doy As String
        Dim shipID As String
    End Structure

    ''' <summary>
    ''' This is Private, so the pair cannot leave the class through its public members.
    ''' </summary>
    Private Structure CodeAmountPair
        Dim Code As Integer
        Dim Amount As Double
    End Structure
    ''' <summary>
    ''' Has the same fields as counterpart, including countryDocumentId.
    ''' </summary>
    Public Structure entityData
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
    ''' getInvoice builds this structure from one response row. Correlated entities and note
    ''' addresses are reached through elements, not through fields here.
    ''' </summary>
    Public Structure invoice
        ''' <summary>
        ''' Issuer Entity
        ''' </summary>
        Dim issuer As issuer
        ''' <summary>
        ''' Counterpart Entity
        ''' </summary>
        Dim counterpart As counterpart
        ''' <summary>
        ''' Invoice core data
        ''' </summary>
        Dim elements As elements
        ''' <summary>
        ''' Invoice details
        ''' </summary>
        Dim lines As List(Of invoiceLine)
        ''' <summary>
        ''' Details of cash payments
        ''' </summary>
        Dim payments As List(Of paymentMethod)
        ''' <summary>
        ''' Details of Transport
        ''' </summary>
        Dim transportDetails As List(Of otherTransportDetails)
    End Structure

    Public Structure elements
        Dim transmissionFailure As Integer
        Dim series As String
        ''' <summary>
        ''' SequenceNumber is a Long, but CreateElements fills it from a ReadInt32 call, so the
        ''' default widens without loss.
        ''' </summary>
        Dim SequenceNumber As Long
        Dim issueDate As Date
        Dim invoiceType As String
        ''' <summary>
        ''' Not included in the V1.05 XML Scheme. Used to determine whether the invoice is a Delivery note or an invoice in our system for storage in the Data.  (V3.0.5)
        ''' </summary>
        Dim isDeliveryNote As Boolean
        Dim vatPaymentSuspension As Boolean
        Dim currency As String
        Dim exchangeRate As Double
        Dim correlatedInvoices As String
        Dim selfPricing As Boolean
        Dim dispatchDate As Date
        Dim dispatchTime As String
        Dim vehicleNumber As String
        Dim movePurpose As Integer
        Dim fuelInvoice As Boolean
        Dim specialInvoiceCategory As Integer
        Dim invoiceVariationType As Integer
        Dim netValue As Double
        Dim vatAmount As Double
        Dim withHeldAmount As Double
        Dim feesAmount As Double
        Dim stampDutyAmount As Double
        Dim otherTaxesAmount As Double
        Dim deductionsAmount As Double
        Dim grossValue As Double
        Dim taxes As Dictionary(Of String, Object)
        Dim otherCorrelatedEntities As List(Of otherCorrelatedEntities)
        ''' <summary>
        ''' getInvoice fills this from its own response column. CreateElements leaves it at the
        ''' structure default, with both addresses' strings set to Nothing.
        ''' </summary>
        Dim noteAddress As deliveryNoteAddresses
        Dim otherMovePurposeTitle As String
        Dim thirdPartyCollection As Boolean
    End Structure


    ''' <summary>
    ''' CreateDeliveryNoteAddresses fills both addresses with empty strings and reads both branches
    ''' from EmbeddedResources.
    ''' </summary>
    Public Structure deliveryNoteAddresses
        Dim loaAdd As address
        Dim delAdd As address
        Dim loaBranch As Integer
        Dim delBranch As Integer
    End Structure

    Public Structure address
        Dim street As String
        Dim streetNo As String
        Dim postalCode As String
        Dim city As String
    End Structure

    ''' <summary>
    ''' CreateCounterpart sets every field here except countryDocumentId.
    ''' </summary>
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
    ''' Unlike incomeClassification, this adds vatCategory, which the Create function and
    ''' CreateInvoiceLine also set to an empty string.
    ''' </summary>
    Public Structure expensesclassification
        Dim classificationType As String
        Dim classificationCategory As String
        Dim vatCategory As String
    End Structure

    Public Structure incomeClassification
        Dim classificationType As String
        Dim classificationCategory As String
    End Structure
#End Region


End Class

End Namespace
