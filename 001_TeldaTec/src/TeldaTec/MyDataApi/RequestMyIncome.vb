' Fetches income documents from a paged web service and turns them into a DataTable. The
' constructor loads credentials, stored settings and a test flag into one ReportGateway (mReq),
' the state that the other members share. Request clears mReq's row list, fills default search
' parameters and calls GETRequest, which builds the query URL, sends a GET with two credential
' headers, parses the XML reply and calls itself again while continuation keys come back. Invoices
' then either returns a one-cell table holding DataQueryService.CategoryCode or calls
' getInvoicesTable, which maps XML nodes from the row list into rows and reshapes the columns.
' Failures from the web call are stored through mReq.SetSeparator rather than thrown.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports Singletons

Namespace TeldaTec.MyDataApi
Public Class RequestMyIncome

    ''' <summary>
    ''' Shared state for the whole class: the constructor fills it, GETRequest stores responses and
    ''' error text in it, and getInvoicesTable reads the fetched documents and the sales table from
    ''' it.
    ''' </summary>
    Dim mReq As New ReportGateway
    ''' <summary>
    ''' Search text for getInvoicesTable: a value with a certain prefix or a date becomes an XPath
    ''' predicate appended to the node query; anything else adds no filter.
    ''' </summary>
    Dim cSearchValue As String = ""

#Region "Public Properties"
    ''' <summary>
    ''' Text comes from mReq's meta value, converted with CStr; reading this property sends no
    ''' request.
    ''' </summary>
    ReadOnly Property ErrorMessage As String
        Get
            Return CStr(mReq.GetMetaValue())
        End Get
    End Property

    ReadOnly Property Invoices As System.Data.DataTable
        Get
            Dim query As DataQueryService = mReq.CreateEntry()

            ' When the shared category code starts with the given prefix, no XML is read. A
            ' single-row table carrying the category code itself is returned instead, so callers
            ' see a different table shape from the invoice table.
            If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
                Dim dt1 As New System.Data.DataTable
                Dim col As System.Data.DataColumn = dt1.Columns.Add()
                ' The row is created from an object array sized by a resource value, then one cell
                ' of the last row is overwritten with the code.
                dt1.Rows.Add(New Object(EmbeddedResources.ReadInt32(1828) - 1) {})
                dt1.Rows(dt1.Rows.Count - EmbeddedResources.ReadInt32(1832)).Item(EmbeddedResources.ReadInt32(1836)) = DataQueryService.CategoryCode
                Return dt1
            Else
                Return getInvoicesTable()
            End If
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Loads credentials, the VAT number and three stored settings into mReq; nothing is sent here,
    ''' and Request performs the network call.
    ''' </summary>
    Sub New(ByVal AADEUserID As String,
            ByVal OcpApimSubscriptionKey As String,
            ByVal ExecuteEntityVatNumber As String,
            ByVal User As String,
            ByVal Key As String,
            ByVal Test_env As Boolean)

        ' Sets the culture of the current thread. It stays in effect after the constructor and
        ' governs how IsDate, CDate and Format parse and print dates in GETRequest and
        ' getInvoicesTable on this thread.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))

        mReq.Initialize()

        Dim query As DataQueryService = mReq.CreateEntry()

        mReq.SetName(ExecuteEntityVatNumber)
        mReq.SetHeader(AADEUserID)
        mReq.SetFooter(OcpApimSubscriptionKey)
        ' The path value is whatever ValidateCredentials returns for User and Key; GETRequest
        ' later compares it to a fixed string and skips the request when they match.
        mReq.SetPath(CStr(query.ValidateCredentials(User, Key)))
        mReq.SetDescription(User)
        mReq.SetSource(Key)
        ' Cleared here; GETRequest writes into it on the skipped-request path and in its
        ' WebException handler.
        mReq.SetSeparator(String.Empty)

        ' Three stored values are read from the same settings section with an empty default, so a
        ' missing entry yields an empty string that is passed on to DecodeValue.
        Dim cValue1 As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim cValue2 As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim cValue3 As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8078), ""))

        ' Each stored value is decoded with its own resource key before becoming the target, the
        ' query and the format.
        mReq.SetTarget(query.DecodeValue(EmbeddedResources.ReadInt32(1840), cValue1))
        mReq.SetQuery(query.DecodeValue(EmbeddedResources.ReadInt32(1844), cValue2))
        mReq.SetFormat(query.DecodeValue(EmbeddedResources.ReadInt32(1848), cValue3))

        ' Title holds a boolean as text, since CStr of a Boolean gives True or False. When
        ' DataQueryService reports success, a boolean from a resource value is used; otherwise the
        ' caller's Test_env is used.
        If DataQueryService.IsSuccess Then
            mReq.SetTitle(CStr(CBool(EmbeddedResources.ReadInt32(1852))))
        Else
            mReq.SetTitle(CStr(Test_env))
        End If
        ' Stores the VAT number again through SetName, the same call made earlier.
        SaveEntityVatNumber(ExecuteEntityVatNumber)

        ' For one specific User/Key pair the decoded settings are overridden. A fixed target is
        ' set, a credential token built from User and Key serves as both query and format, and the
        ' title reverts to Test_env regardless of IsSuccess.
        If User = StringTable.GetString(8087) And Key = StringTable.GetString(8116) Then
            mReq.SetDescription(User)
            mReq.SetSource(Key)
            mReq.SetTarget(StringTable.GetString(8151))
            mReq.SetQuery(query.BuildCredentialToken(User, Key))
            mReq.SetFormat(query.BuildCredentialToken(User, Key))
            mReq.SetTitle(CStr(Test_env))
        End If

    End Sub
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Thin wrapper around mReq.SetName.
    ''' </summary>
    Private Sub SaveEntityVatNumber(ByVal cEntityVatNumber As String)
        mReq.SetName(cEntityVatNumber)
    End Sub

    ''' <summary>
    ''' Fetches one page and, while continuation keys are returned, the following pages by
    ''' recursion, adding one call frame per page. SearchParam must be non-null and hold every
    ''' indexed slot, otherwise indexing it throws before any request; Request provides such an
    ''' array when the caller passes none.
    ''' </summary>
    Private Sub GETRequest(ByVal cUserID As String, ByVal cSubscriptionKey As String,
                           ByVal cNextPartitionKey As String, ByVal cNextRowKey As String,
                           ByVal TestEnv As Boolean, ByVal nPages As Integer,
                           ByVal cVatNumber As String,
                           Optional SearchParam As String() = Nothing,
                           Optional GreekErrors As Boolean = False)

        Dim cPath As Object = mReq.GetPathValue()

        ' When the credential path equals the given string, the call stops here: only the
        ' separator is set, and no URL is built or sent.
        If cPath = StringTable.GetString(941) Then
            mReq.SetSeparator(StringTable.GetString(944))
        Else
            ' nPages is normalised first. The comparison result is turned into 1 or 0 and matched
            ' against a resource value to pick a replacement; otherwise values above an upper
            ' bound are capped.
            If If(nPages > EmbeddedResources.ReadInt32(1404), 1, 0) = EmbeddedResources.ReadInt32(1408) Then
                nPages = EmbeddedResources.ReadInt32(1412)
            ElseIf nPages > EmbeddedResources.ReadInt32(1416) Then
                nPages = EmbeddedResources.ReadInt32(1420)
            End If

            ' ParseQueryString on an empty string yields an empty collection whose ToString joins
            ' entries as key=value pairs with &, URL-encoding the values; for example, keys a and
            ' b with values "1 2" and "x" give a=1+2&b=x.
            Dim cStringParams As NameValueCollection = HttpUtility.ParseQueryString(String.Empty)
            ' Date slots are added only when IsDate accepts them under the thread culture. They
            ' are then rewritten with one shared format string, so the service gets a fixed date
            ' layout whatever the input format.
            If IsDate(SearchParam(EmbeddedResources.ReadInt32(1424))) Then
                Dim tmpFROM_Date As DateTime = CDate(SearchParam(EmbeddedResources.ReadInt32(1428)))
                cStringParams.Add(StringTable.GetString(8262), Format(tmpFROM_Date, StringTable.GetString(8279)))
            End If
            If IsDate(SearchParam(EmbeddedResources.ReadInt32(1432))) Then
                Dim tmpTO_Date As DateTime = CDate(SearchParam(EmbeddedResources.ReadInt32(1436)))
                cStringParams.Add(StringTable.GetString(8300), Format(tmpTO_Date, StringTable.GetString(8279)))
            End If

            If SearchParam(EmbeddedResources.ReadInt32(1440)) <> "" Then
                cStringParams.Add(StringTable.GetString(8313), SearchParam(EmbeddedResources.ReadInt32(1452)))
            End If
            ' For this slot, non-empty text only switches the parameter on; the value sent is
            ' mReq.GetDefaultNote(), not the slot's own text.
            If SearchParam(EmbeddedResources.ReadInt32(1456)) <> "" Then
                cStringParams.Add(StringTable.GetString(1031), CStr(mReq.GetDefaultNote()))
            End If
            If SearchParam(EmbeddedResources.ReadInt32(1468)) <> "" Then
                cStringParams.Add(StringTable.GetString(8346), SearchParam(EmbeddedResources.ReadInt32(1480)))
            End If

            ' Continuation keys are empty on the first call and are filled from the previous
            ' response on recursive calls.
            If cNextPartitionKey <> "" Then
                cStringParams.Add(StringTable.GetString(8361), cNextPartitionKey)
            End If

            If cNextRowKey <> "" Then
                cStringParams.Add(StringTable.GetString(8394), cNextRowKey)
            End If

            Dim cActualString As String = ""

            ' TestEnv picks between two base URLs; the encoded parameters are appended unchanged.
            If TestEnv Then
                cActualString = StringTable.GetString(10942) & cStringParams.ToString()
            Else
                cActualString = StringTable.GetString(11033) & cStringParams.ToString()
            End If

            ' ServicePointManager.SecurityProtocol is process-wide, so this setting affects every
            ' later WebRequest in the process, not just this one.
            ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(1500), SecurityProtocolType)
            Dim oRequest As WebRequest = WebRequest.Create(cActualString)
            ' The user ID and subscription key travel as two request headers.
            oRequest.Headers.Add(StringTable.GetString(1508), cUserID)
            oRequest.Headers.Add(StringTable.GetString(1533), cSubscriptionKey)
            Try
                ' GetResponse throws WebException for HTTP error statuses and connection failures,
                ' which the handler below turns into message text.
                Dim rStream As WebResponse = oRequest.GetResponse
                Dim sReader As StreamReader = New StreamReader(rStream.GetResponseStream)
                ' The whole body is read into memory and passed to SetCaption; the value checked
                ' next comes from GetDefaultValue.
                mReq.SetCaption(sReader.ReadToEnd)
                sReader.Close()
                rStream.Close()

                If mReq.GetDefaultValue() <> "" Then
                    ' Parsed with XDocument, then loaded into an XmlDocument through its reader so
                    ' that XPath with a namespace manager can be used. Malformed XML raises an
                    ' exception that the WebException handler does not catch, so it reaches the
                    ' caller.
                    Dim xDoc1 As XDocument = XDocument.Parse(CStr(mReq.GetDefaultValue()))
                    Dim reader As XmlReader = xDoc1.CreateReader
                    Dim xmlDoc1 As XmlDocument = New XmlDocument
                    xmlDoc1.Load(reader)
                    ' The parsed page is handed to mReq through SetBoxedValue.
                    mReq.SetBoxedValue(xmlDoc1)

                    ' Three prefixes are registered because the XPath expressions below use them;
                    ' without a mapping, SelectNodes throws for prefixed names.
                    Dim nsmgr As New System.Xml.XmlNamespaceManager(xmlDoc1.NameTable)
                    nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                    nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                    nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))

                    ' Keys are reset before scanning, so a page that carries no continuation node
                    ' ends the recursion instead of repeating the previous keys.
                    cNextPartitionKey = ""
                    cNextRowKey = ""
                    Dim oNodes As XmlNodeList = xmlDoc1.DocumentElement.SelectNodes(StringTable.GetString(8907), nsmgr)

                    ' If several nodes match, the last one's values win. A node missing either
                    ' child throws NullReferenceException, which is swallowed; the partition key
                    ' may then already hold the new value while the row key keeps its earlier one.
                    For Each oNode As XmlNode In oNodes
                        Try
                            cNextPartitionKey = oNode.SelectSingleNode(StringTable.GetString(8950), nsmgr).InnerText.Trim()
                            cNextRowKey = oNode.SelectSingleNode(StringTable.GetString(8987), nsmgr).InnerText.Trim()
                        Catch ex As Exception
                        End Try
                    Next

                    ' Recursion needs both keys non-empty and the page-count test on mReq's row
                    ' list to match the resource value; the same nPages, search parameters and
                    ' language flag are passed down.
                    If cNextPartitionKey <> "" And cNextRowKey <> "" And If(mReq.GetRowList().Count = nPages, 1, 0) = EmbeddedResources.ReadInt32(1524) Then
                        GETRequest(cUserID, cSubscriptionKey, cNextPartitionKey, cNextRowKey, TestEnv, nPages, cVatNumber, SearchParam, GreekErrors)
                    End If
                End If
            Catch ex As WebException
                ' Known failures are recognised by substrings of the exception message, checked in
                ' this order with the first match winning; GreekErrors selects which of two texts
                ' is stored.
                If ex.Message.Contains(StringTable.GetString(1649)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(1660))
                    Else
                        mReq.SetSeparator(StringTable.GetString(1950))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(2138)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(2149))
                    Else
                        mReq.SetSeparator(StringTable.GetString(2439))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(2627)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(2638))
                    Else
                        mReq.SetSeparator(StringTable.GetString(2928))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(3116)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(3127))
                    Else
                        mReq.SetSeparator(StringTable.GetString(3417))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(3605)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(3616))
                    Else
                        mReq.SetSeparator(StringTable.GetString(3906))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(4094)) Then
                    If GreekErrors Then
                        mReq.SetSeparator(StringTable.GetString(4105))
                    Else
                        mReq.SetSeparator(StringTable.GetString(4433))
                    End If
                Else
                    ' Any other WebException stores its raw message.
                    mReq.SetSeparator(ex.Message)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the displayed table from the XmlDocuments in mReq's row list. Each matched node
    ''' becomes one row, a full copy is saved through SetSalesSource, and then columns are removed,
    ''' reordered and renamed. The table from GetSalesTable is cleared and filled in place, and that
    ''' same object is returned.
    ''' </summary>
    Private Function getInvoicesTable() As DataTable
        Dim dt As DataTable = mReq.GetSalesTable()
        dt.Rows.Clear()
        Dim probe As ConnectionProbe = mReq.CreateBuilder()
        Dim query As DataQueryService = mReq.CreateEntry()

        Try
            ' Adds the row-number column. DataColumnCollection.Add throws DuplicateNameException
            ' when the column already exists, and that exception is swallowed so repeated calls on
            ' the same table go on.
            Dim col As System.Data.DataColumn = dt.Columns.Add(StringTable.GetString(9012))
        Catch ex As Exception
        End Try

        getInvoicesTable = Nothing
        dt.Rows.Clear()

        ' Loop bounds and step come from resource values applied to the row-list count. Each item
        ' must be an XmlDocument, or the CType cast throws InvalidCastException.
        Dim nLast As Integer = mReq.GetRowList().Count - EmbeddedResources.ReadInt32(1528)
        For i As Integer = EmbeddedResources.ReadInt32(1532) To nLast Step EmbeddedResources.ReadInt32(1716)
            Dim document As XmlDocument = New XmlDocument
            document = CType(mReq.GetRowList().Item(i), XmlDocument)

            ' Same prefixes as in GETRequest, needed by the XPath queries below.
            Dim nsmgr As New System.Xml.XmlNamespaceManager(document.NameTable)
            nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
            nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
            nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))

            Dim cFilter As String = ""
            ' cFilter is appended directly to the base XPath. Text with the given prefix
            ' contributes its leftmost characters, a date contributes the date reformatted, and
            ' anything else adds nothing, so every node matching the base path is kept.
            If cSearchValue.StartsWith(StringTable.GetString(9023)) Then
                cFilter = StringTable.GetString(9034) & Left(cSearchValue, EmbeddedResources.ReadInt32(1536)) & StringTable.GetString(9115)
            ElseIf IsDate(cSearchValue) Then
                Dim tmpDate As DateTime = CDate(cSearchValue)
                cFilter = StringTable.GetString(9034) & Format(tmpDate, StringTable.GetString(9122)) & StringTable.GetString(9115)
            Else
                cFilter = ""
            End If

            ' k is declared inside the document loop, so row numbering restarts for each page
            ' rather than running across pages.
            Dim k As Integer = EmbeddedResources.ReadInt32(1540)
            Dim nodes As XmlNodeList = document.DocumentElement.SelectNodes(StringTable.GetString(9137) & cFilter, nsmgr)

            For Each node As XmlNode In nodes

                Dim row1 As System.Data.DataRow = dt.NewRow
                row1.Item(StringTable.GetString(9202)) = mReq.GetDefaultNote()
                row1.Item(StringTable.GetString(9298)) = ""

                ' The date child must exist and parse: a missing node gives String.Empty, and
                ' CDate of an empty string throws InvalidCastException, aborting the whole build.
                row1.Item(StringTable.GetString(9374)) = Format(CDate(If(node.SelectSingleNode(StringTable.GetString(9351), nsmgr)?.InnerText.Trim(), String.Empty)), StringTable.GetString(8279))

                ' This cell comes from probe.QueryValue with the node text, or with an empty
                ' string when the node is missing.
                row1.Item(StringTable.GetString(9403)) = probe.QueryValue(EmbeddedResources.ReadInt32(1544),
                    If(node.SelectSingleNode(StringTable.GetString(9440), nsmgr)?.InnerText.Trim(), String.Empty))

                ' Optional text fields fall back to DBNull.Value when the node is missing, so the
                ' cell holds a database null instead of an empty string.
                row1.Item(StringTable.GetString(9459)) = If(node.SelectSingleNode(StringTable.GetString(9464), nsmgr)?.InnerText.Trim(), DBNull.Value)

                row1.Item(StringTable.GetString(9473)) = If(node.SelectSingleNode(StringTable.GetString(9484), nsmgr)?.InnerText.Trim(), DBNull.Value)

                ' Amount fields all follow one path: one string in the node text is replaced by
                ' another, then Normalize and ToDbValue on the DataQueryService turn it into the
                ' stored cell value.
                row1.Item(StringTable.GetString(9501)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9524), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1548), EmbeddedResources.ReadInt32(1552), CType(EmbeddedResources.ReadInt32(1556), CompareMethod))))

                row1.Item(StringTable.GetString(9545)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9562), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1560), EmbeddedResources.ReadInt32(1564), CType(EmbeddedResources.ReadInt32(1568), CompareMethod))))

                row1.Item(StringTable.GetString(9585)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9606), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1572), EmbeddedResources.ReadInt32(1576), CType(EmbeddedResources.ReadInt32(1580), CompareMethod))))

                row1.Item(StringTable.GetString(9639)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9648), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1584), EmbeddedResources.ReadInt32(1588), CType(EmbeddedResources.ReadInt32(1592), CompareMethod))))

                row1.Item(StringTable.GetString(9673)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9688), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1596), EmbeddedResources.ReadInt32(1600), CType(EmbeddedResources.ReadInt32(1604), CompareMethod))))

                row1.Item(StringTable.GetString(9723)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9748), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1608), EmbeddedResources.ReadInt32(1612), CType(EmbeddedResources.ReadInt32(1616), CompareMethod))))

                row1.Item(StringTable.GetString(9785)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9804), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1620), EmbeddedResources.ReadInt32(1624), CType(EmbeddedResources.ReadInt32(1628), CompareMethod))))

                row1.Item(StringTable.GetString(9841)) = query.ToDbValue(query.Normalize(Replace(node.SelectSingleNode(StringTable.GetString(9862), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(1632), EmbeddedResources.ReadInt32(1636), CType(EmbeddedResources.ReadInt32(1640), CompareMethod))))

                row1.Item(StringTable.GetString(9887)) = If(node.SelectSingleNode(StringTable.GetString(9904), nsmgr)?.InnerText.Trim(), DBNull.Value)

                row1.Item(StringTable.GetString(9919)) = CBool(EmbeddedResources.ReadInt32(1644))

                row1.Item(StringTable.GetString(9934)) = If(node.SelectSingleNode(StringTable.GetString(9943), nsmgr)?.InnerText.Trim(), DBNull.Value)

                ' This text field uses a different replacement pair from the amount fields.
                row1.Item(StringTable.GetString(9962)) = Replace(node.SelectSingleNode(StringTable.GetString(9223), nsmgr)?.InnerText.Trim(),
                    StringTable.GetString(9260), StringTable.GetString(9279), EmbeddedResources.ReadInt32(1648), EmbeddedResources.ReadInt32(1652), CType(EmbeddedResources.ReadInt32(1656), CompareMethod))

                ' If the replaced text is empty while the note column is set, the field is filled
                ' with the replacement string itself.
                If row1.Item(StringTable.GetString(9962)).ToString() = "" And row1.Item(StringTable.GetString(9202)).ToString() <> "" Then
                    row1.Item(StringTable.GetString(9962)) = StringTable.GetString(9279)
                End If

                ' VB string = treats Nothing as an empty string, so both a missing node and an
                ' empty one take this branch and store a boolean constant.
                If node.SelectSingleNode(StringTable.GetString(9981), nsmgr)?.InnerText.Trim() = "" Then
                    row1.Item(StringTable.GetString(10040)) = CBool(EmbeddedResources.ReadInt32(1684))
                Else
                    row1.Item(StringTable.GetString(10040)) = If(node.SelectSingleNode(StringTable.GetString(9981), nsmgr)?.InnerText.Trim(), DBNull.Value)
                End If

                ' Or evaluates both lookups; the flag takes the first constant when either of two
                ' node texts matches its expected value.
                If node.SelectSingleNode(StringTable.GetString(10069), nsmgr)?.InnerText.Trim() = StringTable.GetString(10134) Or
                   node.SelectSingleNode(StringTable.GetString(10143), nsmgr)?.InnerText.Trim() = StringTable.GetString(10202) Then
                    row1.Item(StringTable.GetString(10209)) = CBool(EmbeddedResources.ReadInt32(1704))
                Else
                    row1.Item(StringTable.GetString(10209)) = CBool(EmbeddedResources.ReadInt32(1708))
                End If

                row1.Item(StringTable.GetString(9012)) = k

                dt.Rows.Add(row1)

                k += EmbeddedResources.ReadInt32(1712)
            Next
        Next

        ' The copy is stored before any column is dropped, so the saved source keeps every field
        ' while the returned table shows only the trimmed set.
        mReq.SetSalesSource(dt.Copy())

        ' Seventeen columns are dropped by name; Remove throws ArgumentException if any of them is
        ' absent from the table.
        dt.Columns.Remove(StringTable.GetString(10242))
        dt.Columns.Remove(StringTable.GetString(9459))
        dt.Columns.Remove(StringTable.GetString(9473))
        dt.Columns.Remove(StringTable.GetString(10251))
        dt.Columns.Remove(StringTable.GetString(10258))
        dt.Columns.Remove(StringTable.GetString(10265))
        dt.Columns.Remove(StringTable.GetString(10292))
        dt.Columns.Remove(StringTable.GetString(10319))
        dt.Columns.Remove(StringTable.GetString(10350))
        dt.Columns.Remove(StringTable.GetString(10379))
        dt.Columns.Remove(StringTable.GetString(10422))
        dt.Columns.Remove(StringTable.GetString(10429))
        dt.Columns.Remove(StringTable.GetString(10452))
        dt.Columns.Remove(StringTable.GetString(10467))
        dt.Columns.Remove(StringTable.GetString(10482))
        dt.Columns.Remove(StringTable.GetString(9919))
        dt.Columns.Remove(StringTable.GetString(9298))

        ' Moves use ordinals counted after the removals above, so changing the removal list shifts
        ' which columns move.
        dt.Columns(EmbeddedResources.ReadInt32(1720)).SetOrdinal(EmbeddedResources.ReadInt32(1724))
        dt.Columns(EmbeddedResources.ReadInt32(1728)).SetOrdinal(EmbeddedResources.ReadInt32(1732))
        dt.Columns(EmbeddedResources.ReadInt32(1736)).SetOrdinal(EmbeddedResources.ReadInt32(1740))

        ' Renames are by position, after the removals and moves, so any change to the steps above
        ' changes which column receives which header. The last rename is by name.
        dt.Columns(EmbeddedResources.ReadInt32(1744)).ColumnName = StringTable.GetString(10507)
        dt.Columns(EmbeddedResources.ReadInt32(1748)).ColumnName = StringTable.GetString(10520)
        dt.Columns(EmbeddedResources.ReadInt32(1752)).ColumnName = StringTable.GetString(10543)
        dt.Columns(EmbeddedResources.ReadInt32(1756)).ColumnName = StringTable.GetString(10562)
        dt.Columns(EmbeddedResources.ReadInt32(1760)).ColumnName = StringTable.GetString(10585)
        dt.Columns(EmbeddedResources.ReadInt32(1764)).ColumnName = StringTable.GetString(10608)
        dt.Columns(EmbeddedResources.ReadInt32(1768)).ColumnName = StringTable.GetString(10635)
        dt.Columns(EmbeddedResources.ReadInt32(1772)).ColumnName = StringTable.GetString(10664)
        dt.Columns(EmbeddedResources.ReadInt32(1776)).ColumnName = StringTable.GetString(10703)
        dt.Columns(EmbeddedResources.ReadInt32(1780)).ColumnName = StringTable.GetString(10734)
        dt.Columns(EmbeddedResources.ReadInt32(1784)).ColumnName = StringTable.GetString(10775)
        dt.Columns(EmbeddedResources.ReadInt32(1788)).ColumnName = StringTable.GetString(10818)
        dt.Columns(EmbeddedResources.ReadInt32(1792)).ColumnName = StringTable.GetString(10861)
        dt.Columns(EmbeddedResources.ReadInt32(1796)).ColumnName = StringTable.GetString(10892)
        dt.Columns(EmbeddedResources.ReadInt32(1800)).ColumnName = StringTable.GetString(1022)
        dt.Columns(StringTable.GetString(10209)).ColumnName = StringTable.GetString(10917)

        Return dt
    End Function
#End Region


#Region "Public Functions"
    ''' <summary>
    ''' Entry point for fetching. It clears mReq's row list so results from an earlier call are not
    ''' mixed in, supplies default search values, and runs GETRequest from the first page.
    ''' </summary>
    Public Sub Request(ByVal maxPages As Integer, Optional SearchParam As String() = Nothing,
                       Optional GreekErrors As Boolean = False)
        mReq.GetRowList().Clear()
        If IsNothing(SearchParam) Then
            ' In the default search array, the length and slot indexes come from resource values;
            ' every slot is empty except one holding mReq.GetDefaultNote().
            Dim data As String() = New String(EmbeddedResources.ReadInt32(1804) - 1) {}
            data(EmbeddedResources.ReadInt32(1808)) = ""
            data(EmbeddedResources.ReadInt32(1812)) = ""
            data(EmbeddedResources.ReadInt32(1816)) = ""
            data(EmbeddedResources.ReadInt32(1820)) = CStr(mReq.GetDefaultNote())
            data(EmbeddedResources.ReadInt32(1824)) = ""
            SearchParam = data
        End If
        ' Credentials, the test flag and the VAT number are read back from mReq rather than taken
        ' from arguments, and the continuation keys start empty so that the first page is
        ' requested.
        GETRequest(CStr(mReq.GetDefaultKey()), CStr(mReq.GetDefaultName()), "", "",
                   CBool(mReq.GetDefaultLabel()), maxPages, CStr(mReq.GetDefaultNote()),
                   SearchParam, GreekErrors)
    End Sub
#End Region

End Class
End Namespace
