' Sends one customer through PostCustomer and reduces the outcome to a single message string. The
' steps run as a chain of gates: the path value, then the shared DataQueryService.CategoryCode,
' then authorization, verification, a prefix check and the connection state, each of which can end
' the call early with its own message. Only when connected does it post and then read the response
' status, returning either the response message or an error log built from GetErrors. With
' GreekErrors set, each log entry uses different texts and passes through
' ConnectionProbe.ToTextValueLegacy. Any exception after the probe is created becomes one fixed
' message.
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
    Partial Public Class DigitalCustomers

#Region "Basic Operations" 'Send,Update,Request,Test


#Region "Send"

        ''' <summary>
        ''' The return value is the only report to the caller. An empty string comes back when
        ''' DataQueryService.IsAuthorized is already true, and also when _dataSource.IsConnected()
        ''' is false and no category code matched. GreekErrors picks the formatting branch and is
        ''' also passed on to PostCustomer and GetErrors.
        ''' </summary>
        Public Function SendCustomer(customer As Customer, Optional GreekErrors As Boolean = False) As String

            Dim PostError As String
            Dim sessionState As Object = _dataSource.GetPathValue()

            ' When the path value equals this table text, the same text becomes both the data
            ' source separator and the returned message, and nothing is created or posted.
            If sessionState = StringTable.GetString(941) Then
                _dataSource.SetSeparator(StringTable.GetString(944))
                PostError = StringTable.GetString(944)
            Else
                ' The query service is created before the category check, but it is used only
                ' later, for Verify.
                Dim queryService As DataQueryService = _dataSource.CreateEntry()

                ' CategoryCode is read through the type, not the instance. If it contains the
                ' marker text, it becomes both the separator and the result.
                If DataQueryService.CategoryCode.Contains(StringTable.GetString(983)) Then
                    _dataSource.SetSeparator(DataQueryService.CategoryCode)
                    PostError = DataQueryService.CategoryCode
                Else
                    ' The probe is used only by the GreekErrors branches to convert each error
                    ' entry.
                    Dim probe As ConnectionProbe = _dataSource.CreateBuilder()

                    Try
                        ' Starting from empty means an authorized caller gets an empty string
                        ' back, and the later checks begin from a known value.
                        PostError = ""

                        If DataQueryService.IsAuthorized Then
                            Return PostError
                        End If

                        ' CategoryCode is read again right after Verify, so whatever it holds
                        ' after verification decides the next two checks.
                        Dim queried As Boolean = queryService.Verify(_dataSource.GetCaption(), _dataSource.GetDefaultName())

                        If DataQueryService.CategoryCode.Contains(StringTable.GetString(983)) Then PostError = DataQueryService.CategoryCode

                        ' A category code copied above that begins with any of these six prefixes
                        ' is returned at once, before any post.
                        If PostError.StartsWith(StringTable.GetString(29026)) Or PostError.StartsWith(StringTable.GetString(29033)) Or PostError.StartsWith(StringTable.GetString(29040)) Or PostError.StartsWith(StringTable.GetString(29047)) Or PostError.StartsWith(StringTable.GetString(29054)) Or PostError.StartsWith(StringTable.GetString(29061)) Then
                            Return PostError
                        End If

                        ' Posting happens only when connected. Otherwise PostError keeps its
                        ' current value, either empty or the copied category code.
                        If _dataSource.IsConnected() = True Then
                            PostError = PostCustomer(CStr(_dataSource.GetDefaultKey()), CStr(_dataSource.GetDefaultName()), customer, Not CBool(_dataSource.GetDefaultLabel()), GreekErrors)

                            ' The message is built only from the response state read below, so
                            ' PostCustomer's return value never reaches the caller.
                            PostError = ""

                            ' A status equal to this table text returns a prefix plus
                            ' GetResponseMessage(), and the error list is never read.
                            If GetResponseStatus() = StringTable.GetString(7513) Then
                                PostError = StringTable.GetString(220726) & GetResponseMessage()
                            Else
                                ' This list holds only the status string. It is used further down
                                ' as a fallback when the error log adds nothing.
                                Dim responseErrors As New ArrayList
                                responseErrors.Clear()
                                responseErrors.Add(GetResponseStatus())

                                Dim Errors As New ArrayList
                                Errors.Clear()
                                Errors = GetErrors(GreekErrors)

                                Dim errorLog As String = ""

                                ' The first entry starts errorLog, and each later entry is
                                ' appended after the separator text 7775. For every entry, two
                                ' late-bound calls are combined with And and then CBool. When that
                                ' is true, a third late-bound call returns a string array used to
                                ' rebuild the entry.
                                For i As Integer = 0 To Errors.Count - 1
                                    If errorLog = "" Then
                                        If GreekErrors Then
                                            ' The rebuilt entry joins one piece from each of two
                                            ' array elements with text 21602. Each piece comes
                                            ' from splitting its element on a character and taking
                                            ' one index. An array no longer than the resource
                                            ' count becomes a fixed fallback text instead.
                                            If CBool(CallByName(Errors(i), StringTable.GetString(7606), CallType.Method, StringTable.GetString(7627)) And CallByName(Errors(i), StringTable.GetString(7638), CallType.Method, StringTable.GetString(7655))) Then
                                                Dim descrParts As String() = CType(CallByName(Errors(i), StringTable.GetString(7674), CallType.Method, StringTable.GetString(7685)), String())
                                                If descrParts.Count() > EmbeddedResources.ReadInt32(200156) Then
                                                    Errors(i) = StringTable.GetString(22508) & descrParts(EmbeddedResources.ReadInt32(200160)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200172))})(EmbeddedResources.ReadInt32(200176)) & StringTable.GetString(21602) & descrParts(EmbeddedResources.ReadInt32(200180)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200192))})(EmbeddedResources.ReadInt32(200196))
                                                Else
                                                    Errors(i) = StringTable.GetString(22545)
                                                End If
                                            End If
                                            ' In the Greek branch the entry is always passed
                                            ' through ToTextValueLegacy, whether or not it was
                                            ' rebuilt.
                                            errorLog = probe.ToTextValueLegacy(CStr(Errors(i)))
                                        Else
                                            ' The non-Greek branch mirrors the Greek one with a
                                            ' different prefix (7688) and fallback (7730), and it
                                            ' has no probe conversion.
                                            If CBool(CallByName(Errors(i), StringTable.GetString(7606), CallType.Method, StringTable.GetString(7627)) And CallByName(Errors(i), StringTable.GetString(7638), CallType.Method, StringTable.GetString(7655))) Then
                                                Dim descrParts As String() = CType(CallByName(Errors(i), StringTable.GetString(7674), CallType.Method, StringTable.GetString(7685)), String())
                                                If descrParts.Count() > EmbeddedResources.ReadInt32(200224) Then
                                                    Errors(i) = StringTable.GetString(7688) & descrParts(EmbeddedResources.ReadInt32(200228)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200240))})(EmbeddedResources.ReadInt32(200244)) & StringTable.GetString(21602) & descrParts(EmbeddedResources.ReadInt32(200248)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200260))})(EmbeddedResources.ReadInt32(200264))
                                                Else
                                                    Errors(i) = StringTable.GetString(7730)
                                                End If
                                            End If
                                            errorLog = CStr(Errors(i))
                                        End If
                                    Else
                                        ' Later entries repeat the same per-entry handling, adding
                                        ' only the separator before the entry.
                                        If GreekErrors Then
                                            If CBool(CallByName(Errors(i), StringTable.GetString(7606), CallType.Method, StringTable.GetString(7627)) And CallByName(Errors(i), StringTable.GetString(7638), CallType.Method, StringTable.GetString(7655))) Then
                                                Dim descrParts As String() = CType(CallByName(Errors(i), StringTable.GetString(7674), CallType.Method, StringTable.GetString(7685)), String())
                                                If descrParts.Count() > EmbeddedResources.ReadInt32(200292) Then
                                                    Errors(i) = StringTable.GetString(22508) & descrParts(EmbeddedResources.ReadInt32(200296)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200308))})(EmbeddedResources.ReadInt32(200312)) & StringTable.GetString(21602) & descrParts(EmbeddedResources.ReadInt32(200316)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200328))})(EmbeddedResources.ReadInt32(200332))
                                                Else
                                                    Errors(i) = StringTable.GetString(22545)
                                                End If
                                            End If
                                            errorLog = errorLog & StringTable.GetString(7775) & probe.ToTextValueLegacy(CStr(Errors(i)))
                                        Else
                                            If CBool(CallByName(Errors(i), StringTable.GetString(7606), CallType.Method, StringTable.GetString(7627)) And CallByName(Errors(i), StringTable.GetString(7638), CallType.Method, StringTable.GetString(7655))) Then
                                                Dim descrParts As String() = CType(CallByName(Errors(i), StringTable.GetString(7674), CallType.Method, StringTable.GetString(7685)), String())
                                                If descrParts.Count() > EmbeddedResources.ReadInt32(200360) Then
                                                    Errors(i) = StringTable.GetString(7688) & descrParts(EmbeddedResources.ReadInt32(200364)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200376))})(EmbeddedResources.ReadInt32(200380)) & StringTable.GetString(21602) & descrParts(EmbeddedResources.ReadInt32(200384)).Split(New Char() {ChrW(EmbeddedResources.ReadInt32(200396))})(EmbeddedResources.ReadInt32(200400))
                                                Else
                                                    Errors(i) = StringTable.GetString(7730)
                                                End If
                                            End If
                                            errorLog = CStr(errorLog & StringTable.GetString(7775) & Errors(i))
                                        End If
                                    End If
                                Next

                                ' The log is placed after the prefix text 7780. With no entries
                                ' the result is that prefix alone.
                                If PostError = "" Then
                                    PostError = StringTable.GetString(7780) & errorLog
                                Else
                                    PostError = PostError & StringTable.GetString(7811) & errorLog
                                End If

                                ' When only the prefix remains, the stored response status is
                                ' appended, provided the list count passes the resource threshold.
                                ' For example, with no error entries and status "S", the result
                                ' becomes prefix followed by "S".
                                If PostError = StringTable.GetString(7780) Then
                                    If responseErrors.Count > EmbeddedResources.ReadInt32(200424) Then PostError = CStr(PostError & responseErrors(EmbeddedResources.ReadInt32(200428)))
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception in the try block, including one from PostCustomer or the
                        ' late-bound calls, is replaced by this single table text, and the
                        ' exception's details are dropped.
                        PostError = StringTable.GetString(34328)
                    End Try
                End If
            End If

            ' The early-exit paths (category code, separator text, the prefix match) all meet
            ' here, along with the posted-response messages.
            Return PostError
        End Function

#End Region


#End Region


    End Class
End Namespace
