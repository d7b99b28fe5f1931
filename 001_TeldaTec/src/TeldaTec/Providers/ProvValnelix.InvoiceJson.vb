' Builds the JSON request body that sends one invoice to the Valnelix provider, as part of
' ProvValnelix. BuildInvoiceJson first works out codes and counterpart fields from the invoice and
' the provider data, and defaults some extraDetails values in place. It then assembles one nested
' JObject from inline values and from helper builders defined elsewhere in the class, serializes
' it, passes the text through FormatJson and returns it. The reference defaults are written back
' into idp.extraDetails before the object is built, so helpers that receive extraDetails see the
' defaulted values.
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' inguid is only handed on to the helper builders. The method writes buyerReference and
    ''' purchaseOrderReference back into idp.extraDetails, so the caller's object is changed by the
    ''' call.
    ''' </summary>
    Private Function BuildInvoiceJson(inv As invoice, inguid As String, idp As valnelixData) As String
        ' The b2g flag picks this code, and the same flag also drives submitToTaxis and is passed
        ' to BuildInvoiceLines.
        Dim icao As String = "1531"
        If idp.extraDetails.b2g Then
            icao = "1532"
        End If
        Dim transac As String = "7229"
        ' For example, invoiceType "8.3" switches the code to "7232", while "1.1" keeps "7229".
        If inv.elements.invoiceType = "8.1" Or inv.elements.invoiceType = "8.3" Or inv.elements.invoiceType = "8.6" Then
            transac = "7232"
        End If
        ' The delivery fields start from the counterpart values. The country is mapped the
        ' opposite way to the issuer VAT prefix, so "EL" becomes "GR". Replace works on a
        ' substring anywhere in the value, not only on the whole value.
        Dim cname As String = idp.extraDetails.counterpartName

        Dim cAdress As String = idp.extraDetails.counterpartAddress
        Dim cCity As String = idp.extraDetails.counterpartCity
        Dim cPost As String = idp.extraDetails.counterpartPostalCode
        Dim cCountry As String = Replace(inv.counterpart.country, "EL", "GR")

        ' A party value overrides the matching counterpart value only when it is non-blank after
        ' trimming, so a party field holding only spaces leaves the counterpart value in place.
        If Trim(idp.extraDetails.partyName) <> "" Then cname = idp.extraDetails.partyName
        If Trim(idp.extraDetails.partyAddress) <> "" Then cAdress = idp.extraDetails.partyAddress
        If Trim(idp.extraDetails.partyCity) <> "" Then cCity = idp.extraDetails.partyCity
        If Trim(idp.extraDetails.partyPostalCode) <> "" Then cPost = idp.extraDetails.partyPostalCode
        If Trim(idp.extraDetails.partyCountryCode) <> "" Then cCountry = idp.extraDetails.partyCountryCode

        ' In VB a Nothing string compares equal to "", so both null and empty buyerReference fall
        ' back to counterpartName. The fallback is the counterpart name, not the party name chosen
        ' above.
        If idp.extraDetails.buyerReference = "" Then
            idp.extraDetails.buyerReference = idp.extraDetails.counterpartName
        End If

        ' Taken together with the next block, a null, empty or literal "N/A" reference ends as an
        ' empty purchaseOrderNo, and any other value is sent unchanged.
        If String.IsNullOrEmpty(idp.extraDetails.purchaseOrderReference) Then
            idp.extraDetails.purchaseOrderReference = "N/A"
        End If
        If idp.extraDetails.purchaseOrderReference = "N/A" Then
            idp.extraDetails.purchaseOrderReference = ""
        ElseIf idp.extraDetails.purchaseOrderReference = "" Then
            idp.extraDetails.purchaseOrderReference = inv.elements.series & "/" & CStr(inv.elements.aa) & "/" & Format(inv.elements.issueDate, "yyyy-MM-dd")
        End If
        ' The issuer VAT is prefixed with the country mapped "GR" to "EL", so country "GR" with
        ' vatNumber "123" gives "EL123". documentNumber and aa_RecordStatus both use
        ' series/aa/issue date, so series "A" with aa 15 gives "A/15/" followed by the date.
        ' aa_AgencyCodeGuid joins vatNumber, yyyyMMdd date, branch, type, series and aa with
        ' underscores. sentOn uses the local clock with no offset. Helper builders run in argument
        ' order, and each result sits at its position in the output.
        Dim myInvD As New JObject(
            New JProperty("submitToTaxis", idp.extraDetails.b2g),
            New JProperty("clientSA", New JArray(New JObject(
                New JProperty("moduleUniqueSaCode", icao),
                New JProperty("generalVatNumber", Replace(inv.issuer.country, "GR", "EL") & inv.issuer.vatNumber)))),
            New JProperty("supplierSA", New JObject(
                New JProperty("generalVatNumber", Replace(inv.issuer.country, "GR", "EL") & inv.issuer.vatNumber),
                New JProperty("tin_Name", idp.extraDetails.issuerName),
                New JProperty("contact", New JObject(
                    New JProperty("generalEmailAddress", idp.extraDetails.issuerEmail),
                    New JProperty("fromParty", idp.extraDetails.issuerName),
                    New JProperty("generalPhoneNumber", idp.extraDetails.issuerPhone))),
                New JProperty("orderLineError"),
                New JProperty("generalOtherIDs", New JObject(New JProperty("generalOtherIDs"))),
                New JProperty("sender", New JObject(
                    New JProperty("generalTaxOfficeCode", FindMatchingValue(idp.extraDetails.issuerPostalCode)),
                    New JProperty("generalCountryCode", Replace(inv.issuer.country, "EL", "GR")),
                    New JProperty("generalAddress", idp.extraDetails.issuerAddress),
                    New JProperty("generalAddressLine2", ""),
                    New JProperty("generalCity", idp.extraDetails.issuerCity),
                    New JProperty("generalPostalCode", idp.extraDetails.issuerPostalCode),
                    New JProperty("generalRegion", idp.extraDetails.issuerCity))),
                New JProperty("vatNumber", inv.issuer.vatNumber),
                New JProperty("branch", inv.issuer.branch))),
            New JProperty("projectReference", idp.extraDetails.projectReference),
            New JProperty("documentNumber", inv.elements.series & "/" & CStr(inv.elements.aa) & "/" & Format(inv.elements.issueDate, "yyyy-MM-dd")),
            New JProperty("globalPIN"),
            New JProperty("selfPricing", inv.elements.selfPricing),
            New JProperty("transactionTypeCode", transac),
            New JProperty("counterpart", New JObject(
                New JProperty("tin_Name", cname),
                New JProperty("receiveDate", Format(inv.elements.issueDate, "yyyy-MM-dd") & "T00:00:00"),
                New JProperty("generalTaxOfficeCode"),
                New JProperty("deliveryDetails", New JObject(
                    New JProperty("Address", cAdress),
                    New JProperty("AddressLine2", ""),
                    New JProperty("AddressLine3", ""),
                    New JProperty("City", cCity),
                    New JProperty("PostCode", cPost),
                    New JProperty("Region", cCity),
                    New JProperty("countryCode", cCountry))),
                New JProperty("generalOtherIDs"))),
            fixNegativeLines(inguid, inv, idp, idp.invoiceLines),
            New JProperty("aa_Series", inv.elements.series),
            New JProperty("testLabel"),
            New JProperty("orderAnswerError", True),
            BuildCorrelatedInvoicesProperty(inv, idp.extraDetails),
            New JProperty("generalAPISchemaCode"),
            New JProperty("sentOn", Format(Now, "yyyy-MM-ddTHH:mm:ss")),
            New JProperty("aa_AgencyCodeGuid", inv.issuer.vatNumber & "_" & Format(inv.elements.issueDate, "yyyyMMdd") & "_" & CStr(inv.issuer.branch) & "_" & inv.elements.invoiceType & "_" & inv.elements.series & "_" & CStr(inv.elements.aa)),
            BuildPaymentsProperty(inv, idp.extraDetails),
            BuildPaymentTypeProperty(inv),
            BuildInvoiceLines(inv, idp.invoiceLines, idp.extraDetails.b2g),
            New JProperty("transportationDetails"),
            New JProperty("purchaseOrderNo", idp.extraDetails.purchaseOrderReference),
            New JProperty("notes"),
            New JProperty("buyerReference", idp.extraDetails.buyerReference),
            New JProperty("relatedInvoiceDate", Format(inv.elements.issueDate, "yyyy-MM-dd") & "T00:00:00"),
            New JProperty("paymentTerms", idp.extraDetails.paymentTerms),
            New JProperty("transfers"),
            BuildTaxTotalsProperty(inguid, inv, idp),
            New JProperty("transactions_LogisticServices", "2581"),
            New JProperty("referentialDocuments"),
            New JProperty("warnings"),
            New JProperty("accountingDocumentNumber"),
            New JProperty("governmentalElements", New JArray(New JObject(New JProperty("governmentalId", idp.extraDetails.govID)))),
            New JProperty("referentialReason"),
            BuildInvoiceProperty(inv, idp),
            New JProperty("extraData"),
            New JProperty("generalDeliveryDetails"),
            BuildValnelixProperty(inguid, inv, idp),
            BuildValnelixTaxProperty(inguid, inv, idp),
            New JProperty("contractReference", idp.extraDetails.contractReference),
            BuildInvoiceDetailProperty(inguid, inv, idp.extraDetails),
            New JProperty("aa_RecordStatus", inv.elements.series & "/" & CStr(inv.elements.aa) & "/" & Format(inv.elements.issueDate, "yyyy-MM-dd")))
        ' The object is serialized first and then passed through FormatJson, so the string
        ' returned is FormatJson's output.
        Dim jstring As String = JsonConvert.SerializeObject(myInvD)
        jstring = FormatJson(jstring)
        Return jstring
    End Function

End Class
End Namespace
