' Builds two JSON pieces for ProvCyvetor from an invoice and its cyvetorData: a "payments"
' property describing the counterpart, and an "invoiceTaxDetails" array of amounts. Each method
' returns a JProperty for its caller to place into a larger JObject. Tax amounts come from
' BuildVatTotals and are sent as text with a dot decimal separator.
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json.Linq
Imports Singletons


Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor
    ''' <summary>
    ''' Both branches fill the same fifteen keys in the same order; only the source of each value
    ''' differs.
    ''' </summary>
    Private Function BuildCounterpartEntry(ByVal inv As invoice, ByVal eic As String, ByVal cyvetor_data As cyvetorData) As JProperty
        ' Swaps COUNTRY_CODE_2_DIGIT for "GR", and an empty result falls back to "GR".
        Dim out_debtor_vat_no As String = Replace(inv.counterpart.country, COUNTRY_CODE_2_DIGIT, "GR")
        If out_debtor_vat_no = "" Then out_debtor_vat_no = "GR"

        ' With no VAT number, or with invoice type "8.2", the layout with blank identity fields is
        ' used. A specialInvoiceCategory of 8 always takes the VAT layout instead. In VB,
        ' comparing a String to Nothing also matches an empty string.
        If (inv.counterpart.vatNumber = "" Or inv.counterpart.vatNumber = Nothing Or inv.elements.invoiceType = "8.2") And inv.elements.specialInvoiceCategory <> 8 Then
            Dim prt As String = "payments"
            Dim pay_details As New List(Of Object)
            pay_details.Add(New JProperty("factorId", ""))
            pay_details.Add(New JProperty("cfcCountry", ""))
            pay_details.Add(New JProperty("currency", ""))
            pay_details.Add(New JProperty("invoiceNum", ""))
            pay_details.Add(New JProperty("issueDate", ""))
            pay_details.Add(New JProperty("address", cyvetor_data.extraDetails.counterpartAddress))
            pay_details.Add(New JProperty("contactName", ""))
            pay_details.Add(New JProperty("city", cyvetor_data.extraDetails.counterpartCity))
            pay_details.Add(New JProperty("postcode", cyvetor_data.extraDetails.counterpartPostalCode))
            pay_details.Add(New JProperty("cfcSubsidiary", out_debtor_vat_no))
            pay_details.Add(New JProperty("cfcDebtor", inv.counterpart.branch))
            pay_details.Add(New JProperty("phone1", cyvetor_data.extraDetails.counterpartPhone))
            pay_details.Add(New JProperty("Amount4", cyvetor_data.extraDetails.counterpartEmail))
            pay_details.Add(New JProperty("cfcCreditor", ""))
            pay_details.Add(New JProperty("vendor_gid", cyvetor_data.extraDetails.govID))

            Return New JProperty(prt, New JObject(pay_details.ToArray()))
        Else
            ' invoiceNum carries the VAT number except for b2g counterparts, where it is empty;
            ' factorId always keeps the VAT number.
            Dim out_factor_id As String = inv.counterpart.vatNumber
            If cyvetor_data.extraDetails.b2g = True Then out_factor_id = ""
            Dim prt As String = "payments"
            Dim pay_details As New List(Of Object)
            pay_details.Add(New JProperty("factorId", inv.counterpart.vatNumber))
            ' The reverse of the mapping above: "GR" becomes COUNTRY_CODE_2_DIGIT, then the VAT
            ' number is appended.
            pay_details.Add(New JProperty("cfcCountry", Replace(inv.counterpart.country, "GR", COUNTRY_CODE_2_DIGIT) & inv.counterpart.vatNumber))
            pay_details.Add(New JProperty("currency", ""))
            pay_details.Add(New JProperty("invoiceNum", out_factor_id))
            pay_details.Add(New JProperty("issueDate", cyvetor_data.extraDetails.counterpartName))
            pay_details.Add(New JProperty("address", cyvetor_data.extraDetails.counterpartAddress))
            pay_details.Add(New JProperty("contactName", ""))
            pay_details.Add(New JProperty("city", cyvetor_data.extraDetails.counterpartCity))
            pay_details.Add(New JProperty("postcode", cyvetor_data.extraDetails.counterpartPostalCode))
            ' Uses the same mapping as out_debtor_vat_no but without its "GR" fallback, so an
            ' empty country stays empty here.
            pay_details.Add(New JProperty("cfcSubsidiary", Replace(inv.counterpart.country, COUNTRY_CODE_2_DIGIT, "GR")))
            pay_details.Add(New JProperty("cfcDebtor", inv.counterpart.branch))
            pay_details.Add(New JProperty("phone1", cyvetor_data.extraDetails.counterpartPhone))
            pay_details.Add(New JProperty("Amount4", cyvetor_data.extraDetails.counterpartEmail))
            pay_details.Add(New JProperty("cfcCreditor", ""))
            pay_details.Add(New JProperty("vendor_gid", cyvetor_data.extraDetails.govID))

            Return New JProperty(prt, New JObject(pay_details.ToArray()))
        End If
    End Function

    ''' <summary>
    ''' Returns one {amount, comment} object per dictionary entry; empty totals give an empty array.
    ''' </summary>
    Private Function BuildClassificationEntry(ByVal inv As invoice, ByVal eic As String, ByVal cyvetor_data As cyvetorData) As JProperty
        Dim com_amts As Dictionary(Of String, Double) = BuildVatTotals(eic, cyvetor_data, inv)

        Dim build As New DataQueryService
        Dim invoice_tax As JProperty
        Dim conc As New JArray
        conc.Clear()

        ' A Dictionary's Keys and Values enumerate in matching order, so index x pairs each key
        ' with its own amount.
        For x As Integer = 0 To com_amts.Count - 1
            ' An empty key is sent with the fixed comment "00.53.00"; any other key becomes the
            ' comment itself.
            If com_amts.Keys.ElementAtOrDefault(x) = "" Then
                ' The amount is rounded to two decimals and turned into culture-formatted text by
                ' CStr. Any comma left after Normalize becomes a dot, so "12,35" is sent as
                ' "12.35".
                conc.Add(New JObject(New JProperty("amount", Replace(build.Normalize(CStr(Math.Round(com_amts.Values.ElementAtOrDefault(x), 2))), ",", ".")), New JProperty("comment", "00.53.00")))
            Else
                conc.Add(New JObject(New JProperty("amount", Replace(build.Normalize(CStr(Math.Round(com_amts.Values.ElementAtOrDefault(x), 2))), ",", ".")), New JProperty("comment", com_amts.Keys.ElementAtOrDefault(x))))
            End If
        Next

        invoice_tax = New JProperty("invoiceTaxDetails", conc)

        Return invoice_tax
    End Function

End Class
End Namespace
