' Builds localized option lists for invoice-related codes and does the VAT and gross-total
' arithmetic. Each getDcl function returns a new dictionary keyed by an integer code from xmlTags,
' with English or Greek text chosen by its flag. Each one calls AddEmptyOption on the dictionary
' before adding its own entries. The arithmetic helpers take VAT rates as percentages (24, not
' 0.24) and work on Double values; only the gross total is rounded.
Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools

#Region "ΔΩΔΕΚΑΕΤΙΕΣ 24-12-2020"
        ''' <summary>
        ''' Dictionary.Add throws an ArgumentException on a repeated key, so each xmlTags code here
        ''' must differ from every other code and from any key AddEmptyOption puts in; the same
        ''' holds for every getDcl function below.
        ''' </summary>
        Public Function getDclProvidedServiceCategory(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dcl As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
            AddEmptyOption(dcl)
            If (English) Then
                dcl.Add(xmlTags.xmlDatamisoPareshMiafor_descr, "Provision of goods - VAT 13%")
                dcl.Add(xmlTags.xmlDatamisoPareshTriafor_descr, "Provision of goods - Other reason for no issue of tax document")
                dcl.Add(xmlTags.xmlDatamisoPareshTetarto_descr, "Provision of goods - Provision with VAT")
                dcl.Add(xmlTags.xmlDatamisoPareshPempto_descr, "Provision of goods - Electronic billing")
                dcl.Add(xmlTags.xmlDatamisoPareshEkto_descr, "Provision of goods - Other reason for no issue of tax document")
            Else
                dcl.Add(xmlTags.xmlDatamisoPareshMiafor_descr, "Παροχή αγαθού - Χωρίς Φ.Π.Α. 13%")
                dcl.Add(xmlTags.xmlDatamisoPareshTriafor_descr, "Παροχή αγαθού - Λοιπή αιτιολογία μη έκδοσης παραστατικού")
                dcl.Add(xmlTags.xmlDatamisoPareshTetarto_descr, "Παροχή αγαθού - Παροχή με Φ.Π.Α.")
                dcl.Add(xmlTags.xmlDatamisoPareshPempto_descr, "Παροχή αγαθού - Ηλεκτρονική τιμολόγηση")
                dcl.Add(xmlTags.xmlDatamisoPareshEkto_descr, "Παροχή αγαθού - Λοιπή αιτιολογία μη έκδοσης παραστατικού")
            End If

            Return dcl
        End Function


        ''' <summary>
        ''' The English branch adds entries in a different order from the Greek branch, so code that
        ''' walks the dictionary in insertion order gets a different sequence for each language.
        ''' </summary>
        Public Function getDclInvoiceKind(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dcl As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
            AddEmptyOption(dcl)
            If (English) Then
                dcl.Add(xmlTags.xmlTyposParastatikouParastatiko_descr, "Parastatiko")
                dcl.Add(xmlTags.xmlTyposParastatikouPistotiko_descr, "Pistotiko")
                dcl.Add(xmlTags.xmlTyposParastatikouTimologio_descr, "Timologio")
            Else
                dcl.Add(xmlTags.xmlTyposParastatikouTimologio_descr, "Τιμολόγιο")
                dcl.Add(xmlTags.xmlTyposParastatikouPistotiko_descr, "Πιστωτικό")
                dcl.Add(xmlTags.xmlTyposParastatikouParastatiko_descr, "Παραστατικό")
            End If


            Return dcl
        End Function


        ''' <summary>
        ''' As in getDclInvoiceKind, the two branches add the same two keys in opposite order.
        ''' </summary>
        Public Function getDclOffSiteProvidedServiceType(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dcl As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
            AddEmptyOption(dcl)
            If (English) Then
                dcl.Add(xmlTags.xmlPaspoudosEkkremousPaspudesEkkremaOnLine_descr, "Goods sold via distance selling or electronic means")
                dcl.Add(xmlTags.xmlPaspoudosEkkremousPaspudosAllo_descr, "Goods sold through other distance trading or electronic means without a physical presence")
            Else
                dcl.Add(xmlTags.xmlPaspoudosEkkremousPaspudosAllo_descr, "Παραστατικά Εξ Αποστάσεως - Ακινήτων")
                dcl.Add(xmlTags.xmlPaspoudosEkkremousPaspudesEkkremaOnLine_descr, "Παραστατικά Εξ Αποστάσεως - Κινητών")
            End If

            Return dcl
        End Function

        ''' <summary>
        ''' Both branches add the same five keys, so a code picked in one language maps to the
        ''' matching entry in the other.
        ''' </summary>
        Public Function getDclReasonNonIssueType(Optional English As Boolean = False) As Dictionary(Of Integer, String)
            Dim dcl As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
            AddEmptyOption(dcl)
            If (English) Then
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotiko_descr, "Credit Note")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoTokou_descr, "Credit note for interest")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoDapanis_descr, "Credit Note for the cost of a business expense")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoAxiopoieshs_descr, "Credit Note for the use of fixed assets")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoEggrafaOffline_descr, "Credit note considered as a receipt")
            Else
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotiko_descr, "Πιστωτικό")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoTokou_descr, "Πιστ Τόκου - Κεφαλαίου/Deposito")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoDapanis_descr, "Πιστ Δαπάνης επιχειρηματικής δραστηριότητας")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoAxiopoieshs_descr, "Πιστ Αξιοποίησεις παγίων στοιχείων ενεργητικού επ/κής δραστηριότητας")
                dcl.Add(xmlTags.xmlEidosEkdosisKatharoEsodoPistotikoEggrafaOffline_descr, "Πιστ Παστατικών (Εγγραφά Offline) PARAST_ΕΓΓΡΑΦΩΝ")
            End If

            Return dcl
        End Function
#End Region

        ''' <summary>
        ''' Returns the gross amount without rounding, for example net 100 at rate 24 gives 100 ×
        ''' 1.24 = 124.
        ''' </summary>
        Friend Function AddVat(netValue As Double, vatRate As Double) As Double
            Return netValue * (1.0 + vatRate / 100.0)
        End Function

        ''' <summary>
        ''' Withheld amounts and deductions are subtracted while every other charge is added, then
        ''' the sum is rounded to 2 decimals with Math.Round's default midpoint-to-even rule. For
        ''' example, net 100, VAT 24, withheld 20, stamp duty 3.6 and zeros elsewhere give 107.6.
        ''' </summary>
        Friend Function GetTotalGrossValue(netValue As Double, vatAmount As Double, withheldAmount As Double, feesAmount As Double, stampDutyAmount As Double, otherTaxesAmount As Double, deductionsAmount As Double) As Double
            Return Math.Round(netValue + vatAmount - withheldAmount + feesAmount + stampDutyAmount + otherTaxesAmount - deductionsAmount, 2)
        End Function

        ''' <summary>
        ''' Undoes AddVat: gross 124 at rate 24 gives 124 / 1.24 = 100. A rate of -100 makes the
        ''' divisor zero, so Double division returns Infinity or NaN instead of throwing.
        ''' </summary>
        Friend Function GetNetFromGross(grossValue As Double, vatRate As Double) As Double
            Return grossValue / (1.0 + vatRate / 100.0)
        End Function

        ''' <summary>
        ''' The VAT is worked out as the gross minus the net rather than as net × rate / 100. It is
        ''' left unrounded, so net 100 at rate 24 gives about 24 and may carry floating-point
        ''' residue.
        ''' </summary>
        Friend Function GetVatAmount(netValue As Double, vatRate As Double) As Double
            Return netValue * (1.0 + vatRate / 100.0) - netValue
        End Function

    End Class
End Namespace
