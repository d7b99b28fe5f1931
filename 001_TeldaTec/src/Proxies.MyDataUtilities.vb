' Framework calls that only the code lists, exchange rates and VAT-number searches make through
' small proxies, one Shared member each.

#Region "Dates"
''' <summary>
''' AddDays accepts fractional days, so 1.5 adds 36 hours; a result outside the Date range throws
''' ArgumentOutOfRangeException.
''' </summary>
Friend NotInheritable Class SingletonHolder029
    Friend Shared Function Invoke(value As Date, days As Double) As Date
        Return value.AddDays(days)
    End Function
End Class
''' <summary>
''' AddMonths clamps the day to the end of the target month: January 31 plus one month gives
''' February 28, or February 29 in a leap year.
''' </summary>
Friend NotInheritable Class Marker108
    Friend Shared Function Invoke(value As Date, months As Integer) As Date
        Return value.AddMonths(months)
    End Function
End Class
''' <summary>
''' CStr on a Date follows the current thread culture and leaves out the time part when it is
''' midnight.
''' </summary>
Friend NotInheritable Class SingletonHolder128
    Friend Shared Function Invoke(value As Date) As String
        Return CStr(value)
    End Function
End Class
''' <summary>
''' CDate parses with the current thread culture and throws InvalidCastException for text that is
''' not a date.
''' </summary>
Friend NotInheritable Class SingletonHolder141
    Friend Shared Function Invoke(value As String) As Date
        Return CDate(value)
    End Function
End Class
Friend NotInheritable Class SingletonHolder131
    Friend Shared Function Invoke(value As String) As Date
        Return CDate(value)
    End Function
End Class
#End Region

#Region "Comparisons"
''' <summary>
''' OrObject is the late-bound Or operator: two Booleans give a logical Or, and two integers give a
''' bitwise Or.
''' </summary>
Friend NotInheritable Class SingletonHolder086
    Friend Shared Function Invoke(left As Object, right As Object) As Object
        Return CompilerServices.Operators.OrObject(left, right)
    End Function
End Class
''' <summary>
''' Unlike the Conditional variant, this returns the comparison as an Object; textCompare True
''' compares strings without regard to case.
''' </summary>
Friend NotInheritable Class SingletonHolder0202
    Friend Shared Function Invoke(left As Object, right As Object, textCompare As Boolean) As Object
        Return CompilerServices.Operators.CompareObjectEqual(left, right, textCompare)
    End Function
End Class
#End Region

#Region "Text"
' The bundled Peppol measurement-unit and item-class texts are not part of these sources: both
' answer String.Empty.
Friend NotInheritable Class Marker07
    Friend Shared Function Invoke() As String
        Return String.Empty
    End Function
End Class
Friend NotInheritable Class SingletonHolder099
    Friend Shared Function Invoke() As String
        Return String.Empty
    End Function
End Class
#End Region

#Region "Lists and dictionaries"
Friend NotInheritable Class Marker15
    ''' <summary>
    ''' Add throws ArgumentException on a duplicate key and ArgumentNullException on a Nothing key,
    ''' so each key can be added only once.
    ''' </summary>
    Friend Shared Sub Run(dictionary As Dictionary(Of String, Object), key As String, value As Object)
        dictionary.Add(key, value)
    End Sub
End Class
#End Region
