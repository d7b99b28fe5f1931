Imports System.Data.SqlClient
Imports System.Net
Imports System.Security
Imports System.Xml

Namespace Singletons
Partial Friend Class DataQueryService

    ''' <summary>
    ''' The licence re-check a code list makes before its date checks, when it has no user and key
    ''' at hand: the licence service is asked with empty ones, and its answer becomes the category
    ''' code.
    ''' </summary>
    Friend Sub CheckIfIdentificationIsSet()
        ValidateCredentials("", "")
    End Sub

    ''' <summary>
    ''' Runs a query on the licence database and returns every value of every row, row by row, as
    ''' one flat list; an empty list when the database cannot be reached.
    ''' </summary>
    Friend Function RunQuery(ByVal query As String) As ArrayList
        Dim values As New ArrayList
        Using connection As New SqlConnection()
            Try
                connection.ConnectionString = StringTable.GetString(267344) & DecodeValue(EmbeddedResources.ReadInt32(216580), FilterValueOne) & StringTable.GetString(267558) & DecodeValue(EmbeddedResources.ReadInt32(216592), FilterValueTwo) & StringTable.GetString(267579)
                connection.Open()
                Using command As New SqlCommand(query, connection), reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        For i As Integer = 0 To reader.FieldCount - 1
                            values.Add(CStr(reader(i)))
                        Next
                    End While
                End Using
            Catch ex As Exception
            End Try
        End Using
        Return values
    End Function

    ''' <summary>
    ''' Asks the EU VAT information exchange system (VIES) whether a VAT number of a member state is
    ''' valid; the reply is the service's XML text.
    ''' </summary>
    Friend Function QueryVies(ByVal country As String, ByVal vatNumber As String) As String
        Const ViesAddress As String = "https://ec.europa.eu/taxation_customs/vies/services/checkVatService"
        Dim envelope As String = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:urn=""urn:ec.europa.eu:taxud:vies:services:checkVat:types"">" &
            "<soapenv:Header/><soapenv:Body><urn:checkVat><urn:countryCode>" & SecurityElement.Escape(country) & "</urn:countryCode>" &
            "<urn:vatNumber>" & SecurityElement.Escape(vatNumber) & "</urn:vatNumber></urn:checkVat></soapenv:Body></soapenv:Envelope>"
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
            client.Encoding = Text.Encoding.UTF8
            Return client.UploadString(ViesAddress, envelope)
        End Using
    End Function

    Friend Function GetTraderName(ByVal reply As String) As String
        Return ViesReplyField(reply, "name")
    End Function

    Friend Function GetTraderAddress(ByVal reply As String) As String
        Return ViesReplyField(reply, "address")
    End Function

    ' One field of a VIES checkVat reply; "" when the reply does not hold it.
    Private Function ViesReplyField(ByVal reply As String, ByVal field As String) As String
        Dim document As New XmlDocument()
        document.LoadXml(reply)
        Dim node As XmlNode = document.SelectSingleNode("//*[local-name()='checkVatResponse']/*[local-name()='" & field & "']")
        Return If(node Is Nothing, "", node.InnerText)
    End Function

End Class
End Namespace
