' Decides an invoice variation type for the current session. getInvoiceVariationType records
' VariationType as the last data type used, then tries early exits in order: a session path value
' of "5.1" yields "Λ", a set DataQueryService.ProcessedFlag yields "Ε", and an empty CategoryCode
' is returned as is. Otherwise it checks identification and dates before returning a table of code
' descriptions.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports TeldaTec
Imports Newtonsoft.Json
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    Public Function getInvoiceVariationType(Optional English As Boolean = False) As Dictionary(Of String, Object)
        _LastUsed_Variables.Set_LastDataVariable(LastDataTypeEnum.VariationType)
        Dim myREturn As New Dictionary(Of String, Object)
        ' Each early exit returns this dictionary, holding the basic return data plus a single
        ' "5.1" entry.
        myDATATools.GetBasicReturnData(myREturn)
        Dim xRequest As DataQueryService = _session.CreateEntry()
        Dim var As Object = _session.GetPathValue()

        If (var = "5.1") Then
            myREturn.AddMulti("5.1", "Λ")
            Return myREturn
        ElseIf (DataQueryService.ProcessedFlag) Then
            myREturn.AddMulti("5.1", "Ε")
            Return myREturn
        ElseIf (String.Equals(DataQueryService.CategoryCode, "")) Then
            myREturn.AddMulti("5.1", DataQueryService.CategoryCode)
            Return myREturn
        Else
            xRequest.CheckIfIdentificationIsSet()

            Dim ActionAsDocDate As DateTime
            Dim xExpires As DateTime
            ' An empty header value leads to tomorrow's date being set as target before the header
            ' value is parsed with CDate.
            If (_session.GetHeaderValue() = "") Then
                _session.SetTarget(CStr(System.DateTime.Now.AddDays(1)))
            End If
            ActionAsDocDate = CDate(_session.GetHeaderValue())
            xExpires = CDate(Format(System.DateTime.Now, ""))
            If ((_session.GetCaption() = "" Or _session.GetTitle() = "") And _session.GetHeaderValue() = "") Then
                myREturn.AddMulti("5.1", "Α")
                Return myREturn
            ElseIf (Replace(Format(ActionAsDocDate, ""), "", "") > Replace(Format(System.DateTime.Now, ""), "", "")) Then
                myREturn.AddMulti("5.1", "Ε")
                Return myREturn
            End If

            ' A new dictionary without the basic return data is returned here; the English flag
            ' picks the language of the four descriptions, which share the same codes.
            Dim xReturn As New Dictionary(Of String, Object)

            If (English) Then
                xReturn.AddMulti("5.1", "Summary issuance")
                xReturn.AddMulti("58.38", "Total billed income based on criteria")
                xReturn.AddMulti("58.39", "Total billed expenses according to criteria")
                xReturn.AddMulti("58.40", "Total VAT billed by criteria")
            Else
                xReturn.AddMulti("5.1", "Συγκεντρωτική έκδοση")
                xReturn.AddMulti("58.38", "Συγκεντρωτικό ύψος αμοιβών που τιμολογήθηκαν με βάση το κριτήριο")
                xReturn.AddMulti("58.39", "Συγκεντρωτικό ύψος δαπανών που τιμολογήθηκαν με βάση το κριτήριο")
                xReturn.AddMulti("58.40", "Συγκεντρωτικό ύψος ΦΠΑ που καταλογίστηκε με βάση το κριτήριο")
            End If

            Return xReturn
        End If
    End Function

End Class
End Namespace
