' Fetches paged VAT information from a remote HTTP service and reports the outcome through the
' shared _client object rather than a return value. It builds a query string from optional
' birth-date bounds, flags, a country and a branch code, sends it with two identifying headers,
' and stores the raw reply body and its parsed XmlDocument on _client. A "Not found data" reply
' becomes a pipe-separated list of errorCode,middleName pairs. Any other reply yields the next
' page's country and branch values, and the method calls itself with them. HTTP failures are
' caught and turned into messages instead of being rethrown.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Web
Imports Singletons

Namespace TeldaTec.MyDataApi

    Partial Public Class RequestVatInfo


#Region "            MultiMethods"

        ''' <summary>
        ''' ExtraParameters is read by position: index 0 is the lower birth date, 1 the upper birth
        ''' date, and 2 a switch for pvAction. EntityVatNumber and NoExceptions are only passed on
        ''' to the recursive call, and NoExceptions also selects the branch in the error handler.
        ''' </summary>
        Private Sub FetchVatInfoPage(AadeUserId As String, SubscriptionKey As String, TargetCountry As String, TargetSeries As String, GroupedData As Boolean, TestEnv As Boolean, Iteration As Integer, Optional EntityVatNumber As String = "", Optional ByVal ExtraParameters As String() = Nothing, Optional NoExceptions As Boolean = False)

            Dim DataQuery As DataQueryService = _client.CreateEntry()
            ' When _client yields no path value, the certificate error is reported and no request
            ' is sent.
            Dim CallState As Object = _client.GetPathValue()

            If CallState = "" Then
                _client.SetSeparator("Could not get certificates")
            Else

                If DataQueryService.CategoryCode.StartsWith("") Then
                    _client.SetSeparator(DataQueryService.CategoryCode)
                Else
                    ' Iteration is clamped into 0..3, so -2 becomes 0 and 7 becomes 3. Paging
                    ' stops once _client.GetRowList().Count equals this value.
                    If Iteration < 0 Then
                        Iteration = 0
                    ElseIf Iteration > 3 Then
                        Iteration = 3
                    End If


                    ' ParseQueryString on an empty string returns an empty, writable collection
                    ' whose ToString() joins the entries URL-encoded as key=value&key=value.
                    Dim Parameters As NameValueCollection = HttpUtility.ParseQueryString(String.Empty)

                    ' Text that IsDate rejects is skipped without error. A valid value such as 5
                    ' March 1990 is sent as "1990-03-05".
                    If IsDate(ExtraParameters(0)) Then 'pvBDate
                        Dim MinBirthDate As Date = ExtraParameters(0)
                        Parameters.Add("pvBDate", Format(MinBirthDate, "yyyy-MM-dd"))

                    End If

                    If IsDate(ExtraParameters(1)) Then 'pvBToDate
                        Dim MaxBirthDate As Date = ExtraParameters(1)
                        Parameters.Add("pvBToDate", Format(MaxBirthDate, "yyyy-MM-dd"))

                    End If


                    ' Only a True GroupedData adds the parameter, and it sends "false". False
                    ' leaves the parameter out entirely.
                    If GroupedData Then  'pvIsBusiness
                        Parameters.Add("pvIsBusiness", "false")
                    End If


                    ' The text in index 2 only switches this on; the value actually sent comes
                    ' from _client.GetDefaultNote().
                    If ExtraParameters(2) <> "" Then
                        Parameters.Add("pvAction", CStr(_client.GetDefaultNote()))
                    End If

                    ' On recursive calls these two arguments hold the paging values read from the
                    ' previous reply, so the same parameters carry the next-page position.
                    If TargetCountry <> "" Then
                        Parameters.Add("pvCountry", TargetCountry)
                    End If

                    If TargetSeries <> "" Then
                        Parameters.Add("pvBrCode", TargetSeries)
                    End If

                    ' Probe is used only to convert the middle names after the first one in the
                    ' not-found list.
                    Dim Probe As ConnectionProbe = _client.CreateBuilder()

                    Dim UrlVatRequest As String = ""
                    If TestEnv Then
                        UrlVatRequest = "" & Parameters.ToString()
                    Else
                        UrlVatRequest = "" & Parameters.ToString()
                    End If

                    ' This setting is process-wide and must be in place before the request is
                    ' created, so it also affects every later ServicePointManager connection in
                    ' the process.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                    Dim WebRequestVat As WebRequest = WebRequest.Create(UrlVatRequest)
                    WebRequestVat.Headers.Add("pvTargetAade", AadeUserId)
                    WebRequestVat.Headers.Add("pvTaxids", SubscriptionKey)

                    Try
                        ' GetResponse throws a WebException for a non-success HTTP status, which
                        ' sends control to the Catch block below.
                        Dim ResponseVatRequest As WebResponse = WebRequestVat.GetResponse()

                        Dim reader As StreamReader = New StreamReader(ResponseVatRequest.GetResponseStream())

                        ' The body is handed to _client before the reader and the response are
                        ' closed. The checks below read their text back from
                        ' _client.GetDefaultValue().
                        _client.SetCaption(reader.ReadToEnd())
                        reader.Close()
                        ResponseVatRequest.Close()

                        If (_client.GetDefaultValue() <> "") Then

                            ' A body that is not well-formed XML throws an XmlException here. The
                            ' handler below catches only WebException, so that error propagates to
                            ' the caller.
                            Dim respReq = XDocument.Parse(CStr(_client.GetDefaultValue()))

                            If _client.GetDefaultValue().ToString().Contains("Not found data for this request") Then

                                Dim readerV = respReq.CreateReader()
                                Dim xmlDocV As New XmlDocument()

                                ' The XDocument is copied into an XmlDocument so that XPath
                                ' queries with a namespace manager can be run on it.
                                xmlDocV.Load(readerV)
                                _client.SetBoxedValue(xmlDocV)

                                TargetCountry = ""
                                TargetSeries = ""

                                Dim nsmanagerV As New XmlNamespaceManager(xmlDocV.NameTable)
                                nsmanagerV.AddNamespace("rep", "http://www.osfi.gr/schema/reports/simple")

                                ' The name has no prefix, so under XPath 1.0 it matches only
                                ' children of the root that are in no namespace. The registered
                                ' "rep" prefix plays no part in this query.
                                Dim xnodeVatInfo = xmlDocV.DocumentElement.SelectNodes("vatInfoType", nsmanagerV)
                                Dim catr As String = ""

                                For Each xiVatInfo As XmlNode In xnodeVatInfo

                                    ' A missing middleName becomes an empty string and a missing
                                    ' errorCode becomes -1.
                                    Dim patronymo As String = If(xiVatInfo.SelectSingleNode("middleName", nsmanagerV)?.InnerText.Trim(), "")

                                    Dim errorCode As Integer = CInt(If(xiVatInfo.SelectSingleNode("errorCode", nsmanagerV)?.InnerText.Trim(), -1))

                                    ' For two nodes with (3,"A") and (5,"B"), the result is
                                    ' "3,A|5," followed by Probe.ToTextValue("B"). Only entries
                                    ' after the first are passed through Probe.
                                    If catr = "" Then
                                        catr = "" & CStr(errorCode) & "," & patronymo
                                    Else
                                        catr = catr & "|" & CStr(errorCode) & "," & Probe.ToTextValue(patronymo)
                                    End If
                                Next

                                ' SetSeparator is called here only when at least one node was
                                ' read.
                                If catr <> "" Then
                                    _client.SetSeparator(catr)
                                End If
                            Else

                                Dim readerPage = respReq.CreateReader()
                                Dim xmlDocPage As New XmlDocument()

                                xmlDocPage.Load(readerPage)
                                _client.SetBoxedValue(xmlDocPage)

                                Dim nsmanagerPage As New XmlNamespaceManager(xmlDocPage.NameTable)
                                nsmanagerPage.AddNamespace("rep", "http://www.osfi.gr/schema/reports/simple")
                                nsmanagerPage.AddNamespace("", "")
                                nsmanagerPage.AddNamespace("", "")

                                TargetCountry = ""
                                TargetSeries = ""

                                Dim xnodePages = xmlDocPage.DocumentElement.SelectNodes("", nsmanagerPage)

                                ' Each matched node overwrites both values, so only the last
                                ' node's values decide whether another page is fetched.
                                For Each xiPage As XmlNode In xnodePages
                                    TargetCountry = xiPage.SelectSingleNode("", nsmanagerPage).InnerText
                                    TargetSeries = xiPage.SelectSingleNode("", nsmanagerPage).InnerText
                                Next

                                WebRequestVat.Abort()

                                ' Recursion needs both paging values and a row count different
                                ' from Iteration. With Iteration 2, paging stops once
                                ' _client.GetRowList() holds 2 rows. Each level opens a new
                                ' request with the same headers and adds one stack frame.
                                If TargetCountry <> "" And TargetSeries <> "" And _client.GetRowList().Count <> Iteration Then
                                    FetchVatInfoPage(AadeUserId, SubscriptionKey, TargetCountry, TargetSeries, GroupedData, TestEnv, Iteration, EntityVatNumber, ExtraParameters, NoExceptions)
                                End If

                                TargetCountry = ""
                                TargetSeries = ""
                                WebRequestVat.Abort()
                                ' This runs at every level as the recursion unwinds, so the
                                ' outermost call is the last to call SetSeparator.
                                _client.SetSeparator(StringHolder.Text)
                            End If

                        End If

                    Catch exWebException As WebException

                        ' Status is recognised by matching the framework's English message text.
                        ' Whatever NoExceptions is, the result goes through SetSeparator and the
                        ' exception is not rethrown.
                        If exWebException.Message.Contains("The remote server returned an error: (401) Unauthorized.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        ElseIf exWebException.Message.Contains("The remote server returned an error: (404) Not Found.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        ElseIf exWebException.Message.Contains("The remote server returned an error: (406) Not Acceptable.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        ElseIf exWebException.Message.Contains("The remote server returned an error: (500) Internal Server Error.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        ElseIf exWebException.Message.Contains("The remote server returned an error: (501) Not Implemented.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        ElseIf exWebException.Message.Contains("The remote server returned an error: (502) Bad Gateway.") Then
                            If NoExceptions Then
                                _client.SetSeparator("")
                            Else
                                _client.SetSeparator("")
                            End If

                        Else
                            ' Any other WebException, such as a timeout, a name-resolution failure
                            ' or an unlisted status code, reports the raw exception message.
                            _client.SetSeparator(exWebException.Message)
                        End If

                    End Try

                End If

            End If

        End Sub




#End Region

    End Class

End Namespace
