Imports System.Data.OleDb
Imports _
    TeldaTec.My_ErrorHandler.myERRORHandle
Imports TeldaTec.MyDataUtilities
Imports TeldaTec.My_ErrorHandler
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

#Region "Retrieve"

    ''' <summary>
    ''' Returns the category codes for classificationType. The path value, the authorization flag
    ''' and the category code are checked first, in that order, and the date checks follow.
    ''' </summary>
    Function getValidCategory(ByVal classificationType As String) As String()
        Dim fcn As String = "getValidCategory"
        ERR_setFunction(, fcn)
        'COLLECT AVAILABLE CATEGORIES (FOR EXPENSES OR REVENUE) BASED ON classificationType 
        Dim c As String()
        Dim objUserClassification As DataQueryService = _session.CreateEntry()
        Dim objConnection As ConnectionProbe = _session.CreateBuilder()
        Dim p As Object = _session.GetPathValue()
        ' Each failed check returns a one-element array holding a status constant instead of
        ' categories.
        If p = DEF_ERROR_VALUE_STRING Then
            c = {CONSISTENCY_ERR_NO_DBCONNECTION}
        ElseIf DataQueryService.IsAuthorized Then
            c = {CONSISTENCY_ERR_USER_IS_ADMIN}
        ElseIf DataQueryService.CategoryCode <> CLASSIFY_USERTYPE_MEMBER Then
            c = {DataQueryService.CategoryCode}
        Else
            objUserClassification.CheckIfIdentificationIsSet()
            Dim lastAccessTime, currentTime As DateTime
            Dim categories As String()
            If _session.GetHeaderValue() = "" Then
                ' An empty header value is given now plus the default offset, so the CDate call
                ' below has text to parse.
                _session.SetTarget(CStr(DateTime.Now.AddDays(CLASSIFY_DEFAULT_ACCESS_OFFSET_DAYS)))
            End If
            lastAccessTime = CDate(_session.GetHeaderValue())
            currentTime = DateTime.Now
            ' Any empty caption, title or header value yields the timestamp status instead of
            ' categories.
            If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
                c = {CONSISTENCY_ERR_INVALID_ADMIN_ACCESS_TIMESTAMP}
            ElseIf Replace(Format(lastAccessTime, DEF_COMPACT_DATE_FORMAT), DEF_DATE_SEPARATOR, "") >
                   Replace(Format(DateTime.Now, DEF_COMPACT_DATE_FORMAT), DEF_DATE_SEPARATOR, "") Then
                ' Reached when the stored date, formatted compactly without separators, sorts
                ' after today; this gives the same status as the authorized branch.
                c = {CONSISTENCY_ERR_USER_IS_ADMIN}
            Else
                ' A single empty slot means an empty download list returns {""}.
                categories = {""}
                Try
                    Dim aList As ArrayList = New ArrayList
                    ERR_throwBoundaries(aList)
                    Dim ba As ArrayList = New ArrayList
                    Dim bb As ArrayList = New ArrayList
                    ' Both downloads run inside the Try, so a failure in either one reaches the
                    ' outer Catch.
                    ba = objConnection.DownloadPage(classificationType, CLASSIFY_INDICATOR_ELEMENT_CAPTION)
                    bb = objConnection.DownloadPage(classificationType, CLASSIFY_DESCRIPTION_ELEMENT_CAPTION)
                    ' Indicator entries come first, then descriptions, and the result slots follow
                    ' that order.
                    insertArrayList(aList, ba)
                    insertArrayList(aList, bb)
                    If aList.Count > 0 Then
                        ' ReDim Preserve sizes the array to one slot per collected entry and keeps
                        ' slot 0's empty string; for example, 3 indicator and 2 description
                        ' entries give 5 slots.
                        ReDim Preserve categories(aList.Count - 1)
                        For position As Integer = 0 To aList.Count - 1
                            Try
                                ' InStr returns 0 when the separator is missing, so Left gets -1
                                ' and throws; the inner Catch skips that entry and leaves its slot
                                ' empty (Nothing, or "" at slot 0).
                                Dim cc As Integer = InStr(CStr(aList(position)), DEF_VALUE_SEPARATOR)
                                ' For an entry whose separator sits at position 4, cc is 4 and
                                ' Left keeps the first 3 characters as the code.
                                Dim fragment As String =
                                        Left(CStr(aList(position)), cc - 1)
                                ' The strip character is removed only from the part that was cut
                                ' off.
                                fragment = Replace(fragment, DEF_STRIP_CHARACTER, "")
                                categories(position) = fragment
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure while collecting returns a single empty string.
                    Return {""}
                End Try
                ' On success, c holds the codes, with an unfilled slot for each entry that was
                ' skipped.
                c = categories
            End If
        End If
        ' Each branch assigns c once, so this single return hands back either a status array or
        ' the codes.
        Return c
    End Function

#End Region
End Class
End Namespace
