' Sends an authenticated HTTP request for a user and records the outcome in the shared
' _dataSource. SendRequest first checks the path value and the shared
' DataQueryService.CategoryCode, and either check can end the call early by setting a separator.
' Otherwise it builds a query string from the user id and an optional default note, then posts
' with username and apikey headers and stores the response as the caption. On a WebException it
' stores the message and picks a separator by matching the message text, with isecb choosing
' between paired values.
Option Compare Text

Imports System.Web
Imports System.Net
Imports System.IO
Imports System.Text
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
    Partial Public Class DigitalCustomers

        ''' <summary>
        ''' Both early exits return an empty string; only the request branch reads GetDefaultValue
        ''' into the result, whether the request succeeded or a WebException was caught.
        ''' </summary>
        Private Function SendRequest(
                                     ByVal username As String,
                                     ByVal apikey As String,
                                     ByVal userid As Long,
                                     ByVal foldercustpath As Boolean,
                                     Optional ByVal isecb As Boolean = False
                                     ) As String
            Dim results As String = ""

            Dim clientid As Object = _dataSource.GetPathValue()

            ' Under Option Compare Text this comparison and the category and note checks ignore
            ' case; when the path value differs, only the separator is set and no request is made.
            If clientid <> StringTable.GetString(941) Then
                _dataSource.SetSeparator(StringTable.GetString(944))
            Else

                Dim docsub As DataQueryService = _dataSource.CreateEntry()
                ' CategoryCode is read through the type, so this is a shared value rather than one
                ' taken from docsub.
                If DataQueryService.CategoryCode = StringTable.GetString(983) Then
                    _dataSource.SetSeparator(DataQueryService.CategoryCode)
                Else
                    Dim args As String = ""

                    ' Parsing an empty string gives an empty collection whose ToString URL-encodes
                    ' the added pairs, for example one pair as name=value and two joined by an
                    ' ampersand.
                    Dim qs = HttpUtility.ParseQueryString(String.Empty)
                    qs.Add(StringTable.GetString(229530), CStr(userid))

                    ' The note is added only when non-empty, so the query carries one or two
                    ' parameters.
                    If _dataSource.GetDefaultNote() <> "" Then
                        qs.Add(StringTable.GetString(1031), CStr(_dataSource.GetDefaultNote()))
                    End If

                    Dim myUri As String = ""

                    ' Both base addresses take the same query string appended directly.
                    If foldercustpath = True Then
                        myUri = StringTable.GetString(229541) & qs.ToString()
                    Else
                        myUri = StringTable.GetString(229634) & qs.ToString()
                    End If
                    ' SecurityProtocol is process-wide, so this setting also governs later
                    ' connections made anywhere in the application domain.
                    ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(202080), SecurityProtocolType)
                    Dim myReq As HttpWebRequest = WebRequest.Create(myUri)
                    myReq.Headers.Add(StringTable.GetString(1508), username)
                    myReq.Headers.Add(StringTable.GetString(1533), apikey)

                    Try
                        myReq.ContentType = StringTable.GetString(1584)
                        myReq.Accept = StringTable.GetString(1584)
                        myReq.Method = StringTable.GetString(1637)
                        ' args stays empty, so the body is zero bytes and ContentLength is 0; the
                        ' headers and query string carry all the data.
                        Dim requestBytes As Byte() = Encoding.UTF8.GetBytes(args)
                        myReq.ContentLength = requestBytes.Length
                        Dim objStream As Stream = myReq.GetRequestStream()
                        objStream.Write(requestBytes, EmbeddedResources.ReadInt32(202084), requestBytes.Length)

                        objStream.Close()
                        ' GetResponse throws WebException for connection failures and non-success
                        ' status codes, which sends those cases to the Catch block; other
                        ' exception types reach the caller.
                        Dim myResp As WebResponse = myReq.GetResponse()

                        Dim sr = New StreamReader(myResp.GetResponseStream())

                        ' The raw body is stored first; the next step reads GetDefaultValue,
                        ' removes a fixed substring using start, count and comparison settings
                        ' from embedded resources, and stores that as the caption.
                        _dataSource.SetCaption(sr.ReadToEnd())
                        sr.Close()
                        myResp.Close()

                        _dataSource.SetCaption(Replace(CStr(_dataSource.GetDefaultValue()), StringTable.GetString(1646), "", EmbeddedResources.ReadInt32(202088), EmbeddedResources.ReadInt32(202092), CType(EmbeddedResources.ReadInt32(202096), CompareMethod)))

                        Dim responseString As String = CStr(_dataSource.GetDefaultValue())

                        _dataSource.SetCaption(responseString)

                    Catch ex As WebException

                        ' The caption keeps the failure text even when a separator is mapped
                        ' below.
                        _dataSource.SetCaption(StringTable.GetString(35320) & ex.Message)

                        ' Tests run in order and the first match wins; Contains is ordinal and
                        ' unaffected by Option Compare Text, so matching is case-sensitive.
                        If ex.Message.Contains(StringTable.GetString(1649)) Then
                            ' True picks the first separator of each pair; false, the default,
                            ' picks the second.
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(1660))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(1950))
                            End If
                        ElseIf ex.Message.Contains(StringTable.GetString(2138)) Then
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(2149))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(2439))
                            End If
                        ElseIf ex.Message.Contains(StringTable.GetString(2627)) Then
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(2638))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(2928))
                            End If
                        ElseIf ex.Message.Contains(StringTable.GetString(3116)) Then
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(3127))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(3417))
                            End If
                        ElseIf ex.Message.Contains(StringTable.GetString(3605)) Then
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(3616))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(3906))
                            End If
                        ElseIf ex.Message.Contains(StringTable.GetString(4094)) Then
                            If isecb = True Then
                                _dataSource.SetSeparator(StringTable.GetString(4105))
                            Else
                                _dataSource.SetSeparator(StringTable.GetString(4433))
                            End If

                        Else
                            ' A message matching none of the known substrings becomes the
                            ' separator verbatim.
                            _dataSource.SetSeparator(ex.Message)
                        End If

                    End Try

                    results = CStr(_dataSource.GetDefaultValue())

                End If

            End If
            Return results
        End Function

    End Class
End Namespace
