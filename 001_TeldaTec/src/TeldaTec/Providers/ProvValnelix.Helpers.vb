Imports TeldaTec.Providers
Imports TeldaTec.Providers.ProvPelatologio
Imports TeldaTec.Providers.ProvSmartOne
Imports TeldaTec.Providers.SqlDBcalls
Imports System.Web.Script.Serialization
Imports TeldaTec.MyDataDB
Imports Newtonsoft
Imports Newtonsoft.Json

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' Merges invoice lines that describe the same item into one line, turns a count of ticks into
    ''' a UTC date, and builds a zeroed POS transaction. MergeMatchingLines compares each line of
    ''' inv.lines with the lines kept so far. A match adds its quantity, VAT and net value into the
    ''' kept line, and an unmatched line is kept as a new entry. The kept list then replaces
    ''' inv.lines, so the invoice passed in is changed as well as returned.
    ''' </summary>
    Private Function MergeMatchingLines(inv As MyDataApi.SendInvoices.invoice) As MyDataApi.SendInvoices.invoice
        Dim Lines As New List(Of MyDataApi.SendInvoices.invoiceLine)

        Classes.utils.ClearList(Lines)

        ' Lines keep the order of their first appearance, and each later line is merged into the
        ' first match only.
        For Each line As MyDataApi.SendInvoices.invoiceLine In inv.lines
            Dim found As Boolean = 0
            ' And evaluates every test, so a Nothing classification or dienergia on either line
            ' throws NullReferenceException instead of just failing the match.
            For i = 0 To Lines.Count - 1
                ' A later line merges only if its own deductions, fees, other taxes, stamp duty
                ' and withholding are all zero; otherwise it is kept as a separate line.
                If line.RecType = Lines(i).RecType And line.classification.Category = Lines(i).classification.Category And line.classification.vatCategory = Lines(i).classification.vatCategory And
                                line.classification.Type = Lines(i).classification.Type And line.deductionsAmount = 0 And line.dienergia.shipID = Lines(i).dienergia.shipID And
                                line.discountOption = Lines(i).discountOption And line.feesAmount = 0 And line.feesPercentCategory = 0 And line.invoiceDetailType = Lines(i).invoiceDetailType And
                                line.itemCode = Lines(i).itemCode And line.itemDescr = Lines(i).itemDescr And line.lineComments = Lines(i).lineComments And line.measurementUnit = Lines(i).measurementUnit And
                                line.otherMeasurementTitle = Lines(i).otherMeasurementTitle And line.otherQuantity = Lines(i).otherQuantity And line.otherTaxesAmount = 0 And
                                line.otherTaxesPercentCategory = 0 And line.stampDutyAmount = 0 And line.stampDutyPercentCategory = 0 And line.taricNo = Lines(i).taricNo And
                                line.vatExemptionCategory = Lines(i).vatExemptionCategory And line.withheldAmount = 0 And line.withheldPercentCategory = 0 And
                                line.VatCategory = Lines(i).VatCategory And line.fuelCode = Lines(i).fuelCode Then
                    ' Each sum is rounded to 5 decimals at every merge, so 1.234564 + 1 stores
                    ' 2.23456.
                    Lines(i).Quantity = Decimal.Round(Lines(i).Quantity + line.Quantity, 5)
                    Lines(i).VatAmount = Decimal.Round(Lines(i).VatAmount + line.VatAmount, 5)
                    Lines(i).netValue = Decimal.Round(Lines(i).netValue + line.netValue, 5)
                    found = 1
                    Exit For
                End If
            Next
            ' The line object itself is kept, so later merges change the caller's original line in
            ' place. For example, three matching lines with quantities 2, 3 and 1 leave only the
            ' first, now holding 6.
            If found = 0 Then Lines.Add(line)
        Next
        ' Merged lines are not in the new list, so the invoice loses them for good.
        inv.lines = Lines

        Return inv
    End Function

    Private Function ConvertLongToDate(cruisedate As Int64) As DateTime
        Try
            ' Counts are ticks of 100 ns from 1601-01-01 UTC, so 864000000000 ticks gives
            ' 1601-01-02.
            Dim d As New DateTime(1601, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            ' AddTicks throws ArgumentOutOfRangeException when the result falls outside DateTime's
            ' range, for example for a negative count reaching before year 1.
            Return d.AddTicks(cruisedate)
        Catch ex As Exception
            Classes.utils.LogError(ex)
            ' Nothing becomes the default DateTime, 0001-01-01 00:00:00, so a failed conversion
            ' returns that value after logging.
            Return Nothing
        End Try
    End Function

    Public Function newPosTransaction() As ProvValnelix.posTransaction
        ' Numeric fields start at 0 and string fields at "", so no field starts as Nothing.
        Return New ProvValnelix.posTransaction With {.amount = 0, .netValue = 0, .vatAmount = 0, .grossValue = 0, .issuerVatNumber = "", .series = "", .invoiceType = "", .issuerBranch = 0, .terminalId = ""}
    End Function
End Class
End Namespace
