Imports System.Xml

' Framework calls that only the customer register makes through proxies, one Shared member each.

Friend NotInheritable Class SingletonHolder38
    Friend Shared Function Invoke() As DataTable
        Return New DataTable
    End Function
End Class
Friend NotInheritable Class Marker078
    Friend Shared Function Invoke(table As DataTable) As DataTable
        Return table.Copy()
    End Function
End Class
Friend NotInheritable Class SingletonHolder0292
    Friend Shared Sub Invoke(rows As DataRowCollection)
        rows.Clear()
    End Sub
End Class
Friend NotInheritable Class SingletonHolder09
    Friend Shared Function Invoke(table As DataTable) As DataColumnCollection
        Return table.Columns
    End Function
End Class
Friend NotInheritable Class SingletonHolder1342
    Friend Shared Function Invoke(columns As DataColumnCollection) As DataColumn
        Return columns.Add()
    End Function
End Class
Friend NotInheritable Class SingletonHolder01
    Friend Shared Function Invoke(columns As DataColumnCollection, name As String) As DataColumn
        Return columns.Add(name)
    End Function
End Class
Friend NotInheritable Class Marker012
    Friend Shared Function Invoke(columns As DataColumnCollection, name As String) As DataColumn
        Return columns(name)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0633
    Friend Shared Sub Invoke(column As DataColumn, ordinal As Integer)
        column.SetOrdinal(ordinal)
    End Sub
End Class
Friend NotInheritable Class Marker048
    Friend Shared Function Invoke(rows As DataRowCollection, values As Object()) As DataRow
        Return rows.Add(values)
    End Function
End Class
Friend NotInheritable Class Marker121
    Friend Shared Sub Invoke(rows As DataRowCollection, row As DataRow)
        rows.Add(row)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0502
    Friend Shared Function Invoke(table As DataTable) As DataRow
        Return table.NewRow()
    End Function
End Class
Friend NotInheritable Class SingletonHolder1173
    Friend Shared Sub Invoke(row As DataRow, column As Integer, value As Object)
        row(column) = value
    End Sub
End Class
Friend NotInheritable Class Marker023
    Friend Shared Sub Invoke(row As DataRow, column As String, value As Object)
        row(column) = value
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0452
    Friend Shared Function Invoke(text As String, start As Integer, length As Integer) As String
        Return text.Substring(start, length)
    End Function
End Class
Friend NotInheritable Class SingletonHolder069
    Friend Shared Function Invoke(text As String) As TimeSpan
        Return TimeSpan.Parse(text)
    End Function
End Class
Friend NotInheritable Class Marker149
    Friend Shared Function Invoke(node As XmlNode) As String
        Return node.InnerText
    End Function
End Class
Friend NotInheritable Class XmlDocumentCaster
    Friend Shared Function Cast(value As Object) As XmlDocument
        Return CType(value, XmlDocument)
    End Function
End Class
