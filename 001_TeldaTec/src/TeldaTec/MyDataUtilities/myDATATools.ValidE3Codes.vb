' Returns the array of E3 classification codes for an invoice type and category, or a short fixed
' reply when the session or service state rules out a lookup. Session values and static flags on
' DataQueryService are checked in order, and the first match ends the call. Only after the
' identification check and a header-value expiry test does ConnectionProbe download one or both
' code lists. The matching text is then cut out of each downloaded entry.
Imports Singletons

Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools

        Public Function getValidE3(ByVal InvoiceType As String, ByVal classificationCategory As String, ByVal checkType As Integer) As String()

            Dim query As DataQueryService = _session.CreateEntry()
            Dim probe As ConnectionProbe = _session.CreateBuilder()
            Dim pathValue As Object = _session.GetPathValue()

            If pathValue = StringTable.GetString(941) Then
                Return {StringTable.GetString(944)}
            ElseIf DataQueryService.ProcessedFlag Then
                Return {StringTable.GetString(142580)}
            ElseIf DataQueryService.CategoryCode.Contains(StringTable.GetString(983)) Then
                Return {DataQueryService.CategoryCode}
            Else
                query.CheckIfIdentificationIsSet()

                Dim expiryDate, todayDate As Date
                Dim codes As String()

                ' An empty header value is first set to a date 30 days ahead, so the CDate
                ' conversion below has a value to parse.
                If _session.GetHeaderValue() = "" Then
                    _session.SetTarget(CStr(Now.AddDays(30)))
                End If

                expiryDate = CDate(_session.GetHeaderValue())
                todayDate = CDate(Format(Now, StringTable.GetString(8279)))

                ' Any empty caption, title or header value gives a two-element reply instead of a
                ' code list.
                If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
                    Return {StringTable.GetString(34383), StringTable.GetString(142611)}
                ElseIf (Replace(Format(expiryDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = False Then
                    Return {StringTable.GetString(34383), StringTable.GetString(142580)}
                Else
                    codes = {""}

                    Try
                        Dim list As New ArrayList
                        list.Clear()

                        ' checkType 1 or 2 downloads one list, and 3 joins both lists with the
                        ' first list's entries first. Any other value returns {""} before any
                        ' download.
                        If checkType = 1 Then
                            list = probe.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142558))
                        ElseIf checkType = 2 Then
                            list = probe.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142569))
                        ElseIf checkType = 3 Then
                            Dim incomeList As New ArrayList
                            Dim expenseList As New ArrayList
                            incomeList = probe.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142558))
                            expenseList = probe.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142569))
                            list.AddRange(incomeList)
                            list.AddRange(expenseList)
                        Else
                            Return {""}
                        End If

                        ' An empty list leaves codes as {""}.
                        If list.Count > 0 Then
                            If classificationCategory.Contains(StringTable.GetString(142799)) Then
                                ' Categories with this marker get one extra slot. For example, 3
                                ' entries give indices 0 to 3, and index 3 is set to "" below.
                                ReDim Preserve codes(list.Count)
                            Else
                                ReDim Preserve codes(list.Count - 1)
                            End If

                            For i As Integer = 0 To list.Count - 1
                                Try
                                    ' If the marker is missing, InStr returns 0, and if it is the
                                    ' first character, the start is 0. In both cases Mid throws,
                                    ' so the slot keeps its earlier value, which is "" at index 0
                                    ' and Nothing elsewhere.
                                    Dim pos As Integer = InStr(CStr(list(i)), StringTable.GetString(21602), CompareMethod.Binary)
                                    Dim code As String = Mid(CStr(list(i)), pos - 1)
                                    code = Replace(code, StringTable.GetString(22032), "", 1, -1, CompareMethod.Binary)
                                    codes(i) = code
                                Catch ex As Exception
                                End Try
                            Next

                            If classificationCategory.Contains(StringTable.GetString(142799)) Then
                                codes(list.Count) = ""
                            End If
                        End If

                    Catch ex As Exception
                        ' A failed download also returns {""}.
                        Return {""}
                    End Try

                    Return codes
                End If
            End If

        End Function

    End Class
End Namespace
