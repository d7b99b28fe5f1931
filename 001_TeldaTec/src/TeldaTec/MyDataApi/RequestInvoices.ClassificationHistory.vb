' Flattens the XML documents held by the API client into one DataTable. Each row pairs header
' values read from a matched node with one of the detail rows that GetDetailsTable returns for
' that node. Each document is searched with two XPath expressions that pick two kinds of nodes.
' Both kinds fill the same columns and are told apart only by the constant written to the last
' column. The namespace manager built for each document is shared by the node search and by every
' single-node lookup beneath it.
Imports System.Xml

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    ''' <summary>
    ''' Builds a new table on each call and writes nothing back to the class. With no documents or
    ''' no matched nodes, the result has all fourteen columns and zero rows. Each matched node
    ''' yields max(1, detail rows) rows: a node with 3 detail rows gives 3 rows that repeat the same
    ''' header values, and a node with none gives 1.
    ''' </summary>
    Private Function BuildClassificationHistoryTable() As DataTable

        Dim dt As DataTable = New DataTable(My.Resources.Sql_db.s19424)

        ' The first five columns hold values taken from the matched node itself. The DataTable
        ' converts text stored into the Long columns, so node text that does not parse as a number
        ' makes the assignment throw.
        Dim col_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19180, GetType(Long))
        Dim col_MARK_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19455, GetType(Long))
        Dim col_CANCEL_MARK_AA_SIALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s1031, GetType(String))
        Dim col_UID_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19492, GetType(String))
        Dim col_UID_CC_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19523, GetType(String))

        ' These columns are filled from the detail table by name, so GetDetailsTable's result must
        ' contain each of these names except the last one, which always receives a constant.
        Dim col_COUNTERPARTY_NAME_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19568, GetType(Integer))
        Dim col_COUNTERPARTY_EMAIL_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19589, GetType(Double))
        Dim col_COUNTERPARTY_PHONE_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19602, GetType(Double))
        Dim col_COUNTERPARTY_ADDRESS_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19621, GetType(Integer))
        Dim col_COUNTERPARTY_ACTIVITY_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19644, GetType(Integer))
        Dim col_COUNTERPARTY_COUNTRY_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19685, GetType(String))
        Dim col_COUNTERPARTY_BRANCH_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19730, GetType(String))
        Dim col_COUNTERPARTY_BRANCH_DESC_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19767, GetType(String))
        Dim col_COUNTERPARTY_POSTAL_AA_SALES_INVOICES As DataColumn = dt.Columns.Add(My.Resources.Sql_db.s19802, GetType(String))

        Dim uEngGrK As New Singletons.ConnectionProbe()
        dt.Rows.Clear()

        ' This is the upper bound of the index loop. An empty list gives -1, and the loop body
        ' never runs.
        Dim cnt As Integer = _apiClient.GetRowList().Count - 1

        For m As Integer = 0 To cnt Step 1
            Dim doc As XmlDocument = New XmlDocument

            ' Each list item must be an XmlDocument; any other type makes CType throw
            ' InvalidCastException.
            doc = CType(_apiClient.GetRowList()(m), XmlDocument)
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)

            ' The prefixes are registered before any query because the XPath expressions below use
            ' them, and a query with an unregistered prefix fails.
            nsmgr.AddNamespace(My.Resources.Sql_db.s8611, My.Resources.Sql_db.s8614)
            nsmgr.AddNamespace(My.Resources.Sql_db.s8691, My.Resources.Sql_db.s8694)
            nsmgr.AddNamespace(My.Resources.Sql_db.s8797, My.Resources.Sql_db.s8800)

            ' This selects the first kind of node. The second kind is searched later in the same
            ' document, so within one document all rows of the first kind come before those of the
            ' second.
            Dim nl As XmlNodeList = doc.DocumentElement.SelectNodes(My.Resources.Sql_db.s19811, nsmgr)

            For Each nd As XmlNode In nl

                ' The node's inner XML, prefixed with a fixed string, is the whole input to the
                ' detail lookup, so two nodes with identical inner XML get the same detail rows.
                Dim tbl As DataTable = GetDetailsTable(My.Resources.Sql_db.s14329 & nd.InnerXml)
                Dim max2 As Integer = tbl.Rows.Count - 1

                For t1 As Integer = 0 To max2 Step 1

                    ' Each detail row adds one output row. The new row is always last, so Count -
                    ' 1 addresses it in the assignments that follow.
                    dt.Rows.Add()

                    ' When the child node is missing, the null-conditional result is Nothing and
                    ' If stores DBNull instead. Text that is present is trimmed before it is
                    ' stored.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19180) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19928, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19455) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19955, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s1031) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19996, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    ' These two columns fall back to a resource string, not DBNull, when the child
                    ' node is missing.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19492) = If(nd.SelectSingleNode(My.Resources.Sql_db.s20031, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19523) = If(nd.SelectSingleNode(My.Resources.Sql_db.s20066, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)

                    ' Detail values are copied as they are, including DBNull, and converted to
                    ' this table's column types on assignment.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19568) = tbl.Rows(t1)(My.Resources.Sql_db.s19568)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19589) = tbl.Rows(t1)(My.Resources.Sql_db.s19589)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19602) = tbl.Rows(t1)(My.Resources.Sql_db.s19602)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19621) = tbl.Rows(t1)(My.Resources.Sql_db.s19621)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19644) = tbl.Rows(t1)(My.Resources.Sql_db.s19644)
                    ' If substitutes an empty string only when the cell value is Nothing.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19730) = If(tbl.Rows(t1)(My.Resources.Sql_db.s19730), "")
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19685) = If(tbl.Rows(t1)(My.Resources.Sql_db.s19685), "")
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19767) = tbl.Rows(t1)(My.Resources.Sql_db.s19767)
                    ' This constant marks the row as coming from the first kind of node; the
                    ' second loop writes a different one.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19802) = My.Resources.Sql_db.s20115

                Next

                ' Without this fallback, a node with no detail rows would not appear in the
                ' result. The row added here leaves its detail columns unset, so they read as
                ' DBNull.
                If tbl.Rows.Count = 0 Then

                    dt.Rows.Add()

                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19180) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19928, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19455) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19955, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s1031) = If(nd.SelectSingleNode(My.Resources.Sql_db.s19996, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19492) = If(nd.SelectSingleNode(My.Resources.Sql_db.s20031, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19523) = If(nd.SelectSingleNode(My.Resources.Sql_db.s20066, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19802) = My.Resources.Sql_db.s20115

                End If
            Next

            ' This selects the second kind of node. It is read through its own set of child XPath
            ' expressions but fills the same columns as the first kind.
            Dim nl2 As XmlNodeList = doc.DocumentElement.SelectNodes(My.Resources.Sql_db.s20128, nsmgr)

            For Each nd2 As XmlNode In nl2

                ' Details for this kind come from GetDetailsTable too, keyed the same way as
                ' for the first kind.
                Dim tbl2 As DataTable = GetDetailsTable(My.Resources.Sql_db.s14329 & nd2.InnerXml)
                Dim max3 As Integer = tbl2.Rows.Count - 1

                For t2 As Integer = 0 To max3 Step 1

                    dt.Rows.Add()

                    ' Same header columns as above, taken from different child paths, with the
                    ' same DBNull and resource-string fallbacks.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19180) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20253, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19455) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20280, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s1031) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20321, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19492) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20356, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19523) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20391, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)

                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19568) = tbl2.Rows(t2)(My.Resources.Sql_db.s19568)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19589) = tbl2.Rows(t2)(My.Resources.Sql_db.s19589)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19602) = tbl2.Rows(t2)(My.Resources.Sql_db.s19602)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19621) = tbl2.Rows(t2)(My.Resources.Sql_db.s19621)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19644) = tbl2.Rows(t2)(My.Resources.Sql_db.s19644)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19730) = If(tbl2.Rows(t2)(My.Resources.Sql_db.s19730), "")
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19685) = If(tbl2.Rows(t2)(My.Resources.Sql_db.s19685), "")
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19767) = tbl2.Rows(t2)(My.Resources.Sql_db.s19767)
                    ' This marker for the second kind is the only value that separates the two
                    ' kinds in the combined table.
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19802) = My.Resources.Sql_db.s20440

                Next

                ' Same one-row fallback as for the first kind, so nodes of this kind also appear
                ' at least once.
                If tbl2.Rows.Count = 0 Then

                    dt.Rows.Add()

                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19180) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20253, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19455) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20280, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s1031) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20321, nsmgr)?.InnerText.Trim(), CObj(DBNull.Value))
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19492) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20356, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19523) = If(nd2.SelectSingleNode(My.Resources.Sql_db.s20391, nsmgr)?.InnerText.Trim(), My.Resources.Sql_db.s14273)
                    dt.Rows(dt.Rows.Count - 1)(My.Resources.Sql_db.s19802) = My.Resources.Sql_db.s20440

                End If
            Next
        Next

        ' Rows were added through Rows.Add and never accepted, so each has RowState Added when
        ' returned.
        Return dt
    End Function


End Class
End Namespace
