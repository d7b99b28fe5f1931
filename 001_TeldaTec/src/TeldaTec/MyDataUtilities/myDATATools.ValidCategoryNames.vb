' Builds a dictionary of category codes and names for the given classification type, or a single
' message under the key "word 'not'" when an earlier check stops the lookup. The checks run in
' order and the first match decides the result. Only when all of them pass are the downloaded JSON
' and XML lines merged and each "key=name" line split into an entry.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Xml
Imports System.Threading
Imports System.Web.HttpUtility
Imports Newtonsoft
Imports System.Security.Cryptography
Imports System.Globalization
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    Public Function getValidCategoryNames(classificationType As String) As Dictionary(Of String, Object)
        ' Sets the culture for the whole current thread, not just this call, so CDate and Format
        ' below use en-US rules.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        Dim retDict As New Dictionary(Of String, Object)
        retDict.Clear()
        Dim queryService As DataQueryService = _session.CreateEntry()
        Dim myDATArest As ConnectionProbe = _session.CreateBuilder()
        Dim myDATATokenType As Object = _session.GetPathValue()

        '=========================================
        '            SWITCHPOINT / TRAFFICLIGHT
        '=========================================
        If myDATATokenType = "BOTH" Then
            retDict.Add("word 'not'", "PROGRAMS DEFAULT: Invalid Category")
        ElseIf DataQueryService.IsAuthorized Then
            retDict.Add("word 'not'", "PROGRAMS DEFAULT (ENTITY°): Category Code NOT setup-ed correctly")
        ElseIf DataQueryService.CategoryCode.Contains("rcd") Then
            retDict.Add("word 'not'", DataQueryService.CategoryCode)
        Else
            queryService.CheckIfIdentificationIsSet()
            Dim lastTokeCheck, currentCheck As DateTime
            If _session.GetHeaderValue() = "" Then
                _session.SetTarget(CStr(Date.Now.AddHours(23)))
            End If
            ' CDate throws if the header value is not a date that en-US can parse.
            lastTokeCheck = CDate(_session.GetHeaderValue())
            currentCheck = Date.Now

            If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
                retDict.Add("word 'not'", "PROGRAMS DEFAULT: finding a token")
            ElseIf Replace(Format(lastTokeCheck, "yyyy/MM/dd HH:mm:ss"), "/", "") > Replace(Format(Date.Now, "yyyy/MM/dd HH:mm:ss"), "/", "") Then
                retDict.Add("word 'not'", "PROGRAMS DEFAULT (ENTITY°): Category Code NOT setup-ed correctly")
            ElseIf _session.GetCaption() = "none" Or _session.GetTitle() = "unknown" Then
                retDict.Add("word 'not'", "PROGRAMS DEFAULT: getting a token")
            Else
                Try
                    Dim categoryLines As New ArrayList
                    categoryLines.Clear()
                    Dim jsonLines As New ArrayList
                    Dim xmlLines As New ArrayList
                    jsonLines = myDATArest.DownloadPage(classificationType, "JSON")
                    xmlLines = myDATArest.DownloadPage(classificationType, "XML")
                    ' JSON lines come first, so when a key is duplicated the JSON name is the one
                    ' kept.
                    categoryLines.AddRange(jsonLines)
                    categoryLines.AddRange(xmlLines)
                    If categoryLines.Count > 0 Then
                        For i As Integer = 0 To categoryLines.Count - 1
                            Try
                                ' For "A 1=Alpha", separatorPos is 4, the key "A 1" becomes "A1"
                                ' and the name is "Alpha". A line with no "=" makes Left get -1
                                ' and throw, and a duplicate key makes Add throw; both are
                                ' skipped.
                                Dim separatorPos As Integer = InStr(CStr(categoryLines(i)), "=")
                                Dim codeKey As String = Left(CStr(categoryLines(i)), separatorPos - 1)
                                Dim codeName As String = Mid(CStr(categoryLines(i)), separatorPos + 1)
                                codeKey = Replace(codeKey, " ", "")
                                retDict.Add(codeKey, codeName)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    ' The caller gets one entry with an empty key and an empty value.
                    retDict.Add("", "")
                    Return retDict
                End Try
            End If
        End If
        ' Holds either one "word 'not'" message or the parsed codes, and is empty if no lines were
        ' downloaded.
        Return retDict
    End Function
End Class
End Namespace
