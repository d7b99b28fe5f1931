Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

' Stand-in for the e-invoicing provider's token service (ProvCyvetor's sign-in), which cannot be
' reached from here. It listens on this machine only: a POST of the JSON {"afm": user,
' "authentication": password} gets a new token as the whole reply body; a request without both
' gets 400. The tokens it issued are kept per user.
Public NotInheritable Class TokenService
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _worker As Thread
    Private ReadOnly _issued As New Dictionary(Of String, List(Of String))

    ''' <summary>The address to post to, e.g. http://127.0.0.1:PORT/TransmittedDocs/requestDocs.</summary>
    Public ReadOnly Property Address As String

    Public Sub New(ByVal port As Integer)
        Address = String.Format("http://127.0.0.1:{0}/TransmittedDocs/requestDocs", port)
        _listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        _listener.Start()
        _worker = New Thread(AddressOf Serve) With {.IsBackground = True}
        _worker.Start()
    End Sub

    ''' <summary>A service on a port of this machine that no one else is using.</summary>
    Public Shared Function StartOnFreePort() As TokenService
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return New TokenService(port)
    End Function

    ''' <summary>The tokens issued to a user, oldest first.</summary>
    Public Function TokensOf(ByVal user As String) As String()
        SyncLock _issued
            If Not _issued.ContainsKey(user) Then Return New String() {}
            Return _issued(user).ToArray()
        End SyncLock
    End Function

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim status As Integer = 200
            Dim body As String = ""
            Try
                Dim request As JObject
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    request = JObject.Parse(reader.ReadToEnd())
                End Using
                Dim user As String = CStr(request("afm"))
                Dim password As String = CStr(request("authentication"))
                If context.Request.HttpMethod <> "POST" OrElse String.IsNullOrEmpty(user) OrElse String.IsNullOrEmpty(password) Then
                    status = 400
                Else
                    body = NewToken()
                    SyncLock _issued
                        If Not _issued.ContainsKey(user) Then _issued(user) = New List(Of String)
                        _issued(user).Add(body)
                    End SyncLock
                End If
            Catch ex As Exception
                status = 400
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ' 32 random bytes as hex: no comma, which the caller uses to separate time and token.
    Private Shared Function NewToken() As String
        Dim bytes(31) As Byte
        Using random As RandomNumberGenerator = RandomNumberGenerator.Create()
            random.GetBytes(bytes)
        End Using
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        _listener.Close()
    End Sub
End Class
