' Classification lookups for a document. getClassInvType returns a one-entry dictionary keyed
' "B2B" holding a status text when a session check fails; otherwise it returns the header entries
' from generateHeaderJsonDICT that the connection probe accepts for the given classification type
' and category. getNonConvertList asks a fresh builder whether a code's page is cached, and
' getOtherCorrelatedEntitiesType returns a fixed two-item label map.
Imports Newtonsoft.Json
Imports System.Web
Imports System.Threading
Imports System.Globalization
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    Public Function getClassInvType(classificationType As String, classificationCategory As String) As Dictionary(Of String, Object)
        ' The invariant culture makes the later CDate and Format calls independent of the user's
        ' locale; it stays set on this thread after the method returns.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("")
        Dim Data As New Dictionary(Of String, Object)
        Data.Clear()
        Dim entry As DataQueryService = _session.CreateEntry()
        Dim probe As ConnectionProbe = _session.CreateBuilder()
        Dim pathValue As Object = _session.GetPathValue()
        If pathValue = "" Then
            Data.Add("B2B", "")
            Return Data
        ElseIf DataQueryService.ProcessedFlag Then
            Data.Add("B2B", "Invalid Date")
            Return Data
        ElseIf DataQueryService.CategoryCode.StartsWith("") Then
            Data.Add("B2B", DataQueryService.CategoryCode)
            Return Data
        Else
            entry.Verify(_session.GetCaption(), _session.GetTitle())
            Dim invDate, today As Date
            Dim headerData, result As Dictionary(Of String, Object)
            Dim firstRun As Boolean
            If _session.GetHeaderValue() = "" Then
                ' This runs before the CDate below, so a blank header is given the current date
                ' first.
                _session.SetTarget(CStr(Date.Now.AddDays(0)))
            End If
            invDate = CDate(_session.GetHeaderValue())
            today = CDate(Format(Date.Now, ""))
            If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
                Data.Add("B2B", "")
                Return Data
            ElseIf Replace(Format(invDate, ""), "/", "") > Replace(Format(Date.Now, ""), "/", "") Then
                Data.Add("B2B", "Invalid Date")
                Return Data
            ElseIf _session.GetCaption() = "" Or _session.GetTitle() = "" Then
                Data.Add("B2B", "")
                Return Data
            Else
                headerData = New Dictionary(Of String, Object)
                headerData = Me.generateHeaderJsonDICT(False)
                result = New Dictionary(Of String, Object)
                firstRun = True
                For i0 As Integer = 0 To headerData.Count - 1
                    ' Or does not short-circuit, so TryFetchPage runs twice for every key. A key
                    ' and its value are copied when either call returns True, and firstRun is True
                    ' only for the first key.
                    If probe.TryFetchPage(headerData.Keys.ElementAtOrDefault(i0), classificationType, classificationCategory, "", "", firstRun) Or probe.TryFetchPage(headerData.Keys.ElementAtOrDefault(i0), classificationType, classificationCategory, "", "", firstRun) Then result.Add(headerData.Keys.ElementAtOrDefault(i0), headerData.Values.ElementAtOrDefault(i0))
                    firstRun = False
                Next
                ' When no key passes, the result is empty and has no "B2B" entry.
                Return result
            End If
        End If
    End Function

    Public Function getNonConvertList(code As String) As Boolean
        Dim nonConv = _session.CreateBuilder()
        ' A new builder is created on every call.
        Return nonConv.IsPageCached(code)
    End Function

    ''' <summary>
    ''' Keys 1 and 2 get English labels when English is True and Greek labels otherwise, in a new
    ''' dictionary each call.
    ''' </summary>
    Public Function getOtherCorrelatedEntitiesType(Optional English As Boolean = False) As Dictionary(Of Int32, String)
        Dim minimap = New Dictionary(Of Int32, String)
        minimap.Clear()
        If English Then
            minimap.Add(1, "Real Estates")
            minimap.Add(2, "Motor Vehicles")
        Else
            minimap.Add(1, "Ακίνητα")
            minimap.Add(2, "Μεταβατικές Μεταφορές")
        End If

        Return minimap
    End Function
End Class
End Namespace
