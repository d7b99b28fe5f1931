Imports System.Drawing

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    ' The provider's two-letter code for Greece, which the counterpart fields swap with "GR" (as
    ' ProvValnelix does with the plain "EL").
    Private Const COUNTRY_CODE_2_DIGIT As String = "EL"

    ' Names of the provider's JSON fields and totals: each holds its own name, as the literal
    ' "timh_monadas" beside them does.
    Private Const ECD_B2G_WASTE_CLASS As String = "ECD_B2G_WASTE_CLASS"
    Private Const jid1 As String = "jid1"
    Private Const perigrafh_logodosias As String = "perigrafh_logodosias"
    Private Const posothta_ana As String = "posothta_ana"
    Private Const aksia As String = "aksia"
    Private Const kwdikos_kathgorias As String = "kwdikos_kathgorias"
    Private Const monada_metrhshs As String = "monada_metrhshs"
    Private Const kathgoria_FPA As String = "kathgoria_FPA"
    Private Const spokid_kathgoria_FPA As String = "spokid_kathgoria_FPA"
    Private Const FPA_pososto As String = "FPA_pososto"
    Private Const IsService As String = "IsService"
    Private Const is_pack As String = "is_pack"
    Private Const record_line As String = "record_line"

    Private NotInheritable Class totalDataTransfer
        Friend Const totals_netValue As String = "totals_netValue"
        Friend Const elements_lineElement As String = "elements_lineElement"
    End Class

    ''' <summary>
    ''' The QR code of the invoice's address (aade False) or of its tax-office address (aade True).
    ''' </summary>
    Private Function CreateQRImage(ByVal size As Integer, ByVal aade As Boolean) As Image
        Return ProviderQR.Render(If(aade, _qrAadeUrl, _qrUrl), size)
    End Function

    ' The provider's requests past the sign-in: their addresses and formats are nowhere in these
    ' sources, so each job stops here.
    Private Function ParseResult(ByVal payload As String) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's invoice request")
    End Function

    Private Function CompletePOSRequest(ByVal posComplete As posComplete) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's POS completion request")
    End Function

    Private Function RequestPOSSignature(ByVal posTransaction As posTransaction) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's POS signature request")
    End Function

    Private Function ResendB2GRequest(ByVal correctB2G As correctB2G) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's B2G resend request")
    End Function

    Private Function CancelDeliveryNoteRequest(ByVal mark As Long) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's delivery-note cancel request")
    End Function

End Class
End Namespace
