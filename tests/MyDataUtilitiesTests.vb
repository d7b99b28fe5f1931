Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports Singletons
Imports TeldaTec.MyDataUtilities

' The licence service's answer is shared by every service, so these tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MyDataUtilitiesTests
    Implements IDisposable

    Private ReadOnly _culture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly _session As New ReportGateway

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _culture
        DataQueryService.CategoryCode = ""
    End Sub

    ' The constructor stops at its settings read (hidden registry key), so the tests begin behind
    ' it, in the culture it sets and with a session of their own.
    Private Function Tools() As myDATATools
        Thread.CurrentThread.CurrentCulture = New CultureInfo("el-GR")
        Dim instance = CType(FormatterServices.GetUninitializedObject(GetType(myDATATools)), myDATATools)
        GetType(myDATATools).GetField("_session", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(instance, _session)
        Return instance
    End Function

    Private Sub Licensed(Optional header As String = Nothing)
        _session.SetDescription("user")
        _session.SetSource("key")
        If header IsNot Nothing Then _session.SetTarget(header)
    End Sub

    <Fact>
    Public Sub NewStopsAtTheHiddenSettingsKey()
        Assert.Throws(Of ArgumentException)(Function() New myDATATools("user", "key"))
        Assert.Throws(Of ArgumentException)(Function() New ExchangeRates("user", "key", 1, "EUR", "USD"))
    End Sub

    <Fact>
    Public Sub InvoiceTypesInEitherLanguage()
        Dim types = Tools().getInvoiceType(True)
        Assert.Equal(8, types.Count)
        Assert.Equal("Retail Sales Receipt", types("11.1"))
        Assert.Equal("ΑΛΠ", Tools().getInvoiceType()("11.1"))
    End Sub

    <Fact>
    Public Sub PaymentMethodWithoutSettingsIsSixteenFromNowOn()
        Global.My.MySettings.Default.QUIQ_PAY_REG_DATE = ""
        Dim method = CType(Tools().getPaymentMethods()("PAYMENT_METHOD"), Dictionary(Of String, Object))
        Assert.Equal("16", method("TYPE"))
        Assert.True(CDate(Global.My.MySettings.Default.QUIQ_PAY_REG_DATE) <= Now)
    End Sub

    <Fact>
    Public Sub MeasurementUnitsAreCachedFromTheReply()
        Dim reply = IO.Path.GetTempFileName()
        IO.File.WriteAllText(reply, "<Units><Unit><unit_Code>1</unit_Code><unit_Descr>Τεμάχια</unit_Descr></Unit></Units>")
        Try
            currenDescribePath = New Uri(reply).AbsoluteUri
            Dim summary = Tools().getMeasurementUnit()
            Assert.Equal(True, summary("Success"))
            Dim cache = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyDataEntities", "ΒΟΗΘΗΤΙΚΟΙ ΠΙΝΑΚΕΣ", "MeasurementUnit", "MeasurementUnit.json")
            Assert.Contains("Τεμάχια", IO.File.ReadAllText(cache))
        Finally
            currenDescribePath = ""
            IO.File.Delete(reply)
        End Try
        Assert.Equal(False, Tools().getMeasurementUnit()("Success"))
    End Sub

    <Fact>
    Public Sub InvoiceVariationTypesAnswerUnderFivePointOne()
        Call New DataQueryService().Verify("user", "key")
        Assert.True(Tools().getInvoiceVariationType(True).ContainsKey("5.1"))
    End Sub

    <Fact>
    Public Sub SpecialInvoiceCategoriesBehindTheLicenceCheck()
        Assert.Equal("003", Tools().getspecialInvoiceCategory().Keys.Single())
        Licensed()
        DataQueryService.CategoryCode = "-1"
        Assert.Equal("Tax Free", Tools().getspecialInvoiceCategory(True)("4"))
    End Sub

    ' A combination that no list holds is not valid.
    <Fact>
    Public Sub CombinationsNoListHoldsAreInvalid()
        Dim lists = Tools()
        Licensed(CStr(Now.AddDays(-1)))
        Dim combination As New myDATATools.CombinationRecord With {.Type = "1.1", .Code = "E3_561_001", .Category = "category1_1"}
        Dim checked = lists.checkE3Class(New List(Of myDATATools.CombinationRecord) From {combination}, 0, False)
        Assert.False(checked("1.1|E3_561_001|category1_1"))
    End Sub

    <Fact>
    Public Sub FixedListsStartWithTheEmptyChoice()
        Dim lists = Tools()
        Assert.Equal("Motor Vehicles", lists.getOtherCorrelatedEntitiesType(True)(2))
        Dim fuels = lists.getFuelCode()
        Assert.Equal(30, fuels.Count)
        Assert.Equal("", fuels(0))
        Assert.Equal("Πετρέλαιο κίνησης (Diesel)", fuels(40))
        Assert.Equal("Diesel", lists.getFuelCode(True)(7))
        Assert.Equal("Rental", lists.getDclClientServiceType(True)(70))
        Assert.Equal("Own use", lists.getDclVehicleMovementPurpose(True)(77))
        Assert.Equal("Τιμολόγιο", lists.getDclInvoiceKind()(xmlTags.xmlTyposParastatikouTimologio_descr))
        Assert.False(lists.getNonConvertList("1.1"))
    End Sub

    <Fact>
    Public Sub PeppolVatexAndCpvCodes()
        Assert.Equal("Intra-Community supply", Tools().getPeppolVatex()("VATEX-EU-IC"))
        Assert.Equal("Construction work", Tools().getPeppolCPV("el")("45000000-7"))
    End Sub

    <Fact>
    Public Sub AllE3NamesNeedANumericPath()
        Assert.Equal("887", Tools().getAllE3Names(25608)(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE))
    End Sub

    <Fact>
    Public Sub CountriesBehindTheLicenceCheck()
        Assert.True(Tools().getCountries().ContainsKey("error"))
        Licensed()
        DataQueryService.CategoryCode = "OK"
        Dim countries = Tools().getCountries()
        Assert.Equal(246, countries.Count)
        Assert.Equal("GREECE", countries("GR"))
    End Sub

    <Fact>
    Public Sub ContractIncomeIsExemptUnderSectionA()
        MyInvoice.InvoiceHeader.invoiceType = "7.1"
        Try
            Assert.Equal("VAT_EXEMPTION_SECTION_A", Tools().getVatExemptionCategory()("CLASSIFICATION_VAT_TYPE"))
        Finally
            MyInvoice.InvoiceHeader.invoiceType = ""
        End Try
        Assert.Empty(Tools().getVatExemptionCategory())
    End Sub

    ' The licence service refuses the user and key, and its answer is the registry's reply: every
    ' field comes out empty, and the tax id stops at its hidden start position.
    <Fact>
    Public Sub TaxRegistryLookupAnswersTheLicenceRefusal()
        Dim search As New VatSearchTaxis("taxisUser", "taxisKey", "094019245", "094019245", "user", "key")
        Assert.Equal("", search.Gonomasia())
        Assert.Equal("", search.GNomos("10431"))
        Assert.Throws(Of ArgumentException)(Function() search.TaxId())
    End Sub

    <Fact>
    Public Sub ViesSearchStopsAtItsHiddenSettingsKey()
        Dim search As New VatSearchVIES("EL", "094019245", "user", "key")
        Assert.False(search.checkVAT_Format())
        Assert.Throws(Of ArgumentException)(Function() search.searchVIES())
    End Sub
End Class
