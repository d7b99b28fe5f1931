' Builds the JSON text that sends one invoice to this provider, starting from the invoice and the
' per-invoice extra details. The invoice is turned into request text twice, once as given and once
' with its lines merged by MergeInvoiceLines. Each text is decoded repeatedly and then normalized.
' The as-given text feeds the section builders, and the merged text feeds only the signature.
' Scalar fields are then derived from both inputs, and a few of them are written back into
' myData.elements and CyvetorRow.extraDetails. Finally one JObject is assembled from those values
' and the helper-built sections, and returned as a string.
Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    ''' <summary>
    ''' paymentCount defaults to 3 and is used only by BuildCardPayment; every other section depends
    ''' on myData, CyvetorRow and the text derived from them.
    ''' </summary>
    Private Function BuildInvoicePayload(myData As MyDataApi.SendInvoices.invoice, CyvetorRow As MyDataApi.SendInvoices.cyvetorData, appInfo As appInfo, Optional ByVal paymentCount As Int32 = 3) As String
        Dim data = New MyDataUtilities.myDATATools(_apiClient.GetCaption(), _apiClient.GetTitle())
        Dim queryService As New DataQueryService
        ' P1 is built from the invoice as given and P2 from the copy with merged lines. P2 is
        ' later used only as the input to ComputeSignature.
        Dim src As MyDataApi.SendInvoices.invoice = MergeInvoiceLines(myData)
        Dim P1 As String = BuildInvoiceRequest(myData, _apiClient.GetCaption().ToString, _apiClient.GetTitle().ToString)
        Dim P2 As String = BuildInvoiceRequest(src, _apiClient.GetCaption().ToString, _apiClient.GetTitle().ToString)
        ' The counter i is not reset between the two decode loops, so passes spent on P1 also
        ' count toward the stop value checked in the P2 loop.
        Dim i As Int32 = EmbeddedResources.ReadInt32(207636)

        ' Each pass decodes P1 again until it contains the marker string. If the counter reaches
        ' the stop value first, P1 becomes a fixed string and the loop ends, which is the only
        ' exit when the marker never appears.
        Do While Not P1.Contains(StringTable.GetString(22837))
            P1 = queryService.DecodeValue(EmbeddedResources.ReadInt32(207640), P1)
            i += EmbeddedResources.ReadInt32(207644)
            If i = EmbeddedResources.ReadInt32(207648) Then
                P1 = StringTable.GetString(249847)
                Exit Do
            End If
        Loop
        ' InStr gives a 1-based position, or 0 when the text is absent, and it is kept as text.
        ' Mid then starts at the length of that text: position 7 gives "7", length 1 and the whole
        ' string, while position 12 gives "12", length 2 and drops the first character.
        Dim T1 As String = CStr(InStr(P1, StringTable.GetString(249878), CType(EmbeddedResources.ReadInt32(207656), CompareMethod)))
        P1 = Mid(P1, Len(T1))
        ' After trimming, the text is passed through XmlDocumentToString and one stored string is
        ' replaced with another, before P1 is handed to the builders.
        P1 = XmlDocumentToString(P1)
        P1 = P1.Replace(StringTable.GetString(249907), StringTable.GetString(249920))

        ' Same sequence for P2, with its own resource values, continuing from whatever value the
        ' shared counter reached in the P1 loop.
        Do While Not P2.Contains(StringTable.GetString(22837))
            P2 = queryService.DecodeValue(EmbeddedResources.ReadInt32(207660), P2)
            i += EmbeddedResources.ReadInt32(207664)
            If i = EmbeddedResources.ReadInt32(207668) Then
                P2 = StringTable.GetString(249847)
                Exit Do
            End If
        Loop
        Dim T2 As String = CStr(InStr(P2, StringTable.GetString(249878), CType(EmbeddedResources.ReadInt32(207676), CompareMethod)))
        P2 = Mid(P2, Len(T2))
        P2 = XmlDocumentToString(P2)
        P2 = P2.Replace(StringTable.GetString(249907), StringTable.GetString(249920))

        Dim H1 As Dictionary(Of String, Double) = LoadValues(P1)

        _lastError = Date.Now.ToString
        ' A transmissionFailure above the stored threshold is overwritten in myData.elements
        ' itself, so the caller's invoice carries the new value after this call.
        If myData.elements.transmissionFailure > EmbeddedResources.ReadInt32(207680) Then myData.elements.transmissionFailure = EmbeddedResources.ReadInt32(207684)

        Dim classificationMovePurpose = StringTable.GetString(193961)
        ' All three invoice-type comparisons are evaluated. A match on any of them switches the
        ' purpose from the default string to the alternate one.
        If myData.elements.invoiceType = StringTable.GetString(159199) Or myData.elements.invoiceType = StringTable.GetString(159277) Or myData.elements.invoiceType = StringTable.GetString(45895) Then classificationMovePurpose = StringTable.GetString(63544)

        Dim iName As String = ""

        Dim likelyIsB2C As Boolean = EmbeddedResources.ReadInt32(207712) <> 0
        ' An empty counterpart country keeps the default flag. Only a non-empty country equal to
        ' neither stored country string selects the other flag value.
        If myData.counterpart.country <> StringTable.GetString(13059) And myData.counterpart.country <> StringTable.GetString(13054) And myData.counterpart.country <> "" Then likelyIsB2C = EmbeddedResources.ReadInt32(207740) <> 0
        Dim invoiceNames As Dictionary(Of String, Object) = data.getInvoiceType(likelyIsB2C)
        ' On a miss, TryGetValue writes the default value back through iName, so an unknown
        ' invoice type leaves iName as Nothing rather than a name.
        invoiceNames.TryGetValue(myData.elements.invoiceType, iName)

        ' Delivery notes get a suffix appended to the looked-up name, and which suffix depends on
        ' likelyIsB2C.
        If myData.elements.isDeliveryNote Then
            If likelyIsB2C Then
                iName &= StringTable.GetString(249931)
            Else
                iName &= StringTable.GetString(249964)
            End If
        End If

        ' Nothing is replaced by "" and written back into extraDetails, so the comparison below
        ' works. Any non-empty stored name then overrides the looked-up one, including its
        ' delivery-note suffix.
        If IsNothing(CyvetorRow.extraDetails.invoiceName) Then CyvetorRow.extraDetails.invoiceName = ""
        If CyvetorRow.extraDetails.invoiceName <> "" Then iName = CyvetorRow.extraDetails.invoiceName
        Dim vatCtr As String = myData.counterpart.vatNumber
        If CyvetorRow.extraDetails.b2g Then vatCtr = StringTable.GetString(249487)

        Dim fnf As Boolean = EmbeddedResources.ReadInt32(207752) <> 0
        ' This check runs after the cap applied earlier, so it sees the capped transmissionFailure
        ' value.
        If myData.elements.transmissionFailure > EmbeddedResources.ReadInt32(207756) Then fnf = EmbeddedResources.ReadInt32(207760) <> 0

        Dim newCtName As String = CyvetorRow.extraDetails.counterpartName
        Dim newCtAddress As String = CyvetorRow.extraDetails.counterpartAddress
        Dim newCtCity As String = CyvetorRow.extraDetails.counterpartCity
        Dim newCtPC As String = CyvetorRow.extraDetails.counterpartPostalCode
        ' The delivery country starts from the counterpart country with one stored code replaced
        ' by another. The start, count and compare mode of the replace come from embedded values.
        Dim newCtCountry As String = Replace(myData.counterpart.country, StringTable.GetString(13059), StringTable.GetString(13054), EmbeddedResources.ReadInt32(207764), EmbeddedResources.ReadInt32(207768), CType(EmbeddedResources.ReadInt32(207772), CompareMethod))

        ' Trim turns Nothing into "", so a missing party field keeps the counterpart default, and
        ' only a field with visible text overrides it.
        If Trim(CyvetorRow.extraDetails.partyName) <> "" Then newCtName = CyvetorRow.extraDetails.partyName
        If Trim(CyvetorRow.extraDetails.partyAddress) <> "" Then newCtAddress = CyvetorRow.extraDetails.partyAddress
        If Trim(CyvetorRow.extraDetails.partyCity) <> "" Then newCtCity = CyvetorRow.extraDetails.partyCity
        If Trim(CyvetorRow.extraDetails.partyPostalCode) <> "" Then newCtPC = CyvetorRow.extraDetails.partyPostalCode
        If Trim(CyvetorRow.extraDetails.partyCountryCode) <> "" Then newCtCountry = CyvetorRow.extraDetails.partyCountryCode

        ' Nothing becomes the sentinel string and is then cleared to "", so a missing reference
        ' ends up empty. Only an explicit "" is filled from series, aa and the formatted issue
        ' date, joined by a separator.
        If IsNothing(CyvetorRow.extraDetails.purchaseOrderReference) Then CyvetorRow.extraDetails.purchaseOrderReference = StringTable.GetString(250003)
        If CyvetorRow.extraDetails.purchaseOrderReference = StringTable.GetString(250003) Then
            CyvetorRow.extraDetails.purchaseOrderReference = ""
        ElseIf CyvetorRow.extraDetails.purchaseOrderReference = "" Then
            CyvetorRow.extraDetails.purchaseOrderReference = myData.elements.series & StringTable.GetString(36450) & myData.elements.aa & StringTable.GetString(36450) & Format(myData.elements.issueDate, StringTable.GetString(46793))
        End If

        ' Properties appear in the order of the constructor arguments. Every helper builder except
        ' BuildAppInfo receives myData and CyvetorRow. BuildAppInfo receives only appInfo, and the
        ' first four helpers also receive the normalized P1. Values derived above, such as iName,
        ' likelyIsB2C, fnf and the newCt fields, are placed directly into the header, issuer and
        ' delivery blocks.
        Dim jsDer As JObject = New JObject(
            New JProperty(StringTable.GetString(250024), _lastError),
            New JProperty(StringTable.GetString(250047), CyvetorRow.extraDetails.b2g),
            New JProperty(StringTable.GetString(250058), fnf),
            New JProperty(StringTable.GetString(250085), myData.elements.issueDate.ToString(StringTable.GetString(46793))),
            New JProperty(StringTable.GetString(250116), ComputeSignature(P2)),
            New JProperty(StringTable.GetString(250131), New JObject(
                New JProperty(StringTable.GetString(250144), classificationMovePurpose),
                New JProperty(StringTable.GetString(250175), CyvetorRow.extraDetails.paymentTerms),
                New JProperty(StringTable.GetString(250200), myData.elements.issueDate.ToString(StringTable.GetString(46793))),
                New JProperty(StringTable.GetString(250215), CyvetorRow.extraDetails.projectReference),
                New JProperty(StringTable.GetString(250248), CyvetorRow.extraDetails.contractReference),
                New JProperty(StringTable.GetString(250299), CyvetorRow.extraDetails.purchaseOrderReference),
                New JProperty(StringTable.GetString(250344), If(String.IsNullOrEmpty(CyvetorRow.extraDetails.buyerReference), StringTable.GetString(149210), CyvetorRow.extraDetails.buyerReference)))),
            New JProperty(StringTable.GetString(250373), New JObject(
                New JProperty(StringTable.GetString(250390), iName),
                New JProperty(StringTable.GetString(250437), CyvetorRow.extraDetails.invoiceNotes),
                New JProperty(StringTable.GetString(250464), StringTable.GetString(250491)),
                New JProperty(StringTable.GetString(250691), CyvetorRow.extraDetails.dispatchPlace),
                New JProperty(StringTable.GetString(250718), CyvetorRow.extraDetails.counterpartJob),
                New JProperty(StringTable.GetString(250761), CyvetorRow.extraDetails.counterpartTaxOffice),
                New JProperty(StringTable.GetString(250802), CyvetorRow.extraDetails.counterpartCode),
                New JProperty(StringTable.GetString(250833), CyvetorRow.extraDetails.dispatchDateAndTime),
                New JProperty(StringTable.GetString(250872), likelyIsB2C),
                New JProperty(StringTable.GetString(250903), EmbeddedResources.ReadInt32(207964) <> 0),
                New JProperty(StringTable.GetString(250954), CyvetorRow.extraDetails.movePurpose))),
            New JProperty(StringTable.GetString(219900), New JObject(
                New JProperty(StringTable.GetString(249127), myData.issuer.vatNumber),
                New JProperty(StringTable.GetString(249134), Replace(myData.issuer.country, StringTable.GetString(13054), StringTable.GetString(13059), EmbeddedResources.ReadInt32(207988), EmbeddedResources.ReadInt32(207992), CType(EmbeddedResources.ReadInt32(207996), CompareMethod)) & myData.issuer.vatNumber),
                New JProperty(StringTable.GetString(250977), CyvetorRow.extraDetails.issuerGemh),
                New JProperty(StringTable.GetString(249231), CyvetorRow.extraDetails.issuerName),
                New JProperty(StringTable.GetString(249273), CyvetorRow.extraDetails.issuerAddress),
                New JProperty(StringTable.GetString(249298), ""),
                New JProperty(StringTable.GetString(249325), CyvetorRow.extraDetails.issuerCity),
                New JProperty(StringTable.GetString(249342), CyvetorRow.extraDetails.issuerPostalCode),
                New JProperty(StringTable.GetString(249363), Replace(myData.issuer.country, StringTable.GetString(13059), StringTable.GetString(13054), EmbeddedResources.ReadInt32(208028), EmbeddedResources.ReadInt32(208032), CType(EmbeddedResources.ReadInt32(208036), CompareMethod))),
                New JProperty(StringTable.GetString(249378), myData.issuer.branch),
                New JProperty(StringTable.GetString(249391), CyvetorRow.extraDetails.issuerPhone),
                New JProperty(StringTable.GetString(249414), CyvetorRow.extraDetails.issuerEmail),
                New JProperty(StringTable.GetString(249425), ""))),
            BuildCounterpartEntry(myData, P1, CyvetorRow),
            New JProperty(StringTable.GetString(251032), New JObject(
                New JProperty(StringTable.GetString(249231), newCtName),
                New JProperty(StringTable.GetString(251049), newCtAddress),
                New JProperty(StringTable.GetString(249298), ""),
                New JProperty(StringTable.GetString(249325), newCtCity),
                New JProperty(StringTable.GetString(249342), newCtPC),
                New JProperty(StringTable.GetString(249363), newCtCountry))),
            BuildLinesProperty(myData, P1, CyvetorRow),
            BuildTaxSummary(myData, P1, CyvetorRow),
            BuildInvoiceEntry(myData, P1, CyvetorRow),
            BuildClassificationEntry(myData, P1, CyvetorRow),
            BuildAppInfo(appInfo),
            BuildCardPayment(myData, P1, CyvetorRow, paymentCount))

        ' JObject.ToString in Newtonsoft.Json produces indented JSON, and that text is returned as
        ' the request body.
        Dim P5 As String = jsDer.ToString
        Return P5

    End Function

End Class
End Namespace
