' Both functions return a code-to-name dictionary parsed from a text string, after running the
' same chain of guard checks against the session and DataQueryService. Each guard that fails
' returns a one-entry dictionary keyed "1" whose value is a message, in place of the map. The date
' guard needs the session header value to hold a date later than today, and it seeds that value
' with a future date when it is empty. The map text is cut apart with plain string splits rather
' than a JSON parser.
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools


#Region " ENUMERATIVES "

#End Region
#Region " CONSTANTS "

#End Region
#Region " CLASS MEMBERS "

#End Region
#Region " PROPERTIES "

#End Region
#Region " CONSTRUCTORS & DESTRUCTOR "

#End Region
#Region " MEMBER FUNCTIONS "

    ''' <summary>
    ''' Gives the vatex map from LoadPeppolVatexJson, or a single "1" entry with a message when any
    ''' guard below stops it.
    ''' </summary>
    Public Function getPeppolVatex() As Dictionary(Of String, String)
        GetOption().D(GetOpt(Types.Peppol))
        Dim j As Dictionary(Of String, String) = New Dictionary(Of String, String)
        j.Clear()
        Dim saas As DataQueryService = _session.CreateEntry()
        Dim currentprop As ConnectionProbe = _session.CreateBuilder()
        Dim comp = _session.GetPathValue()

        ' A path value of exactly "1" ends the call before any other check runs.
        If comp = "1" Then
            j.Add("1", "No Peppol Exceptions Data found")
            Return j
        End If

        If DataQueryService.ProcessedFlag Then
            j.Add("1", "Code names for govs and vatexes not supported.")
            Return j
        End If

        ' An error category is passed back unchanged as the message text.
        If DataQueryService.CategoryCode.StartsWith("ERROR") Then
            j.Add("1", DataQueryService.CategoryCode)
            Return j
        End If

        saas.CheckIfIdentificationIsSet()
        ' When no header value exists, a target date of today plus the configured number of days
        ' is set before the header value is read as a date.
        If _session.GetHeaderValue() = "" Then
            _session.SetTarget(CStr(UTCnow.AddDays(FixDays(Fields.LOAD_SALES_DATA_EVERY_DAYS))))
        End If

        Dim NEXTTIME As Date = CDate(_session.GetHeaderValue())
        Dim NOWEET As Date = CDate(Format(UTCnow, "yyyy-MM-dd"))

        '1.CHECK DATES
        If (_session.GetCaption() = "" Or _session.GetTitle() = "") And _session.GetHeaderValue() = "" Then j.Add("1", "Company customer conversion date rule empty = not active") : Return j
        ' Both dates become eight-digit yyyyMMdd strings, which compare in date order because they
        ' have the same width and the year comes first. An equal day fails the test, so the next
        ' date must be strictly after today.
        If Not (Replace(Format(NEXTTIME, "yyyy/MM/dd"), "/", "") > Replace(Format(UTCnow, "yyyy/MM/dd"), "/", "")) Then j.Add("1", "Code names for govs and vatexes not supported.") : Return j
        If _session.GetCaption() = "TRIAL" Or _session.GetTitle() = "DEMO" _
            Then j.Add("1", "Company customer conversion date rule period incorrect.") : Return j

        '===PEPPOL VATEX MAP===
        Dim cs As String = LoadPeppolVatexJson()
        ' Each piece left after cutting at the quote-brace text is one pair. Empty pieces are
        ' dropped.
        Dim cu As String() = {"""}"}
        Dim cv As String() = cs.Split(cu, StringSplitOptions.RemoveEmptyEntries)
        Dim maptpye As New Dictionary(Of String, String)
        For Each vatex As String In cv
            Dim key2 As String() = {""":"""}
            ' The part before the first quote-colon-quote becomes the key and the part after it
            ' the value. A piece without that separator has no kv(1) and throws.
            Dim kv As String() = vatex.Split(key2, StringSplitOptions.RemoveEmptyEntries)
            ' Assigning through the indexer lets a repeated key overwrite the earlier value
            ' instead of throwing as Add would.
            maptpye(kv(0)) = kv(1)
        Next

        '===END PEPPOL VATEX MAP===
        Return maptpye
    End Function


    ''' <summary>
    ''' Runs the same guards as getPeppolVatex but parses the text from LoadPeppolGovsJson.
    ''' </summary>
    Public Function getGovs() As Dictionary(Of String, String)
        GetOption().D(GetOpt(Types.Peppol))
        Dim j As Dictionary(Of String, String) = New Dictionary(Of String, String)
        j.Clear()
        Dim saas As DataQueryService = _session.CreateEntry()
        Dim currentprop As ConnectionProbe = _session.CreateBuilder()
        Dim comp = _session.GetPathValue()

        If comp = "1" Then
            j.Add("1", "No Peppol Exceptions Data found")
            Return j
        End If

        If DataQueryService.ProcessedFlag Then
            j.Add("1", "Code names for govs and vatexes not supported.")
            Return j
        End If

        If DataQueryService.CategoryCode.StartsWith("ERROR") Then
            j.Add("1", DataQueryService.CategoryCode)
            Return j
        End If

        saas.CheckIfIdentificationIsSet()
        If _session.GetHeaderValue() = "" Then 'if its the first time it is getting done
            _session.SetTarget(CStr(UTCnow.AddDays(FixDays(Fields.LOAD_SALES_DATA_EVERY_DAYS))))
        End If


        Dim NEXTTIME As Date = CDate(_session.GetHeaderValue())
        Dim NOWEET As Date = CDate(Format(UTCnow, "yyyy-MM-dd"))

        '1.CHECK DATES
        If (_session.GetCaption() = "" Or _session.GetTitle() = "") And _session.GetHeaderValue() = "" Then j.Add("1", "Company customer conversion date rule empty = not active") : Return j
        ' The same strict next-day date comparison applies here. A next date equal to today stops
        ' the call.
        If Not (Replace(Format(NEXTTIME, "yyyy/MM/dd"), "/", "") > Replace(Format(UTCnow, "yyyy/MM/dd"), "/", "")) Then j.Add("1", "Code names for govs and vatexes not supported.") : Return j
        If _session.GetCaption() = "TRIAL" Or _session.GetTitle() = "DEMO" _
            Then j.Add("1", "Company customer conversion date rule period incorrect.") : Return j

        '===PEPPOL GOVERNMENT MAP===
        'Load govs from jsonstring
        Dim cs As String = LoadPeppolGovsJson()
        Dim cu As String() = {"""}"}
        Dim cv As String() = cs.Split(cu, StringSplitOptions.RemoveEmptyEntries)
        '
        'load EL gov codes from jsonstring:
        Dim maptpye As New Dictionary(Of String, String)
        For Each gov As String In cv
            Dim key2 As String() = {""":"""}
            Dim kv As String() = gov.Split(key2, StringSplitOptions.RemoveEmptyEntries)
            ' A repeated government code keeps the last value read.
            maptpye(kv(0)) = kv(1)
        Next

        '===END PEPPOL GOVERNMENT MAP===
        Return maptpye
    End Function


#End Region
#Region " OVERLOADED OPERATORS "

#End Region
#Region " OPERATORS "

#End Region
#Region " NESTED TYPES "

#End Region

End Class
End Namespace
