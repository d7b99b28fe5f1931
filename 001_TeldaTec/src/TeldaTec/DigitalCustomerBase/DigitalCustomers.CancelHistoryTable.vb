' Builds a DataTable from the XML documents held by _dataSource, starting from a copy of the
' inventory table's columns with its rows cleared. A value from _dataSource's path may be replaced
' by a token built from its caption and title. That value, or DataQueryService.CategoryCode, can
' short-circuit the build and return a one-column, one-row table instead. Otherwise each XML
' document is queried through a namespace manager, and each matched node becomes a row with three
' trimmed child values and a running number. A copy goes to SetProductsSource before the number
' column is moved and the table returned.
Imports System.ComponentModel
Imports System.Xml
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase

    Partial Public Class DigitalCustomers

        <EditorBrowsable(EditorBrowsableState.Never)>
        Private Function BuildCancelHistoryTable() As DataTable
            Dim result As DataTable
            Dim table As New DataTable
            ' Copy brings over the inventory table's schema and rows without touching the
            ' original; clearing the rows leaves only the columns to fill.
            table = _dataSource.GetInventoryTable().Copy()
            table.Rows.Clear()
            Dim builder As ConnectionProbe = _dataSource.CreateBuilder()
            Dim queryService As DataQueryService = _dataSource.CreateEntry()
            Dim pathValue As Object = SingletonHolder0233.Invoke(_dataSource.GetPathValue())
            ' Because And is used rather than AndAlso, both Compare calls always run; pathValue is
            ' replaced only when both results equal their stored values.
            If SingletonHolder23.Compare(_dataSource.GetCaption(), StringTable.GetString(8087), EmbeddedResources.ReadInt32(202432) <> 0) = EmbeddedResources.ReadInt32(202436) And SingletonHolder23.Compare(_dataSource.GetTitle(), StringTable.GetString(8116), EmbeddedResources.ReadInt32(202440) <> 0) = EmbeddedResources.ReadInt32(202444) Then pathValue = queryService.BuildCredentialToken(_dataSource.GetCaption(), _dataSource.GetTitle())

            Dim emptyTable As DataTable
            Dim lastIndex As Integer
            Dim doc As XmlDocument
            Dim nsManager As XmlNamespaceManager
            Dim rowNumber As Integer
            Dim nodes As XmlNodeList

            ' When this check on pathValue succeeds, the inventory schema is abandoned and a fresh
            ' one-column table is returned.
            If SingletonHolder0602.Invoke(pathValue, StringTable.GetString(941), EmbeddedResources.ReadInt32(202448) <> 0) Then
                emptyTable = New DataTable
                Dim emptyColumn As DataColumn = emptyTable.Columns.Add()
                ' The array is declared with an upper bound of the stored value minus one, so it
                ' holds exactly that many cells.
                emptyTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(202452) - 1) {})
                SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(emptyTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(emptyTable)) - EmbeddedResources.ReadInt32(202456)), EmbeddedResources.ReadInt32(202460), DataQueryService.CategoryCode)
                result = emptyTable
            Else
                ' This branch builds the same single-row table when the category code matches,
                ' before any XML is read.
                If SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                    emptyTable = New DataTable
                    Dim categoryColumn As DataColumn = emptyTable.Columns.Add()
                    emptyTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(202464) - 1) {})
                    SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(emptyTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(emptyTable)) - EmbeddedResources.ReadInt32(202468)), EmbeddedResources.ReadInt32(202472), DataQueryService.CategoryCode)
                    result = emptyTable
                Else
                    ' DataColumnCollection.Add throws DuplicateNameException when the name already
                    ' exists in the copied schema; swallowing it lets an existing column be
                    ' reused.
                    Try
                        table.Columns.Add(StringTable.GetString(9012))
                    Catch ex As Exception
                    End Try
                    result = Nothing
                    table.Rows.Clear()
                    ' The loop bounds and step are read at run time, so which entries of the row
                    ' list are visited depends on those stored values.
                    lastIndex = _dataSource.GetRowList().Count - EmbeddedResources.ReadInt32(202476)
                    For i As Integer = EmbeddedResources.ReadInt32(202480) To lastIndex Step EmbeddedResources.ReadInt32(202488)
                        doc = New XmlDocument
                        ' CType throws InvalidCastException if an entry in the row list is not an
                        ' XmlDocument.
                        doc = CType(_dataSource.GetRowList()(i), XmlDocument)
                        ' The manager is rebuilt for each document because it is bound to that
                        ' document's NameTable; the registered prefix lets the XPath queries below
                        ' resolve.
                        nsManager = New XmlNamespaceManager(doc.NameTable)
                        nsManager.AddNamespace(StringTable.GetString(8611), StringTable.GetString(229961))
                        ' Seeding from the current row count makes numbering continue across
                        ' documents instead of restarting for each one.
                        rowNumber = table.Rows.Count
                        nodes = doc.DocumentElement.SelectNodes(StringTable.GetString(233846), nsManager)
                        For Each node As XmlNode In nodes
                            Dim row As DataRow = table.NewRow()

                            Dim firstColumn As String = StringTable.GetString(233945)
                            Dim firstNode As XmlNode = node.SelectSingleNode(StringTable.GetString(233956), nsManager)
                            Dim firstValue As Object
                            ' A missing child node ends up as DBNull, while a present but empty
                            ' node stores an empty string, since Trim never returns Nothing.
                            If firstNode Is Nothing Then
                                firstValue = Nothing
                            Else
                                firstValue = Trim(firstNode.InnerText)
                            End If
                            If firstValue Is Nothing Then
                                firstValue = DBNull.Value
                            End If
                            ' Assigning by column name throws ArgumentException if the copied
                            ' schema lacks that column.
                            row(firstColumn) = firstValue

                            Dim secondColumn As String = StringTable.GetString(220616)
                            Dim secondNode As XmlNode = node.SelectSingleNode(StringTable.GetString(233971), nsManager)
                            Dim secondValue As Object
                            If secondNode Is Nothing Then
                                secondValue = Nothing
                            Else
                                secondValue = Trim(secondNode.InnerText)
                            End If
                            If secondValue Is Nothing Then
                                secondValue = DBNull.Value
                            End If
                            row(secondColumn) = secondValue

                            Dim thirdColumn As String = StringTable.GetString(19203)
                            Dim thirdNode As XmlNode = node.SelectSingleNode(StringTable.GetString(19387), nsManager)
                            Dim thirdValue As Object
                            If thirdNode Is Nothing Then
                                thirdValue = Nothing
                            Else
                                thirdValue = Trim(thirdNode.InnerText)
                            End If
                            If thirdValue Is Nothing Then
                                thirdValue = DBNull.Value
                            End If
                            row(thirdColumn) = thirdValue

                            ' The running number is written into the column added or reused above.
                            row(StringTable.GetString(9012)) = rowNumber
                            table.Rows.Add(row)
                            rowNumber = rowNumber + EmbeddedResources.ReadInt32(202484)
                        Next
                    Next
                    ' The copy is taken before SetOrdinal, so the stored table keeps the number
                    ' column where it was added, while the returned table has it moved.
                    _dataSource.SetProductsSource(table.Copy())
                    table.Columns(StringTable.GetString(9012)).SetOrdinal(EmbeddedResources.ReadInt32(202492))
                    result = table
                End If
            End If
            ' result is either one of the single-row tables or the filled table; every path
            ' assigns it.
            Return result
        End Function

    End Class

End Namespace
