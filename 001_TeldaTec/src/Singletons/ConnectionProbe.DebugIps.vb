Namespace Singletons
Partial Friend Class ConnectionProbe

    ''' <summary>
    ''' For a debug run: adds a few random IPv4 addresses to the list.
    ''' </summary>
    Friend Sub addRandomIpsForDebugRun(ByVal ips As ArrayList)
        Dim rnd As New Random()
        For i As Integer = 1 To 4
            ips.Add(String.Join(".", rnd.Next(1, 255), rnd.Next(0, 256), rnd.Next(0, 256), rnd.Next(1, 255)))
        Next
    End Sub

End Class
End Namespace
