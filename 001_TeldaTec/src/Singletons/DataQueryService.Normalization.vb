' Normalize reshapes one string in stages: numeric rounding, then substitutions chosen by whether
' the text contains or ends with certain StringTable strings, then checks that can blank the
' result. Every threshold, count and compare mode comes from EmbeddedResources, so behaviour
' depends on that store.
Namespace Singletons
Partial Class DataQueryService

    Friend Function Normalize(ByVal value As String) As String
        Dim result As String
        Dim numericValue As Double = EmbeddedResources.ReadDouble(216088)
        ' TryParse sets numericValue to zero when parsing fails, so the default read above never
        ' survives and unparsable text meets the threshold test as zero.
        Double.TryParse(value, numericValue)

        ' Only numbers above the stored threshold are rewritten as rounded text; other input keeps
        ' its original spelling.
        If numericValue > EmbeddedResources.ReadDouble(216096) Then
            value = SingletonHolder0693.ToText(Math.Round(numericValue, EmbeddedResources.ReadInt32(216104)))
        End If

        ' Empty input returns empty at once, skipping every substitution.
        If String.Compare(value, "", EmbeddedResources.ReadInt32(216108) <> 0) = EmbeddedResources.ReadInt32(216112) Then
            result = ""
        Else
            ' Or does not short-circuit, so both Contains calls always run.
            If value.Contains(StringTable.GetString(7685)) Or value.Contains(StringTable.GetString(7727)) Then
                value = SingletonHolder0703.Invoke(value, StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(216116), EmbeddedResources.ReadInt32(216120), CType(EmbeddedResources.ReadInt32(216124), CompareMethod))
                value = SingletonHolder0703.Invoke(value, StringTable.GetString(7727), StringTable.GetString(270867), EmbeddedResources.ReadInt32(216128), EmbeddedResources.ReadInt32(216132), CType(EmbeddedResources.ReadInt32(216136), CompareMethod))
            ElseIf (Right(value, EmbeddedResources.ReadInt32(216140)) = StringTable.GetString(7685)) Or (Right(value, EmbeddedResources.ReadInt32(216144)) = StringTable.GetString(7727)) Then
                ' The suffix is appended before the Invoke call below, so that call works on the
                ' extended text.
                value = value & StringTable.GetString(14273)
                value = SingletonHolder0703.Invoke(value, StringTable.GetString(7685), StringTable.GetString(7727), EmbeddedResources.ReadInt32(216148), EmbeddedResources.ReadInt32(216152), CType(EmbeddedResources.ReadInt32(216156), CompareMethod))
            ElseIf If((Right(value, EmbeddedResources.ReadInt32(216160)) = StringTable.GetString(7685)) Or (Right(value, EmbeddedResources.ReadInt32(216164)) = StringTable.GetString(7727)), 1, 0) = EmbeddedResources.ReadInt32(216168) Then
                value = value & StringTable.GetString(270867)
            End If
            result = value
            ' A result matching either stored string is blanked, yet the later steps still run on
            ' the empty string.
            If String.Compare(result, StringTable.GetString(270874), EmbeddedResources.ReadInt32(216172) <> 0) = EmbeddedResources.ReadInt32(216176) Or String.Compare(result, StringTable.GetString(270867), EmbeddedResources.ReadInt32(216180) <> 0) = EmbeddedResources.ReadInt32(216184) Then
                result = ""
            End If
            result = SingletonHolder0703.Invoke(result, StringTable.GetString(22032), "", EmbeddedResources.ReadInt32(216188), EmbeddedResources.ReadInt32(216192), CType(EmbeddedResources.ReadInt32(216196), CompareMethod))
            ' The IsNumeric outcome becomes 1 or 0 and is compared with a stored value, so which
            ' kind of text gets blanked depends on that value.
            If If(IsNumeric(result), 1, 0) = EmbeddedResources.ReadInt32(216200) Then
                result = ""
            End If
        End If
        Return result
    End Function
End Class
End Namespace
