' Sends a customer record as an XML HTTP POST to a remote communication system and turns the
' outcome into a string for the caller. PostCustomer and PostUpCustomer take the same steps and
' differ only in how the XML body is produced and which pair of test and production URLs they use.
' Both first consult the shared _dataSource and skip the request when it reports a blocking
' condition. Otherwise they send the body with the sender and receiver identifiers as headers. The
' reply, or a mapped error message, is written back into _dataSource, and the returned value is
' then read from it through GetDefaultValue.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.XPath
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    ''' <summary>
    ''' Returns an empty string when either early check stops the call; otherwise it returns
    ''' whatever _dataSource.GetDefaultValue yields after the reply or error has been stored.
    ''' isFallBack only changes which message is chosen for the six recognised WebException
    ''' messages, and the request is the same either way.
    ''' </summary>
    Private Function PostCustomer(ByVal SenderDigitalID As String,
                              ByVal ReceiverDigitalID As String,
                              ByVal thisCustomer As Customer,
                              ByVal isProduction As Boolean,
                              Optional ByVal isFallBack As Boolean = False) As String
        ''REQ - Section - 1
        Dim ServiceResponse As String = ""
        ''REQ - Section - 2
        Dim CheckAuthorizationCount = _dataSource.GetPathValue()
        ' Any non-empty path value blocks the post: WebService_Error is set as the separator,
        ' ServiceResponse stays empty, and nothing is sent.
        If (CheckAuthorizationCount <> "") Then
            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.WebService_Error)
        Else
            ''REQ - Section - 3
            Dim ErrorResponse As Singletons.DataQueryService = _dataSource.CreateEntry()
            ' CreateEntry is called first. The check then compares the type's shared CategoryCode
            ' with MinusOne, and on a match that code itself is passed to SetSeparator and no
            ' request is made.
            If String.Equals(Singletons.DataQueryService.CategoryCode, TeldaTec.DigitalCustomerBase.Resources.Communication.MinusOne) Then
                _dataSource.SetSeparator(Singletons.DataQueryService.CategoryCode)
            Else
                ''REQ - Section - 4
                ''REQ S1 - Communication System URL
                Dim CURL = ""
                ' False selects the test endpoint and True the real one; no other endpoint is
                ' reachable from this method.
                If isProduction = False Then
                    CURL = TeldaTec.DigitalCustomerBase.Resources.Communication.CommunicationSystemTestURL
                Else
                    CURL = TeldaTec.DigitalCustomerBase.Resources.Communication.CommunicationSystemRealURL
                End If
                ' Despite the variable name, WSURL holds the request body, not a URL, and
                ' BuildCustomerRecord must return well-formed XML text because it is parsed a few
                ' lines below.
                Dim WSURL = BuildCustomerRecord(thisCustomer)
                ' Assigning SecurityProtocol changes the setting for the whole process, so every
                ' later connection made through ServicePointManager also uses only TLS 1.2. It is
                ' set before the request is created so that this connection picks it up.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Dim request As HttpWebRequest = CType(WebRequest.Create(CURL), HttpWebRequest)
                ' The sender and receiver IDs travel as custom headers, and Headers.Add throws if
                ' an ID contains characters that are not allowed in a header value.
                request.Headers.Add(TeldaTec.DigitalCustomerBase.Resources.Communication.ClientIdentifier, SenderDigitalID)
                request.Headers.Add(TeldaTec.DigitalCustomerBase.Resources.Communication.ServerIdentifier, ReceiverDigitalID)
                ' Parsing and re-serialising normalises the body, since ToString emits indented
                ' XML without any XML declaration. This happens outside the Try, so malformed XML
                ' raises XmlException to the caller instead of going through the error mapping
                ' below.
                Dim XDocRequest As XDocument = XDocument.Parse(WSURL)
                WSURL = XDocRequest.ToString
                ' The exact text that will be posted is handed to _dataSource before sending, so
                ' it is recorded even if the send then fails.
                _dataSource.SetMessage(WSURL)
                ''REQ - Section - 5
                Try
                    request.Accept = TeldaTec.DigitalCustomerBase.Resources.Communication.ApplicationXML
                    ''REQ S4  - ContentType 
                    request.ContentType = TeldaTec.DigitalCustomerBase.Resources.Communication.ApplicationXML
                    request.Method = TeldaTec.DigitalCustomerBase.Resources.Communication.HttpMethodPost
                    ''REQ S5 - Set Message as Byte-
                    Dim stUTF8_8 As Byte() = UTF8Encoding.UTF8.GetBytes(WSURL)
                    ''REQ S6 - Pass the ByteArray & the length of the Byte Array.
                    request.ContentLength = stUTF8_8.Length
                    ' ContentLength is the UTF-8 byte count, not the character count: a
                    ' 10-character body containing one two-byte character such as é declares 11.
                    ' HttpWebRequest rejects changes to it, to Method and to the headers once the
                    ' request stream is open, which is why all of them are set first.
                    Dim dataStream As Stream = request.GetRequestStream()
                    dataStream.Write(stUTF8_8, 0, stUTF8_8.Length)
                    ' Closing the stream completes the body. GetResponse below then waits for the
                    ' reply and throws WebException both for transport failures and for
                    ' non-success HTTP status codes.
                    dataStream.Close()
                    ''REQ S7 - Get Response--
                    ''--Resp S1 - Get Web Response--
                    Dim respGet As WebResponse = request.GetResponse()
                    ''--Resp S2 - Stream Reader--
                    Dim stIn As StreamReader = New StreamReader(respGet.GetResponseStream())
                    ''REQ S11 - Go to Respond function with the responded raw string.
                    _dataSource.SetCaption(stIn.ReadToEnd)
                    stIn.Close()
                    respGet.Close()
                    ' Replace with start 1, count -1 and binary comparison removes every
                    ' occurrence of ResponseMarker, matching case exactly. For example, a reply
                    ' holding the marker twice comes back with both removed and all other text
                    ' unchanged. The stripped text is whatever GetDefaultValue returns right after
                    ' the raw body was set as the caption.
                    _dataSource.SetCaption(Replace(CStr(_dataSource.GetDefaultValue()), TeldaTec.DigitalCustomerBase.Resources.Communication.ResponseMarker, "", 1, -1, CompareMethod.Binary))
                    Dim FinalResponse As String = CStr(_dataSource.GetDefaultValue())
                    _dataSource.SetCaption(FinalResponse)
                Catch ex As WebException
                    ' Only WebException is handled here, and exceptions of any other type leave
                    ' the method. The caption gets ServiceException followed by the raw message,
                    ' so the original text is kept whichever separator is chosen below.
                    _dataSource.SetCaption(TeldaTec.DigitalCustomerBase.Resources.Communication.ServiceException & ex.Message)
                    ' String.Equals on two strings is an exact, case-sensitive ordinal comparison,
                    ' so any difference in wording falls through to the final Else.
                    If String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Access_To_System_Denied) Then
                        ' Each recognised message has two outcomes: isFallBack True picks the
                        ' FallBack_ variant, and False picks the ordinary message.
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Access_To_System_Denied)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.No_Response_From_Server)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Bad_Certificater_Authority) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Bad_Certificater_Authority)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.CertificateError)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Revocation) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Revocation)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Invalid)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Self_Signed) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Self_Signed)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Self_Signed)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Could_Not_Establish_Trust) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Could_Not_Establish_Trust)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Trust_Fail)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Untrusted_Pub_CA) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Untrusted_Pub_CA)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Untrusted_Public_Cert)
                        End If
                    Else
                        ' An unrecognised message is stored as it is, so the separator then
                        ' carries the framework's own text.
                        _dataSource.SetSeparator(ex.Message)
                    End If
                End Try
                ''REQ - Section - 9
                ServiceResponse = CStr(_dataSource.GetDefaultValue())
            End If
        End If
        ' On the request path, ServiceResponse is read from GetDefaultValue after the Try, so
        ' success and a handled failure both return through the same call.
        Return ServiceResponse
    End Function

    ''' <summary>
    ''' This mirrors PostCustomer but posts SerializeCustomer output to the Up URLs. Any change
    ''' to one method's flow or error mapping must be made in both.
    ''' </summary>
    Private Function PostUpCustomer(ByVal SenderDigitalID As String,
                                ByVal ReceiverDigitalID As String,
                                ByVal thisCustomer As UpCustomer,
                                ByVal isProduction As Boolean,
                                Optional ByVal isFallBack As Boolean = False) As String
        ''REQ - Section - 1
        Dim ServiceResponse As String = ""
        ''REQ - Section - 2
        Dim CheckAuthorizationCount = _dataSource.GetPathValue()
        ' This is the same gate as in PostCustomer: a non-empty path value means no request is
        ' sent and the method returns an empty string.
        If (CheckAuthorizationCount <> "") Then
            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.WebService_Error)
        Else
            ''REQ - Section - 3
            Dim ErrorResponse As Singletons.DataQueryService = _dataSource.CreateEntry()
            If String.Equals(Singletons.DataQueryService.CategoryCode, TeldaTec.DigitalCustomerBase.Resources.Communication.MinusOne) Then
                _dataSource.SetSeparator(Singletons.DataQueryService.CategoryCode)
            Else
                ''REQ - Section - 4
                ''REQ S1 - Communication System URL
                Dim CURL = ""
                ' Only the Up test and real URLs are used here, so an UpCustomer never reaches the
                ' endpoints that PostCustomer posts to.
                If isProduction = False Then
                    CURL = TeldaTec.DigitalCustomerBase.Resources.Communication.UpCommunicationSystemTestURL
                Else
                    CURL = TeldaTec.DigitalCustomerBase.Resources.Communication.UpCommunicationSystemRealURL
                End If
                ' SerializeCustomer produces the body. Its result must be well-formed XML because
                ' XDocument.Parse runs on it outside the Try, and a parse failure reaches the
                ' caller as XmlException.
                Dim WSURL = SerializeCustomer(thisCustomer)
                ' This assignment is process-wide too, so calling either method sets the protocol
                ' for all other connections in the application.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Dim request As HttpWebRequest = CType(WebRequest.Create(CURL), HttpWebRequest)
                request.Headers.Add(TeldaTec.DigitalCustomerBase.Resources.Communication.ClientIdentifier, SenderDigitalID)
                request.Headers.Add(TeldaTec.DigitalCustomerBase.Resources.Communication.ServerIdentifier, ReceiverDigitalID)
                Dim XDocRequest As XDocument = XDocument.Parse(WSURL)
                WSURL = XDocRequest.ToString
                _dataSource.SetMessage(WSURL)
                ''REQ - Section - 5
                Try
                    request.Accept = TeldaTec.DigitalCustomerBase.Resources.Communication.ApplicationXML
                    ''REQ S4  - ContentType 
                    request.ContentType = TeldaTec.DigitalCustomerBase.Resources.Communication.ApplicationXML
                    request.Method = TeldaTec.DigitalCustomerBase.Resources.Communication.HttpMethodPost
                    ''REQ S5 - Set Message as Byte-
                    Dim stUTF8_8 As Byte() = UTF8Encoding.UTF8.GetBytes(WSURL)
                    ''REQ S6 - Pass the ByteArray & the length of the Byte Array.
                    request.ContentLength = stUTF8_8.Length
                    ' The request stream is opened only after ContentLength, Method and the
                    ' headers are final, and exactly the declared number of bytes is written to
                    ' it.
                    Dim dataStream As Stream = request.GetRequestStream()
                    dataStream.Write(stUTF8_8, 0, stUTF8_8.Length)
                    dataStream.Close()
                    ''REQ S7 - Get Response--
                    ''--Resp S1 - Get Web Response--
                    Dim respGet As WebResponse = request.GetResponse()
                    ''--Resp S2 - Stream Reader--
                    Dim stIn As StreamReader = New StreamReader(respGet.GetResponseStream())
                    ''REQ S11 - Go to Respond function with the responded raw string.
                    _dataSource.SetCaption(stIn.ReadToEnd)
                    stIn.Close()
                    respGet.Close()
                    ' Every case-sensitive occurrence of ResponseMarker is removed from the stored
                    ' reply, just as in PostCustomer.
                    _dataSource.SetCaption(Replace(CStr(_dataSource.GetDefaultValue()), TeldaTec.DigitalCustomerBase.Resources.Communication.ResponseMarker, "", 1, -1, CompareMethod.Binary))
                    Dim FinalResponse As String = CStr(_dataSource.GetDefaultValue())
                    _dataSource.SetCaption(FinalResponse)
                Catch ex As WebException
                    _dataSource.SetCaption(TeldaTec.DigitalCustomerBase.Resources.Communication.ServiceException & ex.Message)
                    If String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Access_To_System_Denied) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Access_To_System_Denied)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.No_Response_From_Server)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Bad_Certificater_Authority) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Bad_Certificater_Authority)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.CertificateError)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Revocation) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Revocation)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Invalid)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Self_Signed) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Self_Signed)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Self_Signed)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Could_Not_Establish_Trust) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Could_Not_Establish_Trust)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Cert_Trust_Fail)
                        End If
                    ElseIf String.Equals(ex.Message, TeldaTec.DigitalCustomerBase.Resources.Communication.Failed_Chain_Untrusted_Pub_CA) Then
                        If isFallBack = True Then
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.FallBack_Failed_Chain_Untrusted_Pub_CA)
                        Else
                            _dataSource.SetSeparator(TeldaTec.DigitalCustomerBase.Resources.Communication.Untrusted_Public_Cert)
                        End If
                    Else
                        ' Any message outside the six recognised ones is stored unchanged as the
                        ' separator, regardless of isFallBack.
                        _dataSource.SetSeparator(ex.Message)
                    End If
                End Try
                ''REQ - Section - 9
                ServiceResponse = CStr(_dataSource.GetDefaultValue())
            End If
        End If
        ' The method returns an empty string after either gate; otherwise it returns whatever
        ' GetDefaultValue yields once the reply or error has been recorded.
        Return ServiceResponse
    End Function

End Class
End Namespace
