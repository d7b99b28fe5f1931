' Picks which payment-method parameters to return by reading the UB parameters and generic
' settings, then running a fixed order of checks in which the first match returns. Every path
' returns the same shape: an outer dictionary whose single PAYMENT_METHOD entry holds an inner
' dictionary of seven keys, namely UB secret, username and id, INFO, TYPE, TRANSACTION_ID and
' TRANSACTION_ID_STRING. The paths differ only in the TYPE code and, on the fixed-secret path, in
' TRANSACTION_ID. Because the checks run in sequence, changing one test can move callers into a
' different branch.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.io

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

#Region "Payment Methods"

    ''' <summary>
    ''' Branch priority: a non-blank PAYMENT_METHODS setting wins over everything and gives TYPE
    ''' OTHER. Next come the merchant AFM match (2), the secret match (7), the fixed-secret user
    ''' (13), and invalid UB data once the registration date has been reached (16). The default is
    ''' 1.
    ''' </summary>
    Public Function getPaymentMethods(Optional English As Boolean = False) As Dictionary(Of String, Object)
        Const PAYMENT_METHOD_KEY As String = "PAYMENT_METHOD"
        Const PAYMENT_METHOD_DETAIL_KEY As String = "DETAIL"
        Const TYPE_KEY As String = "TYPE"
        Const CUSTOM_TYPE_KEY As String = "OTHER"
        Const T1_10_INFO_KEY As String = "INFO"
        Const T6_16_TRANSACTION_REFERENCE_KEY As String = "TRANSACTION_ID"
        Const TRANSACTION_REFERENCE_sTRING_KEY As String = "TRANSACTION_ID_STRING"

        Const PAYMENT_METHODS_STRING_KEY As String = "PAYMENT_METHODS"
        Const UB_KEY As String = "UB_PARAMETERS"
        Const UB_USERNAME_KEY As String = "UB_USERNAME"
        Const UB_SECRET_KEY As String = "UB_SECRET"
        ' keyValues is filled by exactly one branch before it is wrapped. Each branch adds its
        ' seven distinct keys once to this fresh dictionary, so Add never meets a duplicate key.
        Dim keyValuesToReturn As New Dictionary(Of String, Object)
        Dim keyValues As New Dictionary(Of String, Object)
        Dim PAYMENT_METHODS As String() = {"Prepaid Card (Apo), (e.g. wallet privileges)", "Credit Card Transaction (a lender is involved)", "Web Banking", "POS / ecommerce", "Food Coupon", "Other"}
        ' UB parameters are read once up front and reused by every branch. The merchant AFM,
        ' secret and id fields drive the later checks.
        Dim uBParameters As genericTools_2.UBParameters = getUBParameters()

        Dim paymentMethods As String = DB_Handler.GET_GENERIC_SETTINGS_VALUE(PAYMENT_METHODS_STRING_KEY)
        ' Any stored value other than BLANK_VALUE, compared case-insensitively, returns the custom
        ' OTHER type before any UB-based test runs.
        If Not (paymentMethods.Equals(BLANK_VALUE, StringComparison.InvariantCultureIgnoreCase)) Then
            keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
            keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
            keyValues.Add(UB_KEY, uBParameters.uB_ID)
            keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
            keyValues.Add(TYPE_KEY, CUSTOM_TYPE_KEY)
            keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, BLANK_VALUE)
            keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
            keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
            Return keyValuesToReturn
        End If
        If uBParameters.mERCHANT_AFM = SofCovidMerchantAFM Then
            keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
            keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
            keyValues.Add(UB_KEY, uBParameters.uB_ID)
            keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
            keyValues.Add(TYPE_KEY, "2")
            keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, BLANK_VALUE)
            keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
            keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
            Return keyValuesToReturn
        End If
        If uBParameters.sECRET.Equals(Dalnono_secret, StringComparison.InvariantCultureIgnoreCase) Then
            keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
            keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
            keyValues.Add(UB_KEY, uBParameters.uB_ID)
            keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
            keyValues.Add(TYPE_KEY, "7")
            keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, BLANK_VALUE)
            keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
            keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
            Return keyValuesToReturn
        ElseIf isFixedSecretUser() Then
            keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
            keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
            keyValues.Add(UB_KEY, uBParameters.uB_ID)
            keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
            keyValues.Add(TYPE_KEY, "13")
            keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, FREE_INFO_KEY)
            keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
            keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
            Return keyValuesToReturn
        End If
        ' UB data counts as valid only when the id equals UB_Parameters_OK, ignoring case.
        Dim uBDataValid = uBParameters.uB_ID.Equals(UB_Parameters_OK, StringComparison.InvariantCultureIgnoreCase)
        Dim allworksNeedQuiqPaySuccess As Date
        If (My.Settings.QUIQ_PAY_REG_DATE <> "") Then
            allworksNeedQuiqPaySuccess = CDate(My.Settings.QUIQ_PAY_REG_DATE)
        Else
            ' With no stored date, the setting is set to now while allworksNeedQuiqPaySuccess
            ' keeps the default Date value, so the comparison below is true on this call. For
            ' example, an empty setting plus an invalid UB id yields TYPE 16.
            My.Settings.QUIQ_PAY_REG_DATE = Now
        End If
        Dim DateAfterOrEqualToqUIQPayRegistrationDate As Boolean = (Now) >= allworksNeedQuiqPaySuccess
        ' A PRODUCTION setting of "0" forces the date check true, so in that mode an invalid UB id
        ' alone selects TYPE 16.
        If DB_Handler.GET_GENERIC_SETTINGS_VALUE(PRODUCTION_KEY) = "0" Then
            DateAfterOrEqualToqUIQPayRegistrationDate = True
        End If
        If Not (uBDataValid) AndAlso DateAfterOrEqualToqUIQPayRegistrationDate Then
            keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
            keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
            keyValues.Add(UB_KEY, uBParameters.uB_ID)
            keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
            keyValues.Add(TYPE_KEY, "16")
            keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, BLANK_VALUE)
            keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
            keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
            Return keyValuesToReturn
        End If
        ' Default path: valid UB data, or invalid data while now is still before the stored
        ' registration date, gets TYPE 1.
        keyValues.Add(UB_SECRET_KEY, uBParameters.sECRET)
        keyValues.Add(UB_USERNAME_KEY, uBParameters.uSERNAME)
        keyValues.Add(UB_KEY, uBParameters.uB_ID)
        keyValues.Add(T1_10_INFO_KEY, FREE_INFO_KEY)
        keyValues.Add(TYPE_KEY, "1")
        keyValues.Add(T6_16_TRANSACTION_REFERENCE_KEY, BLANK_VALUE)
        keyValues.Add(TRANSACTION_REFERENCE_sTRING_KEY, FREE_INFO_KEY)
        keyValuesToReturn.Add(PAYMENT_METHOD_KEY, keyValues)
        Return keyValuesToReturn
    End Function

#End Region


End Class
End Namespace
