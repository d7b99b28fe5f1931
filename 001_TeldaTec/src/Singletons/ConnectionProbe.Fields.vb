' Keeps the probe's connection state and two small helpers: a certificate check that passes a
' server only when policy checking reports no errors, and a value lookup that hands off to
' ResolveFileKind.
Option Strict Off
Option Explicit On

Imports System.Media
Imports System.Data.Odbc
Imports System.Security.Cryptography

Namespace Singletons
Partial Class ConnectionProbe

    Private ReadOnly _settings As New ReportGateway

    ''' <summary>
    ''' The string fields start as empty rather than Nothing, so reading them before assignment
    ''' gives "".
    ''' </summary>
    Private _hostName As String = ""
    Private _userName As String = ""
    Private _lastError As String = ""
    Private _processes() As Process
    Private _parser As New DataQueryService()
    Private _sourceUrl As String = ""

    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Any policy error, even a name mismatch alone, makes this return False.
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Friend Sub SetSourceUrl(ByVal url As String)
        ' Stores the value without checks, so an empty value or Nothing is kept as given.
        _sourceUrl = url
    End Sub

    Friend Function QueryValue(ByVal id As Integer, ByVal name As String) As String
        Return ResolveFileKind(id, name)
    End Function

End Class
End Namespace
