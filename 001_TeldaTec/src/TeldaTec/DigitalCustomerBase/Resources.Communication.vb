Namespace TeldaTec.DigitalCustomerBase.Resources
    ''' <summary>
    ''' The register service's texts. The addresses, header names and the framework and reply texts
    ''' it compares are not part of these sources: they are String.Empty, like the hidden values.
    ''' </summary>
    Friend NotInheritable Class Communication
        ''' <summary>
        ''' Const members are copied into calling code when it is compiled, so changing one means
        ''' rebuilding the callers. The Shared ReadOnly properties below are read at run time
        ''' instead.
        ''' </summary>
        Friend Const HttpMethodPost As String = "POST"
        Friend Const ApplicationXML As String = "application/xml"
        ''' <summary>
        ''' MinusOne is the text "-1", not a number, so callers compare or concatenate it as a
        ''' string.
        ''' </summary>
        Friend Const MinusOne As String = "-1"
        ''' <summary>
        ''' Each Shared ReadOnly auto-property is set once, when the class is first used. It cannot
        ''' be reassigned afterwards outside a Shared constructor.
        ''' </summary>
        Friend Shared ReadOnly Property CommunicationSystemTestURL As String = String.Empty
        Friend Shared ReadOnly Property CommunicationSystemRealURL As String = String.Empty
        Friend Shared ReadOnly Property UpCommunicationSystemTestURL As String = String.Empty
        Friend Shared ReadOnly Property UpCommunicationSystemRealURL As String = String.Empty
        ''' <summary>
        ''' The identifiers and the marker are plain strings with no parsing attached, so any
        ''' comparison with them depends on the comparison mode the caller uses.
        ''' </summary>
        Friend Shared ReadOnly Property ClientIdentifier As String = String.Empty
        Friend Shared ReadOnly Property ServerIdentifier As String = String.Empty
        Friend Shared ReadOnly Property ResponseMarker As String = String.Empty
        Friend Shared ReadOnly Property WebService_Error As String = String.Empty
        Friend Shared ReadOnly Property ServiceException As String = String.Empty
        Friend Shared ReadOnly Property Access_To_System_Denied As String = String.Empty
        Friend Shared ReadOnly Property Bad_Certificater_Authority As String = String.Empty
        Friend Shared ReadOnly Property Failed_Chain_Revocation As String = String.Empty
        Friend Shared ReadOnly Property Failed_Chain_Self_Signed As String = String.Empty
        Friend Shared ReadOnly Property Failed_Chain_Could_Not_Establish_Trust As String = String.Empty
        Friend Shared ReadOnly Property Failed_Chain_Untrusted_Pub_CA As String = String.Empty
        ''' <summary>
        ''' Each FallBack_ text has a counterpart above with the same name but without the prefix.
        ''' Keep the two lists aligned when adding an entry.
        ''' </summary>
        Friend Shared ReadOnly Property FallBack_Access_To_System_Denied As String = String.Empty
        Friend Shared ReadOnly Property FallBack_Bad_Certificater_Authority As String = String.Empty
        Friend Shared ReadOnly Property FallBack_Failed_Chain_Revocation As String = String.Empty
        Friend Shared ReadOnly Property FallBack_Failed_Chain_Self_Signed As String = String.Empty
        Friend Shared ReadOnly Property FallBack_Failed_Chain_Could_Not_Establish_Trust As String = String.Empty
        Friend Shared ReadOnly Property FallBack_Failed_Chain_Untrusted_Pub_CA As String = String.Empty
        ''' <summary>
        ''' These texts follow the same run-time pattern as the ones above, so giving one a value
        ''' does not require rebuilding code that reads it.
        ''' </summary>
        Friend Shared ReadOnly Property No_Response_From_Server As String = String.Empty
        Friend Shared ReadOnly Property CertificateError As String = String.Empty
        Friend Shared ReadOnly Property Cert_Invalid As String = String.Empty
        Friend Shared ReadOnly Property Cert_Self_Signed As String = String.Empty
        Friend Shared ReadOnly Property Cert_Trust_Fail As String = String.Empty
        Friend Shared ReadOnly Property Untrusted_Public_Cert As String = String.Empty
    End Class
End Namespace
