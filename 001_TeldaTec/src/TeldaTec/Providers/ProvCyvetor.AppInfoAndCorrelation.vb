' Builds Newtonsoft JSON properties for a request: an application-identity block under "rootInfo"
' and an "invoicesSentBefore" list pointing to a correlated earlier invoice, each returned as a
' JProperty for a larger object.
Imports System.Data.SqlClient
Imports TeldaTec.MyDataApi
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
  Partial Public Class ProvCyvetor

#Region " Declarations & Properties "

  Private Function BuildAppInfo(appInfo As appInfo) As JProperty
    ' A missing appInfo, or a null or empty code or vendor, falls back to placeholder strings, so
    ' both keys always carry text.
    If IsNothing(appInfo) Then
      appInfo = New appInfo
      appInfo.appCode = "YOUR_APP_CODE"
      appInfo.appVendor = "YOUR_APP_VENDOR"
    Else
      If String.IsNullOrEmpty(appInfo.appCode) Then appInfo.appCode = "YOUR_APP_CODE"
      If String.IsNullOrEmpty(appInfo.appVendor) Then appInfo.appVendor = "YOUR_APP_VENDOR"
    End If

    Dim items = New JObject(New JProperty("appCode", appInfo.appCode), New JProperty("appVendor", appInfo.appVendor))
    Return New JProperty("rootInfo", items)
  End Function

  Private Function BuildInvoiceEntry(invHead As MyDataApi.SendInvoices.invoice, senderInvID As String, cyvetorInfo As cyvetorData) As JProperty
    ' Only invoiceType "8" adds an entry, taken from the correlated invoice number in extraDetails
    ' with a null sender date; other types return the property without that entry.
    If invHead.elements.invoiceType = "8" Then
      Dim items As JArray = New JArray
      items.Add(New JObject(
                  New JProperty("senderInvoiceNumber", cyvetorInfo.extraDetails.correlatedInvoice),
                  New JProperty("senderInvoicedAt", Nothing)))
      Return New JProperty("invoicesSentBefore", items)
    End If

    Return New JProperty("invoicesSentBefore")
  End Function

#End Region

End Class
End Namespace
