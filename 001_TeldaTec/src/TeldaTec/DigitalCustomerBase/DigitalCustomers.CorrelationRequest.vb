' Sends a serialized Correlation as XML by HTTP POST to a remote subscription service and returns
' mail text built for the logged-on user. The environment is checked first. The subscription is
' then serialized, prettified and logged, and posted with the key headers. The response body is
' read and logged, and the result is built from the LOGON_USER server variable. Web failures are
' sorted by matching text in the exception message. When ReloadException is set, every recognised
' case returns UnComitted instead of failing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.IO

Namespace TeldaTec
    Namespace DigitalCustomerBase
        Partial Public Class DigitalCustomers

            ''' <summary>
            ''' On success the result comes from DigitalCustomerMailContent, not from the service
            ''' response. Errors other than WebException, such as failures in serialization, are not
            ''' caught here.
            ''' </summary>
            Private Function ExecuteRequest(ByVal PRIVATEKEY As String, ByVal PUBLICKEY As String, ByVal SUBSCRIPTION As Correlation, ByVal trial As Boolean, Optional ReloadException As Boolean = False) As String
                Dim result = ""

                ' Combined with the next check, only EnviromentID 2 gets past; 1 and 3 fail here,
                ' and any other value fails below.
                If INITIALIZED.EnviromentID = 1 Or INITIALIZED.EnviromentID = 3 Then Throw New Exception("Enviroment does not have an digitale kunde service")

                If INITIALIZED.EnviromentID <> 1 AndAlso INITIALIZED.EnviromentID <> 2 AndAlso INITIALIZED.EnviromentID <> 3 Then Throw New Exception("wrong enviroment id: " & INITIALIZED.EnviromentID)

                ' This sets the protocol for the whole process, so it also affects every later
                ' request made through ServicePointManager.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Dim address = ""
                ' The trial flag alone decides which of the two endpoints receives the same
                ' payload.
                If trial Then
                    address = "https://aml-online.example/aml-sync/emonetUpload/prepareTrialSubscription"
                Else
                    address = "https://aml-online.example/aml-sync/emonetUpload/preparevalidSubscription"
                End If

                Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(address)
                ' The private key travels in the subscriptionId header, and the public key has its
                ' own header.
                request.Headers("subscriptionId") = PRIVATEKEY
                request.Headers("publicKey") = PUBLICKEY
                Dim XDOC = SerializeCorrelation(SUBSCRIPTION)

                request.Method = "POST"

                ' The prettified text is both logged and sent, so the service receives the
                ' reformatted XML.
                XDOC = PrettifyXML(XDOC)
                appendlog(XDOC)

                Try
                    request.Accept = "application/xml"
                    request.ContentType = "application/xml"


                    ' ContentLength must be the encoded byte count, not the string length.
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(XDOC)
                    request.ContentLength = bytes.Length
                    Dim newStream As IO.Stream = request.GetRequestStream()
                    newStream.Write(bytes, 0, bytes.Length)
                    newStream.Close()


                    ' HttpWebRequest raises WebException for failed connections and error status
                    ' codes, and that exception lands in the Catch below.
                    Dim response As System.Net.WebResponse = request.GetResponse()

                    Dim sr As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())
                    ' The response body is only logged, and nothing in it affects the returned
                    ' value.
                    appendlog(sr.ReadToEnd)
                    sr.Close()
                    response.Close()
                    appendlog(CPAR(My.Request.ServerVariables, "LOGON_USER", "", My.Request.ServerVariables.Count, StringComparison.CurrentCultureIgnoreCase))


                    result = DigitalCustomerMailContent(CPAR(My.Request.ServerVariables, "LOGON_USER", "", My.Request.ServerVariables.Count, StringComparison.CurrentCultureIgnoreCase))
                    appendlog(result)

                Catch ex As System.Net.WebException

                    appendlog("exception: " & ex.Message)

                    ' Cases are matched by substring in the order written, so the first match
                    ' wins. An unreachable server returns NoConnection rather than throwing.
                    If InStr(ex.Message, "Unable to connect to the remote server") Then

                        If ReloadException Then Return UnComitted
                        Return NoConnection

                    ElseIf InStr(ex.Message, "esp tok code: 211 origStatusText") Then

                        If ReloadException Then Return UnComitted
                        Throw New Exception("Je mogoce potrebno meriti porabo ali vzroki Objekt dobavo.. kratica T01 vrne")

                    ElseIf InStr(ex.Message, "esp tok code: 1920 origStatusText") Then

                        If ReloadException Then Return UnComitted
                        Throw New Exception("Račun AR Account je v zaostanku! Tina Vzorec")

                    ElseIf InStr(ex.Message, "esp tok code: 8764 origStatusText") Then

                        If ReloadException Then Return UnComitted
                        Throw New Exception("Ni tipa partnerja v podatkih stranke. stranka ne obstaja")

                    ElseIf InStr(ex.Message, "esp tok code: 26142 origStatusText") Then

                        If ReloadException Then Return UnComitted
                        Throw New Exception("Ta uporabnik nima naslove vrsta vpisana - mail Tina Vzorec")

                    ElseIf InStr(ex.Message, "esp tok code: 52219 origStatusText") Then

                        If ReloadException Then Return UnComitted
                        Throw New Exception("Nastavitve ni mogoče končati, drugac sistemska parametra EndServicesV1 šifra 01 in Vrsta dolznika D=profil, G=glav stranka not Indicator=Y or N")

                    Else

                        ' Unrecognised web errors are rethrown even when ReloadException is True.
                        Throw ex

                    End If
                End Try

                Return result
            End Function
        End Class
    End Namespace
End Namespace
