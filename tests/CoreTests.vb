Imports Singletons

Public Class CoreTests
    ' The licence service refuses every user and key, and the refusal is what the checks report.
    <Fact>
    Public Sub LicenceCheckRefuses()
        Dim service As DataQueryService = New ReportGateway().CreateEntry()
        Assert.False(service.Verify("user", "key"))
        Assert.StartsWith("Licence refused", DataQueryService.CategoryCode)
    End Sub
End Class
