' Calls a web service for XML documents one page at a time and turns the results into a DataTable
' of invoice rows. The constructor fills one shared ReportGateway with credentials, the entity,
' endpoint settings and an environment flag. Request clears the context's row list and calls
' SendRequest, which builds a query string, sends a GET with two identity headers, parses the XML
' reply and calls itself again while continuation keys come back. Known failures become stored
' messages that ErrorMessage exposes. Invoices builds its table from the pages in that row list,
' unless a static category code turns the result into a single cell.
Imports System.Xml
Imports System.Web
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Collections.Specialized
Imports TeldaTec.MyDataApi
Imports System.Globalization
Imports Singletons

Namespace TeldaTec.MyDataApi
Public Class RequestMyExpenses
    ''' <summary>
    ''' Holds all state shared by the constructor, SendRequest, BuildInvoicesTable and both
    ''' properties: credentials, endpoint settings, the fetched page list, the last response and the
    ''' error text.
    ''' </summary>
    Private RequestContext As New ReportGateway
    ''' <summary>
    ''' Read by BuildInvoicesTable to choose an XPath filter. A value with the stored prefix, or a
    ''' date, narrows which document nodes become rows.
    ''' </summary>
    Private searchValue As String = ""

    ''' <summary>
    ''' Create new instance
    ''' </summary>
    ''' <param name="AADEUserID"> The aade user id </param>
    ''' <param name="OcpApimSubscriptionKey">>The AADE Subscriotion Key</param>
    ''' <param name="ExecuteEntityVatNumber">The Execute request entity name</param>
    ''' <param name="User">ERP user</param>
    ''' <param name="Key">ERP key</param>
    ''' <param name="Test_env">has to be True or False If False retrieve invoices from production database, if True retrieve invoices from test database</param>
    Public Sub New(ByVal AADEUserID As String, ByVal OcpApimSubscriptionKey As String, ByVal ExecuteEntityVatNumber As String,
                   ByVal User As String, ByVal Key As String, ByVal Test_env As Boolean)
        ' Sets US culture on the calling thread, so later IsDate, CDate, Format and CStr calls
        ' parse and format in US style. The setting stays on that thread after the constructor
        ' returns.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

        ' The context must be initialized before CreateEntry and the setters below use it.
        RequestContext.Initialize()
        Dim sU As DataQueryService = RequestContext.CreateEntry()

        RequestContext.SetName(ExecuteEntityVatNumber)
        RequestContext.SetHeader(AADEUserID)
        RequestContext.SetFooter(OcpApimSubscriptionKey)
        ' The result of ValidateCredentials is stored as the path value. SendRequest compares it
        ' with a stored marker and sends no HTTP request when they match.
        RequestContext.SetPath(CStr(sU.ValidateCredentials(User, Key)))
        RequestContext.SetDescription(User)
        RequestContext.SetSource(Key)
        RequestContext.SetSeparator(StringHolder.Text)
        ' Three settings are read from the same section, each defaulting to empty. Each is passed
        ' with its own stored integer to DecodeValue to give the target, query and format.
        Dim targetSetting As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim querySetting As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim formatSetting As String = CStr(ApplicationSettings.Current.Store.GetValue(StringTable.GetString(7959), StringTable.GetString(8078), ""))
        RequestContext.SetTarget(sU.DecodeValue(EmbeddedResources.ReadInt32(1284), targetSetting))
        RequestContext.SetQuery(sU.DecodeValue(EmbeddedResources.ReadInt32(1288), querySetting))
        RequestContext.SetFormat(sU.DecodeValue(EmbeddedResources.ReadInt32(1292), formatSetting))

        ' A static success flag decides whether the title comes from a stored integer (non-zero
        ' means True) or from the caller's Test_env.
        If DataQueryService.IsSuccess Then
            RequestContext.SetTitle(CStr(EmbeddedResources.ReadInt32(1296) <> 0))
        Else
            RequestContext.SetTitle(CStr(Test_env))
        End If

        ' Sets the name again to the same VAT number that the SetName call above already stored.
        downloadInvoicesSetEntity(ExecuteEntityVatNumber)

        ' When User and Key both equal stored strings, the constructor overwrites the values set
        ' above. The target becomes a fixed endpoint, query and format both get the same
        ' credential token, and the title falls back to Test_env. VB's And evaluates both
        ' comparisons.
        If User = StringTable.GetString(8087) And Key = StringTable.GetString(8116) Then
            With RequestContext
                .SetDescription(User)
                .SetSource(Key)
                .SetTarget("https://mydataapidev.aade.gr/RequestTransmittedDocs")
                .SetQuery(sU.BuildCredentialToken(User, Key))
                .SetFormat(sU.BuildCredentialToken(User, Key))
                .SetTitle(CStr(Test_env))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Turns a code into a stored text through a fixed table. An empty code, two of the listed
    ''' codes and any unlisted code all map to the same result string.
    ''' </summary>
    Private Function MapCode(ByVal code As String) As String
        Dim result As String = code
        Select Case result
            Case ""
                result = StringTable.GetString(8193)
            Case StringTable.GetString(941)
                result = StringTable.GetString(8202)
            Case StringTable.GetString(8172)
                result = StringTable.GetString(8213)
            Case StringTable.GetString(8175)
                result = StringTable.GetString(8224)
            Case StringTable.GetString(8178)
                result = StringTable.GetString(8233)
            Case StringTable.GetString(8181)
                result = StringTable.GetString(8244)
            Case StringTable.GetString(8184)
                result = StringTable.GetString(8253)
            Case StringTable.GetString(8187)
                result = StringTable.GetString(8193)
            Case StringTable.GetString(8190)
                result = StringTable.GetString(8193)
            Case Else
                result = StringTable.GetString(8193)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Only stores the VAT number as the context name. Nothing is downloaded here.
    ''' </summary>
    Private Sub downloadInvoicesSetEntity(ByVal vatnumber As String)
        RequestContext.SetName(vatnumber)
    End Sub

    ''' <summary>
    ''' Fetches one page and then calls itself for each following page while the reply carries both
    ''' continuation keys. searchParams is read by position, so it must not be Nothing; Request
    ''' supplies a default array for that case.
    ''' </summary>
    Private Sub SendRequest(ByVal aadeUserId As String, ByVal subscriptionKey As String,
                            ByVal nextPartitionKey As String, ByVal nextRowKey As String,
                            ByVal useTestEnvironment As Boolean, ByVal maxPages As Integer,
                            ByVal entityVatNumber As String,
                            Optional ByVal searchParams As String() = Nothing,
                            Optional ByVal greekErrors As Boolean = False)
        ' This path value is the one the constructor derived from ValidateCredentials.
        Dim pathValue As Object = RequestContext.GetPathValue()

        ' On the marker value only a message is recorded. No query is built and no request is
        ' sent.
        If pathValue = StringTable.GetString(941) Then
            RequestContext.SetSeparator(StringTable.GetString(944))
        Else
            ' maxPages is clamped in two stages. The first limit applies when the comparison
            ' result equals a stored flag; otherwise a second bound caps it at its own stored
            ' value.
            If (maxPages > EmbeddedResources.ReadInt32(840)) = CBool(EmbeddedResources.ReadInt32(844)) Then
                maxPages = EmbeddedResources.ReadInt32(848)
            ElseIf maxPages > EmbeddedResources.ReadInt32(852) Then
                maxPages = EmbeddedResources.ReadInt32(856)
            End If

            ' ParseQueryString on an empty string gives a writable collection whose ToString
            ' produces an encoded key=value&... query string.
            Dim query As NameValueCollection = HttpUtility.ParseQueryString(String.Empty)

            ' IsDate guards CDate, so text that is not a date is skipped rather than throwing. The
            ' index checked and the index converted are each read separately from storage.
            If IsDate(searchParams(EmbeddedResources.ReadInt32(860))) Then
                Dim startDate As Date = CDate(searchParams(EmbeddedResources.ReadInt32(864)))
                query.Add(StringTable.GetString(8262), Format(startDate, StringTable.GetString(8279)))
            End If
            If IsDate(searchParams(EmbeddedResources.ReadInt32(868))) Then
                Dim endDate As Date = CDate(searchParams(EmbeddedResources.ReadInt32(872)))
                query.Add(StringTable.GetString(8300), Format(endDate, StringTable.GetString(8279)))
            End If
            ' An empty slot adds no parameter. For the slot checked next, the value sent comes
            ' from GetDefaultNote, not from the array.
            If searchParams(EmbeddedResources.ReadInt32(876)) <> "" Then
                query.Add(StringTable.GetString(8313), searchParams(EmbeddedResources.ReadInt32(888)))
            End If
            If searchParams(EmbeddedResources.ReadInt32(892)) <> "" Then
                query.Add(StringTable.GetString(1031), CStr(RequestContext.GetDefaultNote()))
            End If
            If searchParams(EmbeddedResources.ReadInt32(904)) <> "" Then
                query.Add(StringTable.GetString(8346), searchParams(EmbeddedResources.ReadInt32(916)))
            End If
            ' The first call passes empty keys, so only later, recursive calls send continuation
            ' parameters.
            If nextPartitionKey <> "" Then query.Add(StringTable.GetString(8361), nextPartitionKey)
            If nextRowKey <> "" Then query.Add(StringTable.GetString(8394), nextRowKey)

            ' useTestEnvironment picks one of two stored base URLs, and the encoded query string
            ' is appended to it.
            Dim url As String = ""
            If useTestEnvironment Then
                url = StringTable.GetString(8415) & query.ToString()
            Else
                url = StringTable.GetString(8510) & query.ToString()
            End If

            ' ServicePointManager.SecurityProtocol is process-wide, so this also affects every
            ' later request in the application.
            ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(936), SecurityProtocolType)
            ' The two headers carry the user id and subscription key that Request took from the
            ' context.
            Dim request As WebRequest = WebRequest.Create(url)
            request.Headers.Add(StringTable.GetString(1508), aadeUserId)
            request.Headers.Add(StringTable.GetString(1533), subscriptionKey)

            Try
                ' GetResponse throws WebException for failed connections and non-success HTTP
                ' statuses. Those land in the Catch below, where the message is translated.
                Dim response As WebResponse = request.GetResponse()
                Dim reader As New StreamReader(response.GetResponseStream())
                ' The whole body is read before the reader and response are closed. The parse step
                ' below works from the context, not from the stream.
                RequestContext.SetCaption(reader.ReadToEnd())
                reader.Close()
                response.Close()

                ' An empty stored value skips parsing and stops the paging. The XDocument is
                ' converted to an XmlDocument so that XPath with a namespace manager can be used.
                If RequestContext.GetDefaultValue() <> "" Then
                    Dim responseDocument As XDocument = XDocument.Parse(CStr(RequestContext.GetDefaultValue()))
                    Dim xmlReader As XmlReader = responseDocument.CreateReader()
                    Dim xmlDoc As New XmlDocument()
                    xmlDoc.Load(xmlReader)
                    RequestContext.SetBoxedValue(xmlDoc)

                    ' These three prefix registrations must match the prefixes used in the stored
                    ' XPath strings. BuildInvoicesTable repeats them for each stored page.
                    Dim nsManager As New XmlNamespaceManager(xmlDoc.NameTable)
                    nsManager.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                    nsManager.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                    nsManager.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))

                    ' The keys are reset so that a reply with no continuation node ends the
                    ' recursion. When several token nodes exist, the last one that parses wins.
                    nextPartitionKey = ""
                    nextRowKey = ""
                    Dim tokenNodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(StringTable.GetString(8907), nsManager)
                    For Each tokenNode As XmlNode In tokenNodes
                        ' A missing child node makes SelectSingleNode return Nothing, so InnerText
                        ' throws and the exception is ignored. If only the partition key was read,
                        ' the row key stays empty and paging stops.
                        Try
                            nextPartitionKey = tokenNode.SelectSingleNode(StringTable.GetString(8950), nsManager).InnerText.Trim()
                            nextRowKey = tokenNode.SelectSingleNode(StringTable.GetString(8987), nsManager).InnerText.Trim()
                        Catch ex As Exception
                        End Try
                    Next

                    ' Recursion needs both keys to be non-empty and the row-list count compared
                    ' with maxPages to equal a stored flag. VB's And evaluates all three parts.
                    If nextPartitionKey <> "" And nextRowKey <> "" And
                       (RequestContext.GetRowList().Count = maxPages) = CBool(EmbeddedResources.ReadInt32(960)) Then
                        SendRequest(aadeUserId, subscriptionKey, nextPartitionKey, nextRowKey, useTestEnvironment,
                                    maxPages, entityVatNumber, searchParams, greekErrors)
                    End If
                End If
            Catch ex As WebException
                ' Exception messages are checked in order and the first stored fragment found
                ' wins. greekErrors chooses between two stored texts for each case.
                If ex.Message.Contains(StringTable.GetString(1649)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(1660))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(1950))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(2138)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(2149))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(2439))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(2627)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(2638))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(2928))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(3116)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(3127))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(3417))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(3605)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(3616))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(3906))
                    End If
                ElseIf ex.Message.Contains(StringTable.GetString(4094)) Then
                    If greekErrors Then
                        RequestContext.SetSeparator(StringTable.GetString(4105))
                    Else
                        RequestContext.SetSeparator(StringTable.GetString(4433))
                    End If
                Else
                    ' An unrecognized failure is stored with the exception's own message,
                    ' untranslated.
                    RequestContext.SetSeparator(ex.Message)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Flattens every stored page into the context's sales table. A full copy is saved before
    ''' columns are dropped, reordered and renamed for the returned table.
    ''' </summary>
    Private Function BuildInvoicesTable() As DataTable
        Dim result As DataTable
        Dim table As DataTable = RequestContext.GetSalesTable()
        ' Rows from any earlier build are removed so the table holds only this run's documents.
        table.Rows.Clear()
        Dim probe As ConnectionProbe = RequestContext.CreateBuilder()
        Dim service As DataQueryService = RequestContext.CreateEntry()

        Try
            ' Adds the line-number column. The Try absorbs the exception Add throws when a column
            ' of that name already exists.
            Dim lineColumn As DataColumn = table.Columns.Add(StringTable.GetString(9012))
        Catch ex As Exception
        End Try

        result = Nothing
        table.Rows.Clear()

        ' lastPage is the row-list count minus a stored offset. With three stored pages, the loop
        ' stops at index three minus that offset.
        Dim lastPage As Integer = RequestContext.GetRowList().Count - EmbeddedResources.ReadInt32(964)
        For page As Integer = EmbeddedResources.ReadInt32(968) To lastPage Step EmbeddedResources.ReadInt32(1160)
            Dim pageDoc As New XmlDocument()
            ' Each stored page is cast back to XmlDocument. A new namespace manager is needed per
            ' page because each one is bound to its document's NameTable.
            pageDoc = CType(RequestContext.GetRowList()(page), XmlDocument)
            Dim nsManager As New XmlNamespaceManager(pageDoc.NameTable)
            nsManager.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
            nsManager.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
            nsManager.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))

            Dim filter As String = ""
            ' Mid keeps searchValue from a stored position onward. The remainder, or a date
            ' reformatted with a stored pattern, is wrapped between two stored strings and
            ' appended to the node XPath.
            If searchValue.StartsWith(StringTable.GetString(9023)) Then
                filter = StringTable.GetString(9034) & Mid(searchValue, EmbeddedResources.ReadInt32(972)) & StringTable.GetString(9115)
            ElseIf IsDate(searchValue) Then
                Dim filterDate As Date = CDate(searchValue)
                filter = StringTable.GetString(9034) & Format(filterDate, StringTable.GetString(9122)) & StringTable.GetString(9115)
            Else
                filter = ""
            End If

            ' Numbering restarts inside the page loop, so line numbers repeat across pages.
            Dim lineNumber As Integer = EmbeddedResources.ReadInt32(976)
            Dim docNodes As XmlNodeList = pageDoc.DocumentElement.SelectNodes(StringTable.GetString(9137) & filter, nsManager)
            For Each docNode As XmlNode In docNodes
                Dim row As DataRow = table.NewRow()

                ' Strings.Replace with Start and Count arguments returns only the text from Start
                ' onward and limits how many replacements are made. Here all three come from
                ' stored integers.
                row(StringTable.GetString(9202)) = Replace(docNode.SelectSingleNode(StringTable.GetString(9223), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(9260), StringTable.GetString(9279),
                                                     EmbeddedResources.ReadInt32(980), EmbeddedResources.ReadInt32(984),
                                                     CType(EmbeddedResources.ReadInt32(988), CompareMethod))
                ' An empty identifier falls back to the context's default note.
                If row(StringTable.GetString(9202)).ToString() = "" Then row(StringTable.GetString(9202)) = RequestContext.GetDefaultNote()
                row(StringTable.GetString(9298)) = ""

                ' A missing issue-date node makes the null-conditional yield Nothing, so
                ' StringHolder.Text is converted instead.
                Dim issueDate As Date = CDate(If(docNode.SelectSingleNode(StringTable.GetString(9351), nsManager)?.InnerText.Trim(), StringHolder.Text))
                row(StringTable.GetString(9374)) = Format(issueDate, StringTable.GetString(8279))

                ' The value is looked up through the probe with a stored selector.
                ' StringHolder.Text is used when the node is absent.
                row(StringTable.GetString(9403)) = probe.QueryValue(EmbeddedResources.ReadInt32(1000),
                                                              If(docNode.SelectSingleNode(StringTable.GetString(9440), nsManager)?.InnerText.Trim(), StringHolder.Text))
                ' Absent nodes become DBNull instead of Nothing, so the DataRow accepts them.
                row(StringTable.GetString(9459)) = If(docNode.SelectSingleNode(StringTable.GetString(9464), nsManager)?.InnerText.Trim(), DBNull.Value)
                row(StringTable.GetString(9473)) = If(docNode.SelectSingleNode(StringTable.GetString(9484), nsManager)?.InnerText.Trim(), DBNull.Value)

                ' This column and the seven below go through the same pipeline: trimmed node text,
                ' one stored substring replaced by another, Normalize, then ToDbValue.
                row(StringTable.GetString(9501)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9524), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1004), EmbeddedResources.ReadInt32(1008),
                                                     CType(EmbeddedResources.ReadInt32(1012), CompareMethod))))
                row(StringTable.GetString(9545)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9562), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1016), EmbeddedResources.ReadInt32(1020),
                                                     CType(EmbeddedResources.ReadInt32(1024), CompareMethod))))
                row(StringTable.GetString(9585)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9606), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1028), EmbeddedResources.ReadInt32(1032),
                                                     CType(EmbeddedResources.ReadInt32(1036), CompareMethod))))
                row(StringTable.GetString(9639)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9648), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1040), EmbeddedResources.ReadInt32(1044),
                                                     CType(EmbeddedResources.ReadInt32(1048), CompareMethod))))
                row(StringTable.GetString(9673)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9688), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1052), EmbeddedResources.ReadInt32(1056),
                                                     CType(EmbeddedResources.ReadInt32(1060), CompareMethod))))
                row(StringTable.GetString(9723)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9748), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1064), EmbeddedResources.ReadInt32(1068),
                                                     CType(EmbeddedResources.ReadInt32(1072), CompareMethod))))
                row(StringTable.GetString(9785)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9804), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1076), EmbeddedResources.ReadInt32(1080),
                                                     CType(EmbeddedResources.ReadInt32(1084), CompareMethod))))
                row(StringTable.GetString(9841)) = service.ToDbValue(service.Normalize(Replace(docNode.SelectSingleNode(StringTable.GetString(9862), nsManager)?.InnerText.Trim(),
                                                     StringTable.GetString(7685), StringTable.GetString(7727),
                                                     EmbeddedResources.ReadInt32(1088), EmbeddedResources.ReadInt32(1092),
                                                     CType(EmbeddedResources.ReadInt32(1096), CompareMethod))))

                row(StringTable.GetString(9887)) = If(docNode.SelectSingleNode(StringTable.GetString(9904), nsManager)?.InnerText.Trim(), DBNull.Value)
                ' A constant flag taken from a stored integer, identical for every row.
                row(StringTable.GetString(9919)) = (EmbeddedResources.ReadInt32(1100) <> 0)
                row(StringTable.GetString(9934)) = If(docNode.SelectSingleNode(StringTable.GetString(9943), nsManager)?.InnerText.Trim(), DBNull.Value)

                ' This column defaults to the note. If the note is empty while the identifier is
                ' not, it gets the stored replacement text instead.
                row(StringTable.GetString(9962)) = RequestContext.GetDefaultNote()
                If row(StringTable.GetString(9962)).ToString() = "" And row(StringTable.GetString(9202)).ToString() <> "" Then
                    row(StringTable.GetString(9962)) = StringTable.GetString(9279)
                End If

                ' In VB, comparing a Nothing string with "" gives True, so a missing node takes
                ' the stored default as well as an empty one.
                If docNode.SelectSingleNode(StringTable.GetString(9981), nsManager)?.InnerText.Trim() = "" Then
                    row(StringTable.GetString(10040)) = (EmbeddedResources.ReadInt32(1128) <> 0)
                Else
                    row(StringTable.GetString(10040)) = If(docNode.SelectSingleNode(StringTable.GetString(9981), nsManager)?.InnerText.Trim(), DBNull.Value)
                End If

                ' The row is flagged when either node has its stored value. VB's Or evaluates both
                ' lookups.
                If docNode.SelectSingleNode(StringTable.GetString(10069), nsManager)?.InnerText.Trim() = StringTable.GetString(10134) Or
                   docNode.SelectSingleNode(StringTable.GetString(10143), nsManager)?.InnerText.Trim() = StringTable.GetString(10202) Then
                    row(StringTable.GetString(10209)) = (EmbeddedResources.ReadInt32(1148) <> 0)
                Else
                    row(StringTable.GetString(10209)) = (EmbeddedResources.ReadInt32(1152) <> 0)
                End If

                row(StringTable.GetString(9012)) = lineNumber
                table.Rows.Add(row)
                lineNumber += EmbeddedResources.ReadInt32(1156)
            Next
        Next

        ' The stored copy keeps every column, including those removed below, for later use from
        ' the context.
        RequestContext.SetSalesSource(table.Copy())

        ' Removal must come before the index-based reordering and renaming. Adding or dropping a
        ' column here shifts every position used below.
        table.Columns.Remove(StringTable.GetString(10242))
        table.Columns.Remove(StringTable.GetString(9459))
        table.Columns.Remove(StringTable.GetString(9473))
        table.Columns.Remove(StringTable.GetString(10251))
        table.Columns.Remove(StringTable.GetString(10258))
        table.Columns.Remove(StringTable.GetString(10265))
        table.Columns.Remove(StringTable.GetString(10292))
        table.Columns.Remove(StringTable.GetString(10319))
        table.Columns.Remove(StringTable.GetString(10350))
        table.Columns.Remove(StringTable.GetString(10379))
        table.Columns.Remove(StringTable.GetString(10422))
        table.Columns.Remove(StringTable.GetString(10429))
        table.Columns.Remove(StringTable.GetString(10452))
        table.Columns.Remove(StringTable.GetString(10467))
        table.Columns.Remove(StringTable.GetString(10482))
        table.Columns.Remove(StringTable.GetString(9919))
        table.Columns.Remove(StringTable.GetString(9298))

        ' These positions refer to the column layout left after the removals.
        table.Columns(EmbeddedResources.ReadInt32(1164)).SetOrdinal(EmbeddedResources.ReadInt32(1168))
        table.Columns(EmbeddedResources.ReadInt32(1172)).SetOrdinal(EmbeddedResources.ReadInt32(1176))
        table.Columns(EmbeddedResources.ReadInt32(1180)).SetOrdinal(EmbeddedResources.ReadInt32(1184))

        ' The renames are by ordinal, so they depend on the reordering just above.
        table.Columns(EmbeddedResources.ReadInt32(1188)).ColumnName = StringTable.GetString(10507)
        table.Columns(EmbeddedResources.ReadInt32(1192)).ColumnName = StringTable.GetString(10520)
        table.Columns(EmbeddedResources.ReadInt32(1196)).ColumnName = StringTable.GetString(10543)
        table.Columns(EmbeddedResources.ReadInt32(1200)).ColumnName = StringTable.GetString(10562)
        table.Columns(EmbeddedResources.ReadInt32(1204)).ColumnName = StringTable.GetString(10585)
        table.Columns(EmbeddedResources.ReadInt32(1208)).ColumnName = StringTable.GetString(10608)
        table.Columns(EmbeddedResources.ReadInt32(1212)).ColumnName = StringTable.GetString(10635)
        table.Columns(EmbeddedResources.ReadInt32(1216)).ColumnName = StringTable.GetString(10664)
        table.Columns(EmbeddedResources.ReadInt32(1220)).ColumnName = StringTable.GetString(10703)
        table.Columns(EmbeddedResources.ReadInt32(1224)).ColumnName = StringTable.GetString(10734)
        table.Columns(EmbeddedResources.ReadInt32(1228)).ColumnName = StringTable.GetString(10775)
        table.Columns(EmbeddedResources.ReadInt32(1232)).ColumnName = StringTable.GetString(10818)
        table.Columns(EmbeddedResources.ReadInt32(1236)).ColumnName = StringTable.GetString(10861)
        table.Columns(EmbeddedResources.ReadInt32(1240)).ColumnName = StringTable.GetString(10892)
        table.Columns(EmbeddedResources.ReadInt32(1244)).ColumnName = StringTable.GetString(1022)
        ' This rename is by name and last, so it does not depend on the ordinals.
        table.Columns(StringTable.GetString(10209)).ColumnName = StringTable.GetString(10917)

        result = table
        Return result
    End Function

    ''' <summary>
    ''' Starts a fresh fetch. Pages from an earlier call are cleared so Invoices only sees this run.
    ''' </summary>
    Public Sub Request(ByVal maxPages As Integer, Optional ByVal SearchParam As String() = Nothing, Optional ByVal GreekErrors As Boolean = False)
        RequestContext.GetRowList().Clear()
        ' VB array bounds are inclusive, so declaring size minus one gives exactly the stored
        ' count of slots. Each slot is empty except one, which holds the default note.
        If IsNothing(SearchParam) Then
            Dim defaultParams(EmbeddedResources.ReadInt32(1248) - 1) As String
            defaultParams(EmbeddedResources.ReadInt32(1252)) = ""
            defaultParams(EmbeddedResources.ReadInt32(1256)) = ""
            defaultParams(EmbeddedResources.ReadInt32(1260)) = ""
            defaultParams(EmbeddedResources.ReadInt32(1264)) = CStr(RequestContext.GetDefaultNote())
            defaultParams(EmbeddedResources.ReadInt32(1268)) = ""
            SearchParam = defaultParams
        End If
        ' Both continuation keys start empty. The header values, environment flag and entity come
        ' from context getters.
        SendRequest(CStr(RequestContext.GetDefaultKey()), CStr(RequestContext.GetDefaultName()), "", "",
                    CBool(RequestContext.GetDefaultLabel()), maxPages, CStr(RequestContext.GetDefaultNote()),
                    SearchParam, GreekErrors)
    End Sub

    ''' <summary>
    ''' Returns the context's meta value as text.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return CStr(RequestContext.GetMetaValue())
        End Get
    End Property

    ''' <summary>
    ''' Builds the invoice table on every read, so each access redoes the whole build and saves a
    ''' new copy.
    ''' </summary>
    Public ReadOnly Property Invoices As DataTable
        Get
            Dim service As DataQueryService = RequestContext.CreateEntry()
            ' When the static category code starts with the stored prefix, the result is a
            ' one-column table holding that code instead of invoices.
            If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
                Dim resultTable As New DataTable
                Dim valueColumn As DataColumn = resultTable.Columns.Add()
                ' The row is added with a stored number of empty cells. The last row's stored
                ' column then receives the code.
                Dim newRow As DataRow = resultTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(1272) - 1) {})
                resultTable.Rows(resultTable.Rows.Count - EmbeddedResources.ReadInt32(1276))(EmbeddedResources.ReadInt32(1280)) = DataQueryService.CategoryCode
                Return resultTable
            Else
                ' Otherwise the table is built from the pages stored by the last Request.
                Return BuildInvoicesTable()
            End If
        End Get
    End Property

End Class

End Namespace
