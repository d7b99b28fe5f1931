Imports System.IO

Namespace Singletons
Partial Friend Class ConnectionProbe

    ''' <summary>
    ''' The E3 entries of one list (income or expense, by its selector) that belong to the invoice
    ''' type and name the category.
    ''' </summary>
    Friend Function DownloadList(ByVal invoiceType As String, ByVal category As String, ByVal list As String) As ArrayList
        Dim entries As New ArrayList
        For Each entry As String In DownloadPage(invoiceType, list)
            If entry.Contains(category) Then entries.Add(entry)
        Next
        Return entries
    End Function

    ''' <summary>
    ''' The "code=name" entries of a node's page, keyed and ordered by code.
    ''' </summary>
    Friend Function FetchPage(ByVal node As String) As SortedDictionary(Of String, Object)
        Dim names As New SortedDictionary(Of String, Object)
        For Each entry As String In DownloadPage(node, node)
            Dim separator As Integer = entry.IndexOf("=")
            If separator > 0 Then names(entry.Substring(0, separator)) = entry.Substring(separator + 1)
        Next
        Return names
    End Function

    Friend Function GetCheckInvoiceNames(ByVal sorted As Boolean) As String()
        Dim names As List(Of String) = FetchPage(TeldaTec.MyDataUtilities.dbTables.ConstClass.check_invoice_node).Values.Select(Function(v) CStr(v)).ToList()
        If sorted Then names.Sort()
        Return names.ToArray()
    End Function

    Friend Function GetSendInvoicesNames() As String()
        Return FetchPage(TeldaTec.MyDataUtilities.dbTables.ConstClass.sendInvoicesProcess).Values.Select(Function(v) CStr(v)).ToArray()
    End Function

    ''' <summary>
    ''' The built-in income (customer) and expense (vendor) combinations as one flat list of invoice
    ''' type, E3 code and category, a new list on each read.
    ''' </summary>
    Friend ReadOnly Property ListOfCustomercombg As ArrayList
        Get
            Return _parser.Explode(SingletonHolder014.Invoke())
        End Get
    End Property

    Friend ReadOnly Property ListOfVendorcombg As ArrayList
        Get
            Return _parser.Explode(SingletonHolder0163.Invoke())
        End Get
    End Property

    ' Whether the income (first) or expense (second) combinations hold the invoice type, E3 code
    ' and category.
    Private Function CompareByFirstMode(ByVal invoiceType As String, ByVal code As String, ByVal category As String, ByVal strict As Boolean, ByVal reserved As Boolean) As Boolean
        Return HasCombination(ListOfCustomercombg, invoiceType, code, category)
    End Function

    Private Function CompareBySecondMode(ByVal invoiceType As String, ByVal code As String, ByVal category As String, ByVal strict As Boolean, ByVal reserved As Boolean) As Boolean
        Return HasCombination(ListOfVendorcombg, invoiceType, code, category)
    End Function

    ' The same checks for an E3 code and category under any invoice type (an empty one).
    Private Function HasCustomerCodeAndCategory(ByVal invoiceType As String, ByVal code As String, ByVal category As String, ByVal overwrite As Boolean, ByVal reserved As Boolean) As Boolean
        Return CompareByFirstMode(invoiceType, code, category, overwrite, reserved)
    End Function

    Private Function HasVendorCodeAndCategory(ByVal invoiceType As String, ByVal code As String, ByVal category As String, ByVal overwrite As Boolean, ByVal reserved As Boolean) As Boolean
        Return CompareBySecondMode(invoiceType, code, category, overwrite, reserved)
    End Function

    Private Function HasCombination(ByVal combinations As ArrayList, ByVal invoiceType As String, ByVal code As String, ByVal category As String) As Boolean
        For i As Integer = 0 To combinations.Count - 3 Step 3
            If (invoiceType = "" OrElse MatchesEntry(CStr(combinations(i)), invoiceType)) AndAlso MatchesEntry(CStr(combinations(i + 1)), code) AndAlso MatchesEntry(CStr(combinations(i + 2)), category) Then Return True
        Next
        Return False
    End Function

    ' An entry of a list matches a value when they are equal without the list's brackets and quotes.
    Private Function MatchesEntry(ByVal entry As String, ByVal pattern As String) As Boolean
        Return entry.Trim("["c, "]"c, """"c, " "c) = pattern
    End Function

    Private Function HasMatchingEntry(ByVal entry As String, ByVal pattern As String) As Boolean
        Return entry.Split(","c).Any(Function(item) MatchesEntry(item, pattern))
    End Function

    ''' <summary>
    ''' Whether a downloaded list page of that name is in the local cache folder DownloadPage keeps.
    ''' </summary>
    Private Function CheckPageCache(ByVal pageName As String) As Boolean
        Return File.Exists(Environment.GetFolderPath(CType(EmbeddedResources.ReadInt32(198484), Environment.SpecialFolder)) & StringTable.GetString(216855) & StringTable.GetString(218123) & pageName)
    End Function

End Class
End Namespace
