Namespace TeldaTec.DigitalCustomerBase
Partial Public Class DigitalCustomers

    ' The customer's master data that an update sends.
    Partial Public Class UpCustomer
        Public Branch As String
        Public exCode As String
        Public Name As String
        Public Town As String
        Public Address As String
        Public Postal As String
        Public Email As String
        Public ContactName As String
        Public Phone As String
        Public Country As String

        ''' <summary>
        ''' "" when the update names the register entry it changes; otherwise the error, which is
        ''' also put in message.
        ''' </summary>
        Public Function ValidateAndReturn(ByRef message As String) As String
            message = If(dclId = 0, "The customer's register entry (dclId) is missing.", "")
            Return message
        End Function

        ' The master data as the update request carries it.
        Public Class TransUpCustomer
            Public Vat As String
            Public Tin As String
            Public Name As String
            Public Address As String
            Public Area As String
            Public PostalCode As String
            Public Email As String
            Public Contact As String
            Public Phone As String
            Public Country As String
            Public exCode As String
        End Class
    End Class

    ' The master data being sent; ValidateAndReturn hands it on to the request.
    Private NotInheritable Class UpCustomerAddress
        Inherits UpCustomer.TransUpCustomer

        ''' <summary>
        ''' Copies the master data into the request's record; "" when it names a VAT number,
        ''' otherwise the error.
        ''' </summary>
        Friend Function ValidateAndReturn(ByVal target As UpCustomer.TransUpCustomer) As String
            target.Vat = Vat : target.Tin = Tin : target.Name = Name : target.Address = Address : target.Area = Area
            target.PostalCode = PostalCode : target.Email = Email : target.Contact = Contact : target.Phone = Phone
            target.Country = Country : target.exCode = exCode
            If String.IsNullOrEmpty(Vat) Then Return "The customer's VAT number is missing."
            Return ""
        End Function
    End Class

End Class
End Namespace
