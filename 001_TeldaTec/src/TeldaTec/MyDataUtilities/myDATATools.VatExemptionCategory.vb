' Chooses the VAT exemption category for the current invoice, reading shared state from MyInvoice,
' sellOrBuy, Company_Profile and the myDataEn and myDataGr lookup tables. getVatExemptionCategory
' tests its cases in a fixed order: invoice type, a foreign seller, a foreign company, country and
' EU membership, and finally the issue and invoice dates. The first of the invoice-type, foreign
' and date cases that holds returns a one-entry dictionary keyed by the CLASSIFICATION_VAT_TYPE
' record. When the EU checks rule the exemption out, an empty dictionary comes back instead. If
' nothing matches, the result is the whole list of exemption sections mapped to English or Greek
' descriptions, and the call leaves VatEx9 and possibly the company invoice date changed.
Imports TeldaTec.MyDataUtilities
Imports System.Xml

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

#Region " Get Categories from MyData"

    ''' <summary>
    ''' Returns one of three shapes: a single entry from CLASSIFICATION_VAT_TYPE to a section key,
    ''' an empty dictionary, or the full section-to-description list. English only picks the
    ''' description language of that last list.
    ''' </summary>
    Public Function getVatExemptionCategory(Optional English As Boolean = False) As Dictionary(Of String, Object)
        ' Loads the classification codes file on every call, before any of the code lookups that
        ' follow.
        LoadCodesByPath(CompletePath("Lib\DalnonoCalculator\IncomeClassifications.xml"))
        Dim taxesExe As New Dictionary(Of String, Object)

        ' Gets the invoice types listed under category "7.1". A header invoice type found there
        ' short-circuits everything else to section A.
        Dim coid = GetCodeTextListByCategoryTypeCode(myDataEn.GetRecord_Key("INVOICE_TYPE").ToString, "7.1")
        If coid.Contains(MyInvoice.InvoiceHeader.invoiceType) Then
            AddValue(taxesExe, myDataEn.GetRecord_Key("CLASSIFICATION_VAT_TYPE").ToString, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_A").ToString)
            Return taxesExe
        End If

        ' The seller from sellOrBuy is used as the issuer in every later test. A foreign issuer
        ' gives section B before any country or date test runs.
        Dim issuer = sellOrBuy.getSeller
        If issuer.isForeign Then
            AddValue(taxesExe, myDataEn.GetRecord_Key("CLASSIFICATION_VAT_TYPE").ToString, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_B").ToString)
            Return taxesExe
        End If
        ' Only reached for a domestic issuer. A foreign company profile then gives section C.
        If Company_Profile.IsForeignCompany Then
            AddValue(taxesExe, myDataEn.GetRecord_Key("CLASSIFICATION_VAT_TYPE").ToString, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_C").ToString)
            Return taxesExe
        End If

        Dim iCountryCode As New DalnonoGR.CountryCodes
        Dim isInEU As Boolean = False

        ' EU membership is judged for the issuer and company country IDs together. It feeds both
        ' VatEx9_But_Then_We_Need_Issuer_Vat_Category tests below.
        isInEU = iCountryCode.CountryIsEU(issuer.Address.countryID,
                                          Company_Profile.Address.countryID)

        ' VatEx9 is a class-level field, not a local, so this write is visible outside the call.
        ' It is False only when both countries are "GR", for example GR and GR, while GR and DE
        ' gives True.
        If issuer.Address.countryID = "GR" AndAlso Company_Profile.Address.countryID = "GR" Then
            VatEx9 = False
        Else
            VatEx9 = True
        End If
        ' True only when the EU test passed and VatEx9 is True, so a pair of GR countries always
        ' yields False here.
        Dim VatEx9_But_Then_We_Need_Issuer_Vat_Category As Boolean = If(isInEU = True AndAlso
                                                          VatEx9 = True, True, False)

        Dim vatexempt_item As String = ""

        ' Returns the still-empty dictionary when CodeVatExempt holds a value equal to
        ' vatexempt_item and the EU flag is False. Otherwise VatEx9 is overwritten from the
        ' issuer's VAT category, so the country result above no longer counts.
        If myDataEn.CodeVatExempt.ContainsValue(vatexempt_item) = True AndAlso
                VatEx9_But_Then_We_Need_Issuer_Vat_Category = False Then
            Return taxesExe
        Else

            ' An issuer in VatCategory1 sets VatEx9 to False, and any other category sets it to
            ' True.
            If issuer.vatCategory = myDataLiterals.VatCategory1 Then
                VatEx9 = False
            Else
                VatEx9 = True
            End If
        End If

        VatEx9_But_Then_We_Need_Issuer_Vat_Category = If(isInEU = True AndAlso
                                                          VatEx9 = True, True, False)

        If VatEx9_But_Then_We_Need_Issuer_Vat_Category = False Then
            Return taxesExe
        End If


        ' Only a Revenue transaction gets a default invoice date, the issue date plus 15 days, so
        ' an issue on 10 March gives 25 March. The value is written back to Company_Profile, so it
        ' stays set after this call. For any other transaction the date stays empty, and the
        ' comparisons below that read it do not hold.
        If Company_Profile.InvoiceFinancialDetails.invoiceDate = "" Then

            If myDataEn.GetRecord_Key("TRANSACTION_IMPACT").ToString = "Revenue" Then
                Company_Profile.InvoiceFinancialDetails.invoiceDate =
                        CDate(MyInvoice.InvoiceHeader.issueDate).AddDays(15)
            End If

        End If


        ' The issue date is converted from the header value. Any time part on it decides how
        ' eTimeOfIssueDate is set below.
        Dim issue_date As Date = CDate(MyInvoice.InvoiceHeader.issueDate)

        ' Rebuilds the issue day at midnight by round-tripping through the short date string. This
        ' strips the time part using the current culture's date format.
        Dim from_date As Date = CDate(issue_date.ToShortDateString() & " " & "00:00:00")
        Dim eTimeOfIssueDate As Date
        eTimeOfIssueDate = CDate(issue_date.ToShortDateString() & " " & "00:00:00")


        ' An issue time after midnight makes eTimeOfIssueDate the current moment. An issue at
        ' exactly midnight keeps the issue day and takes the current clock time: an issue at
        ' 10/03/2022 00:00 checked at 14:30 gives 10/03/2022 14:30. Adding 360 minutes to midnight
        ' never moves the day.
        If issue_date.CompareTo(from_date) > 0 Then
            eTimeOfIssueDate = Date.Now
        ElseIf issue_date.CompareTo(from_date) = 0 Then
            eTimeOfIssueDate = CDate(issue_date.AddMinutes(360).ToShortDateString & " " & Date.Now.ToShortTimeString)
        End If


        ' AndAlso binds tighter than Or, so this reads as two groups. The first needs a GR issuer,
        ' a non-GR company, a non-empty invoice date on or after 01/01/2022 and an issue date on
        ' or after it. The second needs a non-GR company, an issue date on or after 01/01/2022 and
        ' eTimeOfIssueDate after 17:00 that day. Or does not short-circuit, so both groups are
        ' always evaluated. Either group gives section B.
        If (issuer.Address.countryID = "GR") AndAlso
                       (Company_Profile.Address.countryID <> "GR") AndAlso
                       Company_Profile.InvoiceFinancialDetails.invoiceDate <> "" AndAlso
                       Company_Profile.InvoiceFinancialDetails.invoiceDate >=
                       CDate("01/01/2022 00:00:00") AndAlso
                       MyInvoice.InvoiceHeader.issueDate >= CDate("01/01/2022 00:00:00") Or
                       (Company_Profile.Address.countryID <> "GR") AndAlso
                       MyInvoice.InvoiceHeader.issueDate >= CDate("01/01/2022 00:00:00") AndAlso
                       eTimeOfIssueDate > CDate("01/01/2022 17:00:00") Then

            AddValue(taxesExe, myDataEn.GetRecord_Key("CLASSIFICATION_VAT_TYPE").ToString, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_B").ToString)
            Return taxesExe
        End If


        ' This reads as two groups joined by Or. One is a positive minute gap from the issue date
        ' to eTimeOfIssueDate, a non-empty invoice date and an invoice date before 01/01/2022. The
        ' other is a positive gap from the issuer's i_date_modeUTC with an issue date before
        ' 01/01/2022. Either group gives section Z.
        If DateDiff(DateInterval.Minute, CDate(MyInvoice.InvoiceHeader.issueDate), eTimeOfIssueDate) > 0 And
            Company_Profile.InvoiceFinancialDetails.invoiceDate <> "" AndAlso
            Company_Profile.InvoiceFinancialDetails.invoiceDate < CDate("01/01/2022 00:00:00") Or
                DateDiff(DateInterval.Minute, CDate(issuer.Address.i_date_modeUTC), eTimeOfIssueDate) > 0 And
                MyInvoice.InvoiceHeader.issueDate < CDate("01/01/2022 00:00:00") Then

            AddValue(taxesExe, myDataEn.GetRecord_Key("CLASSIFICATION_VAT_TYPE").ToString, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_Z").ToString)
            Return taxesExe

        End If

        ' Reached only when no earlier case returned. Both branches use the same myDataEn record
        ' keys; only the description table differs between myDataEn and myDataGr.
        Dim selected As String = If(English = True, "en", "gr")
        Dim vatcategories As New Dictionary(Of String, Object)
        Select Case selected
            Case "en"
                ' The description indexes run from 1 to 31 and skip 8 and 13. Adding a section
                ' here means keeping its index in step with both description tables.
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_B").ToString,
                 myDataEn.classificationVatEXDecription(1).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_K").ToString,
                  myDataEn.classificationVatEXDecription(2).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_M").ToString,
                  myDataEn.classificationVatEXDecription(3).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_N").ToString,
                 myDataEn.classificationVatEXDecription(4).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_O").ToString,
                 myDataEn.classificationVatEXDecription(5).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_P").ToString,
                 myDataEn.classificationVatEXDecription(6).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_Q").ToString,
                 myDataEn.classificationVatEXDecription(7).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_R").ToString,
                 myDataEn.classificationVatEXDecription(9).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_S").ToString,
                 myDataEn.classificationVatEXDecription(10).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_T").ToString,
                 myDataEn.classificationVatEXDecription(11).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_U").ToString,
                 myDataEn.classificationVatEXDecription(12).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_V").ToString,
                 myDataEn.classificationVatEXDecription(14).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_W").ToString,
                 myDataEn.classificationVatEXDecription(15).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_X").ToString,
                 myDataEn.classificationVatEXDecription(16).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_Y").ToString,
                 myDataEn.classificationVatEXDecription(17).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_4").ToString,
                 myDataEn.classificationVatEXDecription(18).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_5").ToString,
                 myDataEn.classificationVatEXDecription(19).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_6A").ToString,
                 myDataEn.classificationVatEXDecription(20).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_6B").ToString,
                  myDataEn.classificationVatEXDecription(21).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_7").ToString,
                  myDataEn.classificationVatEXDecription(22).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_2").ToString,
                 myDataEn.classificationVatEXDecription(23).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_3").ToString,
                 myDataEn.classificationVatEXDecription(24).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_8").ToString,
                 myDataEn.classificationVatEXDecription(25).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_14").ToString,
                 myDataEn.classificationVatEXDecription(26).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_15").ToString,
                 myDataEn.classificationVatEXDecription(27).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_16").ToString,
                 myDataEn.classificationVatEXDecription(28).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_17").ToString,
                 myDataEn.classificationVatEXDecription(29).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_18").ToString,
                 myDataEn.classificationVatEXDecription(30).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_19").ToString,
                 myDataEn.classificationVatEXDecription(31).ToString)

            ' Mirrors the English branch entry for entry with the same keys and indexes, so any
            ' change to one branch must also be made in the other.
            Case "gr"
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_B").ToString,
                 myDataGr.classificationVatEXDecription(1).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_K").ToString,
                  myDataGr.classificationVatEXDecription(2).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_M").ToString,
                 myDataGr.classificationVatEXDecription(3).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_N").ToString,
                 myDataGr.classificationVatEXDecription(4).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_O").ToString,
                  myDataGr.classificationVatEXDecription(5).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_P").ToString,
                  myDataGr.classificationVatEXDecription(6).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_Q").ToString,
                  myDataGr.classificationVatEXDecription(7).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_R").ToString,
                  myDataGr.classificationVatEXDecription(9).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_S").ToString,
                  myDataGr.classificationVatEXDecription(10).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_T").ToString,
                  myDataGr.classificationVatEXDecription(11).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_U").ToString,
                  myDataGr.classificationVatEXDecription(12).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_V").ToString,
                  myDataGr.classificationVatEXDecription(14).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_W").ToString,
                  myDataGr.classificationVatEXDecription(15).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_X").ToString,
                  myDataGr.classificationVatEXDecription(16).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_SECTION_Y").ToString,
                  myDataGr.classificationVatEXDecription(17).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_4").ToString,
                  myDataGr.classificationVatEXDecription(18).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_5").ToString,
                  myDataGr.classificationVatEXDecription(19).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_6A").ToString,
                  myDataGr.classificationVatEXDecription(20).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_6B").ToString,
                  myDataGr.classificationVatEXDecription(21).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_7").ToString,
                  myDataGr.classificationVatEXDecription(22).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_2").ToString,
                  myDataGr.classificationVatEXDecription(23).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_3").ToString,
                  myDataGr.classificationVatEXDecription(24).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_8").ToString,
                  myDataGr.classificationVatEXDecription(25).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_14").ToString,
                  myDataGr.classificationVatEXDecription(26).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_15").ToString,
                  myDataGr.classificationVatEXDecription(27).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_16").ToString,
                  myDataGr.classificationVatEXDecription(28).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_17").ToString,
                  myDataGr.classificationVatEXDecription(29).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_18").ToString,
                  myDataGr.classificationVatEXDecription(30).ToString)
                AddValue(vatcategories, myDataEn.GetRecord_Key("VAT_EXEMPTION_NO_VAT_EXERCISE_19").ToString,
                  myDataGr.classificationVatEXDecription(31).ToString)

        End Select

        ' Holds every listed section and its description. Callers get this list instead of a
        ' single classification entry.
        Return vatcategories

    End Function

#End Region

End Class
End Namespace
