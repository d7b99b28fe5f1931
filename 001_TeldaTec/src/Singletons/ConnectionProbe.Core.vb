Imports System.Text.RegularExpressions

Namespace Singletons
Partial Friend Class ConnectionProbe

    ' The built-in tables of list keys and their descriptions are not part of these sources: both
    ' are empty.
    Private Function GetValueTable() As String(,)
        Return New String(-1, 1) {}
    End Function

    Private Function GetAlternateValueTable() As String(,)
        Return New String(-1, 1) {}
    End Function

    ''' <summary>
    ''' A downloaded list without its JSON brackets and line breaks, so that only the entries and
    ''' their separators are left.
    ''' </summary>
    Private Function CleanResponse(ByVal response As String) As String
        Return Regex.Replace(response, "[\{\}\[\]\r\n]", "")
    End Function

End Class
End Namespace
