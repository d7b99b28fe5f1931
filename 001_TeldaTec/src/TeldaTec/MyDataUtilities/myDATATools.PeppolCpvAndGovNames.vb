' Supplies lookup data for UBL/Peppol documents: CPV codes with descriptions, and government
' checks and names. getPeppolCPV loads the shared Peppol records once and collects the
' commodity-code restrictions. It then adds at most one extra code, chosen from the document type,
' the action mode and the current contragent. isGov and getGovName both match keys exactly in the
' dictionary returned by getGovs.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports TeldaTec.MyDataUtilities.RestRequests.OTHER
Imports System.Security.Cryptography.X509Certificates
Imports TeldaTec.MyDataUtilities.ElinkDocuments
Imports System.Net.Security
Imports System.Net.Mail
Imports TeldaTec.MyDataUtilities

Namespace TeldaTec.MyDataUtilities

Partial Public Class myDATATools


    ''' <summary>
    ''' Get Dictionary with key: cpv_code & value: cpv DESCRIPTION based on language
    ''' </summary>
    ''' <param name="language"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPeppolCPV(ByVal language As String) As Dictionary(Of String, String)
        ' The records are read only on the first call; later calls reuse the global copy.
        If GlobalVariables.peppolRecords Is Nothing Then
            setPeppolRecords(Common.File.ReadAllText("UBL\Common\32_peppol-metadata-generic-code.xml", True))
        End If
        Dim ret As New Dictionary(Of String, String)

        Dim GENERICCODE As XmlNamespaceManager = getPeppolSchema()
        ' Reset before the restriction lookup so validateResults holds only errors from this call.
        validateResults = New List(Of MyDataError) 'Remove previous errors
        getXSDcodeRestrictions(GlobalXsd.UBL21.Code.CommodityCodeType, GENERICCODE, ret)

        ' True only for a non-empty activity.
        Dim compTaxation As Boolean = CurrContragent.activity IsNot Nothing AndAlso CurrContragent.activity <> ""
        ' The branches are exclusive and the first match wins, so a cDN self-pricing document gets
        ' the Elink code even when the contragent has an activity. Its attachment/link and wage
        ' tax statement subtypes fall through to the later checks.
        If xsdTypeValidationType = UBLdocTypes.cDN _
            AndAlso xsdActionType = UBLxsdModes.SelfPricing _
            AndAlso Not (xsdActionSubCategory = UBLselfPricingSubTypes.attachment_Or_link _
                         OrElse xsdActionSubCategory = UBLselfPricingSubTypes.wage_Tax_Statement) Then
            ret.Add(Elink_S.cpv_Code, Elink_L.cpv_Code)
        ElseIf compTaxation Then
            ret.Add(Greek_Taxes_S.cpv_code_788, Greek_Taxes_L.cpv_code_788)
        ElseIf Currcontragent.vatnumber.Contains(Eu_Countries.Greece) _
            AndAlso getMyDataMark(True, CurrContragent.counterpartVat) = "-" Then
            ret.Add(myDATA_S.cpv_code, myDATA_L.cpv_code)
        End If
        Return ret
    End Function

    ''' <summary>
    '''  Check Contragent Greek VAT for govID & return if Contragent is Gov 
    ''' </summary>
    ''' <param name="greekVatNumber">Contragent Greek VAT Number</param>
    ''' <returns>True if Contragent is Gov </returns>
    ''' <remarks></remarks>
    Public Function isGov(ByVal greekVatNumber As String) As Boolean
        Dim ret As Boolean = False
        Dim govList = getGovs()
        ' FirstOrDefault gives Nothing when no key matches, so ret stays False.
        Dim govId As String = govList.Keys.FirstOrDefault(Function(k) k = greekVatNumber)

        If Not String.IsNullOrEmpty(govId) Then ret = True
        Return ret
    End Function

    ''' <summary>
    '''  get Gov Name from govID
    ''' </summary>
    ''' <param name="govID">Contragent ID for gov</param>
    ''' <returns>Gov Name</returns>
    ''' <remarks></remarks>
    Public Function getGovName(ByVal govID As String) As String
        ' A null or empty id falls back to the "100" key.
        If String.IsNullOrEmpty(govID) Then govID = "100"
        Dim ret As String = ""
        Dim govList = getGovs()
        Dim govName As String = govList.Keys.FirstOrDefault(Function(k) k = govID)

        ' govName holds the matched key; the name is the dictionary value. An unmatched id returns
        ' "".
        If Not String.IsNullOrEmpty(govName) Then ret = govList(govName)
        Return ret
    End Function

    ''' <summary>
    ''' DefaultValue is metadata only and does not initialise the fields.
    ''' </summary>
    Structure CombinationRecord
        <System.ComponentModel.DefaultValue("")> Public Type As String
        <System.ComponentModel.DefaultValue("")> Public Code As String
        <System.ComponentModel.DefaultValue("")> Public Category As String
    End Structure

End Class

End Namespace
