' Decides the special invoice category and whether an E3 classification check passes, using
' session values and the invoice date. Both methods test the session in the same order: the
' E3_561_001 path value, then the processed flag, then a missing caption or title, then an invoice
' date later than today. getspecialInvoiceCategory turns the first matching test into a "003"
' entry, and checkE3Class turns it into a Boolean or hands off to ResolvePage. Both write today's
' server date into the session when the header value is empty, and that change stays in the
' session.
Imports renneLia.classes
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    ''' <summary>
    ''' The first branch that matches wins, and English is used only when no branch matches and the
    ''' result comes from modelloadLANG.
    ''' </summary>
    Public Function getspecialInvoiceCategory(Optional ByVal English As Boolean = False) As Dictionary(Of String, Object)
        logConsoleMessage()
        Dim specialInvoiceCategory As New Dictionary(Of String, Object)
        Dim upr As DataQueryService = _session.CreateEntry()

        If getField(_session.GetPathValue()) = classification_type_E3_561_001 Then
            addFieldValue(specialInvoiceCategory, "003", StringTable.GetString(25515))
        ElseIf DataQueryService.ProcessedFlag = True Then
            addFieldValue(specialInvoiceCategory, "003", StringTable.GetString(27126))
        ElseIf Not DataQueryService.CategoryCode = "-1" Then
            addFieldValue(specialInvoiceCategory, "003", DataQueryService.CategoryCode)
        Else
            upr.CheckIfIdentificationIsSet()

            Dim invoicedate As DateTime
            Dim dataprosel As DateTime

            ' An empty header value gets today's server date through SetTarget before it is read
            ' back and parsed.
            If _session.GetHeaderValue() = "" Then
                _session.SetTarget(datetoserver(Now.AddDays(0)))
            End If
            invoicedate = convertdatetime(_session.GetHeaderValue())
            dataprosel = convertdatetime(Format(Now, "yyyy-MM-01"))

            ' Or and And here evaluate every operand.
            If (_session.GetCaption() = "" Or _session.GetTitle() = "") And
                    Not _session.GetHeaderValue() = "" Then
                addFieldValue(specialInvoiceCategory, "003", StringTable.GetString(25515))
            ElseIf (Replace(Format(invoicedate, "yyyy-MM-dd"), "-", "") >
                    Replace(Format(Now, "yyyy-MM-dd"), "-", "")) = True Then
                addFieldValue(specialInvoiceCategory, "003", StringTable.GetString(27126))
            Else
                specialInvoiceCategory = modelloadLANG(English)
            End If
        End If
        Return specialInvoiceCategory
    End Function

    Function checkE3Class(ByVal classificationType As String, ByVal classificationCategory As String,
                           ByVal checkType As Integer, Optional ByVal force As Boolean = False) As Boolean
        logConsoleMessage()
        Dim upr As DataQueryService = _session.CreateEntry()
        Dim parsedata As ConnectionProbe = _session.CreateBuilder()
        Dim invoicedate As DateTime
        Dim dataprosel As DateTime
        ' This path returns False before the processed flag is looked at.
        If getField(_session.GetPathValue()) = classification_type_E3_561_001 Then
            Return False
        End If

        If DataQueryService.ProcessedFlag = True Then
            Return True
        End If

        ' Verify receives caption and title before they are tested for being empty.
        upr.Verify(_session.GetCaption(), _session.GetTitle())

        If _session.GetHeaderValue() = "" Then
            _session.SetTarget(datetoserver(Now.AddDays(0)))
        End If

        invoicedate = convertdatetime(_session.GetHeaderValue())
        dataprosel = convertdatetime(Format(Now, "yyyy-MM-01"))

        If (_session.GetCaption() = "" Or _session.GetTitle() = "") And
                Not _session.GetHeaderValue() = "" Then
            Return False
        ElseIf (Replace(Format(invoicedate, "yyyy-MM-dd"), "-", "") >
                Replace(Format(Now, "yyyy-MM-dd"), "-", "")) = True Then
            Return False
        ElseIf checkType = classification_type_E3_561_001 Then
            Return parsedata.ResolvePage(classificationType, classificationCategory, classification_category_amount_initial, force)
        ElseIf checkType = classification_type_E3_561_005 Then
            Return parsedata.ResolvePage(classificationType, classificationCategory, classification_category_withholdings, force)
        ElseIf checkType = classification_type_E3_561_007 Then
            Dim xcleclSDproto As Boolean = _
                parsedata.ResolvePage(classificationType, classificationCategory, classification_category_amount_initial, force)

            ' The If operator evaluates only the branch it picks, so the withholdings check runs
            ' only after the initial-amount check passes, and 007 needs both to pass.
            Dim xchecknewSDproto As Boolean = If(xcleclSDproto = True, _
                                                 parsedata.ResolvePage(classificationType, classificationCategory, classification_category_withholdings, force), False)
            Return xchecknewSDproto
        Else
            Return False
        End If
    End Function


End Class

End Namespace
