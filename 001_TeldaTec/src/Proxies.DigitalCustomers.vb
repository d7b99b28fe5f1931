' Framework calls that only the customer register makes through proxies, one Shared member each.

Friend NotInheritable Class SingletonHolder1173
    Friend Shared Sub Invoke(row As DataRow, column As Integer, value As Object)
        row(column) = value
    End Sub
End Class
