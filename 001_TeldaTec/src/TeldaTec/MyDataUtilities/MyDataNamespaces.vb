Imports System.IO

' The helpers the myDATATools pieces import from namespaces of their own.

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    ''' <summary>
    ''' Adds the kind of data the last list call returned.
    ''' </summary>
    Friend Shared Sub GetBasicReturnData(data As Dictionary(Of String, Object))
        data.AddMulti("DataType", _LastUsed_Variables.LastDataVariable.ToString())
    End Sub

    ''' <summary>
    ''' The invoice types with their descriptions, in Greek or in English.
    ''' </summary>
    Friend Function generateHeaderJsonDICT(English As Boolean) As Dictionary(Of String, Object)
        initCustomer()
        Dim header As New Dictionary(Of String, Object)
        For Each code As String In _InvoiceType.Keys
            addDictionaryEntry(header, _InvoiceType(code), _InvoiceType_description(code), English)
        Next
        Return header
    End Function

End Class
End Namespace

Namespace TeldaTec.My_ErrorHandler
Public NotInheritable Class myERRORHandle
    Friend Const CONSISTENCY_ERR_NO_DBCONNECTION As String = "No database connection"
    Friend Const CONSISTENCY_ERR_USER_IS_ADMIN As String = "User is admin"
    Friend Const CONSISTENCY_ERR_INVALID_ADMIN_ACCESS_TIMESTAMP As String = "Invalid admin access timestamp"

    ' The function being run and the list its out-of-range errors are kept in, for the error report.
    Friend Shared CurrentFunction As String = ""
    Friend Shared Boundaries As ArrayList

    Friend Shared Sub ERR_setFunction(Optional ByVal moduleName As String = "", Optional ByVal fcn As String = "")
        CurrentFunction = If(moduleName = "", fcn, moduleName & "." & fcn)
    End Sub

    Friend Shared Sub ERR_throwBoundaries(ByVal list As ArrayList)
        Boundaries = list
    End Sub
End Class
End Namespace

Namespace renneLia.classes
Friend Module ClassificationChecks
    ' The E3 check types and the lists they look in.
    Friend Const classification_type_E3_561_001 As Integer = 1
    Friend Const classification_type_E3_561_005 As Integer = 5
    Friend Const classification_type_E3_561_007 As Integer = 7
    Friend Const classification_category_amount_initial As String = "amount_initial"
    Friend Const classification_category_withholdings As String = "withholdings"

    Friend Sub logConsoleMessage()
        Console.WriteLine(New StackFrame(1).GetMethod().Name)
    End Sub

    ' The number a stored value holds, 0 when it holds none.
    Friend Function getField(value As Object) As Integer
        Return CInt(Val(CStr(value)))
    End Function

    Friend Sub addFieldValue(fields As Dictionary(Of String, Object), key As String, value As Object)
        fields(key) = value
    End Sub

    Friend Function datetoserver(value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function convertdatetime(value As String) As Date
        Return Date.Parse(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The myDATA special invoice categories, in Greek or in English.
    ''' </summary>
    Friend Function modelloadLANG(English As Boolean) As Dictionary(Of String, Object)
        Dim categories As New Dictionary(Of String, Object)
        categories.Add("1", If(English, "Subsidies – Grants", "Επιδοτήσεις – Επιχορηγήσεις"))
        categories.Add("2", If(English, "Hotel Retail Income – Room Charges", "Έσοδα Λιανικής Ξενοδοχείων – Χρεώσεις Δωματίου"))
        categories.Add("3", If(English, "Accounting Entry", "Λογιστική Εγγραφή"))
        categories.Add("4", "Tax Free")
        categories.Add("5", If(English, "Complex domestic – foreign transactions", "Σύνθετες συναλλαγές ημεδαπής – αλλοδαπής"))
        Return categories
    End Function
End Module
End Namespace

Namespace DalnonoAX
Friend Module Categories
    ''' <summary>
    ''' The myDATA income (category1_*) and expense (category2_*) classification categories.
    ''' </summary>
    Friend Function AXreadCategories() As List(Of String)
        Dim categories As New List(Of String)
        For i As Integer = 1 To 10
            categories.Add("category1_" & i)
        Next
        categories.Add("category1_95")
        For i As Integer = 1 To 14
            categories.Add("category2_" & i)
        Next
        categories.Add("category2_95")
        Return categories
    End Function
End Module
End Namespace

Namespace DalnonoGR
Friend Class CountryCodes
    Private Shared ReadOnly EU As String() = {"AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "ES", "FI", "FR", "GR", "HR", "HU", "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL", "PT", "RO", "SE", "SI", "SK"}

    ''' <summary>
    ''' Whether both countries (ISO codes) are member states of the EU.
    ''' </summary>
    Friend Function CountryIsEU(country As String, otherCountry As String) As Boolean
        Return EU.Contains(country) AndAlso EU.Contains(otherCountry)
    End Function
End Class
End Namespace

Namespace TeldaTec.Common
Friend NotInheritable Class File
    ''' <summary>
    ''' The text of a file; a relative path is taken from the program's folder when asked.
    ''' </summary>
    Friend Shared Function ReadAllText(filePath As String, fromProgramFolder As Boolean) As String
        filePath = filePath.Replace("\"c, Path.DirectorySeparatorChar)
        If fromProgramFolder AndAlso Not Path.IsPathRooted(filePath) Then filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, filePath)
        Return IO.File.ReadAllText(filePath)
    End Function
End Class
End Namespace
