' Entry points for fetching customer records: RequestCustomers normalises the search terms and
' passes configured authentication keys, the company VAT number and the debug flag to
' DownloadPages, while GetCustomers and GetCustomer return results through BuildCustomerTable and
' LoadCustomerData.
Option Strict Off 'Needed for Newtonsoft Json deserialization when Date types are Date or Datetime

Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Web
Imports TeldaTec.Utilities.BaseEncode
Imports Newtonsoft.Json
Imports System.Globalization.DateTimeStyles

Namespace TeldaTec.DigitalCustomerBase
    Partial Public Class DigitalCustomers

#Region "[Requests]"
        Public Sub RequestCustomers(ByVal initialCustomerID As String, ByVal maxPages As Integer, Optional ByVal SearchParam() As String = Nothing, Optional ByVal GreekErrors As Boolean = False)
            ActionFlow.Log("", "Running RequestCustomers")
            ' A missing or empty SearchParam is replaced by a one-element array holding "", so
            ' DownloadPages always receives at least one search term.
            If IsNothing(SearchParam) Then
                ' An upper bound of 1 - 1 = 0 declares exactly one element.
                Dim newSearchParam(1 - 1) As String
                newSearchParam(0) = ""
                SearchParam = newSearchParam
            ElseIf SearchParam.Count < 1 Then
                Dim newSearchParam(1 - 1) As String
                newSearchParam(0) = ""
                SearchParam = newSearchParam
            End If
            'Run Request
            DownloadPages(Data.Keys("AuthenticationRequestURL"), Data.Keys("AuthenticationUsername"), initialCustomerID, "", CreateDebugFiles <> 0, maxPages, Data.CompanyVATNumber, SearchParam, GreekErrors)
        End Sub

#End Region

#Region "[Customer information]"
        Public Function GetCustomers() As DataTable
            Return BuildCustomerTable()
        End Function

        ''' <summary>
        ''' The index is passed to LoadCustomerData unchanged.
        ''' </summary>
        Public Function GetCustomer(ByVal index As Integer) As CustomerData
            Return LoadCustomerData(index)
        End Function

#End Region

#Region "[myCustomers functions]"


#End Region

    End Class
End Namespace
