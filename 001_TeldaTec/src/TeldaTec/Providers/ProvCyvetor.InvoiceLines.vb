' Builds the JSON array of invoice lines for a provider payload. Each line from invoiceData is
' paired, by position, with the Cyvetor line at the same index, and the values are merged into one
' JObject. BuildLineTaxProperty adds a per-line tax property, and the finished array is returned
' as a single named property.
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    Private Function BuildLinesProperty(invoiceData As invoice, invoiceType As String, cyvetor As cyvetorData) As JProperty
        Dim Lines = New JArray
        ' cyvetor.invoiceLines is read with the same index as invoiceData.lines, so both lists must
        ' hold the lines in the same order and be at least as long.
        For ci As Integer = 0 To invoiceData.lines.Count - 1
            ' Unit price is net value divided by quantity, rounded to two decimals; for example,
            ' 10 / 3 gives 3.33.
            Dim unitPrice As Double = Math.Round(invoiceData.lines(ci).netValue / invoiceData.lines(ci).Quantity, 2) 'Line.UnitPrice
            Dim description As String = cyvetor.invoiceLines(ci).itemName 'Line.description
            Dim netValue As Double = invoiceData.lines(ci).netValue 'Line.netValue
            Dim vatAmount As Double = invoiceData.lines(ci).VatAmount 'Line.VatAmount
            Dim taxCategory As String = cyvetor.invoiceLines(ci).peppolTaxCategory
            Dim vatRate As Double = GetVatRate(invoiceData.lines(ci).VatCategory) 'Line.Fpa%
            ' A line whose net and VAT amounts are both zero is rewritten. Because VAT is zero
            ' here, unit price and net value both become 0, the rate is cleared, and the tax
            ' category is forced to "5.1".
            If (invoiceData.lines(ci).netValue = 0 And invoiceData.lines(ci).VatAmount = 0) Then
                ' The appended note shows the VAT rate formatted to two decimals, so a rate of 24
                ' appears as "24.00".
                description = description & vbCrLf & "Ενδεικτική Φορολογική Αξία: " & Format(GetVatRate(invoiceData.lines(ci).VatCategory), "0.00") & " €"
                unitPrice = vatAmount
                netValue = vatAmount
                vatRate = 0
                taxCategory = "5.1"
                vatAmount = 0
            End If
            ' Only the first itemClass entry is read, so every Cyvetor line needs at least one.
            Lines.Add(New JObject(
                                    New JProperty(jid1, cyvetor.invoiceLines(ci).itemCode),
                                    New JProperty(perigrafh_logodosias, description),
                                    New JProperty("timh_monadas", unitPrice),
                                    New JProperty(posothta_ana, invoiceData.lines(ci).Quantity),
                                    New JProperty(aksia, netValue),
                                    New JProperty(kwdikos_kathgorias, cyvetor.invoiceLines(ci).itemClass(0).itemID), 'I put as code the ItemClass Id
                                    New JProperty(monada_metrhshs, cyvetor.invoiceLines(ci).peppolMeasurementUnit),
                                    New JProperty(kathgoria_FPA, vatRate),
                                    New JProperty(spokid_kathgoria_FPA, taxCategory),
                                    New JProperty(FPA_pososto, vatAmount),
                                    New JProperty(IsService, cyvetor.invoiceLines(ci).isService),
                                    New JProperty(is_pack, cyvetor.invoiceLines(ci).itemMeasurementUnit),
                                    BuildLineTaxProperty(invoiceData.lines(ci), invoiceData.elements.lineData)
                                ))
        Next
        ' The whole array is returned under the single property name held in record_line.
        Return New JProperty(record_line, Lines)
    End Function

End Class
End Namespace
