' Builds two marked-up text records, one for a customer and one for a correlation, by joining
' fixed strings from StringTable with the record's field values and the note from
' _dataSource.GetDefaultNote(). Each record's text is passed through ToFormattedXml and then
' ToXmlObject, and the result is returned as a String.
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

#Region "HtmlDataView"

    ''' <summary>
    ''' The comments field is written back onto the passed UCustomer, so the caller's object keeps
    ''' the empty or shortened value. A Nothing UCustomer raises a NullReferenceException here.
    ''' </summary>
    Private Function SerializeCustomer(UCustomer As UpCustomer) As String
        If String.IsNullOrEmpty(UCustomer.comments) Then
            UCustomer.comments = ""
        Else
            ' The length limit and the cut length come from two separate resource integers, so
            ' they can differ. Left returns the whole string when the cut length is at least its
            ' length.
            If UCustomer.comments.Length > EmbeddedResources.ReadInt32(201892) Then UCustomer.comments = Left(UCustomer.comments, EmbeddedResources.ReadInt32(201896))
        End If

        ' New String(26) gives 27 slots, indexed 0 to 26. Even slots hold fixed StringTable
        ' strings and odd slots hold field values, with slot 26 closing the block.
        Dim dataArray As String() = New String(26) {}
        dataArray(0) = StringTable.GetString(225373)
        dataArray(1) = UCustomer.dclId
        dataArray(2) = StringTable.GetString(225971)

        dataArray(3) = UCustomer.clientServiceType.ToString()
        dataArray(4) = StringTable.GetString(226064)
        dataArray(5) = UCustomer.entryCompletion.ToString()
        dataArray(6) = StringTable.GetString(226163)
        dataArray(7) = UCustomer.nonIssueInvoice.ToString()
        dataArray(8) = StringTable.GetString(226258)
        ' When amount is Nothing, ?. yields Nothing, and String.Concat treats a Nothing element as
        ' an empty string.
        dataArray(9) = UCustomer.amount?.ToString()
        dataArray(10) = StringTable.GetString(226335)
        ' completionDateTime and exitDateTime (slot 25) both use the format string stored under
        ' key 223832.
        dataArray(11) = Format(UCustomer.completionDateTime, StringTable.GetString(223832))
        dataArray(12) = StringTable.GetString(226418)
        dataArray(13) = UCustomer.isDiffVehReturnLocation.ToString()
        dataArray(14) = StringTable.GetString(226535)
        dataArray(15) = UCustomer.vehicleReturnLocation
        dataArray(16) = StringTable.GetString(226658)
        dataArray(17) = UCustomer.providedServiceCategory?.ToString()
        dataArray(18) = StringTable.GetString(226781)
        dataArray(19) = UCustomer.providedServiceCategoryOther
        dataArray(20) = StringTable.GetString(226919)
        dataArray(21) = UCustomer.invoiceKind?.ToString()
        dataArray(22) = StringTable.GetString(227032)
        dataArray(23) = UCustomer.offSiteProvidedService?.ToString()
        dataArray(24) = StringTable.GetString(227133)
        dataArray(25) = Format(UCustomer.exitDateTime, StringTable.GetString(223832))
        dataArray(26) = StringTable.GetString(227236)

        Dim html As String
        ' Each field is wrapped in its own pair of fixed strings and followed by the string under
        ' key 7775. Replace always gets a non-Nothing comments value because of the check above.
        ' Its start, count and compare-method arguments also come from resource integers.
        html = String.Concat(dataArray) & _dataSource.GetDefaultNote() & StringTable.GetString(27008) & StringTable.GetString(7775) &
            StringTable.GetString(227325) & UCustomer.cooperatingVatNumber & StringTable.GetString(227390) & StringTable.GetString(7775) &
            StringTable.GetString(227437) & UCustomer.otherBranch & StringTable.GetString(227484) & StringTable.GetString(7775) &
            StringTable.GetString(227513) & UCustomer.reasonNonIssueType & StringTable.GetString(227574) & StringTable.GetString(7775) &
            StringTable.GetString(224863) & Replace(UCustomer.comments, StringTable.GetString(7775), StringTable.GetString(22032), EmbeddedResources.ReadInt32(202012), EmbeddedResources.ReadInt32(202016), CType(EmbeddedResources.ReadInt32(202020), CompareMethod)) & StringTable.GetString(224904) & StringTable.GetString(7775) &
            StringTable.GetString(227617) & UCustomer.invoiceCounterVatNumber & StringTable.GetString(227680) & StringTable.GetString(7775) &
            StringTable.GetString(227725) & UCustomer.invoiceCounterCountry & StringTable.GetString(227802) & StringTable.GetString(7775) &
            StringTable.GetString(227861) & StringTable.GetString(7775) &
            StringTable.GetString(227902)

        ' Both serializers end with the same conversion chain, so a change in output handling must
        ' be made in both places.
        Return CStr(ToXmlObject(ToFormattedXml(html)))
    End Function

    ''' <summary>
    ''' fim starts as a new FIMData. If reading Correlation.FIM throws, the empty Catch keeps that
    ''' default object, and its number, SequenceNumber and issueDate are written instead.
    ''' </summary>
    Private Function SerializeCorrelation(Correlation As Correlation) As String
        Dim fim As New FIMData
        Dim html As String
        Try
            fim = Correlation.FIM
        Catch ex As Exception
        End Try

        ' issueDate is formatted twice, using the two format strings under keys 46793 and 228931.
        ' invoiceMark and customerID are converted with ToString.
        html = StringTable.GetString(227939) & _dataSource.GetDefaultNote() & StringTable.GetString(27008) & StringTable.GetString(7775) &
            StringTable.GetString(228563) & Correlation.invoiceMark.ToString() & StringTable.GetString(228596) & StringTable.GetString(7775) &
            StringTable.GetString(228611) & StringTable.GetString(7775) &
            StringTable.GetString(228642) & fim.number & StringTable.GetString(228695) & StringTable.GetString(7775) &
            StringTable.GetString(228720) & fim.SequenceNumber & StringTable.GetString(228765) & StringTable.GetString(7775) &
            StringTable.GetString(228782) & Format(fim.issueDate, StringTable.GetString(46793)) & StringTable.GetString(228841) & StringTable.GetString(7775) &
            StringTable.GetString(228872) & Format(fim.issueDate, StringTable.GetString(228931)) & StringTable.GetString(228948) & StringTable.GetString(7775) &
            StringTable.GetString(228979) & StringTable.GetString(7775) &
            StringTable.GetString(228992) & Correlation.customerID.ToString() & StringTable.GetString(229049) & StringTable.GetString(7775) &
            StringTable.GetString(229088) & StringTable.GetString(7775) &
            StringTable.GetString(229139)

        Return CStr(ToXmlObject(ToFormattedXml(html)))
    End Function

#End Region
End Class
End Namespace
