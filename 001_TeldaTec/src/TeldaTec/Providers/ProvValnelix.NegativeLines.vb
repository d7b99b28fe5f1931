' Builds a "TaxesTotals" JSON property from an invoice's lines, grouped by the looked-up VAT
' category. It first rewrites qualifying lines, then sums their VAT and net amounts into DataTable
' rows and copies those rows into JSON objects. It then folds in two more arrays matched on peppol
' tax category: it adds their NetValue to the net and subtracts their VatAmount from it. invLines
' is read by the same index as inv.lines, so it must hold at least as many entries.
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi


Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    Private Function fixNegativeLines(ByVal aa_ As String, ByVal inv As MyDataApi.SendInvoices.invoice, ByVal pd As MyDataApi.SendInvoices.valnelixData, ByVal invLines As List(Of SendInvoices.provLine)) As Newtonsoft.Json.Linq.JProperty
        ' The delete must run before the select so the table read next carries no rows left from
        ' an earlier call.
        Dbc.ExecuteTransaction(Dbc.GetMyDConString, CommandType.Text, "delete from pinakas_paroxis_before_sql where 1")
        Dim tbl As DataTable = Dbc.GetTable(Dbc.GetMyDConString, "select * from pinakas_paroxis_before_sql where 1")

        tbl.Columns.Add("peppolTaxCategory")
        Dim VatCategory As DataColumn = tbl.Columns.Add("VatCategory", Type.GetType("System.Double"))
        tbl.Columns.Add("VatAmount", Type.GetType("System.Double"))
        Dim netValue As DataColumn = tbl.Columns.Add("netValue", Type.GetType("System.Double"))
        tbl.Columns.Add("peppolExemptionCode")
        tbl.Columns.Add("peppolExemptionText")
        tb.FillTE(tbl)

        Dim i As Integer

        For i = 0 To inv.lines.Count - 1
            Dim ln As MyDataApi.SendInvoices.invoiceLine = inv.lines(i)
            ' A line whose net is exactly -1 but whose VAT is nonzero is turned into a zero-rated
            ' line, e.g. net -1 and VAT 24 become category 8, net 24 and VAT 0. Its matching
            ' provLine is written back with category "Z".
            If ln.netValue = -1 And Not ln.VatAmount = 0 Then
                ln.VatCategory = 8
                ln.netValue = ln.VatAmount
                ln.VatAmount = 0

                Dim ltx As SendInvoices.provLine = invLines(i)
                ltx.peppolTaxCategory = "Z"
                invLines(i) = ltx
            End If

            Dim found As Boolean = False, l As Integer
            ' The loop does not stop at the first match, so every row with an equal looked-up
            ' category gets the amounts added.
            For l = 0 To tbl.Rows.Count - 1
                If tbl.Rows(l)("VatCategory") = LookupAmount(ln.VatCategory) Then
                    found = True

                    ' Each sum is rounded to two decimals, e.g. 12.4 + 5.55 gives 17.95.
                    tbl.Rows(l)("VatAmount") = Math.Round(tbl.Rows(l)("VatAmount") + ln.VatAmount, 2)
                    tbl.Rows(l)("netValue") = Math.Round(tbl.Rows(l)("netValue") + ln.netValue, 2)
                End If
            Next
            If Not found Then
                ' The peppol category and exemption fields of a new row come from the first line
                ' of that category, and later lines of the same category only add amounts.
                Dim R As DataRow = tbl.Rows.Add()

                R("peppolTaxCategory") = invLines(i).peppolTaxCategory
                R("VatCategory") = LookupAmount(ln.VatCategory)
                R("VatAmount") = ln.VatAmount
                R("netValue") = ln.netValue
                R("peppolExemptionCode") = invLines(i).peppolExemptionCode
                R("peppolExemptionText") = invLines(i).peppolExemptionText
            End If
        Next

        Dim TaxesLines1 As New JArray

        ' Rows become JObjects here so the two passes below can change netValue in place or append
        ' entries.
        For i = 0 To tbl.Rows.Count - 1
            TaxesLines1.Add(New JObject(New JProperty("peppolTaxCategory", tbl.Rows(i)("peppolTaxCategory")), New JProperty("VatCategory", tbl.Rows(i)("VatCategory")), New JProperty("VatAmount", tbl.Rows(i)("VatAmount")), New JProperty("netValue", tbl.Rows(i)("netValue")), New JProperty("peppolExemptionCode", tbl.Rows(i)("peppolExemptionCode")), New JProperty("peppolExemptionText", tbl.Rows(i)("peppolExemptionText"))))
        Next

        Dim jpV As JProperty = BuildTaxTotalsProperty(aa_, inv, pd)
        Dim Lines As JArray = TryCast(tc.NvlItem(jpV), JArray)

        ' If the property's value is not a JArray, this pass is skipped.
        If Not IsNothing(Lines) Then
            Dim j, s As Integer
            For j = 0 To Lines.Count - 1
                Dim ln As JObject = TryCast(Lines(j), JObject)
                Dim IsNeg As Boolean = False
                For s = 0 To TaxesLines1.Count - 1
                    Dim tx As JObject = TryCast(TaxesLines1(s), JObject)
                    If tx("peppolTaxCategory").ToString() = ln("vatCategory").ToString() Then
                        ' Every entry whose peppol category equals the line's vatCategory gets the
                        ' NetValue added, e.g. 100 plus -20 gives 80.
                        tx("netValue") = Math.Round(tx("netValue").Value(Of Double)() + ln("NetValue").Value(Of Double)(), 2)
                        IsNeg = True
                    End If
                Next
                If Not IsNeg Then
                    ' An unmatched line becomes a new entry with zero VAT and null exemption
                    ' fields.
                    TaxesLines1.Add(New JObject(New JProperty("peppolTaxCategory", ln("vatCategory")), New JProperty("VatCategory", ln("VatCategory")), New JProperty("VatAmount", 0.0), New JProperty("netValue", ln("NetValue")), New JProperty("peppolExemptionCode"), New JProperty("peppolExemptionText")))
                End If
            Next
        End If

        Dim jpVT As JProperty = BuildValnelixTaxProperty(aa_, inv, pd)
        Dim LinesT As JArray = TryCast(tc.NvlItem(jpVT), JArray)

        If Not IsNothing(LinesT) Then
            Dim j, s As Integer
            For j = 0 To LinesT.Count - 1
                Dim ln As JObject = TryCast(LinesT(j), JObject)
                Dim IsNeg As Boolean = False
                For s = 0 To TaxesLines1.Count - 1
                    Dim tx As JObject = TryCast(TaxesLines1(s), JObject)
                    If tx("peppolTaxCategory").ToString() = ln("vatCategory").ToString() Then
                        ' Here the VatAmount is subtracted from the net, e.g. 80 minus 5 gives 75.
                        ' An unmatched line is added with the negated amount as its net.
                        tx("netValue") = Math.Round(tx("netValue").Value(Of Double)() - ln("VatAmount").Value(Of Double)(), 2)
                        IsNeg = True
                    End If
                Next
                If Not IsNeg Then
                    TaxesLines1.Add(New JObject(New JProperty("peppolTaxCategory", ln("vatCategory")), New JProperty("VatCategory", ln("VatCategory")), New JProperty("VatAmount", 0.0), New JProperty("netValue", -ln("VatAmount").Value(Of Double)()), New JProperty("peppolExemptionCode"), New JProperty("peppolExemptionText")))
                End If
            Next
        End If

        ' The adjusted entries are returned under the single property name "TaxesTotals".
        Dim jpN As JProperty = New JProperty("TaxesTotals", pc.getJarray(TaxesLines1))
        Return jpN
    End Function
End Class
End Namespace
