Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports Singletons
Imports TeldaTec.Providers

Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

#Region "Settings"
    ' The register's settings: registry values under the program's key.
    Friend Shared ReadOnly Property SettingsKey As String = "HKEY_CURRENT_USER\Software\" & ApplicationSettings.AppName & "\DigitalCustomers"

    ''' <summary>
    ''' Each call opens the application settings and reads one value under SettingsKey, passing ""
    ''' as the default. Nothing is cached, so a changed registry value is seen on the next read.
    ''' </summary>
    Private Shared Function Setting(ByVal name As String) As String
        Return CStr(ApplicationSettings.Current.Open().ReadValue(SettingsKey, name, ""))
    End Function

    ' The settings the download reads by key, and the company's VAT number.
    Private ReadOnly Property Data As New RegisterSettings

    ''' <summary>
    ''' Every property here reads the registry through Setting when it is accessed, so an instance
    ''' holds no state of its own.
    ''' </summary>
    Friend NotInheritable Class RegisterSettings
        Friend ReadOnly Property Keys(ByVal name As String) As String
            Get
                Return Setting(name)
            End Get
        End Property

        Friend ReadOnly Property CompanyVATNumber As String
            Get
                Return Setting("CompanyVATNumber")
            End Get
        End Property
    End Class

    ' Whether the download writes its debug files.
    Private ReadOnly Property CreateDebugFiles As Integer
        Get
            ' Val reads only the leading number and gives 0 for empty or non-numeric text. CInt
            ' then rounds half to even, so "1" and "1x" give 1, "2.5" gives 2 and "2.7" gives 3. A
            ' value beyond the Integer range throws OverflowException.
            Return CInt(Val(Setting("CreateDebugFiles")))
        End Get
    End Property

    ' The customer register's database connection string.
    Private ReadOnly Property Connection As String
        Get
            ' Read afresh on every access. myConnection and PreviewInvoicesTask each read it here,
            ' so both see the current registry value.
            Return Setting("Connection")
        End Get
    End Property

    Private Const tblPayees As String = "Payees"
#End Region

#Region "Constants"
    ''' <summary>
    ''' These instance fields are set once, when the object is built. appendlog is Shared, cannot
    ''' reach them, and gets the temporary folder on its own.
    ''' </summary>
    Private ReadOnly gCRLF As String = vbCrLf
    Private ReadOnly tempPath As String = Path.GetTempPath()
    ''' <summary>
    ''' The text is looked up in StringTable once, at construction, not on each use.
    ''' </summary>
    Private ReadOnly DemoUser As String = StringTable.GetString(8087)
    Private Const ValidateId As String = "The demo user cannot send correlations."
    Private Const SendCustomerCorrelationsError As String = "SendCustomerCorrelationsError: "
    Private Const UnexpectedError As String = "Unexpected error while sending the correlations."
    Private Const UnComitted As String = "UnComitted"
    Private Const NoConnection As String = "No connection to the remote server."
#End Region

#Region "Validation export"
    ' The billing data of the export: nothing is gathered before the export is written.
    Private ReadOnly noOfBillingDataElements As Integer = 0
    Private ReadOnly SerialiseBillingData As String = ""
    Private ReadOnly CustomerXMLdata As String = ""
#End Region

#Region "Database"
    ''' <summary>
    ''' The connection string when the register's database can be opened, "connectError" when not.
    ''' </summary>
    Private Function myConnection() As String
        ' A throwaway connection is opened and disposed only to show the database is reachable.
        ' Any exception, including one from a malformed connection string, becomes the literal
        ' "connectError". Callers must compare against that text, because nothing is thrown.
        Try
            Using connection As New SqlConnection(Me.Connection)
                connection.Open()
            End Using
            ' Returns the string, not an open connection. It reads the registry a second time, so
            ' a value changed between the two reads is returned without having been tested.
            Return Me.Connection
        Catch ex As Exception
            Return "connectError"
        End Try
    End Function

    ''' <summary>
    ''' The query runs on a thread-pool thread and its scalar result is discarded. A failing query
    ''' faults the returned Task instead of throwing here, and PreviewInvoices is what waits on it.
    ''' </summary>
    Private Function PreviewInvoicesTask(ByVal sql As String) As Task
        Return Task.Run(Sub() SQLTools.ExecuteSQLScalar(Connection, sql))
    End Function

    Private Sub PreviewInvoices(ByVal previewTask As Task)
        ' Wait blocks the caller until the query ends and rethrows any fault wrapped in an
        ' AggregateException.
        previewTask.Wait()
    End Sub

    ''' <summary>
    ''' Every Get throws the exception that ProviderSettings.NotInSources builds. The four lookups
    ''' below behave the same way on every call.
    ''' </summary>
    Private ReadOnly Property GetPreviewInvoicesSQLString As String
        Get
            Throw ProviderSettings.NotInSources("The invoice preview query")
        End Get
    End Property

    Private Function IsSoloTrader(ByVal customerID As Long) As Boolean
        Throw ProviderSettings.NotInSources("The customer's trader type")
    End Function

    Private Function GetPayeeVAT(ByVal payeeID As Object) As String
        Throw ProviderSettings.NotInSources("The payee's VAT number")
    End Function

    Private Function GetPayeeBranch(ByVal payeeID As Object) As String
        Throw ProviderSettings.NotInSources("The payee's branch")
    End Function

    Private Function GetPayeeCancelled(ByVal payeeID As Object) As Boolean
        Throw ProviderSettings.NotInSources("The payee's cancel state")
    End Function
#End Region

#Region "Register service"
    ' The register service's user and key.
    Private ReadOnly Property comUserName As String
        Get
            ' Both values are fetched from _dataSource on each read rather than stored here.
            Return CStr(_dataSource.GetDefaultKey())
        End Get
    End Property

    Private ReadOnly Property comSubscriptionKey As String
        Get
            Return CStr(_dataSource.GetDefaultName())
        End Get
    End Property

    ' The cancel and download requests: their addresses and formats are not in these sources.
    Private Function SendCancelMultipleCustomerSingle(ByVal afm As String, ByVal branch As String, ByVal customerID As Long, ByVal GreekErrors As Boolean) As String
        Throw ProviderSettings.NotInSources("The register's cancel request")
    End Function

    Private Function SendCancelDigitalCustomers(ByVal vat As String, ByVal branch As String, ByVal user As String, ByVal key As String, Optional ByVal CustomerID As String = "", Optional ByVal GreekErrors As Boolean = False) As Boolean
        Throw ProviderSettings.NotInSources("The register's cancel request")
    End Function

    Private Function CancelDigitalCustomers(ByVal payeeID As Object) As String
        Throw ProviderSettings.NotInSources("The register's cancel request")
    End Function

    Private Function SendCancelRecs(ByVal requests As String) As String
        Throw ProviderSettings.NotInSources("The register's cancel request")
    End Function

    Private Function CheckInvestors(ByVal requestID As String) As ArrayList
        Throw ProviderSettings.NotInSources("The register's cancel status request")
    End Function

    Private Sub DownloadPages(ByVal url As String, ByVal user As String, ByVal initialCustomerID As String, ByVal continuation As String, ByVal debugFiles As Boolean, ByVal maxPages As Integer, ByVal vatNumber As String, ByVal SearchParam As String(), ByVal GreekErrors As Boolean)
        Throw ProviderSettings.NotInSources("The register's download request")
    End Sub

    Private Function DigitalCustomerMailContent(ByVal logonUser As String) As String
        Throw ProviderSettings.NotInSources("The register's mail content")
    End Function

    ' The register's reply format is not in these sources.
    Private Function GetResponseStatus() As String
        Throw ProviderSettings.NotInSources("The register's reply format")
    End Function

    Private Function GetResponseMessage() As String
        Throw ProviderSettings.NotInSources("The register's reply format")
    End Function

    Private Function GetErrors(ByVal GreekErrors As Boolean) As ArrayList
        Throw ProviderSettings.NotInSources("The register's reply format")
    End Function

    ' The tables of the downloaded customers and of their updates: their columns and paths are
    ' hidden values that are not in these sources.
    Private Function BuildUpdateHistoryTable() As DataTable
        Throw ProviderSettings.NotInSources("The customer update table's layout")
    End Function

    Private Function BuildCustomerTable() As DataTable
        Throw ProviderSettings.NotInSources("The customer table's layout")
    End Function

    ' The last correlation upload's reply and error.
    Private Function LastResponse() As String
        ' Returns the value that SendRequest stores through SetCaption and reads back with
        ' GetDefaultValue, so it reflects the most recent request.
        Return CStr(_dataSource.GetDefaultValue())
    End Function

    Private Function LastErrorMessage() As String
        Return CStr(_dataSource.GetMetaValue())
    End Function

    Private Function VSendCustomerCorrelations(ByVal GreekErrors As Boolean) As ArrayList
        ' Splits on CRLF and drops empty lines, so A + CRLF + CRLF + B + CRLF gives two items, A
        ' and B. Empty text gives an empty list, and a lone LF stays inside its line.
        Return New ArrayList(Split(LastErrorMessage(), vbNewLine).Where(Function(line) line <> "").ToArray())
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' UpdateCustomer clears this at the start of each call and fills it through
    ''' ValidateAndReturn's ByRef argument. The value lasts until the next call.
    ''' </summary>
    Private MText As String = ""
    ''' <summary>
    ''' Every UpdateCustomer call reuses this one instance. Each call overwrites all its fields
    ''' before validating, so no value from an earlier call is carried into a request.
    ''' </summary>
    Private ReadOnly TransCustomer As New UpCustomerAddress

    Private Function GetGreekErrors(ByVal text As String) As String
        Return _dataSource.CreateBuilder().ToTextValueLegacy(text)
    End Function

    ''' <summary>
    ''' Json.NET with default settings serializes public fields by name and writes unset fields as
    ''' null. The JSON text becomes one dictionary value, not a nested object.
    ''' </summary>
    Private Function GetPostVars(ByVal values As Object) As String
        Return JsonConvert.SerializeObject(values)
    End Function

    Private Enum enumMethod
        PATCH
    End Enum

    Private NotInheritable Class UrlOf
        Friend Const UpdateCustomer As String = ""
    End Class

    ''' <summary>
    ''' UpdateCustomer returns this text from its Catch block, whatever the exception was.
    ''' </summary>
    Private NotInheritable Class Mc
        Friend Const ApplicationError As String = "Application error while updating the customer."
    End Class

    Private Function call_api(Of T)(ByVal url As String, ByVal method As enumMethod, ByVal values As Dictionary(Of String, String)) As T
        Throw ProviderSettings.NotInSources("The register's update request")
    End Function
#End Region

#Region "Logging"
    ' Every log line goes to one file in the temporary folder.
    Private Shared Sub appendlog(ByVal text As String)
        ' The "s" format gives local time as yyyy-MM-ddTHH:mm:ss with no offset. AppendAllText
        ' creates the file when it is absent, and I/O errors propagate to the caller, which holds
        ' for logger and ActionFlow.Log too.
        File.AppendAllText(Path.Combine(Path.GetTempPath(), ApplicationSettings.AppName & ".log"), Now.ToString("s") & " " & text & vbCrLf)
    End Sub

    Private Shared Sub logger(ByVal level As String, ByVal ex As Exception, Optional ByVal message As String = "")
        ' Joins the level, a colon, the message and the exception's message. ("ERROR", an
        ' exception with "boom", "save") writes "ERROR: save boom", and with no exception and no
        ' message it writes just "ERROR: ".
        appendlog(level & ": " & message & If(ex Is Nothing, "", " " & ex.Message))
    End Sub

    Private NotInheritable Class ActionFlow
        Friend Shared Sub Log(ByVal category As String, ByVal text As String)
            ' Writes the category and the text separated by one space, without the colon that
            ' logger adds.
            appendlog(category & " " & text)
        End Sub
    End Class
#End Region

#Region "Text"
    Private Function PrettifyXML(ByVal xml As String) As String
        ' XDocument.ToString indents the elements and leaves out any XML declaration. Text that is
        ' not well-formed throws XmlException.
        Return XDocument.Parse(xml).ToString()
    End Function

    ' The value of a key of the collection, compared as given; the default when there is none.
    Private Function CPAR(ByVal values As NameValueCollection, ByVal key As String, ByVal defaultValue As String, ByVal count As Integer, ByVal comparison As StringComparison) As String
        ' The loop is bounded by the caller's count, not values.Count. A count above the size
        ' makes GetKey throw ArgumentOutOfRangeException, and zero or less returns the default at
        ' once. The first equal key wins: with OrdinalIgnoreCase and keys "Id" then "id", key "ID"
        ' returns index 0. A key holding several values returns them comma-joined.
        For i As Integer = 0 To count - 1
            If String.Equals(values.GetKey(i), key, comparison) Then Return values(i)
        Next
        Return defaultValue
    End Function

    Private Function ToNullableInteger(ByVal text As String) As Integer?
        Dim value As Integer
        ' TryParse uses the current culture and allows surrounding spaces and a sign. " -42 "
        ' gives -42, while "4.2" and "" give Nothing.
        If Integer.TryParse(text, value) Then Return value
        ' Nothing here is a null Integer?, not 0, so callers can tell a missing value from zero;
        ' the same holds for the other converters.
        Return Nothing
    End Function

    Private Function ToNullableLong(ByVal text As String) As Long?
        Dim value As Long
        ' Text beyond the Long range, such as "9223372036854775808", gives Nothing rather than
        ' throwing.
        If Long.TryParse(text, value) Then Return value
        Return Nothing
    End Function

    Private Function ToNullableDouble(ByVal text As String) As Double?
        Dim value As Double
        ' Thousands separators are allowed, so "1,5" parses as 15 under en-US, where the comma
        ' groups digits, and as 1.5 under el-GR.
        If Double.TryParse(text, value) Then Return value
        Return Nothing
    End Function

    Private Function ToNullableBoolean(ByVal text As String) As Boolean?
        Dim value As Boolean
        ' Only "True" or "False" parse, in any case and with optional surrounding spaces. "1", "0"
        ' and "yes" give Nothing.
        If Boolean.TryParse(text, value) Then Return value
        Return Nothing
    End Function

    Private Function ToNullableDate(ByVal text As String) As Date?
        Dim value As Date
        ' The text is read in the current culture, so the same digits may be taken day-first or
        ' month-first depending on the machine.
        If Date.TryParse(text, value) Then Return value
        Return Nothing
    End Function
#End Region

End Class

' The environment the program runs in: the registry value EnviromentID under the register's key.
Friend NotInheritable Class INITIALIZED
    Friend Shared ReadOnly Property EnviromentID As Integer
        Get
            ' Read afresh on each access. As in CreateDebugFiles, Val and CInt turn a missing or
            ' non-numeric value into 0 and round fractions half to even.
            Return CInt(Val(ApplicationSettings.Current.Open().ReadValue(DigitalCustomers.SettingsKey, "EnviromentID", "")))
        End Get
    End Property
End Class

' The version the validation export's manifest names.
Friend NotInheritable Class Globals
    ''' <summary>
    ''' The shared initializer runs once, on first use of Globals. It reports the version of the
    ''' assembly that contains Globals, written as its dot-separated parts.
    ''' </summary>
    Friend Shared ReadOnly Property ICISversion As String = GetType(Globals).Assembly.GetName().Version.ToString()
End Class
End Namespace
