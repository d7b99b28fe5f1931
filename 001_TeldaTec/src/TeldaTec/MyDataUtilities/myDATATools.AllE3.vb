' Checks the current session and, depending on a numeric check type, returns invoice-related data
' or an error code. Both functions run the same checks in the same order: base setup, a numeric
' path value, the authorization flag, the category code, and then the header date, which is set to
' 365 days back when it is blank. getAllE3Names returns a sorted dictionary that puts errors under
' the error-type key. getAllE3 returns a string array in which early errors stand alone and later
' ones follow the error-code constant. Either function returns Nothing for a check type it does
' not recognize.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Web.Script.Serialization
Imports TeldaTec.MyDataUtilities.myDATADocuments
Imports TeldaTec.MyDataUtilities.myDatabase
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

#Region "myData create/update class depedancies"

#End Region
#Region "Tools that reply for JSON"

#End Region
#Region "Comunicate with myData servers"

#End Region
#Region "myData actions on DB"

#End Region


#Region "myData Documents"

    Public Function getAllE3Names(ByVal checkType As Integer) As SortedDictionary(Of String, Object)
        CheckBaseInitial()
        CheckModelBasicSetting(VERSION)

        Dim pars As New SortedDictionary(Of String, Object)
        Call CheckPars(pars)

        Dim u = _session.CreateEntry()
        Dim v = _session.CreateBuilder()
        Dim tranDiaryID As Object = _session.GetPathValue()
        ' A DBNull or non-numeric path value ends the call with 887 before the service flags or
        ' the header are read.
        If TypeOf tranDiaryID Is DBNull OrElse Not IsNumeric(tranDiaryID) Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, "887")
            Return pars
        End If

        If DataQueryService.IsAuthorized Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, "674")
            Return pars
        End If

        If String.Equals(DataQueryService.CategoryCode, "24") Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, DataQueryService.CategoryCode)
            Return pars
        End If

        u.Verify(_session.GetCaption(), _session.GetTitle())

        ' A blank header gets a date 365 days back, so that the CDate on the next line has a value
        ' to parse.
        If _session.GetHeaderValue() = "" Then
            _session.SetTarget(CStr(Now.AddDays(-365)))
        End If
        Dim stDate As Date = CDate(_session.GetHeaderValue())

        If (_session.GetCaption() = "" Or _session.GetTitle() = "") Or _session.GetHeaderValue() = "" Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, "297")
            Return pars
        ElseIf CInt(stDate.ToString("yyyyMM")) > CInt(Now.ToString("yyyyMM")) Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, "674")
            Return pars
        ElseIf _session.GetCaption().Length < 5 Or _session.GetTitle().Length < 5 Then
            pars.Add(dbTables.MyDATAFieldNames.CHECK_ERROR_TYPE, "608")
            Return pars
        ElseIf checkType = 25608 Then
            Return v.FetchPage(dbTables.ConstClass.check_invoice_node)
        ElseIf checkType = 25612 Then
            Return v.FetchPage(dbTables.ConstClass.sendInvoicesProcess)
        ElseIf checkType = 25616 Then
            Dim checkInvNode As New Dictionary(Of String, Object)
            Dim sendInvNode As New Dictionary(Of String, Object)

            ' ToDictionary copies each page so that the two can be combined with Union.
            checkInvNode = v.FetchPage(dbTables.ConstClass.check_invoice_node).ToDictionary(Function(x) x.Key, Function(y) y.Value)
            sendInvNode = v.FetchPage(dbTables.ConstClass.sendInvoicesProcess).ToDictionary(Function(x) x.Key, Function(y) y.Value)

            Dim e3MergedData As New Dictionary(Of String, Object)
            ' Union drops only key/value pairs that are equal in both pages. If both pages have
            ' the same key with different values, ToDictionary throws on the duplicate key.
            e3MergedData = checkInvNode.Union(sendInvNode).ToDictionary(Function(x) x.Key, Function(y) y.Value)

            ' Copying into a SortedDictionary gives this branch the same key-ordered return type
            ' as the single-page branches.
            Dim jsonData = New SortedDictionary(Of String, Object)(e3MergedData)
            Return jsonData

        Else
            Return Nothing
        End If
    End Function

    Public Function getAllE3(ByVal checkType As Integer) As String()
        CheckBaseInitial()
        CheckModelBasicSetting(VERSION)

        Dim tranDiaryID As Object = _session.GetPathValue()
        ' This early error and the next two are returned as one-element arrays without the
        ' ERROR_CODE prefix used further down, so callers must handle both shapes.
        If TypeOf tranDiaryID Is DBNull OrElse Not IsNumeric(tranDiaryID) Then Return {"887"}

        Dim u = _session.CreateEntry()
        If DataQueryService.IsAuthorized Then Return {"674"}
        If String.Equals(DataQueryService.CategoryCode, "24") Then Return {DataQueryService.CategoryCode}

        u.CheckIfIdentificationIsSet()

        If _session.GetHeaderValue() = "" Then
            _session.SetTarget(CStr(Now.AddDays(-365)))
        End If
        Dim stDate As Date = CDate(_session.GetHeaderValue())

        If (_session.GetCaption() = "" Or _session.GetTitle() = "") Or _session.GetHeaderValue() = "" Then
            Return {dbTables.ConstClass.ERROR_CODE, "297"}
        ElseIf CInt(stDate.ToString("yyyyMM")) > CInt(Now.ToString("yyyyMM")) Then
            Return {dbTables.ConstClass.ERROR_CODE, "674"}
        ElseIf checkType = 25608 Then
            ' CType needs the builder result to already be a String array; any other runtime type
            ' throws an InvalidCastException.
            Return CType(_session.CreateBuilder().GetCheckInvoiceNames(True), String())
        ElseIf checkType = 25612 Then
            Return CType(_session.CreateBuilder().GetSendInvoicesNames(), String())
        Else
            Return Nothing
        End If
    End Function


#End Region

End Class
End Namespace
