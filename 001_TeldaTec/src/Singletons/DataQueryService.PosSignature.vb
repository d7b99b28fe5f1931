Imports System.Net

Namespace Singletons
Partial Friend Class DataQueryService

    ''' <summary>
    ''' The headers the POS signature service reads its user and key from.
    ''' </summary>
    Friend Enum HeaderType
        MDSignatureKey
        MDApiKey
    End Enum

    ' The POS signature service's addresses are not part of these sources.
    Friend ReadOnly Property endpoint_DalnonoPOSILYDA As String = String.Empty
    Friend ReadOnly Property endpoint_DalnonoPOSILYDADev As String = String.Empty

    ''' <summary>
    ''' Sends value in the request's header of that type.
    ''' </summary>
    Friend Sub SetHeaders(ByVal request As HttpWebRequest, ByVal header As HeaderType, ByVal value As String)
        request.Headers.Add(header.ToString(), value)
    End Sub

    ''' <summary>
    ''' The first length characters of the text (all of it when shorter).
    ''' </summary>
    Friend Function TruncateText(ByVal length As Integer, ByVal text As String) As String
        Return Left(text, length)
    End Function

End Class
End Namespace
