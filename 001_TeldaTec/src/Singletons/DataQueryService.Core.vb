Namespace Singletons
Partial Friend Class DataQueryService

    ' The status the last licence or service check reported; "" when there is none.
    Friend Shared CategoryCode As String = ""
    Friend Shared IsSuccess As Boolean
    Friend Shared ProcessedFlag As Boolean
    Friend Shared IsAuthorized As Boolean

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' A service bound to a gateway: the licence database's server and name are the gateway's
    ''' stored query and format settings.
    ''' </summary>
    Friend Sub New(gateway As ReportGateway)
        FilterValueOne = gateway.GetQuery()
        FilterValueTwo = gateway.GetFormat()
    End Sub

    ''' <summary>
    ''' Decodes a stored setting with a hidden key. The keys are not part of these sources, so no
    ''' decoder is written: the text comes back as given.
    ''' </summary>
    Friend Function DecodeValue(ByVal index As Integer, ByVal text As String) As String
        Return text
    End Function

    ''' <summary>
    ''' The demo token of a user and key. It is made with a hidden key that is not part of these
    ''' sources: user and key come back joined as given.
    ''' </summary>
    Friend Function BuildCredentialToken(ByVal user As String, ByVal key As String) As String
        Return user & key
    End Function

    ''' <summary>
    ''' Asks the licence service about the user and key; its answer becomes the category code.
    ''' </summary>
    Friend Function ValidateCredentials(ByVal user As String, ByVal key As String) As Object
        CategoryCode = LicenseServer.Ask("validate", user, key)
        Return CategoryCode
    End Function

    ''' <summary>
    ''' True only when the licence service grants the user and key.
    ''' </summary>
    Friend Function Verify(ByVal user As String, ByVal key As String) As Boolean
        Return CStr(ValidateCredentials(user, key)) = "OK"
    End Function

    Friend Function DeactivateAccount(ByVal user As String, ByVal key As String) As Object
        Return LicenseServer.Ask("deactivate", user, key)
    End Function

    Friend Sub MarksInfo(ByVal user As String, ByVal key As String, ByVal refresh As Boolean)
        CategoryCode = LicenseServer.Ask("marks", user, key)
    End Sub

    ''' <summary>
    ''' The licence service's data on one product of a support code.
    ''' </summary>
    Friend Function getInfoDL(ByVal supportCode As String, ByVal productCode As String, ByVal context As String) As Array
        Return New String() {LicenseServer.Ask("dl", supportCode, productCode, context)}
    End Function

    ''' <summary>
    ''' Splits a list text into its entries, at commas and colons.
    ''' </summary>
    Friend Function Explode(ByVal text As String) As ArrayList
        Return New ArrayList(text.Split(","c, ":"c))
    End Function

End Class
End Namespace
