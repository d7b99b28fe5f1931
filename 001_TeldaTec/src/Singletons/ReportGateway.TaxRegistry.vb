Imports System.Net
Imports System.Security

Namespace Singletons
Partial Friend Class ReportGateway

    ''' <summary>
    ''' A lookup of a VAT number at the tax registry, made for the licence user and key with the
    ''' registry user and key; ocode() runs it.
    ''' </summary>
    Friend Function CreateRecord(ByVal taxisUser As String, ByVal taxisKey As String, ByVal searchVAT As String, ByVal calledBy As String, ByVal user As String, ByVal key As String) As TaxRegistryRecord
        Return New TaxRegistryRecord(CreateEntry(), taxisUser, taxisKey, searchVAT, calledBy, user, key)
    End Function

End Class

Friend Class TaxRegistryRecord
    Private ReadOnly _service As DataQueryService
    Private ReadOnly _values As String()

    Friend Sub New(service As DataQueryService, ParamArray values As String())
        _service = service
        _values = values
    End Sub

    ''' <summary>
    ''' The registry's reply for the VAT number. The licence user and key are checked first: while
    ''' the licence service refuses them, its answer is the reply.
    ''' </summary>
    Friend Function ocode() As String
        If Not _service.Verify(_values(4), _values(5)) Then Return DataQueryService.CategoryCode
        ' The registry's public lookup service: SOAP 1.2 with a WS-Security user name token.
        Dim envelope As String = "<env:Envelope xmlns:env=""http://www.w3.org/2003/05/soap-envelope"" xmlns:ns1=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"" xmlns:ns2=""http://rgwspublic2/RgWsPublic2Service"" xmlns:ns3=""http://rgwspublic2/RgWsPublic2"">" &
            "<env:Header><ns1:Security><ns1:UsernameToken><ns1:Username>" & SecurityElement.Escape(_values(0)) & "</ns1:Username><ns1:Password>" & SecurityElement.Escape(_values(1)) & "</ns1:Password></ns1:UsernameToken></ns1:Security></env:Header>" &
            "<env:Body><ns2:rgWsPublic2AfmMethod><ns2:INPUT_REC><ns3:afm_called_by>" & SecurityElement.Escape(_values(3)) & "</ns3:afm_called_by><ns3:afm_called_for>" & SecurityElement.Escape(_values(2)) & "</ns3:afm_called_for></ns2:INPUT_REC></ns2:rgWsPublic2AfmMethod></env:Body></env:Envelope>"
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/soap+xml; charset=utf-8"
            client.Encoding = Text.Encoding.UTF8
            Return client.UploadString("https://www1.gsis.gr/wsaade/RgWsPublic2/RgWsPublic2", envelope)
        End Using
    End Function
End Class
End Namespace
