Imports System.ComponentModel
Imports System.Xml
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase

    Partial Public Class DigitalCustomers

        <EditorBrowsable(EditorBrowsableState.Never)>
        Private Function BuildCancelHistoryTable() As DataTable
            ' Builds the digital customer table from the XML documents the source supplies. A
            ' placeholder table is returned instead when the path value matches a fixed string or
            ' the category code matches.
            Dim result As DataTable
            Dim table As DataTable = SingletonHolder38.Invoke()
            table = Marker078.Invoke(_dataSource.GetInventoryTable())
            SingletonHolder0292.Invoke(SingletonHolder0653.Invoke(table))
            Dim builder As ConnectionProbe = _dataSource.CreateBuilder()
            Dim queryService As DataQueryService = _dataSource.CreateEntry()
            Dim pathValue As Object = SingletonHolder0233.Invoke(_dataSource.GetPathValue())
            ' The path value is replaced by the query result only when both the caption check and
            ' the title check give their expected results. If either one differs, the value read
            ' from the source is kept.
            If SingletonHolder23.Compare(_dataSource.GetCaption(), StringTable.GetString(8087), EmbeddedResources.ReadInt32(202432) <> 0) = EmbeddedResources.ReadInt32(202436) And SingletonHolder23.Compare(_dataSource.GetTitle(), StringTable.GetString(8116), EmbeddedResources.ReadInt32(202440) <> 0) = EmbeddedResources.ReadInt32(202444) Then pathValue = queryService.BuildCredentialToken(_dataSource.GetCaption(), _dataSource.GetTitle())

            Dim emptyTable As DataTable
            Dim lastIndex As Integer
            Dim doc As XmlDocument
            Dim nsManager As XmlNamespaceManager
            Dim rowNumber As Integer
            Dim nodes As XmlNodeList

            ' This placeholder branch builds a separate table with one row and returns before any
            ' XML is read.
            If SingletonHolder0602.Invoke(pathValue, StringTable.GetString(941), EmbeddedResources.ReadInt32(202448) <> 0) Then
                emptyTable = SingletonHolder38.Invoke()
                Dim emptyColumn As DataColumn = SingletonHolder1342.Invoke(SingletonHolder09.Invoke(emptyTable))
                Marker048.Invoke(SingletonHolder0653.Invoke(emptyTable), ObjectArrayFactory.Create(EmbeddedResources.ReadInt32(202452)))
                SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(emptyTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(emptyTable)) - EmbeddedResources.ReadInt32(202456)), EmbeddedResources.ReadInt32(202460), DataQueryService.CategoryCode)
                result = emptyTable
            Else
                ' The category check runs only when the path value did not already select a
                ' placeholder, so the path check takes priority.
                If SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                    emptyTable = SingletonHolder38.Invoke()
                    Dim categoryColumn As DataColumn = SingletonHolder1342.Invoke(SingletonHolder09.Invoke(emptyTable))
                    Marker048.Invoke(SingletonHolder0653.Invoke(emptyTable), ObjectArrayFactory.Create(EmbeddedResources.ReadInt32(202464)))
                    SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(emptyTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(emptyTable)) - EmbeddedResources.ReadInt32(202468)), EmbeddedResources.ReadInt32(202472), DataQueryService.CategoryCode)
                    result = emptyTable
                Else
                    Try
                        SingletonHolder01.Invoke(SingletonHolder09.Invoke(table), StringTable.GetString(9012))
                    Catch ex As Exception
                    End Try
                    result = DataTableHolder.Table
                    SingletonHolder0292.Invoke(SingletonHolder0653.Invoke(table))
                    lastIndex = SingletonHolder0622.Invoke(_dataSource.GetRowList()) - EmbeddedResources.ReadInt32(202476)
                    For i As Integer = EmbeddedResources.ReadInt32(202480) To lastIndex Step EmbeddedResources.ReadInt32(202488)
                        doc = SingletonHolder1183.Invoke()
                        doc = XmlDocumentCaster.Cast(Marker080.Invoke(_dataSource.GetRowList(), i))
                        nsManager = SingletonHolder013.Invoke(Marker145.Invoke(doc))
                        SingletonHolder1353.Invoke(nsManager, StringTable.GetString(8611), StringTable.GetString(229961))
                        ' The running number is read from the table again for each document, so
                        ' every document starts from the table's current state rather than from a
                        ' shared counter.
                        rowNumber = SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(table))
                        nodes = SingletonHolder0853.Invoke(SingletonHolder0952.Invoke(doc), StringTable.GetString(233846), nsManager)
                        ' A document with no matching nodes adds no rows and leaves the running
                        ' number unchanged.
                        For Each node As XmlNode In nodes
                            Dim row As DataRow = SingletonHolder0502.Invoke(table)

                            Dim firstColumn As String = StringTable.GetString(233945)
                            Dim firstNode As XmlNode = SingletonHolder124.Invoke(node, StringTable.GetString(233956), nsManager)
                            Dim firstValue As Object
                            ' A missing child node and a node that yields Nothing are treated
                            ' alike.
                            If firstNode Is Nothing Then
                                firstValue = Nothing
                            Else
                                firstValue = Marker057.Invoke(Marker149.Invoke(firstNode))
                            End If
                            ' Nothing is turned into DBNull.Value so that the column receives a
                            ' database null.
                            If firstValue Is Nothing Then
                                firstValue = DBNull.Value
                            End If
                            Marker023.Invoke(row, firstColumn, SingletonHolder0233.Invoke(firstValue))

                            Dim secondColumn As String = StringTable.GetString(220616)
                            Dim secondNode As XmlNode = SingletonHolder124.Invoke(node, StringTable.GetString(233971), nsManager)
                            Dim secondValue As Object
                            If secondNode Is Nothing Then
                                secondValue = Nothing
                            Else
                                secondValue = Marker057.Invoke(Marker149.Invoke(secondNode))
                            End If
                            If secondValue Is Nothing Then
                                secondValue = DBNull.Value
                            End If
                            Marker023.Invoke(row, secondColumn, SingletonHolder0233.Invoke(secondValue))

                            Dim thirdColumn As String = StringTable.GetString(19203)
                            Dim thirdNode As XmlNode = SingletonHolder124.Invoke(node, StringTable.GetString(19387), nsManager)
                            Dim thirdValue As Object
                            If thirdNode Is Nothing Then
                                thirdValue = Nothing
                            Else
                                thirdValue = Marker057.Invoke(Marker149.Invoke(thirdNode))
                            End If
                            If thirdValue Is Nothing Then
                                thirdValue = DBNull.Value
                            End If
                            Marker023.Invoke(row, thirdColumn, SingletonHolder0233.Invoke(thirdValue))

                            ' The running number goes into the same column handled at the start of
                            ' this branch and again after the loop.
                            Marker023.Invoke(row, StringTable.GetString(9012), rowNumber)
                            Marker121.Invoke(SingletonHolder0653.Invoke(table), row)
                            ' The number is advanced only after the row has been added, so a node
                            ' that fails before this point does not use up a number.
                            rowNumber = rowNumber + EmbeddedResources.ReadInt32(202484)
                        Next
                    Next
                    ' The source receives the filled table before the final column step runs on
                    ' it.
                    _dataSource.SetProductsSource(Marker078.Invoke(table))
                    SingletonHolder0633.Invoke(Marker012.Invoke(SingletonHolder09.Invoke(table), StringTable.GetString(9012)), EmbeddedResources.ReadInt32(202492))
                    result = table
                End If
            End If
            Return result
        End Function

    End Class

End Namespace
