' Builds two JSON fragments for a Cyvetor request, each returned as a JProperty for the caller to
' place in a larger object. BuildTaxSummary turns totals that LoadValues reads from the para
' string into a "rows" array, with one entry per positive total. BuildCardPayment takes the
' invoice's first payment of type 1 and turns it into a "payments" object. The two methods share
' no state and can be called in any order.
Imports TeldaTec.Core
Imports TeldaTec.ModEvraDexDataBase
Imports TeldaTec.MyDataApi
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
    Partial Public Class ProvCyvetor

#Region "Cyvetor/PARA"
        ''' <summary>
        ''' Rows follow a fixed order: 69 and 61 first, then 20, 8 and 7. Each row is added only
        ''' when its total is greater than zero, so a zero or negative total leaves no entry. Every
        ''' row has the same fixed codes and empty account and remarks fields. Only
        ''' FixedAssetCodePara and AmountPara differ from row to row.
        ''' </summary>
        Private Function BuildTaxSummary(inv As invoice, para As String, eData As cyvetorData) As JProperty
            Dim cyvetorDic = LoadValues(para)
            Dim rows = New JArray
            ' Without the totals that LoadValues reads, "rows" is an empty array.
            If cyvetorDic Is Nothing Then Return New JProperty("rows", rows)
            ' Codes 69 and 61 are emitted only when the b2g flag is set. For example, with b2g
            ' False and "#PARA_69" = 50, no 69 row appears.
            If eData.extraDetails.b2g = True Then
                If cyvetorDic("#PARA_69") > 0 Then
                    rows.Add(New JObject(
                        New JProperty("RecordTypePara", True),
                        New JProperty("Account70Para", ""),
                        New JProperty("FixedAssetCodePara", "PARA_CODE_69"),
                        New JProperty("AmountPara", cyvetorDic("#PARA_69")),
                        New JProperty("Account70TypeCddPara", "PARA_TYPE_CDD"),
                        New JProperty("RemarksPara", ""),
                        New JProperty("CurrencyPara", "PARA_CURRENCY")
                        ))
                End If
                If cyvetorDic("#PARA_61") > 0 Then
                    rows.Add(New JObject(
                        New JProperty("RecordTypePara", True),
                        New JProperty("Account70Para", ""),
                        New JProperty("FixedAssetCodePara", "PARA_CODE_61"),
                        New JProperty("AmountPara", cyvetorDic("#PARA_61")),
                        New JProperty("Account70TypeCddPara", "PARA_TYPE_CDD"),
                        New JProperty("RemarksPara", ""),
                        New JProperty("CurrencyPara", "PARA_CURRENCY")
                        ))
                End If
            End If
            ' Codes 20, 8 and 7 are checked whatever the b2g flag is.
            If cyvetorDic("#PARA_20") > 0 Then
                rows.Add(New JObject(
                    New JProperty("RecordTypePara", True),
                    New JProperty("Account70Para", ""),
                    New JProperty("FixedAssetCodePara", "PARA_CODE_20"),
                    New JProperty("AmountPara", cyvetorDic("#PARA_20")),
                    New JProperty("Account70TypeCddPara", "PARA_TYPE_CDD"),
                    New JProperty("RemarksPara", ""),
                    New JProperty("CurrencyPara", "PARA_CURRENCY")
                    ))
            End If
            If cyvetorDic("#PARA_8") > 0 Then
                rows.Add(New JObject(
                    New JProperty("RecordTypePara", True),
                    New JProperty("Account70Para", ""),
                    New JProperty("FixedAssetCodePara", "PARA_CODE_8"),
                    New JProperty("AmountPara", cyvetorDic("#PARA_8")),
                    New JProperty("Account70TypeCddPara", "PARA_TYPE_CDD"),
                    New JProperty("RemarksPara", ""),
                    New JProperty("CurrencyPara", "PARA_CURRENCY")
                    ))
            End If
            If cyvetorDic("#PARA_7") > 0 Then
                rows.Add(New JObject(
                    New JProperty("RecordTypePara", True),
                    New JProperty("Account70Para", ""),
                    New JProperty("FixedAssetCodePara", "PARA_CODE_7"),
                    New JProperty("AmountPara", cyvetorDic("#PARA_7")),
                    New JProperty("Account70TypeCddPara", "PARA_TYPE_CDD"),
                    New JProperty("RemarksPara", ""),
                    New JProperty("CurrencyPara", "PARA_CURRENCY")
                    ))
            End If
            Dim property_ = New JProperty("rows", rows)
            Return property_
        End Function
        ''' <summary>
        ''' methodType is copied unchanged into PaymentTypeCddPara, and it is 3 when the caller does
        ''' not pass it. The tip is always sent as 0.0.
        ''' </summary>
        Private Function BuildCardPayment(inv As invoice, para As String, eData As cyvetorData, Optional methodType As Integer = 3) As JProperty
            Dim paymentObj = New JObject
            For Each paymentListItem As paymentMethod In inv.payments
                ' Only payments of type 1 are used; every other type is skipped.
                If paymentListItem.type = 1 Then
                    Dim propertyName As String = "payments"
                    ' The JObject constructor takes these JProperty items as its properties.
                    ' Math.Round with two digits rounds midpoints to even by default.
                    Dim row = New Object() {
                            New JProperty("AmountPara", Math.Round(paymentListItem.amount, 2)),
                            New JProperty("TipAmountPara", 0.0),
                            New JProperty("PaymentTerminalIDPara", eData.extraDetails.paymentTerminalID),
                            New JProperty("PaymentTypeCddPara", methodType)
                            }
                    ' Returning inside the loop means only the first type-1 payment is sent, and
                    ' any later ones are ignored.
                    Return New JProperty(propertyName, New JObject(row))
                End If
            Next
            ' When no type-1 payment exists, a bare "payments" property is returned, with no
            ' content passed.
            Return New JProperty("payments")
        End Function
#End Region

    End Class
End Namespace
