' Updates a customer through the API: the incoming customer is validated, its fields are copied
' onto the shared TransCustomer, which is validated against a new request object that is then sent
' as a PATCH. Every outcome, whether an error or an API result, comes back as a string.
Imports TeldaTec.DigitalCustomerBase.DigitalCustomers
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    Public Function UpdateCustomer(customer As UpCustomer, Optional GreekErrors As Boolean = False) As String

        If customer Is Nothing Then Return "Customer could not be empty"

        Try
            ' MText is not local, so it is cleared before use.
            MText = ""
            Dim MtextRes = customer.ValidateAndReturn(MText)

            ' A non-empty result means validation failed, so the API is never called.
            If Not MtextRes = "" Then
                appendlog(MText)
                Return MText

            End If
            With TransCustomer
                ' Branch feeds Vat, while exCode fills both Tin and exCode.
                .Vat = customer.Branch
                .Tin = customer.exCode
                .Name = customer.Name
                .Address = customer.Address
                .Area = customer.Town
                .PostalCode = customer.Postal
                .Email = customer.Email
                .Contact = customer.ContactName
                .Phone = customer.Phone
                .Country = customer.Country
                .exCode = customer.exCode
                Dim requestCustomer As New UpCustomer.TransUpCustomer
                ' requestCustomer goes through this validation and is then posted, rather than
                ' TransCustomer itself.
                Dim TransCustomerRes = .ValidateAndReturn(requestCustomer)


                If Not TransCustomerRes = "" Then
                    If GreekErrors Then

                        Return GetGreekErrors(TransCustomerRes)
                    Else
                        Return TransCustomerRes
                    End If
                End If

                ' GetPostVars flattens the request into the single value keyed "customer".
                Return call_api(Of String)(UrlOf.UpdateCustomer, enumMethod.PATCH,
                                      (New Dictionary(Of String, String) From {
                                          {"customer", GetPostVars(requestCustomer)}}))


            End With

        Catch ex As Exception
            ' Exception details only reach the log, and the caller gets the generic application
            ' error.
            appendlog(ex.Message)
            Return Mc.ApplicationError
        End Try

    End Function


End Class
End Namespace
