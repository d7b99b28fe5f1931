Imports System.Reflection
Imports TeldaTec.DigitalCustomerBase

Public Class DigitalCustomersTests
    Private ReadOnly _register As New DigitalCustomers

    <Fact>
    Public Sub RecordFactoriesStartFromEmptyRecords()
        Dim customer = _register.newCustomer()
        Assert.InRange(customer.creationDateTime.Value, Now.AddMinutes(-1), Now)
        Assert.Null(customer.useCase.rental)
        Assert.Equal("", _register.newUpCustomer().vehicleReturnLocation)
        Assert.Equal("", _register.newCorrelation().FIM.Value.number)
    End Sub

    ' An update needs the register entry and a VAT number; the update request itself is not in
    ' these sources, so a complete update ends with the application error.
    <Fact>
    Public Sub UpdateCustomerChecksTheRecordBeforeTheRequest()
        Dim update = _register.newUpCustomer()
        Assert.Equal("The customer's register entry (dclId) is missing.", _register.UpdateCustomer(update))
        update.dclId = 7
        Assert.Equal("The customer's VAT number is missing.", _register.UpdateCustomer(update))
        update.Branch = "094019245"
        update.Name = "Papadopoulos"
        update.Town = "Athens"
        update.Postal = "10558"
        Assert.Equal("Application error while updating the customer.", _register.UpdateCustomer(update))
        ' The master data the update sent: the customer's name, and the town as its area.
        Dim sent = CType(GetType(DigitalCustomers).GetField("TransCustomer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_register), DigitalCustomers.UpCustomer.TransUpCustomer)
        Assert.Equal("Papadopoulos", sent.Name)
        Assert.Equal("Athens", sent.Area)
    End Sub

    ' No SQL Server here: the cancellation takes the code's own path for a failed connection.
    <Fact>
    Public Sub CancelCustomerReportsTheMissingDatabase()
        Assert.StartsWith("Λάθος σύνδεσης με την βάση", _register.CancelCustomer(1))
    End Sub

    <Fact>
    Public Sub ExportDataForValidationWritesTheManifestFile()
        Dim file As String = _register.ExportDataForValidation()
        Assert.StartsWith("Manifest=", IO.File.ReadAllText(file))
    End Sub

    ' The licence user is empty, which is the hidden demo user's name: nothing is sent.
    <Fact>
    Public Sub SendCustomerCorrelationsRefusesTheDemoUser()
        Assert.Equal("The demo user cannot send correlations.", _register.SendCustomerCorrelations(_register.newCorrelation()))
    End Sub

    ' A refusal is the last error, and the export then reports it instead of writing the file.
    <Fact>
    Public Sub TheLastErrorStopsTheValidationExport()
        _register.SendCustomerCorrelations(_register.newCorrelation())
        Assert.Equal("The demo user cannot send correlations.", _register.GetErrorMessage())
        Assert.StartsWith("Παρουσιάστηκαν σφάλματα", _register.ExportDataForValidation())
    End Sub
End Class
