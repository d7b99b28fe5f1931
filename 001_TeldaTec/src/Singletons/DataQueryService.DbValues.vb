Namespace Singletons
Partial Friend Class DataQueryService

    ''' <summary>
    ''' A table cell for a value read from a reply: DBNull when it is empty, a Decimal when it is a
    ''' number, otherwise the value as it is.
    ''' </summary>
    Friend Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = "" Then Return DBNull.Value
        If IsNumeric(value) Then Return CDec(value)
        Return value
    End Function

End Class
End Namespace
