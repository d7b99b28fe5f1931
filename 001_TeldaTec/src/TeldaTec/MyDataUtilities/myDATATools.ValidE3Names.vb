' Builds a dictionary of name/value pairs for an invoice type and classification category, passing
' `results` with each key and value to `Marker15.Run`. Session and state checks run first, and
' each failed check returns a single status entry under one shared key. Once they pass,
' `checkType` selects one or two lists from `DownloadList`. Each downloaded entry is split at a
' separator into a key part and a value part. The thread culture set at the start stays in effect
' after the call returns.
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    Public Function getValidE3Names(ByVal InvoiceType As String, ByVal classificationCategory As String, ByVal checkType As Integer) As Dictionary(Of String, Object)
        ' The culture governs the `CDate` and `Format` calls below and is not restored on exit.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(StringTable.GetString(7948))
        Dim results As New Dictionary(Of String, Object)
        results.Clear()
        Dim tmpMyData As DataQueryService = _session.CreateEntry()
        Dim tmpClient As ConnectionProbe = _session.CreateBuilder()
        Dim personalBusiness As Object = SingletonHolder0233.Invoke(_session.GetPathValue())

        ' Each guard records one entry under the same key and returns at once, so only the first
        ' matching condition is reported.
        If personalBusiness = StringTable.GetString(941) Then
            Marker15.Run(results, StringTable.GetString(142662), StringTable.GetString(944))
            Return results
        ElseIf DataQueryService.ProcessedFlag Then
            Marker15.Run(results, StringTable.GetString(142662), StringTable.GetString(142580))
            Return results
        ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
            Marker15.Run(results, StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return results
        End If

        Dim isValid As Boolean = tmpMyData.Verify(_session.GetCaption(), _session.GetTitle())
        Dim expiryDate As DateTime
        Dim today As DateTime
        ' An empty header value gets a default, computed from the current time and a resource
        ' number.
        If _session.GetHeaderValue() = "" Then
            With _session
                Dim startDate As DateTime = SingletonHolder0833.Invoke()
                .SetTarget(CStr(SingletonHolder029.Invoke(startDate, EmbeddedResources.ReadDouble(25148))))
            End With
        End If
        ' `CDate` sits outside the `Try`, so a header value that is not a parsable date throws to
        ' the caller.
        expiryDate = CDate(_session.GetHeaderValue())
        today = CDate(Format(SingletonHolder0833.Invoke(), StringTable.GetString(8279)))

        ' `Or` does not short-circuit, so all three session getters are called every time.
        If (_session.GetCaption() = "" Or _session.GetTitle() = "") Or _session.GetHeaderValue() = "" Then
            Marker15.Run(results, StringTable.GetString(142662), StringTable.GetString(142689))
            Return results
        ElseIf Replace(Format(expiryDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(SingletonHolder0833.Invoke(), StringTable.GetString(36429)), StringTable.GetString(36450), "") Then
            Marker15.Run(results, StringTable.GetString(142662), StringTable.GetString(142580))
            Return results
        ElseIf _session.GetCaption() = StringTable.GetString(36453) Or _session.GetTitle() = StringTable.GetString(36464) Then
            Marker15.Run(results, StringTable.GetString(142662), StringTable.GetString(142738))
            Return results
        End If

        Try
            Dim activities As ArrayList = New ArrayList()
            activities.Clear()
            ' Each of the first two `checkType` values fetches one list. The third fetches both
            ' and joins them in that order, and any other value records an empty pair.
            If checkType = EmbeddedResources.ReadInt32(25228) Then
                activities = tmpClient.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142558))
            ElseIf checkType = EmbeddedResources.ReadInt32(25232) Then
                activities = tmpClient.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142569))
            ElseIf checkType = EmbeddedResources.ReadInt32(25236) Then
                Dim tmpactivities93 As ArrayList = New ArrayList()
                Dim tmpactivities94 As ArrayList = New ArrayList()

                tmpactivities93 = tmpClient.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142558))
                tmpactivities94 = tmpClient.DownloadList(InvoiceType, classificationCategory, StringTable.GetString(142569))
                activities.AddRange(tmpactivities93)
                activities.AddRange(tmpactivities94)
            Else
                Marker15.Run(results, "", "")
                Return results
            End If

            If activities.Count > EmbeddedResources.ReadInt32(25240) Then
                For index As Integer = EmbeddedResources.ReadInt32(25248) To activities.Count - EmbeddedResources.ReadInt32(25244) Step EmbeddedResources.ReadInt32(25288)
                    Try
                        ' `InStr` is 1-based and returns 0 when the separator is missing. A
                        ' slicing error from such an entry is swallowed by the inner `Catch`,
                        ' which skips only that entry.
                        Dim cleanCode As Integer = InStr(CStr(activities(index)), StringTable.GetString(21602))
                        Dim cleanCodeS As String = Left(CStr(activities(index)), cleanCode - EmbeddedResources.ReadInt32(25256))
                        Dim cleanCodeF As String = Mid(CStr(activities(index)), cleanCode + EmbeddedResources.ReadInt32(25260))
                        cleanCodeS = Replace(cleanCodeS, StringTable.GetString(22032), "")

                        If classificationCategory.Contains(StringTable.GetString(142799)) And cleanCodeS <> "" Then
                            Marker15.Run(results, cleanCodeS, cleanCodeF)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' This trailing entry has an empty key and is added even when no downloaded entry
                ' qualified.
                If classificationCategory.Contains(StringTable.GetString(142799)) Then
                    Marker15.Run(results, "", StringTable.GetString(142806))
                End If
            End If
        Catch ex As Exception
            ' This records the same empty pair as an unknown `checkType`, so the two outcomes look
            ' alike to callers.
            Marker15.Run(results, "", "")
            Return results
        End Try
        Return results
    End Function

End Class
End Namespace
