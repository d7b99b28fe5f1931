' Builds the JSON line array for one invoice sent through this provider. BuildInvoiceLines walks
' the invoice's lines by index and reads the matching entry of the provider line list in step with
' it, so that list must hold at least as many entries as the invoice. It writes changed values
' back into both the provider lines and the invoice lines. Each pass builds one JObject with unit
' prices, VAT data and classification data.
Imports TeldaTec.MyDataXmlManager
Imports System.Xml.Schema
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    Private Function BuildInvoiceLines(item As MyDataApi.SendInvoices.invoice, lines As List(Of MyDataApi.SendInvoices.provLine), retTotal As Boolean) As JProperty
        ' The culture is switched for the whole calling thread and is never restored, so later
        ' number formatting on that thread also uses en-US rules.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        Dim arrLines = New JArray()

        For i = 0 To item.lines.Count - 1
            Dim TARGimatikiIsagilomenon As String = String.Empty
            ' Only invoice type "11.4" gets "1.1"; every other type writes an empty string into
            ' the amount property below.
            If item.elements.invoiceType = "11.4" Then
                TARGimatikiIsagilomenon = "1.1"
            End If

            ' The copy is written back to lines(i) after each change, so the caller's list holds
            ' the updated line once the loop ends.
            Dim tmpLine = lines(i)
            If IsNothing(tmpLine.discountPercentage) Then
                tmpLine.discountPercentage = 0
                lines(i) = tmpLine
            End If
            ' Whatever was there before, both discount fields end up as 0, so unitDiscount is 0
            ' and unitPrice equals net value divided by quantity.
            tmpLine.discountPercentage = 0
            lines(i) = tmpLine
            If IsNothing(tmpLine.discountAmount) Then
                tmpLine.discountAmount = 0

                lines(i) = tmpLine
            End If
            tmpLine.discountAmount = 0
            lines(i) = tmpLine

            ' This is the net unit price, rounded to 8 places. For example, a net value of 100
            ' with quantity 4 gives 25, and with a 24 percent rate uvFinal becomes 25 × 1.24 = 31.
            Dim uv = Math.Round(item.lines(i).netValue / item.lines(i).Quantity, 8)

            Dim uvFinal As Double? = Math.Round(uv * (1 + (LookupAmount(item.lines(i).VatCategory) / 100)), 8)
            ' When a total is requested, unitPriceWithVat is sent as null. totalValue keeps the
            ' net value either way.
            If retTotal Then uvFinal = Nothing

            Dim netFinal As Double? = item.lines(i).netValue
            If retTotal Then netFinal = item.lines(i).netValue

            Dim jarrayVats As JProperty
            Dim arrVats = New JArray()
            ' A line with no net value but a VAT amount is rewritten as a tax-only line. With net
            ' 0 and VAT 12, the invoice line gets category 8 and VAT 0, totalValue becomes 12, and
            ' "vats" holds {vatAmount 12, vatNetAmount "0"}. The unit prices use net 0.
            If item.lines(i).netValue = 0 And Not item.lines(i).VatAmount = 0 Then
                ' The invoice line itself is changed, so another call on the same invoice no
                ' longer takes this branch.
                item.lines(i).VatCategory = 8
                item.lines(i).netValue = item.lines(i).VatAmount
                item.lines(i).VatAmount = 0
                netFinal = item.lines(i).netValue

                item.lines(i).netValue = 0
                arrVats.Add(New JObject(New JProperty("vatAmount", netFinal),
                                        New JProperty("vatNetAmount", "0")))
                jarrayVats = New JProperty("vats", New JArray(arrVats))

                tmpLine.peppolTaxCategory = "IGIC"
                lines(i) = tmpLine
            Else
                ' Lines that don't take the tax-only branch get a "vats" property with no amounts.
                jarrayVats = New JProperty("vats")
            End If

            ' Line numbers start at 1. additionalVats reads VatCategory and VatAmount after any
            ' tax-only rewrite above.
            Dim theLine As JObject = New JObject(
                                    New JProperty(xNumber, i + 1),
                                    New JProperty(xlineCommentsF, item.lines(i).lineComments),
                                    New JProperty(xamount, TARGimatikiIsagilomenon),
                                    New JProperty("prefixName"),
                                    New JProperty(xunit, item.lines(i).Quantity),
                                    New JProperty(xvatCategory, tmpLine.peppolMeasurementUnit),
                                    New JProperty("totalValue", netFinal),
                                    New JProperty(xcurrencyCode, ""),
                                    New JProperty(xofValue),
                                    New JProperty("percentage", tmpLine.discountPercentage),
                                    New JProperty("flagDeduction", 0.0),
                                    New JProperty("discountType", 0.0),
                                    New JProperty("discountAmount", tmpLine.discountAmount),
                                    New JProperty("numberValue", 0.0),
                                    New JProperty(xclass),
                                    New JProperty(xlineInfo, New JObject(
                                                New JProperty(xlineInfoName, tmpLine.itemName),
                                                New JProperty(xlineInfoName2, tmpLine.itemName),
                                                New JProperty(xcode, tmpLine.itemCode),
                                                New JProperty(xvatClass),
                                                New JProperty(xsunct),
                                                New JProperty(xsunct1),
                                                New JProperty(xclassification, Replace(tmpLine.countryOfOrigin, "GR", "EL"))
                                               )
                                    ),
                                    New JProperty("additionalVats", New JObject(
                                                New JProperty("description", tmpLine.peppolTaxCategory),
                                                New JProperty("amount", item.lines(i).VatAmount),
                                                New JProperty("vatPercent", LookupAmount(item.lines(i).VatCategory))
                                               )
                                    ),
                                    New JProperty(xsums),
                                    New JProperty(xamntUnit, New JObject(
                                                New JProperty("unitPrice", Math.Round((item.lines(i).netValue + tmpLine.discountAmount) / item.lines(i).Quantity, 8)),
                                                New JProperty("unitDiscount", Math.Round(tmpLine.discountAmount / item.lines(i).Quantity, 8)),
                                                New JProperty("unitPriceWithVat", uvFinal),
                                                New JProperty("currency", "EUR"),
                                                New JProperty("unitCode", "")
                                               )
                                    ),
                                    jarrayVats,
                                    BuildItemsProperty(tmpLine.itemClass)
                                   )

            arrLines.Add(theLine)
        Next

        ' All built lines go back together under a single array property.
        Return New JProperty(xarrLines, New JArray(arrLines))
    End Function
End Class
End Namespace
