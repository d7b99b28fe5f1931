Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports Microsoft.VisualBasic.MyServices

' Framework calls that the code makes through small proxies, one Shared member each; these are the
' ones the core and several areas share. Each area keeps its own in Proxies.<Area>.vb.

#Region "Text"
Friend NotInheritable Class SingletonHolder23
    ''' <summary>
    ''' The result is negative, zero or positive, not just -1, 0 or 1, so callers must test its
    ''' sign; the comparison uses the current culture, and Nothing sorts before any string.
    ''' </summary>
    Friend Shared Function Compare(strA As String, strB As String, ignoreCase As Boolean) As Integer
        Return String.Compare(strA, strB, ignoreCase)
    End Function
End Class
Friend NotInheritable Class SingletonHolder126
    ''' <summary>
    ''' StartsWith with one string argument is culture-sensitive; it throws when value is Nothing,
    ''' and a Nothing text throws NullReferenceException.
    ''' </summary>
    Friend Shared Function Matches(text As String, value As String) As Boolean
        Return text.StartsWith(value)
    End Function
End Class
Friend NotInheritable Class Marker057
    Friend Shared Function Invoke(text As String) As String
        ' VB Trim removes only space characters at both ends, not tabs or line breaks, and returns
        ' an empty string for Nothing.
        Return Trim(text)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0703
    ''' <summary>
    ''' start is 1-based, and the returned string begins at start, dropping what came before it;
    ''' count -1 replaces every match. Example: Replace("abcabc", "b", "x", 3, -1, Binary) gives
    ''' "caxc".
    ''' </summary>
    Friend Shared Function Invoke(expression As String, find As String, replacement As String, start As Integer, count As Integer, compare As CompareMethod) As String
        Return Replace(expression, find, replacement, start, count, compare)
    End Function
End Class
Friend NotInheritable Class SingletonHolder1403
    Friend Shared Function Invoke(str0 As String, str1 As String) As String
        ' Concat treats a Nothing argument as empty, so Concat(Nothing, "a") returns "a".
        Return String.Concat(str0, str1)
    End Function
End Class
Friend NotInheritable Class SingletonHolder101
    Friend Shared Function Execute(values As String()) As String
        ' Nothing elements count as empty, but a Nothing array throws ArgumentNullException.
        Return String.Concat(values)
    End Function
End Class
Friend NotInheritable Class SingletonHolder102
    ''' <summary>
    ''' ConcatenateObject is the late-bound &amp; operator: both sides are turned to text first, so
    ''' 1 &amp; 2 gives "12", not 3.
    ''' </summary>
    Friend Shared Function Execute(left As Object, right As Object) As Object
        Return CompilerServices.Operators.ConcatenateObject(left, right)
    End Function
End Class
Friend NotInheritable Class Marker102
    Friend Shared Function Invoke(left As Object, right As Object) As Object
        Return CompilerServices.Operators.ConcatenateObject(left, right)
    End Function
End Class
Friend NotInheritable Class StringHolder
    ''' <summary>
    ''' ReadOnly and initialised to Nothing, so this field is Nothing for the whole run.
    ''' </summary>
    Friend Shared ReadOnly Text As String = Nothing
End Class
#End Region

#Region "Conversions and comparisons"
Friend NotInheritable Class SingletonHolder0122
    Friend Shared Function Invoke(value As Object) As String
        Return CStr(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0693
    ''' <summary>
    ''' The text follows the current thread culture, so 1.5 becomes "1,5" under a culture with a
    ''' decimal comma.
    ''' </summary>
    Friend Shared Function ToText(value As Double) As String
        Return CStr(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder1073
    ''' <summary>
    ''' Integers get no thousands separators, and negative values get a leading minus sign.
    ''' </summary>
    Friend Shared Function ToText(value As Integer) As String
        Return CStr(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder118
    Friend Shared Function Invoke(value As Object) As String
        Return CStr(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0692
    ''' <summary>
    ''' Text made only of spaces is not empty here and gives False.
    ''' </summary>
    Friend Shared Function Invoke(value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0612
    ''' <summary>
    ''' Any nonzero number gives True, and text must read "True", "False" or a number; any other
    ''' text throws InvalidCastException.
    ''' </summary>
    Friend Shared Function Invoke(value As Object) As Boolean
        Return CBool(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0233
    ''' <summary>
    ''' A boxed value type comes back as a fresh boxed copy, so changing it does not change the
    ''' caller's box; a reference type comes back as it is.
    ''' </summary>
    Friend Shared Function Invoke(value As Object) As Object
        Return Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0602
    ''' <summary>
    ''' Under VB rules Nothing compares equal to an empty string or zero, so Nothing = "" gives
    ''' True.
    ''' </summary>
    Friend Shared Function Invoke(left As Object, right As Object, textCompare As Boolean) As Boolean
        Return CompilerServices.Operators.ConditionalCompareObjectEqual(left, right, textCompare)
    End Function
End Class
Friend NotInheritable Class Marker018
    ''' <summary>
    ''' Greater follows the same late-bound rules: two strings compare as text, and two numbers
    ''' compare as numbers.
    ''' </summary>
    Friend Shared Function Invoke(left As Object, right As Object, textCompare As Boolean) As Boolean
        Return CompilerServices.Operators.ConditionalCompareObjectGreater(left, right, textCompare)
    End Function
End Class
#End Region

#Region "Dates, culture and context"
Friend NotInheritable Class SingletonHolder054
    Friend Shared Function Invoke() As Thread
        Return Thread.CurrentThread
    End Function
End Class
Friend NotInheritable Class SingletonHolder097
    ''' <summary>
    ''' Only this thread changes culture, and the CStr, CDate and Format calls above read it; set it
    ''' before any of them run.
    ''' </summary>
    Friend Shared Sub Invoke(thread As Thread, culture As CultureInfo)
        thread.CurrentCulture = culture
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0992
    ''' <summary>
    ''' An unknown culture name throws CultureNotFoundException.
    ''' </summary>
    Friend Shared Function Invoke(name As String) As CultureInfo
        Return New CultureInfo(name)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0833
    Friend Shared Function Invoke() As Date
        ' Now is local time, not UTC.
        Return Now
    End Function
End Class
Friend NotInheritable Class SingletonHolder0953
    ''' <summary>
    ''' style is a VB named or custom format, for example "yyyy-MM-dd".
    ''' </summary>
    Friend Shared Function Invoke(value As Date, style As String) As String
        Return Format(value, style)
    End Function
End Class
' The name of the machine the program runs on.
Friend NotInheritable Class SingletonHolder0182
    Friend Shared Function Invoke() As String
        Return Environment.MachineName
    End Function
End Class
#End Region

#Region "Registry"
Friend NotInheritable Class Marker103
    ''' <summary>
    ''' This returns the very RegistryProxy held by the settings object, not a new one.
    ''' </summary>
    Friend Shared Function Invoke(settings As ApplicationSettings) As RegistryProxy
        Return settings.Store
    End Function
End Class
Friend NotInheritable Class SingletonHolder0072
    ''' <summary>
    ''' keyName must begin with a root key such as HKEY_CURRENT_USER; when the key is missing the
    ''' result is Nothing, and when only the value is missing the result is defaultValue.
    ''' </summary>
    Friend Shared Function Invoke(registry As RegistryProxy, keyName As String, valueName As String, defaultValue As Object) As Object
        Return registry.GetValue(keyName, valueName, defaultValue)
    End Function
End Class
Friend NotInheritable Class SingletonHolder064
    ''' <summary>
    ''' SetValue creates the key when it is missing, and the registry type of the stored value
    ''' follows the type of value.
    ''' </summary>
    Friend Shared Sub Apply(registry As RegistryProxy, keyName As String, valueName As String, value As Object)
        registry.SetValue(keyName, valueName, value)
    End Sub
End Class
#End Region

#Region "Arrays and lists"
Friend NotInheritable Class ArrayHolder
    ''' <summary>
    ''' ReadOnly and set to Nothing, so no array is ever held here.
    ''' </summary>
    Friend Shared ReadOnly Array As Array = Nothing
End Class
Friend NotInheritable Class StringArrayFactory
    Friend Shared Function Create(length As Integer) As String()
        ' length is a count: 3 gives indexes 0 to 2, 0 gives an empty array, and every element
        ' starts as Nothing.
        Return New String(length - 1) {}
    End Function
End Class
Friend NotInheritable Class SingletonHolder0272
    Friend Shared Function Invoke(upperRow As Integer, upperColumn As Integer) As String(,)
        ' The arguments are upper bounds, not counts: (2, 1) gives 3 rows and 2 columns.
        Return New String(upperRow, upperColumn) {}
    End Function
End Class
Friend NotInheritable Class SingletonHolder046
    Friend Shared Sub Invoke(table As String(,), row As Integer, column As Integer, value As String)
        ' Indexes outside the bounds of the table throw IndexOutOfRangeException.
        table(row, column) = value
    End Sub
End Class
Friend NotInheritable Class SingletonHolder03
    ''' <summary>
    ''' A duplicate key throws ArgumentException.
    ''' </summary>
    Friend Shared Sub [Call](dictionary As Dictionary(Of String, String), key As String, value As String)
        dictionary.Add(key, value)
    End Sub
End Class
#End Region

#Region "Tables"
Friend NotInheritable Class DataTableHolder
    Friend Shared ReadOnly Table As DataTable = Nothing
End Class
Friend NotInheritable Class SingletonHolder0653
    ''' <summary>
    ''' Rows is the table's live collection, so rows added later appear through it.
    ''' </summary>
    Friend Shared Function Invoke(table As DataTable) As DataRowCollection
        Return table.Rows
    End Function
End Class
Friend NotInheritable Class SingletonHolder0363
    Friend Shared Function Invoke(rows As DataRowCollection) As Integer
        Return rows.Count
    End Function
End Class
Friend NotInheritable Class Marker024
    ''' <summary>
    ''' The index is 0-based; a value of Count or more throws IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function Invoke(rows As DataRowCollection, index As Integer) As DataRow
        Return rows(index)
    End Function
End Class
#End Region

#Region "SQL"
Friend NotInheritable Class SingletonHolder04
    Friend Shared Function Execute() As SqlConnection
        ' The new connection is closed and has no connection string; Marker129 must set one before
        ' SingletonHolder055 opens it.
        Return New SqlConnection
    End Function
End Class
Friend NotInheritable Class Marker129
    Friend Shared Sub Invoke(connection As SqlConnection, connectionString As String)
        connection.ConnectionString = connectionString
    End Sub
End Class
Friend NotInheritable Class Marker097
    Friend Shared Function Execute() As SqlCommand
        Return New SqlCommand
    End Function
End Class
Friend NotInheritable Class SingletonHolder1432
    Friend Shared Sub Invoke(command As SqlCommand, connection As SqlConnection)
        command.Connection = connection
    End Sub
End Class
Friend NotInheritable Class SingletonHolder112
    Friend Shared Sub Invoke(command As SqlCommand, commandText As String)
        command.CommandText = commandText
    End Sub
End Class
Friend NotInheritable Class SingletonHolder055
    ''' <summary>
    ''' Open needs a connection string; it throws InvalidOperationException when the connection is
    ''' already open.
    ''' </summary>
    Friend Shared Sub Invoke(connection As SqlConnection)
        connection.Open()
    End Sub
End Class
Friend NotInheritable Class SingletonHolder1333
    Friend Shared Function Invoke(command As SqlCommand) As SqlDataReader
        ' ExecuteReader needs an open connection and command text; the reader keeps the connection
        ' busy until it is closed.
        Return command.ExecuteReader()
    End Function
End Class
Friend NotInheritable Class Marker136
    Friend Shared Function Invoke(reader As SqlDataReader) As Boolean
        ' HasRows does not move the reader, so the first row is still read by SingletonHolder003.
        Return reader.HasRows
    End Function
End Class
Friend NotInheritable Class SingletonHolder003
    Friend Shared Function Invoke(reader As SqlDataReader) As Boolean
        ' Read must be called once before the first row can be read; it returns False after the
        ' last row.
        Return reader.Read()
    End Function
End Class
Friend NotInheritable Class SingletonHolder028
    Friend Shared Function Invoke(reader As SqlDataReader, name As String) As Object
        ' A SQL NULL comes back as DBNull.Value, and an unknown column name throws
        ' IndexOutOfRangeException.
        Return reader(name)
    End Function
End Class
Friend NotInheritable Class SingletonHolder108
    Friend Shared Sub Invoke(connection As SqlConnection)
        connection.Close()
    End Sub
End Class
#End Region

#Region "Built-in lists"
' The built-in default lists of the two classification systems are resources that are not part of
' these sources: both answer String.Empty.
Friend NotInheritable Class SingletonHolder014
    Friend Shared Function Invoke() As String
        Return String.Empty
    End Function
End Class
Friend NotInheritable Class SingletonHolder0163
    Friend Shared Function Invoke() As String
        Return String.Empty
    End Function
End Class
#End Region

#Region "Project calls"
Friend NotInheritable Class SingletonHolder0963
    ''' <summary>
    ''' The arguments go to the constructor unchanged and in the same order.
    ''' </summary>
    Friend Shared Function Invoke(AADEUserID As String, OcpApimSubscriptionKey As String, ExecuteEntityVatNumber As String, User As String, Key As String, Test_env As Boolean) As TeldaTec.MyDataApi.CancelInvoice
        Return New TeldaTec.MyDataApi.CancelInvoice(AADEUserID, OcpApimSubscriptionKey, ExecuteEntityVatNumber, User, Key, Test_env)
    End Function
End Class
#End Region
