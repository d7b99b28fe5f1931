' Framework calls that only the code lists, exchange rates and VAT-number searches make through
' small proxies, one Shared member each.

#Region "Dates"
Friend NotInheritable Class SingletonHolder029
    Friend Shared Function Invoke(value As Date, days As Double) As Date
        Return value.AddDays(days)
    End Function
End Class
Friend NotInheritable Class Marker108
    Friend Shared Function Invoke(value As Date, months As Integer) As Date
        Return value.AddMonths(months)
    End Function
End Class
Friend NotInheritable Class SingletonHolder128
    Friend Shared Function Invoke(value As Date) As String
        Return CStr(value)
    End Function
End Class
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
Friend NotInheritable Class SingletonHolder086
    Friend Shared Function Invoke(left As Object, right As Object) As Object
        Return CompilerServices.Operators.OrObject(left, right)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0202
    Friend Shared Function Invoke(left As Object, right As Object, textCompare As Boolean) As Object
        Return CompilerServices.Operators.CompareObjectEqual(left, right, textCompare)
    End Function
End Class
#End Region

#Region "Text"
Friend NotInheritable Class SingletonHolder151
    Friend Shared Function [Call](text As String, separators As String(), options As StringSplitOptions) As String()
        Return text.Split(separators, options)
    End Function
End Class
Friend NotInheritable Class Marker021
    Friend Shared Function Invoke() As String
        Return vbCrLf
    End Function
End Class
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
Friend NotInheritable Class StringArrayHolder
    Friend Shared ReadOnly Names As String() = Nothing
End Class
#End Region

#Region "Lists and dictionaries"
Friend NotInheritable Class SingletonHolder0143
    Friend Shared Sub Run(list As ArrayList, items As ArrayList)
        list.AddRange(items)
    End Sub
End Class
Friend NotInheritable Class ArrayListHolder
    Friend Shared ReadOnly List As ArrayList = Nothing
End Class
Friend NotInheritable Class Marker110
    Friend Shared Sub Run(dictionary As Dictionary(Of String, Object))
        dictionary.Clear()
    End Sub
End Class
Friend NotInheritable Class Marker15
    Friend Shared Sub Run(dictionary As Dictionary(Of String, Object), key As String, value As Object)
        dictionary.Add(key, value)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder1063
    Friend Shared Sub [Call](dictionary As Dictionary(Of String, String), key As String, value As String)
        dictionary.Add(key, value)
    End Sub
End Class
Friend NotInheritable Class ObjectMapHolder
    Friend Shared ReadOnly ObjectMap As Dictionary(Of String, Object) = Nothing
End Class
Friend NotInheritable Class SortedDictionaryHolder
    Friend Shared ReadOnly SortedMap As SortedDictionary(Of String, Object) = Nothing
End Class
#End Region
