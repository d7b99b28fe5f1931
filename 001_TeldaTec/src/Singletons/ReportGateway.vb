Imports System.Xml

Namespace Singletons
''' <summary>
''' The state one request, service or terminal works from: each value is stored by its Set member
''' and read back by its Get member. The two factories hand out a DataQueryService and a
''' ConnectionProbe; neither is made here before it is asked for, since a ConnectionProbe makes a
''' ReportGateway of its own.
''' </summary>
Partial Friend Class ReportGateway

    Private _path As Object
    Private _caption As String
    Private _title As String
    Private _header As String
    Private _query As String
    Private _format As String
    ''' <summary>
    ''' Held as Object, so any value can be stored here. Initialize puts a boxed False in it.
    ''' </summary>
    Private _testMode As Object
    Private _userId As String
    Private _subscriptionKey As String
    Private _vatNumber As String
    ''' <summary>
    ''' After Initialize this starts as Nothing, while the string fields start as "". A reader can
    ''' therefore test for Nothing to see that no message was stored.
    ''' </summary>
    Private _error As Object
    Private _response As String
    ''' <summary>
    ''' Holds XmlDocument pages. SetBoxedValue appends to it, so it grows with each call until
    ''' Initialize replaces it with a new empty list.
    ''' </summary>
    Private _pages As ArrayList
    Private _salesTable As DataTable
    Private _accountsTable As DataTable
    Private _responseTable As DataTable
    Private _invoicesTable As DataTable
    Private _inventoryTable As DataTable
    Private _state As String
    Private _context As String
    Private _groupKey As String
    Private _identifier As String
    Private _sortKey As String
    Private _hint As String
    Private _clientId As String
    Private _clientSecret As String
    ' Exchange-rate request and reply values.
    Private _count As Integer
    Private _key As String
    Private _code As String
    Private _amount As Object
    Private _startDate As Object
    Private _rawValue As String
    ''' <summary>
    ''' These are fixed-size slot arrays, twelve strings and four objects. Each slot belongs to one
    ''' setter and getter pair below, and Initialize sets both sizes.
    ''' </summary>
    Private _replyTexts As String()
    Private _replyObjects As Object()

    ''' <summary>
    ''' Construction runs Initialize, so every getter has a value from the start: "" or an empty
    ''' table, except the Object fields left as Nothing.
    ''' </summary>
    Friend Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Forgets every stored value.
    ''' </summary>
    Friend Sub Initialize()
        ' Every container is replaced with a new instance rather than cleared. A table, list or
        ' array a caller obtained earlier keeps its old contents and is no longer the one this
        ' object reads or writes.
        _path = "" : _caption = "" : _title = "" : _header = "" : _query = "" : _format = ""
        _testMode = False : _userId = "" : _subscriptionKey = "" : _vatNumber = "" : _error = Nothing : _response = ""
        _pages = New ArrayList
        _salesTable = New DataTable : _accountsTable = New DataTable : _responseTable = New DataTable
        _invoicesTable = New DataTable : _inventoryTable = New DataTable
        _state = "" : _context = "" : _groupKey = "" : _identifier = "" : _sortKey = "" : _hint = "" : _clientId = "" : _clientSecret = ""
        _count = 0 : _key = "" : _code = "" : _amount = Nothing : _startDate = Nothing : _rawValue = ""
        ' New String(11) gives twelve elements, indices 0 to 11, for SetNote through SetLocation.
        ' New Object(3) gives four, for SetProperties through SetWrappedValue. A further reply
        ' field needs its bound raised here as well.
        _replyTexts = New String(11) {} : _replyObjects = New Object(3) {}
    End Sub

    ''' <summary>
    ''' Each call makes a new DataQueryService that holds this instance, so it sees values stored
    ''' here later. CreateRecord passes such a service to each TaxRegistryRecord.
    ''' </summary>
    Friend Function CreateEntry() As DataQueryService
        Return New DataQueryService(Me)
    End Function

    ''' <summary>
    ''' The probe is built without a reference to this instance, so values stored here do not reach
    ''' it through this call.
    ''' </summary>
    Friend Function CreateBuilder() As ConnectionProbe
        Return New ConnectionProbe()
    End Function

    ' The licence service's answer for the user and key.
    Friend Sub SetPath(value As Object)
        ' Stored as Object. BuildCancelHistoryTable reads it through GetPathValue and may swap its
        ' local copy for a credential token, which is not written back here.
        _path = value
    End Sub
    Friend Function GetPathValue() As Object
        Return _path
    End Function

    ' The licence user.
    Friend Sub SetDescription(value As String)
        ' SetDescription and GetCaption share the licence user. BuildCancelHistoryTable passes it,
        ' together with the key from GetTitle, to BuildCredentialToken.
        _caption = value
    End Sub
    Friend Function GetCaption() As String
        Return _caption
    End Function

    ' The licence key.
    Friend Sub SetSource(value As String)
        _title = value
    End Sub
    Friend Function GetTitle() As String
        Return _title
    End Function

    ' The licence date.
    Friend Sub SetTarget(value As String)
        _header = value
    End Sub
    Friend Function GetHeaderValue() As String
        Return _header
    End Function

    ' The licence database's server and name.
    Friend Sub SetQuery(value As String)
        _query = value
    End Sub
    Friend Function GetQuery() As String
        Return _query
    End Function

    Friend Sub SetFormat(value As String)
        _format = value
    End Sub
    Friend Function GetFormat() As String
        Return _format
    End Function

    ' Whether the test environment is used.
    Friend Sub SetTitle(value As Object)
        ' SetTitle writes the test-mode flag, not _title, and GetDefaultLabel reads it back.
        _testMode = value
    End Sub
    Friend Function GetDefaultLabel() As Object
        Return _testMode
    End Function

    ' The service's user id.
    Friend Sub SetHeader(value As String)
        ' The user id comes back through GetDefaultKey, and the subscription key set by SetFooter
        ' comes back through GetDefaultName.
        _userId = value
    End Sub
    Friend Function GetDefaultKey() As String
        Return _userId
    End Function

    ' The service's subscription key.
    Friend Sub SetFooter(value As String)
        _subscriptionKey = value
    End Sub
    Friend Function GetDefaultName() As String
        Return _subscriptionKey
    End Function

    ' The entity's VAT number.
    Friend Sub SetName(value As String)
        _vatNumber = value
    End Sub
    Friend Function GetDefaultNote() As String
        Return _vatNumber
    End Function

    ' The last error or status message.
    Friend Sub SetSeparator(value As Object)
        _error = value
    End Sub
    Friend Function GetMetaValue() As Object
        Return _error
    End Function

    ' The last raw response.
    Friend Sub SetCaption(value As String)
        _response = value
    End Sub
    Friend Function GetDefaultValue() As String
        Return _response
    End Function

    ' The response pages, one XmlDocument each.
    Friend Sub SetBoxedValue(value As XmlDocument)
        ' Appends rather than replaces, so the pages of one response stay in call order.
        ' BuildCancelHistoryTable walks the list by index, so that order is the order rows are
        ' built in.
        _pages.Add(value)
    End Sub
    ''' <summary>
    ''' Returns the list itself, so items a caller adds or removes are what later readers see.
    ''' </summary>
    Friend Function GetRowList() As ArrayList
        Return _pages
    End Function

    Friend Sub SetSalesSource(value As DataTable)
        _salesTable = value
    End Sub
    Friend Function GetSalesTable() As DataTable
        Return _salesTable
    End Function

    ''' <summary>
    ''' SetInvoicesSource fills the table GetAccountsTable returns. SetInventorySource fills the one
    ''' GetInvoicesTable returns. Each pair follows its shared field, not its name.
    ''' </summary>
    Friend Sub SetInvoicesSource(value As DataTable)
        _accountsTable = value
    End Sub
    Friend Function GetAccountsTable() As DataTable
        Return _accountsTable
    End Function

    Friend Sub SetResponseTable(value As DataTable)
        _responseTable = value
    End Sub
    Friend Function GetResponseTable() As DataTable
        Return _responseTable
    End Function

    Friend Sub SetInventorySource(value As DataTable)
        _invoicesTable = value
    End Sub
    Friend Function GetInvoicesTable() As DataTable
        Return _invoicesTable
    End Function

    ''' <summary>
    ''' BuildCancelHistoryTable copies GetInventoryTable's table as its template and stores its
    ''' filled copy back through this setter. A later run therefore starts from a template that
    ''' already has the running-number column.
    ''' </summary>
    Friend Sub SetProductsSource(value As DataTable)
        _inventoryTable = value
    End Sub
    Friend Function GetInventoryTable() As DataTable
        Return _inventoryTable
    End Function

    ' A terminal's "time, provider, customer" record.
    Friend Sub SetDisplayName(value As String)
        _state = value
    End Sub
    Friend Function GetStateValue() As String
        Return _state
    End Function

    Friend Sub SetLinkTarget(value As String)
        _context = value
    End Sub
    Friend Function GetContextValue() As String
        Return _context
    End Function

    ''' <summary>
    ''' SetGroupKey and SetIdentifier store their values. Further down, SetAlignment writes the
    ''' client id and SetFilterText the client secret.
    ''' </summary>
    Friend Sub SetGroupKey(value As String)
        _groupKey = value
    End Sub

    Friend Sub SetIdentifier(value As String)
        _identifier = value
    End Sub

    Friend Sub SetAlignment(value As String)
        _clientId = value
    End Sub

    Friend Sub SetFilterText(value As String)
        _clientSecret = value
    End Sub

    ' A provider's "time,token" record.
    Friend Sub SetSortKey(value As String)
        _sortKey = value
    End Sub
    Friend Function GetTempValue() As String
        Return _sortKey
    End Function

    ' The reply of a VAT-number lookup.
    Friend Sub SetHint(value As String)
        _hint = value
    End Sub
    Friend Function GetDataValue() As String
        Return _hint
    End Function

    ' An exchange-rate request: method, base and target currency, amount, start date and reply.
    Friend Sub SetCount(value As Integer)
        ' SetCount and GetStatusValue share the request method, an Integer that Initialize sets to
        ' 0.
        _count = value
    End Sub
    Friend Function GetStatusValue() As Integer
        Return _count
    End Function

    ''' <summary>
    ''' The base currency is read back by GetTypeValue. The target currency, set by SetCode, is read
    ''' back by GetLocationValue.
    ''' </summary>
    Friend Sub SetKey(value As String)
        _key = value
    End Sub
    Friend Function GetTypeValue() As String
        Return _key
    End Function

    Friend Sub SetCode(value As String)
        _code = value
    End Sub
    Friend Function GetLocationValue() As String
        Return _code
    End Function

    ''' <summary>
    ''' Amount and start date are Objects left as Nothing by Initialize. A reader must allow for
    ''' Nothing until they are set.
    ''' </summary>
    Friend Sub SetAmount(value As Object)
        _amount = value
    End Sub
    Friend Function GetParametersValue() As Object
        Return _amount
    End Function

    Friend Sub SetStartDate(value As Object)
        _startDate = value
    End Sub
    Friend Function GetPropertiesValue() As Object
        Return _startDate
    End Function

    ''' <summary>
    ''' The raw reply text, read back through GetUnitValue. The reply's separate fields go into the
    ''' slots below.
    ''' </summary>
    Friend Sub SetRawValue(value As String)
        _rawValue = value
    End Sub
    Friend Function GetUnitValue() As String
        Return _rawValue
    End Function

    ' The exchange-rate reply's fields, each stored under its setter and read back under its getter.
    Friend Sub SetNote(value As String)
        ' For example, SetNote and GetNameValue use index 0, SetStatus and GetCommentValue index
        ' 9, and SetLocation and GetSuffixValue index 11. Each pair reads exactly the slot its
        ' setter wrote.
        _replyTexts(0) = value
    End Sub
    Friend Function GetNameValue() As String
        Return _replyTexts(0)
    End Function
    Friend Sub SetComment(value As String)
        _replyTexts(1) = value
    End Sub
    Friend Function GetSourceValue() As String
        Return _replyTexts(1)
    End Function
    Friend Sub SetPrefix(value As String)
        _replyTexts(2) = value
    End Sub
    Friend Function GetTargetValue() As String
        Return _replyTexts(2)
    End Function
    Friend Sub SetSuffix(value As String)
        _replyTexts(3) = value
    End Sub
    Friend Function GetQueryValue() As String
        Return _replyTexts(3)
    End Function
    Friend Sub SetTag(value As String)
        _replyTexts(4) = value
    End Sub
    Friend Function GetFormatValue() As String
        Return _replyTexts(4)
    End Function
    Friend Sub SetCategory(value As String)
        _replyTexts(5) = value
    End Sub
    Friend Function GetLabelValue() As String
        Return _replyTexts(5)
    End Function
    Friend Sub SetOwner(value As String)
        _replyTexts(6) = value
    End Sub
    Friend Function GetKeyValue() As String
        Return _replyTexts(6)
    End Function
    Friend Sub SetRegion(value As String)
        _replyTexts(7) = value
    End Sub
    Friend Function GetCodeValue() As String
        Return _replyTexts(7)
    End Function
    Friend Sub SetUnit(value As String)
        _replyTexts(8) = value
    End Sub
    Friend Function GetNoteValue() As String
        Return _replyTexts(8)
    End Function
    Friend Sub SetStatus(value As String)
        _replyTexts(9) = value
    End Sub
    Friend Function GetCommentValue() As String
        Return _replyTexts(9)
    End Function
    Friend Sub SetType(value As String)
        _replyTexts(10) = value
    End Sub
    Friend Function GetPrefixValue() As String
        Return _replyTexts(10)
    End Function
    Friend Sub SetLocation(value As String)
        _replyTexts(11) = value
    End Sub
    Friend Function GetSuffixValue() As String
        Return _replyTexts(11)
    End Function
    ''' <summary>
    ''' The first three object slots take a Dictionary(Of String, Object) on the way in but are
    ''' returned as Object, so readers cast them back. Slot 3, set through SetWrappedValue, takes
    ''' any object.
    ''' </summary>
    Friend Sub SetProperties(value As Dictionary(Of String, Object))
        _replyObjects(0) = value
    End Sub
    Friend Function GetTagValue() As Object
        Return _replyObjects(0)
    End Function
    Friend Sub SetParameters(value As Dictionary(Of String, Object))
        _replyObjects(1) = value
    End Sub
    Friend Function GetCategoryValue() As Object
        Return _replyObjects(1)
    End Function
    Friend Sub SetOptions(value As Dictionary(Of String, Object))
        _replyObjects(2) = value
    End Sub
    Friend Function GetOwnerValue() As Object
        Return _replyObjects(2)
    End Function
    Friend Sub SetWrappedValue(value As Object)
        _replyObjects(3) = value
    End Sub
    Friend Function GetRegionValue() As Object
        Return _replyObjects(3)
    End Function

End Class
End Namespace
