' Helpers for the provider class that reshape provider text and JSON and prepare invoice data.
' CleanText rebuilds a text by splitting it on a separator character and rewriting amount-like
' pieces. ReformatJson and FlattenJson parse a JSON string, then either re-serialize it after
' adjustment or flatten it into a string dictionary. GetVatRate maps an integer code to a rate.
' SumInvoiceTotals and MergeInvoiceLines read an invoice's lines to total its per-line charges or
' to collapse matching lines into one.
Imports TeldaTec.SharedMethods
Imports TeldaTec.MyDataApi
Imports TeldaTec.UIservices
Imports TeldaTec.MyDataApi.ReceiveInvoices
Imports TeldaTec.MyDataApi.Codes
Imports TeldaTec.MyDataApi.Classification
Imports TeldaTec.MyDataApi.SendInvoices
Imports TeldaTec.MyDataApi.ProjectLibrary
Imports TeldaTec.MyDataApi.TransmissionFailures
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi.NamingConvention
Imports System.Web
Imports TeldaTec.Providers
Imports TeldaTec.MyDataApi.SendINodes
Imports TeldaTec.MyDataApi.SendMarkings
Imports TeldaTec.MyDataApi.Income
Imports TeldaTec.MyDataApi.Expense

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    'κωδικοποιόνει σε myDATA
    Private Function CleanText(ByVal aade As String) As String
        Dim encoded, text As String

        encoded = aade

        text = aade
        Dim separator() As Char = New Char() {ChrW(163)} 'pound
        ' Splitting removes every separator character, so the result is the remaining pieces
        ' joined back together in their original order.
        Dim arr() As String = text.Split(separator)

        encoded = ""
        For Each item In arr
            If item <> "" Then
                ' The Like pattern matches a piece that starts with one digit directly followed by
                ' "pt". Replace then changes every "pt" and every "." in that piece. For example,
                ' "A£5pt.5" gives pieces "A" and "5pt.5", and becomes "A" followed by "5", the
                ' decoded character and ",5".
                If item Like "#pt*" = True Then
                    item = Replace(item, "pt", HttpUtility.UrlDecode("%E2%82%AC"))
                    item = Replace(item, ".", ",")
                End If

                encoded &= item
            End If
        Next

        Return encoded
    End Function

    Private Function ReformatJson(ByVal htmlstring As String) As String
        Dim myJson As JObject
        Dim response As String

        myJson = JObject.Parse(htmlstring)

        ' The same parsed object is serialized afterwards, so any changes AdjustJsonValues makes
        ' to it in place show up in the returned string. Invalid JSON makes JObject.Parse throw,
        ' and nothing here catches it.
        AdjustJsonValues(myJson)

        response = JsonConvert.SerializeObject(myJson)

        Return response
    End Function

    Private Function FlattenJson(ByVal incoming As String) As Dictionary(Of String, String)
        Dim data As New Dictionary(Of String, String)
        Try
            Dim myJson As JObject
            myJson = JObject.Parse(incoming)

            'convert json string to dictionary
            JsonTools.FlattenJson(myJson, String.Empty, data)
        Catch ex As Exception
            ' On any parse or flatten failure, the raw input is stored under "Provider-error" so
            ' the caller still gets a dictionary. Entries that were added before the failure stay
            ' in it.
            data.Add("Provider-error", incoming)
        End Try

        Return data
    End Function

    Private Function GetVatRate(information As Integer) As Double
        ' Any code outside 1 to 10, such as 0 or 11, falls through and keeps this default of 0.24,
        ' the same rate that code 2 returns.
        Dim decrypted As Double = 0.24
        If 1 = information Then
            decrypted = 0.13
        ElseIf 2 = information Then
            decrypted = 0.24
        ElseIf 3 = information Then
            decrypted = 0.06
        ElseIf 4 = information Then
            decrypted = 0.17
        ElseIf 5 = information Then
            decrypted = 0.4
        ElseIf 6 = information Then
            decrypted = 0.36
        ElseIf 7 = information Then
            decrypted = 0.1
        ElseIf 8 = information Then
            decrypted = 0.19
        ElseIf 9 = information Then
            decrypted = 0.22
        ElseIf 10 = information Then
            decrypted = 0.091
        End If

        Return decrypted
    End Function

    'δημιουργία λεξικού με σύνοψη
    Private Function SumInvoiceTotals(ByVal invoice As invoice) As Dictionary(Of String, Double)
        Dim totdeductionsamount As Double = 0
        Dim totwithheldamount As Double = 0
        Dim totstampdutyamount As Double = 0
        Dim totfeesamount As Double = 0
        Dim totOtherTaxesAmount As Double = 0
        Dim totvatexemptionAmount As Double = 0
        Dim totvatRoyaltiesLineAmount As Double = 0

        Dim HeadersSums As New Dictionary(Of String, Double)

        ' Each running total is rounded to two decimals after every addition, using .NET's default
        ' round-half-to-even. For example, 0 plus 0.125 gives 0.12. An invoice with no lines
        ' yields all five keys with value 0.
        For Each line In invoice.lines
            totdeductionsamount = Math.Round(totdeductionsamount + line.deductionsAmount, 2)
            totwithheldamount = Math.Round(totwithheldamount + line.withheldAmount, 2)
            totstampdutyamount = Math.Round(totstampdutyamount + line.stampDutyAmount, 2)
            totfeesamount = Math.Round(totfeesamount + line.feesAmount, 2)
            totOtherTaxesAmount = Math.Round(totOtherTaxesAmount + line.otherTaxesAmount, 2)
        Next

        HeadersSums.Add("totdeductionsamount", totdeductionsamount)
        HeadersSums.Add("totwithheldamount", totwithheldamount)
        HeadersSums.Add("totstampdutyamount", totstampdutyamount)
        HeadersSums.Add("totfeesamount", totfeesamount)
        HeadersSums.Add("totOtherTaxesAmount", totOtherTaxesAmount)

        Return HeadersSums
    End Function

    'μαζεύει παρόμοιες γραμμές προϊόντων σε μία
    Private Function MergeInvoiceLines(ByVal invoice As invoice) As invoice
        Dim lines = New List(Of invoiceLine)

        lines.clear

        'με χρήση του index
        Dim newLine As Boolean
        ' Lines are merged in input order. Each incoming line is folded into the first kept line
        ' that matches it; if none matches, a copy of it is appended. Kept lines therefore appear
        ' in the order of their first occurrence.
        For Each line In invoice.lines
            newLine = True

            For index = 0 To lines.count - 1
                Dim existing = lines.item(index)
                ' A match needs equal category, VAT, item, description, unit, comment and code
                ' fields. The incoming line must also carry no deduction, fee, other tax, stamp
                ' duty or withholding, with each of their percent categories at zero or below.
                ' VB's And does not short-circuit, so every comparison is evaluated.
                If lines.item(index).RecType = line.RecType And lines.item(index).classification.Category = line.classification.Category And lines.item(index).classification.vatCategory = line.classification.vatCategory And lines.item(index).classification.Type = line.classification.Type And line.deductionsAmount = 0 And lines.item(index).dienergia.shipID = line.dienergia.shipID And lines.item(index).discountOption = line.discountOption And line.feesAmount = 0 And line.feesPercentCategory <= 0 And lines.item(index).invoiceDetailType = line.invoiceDetailType And lines.item(index).itemCode = line.itemCode And lines.item(index).itemDescr = line.itemDescr And lines.item(index).lineComments = line.lineComments And line.measurementUnit = lines.item(index).measurementUnit And lines.item(index).otherMeasurementTitle = line.otherMeasurementTitle And lines.item(index).otherQuantity = line.otherQuantity And line.otherTaxesAmount = 0 And line.otherTaxesPercentCategory <= 0 And line.stampDutyAmount = 0 And line.stampDutyPercentCategory <= 0 And lines.item(index).taricNo = line.taricNo And lines.item(index).vatExemptionCategory = line.vatExemptionCategory And line.withheldAmount = 0 And line.withheldPercentCategory <= 0 And lines.item(index).VatCategory = line.VatCategory And lines.item(index).fuelCode = line.fuelCode Then
                    ' Only Quantity, VatAmount and netValue are added together, each rounded to
                    ' two decimals. All other fields keep the values of the first line kept.
                    existing.Quantity = Math.Round(lines.item(index).Quantity + line.Quantity, 2)
                    existing.VatAmount = Math.Round(lines.item(index).VatAmount + line.VatAmount, 2)
                    existing.netValue = Math.Round(lines.item(index).netValue + line.netValue, 2)
                    lines.item(index) = existing

                    newLine = False
                    Exit For
                End If
            Next

            If newLine = True Then
                ' A copy is kept, so the sums above leave the caller's line as it was.
                lines.Add(JsonConvert.DeserializeObject(Of invoiceLine)(JsonConvert.SerializeObject(line)))
            End If
        Next

        ' The invoice passed in is modified in place, and the same object is returned.
        invoice.lines = lines

        Return invoice
    End Function

End Class
End Namespace
