' Each request this WebClient creates takes its timeout from the Timeout property.
Namespace Singletons
Friend Class TimedWebClient
    Inherits System.Net.WebClient

    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest
        Dim R As System.Net.WebRequest

        R = MyBase.GetWebRequest(address)
        R.Timeout = Timeout

        Return R
    End Function

    ''' <summary>
    ''' In milliseconds; read as each request is created, so changes affect later requests only.
    ''' </summary>
    Public Property Timeout As Int32 = 213645 'default

End Class
End Namespace
