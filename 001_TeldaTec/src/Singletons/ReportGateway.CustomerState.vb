Namespace Singletons
Partial Friend Class ReportGateway

    Private _dataTable As New DataTable
    Private _requestBody As String = ""
    Private _serialNumber As String = ""
    Private _serialCode As String = ""

    ' The customers' table.
    Friend Function GetDataTable() As DataTable
        Return _dataTable
    End Function

    ' The last request body.
    Friend Sub SetMessage(value As String)
        _requestBody = value
    End Sub

    ' The terminal's serial number and code.
    Friend Function GetSerialNumber() As String
        Return _serialNumber
    End Function

    Friend Function GetSerialCode() As String
        Return _serialCode
    End Function

    ' Whether a network connection is there.
    Friend Function IsConnected() As Boolean
        Return My.Computer.Network.IsAvailable
    End Function

End Class
End Namespace
