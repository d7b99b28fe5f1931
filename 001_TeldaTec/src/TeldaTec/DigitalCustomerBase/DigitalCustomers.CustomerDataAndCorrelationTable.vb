' Builds a DataTable of customer entries out of the XML documents that _dataSource holds, and
' defines an immutable structure carrying one entry's many optional fields. The builder starts
' from an empty copy of the invoices table's schema and checks a result value from _dataSource,
' which it may first replace with a credential token. When that value, or
' DataQueryService.CategoryCode, matches a configured string, it returns a small single-column
' table prepared by helper calls. Otherwise it walks every document, selects entry nodes with a
' namespace manager and adds one row per node, filled with trimmed texts, one converted value, a
' parsed time and a running row number. The filled table is copied into _dataSource through
' SetInventorySource before its row-number column is moved and the table is returned.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports TeldaTec.DigitalCustomerBase.DigitalCustomers
Imports TeldaTec.Utilities
Imports myDATA_Framework
Imports Singletons

Namespace TeldaTec.DigitalCustomerBase
    Partial Public Class DigitalCustomers

#Region "Structures"

        ''' <summary>
        ''' Every field is ReadOnly and is set only by the Friend constructor, so a value cannot
        ''' change after it is built and only code in the same assembly can fill one in. A
        ''' default-initialized instance leaves every nullable field as Nothing.
        ''' </summary>
        Public Structure CustomerData

            Public ReadOnly dclID As Long?
            Public ReadOnly clientServiceType As Integer?
            Public ReadOnly creationDateTime As DateTime?
            Public ReadOnly branch As Integer?
            Public ReadOnly recurringService As Boolean?
            Public ReadOnly continuousService As Boolean?
            Public ReadOnly fromAgreedPeriodDate As DateTime?
            Public ReadOnly toAgreedPeriodDate As DateTime?
            Public ReadOnly mixedService As Boolean?
            Public ReadOnly customerVatNumber As String
            Public ReadOnly customerCountry As String
            Public ReadOnly transmissionFailure As Integer?
            Public ReadOnly correlatedDclId As Long?
            Public ReadOnly comments As String
            ''' <summary>
            ''' Unlike most fields this one is not nullable, so a default instance holds the enum's
            ''' zero value rather than Nothing.
            ''' </summary>
            Public ReadOnly useCase As ServiceType
            Public ReadOnly periodicity As Integer?
            Public ReadOnly continuousLeaseService As Boolean?
            Public ReadOnly periodicityOther As String
            Public ReadOnly lastUpdateID As Long?
            Public ReadOnly entryCompletion As Boolean?
            Public ReadOnly nonIssueInvoice As Boolean?
            Public ReadOnly amount As Double?
            Public ReadOnly completionDateTime As DateTime?
            Public ReadOnly isDiffVehReturnLocation As Boolean?
            Public ReadOnly vehicleReturnLocation As String
            Public ReadOnly providedServiceCategory As Integer?
            Public ReadOnly providedServiceCategoryOther As String
            Public ReadOnly invoiceKind As Integer?
            Public ReadOnly offSiteProvidedService As Integer?
            Public ReadOnly exitDateTime As DateTime?
            Public ReadOnly cooperatingVatNumber As String
            Public ReadOnly otherBranch As Integer?
            Public ReadOnly reasonNonIssueType As Integer?
            Public ReadOnly updatedComments As String
            Public ReadOnly invoiceCounterVatNumber As String
            Public ReadOnly invoiceCounterCountry As String


            ''' <summary>
            ''' Arguments map to fields strictly by position, in field order. Several neighbours
            ''' share a type, such as the two agreed-period dates, so swapping them at a call site
            ''' still compiles and silently stores each date in the other field.
            ''' </summary>
            Friend Sub New(sampleDclID As Long?, sampleClientServiceType As Integer?, sampleCreationDateTime As DateTime?, sampleBranch As Integer?, sampleRecurringService As Boolean?, sampleContinuousService As Boolean?, sampleFromAgreedPeriodDate As DateTime?, sampleToAgreedPeriodDate As DateTime?, sampleMixedService As Boolean?, sampleCustomerVatNumber As String, sampleCustomerCountry As String, sampleTransmissionFailure As Integer?, sampleCorrelatedDclId As Long?, sampleComments As String, sampleUseCase As ServiceType, samplePeriodicity As Integer?, sampleContinuousLeaseService As Boolean?, samplePeriodicityOther As String, sampleLastUpdateID As Long?, sampleEntryCompletion As Boolean?, sampleNonIssueInvoice As Boolean?, sampleAmount As Double?, sampleCompletionDateTime As DateTime?, sampleIsDiffVehReturnLocation As Boolean?, sampleVehicleReturnLocation As String, sampleProvidedServiceCategory As Integer?, sampleProvidedServiceCategoryOther As String, sampleInvoiceKind As Integer?, sampleOffSiteProvidedService As Integer?, sampleExitDateTime As DateTime?, sampleCooperatingVatNumber As String, sampleOtherBranch As Integer?, sampleReasonNonIssueType As Integer?, sampleUpdatedComments As String, sampleInvoiceCounterVatNumber As String, sampleInvoiceCounterCountry As String)
                dclID = sampleDclID
                clientServiceType = sampleClientServiceType
                creationDateTime = sampleCreationDateTime
                branch = sampleBranch
                recurringService = sampleRecurringService
                continuousService = sampleContinuousService
                fromAgreedPeriodDate = sampleFromAgreedPeriodDate
                toAgreedPeriodDate = sampleToAgreedPeriodDate
                mixedService = sampleMixedService
                customerVatNumber = sampleCustomerVatNumber
                customerCountry = sampleCustomerCountry
                transmissionFailure = sampleTransmissionFailure
                correlatedDclId = sampleCorrelatedDclId
                comments = sampleComments
                useCase = sampleUseCase
                periodicity = samplePeriodicity
                continuousLeaseService = sampleContinuousLeaseService
                periodicityOther = samplePeriodicityOther
                lastUpdateID = sampleLastUpdateID
                entryCompletion = sampleEntryCompletion
                nonIssueInvoice = sampleNonIssueInvoice
                amount = sampleAmount
                completionDateTime = sampleCompletionDateTime
                isDiffVehReturnLocation = sampleIsDiffVehReturnLocation
                vehicleReturnLocation = sampleVehicleReturnLocation
                providedServiceCategory = sampleProvidedServiceCategory
                providedServiceCategoryOther = sampleProvidedServiceCategoryOther
                invoiceKind = sampleInvoiceKind
                offSiteProvidedService = sampleOffSiteProvidedService
                exitDateTime = sampleExitDateTime
                cooperatingVatNumber = sampleCooperatingVatNumber
                otherBranch = sampleOtherBranch
                reasonNonIssueType = sampleReasonNonIssueType
                updatedComments = sampleUpdatedComments
                invoiceCounterVatNumber = sampleInvoiceCounterVatNumber
                invoiceCounterCountry = sampleInvoiceCounterCountry
            End Sub


        End Structure

#End Region

#Region "Functions"

        ''' <summary>
        ''' Private already keeps callers outside the class away; the attribute also hides the
        ''' member from IntelliSense listings.
        ''' </summary>
        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
        Private Function BuildCorrelationTable() As DataTable

            ' Each branch below assigns this before the single Return, so the caller gets either a
            ' status table or the filled customer table.
            Dim resultTable As DataTable
            Dim customerTable As New DataTable
            ' Copy gives a separate table with the invoices table's columns, and clearing its rows
            ' leaves a schema-only table. Rows added below therefore never touch _dataSource's own
            ' invoices table.
            customerTable = _dataSource.GetInvoicesTable().Copy()
            customerTable.Rows.Clear()
            Dim probe As ConnectionProbe = _dataSource.CreateBuilder()
            Dim queryService As DataQueryService = _dataSource.CreateEntry()
            ' This value decides the first branch below unless the caption and title check
            ' replaces it.
            Dim queryResult As Object = _dataSource.GetPathValue()

            ' Because the operator is And rather than AndAlso, both GetCaption and GetTitle run on
            ' every call. The token replaces queryResult only when both match their configured
            ' strings.
            If _dataSource.GetCaption() = StringTable.GetString(8087) And _dataSource.GetTitle() = StringTable.GetString(8116) Then queryResult = queryService.BuildCredentialToken(_dataSource.GetCaption(), _dataSource.GetTitle())

            ' queryResult is typed Object, so the comparison is resolved at run time. A match
            ' skips all XML processing.
            If queryResult = StringTable.GetString(941) Then

                Dim errorTable As New DataTable
                Dim errorColumn As DataColumn = errorTable.Columns.Add()
                ' The object array passed to Rows.Add has an embedded length and all of its
                ' elements are Nothing.
                Dim errorRow As DataRow = errorTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(202552) - 1) {})
                ' The helper chain receives the table, a count derived from it minus an embedded
                ' offset, an embedded value and DataQueryService.CategoryCode. Any return value is
                ' ignored, and the table itself becomes the result.
                SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(errorTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(errorTable)) - EmbeddedResources.ReadInt32(202556)), EmbeddedResources.ReadInt32(202560), DataQueryService.CategoryCode)
                resultTable = errorTable

            Else

                ' This second check only runs when queryResult did not match, and it leads to the
                ' same kind of status table built from separate embedded values.
                If SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then

                    Dim statusTable As New DataTable
                    Dim statusColumn As DataColumn = statusTable.Columns.Add()
                    Dim statusRow As DataRow = statusTable.Rows.Add(New Object(EmbeddedResources.ReadInt32(202564) - 1) {})
                    SingletonHolder1173.Invoke(Marker024.Invoke(SingletonHolder0653.Invoke(statusTable), SingletonHolder0363.Invoke(SingletonHolder0653.Invoke(statusTable)) - EmbeddedResources.ReadInt32(202568)), EmbeddedResources.ReadInt32(202572), DataQueryService.CategoryCode)
                    resultTable = statusTable

                Else

                    ' The empty Catch absorbs the exception DataTable raises when a column of that
                    ' name already exists, for instance when the invoices schema already has it.
                    ' It also hides any other failure here, in which case the assignment near the
                    ' end of the loop would throw instead.
                    Try
                        customerTable.Columns.Add(StringTable.GetString(9012))
                    Catch ex As Exception
                    End Try

                    resultTable = Nothing
                    customerTable.Rows.Clear()

                    ' When the start index is greater than lastIndex and the step is positive, the
                    ' loop body never runs and an empty table with the full schema is returned.
                    Dim lastIndex As Integer = _dataSource.GetRowList().Count - EmbeddedResources.ReadInt32(202576)

                    ' The bounds and step come from embedded values, and lastIndex is computed
                    ' from _dataSource.GetRowList(). Each index reads one element of that list
                    ' as an XmlDocument.
                    For index As Integer = EmbeddedResources.ReadInt32(202580) To lastIndex Step EmbeddedResources.ReadInt32(202608)

                        Dim document As New XmlDocument
                        ' CType raises InvalidCastException if a list element is not an
                        ' XmlDocument, which aborts the whole build.
                        document = CType(_dataSource.GetRowList()(index), XmlDocument)
                        ' Every XPath query below passes nsManager, so the prefixed names in those
                        ' expressions resolve against the namespace URI registered here.
                        Dim nsManager As New XmlNamespaceManager(document.NameTable)
                        nsManager.AddNamespace(StringTable.GetString(8611), StringTable.GetString(229961))
                        ' Taken from the current row count, so numbering carries on across
                        ' documents. If the first document added three rows, the second document's
                        ' first entry starts from 3.
                        Dim rowNumber As Integer = customerTable.Rows.Count
                        ' A document without a root element has no DocumentElement, so each one
                        ' must be loaded with content before it reaches this point.
                        Dim nodes As XmlNodeList = document.DocumentElement.SelectNodes(StringTable.GetString(236489), nsManager)

                        For Each entryNode As XmlNode In nodes

                            ' NewRow takes the table's schema, but the row only joins the table at
                            ' Rows.Add further down, after all of its fields are set.
                            Dim newRow As DataRow = customerTable.NewRow()

                            Dim fieldName1 As String = StringTable.GetString(231746)
                            Dim fieldNode1 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236612), nsManager)
                            Dim fieldValue1 As Object
                            ' A missing node becomes DBNull. A present node stores its trimmed
                            ' text, and because Trim never returns Nothing, an empty element
                            ' stores "" rather than DBNull.
                            If fieldNode1 Is Nothing Then
                                fieldValue1 = Nothing
                            Else
                                fieldValue1 = Trim(fieldNode1.InnerText)
                            End If
                            If fieldValue1 Is Nothing Then
                                fieldValue1 = DBNull.Value
                            End If
                            ' Indexing by name raises ArgumentException when the column is absent,
                            ' so every field name used here must exist in the copied invoices
                            ' schema.
                            newRow(fieldName1) = fieldValue1

                            ' The second to fifth fields repeat the same missing-to-DBNull rule,
                            ' each with its own column name and XPath string.
                            Dim fieldName2 As String = StringTable.GetString(236649)
                            Dim fieldNode2 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236672), nsManager)
                            Dim fieldValue2 As Object
                            If fieldNode2 Is Nothing Then
                                fieldValue2 = Nothing
                            Else
                                fieldValue2 = Trim(fieldNode2.InnerText)
                            End If
                            If fieldValue2 Is Nothing Then
                                fieldValue2 = DBNull.Value
                            End If
                            newRow(fieldName2) = fieldValue2

                            Dim fieldName3 As String = StringTable.GetString(1022)
                            Dim fieldNode3 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(13929), nsManager)
                            Dim fieldValue3 As Object
                            If fieldNode3 Is Nothing Then
                                fieldValue3 = Nothing
                            Else
                                fieldValue3 = Trim(fieldNode3.InnerText)
                            End If
                            If fieldValue3 Is Nothing Then
                                fieldValue3 = DBNull.Value
                            End If
                            newRow(fieldName3) = fieldValue3

                            Dim fieldName4 As String = StringTable.GetString(236699)
                            Dim fieldNode4 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236718), nsManager)
                            Dim fieldValue4 As Object
                            If fieldNode4 Is Nothing Then
                                fieldValue4 = Nothing
                            Else
                                fieldValue4 = Trim(fieldNode4.InnerText)
                            End If
                            If fieldValue4 Is Nothing Then
                                fieldValue4 = DBNull.Value
                            End If
                            newRow(fieldName4) = fieldValue4

                            Dim fieldName5 As String = StringTable.GetString(236753)
                            Dim fieldNode5 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236764), nsManager)
                            Dim fieldValue5 As Object
                            If fieldNode5 Is Nothing Then
                                fieldValue5 = Nothing
                            Else
                                fieldValue5 = Trim(fieldNode5.InnerText)
                            End If
                            If fieldValue5 Is Nothing Then
                                fieldValue5 = DBNull.Value
                            End If
                            newRow(fieldName5) = fieldValue5

                            Dim fieldName6 As String = StringTable.GetString(236791)
                            Dim fieldNode6 As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236816), nsManager)
                            Dim fieldText6 As String
                            If fieldNode6 Is Nothing Then
                                fieldText6 = Nothing
                            Else
                                fieldText6 = Trim(fieldNode6.InnerText)
                            End If
                            ' fieldText6 may be Nothing when the node is missing. The helper gets
                            ' it with two strings, two embedded integers and a third integer cast
                            ' to the CompareMethod enum, and a Nothing result is stored as DBNull.
                            Dim fieldValue6 As Object = SingletonHolder0703.Invoke(fieldText6, StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(202584), EmbeddedResources.ReadInt32(202588), CType(EmbeddedResources.ReadInt32(202592), CompareMethod))
                            If fieldValue6 Is Nothing Then
                                fieldValue6 = DBNull.Value
                            End If
                            newRow(fieldName6) = fieldValue6

                            Dim timeNode As XmlNode = entryNode.SelectSingleNode(StringTable.GetString(236857), nsManager)
                            Dim timeText As String
                            If timeNode Is Nothing Then
                                ' A missing time node falls back to StringHolder.Text rather than
                                ' Nothing, so the Substring call below is made on a string value.
                                timeText = StringHolder.Text
                            Else
                                timeText = Trim(timeNode.InnerText)
                            End If

                            Dim timeValue As TimeSpan? = Nothing
                            Try
                                ' Substring fails when the text is shorter than the embedded start
                                ' plus length, and TimeSpan.Parse fails on text that is not a
                                ' time. Both are swallowed, leaving timeValue empty. For example,
                                ' a slice of "08:05" parses to eight hours and five minutes.
                                timeValue = New TimeSpan?(TimeSpan.Parse(timeText.Substring(EmbeddedResources.ReadInt32(202596), EmbeddedResources.ReadInt32(202600))))
                            Catch ex As Exception
                            End Try

                            ' IsNothing is True for a Nullable without a value, so any parse
                            ' failure above ends up as DBNull.
                            If IsNothing(timeValue) Then
                                newRow(StringTable.GetString(236898)) = DBNull.Value
                            Else
                                ' The time is stored as text, so the slice "08:05" becomes
                                ' "08:05:00".
                                newRow(StringTable.GetString(236898)) = timeValue.ToString()
                            End If

                            ' The running number goes into the column ensured before the loop, so
                            ' every entry row carries its position.
                            newRow(StringTable.GetString(9012)) = rowNumber
                            customerTable.Rows.Add(newRow)
                            ' The counter advances by an embedded step per entry node, while the
                            ' next document restarts from the actual row count.
                            rowNumber = rowNumber + EmbeddedResources.ReadInt32(202604)

                        Next

                    Next

                    ' The copy is taken before the ordinal move, so the stored table keeps the
                    ' row-number column wherever Columns.Add placed it. Later edits to the
                    ' returned table do not reach the stored one.
                    _dataSource.SetInventorySource(customerTable.Copy())
                    ' SetOrdinal shifts the other columns to make room and raises
                    ' ArgumentOutOfRangeException if the embedded ordinal is outside the column
                    ' range.
                    customerTable.Columns(StringTable.GetString(9012)).SetOrdinal(EmbeddedResources.ReadInt32(202612))
                    resultTable = customerTable

                End If
            End If

            ' Either the single-column status table or the filled customer table comes back here.
            Return resultTable

        End Function

#End Region


    End Class

End Namespace
