Imports System.Data.SqlClient
Imports TeldaTec.Providers

Namespace TeldaTec.DigitalCustomerBase

    ''' <summary>
    ''' Plain queries on the register's database.
    ''' </summary>
    Friend Class SQLTools
        Friend Shared Function ExecuteSQLScalar(ByVal connectionString As String, ByVal sql As String) As Object
            Using connection As New SqlConnection(connectionString), command As New SqlCommand(sql, connection)
                connection.Open()
                Return command.ExecuteScalar()
            End Using
        End Function

        ' Sets one column of the row with that ID.
        Friend Sub UpdateSQLValuesByID(ByVal connectionString As String, ByVal table As String, ByVal id As Object, ByVal value As String, ByVal column As String)
            Using connection As New SqlConnection(connectionString), command As New SqlCommand("UPDATE [" & table & "] SET [" & column & "] = @value WHERE ID = @id", connection)
                command.Parameters.AddWithValue("@value", value)
                command.Parameters.AddWithValue("@id", id)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    ' A customer's details as the register keeps them.
    Friend Class CompanyDetails
        Friend HasError As Boolean
        Friend ErrorMessage As String = ""
        Friend VAT As String = ""
        Friend AFM As String = ""
        Friend BranchCode As String = ""
    End Class

    ''' <summary>
    ''' A customer's details and payees in the register's database. The customers' table is not in
    ''' these sources; the payees are the Payees table the cancellation queries.
    ''' </summary>
    Friend Class GetCustomers
        Friend CustomerID As Long

        Friend Function GetCustomerDetailsByCustomerID(ByVal customerID As Long) As CompanyDetails
            Throw ProviderSettings.NotInSources("The register's customer table")
        End Function

        Friend Function CreateServiceCustomerClass(ByVal details As CompanyDetails) As TeldaTec.DigitalCustomer.DigitalCustomer
            Return New TeldaTec.DigitalCustomer.DigitalCustomer With {.VAT = details.VAT, .AFM = details.AFM, .BranchCode = details.BranchCode}
        End Function

        ' The active investor, IPO, ICO and European payees of the customer.
        Friend Function GetCustomerInvestors() As ArrayList
            Dim payees As New ArrayList
            Using connection As New SqlConnection(CStr(ApplicationSettings.Current.Open().ReadValue(DigitalCustomers.SettingsKey, "Connection", ""))),
                  command As New SqlCommand("SELECT ID FROM Payees WHERE CustomerID = @customerID AND deleted = 0 AND (isInvestor = 1 OR isIPO = 1 OR isICO = 1 OR isEuropean = 1)", connection)
                command.Parameters.AddWithValue("@customerID", CustomerID)
                connection.Open()
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        payees.Add(reader(0))
                    End While
                End Using
            End Using
            Return payees
        End Function
    End Class

End Namespace

Namespace TeldaTec.DigitalCustomer
    ' A customer as the register service takes it.
    Friend Class DigitalCustomer
        Friend VAT As String
        Friend AFM As String
        Friend BranchCode As String
    End Class
End Namespace
