Imports System.Drawing
Imports System.Globalization
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports QRCoder

Namespace TeldaTec.Providers

    ''' <summary>
    ''' The JSON helpers both providers call: one name each.
    ''' </summary>
    Friend Module ProviderJson

        ''' <summary>
        ''' A property written with no content (New JProperty("x")) holds an empty array; it is
        ''' meant to carry no value, so it goes out as null. Nested objects are adjusted the same way.
        ''' </summary>
        Friend Sub AdjustJsonValues(ByVal item As JObject)
            For Each prop As JProperty In item.Properties()
                If prop.Value.Type = JTokenType.Array AndAlso Not prop.Value.HasValues Then
                    prop.Value = JValue.CreateNull()
                ElseIf prop.Value.Type = JTokenType.Object Then
                    AdjustJsonValues(CType(prop.Value, JObject))
                ElseIf prop.Value.Type = JTokenType.Array Then
                    For Each element As JObject In prop.Value.Children(Of JObject)()
                        AdjustJsonValues(element)
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds every value under the token to values, keyed by its path: names joined with ".",
        ''' array items by their index. A top-level property keeps its plain name.
        ''' </summary>
        Friend Sub FlattenJson(ByVal token As JToken, ByVal prefix As String, ByVal values As Dictionary(Of String, String))
            Select Case token.Type
                Case JTokenType.Object
                    For Each prop As JProperty In token.Children(Of JProperty)()
                        FlattenJson(prop.Value, JoinKey(prefix, prop.Name), values)
                    Next
                Case JTokenType.Array
                    Dim index As Integer = 0
                    For Each value As JToken In token.Children()
                        FlattenJson(value, JoinKey(prefix, CStr(index)), values)
                        index += 1
                    Next
                Case Else
                    values.Add(prefix, CType(token, JValue).ToString(CultureInfo.InvariantCulture))
            End Select
        End Sub

        Private Function JoinKey(ByVal prefix As String, ByVal name As String) As String
            If String.IsNullOrEmpty(prefix) Then Return name
            Return prefix & "." & name
        End Function

    End Module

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
