' Builds a name-to-value dictionary for a category set chosen by checkType, but only once a chain
' of checks on session state has passed. Each early exit returns a one-entry dictionary under the
' same key, and its value shows which check ended the call: a path value match,
' DataQueryService.IsAuthorized, a category code match, an empty session value, a stored date
' compared with now, or particular caption or title values. If the session has no header value
' yet, one is created from the current time before that date is read. After the checks, checkType
' picks one of two fixed lists or both together, and any other value gives Nothing.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports Singletons
Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools

    Public Function getAllCategoriesNames(checkType As Integer) As Dictionary(Of String, Object)
        ' The culture set here is used by CDate and Format below, so the parsed and formatted
        ' dates follow it; it stays on the thread after the call returns.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(StringTable.GetString(7948))
        ' Every value added is a table string, except in the category-code exit, which stores
        ' DataQueryService.CategoryCode itself.
        Dim returnDict As New Dictionary(Of String, Object)
        returnDict.Clear()
        Dim dataService As DataQueryService = _session.CreateEntry()
        Dim probe As ConnectionProbe = _session.CreateBuilder()
        Dim Typeval As Object = _session.GetPathValue()
        ' The gates are tried in order, and the first one that matches returns, so these three run
        ' before any session date is read or checked.
        If Typeval = StringTable.GetString(941) Then
            returnDict.Add(StringTable.GetString(142662), StringTable.GetString(944))
            Return returnDict
        ElseIf DataQueryService.IsAuthorized Then
            returnDict.Add(StringTable.GetString(142662), StringTable.GetString(142580))
            Return returnDict
        ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
            ' The category code itself is returned as the result value, so the caller receives the
            ' matched code rather than a fixed message.
            returnDict.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return returnDict
        Else
            Dim isValid As Boolean = dataService.Verify(_session.GetCaption(), _session.GetTitle())
            Dim dtDate As Date
            Dim dtToday As Date
            ' With no stored header value, a value built from the current time and a number read
            ' from the embedded resources is passed to SetTarget, so the CDate on the next step
            ' has something to parse.
            If _session.GetHeaderValue() = "" Then
                Dim today As Date = Now
                _session.SetTarget(SingletonHolder128.Invoke(SingletonHolder029.Invoke(today, EmbeddedResources.ReadDouble(25428))))
            End If
            ' CDate throws InvalidCastException if the header value cannot be read as a date under
            ' the culture set at the top.
            dtDate = CDate(_session.GetHeaderValue())
            dtToday = CDate(Format(Now, StringTable.GetString(8279)))

            ' Or, unlike OrElse, evaluates all three getters; any one of them being empty produces
            ' the single-entry result.
            If _session.GetCaption() = "" Or _session.GetTitle() = "" Or _session.GetHeaderValue() = "" Then
                returnDict.Add(StringTable.GetString(142662), StringTable.GetString(142611))
                Return returnDict
            ElseIf If(Replace(Format(dtDate, StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(25456), EmbeddedResources.ReadInt32(25460), CType(EmbeddedResources.ReadInt32(25464), CompareMethod)) _
                > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(25468), EmbeddedResources.ReadInt32(25472), CType(EmbeddedResources.ReadInt32(25476), CompareMethod)), 1, 0) = EmbeddedResources.ReadInt32(25488) Then
                ' Both dates are formatted with the same format string, and a substring is removed
                ' with Replace using a start, count and compare method read from resources. The
                ' two strings are then compared as text, and If gives 1 when the stored date's
                ' string is greater, otherwise 0. Text comparison only orders these correctly with
                ' fixed-width fields, because "9" sorts after "10".
                returnDict.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                Return returnDict
            ElseIf _session.GetCaption() = StringTable.GetString(36453) Or _session.GetTitle() = StringTable.GetString(36464) Then
                ' This check is reached only after the date check has passed, and a caption or
                ' title match is enough to stop the call here.
                returnDict.Add(StringTable.GetString(142662), StringTable.GetString(142738))
                Return returnDict

            ElseIf checkType = EmbeddedResources.ReadInt32(25508) Then
                returnDict.Clear()
                ' Twelve key/value pairs from the string table, in a fixed insertion order.
                returnDict.Add(StringTable.GetString(142837), StringTable.GetString(142860))
                returnDict.Add(StringTable.GetString(142919), StringTable.GetString(142942))
                returnDict.Add(StringTable.GetString(142995), StringTable.GetString(143018))
                returnDict.Add(StringTable.GetString(143071), StringTable.GetString(143094))
                returnDict.Add(StringTable.GetString(143141), StringTable.GetString(143164))
                returnDict.Add(StringTable.GetString(143207), StringTable.GetString(143230))
                returnDict.Add(StringTable.GetString(143303), StringTable.GetString(143326))
                returnDict.Add(StringTable.GetString(143381), StringTable.GetString(143404))
                returnDict.Add(StringTable.GetString(143457), StringTable.GetString(143480))
                returnDict.Add(StringTable.GetString(143525), StringTable.GetString(143550))
                returnDict.Add(StringTable.GetString(143621), StringTable.GetString(143646))
                returnDict.Add(StringTable.GetString(35528), StringTable.GetString(143715))
                Return returnDict
            ElseIf checkType = EmbeddedResources.ReadInt32(25512) Then
                returnDict.Clear()
                ' Fifteen pairs, none of whose keys use the same table index as the first list's
                ' keys.
                returnDict.Add(StringTable.GetString(143734), StringTable.GetString(143757))
                returnDict.Add(StringTable.GetString(143796), StringTable.GetString(143819))
                returnDict.Add(StringTable.GetString(143854), StringTable.GetString(143877))
                returnDict.Add(StringTable.GetString(143906), StringTable.GetString(143929))
                returnDict.Add(StringTable.GetString(22614), StringTable.GetString(144004))
                returnDict.Add(StringTable.GetString(144085), StringTable.GetString(144108))
                returnDict.Add(StringTable.GetString(144169), StringTable.GetString(144192))
                returnDict.Add(StringTable.GetString(144219), StringTable.GetString(144242))
                returnDict.Add(StringTable.GetString(144277), StringTable.GetString(144300))
                returnDict.Add(StringTable.GetString(144355), StringTable.GetString(144380))
                returnDict.Add(StringTable.GetString(144433), StringTable.GetString(144458))
                returnDict.Add(StringTable.GetString(144503), StringTable.GetString(144528))
                returnDict.Add(StringTable.GetString(144599), StringTable.GetString(144624))
                returnDict.Add(StringTable.GetString(144677), StringTable.GetString(144702))
                returnDict.Add(StringTable.GetString(144751), StringTable.GetString(144776))
                Return returnDict
            ElseIf checkType = EmbeddedResources.ReadInt32(25516) Then
                returnDict.Clear()
                ' This branch repeats the twelve pairs of the first list and then the fifteen of
                ' the second, for 27 entries. If two keys resolve to the same string,
                ' Dictionary.Add throws ArgumentException.
                returnDict.Add(StringTable.GetString(142837), StringTable.GetString(142860))
                returnDict.Add(StringTable.GetString(142919), StringTable.GetString(142942))
                returnDict.Add(StringTable.GetString(142995), StringTable.GetString(143018))
                returnDict.Add(StringTable.GetString(143071), StringTable.GetString(143094))
                returnDict.Add(StringTable.GetString(143141), StringTable.GetString(143164))
                returnDict.Add(StringTable.GetString(143207), StringTable.GetString(143230))
                returnDict.Add(StringTable.GetString(143303), StringTable.GetString(143326))
                returnDict.Add(StringTable.GetString(143381), StringTable.GetString(143404))
                returnDict.Add(StringTable.GetString(143457), StringTable.GetString(143480))
                returnDict.Add(StringTable.GetString(143525), StringTable.GetString(143550))
                returnDict.Add(StringTable.GetString(143621), StringTable.GetString(143646))
                returnDict.Add(StringTable.GetString(35528), StringTable.GetString(143715))

                ' From here on, the pairs match the second list exactly, in the same order.
                returnDict.Add(StringTable.GetString(143734), StringTable.GetString(143757))
                returnDict.Add(StringTable.GetString(143796), StringTable.GetString(143819))
                returnDict.Add(StringTable.GetString(143854), StringTable.GetString(143877))
                returnDict.Add(StringTable.GetString(143906), StringTable.GetString(143929))
                returnDict.Add(StringTable.GetString(22614), StringTable.GetString(144004))
                returnDict.Add(StringTable.GetString(144085), StringTable.GetString(144108))
                returnDict.Add(StringTable.GetString(144169), StringTable.GetString(144192))
                returnDict.Add(StringTable.GetString(144219), StringTable.GetString(144242))
                returnDict.Add(StringTable.GetString(144277), StringTable.GetString(144300))
                returnDict.Add(StringTable.GetString(144355), StringTable.GetString(144380))
                returnDict.Add(StringTable.GetString(144433), StringTable.GetString(144458))
                returnDict.Add(StringTable.GetString(144503), StringTable.GetString(144528))
                returnDict.Add(StringTable.GetString(144599), StringTable.GetString(144624))
                returnDict.Add(StringTable.GetString(144677), StringTable.GetString(144702))
                returnDict.Add(StringTable.GetString(144751), StringTable.GetString(144776))
                ' Callers that check the single status key will not find it in any of the list
                ' results, because those use other keys.
                Return returnDict
            Else
                ' Any checkType not matched above falls back to Nothing.
                Return Nothing
            End If
        End If
    End Function
End Class
End Namespace
