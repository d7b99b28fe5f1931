Imports System.IO

Namespace Singletons
Partial Friend Class DataQueryService

    ''' <summary>
    ''' Writes the text and a line break to the file in the folder (appending when asked) and
    ''' returns the file's path.
    ''' </summary>
    Friend Function xAddLineCRLFtoFile(ByVal folder As String, ByVal fileName As String, ByVal text As String, ByVal append As Boolean) As String
        Dim fullName As String = Path.Combine(folder, fileName)
        If append Then
            File.AppendAllText(fullName, text & vbCrLf)
        Else
            File.WriteAllText(fullName, text & vbCrLf)
        End If
        Return fullName
    End Function

    ''' <summary>
    ''' Asks the licence service about the terminal's serial number and code before the marks are
    ''' posted; its answer becomes the category code.
    ''' </summary>
    Friend Sub InitializeMarkApiPOST(ByVal serialNumber As String, ByVal serialCode As String)
        CategoryCode = LicenseServer.Ask("mark", serialNumber, serialCode)
    End Sub

End Class
End Namespace
