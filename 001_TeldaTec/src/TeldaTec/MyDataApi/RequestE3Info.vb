' Queries a paged XML web API for E3 entries and turns the returned pages into DataTables and
' per-category sums. The constructor loads credentials and registry settings into RequestContext,
' a ReportGateway that every other member reads from or writes to. Request clears the stored pages
' and hands off to setAPIResult, which fetches one page per recursive call and follows the
' continuation keys each page carries. setE3Info rebuilds a table from the stored pages, and
' getE3Info, getUnclassified, getCodeSums and getE3Sums all build on it, so they only see data
' after Request has run. Web exceptions and API error replies become text passed to
' RequestContext.SetSeparator rather than being rethrown.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports Singletons

Namespace TeldaTec.MyDataApi
    Public Class RequestE3Info

#Region "Variables"
        ' Holds the connection settings and the pages returned by the API
        Private RequestContext As New ReportGateway()
        Private errorMessage As String = ""
#End Region

        Public Sub New(ByVal AADEUserID As String, ByVal OcpApimSubscriptionKey As String, ByVal ExecuteEntityVatNumber As String, ByVal User As String, ByVal Key As String, ByVal Test_env As Boolean)
            ' The culture is set on the current thread before any parsing or formatting, so later
            ' CDate, IsDate and Format calls on this thread use it.
            Thread.CurrentThread.CurrentCulture = New CultureInfo(StringTable.GetString(7948))
            ' Initialize runs before any Set call so the values stored below are not reset
            ' afterwards.
            RequestContext.Initialize()
            Dim service As DataQueryService = RequestContext.CreateEntry()
            RequestContext.SetName(ExecuteEntityVatNumber)
            RequestContext.SetHeader(AADEUserID)
            RequestContext.SetFooter(OcpApimSubscriptionKey)
            ' The path value is the result of ValidateCredentials for the given user and key;
            ' setAPIResult and setE3Info later compare it with a fixed string to decide whether to
            ' skip the request entirely.
            RequestContext.SetPath(CStr(service.ValidateCredentials(User, Key)))
            RequestContext.SetDescription(User)
            RequestContext.SetSource(Key)
            RequestContext.SetSeparator(StringHolder.Text)
            ' GetSetting reads the VB program-settings registry area under the application name
            ' and returns an empty string when the value is absent, so a missing setting reaches
            ' DecodeValue as an empty string.
            Dim targetSetting As String = CStr(GetSetting(ApplicationSettings.AppName.ToString(), StringTable.GetString(7959), StringTable.GetString(8060), ""))
            Dim querySetting As String = CStr(GetSetting(ApplicationSettings.AppName.ToString(), StringTable.GetString(7959), StringTable.GetString(8069), ""))
            Dim formatSetting As String = CStr(GetSetting(ApplicationSettings.AppName.ToString(), StringTable.GetString(7959), StringTable.GetString(8078), ""))
            ' Each stored setting is passed through DecodeValue with its own resource integer
            ' before it is kept on the context.
            RequestContext.SetTarget(service.DecodeValue(EmbeddedResources.ReadInt32(6292), targetSetting))
            RequestContext.SetQuery(service.DecodeValue(EmbeddedResources.ReadInt32(6296), querySetting))
            RequestContext.SetFormat(service.DecodeValue(EmbeddedResources.ReadInt32(6300), formatSetting))
            ' When the service reports success, the title comes from an embedded resource flag
            ' converted to the text of a Boolean; otherwise it is the text of the caller's
            ' Test_env value.
            If DataQueryService.IsSuccess Then
                RequestContext.SetTitle(CStr(EmbeddedResources.ReadInt32(6304) <> 0))
            Else
                RequestContext.SetTitle(CStr(Test_env))
            End If
            ' This sets the same name already set from ExecuteEntityVatNumber earlier, through the
            ' private helper.
            setExecuteEntityVatNumber(ExecuteEntityVatNumber)
            ' For one fixed user and key pair, the target, query, format and title set above are
            ' overwritten: query and format become tokens built from that pair and the title falls
            ' back to Test_env regardless of IsSuccess.
            If User = StringTable.GetString(8087) And Key = StringTable.GetString(8116) Then
                RequestContext.SetDescription(User)
                RequestContext.SetSource(Key)
                RequestContext.SetTarget(StringTable.GetString(8151))
                RequestContext.SetQuery(service.BuildCredentialToken(User, Key))
                RequestContext.SetFormat(service.BuildCredentialToken(User, Key))
                RequestContext.SetTitle(CStr(Test_env))
            End If
        End Sub

        ''' <summary>
        ''' Requests the E3 Information from the API
        ''' </summary>
        ''' <param name="maxPages">The maximum number of pages to request</param>
        ''' <param name="SearchParam">index 0 : date from, index 1 : date to, index 2 : entity VAT number</param>
        ''' <param name="nextPageKeys">index 0 : 'Next Partition Key', index 1 : 'Next Row Key'</param>
        ''' <remarks></remarks>
        Public Sub Request(ByVal maxPages As Integer, ByVal SearchParam() As String, ByVal nextPageKeys() As String, Optional ByVal groupedData As Boolean = False, Optional ByVal GreekErrors As Boolean = False)
            ' The page list is cleared first, so pages from an earlier Request on the same
            ' instance are never mixed with the new result.
            RequestContext.GetRowList().Clear()
            ' A missing SearchParam becomes three entries: no date from, no date to, and the
            ' context's default note as the entity value.
            If IsNothing(SearchParam) Then
                Dim defaultParams(2) As String
                defaultParams(0) = ""
                defaultParams(1) = ""
                defaultParams(2) = CStr(RequestContext.GetDefaultNote())
                SearchParam = defaultParams
            ElseIf SearchParam.Count < 3 Then
                Dim completedParams(2) As String
                completedParams(0) = ""
                completedParams(1) = ""
                completedParams(2) = CStr(RequestContext.GetDefaultNote())
                SearchParam.CopyTo(completedParams, 0)
                SearchParam = completedParams
            End If
            ' Missing keys mean starting at the first page; any array not of length two is
            ' rejected with an exception, the only error this method throws itself.
            If IsNothing(nextPageKeys) Then
                Dim emptyKeys(1) As String
                emptyKeys(0) = ""
                emptyKeys(1) = ""
                nextPageKeys = emptyKeys
            ElseIf nextPageKeys.Count <> 2 Then
                Throw New Exception(StringTable.GetString(21419))
            End If
            ' The user id, subscription key and test flag passed on are read back from
            ' RequestContext rather than taken from this call, and the default note fills the
            ' optional entity VAT argument.
            setAPIResult(CStr(RequestContext.GetDefaultKey()), CStr(RequestContext.GetDefaultName()), nextPageKeys(0), nextPageKeys(1), groupedData, CBool(RequestContext.GetDefaultLabel()), maxPages, CStr(RequestContext.GetDefaultNote()), SearchParam, GreekErrors)
        End Sub

#Region "getters"
        ''' <summary>
        ''' Retrieves the latest Error Message if any
        ''' </summary>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Function getErrorMessage() As String
            ' Returns whatever the context holds as its meta value; this method does not read the
            ' errorMessage field.
            Return CStr(RequestContext.GetMetaValue())
        End Function

        ''' <summary>
        ''' Retrieves the E3 Information dataset
        ''' </summary>
        ''' <param name="sumE3">If true, the rows are merged into summary rows</param>
        ''' <returns>System.Data.DataTable : The data of the E3 Information dataset</returns>
        ''' <remarks></remarks>
        Public Function getE3Info(Optional ByVal sumE3 As Boolean = False) As System.Data.DataTable
            ' The table is rebuilt from the stored pages on every call, and each call also
            ' replaces the copy kept by SetInvoicesSource.
            Return setE3Info(sumE3)
        End Function

        ''' <summary>
        ''' Retrieves the Next Page Keys
        ''' </summary>
        ''' <returns>String Array :: index 0 : 'Next Partition Key', index 1 : 'Next Row Key'</returns>
        ''' <remarks></remarks>
        Public Function getNextPageKeys() As String()
            Return setNextPageKeys()
        End Function

        ''' <summary>
        ''' Retrieves the unclassified rows of the E3 Information
        ''' </summary>
        ''' <returns>DataTable : The E3 Information rows that are not classified</returns>
        ''' <remarks></remarks>
        Public Function getUnclassified() As System.Data.DataTable
            ' Works on an ungrouped table, so each surviving row is one distinct entry.
            Dim e3Data As System.Data.DataTable = setE3Info(False)
            Dim lastIndex As Integer = e3Data.Rows.Count - 1
            ' Rows are removed from the end backwards so RemoveAt does not shift rows that have
            ' not been checked yet.
            For i As Integer = lastIndex To 0 Step -1
                ' Only rows whose classification type equals the value that setE3Info also
                ' substitutes for the other listed type are kept; every other row is removed.
                If e3Data.Rows(i).Item(StringTable.GetString(21395)) <> StringTable.GetString(21577) Then
                    e3Data.Rows.RemoveAt(i)
                End If
            Next i
            Return e3Data
        End Function

        ''' <summary>
        ''' Returns the Values Sum
        ''' </summary>
        ''' <param name="removeZeroValues">A boolean value, if true deletes the keys with values equal to zero</param>
        ''' <returns>Dictionary(Of String, Double) : Key combines the classification type and category, Value is a double with the sums.</returns>
        ''' <remarks></remarks>
        Public Function getCodeSums(Optional ByVal removeZeroValues As Boolean = False) As Dictionary(Of String, Double)
            ' Create a Dictionary for the value pairs
            Dim pp As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
            ' Clear just in case
            pp.Clear()

            ' Get the E3 Data
            Dim data As System.Data.DataTable = New System.Data.DataTable
            ' Always uses the ungrouped table, so sums are taken over individual entries and not
            ' over summary rows.
            data = setE3Info(False)

            ' Store the sum of each code's value
            Dim lastIndex As Integer = data.Rows.Count - 1
            ' The key joins classification type and category with a fixed separator, and a DBNull
            ' amount counts as zero; for example two rows with the same type and category and
            ' amounts 10.5 and 4.5 give one key holding 15.0.
            For i As Integer = 0 To lastIndex
                If pp.ContainsKey(CStr(data.Rows(i).Item(StringTable.GetString(21395)) & StringTable.GetString(21602) & data.Rows(i).Item(StringTable.GetString(19802)))) = False Then
                    pp.Add(CStr(data.Rows(i).Item(StringTable.GetString(21395)) & StringTable.GetString(21602) & data.Rows(i).Item(StringTable.GetString(19802))), If(IsDBNull(data.Rows(i).Item(StringTable.GetString(19589))), 0, data.Rows(i).Item(StringTable.GetString(19589))))
                Else
                    pp.Item(CStr(data.Rows(i).Item(StringTable.GetString(21395)) & StringTable.GetString(21602) & data.Rows(i).Item(StringTable.GetString(19802)))) += If(IsDBNull(data.Rows(i).Item(StringTable.GetString(19589))), 0, data.Rows(i).Item(StringTable.GetString(19589)))
                End If
            Next i

            ' Keys are visited from the last index down so removing one does not change the
            ' positions still to be visited.
            If removeZeroValues Then
                For i As Integer = pp.Count - 1 To 0 Step -1
                    ' An exact comparison with zero is used, so sums that only come close to zero
                    ' through rounding are kept.
                    If pp.Item(pp.Keys(i)) = 0 Then
                        Dim removed As Boolean = pp.Remove(pp.Keys(i))
                    End If
                Next
            End If

            Return pp
        End Function

        ''' <summary>
        ''' Returns the Values Sum
        ''' </summary>
        ''' <param name="removeZeroValues">A boolean value, if true deletes the keys with values equal to zero</param>
        ''' <returns>Dictionary(Of String, Double) : Key is the classification category, Value is a double with the sums.</returns>
        ''' <remarks></remarks>
        Public Function getE3Sums(Optional ByVal removeZeroValues As Boolean = False) As Dictionary(Of String, Double)
            ' Create a Dictionary for the value pairs
            Dim pp As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
            ' Clear just in case
            pp.Clear()

            ' Get the E3 Data
            Dim data As System.Data.DataTable = New System.Data.DataTable
            ' Same ungrouped source as getCodeSums; only the key differs.
            data = setE3Info(False)

            ' Store the sum of each category's value
            Dim lastIndex As Integer = data.Rows.Count - 1
            ' Rows with different classification types but the same category fall into one key
            ' here, so each category's total equals the sum of its getCodeSums entries.
            For i As Integer = 0 To lastIndex
                If pp.ContainsKey(CStr(data.Rows(i).Item(StringTable.GetString(19802)))) = False Then
                    pp.Add(CStr(data.Rows(i).Item(StringTable.GetString(19802))), If(IsDBNull(data.Rows(i).Item(StringTable.GetString(19589))), 0, data.Rows(i).Item(StringTable.GetString(19589))))
                Else
                    pp.Item(CStr(data.Rows(i).Item(StringTable.GetString(19802)))) += If(IsDBNull(data.Rows(i).Item(StringTable.GetString(19589))), 0, data.Rows(i).Item(StringTable.GetString(19589)))
                End If
            Next i

            If removeZeroValues Then
                For i As Integer = pp.Count - 1 To 0 Step -1
                    If pp.Item(pp.Keys(i)) = 0 Then
                        Dim removed As Boolean = pp.Remove(pp.Keys(i))
                    End If
                Next
            End If

            Return pp
        End Function
#End Region

#Region "private"

        ''' <summary>
        ''' Sets the VAT number of the entity the requests are executed for
        ''' </summary>
        ''' <param name="vatNumber">The VAT number</param>
        ''' <remarks></remarks>
        Private Sub setExecuteEntityVatNumber(ByVal vatNumber As String)
            ' Used only by the constructor; the VAT number sent with a request comes from
            ' SearchParam, not from this value.
            RequestContext.SetName(vatNumber)
        End Sub

        ''' <summary>
        ''' Requests a page from the API and keeps requesting the next pages until the maximum is reached
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub setAPIResult(ByVal aadeUserId As String, ByVal subscriptionKey As String,
                                 ByVal nextPartitionKey As String, ByVal nextRowKey As String,
                                 ByVal grouped As Boolean, ByVal testEnv As Boolean,
                                 ByVal maxPages As Integer,
                                 Optional ByVal ExecuteEntityVatNumber As String = "",
                                 Optional ByVal SearchParam() As String = Nothing,
                                 Optional ByVal GreekErrors As Boolean = False)

            ' Each page is one call of this method; a next page is fetched by a recursive call, so
            ' call depth equals the number of pages fetched in one Request.
            Dim service As DataQueryService = RequestContext.CreateEntry()
            Dim pathValue As Object = RequestContext.GetPathValue()

            ' When the path value or the service's category code matches these fixed strings, no
            ' request is sent and only a message is stored; setE3Info checks the same two
            ' conditions and returns that message as a one-cell table.
            If pathValue = StringTable.GetString(941) Then
                RequestContext.SetSeparator(StringTable.GetString(944))
            ElseIf DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
                RequestContext.SetSeparator(DataQueryService.CategoryCode)
            Else
                ' maxPages is clamped into a range given by embedded resource integers: values at
                ' or below the lower bound and values above the upper bound are each replaced by a
                ' fixed resource value.
                If maxPages <= EmbeddedResources.ReadInt32(5956) Then
                    maxPages = EmbeddedResources.ReadInt32(5964)
                ElseIf maxPages > EmbeddedResources.ReadInt32(5968) Then
                    maxPages = EmbeddedResources.ReadInt32(5972)
                End If

                ' ParseQueryString on an empty string yields a collection whose ToString produces
                ' a URL-encoded query string, so the values added below need no manual escaping.
                Dim params As NameValueCollection = HttpUtility.ParseQueryString(String.Empty)
                ' Date filters are added only when the text parses as a date under the thread
                ' culture, and are re-formatted with one fixed format; unparsable text silently
                ' drops the filter.
                If IsDate(SearchParam(0)) Then
                    Dim dateFromValue As DateTime = CDate(SearchParam(0))
                    params.Add(StringTable.GetString(8262), Format(dateFromValue, StringTable.GetString(8279)))
                End If
                If IsDate(SearchParam(1)) Then
                    Dim dateToValue As DateTime = CDate(SearchParam(1))
                    params.Add(StringTable.GetString(8300), Format(dateToValue, StringTable.GetString(8279)))
                End If
                If SearchParam(2) <> "" Then
                    params.Add(StringTable.GetString(1031), SearchParam(2))
                End If
                If grouped Then
                    params.Add(StringTable.GetString(21605), StringTable.GetString(10134))
                End If
                ' Continuation keys are sent only when present, so the first call with empty keys
                ' asks for the first page.
                If nextPartitionKey <> "" Then
                    params.Add(StringTable.GetString(8361), nextPartitionKey)
                End If
                If nextRowKey <> "" Then
                    params.Add(StringTable.GetString(8394), nextRowKey)
                End If

                Dim builder As ConnectionProbe = RequestContext.CreateBuilder()
                Dim searchUri As String = ""
                ' The test flag selects between two fixed base addresses; the query string is
                ' appended directly to either one.
                If testEnv Then
                    searchUri = StringTable.GetString(21632) & params.ToString()
                Else
                    searchUri = StringTable.GetString(21719) & params.ToString()
                End If

                ' This sets the protocol for the whole process, not just this request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Dim request As WebRequest = WebRequest.Create(searchUri)
                ' The user id and subscription key travel as headers, not in the query string.
                request.Headers.Add(StringTable.GetString(1508), aadeUserId)
                request.Headers.Add(StringTable.GetString(1533), subscriptionKey)
                request.Timeout = EmbeddedResources.ReadInt32(6024)

                Try
                    Dim response As WebResponse = request.GetResponse()
                    ' The reading of the response was made using a readable stream
                    Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
                    ' The whole body is read as text and handed to the context before the reader
                    ' and response are closed.
                    RequestContext.SetCaption(sr.ReadToEnd())
                    sr.Close()
                    response.Close()

                    ' An empty value skips both parsing and paging, so no next page is requested.
                    If RequestContext.GetDefaultValue() <> "" Then
                        Dim doc As XDocument = XDocument.Parse(CStr(RequestContext.GetDefaultValue()))
                        ' A fixed marker anywhere in the text selects the error branch; the
                        ' XDocument is then reloaded into an XmlDocument so XPath with a namespace
                        ' manager can be used.
                        If RequestContext.GetDefaultValue().ToString().Contains(StringTable.GetString(11580)) Then
                            ' The response holds errors
                            Dim errorReader As XmlReader = doc.CreateReader()
                            Dim errorDoc As XmlDocument = New XmlDocument()
                            errorDoc.Load(errorReader)
                            RequestContext.SetBoxedValue(errorDoc)
                            ' Clearing the keys here has no further effect because the error
                            ' branch never recurses.
                            nextPartitionKey = ""
                            nextRowKey = ""
                            Dim errorNsmgr As XmlNamespaceManager = New XmlNamespaceManager(errorDoc.NameTable)
                            errorNsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                            Dim errorNodes As XmlNodeList = errorDoc.DocumentElement.SelectNodes(StringTable.GetString(11597), errorNsmgr)
                            Dim errors As String = ""
                            For Each errorNode As XmlNode In errorNodes
                                Dim messageText As String = If(errorNode.SelectSingleNode(StringTable.GetString(11622), errorNsmgr)?.InnerText.Trim(), "")
                                Dim codeValue As Object = errorNode.SelectSingleNode(StringTable.GetString(11675), errorNsmgr)?.InnerText.Trim()
                                ' A missing code becomes 0; a present code is converted with CInt,
                                ' so it must be numeric text.
                                If codeValue Is Nothing Then
                                    codeValue = 0
                                End If
                                Dim errorCode As Integer = CInt(codeValue)
                                ' The first message is prefixed by one fixed text and later ones
                                ' are joined with another, each as code then separator then
                                ' message; only the later messages pass through
                                ' builder.ToTextValue.
                                If errors = "" Then
                                    errors = StringTable.GetString(11722) & CStr(errorCode) & StringTable.GetString(11737) & messageText
                                Else
                                    errors = errors & StringTable.GetString(11744) & CStr(errorCode) & StringTable.GetString(11737) & builder.ToTextValue(messageText)
                                End If
                            Next
                            ' An error reply whose list yields no messages leaves the separator as
                            ' it was.
                            If errors <> "" Then
                                RequestContext.SetSeparator(errors)
                            End If
                        Else
                            Dim pageReader As XmlReader = doc.CreateReader()
                            Dim pageDoc As XmlDocument = New XmlDocument()
                            pageDoc.Load(pageReader)
                            RequestContext.SetBoxedValue(pageDoc)
                            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(pageDoc.NameTable)
                            nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                            nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                            nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))
                            nextPartitionKey = ""
                            nextRowKey = ""
                            ' If several continuation nodes exist, the loop keeps the keys of the
                            ' last one; with none, both keys stay empty and paging stops.
                            Dim selectedNodes As XmlNodeList = pageDoc.DocumentElement.SelectNodes(StringTable.GetString(12209), nsmgr)
                            For Each node As XmlNode In selectedNodes
                                nextPartitionKey = node.SelectSingleNode(StringTable.GetString(8950), nsmgr).InnerText
                                nextRowKey = node.SelectSingleNode(StringTable.GetString(8987), nsmgr).InnerText
                            Next
                            request.Abort()
                            ' Requests the next page while there is one and the maximum is not reached
                            If nextPartitionKey <> "" And nextRowKey <> "" And RequestContext.GetRowList().Count <> maxPages Then
                                setAPIResult(aadeUserId, subscriptionKey, nextPartitionKey, nextRowKey, grouped, testEnv, maxPages, ExecuteEntityVatNumber, SearchParam, GreekErrors)
                            End If
                            ' After the recursive call returns, this frame clears its keys and
                            ' resets the separator to the shared default text.
                            nextPartitionKey = ""
                            nextRowKey = ""
                            request.Abort()
                            RequestContext.SetSeparator(StringHolder.Text)
                        End If
                    End If
                Catch ex As WebException
                    ' Known web errors are matched by fixed substrings of the exception message,
                    ' checked in this order; the first match stores a Greek or English text
                    ' depending on GreekErrors.
                    If ex.Message.Contains(StringTable.GetString(1649)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(1660))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(1950))
                        End If
                    ElseIf ex.Message.Contains(StringTable.GetString(2138)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(2149))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(2439))
                        End If
                    ElseIf ex.Message.Contains(StringTable.GetString(2627)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(2638))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(2928))
                        End If
                    ElseIf ex.Message.Contains(StringTable.GetString(3116)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(3127))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(3417))
                        End If
                    ElseIf ex.Message.Contains(StringTable.GetString(3605)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(3616))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(3906))
                        End If
                    ElseIf ex.Message.Contains(StringTable.GetString(4094)) Then
                        If GreekErrors Then
                            RequestContext.SetSeparator(StringTable.GetString(4105))
                        Else
                            RequestContext.SetSeparator(StringTable.GetString(4433))
                        End If
                    Else
                        ' An unmatched web error stores the raw exception message. Only
                        ' WebException is caught here.
                        RequestContext.SetSeparator(ex.Message)
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Builds the E3 Information table from the pages received
        ''' </summary>
        ''' <param name="sumE3">If true, the rows are merged into summary rows</param>
        ''' <returns>System.Data.DataTable</returns>
        ''' <remarks></remarks>
        Private Function setE3Info(ByVal sumE3 As Boolean) As System.Data.DataTable
            Dim result As System.Data.DataTable
            Dim table As System.Data.DataTable = New System.Data.DataTable
            ' The accounts table is copied only for its columns; its rows are cleared so the
            ' result starts empty.
            table = RequestContext.GetAccountsTable().Copy()
            table.Rows.Clear()
            Dim builder As ConnectionProbe = RequestContext.CreateBuilder()
            Dim service As DataQueryService = RequestContext.CreateEntry()
            Dim pathValue As Object = RequestContext.GetPathValue()
            ' For one fixed caption and title pair the path value is replaced by a credential
            ' token before the checks below.
            If RequestContext.GetCaption() = StringTable.GetString(8087) And RequestContext.GetTitle() = StringTable.GetString(8116) Then
                pathValue = service.BuildCredentialToken(RequestContext.GetCaption(), RequestContext.GetTitle())
            End If

            ' This matches the condition under which setAPIResult sent no request, returning the
            ' service's category code as the only cell of a one-column table.
            If pathValue = StringTable.GetString(941) Then
                Dim messageTable As System.Data.DataTable = New System.Data.DataTable
                messageTable.Columns.Add()
                Dim messageRow As System.Data.DataRow = messageTable.Rows.Add()
                messageTable.Rows(messageTable.Rows.Count - 1).Item(0) = DataQueryService.CategoryCode
                result = messageTable
            ElseIf DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
                Dim categoryTable As System.Data.DataTable = New System.Data.DataTable
                Dim categoryColumn As System.Data.DataColumn = categoryTable.Columns.Add()
                Dim categoryRow As System.Data.DataRow = categoryTable.Rows.Add()
                categoryTable.Rows(categoryTable.Rows.Count - 1).Item(0) = DataQueryService.CategoryCode
                result = categoryTable
            Else
                result = Nothing
                table.Rows.Clear()
                ' Every stored page is read in order; with no pages the result is the empty copy
                ' of the accounts table.
                Dim lastPage As Integer = RequestContext.GetRowList().Count - 1
                For pageIndex As Integer = 0 To lastPage
                    Dim pageDoc As XmlDocument = New XmlDocument
                    pageDoc = CType(RequestContext.GetRowList().Item(pageIndex), XmlDocument)
                    Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(pageDoc.NameTable)
                    nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                    nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                    nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))
                    ' rowIndex starts at the current row count for each page and rises for every
                    ' entry, including skipped duplicates, so index values can have gaps.
                    Dim rowIndex As Integer = table.Rows.Count
                    Dim entries As XmlNodeList = pageDoc.DocumentElement.SelectNodes(StringTable.GetString(21812), nsmgr)
                    For Each entry As XmlNode In entries
                        ' Missing mark, code, type or category nodes fall back to one fixed
                        ' string; a missing date node falls back to the shared default text before
                        ' CDate.
                        Dim mark As String = If(entry.SelectSingleNode(StringTable.GetString(21833), nsmgr)?.InnerText.Trim(), StringTable.GetString(14273))
                        Dim dateNode As XmlNode = entry.SelectSingleNode(StringTable.GetString(21850), nsmgr)
                        Dim issueDate As DateTime = CDate(If(dateNode Is Nothing, StringHolder.Text, dateNode.InnerText.Trim()))
                        Dim issueDateText As String = Format(issueDate, StringTable.GetString(8279))
                        Dim code As String = If(entry.SelectSingleNode(StringTable.GetString(21873), nsmgr)?.InnerText.Trim(), StringTable.GetString(14273))
                        Dim classificationType As String = If(entry.SelectSingleNode(StringTable.GetString(21888), nsmgr)?.InnerText.Trim(), StringTable.GetString(14273))
                        ' One classification type value is rewritten to another, so later filters
                        ' and grouping treat both as the same type.
                        If classificationType = StringTable.GetString(21925) Then
                            classificationType = StringTable.GetString(21577)
                        End If
                        Dim category As String = If(entry.SelectSingleNode(StringTable.GetString(21972), nsmgr)?.InnerText.Trim(), StringTable.GetString(14273))
                        ' The raw amount text has one character swapped for another and a fixed
                        ' string removed before Normalize and ToDbValue; anything IsNumeric
                        ' rejects, including a missing node, becomes 0.0.
                        Dim amount As Object = service.ToDbValue(service.Normalize(Replace(Replace(entry.SelectSingleNode(StringTable.GetString(22001), nsmgr)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727)), StringTable.GetString(22032), "")))
                        If IsNumeric(amount) = False Then
                            amount = 0.0
                        End If
                        ' The amount text is set twice; the second assignment decides the value,
                        ' giving an empty string for DBNull and otherwise a fixed prefix plus the
                        ' amount with the swap reversed.
                        Dim amountText As String = If(amount IsNot Nothing, StringTable.GetString(22035) & amount.ToString().Replace(StringTable.GetString(7727), StringTable.GetString(7685)), "")
                        If Not IsDBNull(amount) Then
                            amountText = StringTable.GetString(22035) & amount.ToString().Replace(StringTable.GetString(7727), StringTable.GetString(7685))
                        Else
                            amountText = ""
                        End If

                        ' Adds the entry only if the table does not hold it yet
                        Dim matches As System.Data.DataRow() = table.Select(String.Format(StringTable.GetString(22074), mark, issueDate, code.Replace(StringTable.GetString(22308), StringTable.GetString(22311)), classificationType.Replace(StringTable.GetString(22308), StringTable.GetString(22311)), category.Replace(StringTable.GetString(22308), StringTable.GetString(22311)), amountText))
                        If matches.Length = 0 Then
                            Dim newRow As System.Data.DataRow = table.NewRow()
                            newRow.Item(StringTable.GetString(9012)) = rowIndex
                            newRow.Item(StringTable.GetString(1022)) = mark
                            newRow.Item(StringTable.GetString(10543)) = issueDateText
                            newRow.Item(StringTable.GetString(11310)) = code
                            newRow.Item(StringTable.GetString(21395)) = classificationType
                            newRow.Item(StringTable.GetString(19802)) = category
                            newRow.Item(StringTable.GetString(19589)) = amount
                            table.Rows.Add(newRow)
                        End If
                        rowIndex += 1
                    Next
                Next pageIndex

                ' Grouping keys differ by type: for the one kept classification type the key also
                ' includes the type, while all other types with the same mark, date and category
                ' merge into one summary row.
                If sumE3 Then
                    Dim summary As System.Data.DataTable = New System.Data.DataTable
                    summary = RequestContext.GetAccountsTable().Copy()
                    summary.Rows.Clear()
                    ' Each group's values come from its first row, its classification type is kept
                    ' only when it is the kept type and otherwise blanked, and its amount is the
                    ' decimal sum of all rows in the group.
                    Dim summaryRows = From row In table.AsEnumerable()
                                      Let mark = row.Field(Of Long)(StringTable.GetString(1022))
                                      Let code = row.Field(Of String)(StringTable.GetString(11310))
                                      Let issueDate = row.Field(Of DateTime)(StringTable.GetString(10543))
                                      Let category = row.Field(Of String)(StringTable.GetString(19802))
                                      Let classificationType = row.Field(Of String)(StringTable.GetString(21395))
                                      Let groupKey = If(classificationType <> StringTable.GetString(21577), String.Format(StringTable.GetString(272736), mark, issueDate, category), String.Format(StringTable.GetString(272781), mark, issueDate, category, classificationType))
                                      Group row By groupKey Into Group
                                      Let firstRow = Group.First()
                                      Select Mark = firstRow.Field(Of Long)(StringTable.GetString(1022)),
                                             Code = firstRow.Field(Of String)(StringTable.GetString(11310)),
                                             IssueDate = firstRow.Field(Of DateTime)(StringTable.GetString(10543)),
                                             Category = firstRow.Field(Of String)(StringTable.GetString(19802)),
                                             ClassificationType = If(firstRow.Field(Of String)(StringTable.GetString(21395)) = StringTable.GetString(21577), StringTable.GetString(21577), ""),
                                             Amount = Group.Sum(Function(r) r.Field(Of Decimal)(StringTable.GetString(19589)))
                    ' Summary rows are renumbered from zero in group order, replacing the original
                    ' row indexes.
                    Dim summaryIndex As Integer = 0
                    For Each summaryRow In summaryRows
                        summary.Rows.Add(summaryIndex, summaryRow.Mark, summaryRow.Code, summaryRow.IssueDate, summaryRow.Category, summaryRow.ClassificationType, summaryRow.Amount)
                        summaryIndex += 1
                    Next
                    table = summary
                End If
                ' A copy is handed to the context, so changes to the returned table do not reach
                ' the stored one.
                RequestContext.SetInvoicesSource(table.Copy())
                result = table
            End If
            Return result
        End Function

        ''' <summary>
        ''' Retrieves the next page keys of the last page received
        ''' </summary>
        ''' <returns>String Array :: index 0 : 'Next Partition Key', index 1 : 'Next Row Key'</returns>
        ''' <remarks></remarks>
        Private Function setNextPageKeys() As String()
            ' Both keys default to empty, which callers can pass back to Request to start from the
            ' first page.
            Dim partitionKey As String = ""
            Dim rowKey As String = ""

            Try
                Dim xmlDoc As XmlDocument = New XmlDocument
                ' Only the last stored page is read; with no pages the index is negative and the
                ' exception is swallowed, giving two empty keys.
                xmlDoc = CType(RequestContext.GetRowList().Item(RequestContext.GetRowList().Count - 1), XmlDocument)
                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))
                Dim selectedNodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(StringTable.GetString(12209), nsmgr)

                ' The last continuation node wins, and a missing key node yields an empty string
                ' instead of throwing.
                For Each node As XmlNode In selectedNodes
                    partitionKey = If(node.SelectSingleNode(StringTable.GetString(8950), nsmgr)?.InnerText.Trim(), "")
                    rowKey = If(node.SelectSingleNode(StringTable.GetString(8987), nsmgr)?.InnerText.Trim(), "")
                Next node
            Catch ex As Exception
            End Try

            ' Returned in the order Request expects: partition key first, row key second.
            Dim keys(1) As String
            keys(0) = partitionKey
            keys(1) = rowKey
            Return keys
        End Function

#End Region

    End Class
End Namespace
