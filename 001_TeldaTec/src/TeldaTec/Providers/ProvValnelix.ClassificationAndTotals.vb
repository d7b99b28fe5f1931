' Builds parts of a JSON invoice request and totals the per-line deduction, withholding, stamp
' duty, fee and other-tax amounts. BuildInvoiceProperty turns an invoice and its extra details
' into one expensesClassification property, choosing between an all-blank shape and one filled
' from counterpart data. ComputeInvoiceTotals reduces the invoice lines to five named sums. The
' two methods share no state and can be called in any order, each reading only its arguments.
Imports TeldaTec.MyDataApi
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
    Partial Public Class ProvValnelix

        ''' <summary>
        ''' Both branches return the same nested key layout, so a consumer sees one shape whether
        ''' the values are blank or filled; only the leaf values differ.
        ''' </summary>
        Private Function BuildInvoiceProperty(invoice As SendInvoices.invoice, extra As SendInvoices.valnelixData) As JProperty

            ' VB's Or and And evaluate every operand, so invoice.counterpart and invoice.elements
            ' must be non-null before this test. The blank shape is chosen only when
            ' specialInvoiceCategory is 0 and at least one of the three tests holds: vatNumber
            ' "123456789", type Issued_2_1 and category 0 make all three false and fall to the
            ' filled branch, and any nonzero category always goes there.
            If (invoice.counterpart.vatNumber = "" _
                Or invoice.counterpart.vatNumber = "999999999" _
                Or invoice.elements.invoiceType <> SendInvoices.enumInvoiceType.Issued_2_1) _
                And invoice.elements.specialInvoiceCategory = 0 Then

                ' Every leaf is an empty string, amount included, so the output keeps its
                ' structure without carrying any counterpart data.
                Return New JProperty("expensesClassification", _
                                     New JObject( _
                                         New JProperty("classificationMark", New JObject( _
                                                    New JProperty("classificationMark", ""), _
                                                    New JProperty("classificationType", ""), _
                                                    New JProperty("classificationCategory", ""), _
                                                    New JProperty("classificationKodAadeCategory", ""), _
                                                    New JProperty("amount", ""), _
                                                    New JProperty("branch", ""), _
                                                    New JProperty("personName", ""))), _
                                         New JProperty("classificationType", ""), _
                                         New JProperty("classificationCategory", New JObject( _
                                                    New JProperty("classificationCategory", ""), _
                                                    New JProperty("classificationMark", ""))), _
                                         New JProperty("personName", ""), _
                                         New JProperty("OtherDescriptors", ""), _
                                         New JProperty("branch", New JObject(New JProperty("branch", ""))), _
                                         New JProperty("classificationKodAadeCategory", ""), _
                                         New JProperty("amount", New JObject( _
                                                    New JProperty("classificationMark", ""), _
                                                    New JProperty("classificationType", ""), _
                                                    New JProperty("classificationCategory", "")))))

            Else
                ' Counterpart details go under the existing key names rather than matching ones:
                ' the nested classificationType holds the address, classificationCategory the
                ' postal code and amount the city, while the top-level classificationType appends
                ' the VAT number to a value taken from the country.
                Return New JProperty("expensesClassification", _
                                     New JObject( _
                                         New JProperty("classificationMark", New JObject( _
                                                    New JProperty("classificationMark", Replace(invoice.counterpart.country, "", "")), _
                                                    New JProperty("classificationType", extra.extraDetails.counterpartAddress), _
                                                    New JProperty("classificationCategory", extra.extraDetails.counterpartPostalCode), _
                                                    New JProperty("classificationKodAadeCategory", ""), _
                                                    New JProperty("amount", extra.extraDetails.counterpartCity), _
                                                    New JProperty("branch", ""), _
                                                    New JProperty("personName", ""))), _
                                         New JProperty("classificationType", Replace(invoice.counterpart.country, "", "") & invoice.counterpart.vatNumber), _
                                         New JProperty("classificationCategory", New JObject( _
                                                    New JProperty("classificationCategory", ""), _
                                                    New JProperty("classificationMark", ""))), _
                                         New JProperty("personName", extra.extraDetails.counterpartName), _
                                         New JProperty("OtherDescriptors", extra.extraDetails.buyerReference), _
                                         New JProperty("branch", New JObject(New JProperty("branch", ""))), _
                                         New JProperty("classificationKodAadeCategory", invoice.counterpart.branch), _
                                         New JProperty("amount", New JObject( _
                                                    New JProperty("classificationMark", ""), _
                                                    New JProperty("classificationType", ""), _
                                                    New JProperty("classificationCategory", "")))))
            End If

        End Function

        ''' <summary>
        ''' Callers must read the result by these exact key strings; an invoice with no lines still
        ''' yields all five keys, each at 0.0.
        ''' </summary>
        Private Function ComputeInvoiceTotals(invoice As SendInvoices.invoice) As Dictionary(Of String, Double)

            Dim deductionsAmount As Double = 0.0
            Dim withheldAmount As Double = 0.0
            Dim stampDutyAmount As Double = 0.0
            Dim feesAmount As Double = 0.0
            Dim otherTaxesAmount As Double = 0.0
            Dim luxTaxAmount As Double = 0.0
            Dim stampDuty_TaxAmount As Double = 0.0

            ' invoice.lines must be non-null, since For Each reads it directly.
            For Each line In invoice.lines
                ' Rounding after each addition keeps the running total at two decimals with
                ' Math.Round's default round-half-to-even, so a first line of 0.125 leaves 0.12,
                ' not 0.13, and the result can differ from rounding the final sum once.
                deductionsAmount = Math.Round(deductionsAmount + line.deductionsAmount, 2)
                withheldAmount = Math.Round(withheldAmount + line.withheldAmount, 2)
                stampDutyAmount = Math.Round(stampDutyAmount + line.stampDutyAmount, 2)
                feesAmount = Math.Round(feesAmount + line.feesAmount, 2)
                otherTaxesAmount = Math.Round(otherTaxesAmount + line.otherTaxesAmount, 2)
            Next

            ' Assigning to the function name sets the return value, and the five keys are
            ' distinct, so Add never meets a duplicate.
            ComputeInvoiceTotals = New Dictionary(Of String, Double)
            ComputeInvoiceTotals.Add("deductionsAmount", deductionsAmount)
            ComputeInvoiceTotals.Add("withheldAmount", withheldAmount)
            ComputeInvoiceTotals.Add("stampDutyAmount", stampDutyAmount)
            ComputeInvoiceTotals.Add("feesAmount", feesAmount)
            ComputeInvoiceTotals.Add("otherTaxesAmount", otherTaxesAmount)

        End Function
    End Class
End Namespace
