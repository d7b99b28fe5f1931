' Picks comparison and matching routines by a mode string, and turns values into text, for the
' ConnectionProbe class. HasCombinationForMode and MatchesPattern check the mode against the same
' two stored strings and hand off to a helper for that mode, keeping a stored default result when
' neither string matches. NormalizeText reduces its input to an integer form and, when parsing
' succeeds, runs it through a fixed chain of seven rewriting calls. Both ToTextValue functions
' build a fresh TextRewriter for each call and differ only in the flag they give it.
Imports System.Text
Imports System.Xml.XPath
Imports Newtonsoft.Json
Imports System.Web
Namespace Singletons
Partial Friend Class ConnectionProbe

#Region "Dates Interpret Standard Time Language"

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Function HasCombinationForMode(ByVal value As String, ByVal entry As String, ByVal pattern As String, ByVal reserved As String, ByVal mode As String, ByVal strict As Boolean) As Boolean
        ' Default result, returned unchanged when the mode matches neither stored string.
        Dim result As Boolean = EmbeddedResources.ReadInt32(198692) <> 0
        ' The case-sensitivity flag and the expected comparison value both come from stored
        ' settings. The flag passed on to the chosen helper is also read from storage, separately
        ' for each branch.
        If String.Compare(mode, StringTable.GetString(142558), EmbeddedResources.ReadInt32(198696) <> 0) = EmbeddedResources.ReadInt32(198700) Then
            result = CompareByFirstMode(value, entry, pattern, strict, EmbeddedResources.ReadInt32(198704) <> 0)
        ElseIf String.Compare(mode, StringTable.GetString(142569), EmbeddedResources.ReadInt32(198708) <> 0) = EmbeddedResources.ReadInt32(198712) Then
            result = CompareBySecondMode(value, entry, pattern, strict, EmbeddedResources.ReadInt32(198716) <> 0)
        End If
        Return result
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Function MatchesPattern(ByVal entry As String, ByVal pattern As String, ByVal mode As String) As Boolean
        Dim result As Boolean = EmbeddedResources.ReadInt32(198720) <> 0
        Dim selected As String = mode
        ' Recognizes the same two mode strings as HasCombinationForMode, so both methods stay in
        ' step. Here the first mode goes to HasMatchingEntry and the second to MatchesEntry.
        If String.Compare(selected, StringTable.GetString(142558), EmbeddedResources.ReadInt32(198724) <> 0) <> 0 Then
            If String.Compare(selected, StringTable.GetString(142569), EmbeddedResources.ReadInt32(198728) <> 0) = 0 Then
                result = MatchesEntry(entry, pattern)
            End If
        Else
            result = HasMatchingEntry(entry, pattern)
        End If
        Return result
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Friend Function NormalizeText(ByVal text As String) As String
        Dim original As String = text
        ' This length is only an initial value, because TryParse overwrites code on both success
        ' and failure.
        Dim code As Integer = Len(text)
        Dim changed As Boolean = Integer.TryParse(original, code)
        ' For non-numeric input, TryParse leaves code at 0, so "abc" becomes "0" and is returned
        ' without further steps. " 42 " parses to 42 and becomes "42".
        text = CStr(code)
        If changed Then
            ' For parsed input, Val of the text is compared with a stored threshold, and the text
            ' is cleared when the outcome equals a stored value.
            If If(Not Val(text) <= EmbeddedResources.ReadDouble(198732), 1, 0) = EmbeddedResources.ReadInt32(198740) Then text = ""
            ' Each call receives the result of the previous one, so the seven steps run in order
            ' and later steps see earlier output.
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(941), StringTable.GetString(183188), EmbeddedResources.ReadInt32(198744), EmbeddedResources.ReadInt32(198748), CType(EmbeddedResources.ReadInt32(198752), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8172), StringTable.GetString(183277), EmbeddedResources.ReadInt32(198756), EmbeddedResources.ReadInt32(198760), CType(EmbeddedResources.ReadInt32(198764), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8175), StringTable.GetString(35691), EmbeddedResources.ReadInt32(198768), EmbeddedResources.ReadInt32(198772), CType(EmbeddedResources.ReadInt32(198776), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8178), StringTable.GetString(35706), EmbeddedResources.ReadInt32(198780), EmbeddedResources.ReadInt32(198784), CType(EmbeddedResources.ReadInt32(198788), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8181), StringTable.GetString(35721), EmbeddedResources.ReadInt32(198792), EmbeddedResources.ReadInt32(198796), CType(EmbeddedResources.ReadInt32(198800), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8184), StringTable.GetString(183368), EmbeddedResources.ReadInt32(198804), EmbeddedResources.ReadInt32(198808), CType(EmbeddedResources.ReadInt32(198812), CompareMethod))
            text = SingletonHolder0703.Invoke(text, StringTable.GetString(8187), StringTable.GetString(183391), EmbeddedResources.ReadInt32(198816), EmbeddedResources.ReadInt32(198820), CType(EmbeddedResources.ReadInt32(198824), CompareMethod))
        End If
        Return text
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Friend Function ToTextValue(ByVal value As String) As String
        ' A new rewriter is built on every call, so no state carries over between translations.
        Dim rewriter As New TextRewriter(EmbeddedResources.ReadInt32(198828) <> 0)
        Return rewriter.Translate(value)
    End Function

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Friend Function ToTextValueLegacy(ByVal value As String) As String
        ' Same as ToTextValue except that the flag is read from a different stored slot.
        Dim rewriter As New TextRewriter(EmbeddedResources.ReadInt32(198832) <> 0)
        Return rewriter.Translate(value)
    End Function

#End Region

End Class
End Namespace
