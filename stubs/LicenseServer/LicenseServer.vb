' Stand-in for the licence service, which is not part of these sources and cannot be reached from
' here. It refuses every request: there is no user, key or date that it accepts.
Public NotInheritable Class LicenseServer
    Public Shared Function Ask(request As String, ParamArray values As String()) As String
        Return "Licence refused: " & request
    End Function
End Class
