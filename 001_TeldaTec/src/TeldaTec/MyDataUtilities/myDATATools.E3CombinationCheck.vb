' Decides which E3 classification applies to a set of combination records and returns it as a
' dictionary of string keys to flags. Session and shared query state are checked first, and each
' of those checks can end the call at once with a single code such as E33, E34, E36, E32 or E31.
' Only when none of them applies does it load the customer list, the vendor list or both. Each
' record's type, code and category are then matched against that list to mark it True or False.
Imports System.Windows.Forms
Imports DalnonoAX
Imports Newtonsoft.Json
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools
    ''' <summary>
    ''' The result has two shapes: an early exit returns one status key set to True, and otherwise
    ''' there is one key per distinct combination. With OnlyE3Category those keys are
    ''' "Code|Category", except for Code "True" with Category "158", which keeps
    ''' "Type|Code|Category".
    ''' </summary>
    Public Function checkE3Class(combs As List(Of CombinationRecord), type As Integer, OnlyE3Category As Boolean) As Dictionary(Of String, Boolean)
        Dim xx = AXreadCategories()
        'E3Type = list of mydatacodes for E3
        Dim E3TypeList As New Dictionary(Of String, Boolean)
        E3TypeList.Clear()
        Dim coy As DataQueryService = _session.CreateEntry()
        Dim comp As ConnectionProbe = _session.CreateBuilder()
        Dim idComp As Object = _session.GetPathValue()
        If idComp = "941" Then
            E3TypeList.Add("E33", True)
            Return E3TypeList
        End If
        If DataQueryService.ProcessedFlag Then
            E3TypeList.Add("E34", True)
            Return E3TypeList
        End If
        If DataQueryService.CategoryCode.Equals("NotPayed") Then
            E3TypeList.Add("E36" & DataQueryService.CategoryCode, True)
            Return E3TypeList
        End If
        'start check if in specific dates tje doc is within the allowed range and skip eventing
        Dim check As Boolean = coy.Verify(_session.GetCaption(), _session.GetTitle())
        ' An empty header value is handled by setting the target to tomorrow's date string before
        ' the header is read back and parsed with CDate.
        If _session.GetHeaderValue() = "" Then
            _session.SetTarget(CStr(Date.Now.AddDays(1)))
        End If
        Dim consolidation As Date = CDate(_session.GetHeaderValue())
        Dim currentDate As Date = Date.Today
        If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
            E3TypeList.Add("E32", True)
            Return E3TypeList
        ElseIf (Replace(Format(consolidation, "yyyy/MM/dd"), "/", "") > Replace(Format(Date.Now, "yyyy/MM/dd"), "/", "")) = True Then
            E3TypeList.Add("E34", True)
            Return E3TypeList
        ElseIf _session.GetCaption() = "N/A" Or _session.GetTitle() = "N/A" Then
            E3TypeList.Add("E31", True)
            Return E3TypeList
        End If

        '////////////////////////end of check for activation////////////////
        Dim xlist As New ArrayList
        ' A type that matches none of the three branches leaves xlist empty, so the inner loop
        ' never runs and every entry keeps the value it was first given.
        If type = dINVOICE.ERP_customer Then
            xlist = comp.ListOfCustomercombg
        ElseIf type = dINVOICE.ERP_vendor Then

            xlist = comp.ListOfVendorcombg
        ElseIf type = dINVOICE.ERP_customerVendor Then
            xlist = comp.ListOfCustomercombg
            xlist.AddRange(comp.ListOfVendorcombg)
        End If
        Dim checker As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)
        For i As Integer = 0 To combs.Count - 1
            If OnlyE3Category Then
                If combs(i).Code = "True" And combs(i).Category.Equals("158") Then
                    ' The ContainsKey checks mean a duplicate record adds no second entry, but it
                    ' can still set the existing entry to True in the loop below.
                    If checker.ContainsKey(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category) = False Then
                        checker.Add(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category, True)
                    End If
                Else
                    If checker.ContainsKey(combs(i).Code & "|" & combs(i).Category) = False Then checker.Add(combs(i).Code & "|" & combs(i).Category, False)
                End If
            Else
                If checker.ContainsKey(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category) = False Then
                    checker.Add(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category, False)
                End If
            End If
            ' xlist is read as flat triples of type, code and category, so its length is expected
            ' to be a multiple of three. Brackets are stripped before comparing, so "[158]"
            ' matches "158".
            For j As Integer = 0 To xlist.Count - 1
                ' A record with Code "True" and Category "158" is set to True on any non-empty
                ' list without any comparison.
                If combs(i).Code = "True" And combs(i).Category.Equals("158") Then
                    checker(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category) = True
                ElseIf OnlyE3Category Then
                    If Replace(Replace(CStr(xlist(j + 1)), "[", ""), "]", "") = combs(i).Code And Replace(Replace(CStr(xlist(j + 2)), "[", ""), "]", "") = combs(i).Category Then
                        checker(combs(i).Code & "|" & combs(i).Category) = True
                        Exit For
                    End If
                Else
                    If Replace(Replace(CStr(xlist(j)), "[", ""), "]", "") = combs(i).Type And Replace(Replace(CStr(xlist(j + 1)), "[", ""), "]", "") = combs(i).Code And Replace(Replace(CStr(xlist(j + 2)), "[", ""), "]", "") = combs(i).Category Then
                        checker(combs(i).Type & "|" & combs(i).Code & "|" & combs(i).Category) = True
                        Exit For
                    End If
                End If
                ' Adding 2 here plus the loop's own step of 1 moves j to the start of the next
                ' triple, for example from 0 to 3.
                j += 2
            Next
        Next

        Return checker
    End Function

End Class
End Namespace
