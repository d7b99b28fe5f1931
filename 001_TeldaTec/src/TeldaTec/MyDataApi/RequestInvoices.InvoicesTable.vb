' Builds the invoice grid from the XML documents the API client has already received. It returns
' one of three tables. If the resolved path value or the category code matches a fixed marker, the
' result is a one-cell table holding DataQueryService.CategoryCode. Otherwise it walks every
' invoice node of every document in the client's row list and fills one row per node. It writes
' that full table back to the client as the new response table. It then trims helper columns,
' reorders some columns and sets display captions on the copy it returns. The client's caption and
' title decide both the token lookup and which columns are trimmed.
Imports System.Xml
Imports Singletons

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    Private Function BuildInvoicesTable() As DataTable

        Dim tmp As DataTable
        Dim dtData As New DataTable
        ' Copy() brings the client's column schema along with its rows, and the rows are then
        ' dropped. dtData starts with the same columns but no data, and edits here never touch the
        ' client's own table.
        dtData = _apiClient.GetResponseTable().Copy()
        dtData.Rows.Clear()

        Dim transactions As ConnectionProbe = _apiClient.CreateBuilder()
        ' markData normalises and converts field text for storage. transactions resolves the type
        ' code into the value shown in the type column.
        Dim markData As DataQueryService = _apiClient.CreateEntry()
        Dim loadedData As Object = _apiClient.GetPathValue()
        ' Only when caption and title both equal these two fixed strings is the path value
        ' replaced by a credential token built from them. The token is then compared at the next
        ' branch like any other value.
        If _apiClient.GetCaption() = StringTable.GetString(8087) And _apiClient.GetTitle() = StringTable.GetString(8116) Then
            loadedData = markData.BuildCredentialToken(_apiClient.GetCaption(), _apiClient.GetTitle())
        End If

        Dim codeTable, categoryTable As DataTable
        Dim lastIndex, docIndex As Integer
        Dim xmlDoc As XmlDocument
        Dim nsManager As XmlNamespaceManager
        Dim dateFilter As String
        Dim sequence As Integer
        Dim invoiceNodes As XmlNodeList
        Dim requestDate As Date

        ' When the value matches this marker, no XML is read at all. The caller gets a
        ' single-column, single-row table whose one cell carries the category code.
        If loadedData = StringTable.GetString(941) Then
            codeTable = New DataTable
            codeTable.Columns.Add()
            codeTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(3108) - 1) {})
            codeTable.Rows(codeTable.Rows.Count - EmbeddedResources.ReadInt32(3112))(EmbeddedResources.ReadInt32(3116)) = DataQueryService.CategoryCode
            tmp = codeTable
        Else
            ' The same one-cell result is returned when the category code contains this marker,
            ' again skipping all parsing.
            If DataQueryService.CategoryCode.Contains(StringTable.GetString(983)) Then
                categoryTable = New DataTable
                Dim newColumn As DataColumn = categoryTable.Columns.Add()
                Dim newRow As DataRow = categoryTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(3120) - 1) {})
                categoryTable.Rows(categoryTable.Rows.Count - EmbeddedResources.ReadInt32(3124))(EmbeddedResources.ReadInt32(3128)) = DataQueryService.CategoryCode
                tmp = categoryTable
            Else
                ' Columns.Add throws when the table already has a column of that name. Swallowing
                ' the exception lets a schema that already carries the sequence column pass
                ' through unchanged.
                Try
                    Dim sequenceColumn As DataColumn = dtData.Columns.Add(StringTable.GetString(9012))
                Catch ex As Exception
                End Try
                tmp = Nothing
                dtData.Rows.Clear()

                ' Both loop bounds come from stored integers, so the range of documents visited
                ' depends on those values as well as on the row-list count.
                lastIndex = _apiClient.GetRowList().Count - EmbeddedResources.ReadInt32(3132)
                For docIndex = EmbeddedResources.ReadInt32(3136) To lastIndex
                    xmlDoc = New XmlDocument
                    xmlDoc = CType(_apiClient.GetRowList()(docIndex), XmlDocument)

                    ' The manager is built from each document's own NameTable. The three prefix
                    ' mappings let every prefixed XPath query below resolve; a query using an
                    ' unmapped prefix would throw.
                    nsManager = New XmlNamespaceManager(xmlDoc.NameTable)
                    nsManager.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
                    nsManager.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
                    nsManager.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))

                    ' The filter is appended to the node query at the next step. If _lastRequest
                    ' contains the marker, its leftmost characters are used as is. If it parses as
                    ' a date, it is reformatted. Anything else leaves the filter empty, so every
                    ' matching invoice node is selected.
                    dateFilter = ""
                    If _lastRequest.Contains(StringTable.GetString(9023)) Then
                        dateFilter = StringTable.GetString(9034) & Left(_lastRequest, EmbeddedResources.ReadInt32(3140)) & StringTable.GetString(9115)
                    ElseIf IsDate(_lastRequest) Then
                        requestDate = CDate(_lastRequest)
                        dateFilter = StringTable.GetString(9034) & Format(requestDate, StringTable.GetString(9122)) & StringTable.GetString(9115)
                    Else
                        dateFilter = ""
                    End If

                    ' Numbering starts at the rows already added, so sequence values continue
                    ' across documents instead of restarting at each one.
                    sequence = dtData.Rows.Count
                    invoiceNodes = xmlDoc.DocumentElement.SelectNodes(StringTable.GetString(12966) & dateFilter, nsManager)

                    For Each invoiceNode As XmlNode In invoiceNodes
                        Dim row As DataRow = dtData.NewRow()

                        ' The null-conditional yields Nothing for a missing node, and If(…, "")
                        ' turns that into an empty string. The next two lines then map empty to
                        ' the default value used in the comparisons.
                        Dim primaryValue As String = If(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13017), nsManager)?.InnerText.Trim(), StringTable.GetString(13054), StringTable.GetString(13059)), "")
                        Dim secondaryValue As String = If(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13064), nsManager)?.InnerText.Trim(), StringTable.GetString(13054), StringTable.GetString(13059)), "")
                        If primaryValue = "" Then primaryValue = StringTable.GetString(13059)
                        If secondaryValue = "" Then secondaryValue = StringTable.GetString(13059)
                        ' Primary wins when only it is set, and secondary wins when only it is
                        ' set. For example, primary "X" with a missing secondary gives the column
                        ' "X". When both differ from the default, no branch runs and the column
                        ' stays unassigned in this row.
                        If primaryValue = StringTable.GetString(13059) And secondaryValue = StringTable.GetString(13059) Then
                            row(StringTable.GetString(10242)) = StringTable.GetString(13059)
                        ElseIf primaryValue <> StringTable.GetString(13059) And secondaryValue = StringTable.GetString(13059) Then
                            row(StringTable.GetString(10242)) = primaryValue
                        ElseIf primaryValue = StringTable.GetString(13059) And secondaryValue <> StringTable.GetString(13059) Then
                            row(StringTable.GetString(10242)) = secondaryValue
                        End If

                        row(StringTable.GetString(9202)) = If(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13111), nsManager)?.InnerText.Trim(), StringTable.GetString(9260), StringTable.GetString(9279)), "")
                        row(StringTable.GetString(9298)) = ""

                        Dim dateNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(13152), nsManager)
                        ' CDate throws on text that is not a date. One invoice with a malformed
                        ' issue date therefore aborts the whole build, not just that row.
                        Dim issueDate As Date = CDate(If(dateNode Is Nothing, StringHolder.Text, dateNode.InnerText.Trim()))
                        row(StringTable.GetString(9374)) = Format(issueDate, StringTable.GetString(8279))

                        Dim typeNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(10143), nsManager)
                        ' An unresolved type yields Nothing from QueryValue, which is stored as an
                        ' empty string rather than DBNull.
                        row(StringTable.GetString(9403)) = If(transactions.QueryValue(EmbeddedResources.ReadInt32(3244), If(typeNode Is Nothing, StringHolder.Text, typeNode.InnerText.Trim())), "")

                        Dim seriesNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(13207), nsManager)
                        row(StringTable.GetString(9459)) = If(seriesNode Is Nothing, DBNull.Value, seriesNode.InnerText.Trim())

                        row(StringTable.GetString(9473)) = If(invoiceNode.SelectSingleNode(StringTable.GetString(13248), nsManager)?.InnerText.Trim(), "")

                        ' Eight columns share the same pipeline: trimmed text, one substring
                        ' replaced, then Normalize and ToDbValue. How a missing node comes out
                        ' depends on those two methods.
                        row(StringTable.GetString(9501)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13297), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9545)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13362), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9585)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13429), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9639)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13506), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9673)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13575), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9723)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13654), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9785)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13735), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))
                        row(StringTable.GetString(9841)) = markData.ToDbValue(markData.Normalize(Replace(invoiceNode.SelectSingleNode(StringTable.GetString(13816), nsManager)?.InnerText.Trim(), StringTable.GetString(7685), StringTable.GetString(7727))))

                        ' Stores how many nodes match this path under the invoice, which can be
                        ' zero.
                        row(StringTable.GetString(9887)) = invoiceNode.SelectNodes(StringTable.GetString(13885), nsManager).Count
                        ' These boolean flags are constants read from stored integers. Any
                        ' non-zero value becomes True, and they do not depend on the invoice.
                        row(StringTable.GetString(9919)) = (EmbeddedResources.ReadInt32(3344) <> 0)

                        Dim markNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(13918), nsManager)
                        row(StringTable.GetString(10251)) = If(markNode Is Nothing, DBNull.Value, markNode.InnerText.Trim())
                        Dim uidNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(13929), nsManager)
                        row(StringTable.GetString(9934)) = If(uidNode Is Nothing, DBNull.Value, uidNode.InnerText.Trim())
                        row(StringTable.GetString(10482)) = (EmbeddedResources.ReadInt32(3348) <> 0)

                        ' In Visual Basic a Nothing string compares equal to "". A missing node
                        ' therefore counts as empty here, the same as a node with blank text.
                        Dim firstEmpty As Boolean = invoiceNode.SelectSingleNode(StringTable.GetString(13942), nsManager)?.InnerText.Trim() = ""
                        Dim bothEmpty As Boolean = firstEmpty And invoiceNode.SelectSingleNode(StringTable.GetString(14021), nsManager)?.InnerText.Trim() = ""
                        Dim firstNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(13942), nsManager)
                        Dim firstText As Object = If(firstNode Is Nothing, DBNull.Value, firstNode.InnerText)
                        Dim firstMissing As Boolean = IsNothing(firstText)
                        Dim secondNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(14021), nsManager)
                        Dim secondText As Object = If(secondNode Is Nothing, DBNull.Value, secondNode.InnerText)
                        ' And binds tighter than Or, so this reads as bothEmpty Or (firstMissing
                        ' And secondText Is Nothing).
                        If bothEmpty Or firstMissing And IsNothing(secondText) Then
                            row(StringTable.GetString(10258)) = (EmbeddedResources.ReadInt32(3368) <> 0)
                        Else
                            row(StringTable.GetString(10258)) = (EmbeddedResources.ReadInt32(3372) <> 0)
                        End If

                        Dim classNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(14104), nsManager)
                        Dim classValue As Object = If(classNode Is Nothing, DBNull.Value, classNode.InnerText.Trim())
                        row(StringTable.GetString(10265)) = If(markData.ToDbValue(classValue), "")
                        row(StringTable.GetString(10292)) = ""

                        ' This column uses the same replacement as the column filled from the path
                        ' at the earlier step. When this one ends up empty while that one has a
                        ' value, it falls back to the replacement string itself.
                        row(StringTable.GetString(9962)) = Replace(invoiceNode.SelectSingleNode(StringTable.GetString(14139), nsManager)?.InnerText.Trim(), StringTable.GetString(9260), StringTable.GetString(9279))
                        If row(StringTable.GetString(9962)).ToString = "" And row(StringTable.GetString(9202)).ToString <> "" Then
                            row(StringTable.GetString(9962)) = StringTable.GetString(9279)
                        End If
                        row(StringTable.GetString(10319)) = ""
                        ' The key joins document index and sequence with a separator, for example
                        ' document 2 and sequence 15 give "2", separator, "15", separator. Each
                        ' row in one build therefore gets a distinct key.
                        row(StringTable.GetString(10422)) = docIndex & StringTable.GetString(14190) & sequence & StringTable.GetString(14190)

                        ' The client's value is first compared with the text read for the first
                        ' party column. On a match, this column takes the first alternative field.
                        ' Otherwise it is compared with the other party's text, and a fixed string
                        ' is used when neither side matches.
                        Dim ownVat As Object = _apiClient.GetDefaultNote()
                        If ownVat = invoiceNode.SelectSingleNode(StringTable.GetString(13111), nsManager)?.InnerText.Trim() Then
                            row(StringTable.GetString(10429)) = If(invoiceNode.SelectSingleNode(StringTable.GetString(14193), nsManager)?.InnerText.Trim(), "")
                        Else
                            Dim ownVatAgain As Object = _apiClient.GetDefaultNote()
                            If ownVatAgain = invoiceNode.SelectSingleNode(StringTable.GetString(14139), nsManager)?.InnerText.Trim() Then
                                row(StringTable.GetString(10429)) = If(invoiceNode.SelectSingleNode(StringTable.GetString(14228), nsManager)?.InnerText.Trim(), "")
                            Else
                                row(StringTable.GetString(10429)) = StringTable.GetString(14273)
                            End If
                        End If

                        row(StringTable.GetString(10452)) = If(invoiceNode.SelectSingleNode(StringTable.GetString(14276), nsManager)?.InnerText.Trim(), "")
                        ' The raw invoice XML, with a fixed prefix, is kept only in the copy
                        ' handed to the client. The column is dropped from the returned table
                        ' further down.
                        row(StringTable.GetString(10467)) = StringTable.GetString(14329) & invoiceNode.OuterXml

                        ' A missing node also takes this branch, because Nothing compares equal to
                        ' "". The DBNull fallback in the other branch therefore only guards the
                        ' node lookup.
                        If invoiceNode.SelectSingleNode(StringTable.GetString(9981), nsManager)?.InnerText.Trim() = "" Then
                            row(StringTable.GetString(10040)) = (EmbeddedResources.ReadInt32(3420) <> 0)
                        Else
                            Dim cancelNode As XmlNode = invoiceNode.SelectSingleNode(StringTable.GetString(9981), nsManager)
                            row(StringTable.GetString(10040)) = If(cancelNode Is Nothing, DBNull.Value, cancelNode.InnerText.Trim())
                        End If

                        row(StringTable.GetString(9012)) = sequence
                        row(StringTable.GetString(10350)) = ""
                        row(StringTable.GetString(10379)) = ""

                        ' The flag is set when either node holds its expected value. It is a
                        ' constant read from stored integers, just like the other flags.
                        Dim isMatchedType As Boolean = invoiceNode.SelectSingleNode(StringTable.GetString(10069), nsManager)?.InnerText.Trim() = StringTable.GetString(10134)
                        If isMatchedType Or invoiceNode.SelectSingleNode(StringTable.GetString(10143), nsManager)?.InnerText.Trim() = StringTable.GetString(10202) Then
                            row(StringTable.GetString(10209)) = (EmbeddedResources.ReadInt32(3440) <> 0)
                        Else
                            row(StringTable.GetString(10209)) = (EmbeddedResources.ReadInt32(3444) <> 0)
                        End If

                        dtData.Rows.Add(row)
                        ' The step is a stored integer, so sequence values are spaced by that
                        ' value, not necessarily by one.
                        sequence = sequence + EmbeddedResources.ReadInt32(3448)
                    Next
                Next

                ' The client receives a copy of the full table, including the key, raw-XML and
                ' helper columns, before any of them are removed from the returned table.
                _apiClient.SetResponseTable(dtData.Copy())

                ' Helper columns are removed only when caption and title both differ from the
                ' fixed strings. If either one matches, they stay in the returned table.
                If _apiClient.GetCaption() <> StringTable.GetString(8087) And _apiClient.GetTitle() <> StringTable.GetString(8116) Then
                    dtData.Columns.Remove(StringTable.GetString(10422))
                    dtData.Columns.Remove(StringTable.GetString(10319))
                    dtData.Columns.Remove(StringTable.GetString(10292))
                    dtData.Columns.Remove(StringTable.GetString(10258))
                    dtData.Columns.Remove(StringTable.GetString(10482))
                    dtData.Columns.Remove(StringTable.GetString(9919))
                    dtData.Columns.Remove(StringTable.GetString(9298))
                    dtData.Columns.Remove(StringTable.GetString(10350))
                    dtData.Columns.Remove(StringTable.GetString(10379))
                End If
                ' The raw-XML column is removed unconditionally. It therefore has to exist in the
                ' schema copied at the start.
                dtData.Columns.Remove(StringTable.GetString(10467))

                ' SetOrdinal works by position, and positions shift after the removals above.
                ' These stored indexes only point at the intended columns for the schema left at
                ' this point, so adding or removing a column changes what they move.
                dtData.Columns(EmbeddedResources.ReadInt32(3472)).SetOrdinal(EmbeddedResources.ReadInt32(3476))
                dtData.Columns(EmbeddedResources.ReadInt32(3480)).SetOrdinal(EmbeddedResources.ReadInt32(3484))
                dtData.Columns(EmbeddedResources.ReadInt32(3488)).SetOrdinal(EmbeddedResources.ReadInt32(3492))
                dtData.Columns(EmbeddedResources.ReadInt32(3496)).SetOrdinal(EmbeddedResources.ReadInt32(3500))
                dtData.Columns(EmbeddedResources.ReadInt32(3504)).SetOrdinal(EmbeddedResources.ReadInt32(3508))
                dtData.Columns(EmbeddedResources.ReadInt32(3512)).SetOrdinal(EmbeddedResources.ReadInt32(3516))

                ' Caption changes only the display text, and ColumnName stays the same, so later
                ' lookups by name still work. Every column captioned here must survive the
                ' removals above, or Columns(name) returns Nothing and the assignment throws.
                dtData.Columns(StringTable.GetString(10242)).Caption = StringTable.GetString(14410)
                dtData.Columns(StringTable.GetString(9202)).Caption = StringTable.GetString(10507)
                dtData.Columns(StringTable.GetString(9962)).Caption = StringTable.GetString(10520)
                dtData.Columns(StringTable.GetString(9374)).Caption = StringTable.GetString(10543)
                dtData.Columns(StringTable.GetString(10429)).Caption = StringTable.GetString(14425)
                dtData.Columns(StringTable.GetString(9403)).Caption = StringTable.GetString(10562)
                dtData.Columns(StringTable.GetString(9459)).Caption = StringTable.GetString(14438)
                dtData.Columns(StringTable.GetString(9473)).Caption = StringTable.GetString(14443)
                dtData.Columns(StringTable.GetString(10452)).Caption = StringTable.GetString(14456)
                dtData.Columns(StringTable.GetString(10040)).Caption = StringTable.GetString(10585)
                dtData.Columns(StringTable.GetString(9501)).Caption = StringTable.GetString(10608)
                dtData.Columns(StringTable.GetString(9545)).Caption = StringTable.GetString(10635)
                dtData.Columns(StringTable.GetString(9585)).Caption = StringTable.GetString(10664)
                dtData.Columns(StringTable.GetString(9639)).Caption = StringTable.GetString(10703)
                dtData.Columns(StringTable.GetString(9673)).Caption = StringTable.GetString(14473)
                dtData.Columns(StringTable.GetString(9723)).Caption = StringTable.GetString(10775)
                dtData.Columns(StringTable.GetString(9785)).Caption = StringTable.GetString(10818)
                dtData.Columns(StringTable.GetString(9841)).Caption = StringTable.GetString(10861)
                dtData.Columns(StringTable.GetString(9887)).Caption = StringTable.GetString(10892)
                dtData.Columns(StringTable.GetString(9934)).Caption = StringTable.GetString(1022)
                dtData.Columns(StringTable.GetString(10251)).Caption = StringTable.GetString(14514)
                dtData.Columns(StringTable.GetString(10265)).Caption = StringTable.GetString(7459)
                dtData.Columns(StringTable.GetString(10209)).Caption = StringTable.GetString(10917)
                tmp = dtData
            End If
        End If

        ' tmp is the one-cell code table, the one-cell category table, or the trimmed invoice
        ' table, depending on the branch taken above.
        Return tmp

    End Function

End Class
End Namespace
