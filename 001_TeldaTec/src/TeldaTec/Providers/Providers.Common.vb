Imports System.Drawing
Imports System.Globalization
Imports System.Xml
Imports QRCoder

Namespace TeldaTec.Providers

    Friend Module ProviderXml

        ''' <summary>
        ''' The number an XML element holds; 0 when there is no such element.
        ''' </summary>
        Friend Function GetNodeValue(ByVal node As XmlNode) As Double
            If node Is Nothing Then Return 0
            Return Double.Parse(node.InnerText, CultureInfo.InvariantCulture)
        End Function

    End Module

    Friend Module ProviderQR

        ''' <summary>
        ''' The QR code of a text, drawn size pixels wide; Nothing when there is no text to encode.
        ''' </summary>
        Friend Function Render(ByVal text As String, ByVal size As Integer) As Image
            If String.IsNullOrEmpty(text) Then Return Nothing
            Using data As QRCodeData = New QRCodeGenerator().CreateQrCode(text, QRCodeGenerator.ECCLevel.M)
                Using code As New QRCode(data)
                    Dim pixelsPerModule As Integer = Math.Max(1, size \ data.ModuleMatrix.Count)
                    Using drawn As Bitmap = code.GetGraphic(pixelsPerModule)
                        Return New Bitmap(drawn, size, size)
                    End Using
                End Using
            End Using
        End Function

    End Module

    ''' <summary>
    ''' Provider addresses a setting can point elsewhere: the registry value Name under
    ''' HKEY_CURRENT_USER\Software\(AppName)\Providers. Without it the fixed address stands.
    ''' </summary>
    Friend NotInheritable Class ProviderSettings

        Friend Shared ReadOnly Property Key As String = "HKEY_CURRENT_USER\Software\" & ApplicationSettings.AppName & "\Providers"

        Friend Shared Function Address(ByVal name As String, ByVal fixedAddress As String) As String
            Dim setting As String = CStr(ApplicationSettings.Current.Open().ReadValue(Key, name, ""))
            If String.IsNullOrEmpty(setting) Then Return fixedAddress
            Return setting
        End Function

        ''' <summary>
        ''' What a member needs that these sources do not hold (a provider request's address and
        ''' format): the job stops where it is asked for.
        ''' </summary>
        Friend Shared Function NotInSources(ByVal what As String) As Exception
            Return New NotSupportedException(what & " is not part of these sources.")
        End Function

    End Class

End Namespace
