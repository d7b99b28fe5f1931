' Looks up one VAT number through a ReportGateway and exposes the pieces of the stored reply as
' strings and lists. The constructor sets the thread culture, builds a record from the two
' credential pairs, the searched VAT number and the caller name, and hands that record's ocode()
' result to SetHint. Each public getter forwards to a private reader that fetches the shared text
' again with GetDataValue. If that text equals string-table entry 944, the reader passes it back
' unchanged, or Nothing for list readers. Otherwise the reader cuts a marked span out with
' ExtractTag, collects regex group values, or, for the prefecture lookup, scans the rows of a
' database query.
Imports System
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Singletons

Namespace TeldaTec.MyDataUtilities

Public Class VatSearchTaxis

    ''' <summary>
    ''' The only state in the class: the constructor fills it once, and every reader afterwards only
    ''' calls GetDataValue on it, so nothing parsed is cached between calls.
    ''' </summary>
    Private ReadOnly taxisResult As New ReportGateway

    Public Sub New(taxisUser As String, taxisKey As String, searchVAT As String, calledby As String, DalnonoUser As String, DalnonoKey As String)
        ' This changes the culture of the whole calling thread, not just this object, so
        ' formatting and comparisons done later on that thread are affected too.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))
        ' Every reader depends on the state this call leaves in the gateway, which is why the
        ' lookup runs in the constructor rather than lazily.
        taxisResult.SetHint(taxisResult.CreateRecord(taxisUser, taxisKey, searchVAT, calledby, DalnonoUser, DalnonoKey).ocode())
    End Sub


    ''' <summary>
    ''' The public getters are thin wrappers; each call re-reads and re-parses the gateway text, so
    ''' calling one twice repeats the work.
    ''' </summary>
    Public Function TaxId() As String
        Return ReadTaxId()
    End Function

    Public Function GdoyDescr() As String
        Return ReadDoyDescr()
    End Function

    Public Function GdeactivationFlagDescr() As String
        Return ReadDeactivationFlagDescr()
    End Function


    Public Function GfirmFlagDescr() As String
        Return ReadFirmFlagDescr()
    End Function


    Public Function Gonomasia() As String
        Return ReadOnomasia()
    End Function

    Public Function GcommerTitle() As String
        Return ReadCommerTitle()
    End Function

    Public Function GlegalStatusDescr() As String
        Return ReadLegalStatusDescr()
    End Function

    Public Function GpostalAddress() As String
        Return ReadPostalAddress()
    End Function

    Public Function GpostalAddressNo() As String
        Return ReadPostalAddressNo()
    End Function

    Public Function GpostalZipCode() As String
        Return ReadPostalZipCode()
    End Function

    Public Function GpostalAreaDescription() As String
        Return ReadPostalAreaDescription()
    End Function

    Public Function GregistDate() As String
        Return ReadRegistDate()
    End Function

    Public Function GDrastiriotita() As ArrayList
        Return ReadDrastiriotita()
    End Function

    Public Function GDrastiriotitaDesc() As ArrayList
        Return ReadDrastiriotitaDesc()
    End Function

    Public Function GError() As String
        Return ReadError()
    End Function

    Public Function GNomos(TK As String) As String
        Return ReadNomos(TK)
    End Function

    Private Function ReadTaxId() As String
        ' The same sentinel test recurs in nearly every reader: when the stored text equals entry
        ' 944 it is returned as is instead of being parsed.
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            ' Microsoft.VisualBasic Replace returns only the text from the start position onward,
            ' so the start value read from resources can also trim leading characters, not just
            ' remove occurrences of entry 22032.
            Return Replace(ExtractTag(StringTable.GetString(139833), StringTable.GetString(139844), CStr(taxisResult.GetDataValue())), StringTable.GetString(22032), "", EmbeddedResources.ReadInt32(24096), EmbeddedResources.ReadInt32(24100), CType(EmbeddedResources.ReadInt32(24104), CompareMethod))
        End If
    End Function

    Private Function ReadDoyDescr() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(139857), StringTable.GetString(139880), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadDeactivationFlagDescr() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(139905), StringTable.GetString(139956), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadFirmFlagDescr() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140009), StringTable.GetString(140040), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadOnomasia() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140073), StringTable.GetString(140094), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadCommerTitle() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140117), StringTable.GetString(140146), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadLegalStatusDescr() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140177), StringTable.GetString(140218), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadPostalAddress() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140261), StringTable.GetString(140294), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadPostalAddressNo() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140329), StringTable.GetString(140368), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadPostalZipCode() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140409), StringTable.GetString(140444), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadPostalAreaDescription() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140481), StringTable.GetString(140532), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadRegistDate() As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return CStr(taxisResult.GetDataValue())
        Else
            Return ExtractTag(StringTable.GetString(140585), StringTable.GetString(140612), CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadDrastiriotita() As ArrayList
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            ' When the stored value equals entry 944, Nothing is returned in place of
            ' a freshly parsed list.
            Return Nothing
        Else
            Return ParseActivities(CStr(taxisResult.GetDataValue()))
        End If
    End Function

    ''' <summary>
    ''' Mirrors ReadDrastiriotita: Nothing for the sentinel text, otherwise a new list parsed with a
    ''' different pattern.
    ''' </summary>
    Private Function ReadDrastiriotitaDesc() As ArrayList
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            Return Nothing
        Else
            Return ParseActivityDescriptions(CStr(taxisResult.GetDataValue()))
        End If
    End Function

    Private Function ReadError() As String
        ' Unlike the other readers there is no sentinel test here, so the sentinel text itself
        ' goes through ExtractTag and yields an empty string when it lacks the markers.
        Return ExtractTag(StringTable.GetString(140641), StringTable.GetString(140668), CStr(taxisResult.GetDataValue()))
    End Function

    Private Function ReadNomos(postalCode As String) As String
        Dim result As String
        If taxisResult.GetDataValue() = StringTable.GetString(944) Then
            result = CStr(taxisResult.GetDataValue())
        Else
            ' The query object comes from the same gateway, and the returned ArrayList is read as
            ' a flat sequence of values rather than as rows.
            Dim query As DataQueryService = taxisResult.CreateEntry()
            result = ""
            Dim queryText As String = StringTable.GetString(140697)
            Dim areas As New ArrayList
            areas.Clear()
            areas = CType(query.RunQuery(queryText), ArrayList)
            Try
                ' The loop start, end margin, step and the offset below all come from embedded
                ' resources. The value at index is tested as a postal-code prefix, and the value
                ' at index plus the offset is taken as the answer. The first prefix that matches
                ' wins, so the order of the query's rows decides ties between overlapping
                ' prefixes.
                For index As Integer = EmbeddedResources.ReadInt32(24168) To areas.Count - EmbeddedResources.ReadInt32(24164) Step EmbeddedResources.ReadInt32(24176)
                    If postalCode.StartsWith(CStr(areas(index))) Then
                        result = CStr(areas(index + EmbeddedResources.ReadInt32(24172)))
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the text between the first startTag and the first endTag. For example,
    ''' "&lt;a&gt;X&lt;/a&gt;" with "&lt;a&gt;" and "&lt;/a&gt;" gives IndexOf 0 and 4, Substring(0,
    ''' 4) is "&lt;a&gt;X", and removing the tags leaves "X".
    ''' </summary>
    Private Function ExtractTag(startTag As String, endTag As String, text As String) As String
        Dim result As String
        If endTag.Length < EmbeddedResources.ReadInt32(24180) Then result = text.Substring(text.IndexOf(startTag))
        If startTag.Length < EmbeddedResources.ReadInt32(24184) Then result = text.Substring(EmbeddedResources.ReadInt32(24188), text.IndexOf(endTag))
        Try
            ' If either tag is missing, IndexOf gives -1. If the end tag comes before the start
            ' tag, the length turns negative. In both cases Substring throws and the catch returns
            ' an empty string. Any further copies of the tags inside the span are stripped as
            ' well.
            result = text.Substring(text.IndexOf(startTag), text.IndexOf(endTag) - text.IndexOf(startTag)).Replace(startTag, "").Replace(endTag, "")
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Each match of pattern 142365 contributes the value of the group named by entry 142454, in
    ''' the order the matches occur in the text. Text with no matches gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Private Function ParseActivities(text As String) As ArrayList
        Dim items As New ArrayList
        items.Clear()
        For Each found As Match In Regex.Matches(text, StringTable.GetString(142365))
            items.Add(found.Groups(StringTable.GetString(142454)).Value)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Uses the same group name as ParseActivities but pattern 142465, so the two lists line up
    ''' only as far as both patterns match the same entries in the same order.
    ''' </summary>
    Private Function ParseActivityDescriptions(text As String) As ArrayList
        Dim items As New ArrayList
        items.Clear()
        For Each found As Match In Regex.Matches(text, StringTable.GetString(142465))
            items.Add(found.Groups(StringTable.GetString(142454)).Value)
        Next
        Return items
    End Function
End Class


End Namespace
