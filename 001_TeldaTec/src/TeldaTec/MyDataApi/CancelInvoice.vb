' Cancels invoices by their mark through a remote web service and turns each reply into a result
' string or a dictionary of results. The constructor fills one ReportGateway context with the
' caller's ids, keys, credentials and three registry values decoded through a DataQueryService
' entry, and every other member reads from and writes to that context. The single-mark Cancel
' calls SendCancelRequest, which posts the request and hands the reply text or a mapped HTTP error
' to the context. Cancel then reads a status, a transaction id or a list of errors out of the
' stored text with ExtractTagValue and ParseErrorCodes. The list overload removes repeated and
' non-numeric marks and calls the single-mark Cancel once for each remaining mark.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports Singletons

Namespace TeldaTec.MyDataApi

    Public Class CancelInvoice

        ''' <summary>
        ''' Each CancelInvoice owns its own context, and nothing in this class resets it between
        ''' calls, so values written during one cancellation stay in it when the next call on the
        ''' same object begins.
        ''' </summary>
        Dim RequestContext As New ReportGateway()

        ''' <summary>
        ''' Initialize runs before any setter, so every value that follows is written into a freshly
        ''' initialized context.
        ''' </summary>
        Sub New(AADEUserID As String, OcpApimSubscriptionKey As String, ExecuteEntityVatNumber As String, User As String, Key As String, Test_env As Boolean)
            ' The culture is set on the current thread, not only on this object, so number and
            ' date conversions in any later code on that thread also use en-US.
            Dim TmpCultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
            System.Threading.Thread.CurrentThread.CurrentCulture = TmpCultureInfo

            Me.RequestContext.Initialize()
            Me.RequestContext.SetName(ExecuteEntityVatNumber)
            Me.RequestContext.SetHeader(AADEUserID)
            Me.RequestContext.SetFooter(OcpApimSubscriptionKey)
            Dim InitVars As DataQueryService
            ' The entry from CreateEntry supplies both the credential check and the decoding
            ' below; the check result is stored as text with SetPath, and Cancel and
            ' SendCancelRequest test GetPathValue before sending anything.
            InitVars = Me.RequestContext.CreateEntry()
            Me.RequestContext.SetPath(CStr(InitVars.ValidateCredentials(User, Key)))
            Me.RequestContext.SetDescription(User)
            Me.RequestContext.SetSource(Key)
            ' Three values are read with Registry.GetValue and passed to DecodeValue with indexes
            ' 0, 1 and 2; the results go to target, query and format in that order.
            Dim xmlDoc As String = CStr(My.Computer.Registry.GetValue("", "", ""))
            Dim xmlDocResp As String = CStr(My.Computer.Registry.GetValue("", "", ""))
            Dim xmlDocGenericErr As String = CStr(My.Computer.Registry.GetValue("", "", ""))
            Me.RequestContext.SetTarget(InitVars.DecodeValue(0, xmlDoc))
            Me.RequestContext.SetQuery(InitVars.DecodeValue(1, xmlDocResp))
            Me.RequestContext.SetFormat(InitVars.DecodeValue(2, xmlDocGenericErr))
            ' IsSuccess is read through the DataQueryService type, so it comes from state outside
            ' this instance; when it is set the title is stored as the text of True, otherwise as
            ' the text of the caller's Test_env.
            If DataQueryService.IsSuccess Then
                Me.RequestContext.SetTitle(CStr(True))
            Else
                Me.RequestContext.SetTitle(CStr(Test_env))
            End If

            'Προσθήκη για AADE DEV και TEST (20210409)
            If User = "testuser01" And Key = "" Then
                ' For the matching test user, the values set above are overwritten: target is
                ' replaced, query and format both receive the token from BuildCredentialToken, and
                ' the title follows Test_env even when IsSuccess was set.
                Me.RequestContext.SetDescription(User)
                Me.RequestContext.SetSource(Key)
                Me.RequestContext.SetTarget("")
                Me.RequestContext.SetQuery(InitVars.BuildCredentialToken(User, Key))
                Me.RequestContext.SetFormat(InitVars.BuildCredentialToken(User, Key))
                Me.RequestContext.SetTitle(CStr(Test_env))
            End If
        End Sub

        ''' <summary>
        ''' Only the name is replaced; credentials, keys and the other context values stay as the
        ''' constructor left them, so one object can be reused for another entity number.
        ''' </summary>
        Friend Sub SetVatNumber(EntityVatNumberTmp As String)
            Me.RequestContext.SetName(EntityVatNumberTmp)
        End Sub


        ''' <summary>
        ''' Nothing is returned; a reply body goes to the context through SetCaption and a failure
        ''' through SetSeparator, and the caller reads the outcome back through the context getters.
        ''' </summary>
        Private Sub SendCancelRequest(AADEUserID As String, OcpApimSubscriptionKey As String, markToCancel As String, IsTest As Boolean, Optional GreekErrors As Boolean = False)
            ' GetPathValue comes back as Object, so the comparison with a string is late-bound at
            ' run time.
            Dim InitState As Object = Me.RequestContext.GetPathValue()
            If InitState = "" Then
                Me.RequestContext.SetSeparator("")
            Else
                Dim EAADEParameters As DataQueryService = Me.RequestContext.CreateEntry()
                ' CategoryCode is shared on DataQueryService; when its prefix test passes, the
                ' code itself is stored as the separator and no request is built.
                If DataQueryService.CategoryCode.StartsWith("") Then
                    Me.RequestContext.SetSeparator(DataQueryService.CategoryCode)
                Else
                    Dim postData As String = ""
                    ' ParseQueryString(String.Empty) yields a collection whose ToString writes
                    ' URL-encoded pairs joined by ampersands, so mark 400001 plus a note of GR
                    ' becomes mark=400001&Country=GR.
                    Dim reqHeaders As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(String.Empty)
                    reqHeaders.Add("mark", markToCancel)
                    ' Country is added only when the context holds a default note, so the query
                    ' carries either one or two parameters.
                    If Me.RequestContext.GetDefaultNote() <> "" Then
                        reqHeaders.Add("Country", CStr(Me.RequestContext.GetDefaultNote()))
                    End If
                    Dim SrvEntUrl As String = ""
                    ' IsTest chooses which base is put in front of the encoded query; both
                    ' branches append the same parameters.
                    If IsTest Then
                        SrvEntUrl = "" & reqHeaders.ToString()
                    Else
                        SrvEntUrl = "" & reqHeaders.ToString()
                    End If

                    ' SecurityProtocol is a process-wide setting, so this also governs every later
                    ' HttpWebRequest in the process.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim request As HttpWebRequest = HttpWebRequest.Create(SrvEntUrl)
                    ' The user id and the subscription key travel as request headers, not in the
                    ' query string.
                    request.Headers.Add("", AADEUserID)
                    request.Headers.Add("", OcpApimSubscriptionKey)
                    Dim headersText As String = request.Headers.ToString()

                    ' Execute web request
                    Try
                        request.ContentType = ""
                        request.Accept = ""
                        request.Method = ""
                        ' ContentLength is set from the UTF-8 byte count before the request stream
                        ' is opened, because HttpWebRequest requires the length to be fixed before
                        ' the body is written.
                        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(postData)
                        request.ContentLength = byteArray.Length
                        Dim dataStream As Stream = request.GetRequestStream()
                        dataStream.Write(byteArray, 0, byteArray.Length)
                        dataStream.Close()

                        ' GetResponse throws a WebException for a non-success status code, which
                        ' sends control to the Catch below instead of the reading steps.
                        Dim response As WebResponse = request.GetResponse()
                        Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
                        ' The raw body is stored first; it is then read back through
                        ' GetDefaultValue, passed through Replace and stored again as the caption.
                        Me.RequestContext.SetCaption(sr.ReadToEnd())
                        sr.Close()
                        response.Close()
                        Me.RequestContext.SetCaption(Replace(CStr(Me.RequestContext.GetDefaultValue()), "", ""))
                        Dim ResMsg As String = CStr(Me.RequestContext.GetDefaultValue())
                        Me.RequestContext.SetCaption(ResMsg)
                    Catch ex As WebException
                        ' A status is recognised only by the exact English text of the
                        ' WebException message; any other text, including other status codes, goes
                        ' to the final Else unchanged. GreekErrors picks between two texts, the
                        ' English one being a small JSON object such as {"Message":"Bad Request
                        ' (400)"}. Only WebException is caught here, so other exceptions reach the
                        ' catch-all in Cancel.
                        If ex.Message.Contains("The remote server returned an error: (400) Bad Request.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Bad Request (400)""}")
                            End If
                        ElseIf ex.Message.Contains("The remote server returned an error: (401) Unauthorized.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Unauthorized (401)""}")
                            End If
                        ElseIf ex.Message.Contains("The remote server returned an error: (403) Forbidden.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Access Forbidden (403)""}")
                            End If
                        ElseIf ex.Message.Contains("The remote server returned an error: (404) Not Found.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Service Not Found (404)""}")
                            End If
                        ElseIf ex.Message.Contains("The remote server returned an error: (405) Method Not Allowed.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Method Not Allowed (405)""}")
                            End If
                        ElseIf ex.Message.Contains("The remote server returned an error: (406) Not Acceptable.") Then
                            If GreekErrors Then
                                Me.RequestContext.SetSeparator("")
                            Else
                                Me.RequestContext.SetSeparator("{""Message"":""Not Acceptable (406)""}")
                            End If
                        Else
                            Me.RequestContext.SetSeparator(ex.Message)
                        End If
                    End Try
                End If
            End If
        End Sub


        ''' <summary>
        ''' The default value is passed through three Replace calls in turn and the result is
        ''' returned; the context itself is not changed.
        ''' </summary>
        Friend Function BuildRequestStamp() As String
            Dim ResultMsg As String = Replace(Replace(CStr(Me.RequestContext.GetDefaultValue()), "", ""), "", "")
            ResultMsg = Replace(ResultMsg, "", "")
            Return ResultMsg
        End Function


        ''' <summary>
        ''' Reads every error value from the stored reply, then appends at most one entry for a
        ''' recognised HTTP error message. For example, a reply holding two error values followed by
        ''' the 401 message yields three entries, the last being {"Message":"Unauthorized (401)"}.
        ''' </summary>
        Friend Function ParseErrorCodes(GreekErrors As Boolean) As System.Collections.ArrayList
            'GET MULTIPLE INVOICE ERRORS FROM ONE NODE
            Dim XmlErrors As String = CStr(Me.RequestContext.GetDefaultValue())
            Dim tmpErrors As New System.Collections.ArrayList()
            While True
                Dim ErrStr As String = ""
                ' ExtractTagValue finds only the first match, so each pass removes the matched
                ' text from the working copy before the next search; Replace removes every
                ' occurrence, so a repeated identical error is listed once.
                ErrStr = ExtractTagValue(XmlErrors, "")
                XmlErrors = Replace(XmlErrors, "" & ErrStr & "", "")
                ' The loop stops at the first empty value, so an error element with no content
                ' ends the scan even if more follow it.
                If ErrStr <> "" Then
                    tmpErrors.Add(ErrStr)
                Else
                    Exit While
                End If
            End While

            If XmlErrors.Contains("The remote server returned an error: (400) Bad Request.") Or XmlErrors.Contains("The remote server returned an error: (401) Unauthorized.") Or XmlErrors.Contains("The remote server returned an error: (403) Forbidden.") Or XmlErrors.Contains("The remote server returned an error: (404) Not Found.") Or XmlErrors.Contains("The remote server returned an error: (405) Method Not Allowed.") Or XmlErrors.Contains("") Or XmlErrors.Contains("") Or XmlErrors.Contains("") Or XmlErrors.Contains("The remote server returned an error: (406) Not Acceptable.") Then
                ' Branches are tried in If/ElseIf order and only the first message found adds an
                ' entry, so a reply containing both the 400 and the 401 texts reports only 400.
                If XmlErrors.Contains("The remote server returned an error: (400) Bad Request.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Bad Request (400)""}")
                    End If
                ElseIf XmlErrors.Contains("The remote server returned an error: (401) Unauthorized.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Unauthorized (401)""}")
                    End If
                ElseIf XmlErrors.Contains("The remote server returned an error: (403) Forbidden.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Access Forbidden (403)""}")
                    End If
                ElseIf XmlErrors.Contains("The remote server returned an error: (404) Not Found.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Service Not Found (404)""}")
                    End If
                ElseIf XmlErrors.Contains("The remote server returned an error: (405) Method Not Allowed.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Method Not Allowed (405)""}")
                    End If
                ElseIf XmlErrors.Contains("") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("")
                    End If
                ElseIf XmlErrors.Contains("") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("")
                    End If
                ElseIf XmlErrors.Contains("The remote server returned an error: (406) Not Acceptable.") Then
                    If GreekErrors Then
                        tmpErrors.Add("")
                    Else
                        tmpErrors.Add("{""Message"":""Not Acceptable (406)""}")
                    End If
                Else
                    ' When the outer test passed but no specific branch matched, the whole
                    ' remaining text is added as one entry.
                    tmpErrors.Add(XmlErrors)
                End If
            End If

            Return tmpErrors
        End Function


        ''' <summary>
        ''' Returns the value of one tag from the stored reply, or the value ExtractTagValue gives
        ''' when that tag is absent.
        ''' </summary>
        Friend Function GetDocumentId() As String
            Dim ResultMsg As String = ""
            ResultMsg = ExtractTagValue(CStr(Me.RequestContext.GetDefaultValue()), "")
            Return ResultMsg
        End Function


        ''' <summary>
        ''' Uses the first occurrence of the opening text and of the closing text. Mid is 1-based,
        ''' hence the +1: with an opening text of 3 characters at index 2 and the closing text at
        ''' index 8, Mid starts at position 6 and takes 8 - 2 - 3 = 3 characters, exactly those
        ''' between the two. If the closing text comes first, the length is negative and Mid raises
        ''' an ArgumentException to the caller.
        ''' </summary>
        Friend Function ExtractTagValue(xmlText As String, tagName As String) As String
            Dim source As String = xmlText
            Dim openTag As String = "" & tagName & ""
            Dim closeTag As String = "" & tagName & ""
            Dim openPos As Integer = source.IndexOf(openTag)
            Dim closePos As Integer = source.IndexOf(closeTag)
            If openPos > -1 AndAlso closePos > -1 Then
                Dim tagValue As String = Mid(source, openPos + openTag.Length + 1, closePos - openPos - openTag.Length)
                ' The extracted value is then passed through a case-insensitive Regex.Replace
                ' before it is returned.
                tagValue = Regex.Replace(tagValue, "", "", RegexOptions.IgnoreCase)
                Return tagValue
            Else
                Return ""
            End If
        End Function


        ''' <summary>
        ''' Same extraction as GetDocumentId, against the same stored reply, for the transaction
        ''' tag.
        ''' </summary>
        Friend Function GetTransactionId() As String
            Dim ResultMsg As String = ""
            ResultMsg = ExtractTagValue(CStr(Me.RequestContext.GetDefaultValue()), "")
            Return ResultMsg
        End Function


        ''' <summary>
        ''' Cancel compares this value to decide between reporting the transaction id and collecting
        ''' errors.
        ''' </summary>
        Friend Function GetDocumentStatus() As String
            Dim ResultMsg As String = ""
            ResultMsg = ExtractTagValue(CStr(Me.RequestContext.GetDefaultValue()), "")
            Return ResultMsg
        End Function


        ''' <summary>
        ''' Sends one cancellation and returns a single string: the precheck result, the transaction
        ''' id on success, or the joined error texts.
        ''' </summary>
        Public Function Cancel(MarkToCancel As String, Optional GreekErrors As Boolean = False) As String
            Dim ResultedMsg As String = ""
            ' Runs the same precheck as SendCancelRequest; here the stored code is also returned
            ' to the caller.
            Dim InitState As Object = Me.RequestContext.GetPathValue()
            If InitState = "" Then
                Me.RequestContext.SetSeparator("")
                ResultedMsg = ""
            Else
                Dim EAADEParameters As DataQueryService = Me.RequestContext.CreateEntry()
                If DataQueryService.CategoryCode.StartsWith("") Then
                    Me.RequestContext.SetSeparator(DataQueryService.CategoryCode)
                    ResultedMsg = DataQueryService.CategoryCode
                Else
                    ' The builder is used only to convert error texts through ToTextValue when
                    ' GreekErrors is set.
                    Dim objGreekRegErrFormat As ConnectionProbe = Me.RequestContext.CreateBuilder()
                    Try
                        ' When this check fails nothing is sent and ResultedMsg is returned with
                        ' its initial value.
                        If Me.RequestContext.GetPathValue() = True Then
                            ' All request arguments come from context getters filled by the
                            ' constructor, and the test flag is the label converted with CBool.
                            SendCancelRequest(CStr(Me.RequestContext.GetDefaultKey()), CStr(Me.RequestContext.GetDefaultName()), MarkToCancel, CBool(Me.RequestContext.GetDefaultLabel()), GreekErrors)
                            ' The status is read from the reply that SendCancelRequest stored; one
                            ' status value leads to the transaction id, any other to error
                            ' collection.
                            If GetDocumentStatus() = "" Then
                                If ResultedMsg = "" Then
                                    ResultedMsg = "" & GetTransactionId()
                                Else
                                    ResultedMsg = ResultedMsg & "" & GetTransactionId()
                                End If
                            Else
                                Dim XMLErr As System.Collections.ArrayList = New System.Collections.ArrayList()
                                XMLErr.Clear()
                                XMLErr.Add(GetDocumentStatus())
                                Dim LastPostResultFromPrepareMoreErrorsList As System.Collections.ArrayList = New System.Collections.ArrayList()
                                LastPostResultFromPrepareMoreErrorsList.Clear()
                                ' The list from ParseErrorCodes replaces the empty list created
                                ' just above.
                                LastPostResultFromPrepareMoreErrorsList = ParseErrorCodes(GreekErrors)
                                Dim LastPostResultFromPrepareMoreErrors As String = ""

                                ' The first error sets the joined string and each later one is
                                ' appended after a separator. An entry that passes either
                                ' late-bound CallByName string test is split, and only the first
                                ' line (up to ControlChars.Lf) of the first two pieces is kept, so
                                ' a multi-line message shrinks to two short lines; an entry that
                                ' yields one piece is replaced outright.
                                For tmpInd As Integer = 0 To LastPostResultFromPrepareMoreErrorsList.Count - 1
                                    If LastPostResultFromPrepareMoreErrors = "" Then
                                        If CallByName(LastPostResultFromPrepareMoreErrorsList(tmpInd), "", CallType.Method, "") Or CallByName(LastPostResultFromPrepareMoreErrorsList(tmpInd), "", CallType.Method, "") Then
                                            Dim parts As String() = LastPostResultFromPrepareMoreErrorsList(tmpInd).Split("")
                                            If parts.Count() > 1 Then
                                                LastPostResultFromPrepareMoreErrorsList(tmpInd) = "" & parts(0).Split(ControlChars.Lf)(0) & "" & parts(1).Split(ControlChars.Lf)(0)
                                            Else
                                                LastPostResultFromPrepareMoreErrorsList(tmpInd) = ""
                                            End If
                                        End If
                                        ' With GreekErrors set, each entry is converted through
                                        ' ToTextValue before joining; otherwise it is used as text
                                        ' unchanged.
                                        If GreekErrors Then
                                            LastPostResultFromPrepareMoreErrors = objGreekRegErrFormat.ToTextValue(CStr(LastPostResultFromPrepareMoreErrorsList(tmpInd)))
                                        Else
                                            LastPostResultFromPrepareMoreErrors = CStr(LastPostResultFromPrepareMoreErrorsList(tmpInd))
                                        End If
                                    Else
                                        If CallByName(LastPostResultFromPrepareMoreErrorsList(tmpInd), "", CallType.Method, "") Or CallByName(LastPostResultFromPrepareMoreErrorsList(tmpInd), "", CallType.Method, "") Then
                                            Dim parts As String() = LastPostResultFromPrepareMoreErrorsList(tmpInd).Split("")
                                            If parts.Count() > 1 Then
                                                LastPostResultFromPrepareMoreErrorsList(tmpInd) = "" & parts(0).Split(ControlChars.Lf)(0) & "" & parts(1).Split(ControlChars.Lf)(0)
                                            Else
                                                LastPostResultFromPrepareMoreErrorsList(tmpInd) = ""
                                            End If
                                        End If
                                        If GreekErrors Then
                                            LastPostResultFromPrepareMoreErrors = LastPostResultFromPrepareMoreErrors & "" & objGreekRegErrFormat.ToTextValue(CStr(LastPostResultFromPrepareMoreErrorsList(tmpInd)))
                                        Else
                                            LastPostResultFromPrepareMoreErrors = LastPostResultFromPrepareMoreErrors & "" & LastPostResultFromPrepareMoreErrorsList(tmpInd)
                                        End If
                                    End If
                                Next

                                ' The joined error text is attached to ResultedMsg, with a prefix
                                ' when it is still in its initial state and a separator otherwise.
                                If ResultedMsg = "" Then
                                    ResultedMsg = "" & LastPostResultFromPrepareMoreErrors
                                Else
                                    ResultedMsg = ResultedMsg & "" & LastPostResultFromPrepareMoreErrors
                                End If
                                If ResultedMsg = "" Then
                                    If GreekErrors = True Then
                                        ResultedMsg = ResultedMsg & ""
                                    Else
                                        ResultedMsg = ResultedMsg & ""
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception in the block, including non-web errors from
                        ' SendCancelRequest or an ArgumentException from ExtractTagValue, is
                        ' replaced by this return value, so the caller never receives an exception
                        ' from here.
                        ResultedMsg = ""
                    End Try
                End If
            End If
            Return ResultedMsg
        End Function


        ''' <summary>
        ''' The first pass adds a key for each distinct numeric mark; non-numeric marks are skipped
        ''' and never appear in the result. For ["100", "abc", "100", "200"] the keys are "100" and
        ''' "200", each first holding an empty string.
        ''' </summary>
        Public Function Cancel(ByVal MarksToCancel As List(Of String), Optional GreekErrors As Boolean = False) As Dictionary(Of String, Object)
            Dim InvoicesWithAFMErrors As New Dictionary(Of String, Object)
            InvoicesWithAFMErrors.Clear()
            For TmpInd = 0 To MarksToCancel.Count - 1
                If IsNumeric(MarksToCancel(TmpInd)) Then
                    If InvoicesWithAFMErrors.ContainsKey(MarksToCancel(TmpInd)) = False Then
                        InvoicesWithAFMErrors.Add(MarksToCancel(TmpInd), "")
                    End If
                End If
            Next
            ' The second pass sends each numeric mark once, at its first entry, so a repeated mark
            ' is not cancelled again.
            For TmpInd = 0 To MarksToCancel.Count - 1
                If IsNumeric(MarksToCancel(TmpInd)) AndAlso MarksToCancel.IndexOf(MarksToCancel(TmpInd)) = TmpInd Then
                    ' The result of the single-mark Cancel replaces that key's initial empty
                    ' value, so every returned key holds its own success or error text.
                    Dim CancelMarkNum As String = Cancel(MarksToCancel(TmpInd), GreekErrors)

                    If InvoicesWithAFMErrors.ContainsKey(MarksToCancel(TmpInd)) Then
                        InvoicesWithAFMErrors.Item(MarksToCancel(TmpInd)) = CancelMarkNum
                    End If
                End If
            Next
            Return InvoicesWithAFMErrors
        End Function

    End Class
End Namespace
