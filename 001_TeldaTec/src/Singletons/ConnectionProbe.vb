' Maps a numeric kind and a source string to a text taken from StringTable. The kind selectors,
' prefix numbers, case-sensitivity flags and expected comparison results are read from
' EmbeddedResources by fixed offsets. A string array is first filled from stored doubles through
' SingletonHolder0693.ToText. Then one of two matching schemes runs, depending on kind. For the
' first kind, the leading digits of source pick the result through an ordered prefix chain. For
' the second kind, the whole of source is matched against stored texts, and source itself is the
' fallback; any other kind yields an empty string.
Namespace Singletons
    Partial Friend Class ConnectionProbe
        ''' <summary>
        ''' Hidden from editor completion by the EditorBrowsable attribute. The result depends only
        ''' on kind, source and the stored resource and string tables; the method reads or writes no
        ''' fields of ConnectionProbe.
        ''' </summary>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Private Function ResolveFileKind(kind As Integer, source As String) As String

            ' Starting from an empty string means every path that assigns nothing returns ""
            ' rather than Nothing: an unmatched prefix, an unmatched nested comparison, or a kind
            ' that equals neither selector.
            Dim fmt As String = ""

            ' VB array bounds give the upper index, so subtracting one makes the length equal to
            ' the stored count; for example, a stored 48 yields indices 0 through 47. Each slot
            ' index below is also read from EmbeddedResources. An index outside that range throws
            ' IndexOutOfRangeException, and two reads that give the same index let the later write
            ' replace the earlier one.
            Dim formats As String() = New String(EmbeddedResources.ReadInt32(30112) - 1) {}
            ' Each slot takes a double stored eight bytes after its index offset, converted to
            ' text by SingletonHolder0693.ToText. The offsets advance in steps of twelve: four
            ' bytes for the Int32 index and eight for the Double.
            formats(EmbeddedResources.ReadInt32(30116)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30120))
            formats(EmbeddedResources.ReadInt32(30128)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30132))
            formats(EmbeddedResources.ReadInt32(30140)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30144))
            formats(EmbeddedResources.ReadInt32(30152)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30156))
            formats(EmbeddedResources.ReadInt32(30164)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30168))
            formats(EmbeddedResources.ReadInt32(30176)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30180))
            formats(EmbeddedResources.ReadInt32(30188)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30192))
            formats(EmbeddedResources.ReadInt32(30200)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30204))
            formats(EmbeddedResources.ReadInt32(30212)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30216))
            formats(EmbeddedResources.ReadInt32(30224)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30228))
            formats(EmbeddedResources.ReadInt32(30236)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30240))
            formats(EmbeddedResources.ReadInt32(30248)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30252))
            formats(EmbeddedResources.ReadInt32(30260)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30264))
            formats(EmbeddedResources.ReadInt32(30272)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30276))
            formats(EmbeddedResources.ReadInt32(30284)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30288))
            formats(EmbeddedResources.ReadInt32(30296)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30300))
            formats(EmbeddedResources.ReadInt32(30308)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30312))
            formats(EmbeddedResources.ReadInt32(30320)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30324))
            formats(EmbeddedResources.ReadInt32(30332)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30336))
            formats(EmbeddedResources.ReadInt32(30344)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30348))
            formats(EmbeddedResources.ReadInt32(30356)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30360))
            formats(EmbeddedResources.ReadInt32(30368)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30372))
            formats(EmbeddedResources.ReadInt32(30380)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30384))
            formats(EmbeddedResources.ReadInt32(30392)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30396))
            formats(EmbeddedResources.ReadInt32(30404)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30408))
            formats(EmbeddedResources.ReadInt32(30416)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30420))
            formats(EmbeddedResources.ReadInt32(30428)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30432))
            formats(EmbeddedResources.ReadInt32(30440)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30444))
            formats(EmbeddedResources.ReadInt32(30452)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30456))
            formats(EmbeddedResources.ReadInt32(30464)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30468))
            ' This slot alone is filled from a stored Int32 through CStr rather than from a
            ' double, so its text is just the integer's decimal digits. It is followed by a
            ' four-byte offset step instead of eight.
            formats(EmbeddedResources.ReadInt32(30476)) = CStr(EmbeddedResources.ReadInt32(30480))
            formats(EmbeddedResources.ReadInt32(30484)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30488))
            formats(EmbeddedResources.ReadInt32(30496)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30500))
            formats(EmbeddedResources.ReadInt32(30508)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30512))
            formats(EmbeddedResources.ReadInt32(30520)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30524))
            formats(EmbeddedResources.ReadInt32(30532)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30536))
            formats(EmbeddedResources.ReadInt32(30544)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30548))
            formats(EmbeddedResources.ReadInt32(30556)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30560))
            formats(EmbeddedResources.ReadInt32(30568)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30572))
            formats(EmbeddedResources.ReadInt32(30580)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30584))
            formats(EmbeddedResources.ReadInt32(30592)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30596))
            formats(EmbeddedResources.ReadInt32(30604)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30608))
            formats(EmbeddedResources.ReadInt32(30616)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30620))
            formats(EmbeddedResources.ReadInt32(30628)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30632))
            formats(EmbeddedResources.ReadInt32(30640)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30644))
            formats(EmbeddedResources.ReadInt32(30652)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30656))
            formats(EmbeddedResources.ReadInt32(30664)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30668))
            formats(EmbeddedResources.ReadInt32(30676)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30680))
            formats(EmbeddedResources.ReadInt32(30688)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30692))
            formats(EmbeddedResources.ReadInt32(30700)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30704))
            formats(EmbeddedResources.ReadInt32(30712)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30716))
            formats(EmbeddedResources.ReadInt32(30724)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30728))
            formats(EmbeddedResources.ReadInt32(30736)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30740))
            formats(EmbeddedResources.ReadInt32(30748)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30752))
            formats(EmbeddedResources.ReadInt32(30760)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30764))
            formats(EmbeddedResources.ReadInt32(30772)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30776))
            formats(EmbeddedResources.ReadInt32(30784)) = SingletonHolder0693.ToText(EmbeddedResources.ReadDouble(30788))

            ' String.Compare with a Boolean third argument treats the stored number as an
            ' ignore-case flag, where any nonzero value means case-insensitive, and uses the
            ' current culture. Against "", an empty source compares as 0 and a Nothing source as
            ' negative, because Compare ranks null below every string. That result is tested
            ' against a second stored number to decide whether kind is consulted at all.
            If String.Compare(source, "", EmbeddedResources.ReadInt32(30796) <> 0) = EmbeddedResources.ReadInt32(30800) Then
                ' When this branch is taken, kind is never examined and the result is the empty
                ' string.
                fmt = ""
            Else
                ' The prefix scheme runs only when kind equals this stored selector. A kind equal
                ' to neither this selector nor the one read at offset 30908 falls through both
                ' branches and returns "".
                If kind = EmbeddedResources.ReadInt32(30804) Then
                    ' Each prefix is the decimal text of a stored Int32; for example, a stored 42
                    ' becomes "42". StartsWith(String) compares using the current culture. The
                    ' ElseIf order decides ties: a shorter prefix tested earlier captures every
                    ' source that also begins with a longer one tested later. For instance, "4"
                    ' ahead of "42" would leave the "42" branch unreachable. A Nothing source that
                    ' reaches this chain makes StartsWith throw NullReferenceException.
                    If source.StartsWith(CStr(EmbeddedResources.ReadInt32(30808))) Then
                        fmt = StringTable.GetString(200184)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30812))) Then
                        fmt = StringTable.GetString(200189)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30816))) Then
                        fmt = StringTable.GetString(200196)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30820))) Then
                        ' A matching prefix here deliberately yields "", and so does the one
                        ' tested at offset 30884. Those sources return the same value as an
                        ' unmatched source, but they also stop the chain, so later prefixes are
                        ' not tried.
                        fmt = ""
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30824))) Then
                        fmt = StringTable.GetString(200201)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30828))) Then
                        fmt = StringTable.GetString(200206)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30832))) Then
                        fmt = StringTable.GetString(200213)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30836))) Then
                        fmt = StringTable.GetString(200222)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30840))) Then
                        ' This prefix and the next one, read at offset 30844, both produce string
                        ' 200231. Likewise, 200222 and 200213 are each reached from two different
                        ' prefixes further down, so several prefixes can share one result.
                        fmt = StringTable.GetString(200231)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30844))) Then
                        fmt = StringTable.GetString(200231)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30848))) Then
                        ' For this prefix, a prefix match alone is not enough. The whole source
                        ' must also equal one of four stored texts, each with its own ignore-case
                        ' flag and expected comparison result. If none of them matches, fmt stays
                        ' "" and the outer chain does not resume, because its remaining ElseIf
                        ' branches are skipped.
                        If String.Compare(source, StringTable.GetString(45868), EmbeddedResources.ReadInt32(30852) <> 0) = EmbeddedResources.ReadInt32(30856) Then
                            fmt = StringTable.GetString(159851)
                        ElseIf String.Compare(source, StringTable.GetString(45877), EmbeddedResources.ReadInt32(30860) <> 0) = EmbeddedResources.ReadInt32(30864) Then
                            fmt = StringTable.GetString(159858)
                        ElseIf String.Compare(source, StringTable.GetString(45886), EmbeddedResources.ReadInt32(30868) <> 0) = EmbeddedResources.ReadInt32(30872) Then
                            fmt = StringTable.GetString(200236)
                        ElseIf String.Compare(source, StringTable.GetString(45895), EmbeddedResources.ReadInt32(30876) <> 0) = EmbeddedResources.ReadInt32(30880) Then
                            fmt = StringTable.GetString(200241)
                        End If
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30884))) Then
                        fmt = ""
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30888))) Then
                        fmt = StringTable.GetString(200222)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30892))) Then
                        fmt = StringTable.GetString(200248)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30896))) Then
                        fmt = StringTable.GetString(200213)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30900))) Then
                        fmt = StringTable.GetString(200259)
                    ElseIf source.StartsWith(CStr(EmbeddedResources.ReadInt32(30904))) Then
                        ' This is the last prefix tested. A source that begins with none of the
                        ' stored prefixes leaves fmt as "".
                        fmt = StringTable.GetString(200264)
                    End If

                ElseIf kind = EmbeddedResources.ReadInt32(30908) Then

                    ' The compare result against "" and the stored threshold are both widened to
                    ' Long and masked with &HFFFFFFFF, which makes the test an unsigned 32-bit
                    ' comparison. Traced: a compare result of -1 becomes 4294967295, while 0 stays
                    ' 0 and 1 stays 1. So a negative result, as from a Nothing source, ranks above
                    ' any non-negative stored threshold. A negative stored threshold is likewise
                    ' lifted into the upper half of the range.
                    Dim hasValue As Boolean = (CLng(String.Compare(source, "", EmbeddedResources.ReadInt32(30912) <> 0)) And &HFFFFFFFFL) > (CLng(EmbeddedResources.ReadInt32(30916)) And &HFFFFFFFFL)

                    ' Select Case on a Boolean compares hasValue with each Case expression using
                    ' =, in order, and runs the first one that is equal. Later Case expressions
                    ' are not evaluated, so their StringTable and EmbeddedResources reads never
                    ' happen. With hasValue True, the first stored text that source matches under
                    ' its flag and expected result wins. With hasValue False, the first Case whose
                    ' comparison fails wins instead.
                    Select Case hasValue
                        ' Worked case for hasValue False: if source does not match string 46843,
                        ' this first expression is False. It then equals hasValue, so fmt becomes
                        ' string 200269 and no other Case is evaluated. Only a source that matches
                        ' 46843 moves on to the next Case, which it then takes unless it also
                        ' matches 61076.
                        Case String.Compare(source, StringTable.GetString(46843), EmbeddedResources.ReadInt32(30920) <> 0) = EmbeddedResources.ReadInt32(30924)
                            fmt = StringTable.GetString(200269)
                        Case String.Compare(source, StringTable.GetString(61076), EmbeddedResources.ReadInt32(30928) <> 0) = EmbeddedResources.ReadInt32(30932)
                            fmt = StringTable.GetString(200330)
                        Case String.Compare(source, StringTable.GetString(158219), EmbeddedResources.ReadInt32(30936) <> 0) = EmbeddedResources.ReadInt32(30940)
                            fmt = StringTable.GetString(200451)
                        Case String.Compare(source, StringTable.GetString(158313), EmbeddedResources.ReadInt32(30944) <> 0) = EmbeddedResources.ReadInt32(30948)
                            fmt = StringTable.GetString(200568)
                        Case String.Compare(source, StringTable.GetString(54065), EmbeddedResources.ReadInt32(30952) <> 0) = EmbeddedResources.ReadInt32(30956)
                            fmt = StringTable.GetString(200695)
                        Case String.Compare(source, StringTable.GetString(158569), EmbeddedResources.ReadInt32(30960) <> 0) = EmbeddedResources.ReadInt32(30964)
                            fmt = StringTable.GetString(200879)
                        Case String.Compare(source, StringTable.GetString(54238), EmbeddedResources.ReadInt32(30968) <> 0) = EmbeddedResources.ReadInt32(30972)
                            fmt = StringTable.GetString(201002)
                        Case String.Compare(source, StringTable.GetString(54245), EmbeddedResources.ReadInt32(30976) <> 0) = EmbeddedResources.ReadInt32(30980)
                            fmt = StringTable.GetString(201065)
                        Case String.Compare(source, StringTable.GetString(54252), EmbeddedResources.ReadInt32(30984) <> 0) = EmbeddedResources.ReadInt32(30988)
                            fmt = StringTable.GetString(201197)
                        Case String.Compare(source, StringTable.GetString(54259), EmbeddedResources.ReadInt32(30992) <> 0) = EmbeddedResources.ReadInt32(30996)
                            fmt = StringTable.GetString(201329)
                        Case String.Compare(source, StringTable.GetString(159015), EmbeddedResources.ReadInt32(31000) <> 0) = EmbeddedResources.ReadInt32(31004)
                            fmt = StringTable.GetString(201454)
                        Case String.Compare(source, StringTable.GetString(159093), EmbeddedResources.ReadInt32(31008) <> 0) = EmbeddedResources.ReadInt32(31012)
                            fmt = StringTable.GetString(201551)
                        Case String.Compare(source, StringTable.GetString(159199), EmbeddedResources.ReadInt32(31016) <> 0) = EmbeddedResources.ReadInt32(31020)
                            fmt = StringTable.GetString(201681)
                        Case String.Compare(source, StringTable.GetString(159277), EmbeddedResources.ReadInt32(31024) <> 0) = EmbeddedResources.ReadInt32(31028)
                            fmt = StringTable.GetString(201780)
                        Case String.Compare(source, StringTable.GetString(159361), EmbeddedResources.ReadInt32(31032) <> 0) = EmbeddedResources.ReadInt32(31036)
                            fmt = StringTable.GetString(201887)
                        Case String.Compare(source, StringTable.GetString(159413), EmbeddedResources.ReadInt32(31040) <> 0) = EmbeddedResources.ReadInt32(31044)
                            fmt = StringTable.GetString(201958)
                        Case String.Compare(source, StringTable.GetString(54072), EmbeddedResources.ReadInt32(31048) <> 0) = EmbeddedResources.ReadInt32(31052)
                            fmt = StringTable.GetString(202039)
                        Case String.Compare(source, StringTable.GetString(54079), EmbeddedResources.ReadInt32(31056) <> 0) = EmbeddedResources.ReadInt32(31060)
                            fmt = StringTable.GetString(202108)
                        Case String.Compare(source, StringTable.GetString(54091), EmbeddedResources.ReadInt32(31064) <> 0) = EmbeddedResources.ReadInt32(31068)
                            fmt = StringTable.GetString(202175)
                        Case String.Compare(source, StringTable.GetString(54098), EmbeddedResources.ReadInt32(31072) <> 0) = EmbeddedResources.ReadInt32(31076)
                            fmt = StringTable.GetString(202309)
                        Case String.Compare(source, StringTable.GetString(54105), EmbeddedResources.ReadInt32(31080) <> 0) = EmbeddedResources.ReadInt32(31084)
                            fmt = StringTable.GetString(202388)
                        Case String.Compare(source, StringTable.GetString(10202), EmbeddedResources.ReadInt32(31088) <> 0) = EmbeddedResources.ReadInt32(31092)
                            fmt = StringTable.GetString(202469)
                        ' These four compare texts, 45868 through 45895, are the same ones used in
                        ' the nested block of the prefix scheme, but here they map to different
                        ' results: 202574, 202595, 202616 and 202689.
                        Case String.Compare(source, StringTable.GetString(45868), EmbeddedResources.ReadInt32(31096) <> 0) = EmbeddedResources.ReadInt32(31100)
                            fmt = StringTable.GetString(202574)
                        Case String.Compare(source, StringTable.GetString(45877), EmbeddedResources.ReadInt32(31104) <> 0) = EmbeddedResources.ReadInt32(31108)
                            fmt = StringTable.GetString(202595)
                        Case String.Compare(source, StringTable.GetString(45886), EmbeddedResources.ReadInt32(31112) <> 0) = EmbeddedResources.ReadInt32(31116)
                            fmt = StringTable.GetString(202616)
                        Case String.Compare(source, StringTable.GetString(45895), EmbeddedResources.ReadInt32(31120) <> 0) = EmbeddedResources.ReadInt32(31124)
                            fmt = StringTable.GetString(202689)
                        Case String.Compare(source, StringTable.GetString(45904), EmbeddedResources.ReadInt32(31128) <> 0) = EmbeddedResources.ReadInt32(31132)
                            fmt = StringTable.GetString(202774)
                        ' Source is matched against string 167109, and the result is that same
                        ' entry. When the ignore-case flag is set, a source that differs only in
                        ' letter case therefore comes back in the table's own casing.
                        Case String.Compare(source, StringTable.GetString(167109), EmbeddedResources.ReadInt32(31136) <> 0) = EmbeddedResources.ReadInt32(31140)
                            fmt = StringTable.GetString(167109)
                        Case String.Compare(source, StringTable.GetString(51970), EmbeddedResources.ReadInt32(31144) <> 0) = EmbeddedResources.ReadInt32(31148)
                            fmt = StringTable.GetString(202901)
                        Case String.Compare(source, StringTable.GetString(51979), EmbeddedResources.ReadInt32(31152) <> 0) = EmbeddedResources.ReadInt32(31156)
                            fmt = StringTable.GetString(203043)
                        Case String.Compare(source, StringTable.GetString(45143), EmbeddedResources.ReadInt32(31160) <> 0) = EmbeddedResources.ReadInt32(31164)
                            fmt = StringTable.GetString(203168)
                        Case String.Compare(source, StringTable.GetString(45152), EmbeddedResources.ReadInt32(31168) <> 0) = EmbeddedResources.ReadInt32(31172)
                            fmt = StringTable.GetString(203223)
                        Case String.Compare(source, StringTable.GetString(45161), EmbeddedResources.ReadInt32(31176) <> 0) = EmbeddedResources.ReadInt32(31180)
                            fmt = StringTable.GetString(203276)
                        Case String.Compare(source, StringTable.GetString(51988), EmbeddedResources.ReadInt32(31184) <> 0) = EmbeddedResources.ReadInt32(31188)
                            fmt = StringTable.GetString(203412)
                        Case String.Compare(source, StringTable.GetString(51999), EmbeddedResources.ReadInt32(31192) <> 0) = EmbeddedResources.ReadInt32(31196)
                            fmt = StringTable.GetString(203546)
                        Case String.Compare(source, StringTable.GetString(52008), EmbeddedResources.ReadInt32(31200) <> 0) = EmbeddedResources.ReadInt32(31204)
                            fmt = StringTable.GetString(203651)
                        Case String.Compare(source, StringTable.GetString(52017), EmbeddedResources.ReadInt32(31208) <> 0) = EmbeddedResources.ReadInt32(31212)
                            fmt = StringTable.GetString(203754)
                        Case String.Compare(source, StringTable.GetString(52026), EmbeddedResources.ReadInt32(31216) <> 0) = EmbeddedResources.ReadInt32(31220)
                            fmt = StringTable.GetString(203865)
                        Case String.Compare(source, StringTable.GetString(52035), EmbeddedResources.ReadInt32(31224) <> 0) = EmbeddedResources.ReadInt32(31228)
                            fmt = StringTable.GetString(203976)
                        Case String.Compare(source, StringTable.GetString(160913), EmbeddedResources.ReadInt32(31232) <> 0) = EmbeddedResources.ReadInt32(31236)
                            fmt = StringTable.GetString(204083)
                        Case String.Compare(source, StringTable.GetString(160924), EmbeddedResources.ReadInt32(31240) <> 0) = EmbeddedResources.ReadInt32(31244)
                            fmt = StringTable.GetString(204219)
                        Case String.Compare(source, StringTable.GetString(52044), EmbeddedResources.ReadInt32(31248) <> 0) = EmbeddedResources.ReadInt32(31252)
                            fmt = StringTable.GetString(204310)
                        Case String.Compare(source, StringTable.GetString(52053), EmbeddedResources.ReadInt32(31256) <> 0) = EmbeddedResources.ReadInt32(31260)
                            fmt = StringTable.GetString(204383)
                        ' The compare text and the result are two different StringTable entries,
                        ' 204454 and 204465.
                        Case String.Compare(source, StringTable.GetString(204454), EmbeddedResources.ReadInt32(31264) <> 0) = EmbeddedResources.ReadInt32(31268)
                            fmt = StringTable.GetString(204465)
                        Case String.Compare(source, StringTable.GetString(45913), EmbeddedResources.ReadInt32(31272) <> 0) = EmbeddedResources.ReadInt32(31276)
                            fmt = StringTable.GetString(204601)
                        Case String.Compare(source, StringTable.GetString(45922), EmbeddedResources.ReadInt32(31280) <> 0) = EmbeddedResources.ReadInt32(31284)
                            fmt = StringTable.GetString(204654)
                        Case String.Compare(source, StringTable.GetString(45931), EmbeddedResources.ReadInt32(31288) <> 0) = EmbeddedResources.ReadInt32(31292)
                            fmt = StringTable.GetString(204709)
                        Case String.Compare(source, StringTable.GetString(45940), EmbeddedResources.ReadInt32(31296) <> 0) = EmbeddedResources.ReadInt32(31300)
                            fmt = StringTable.GetString(204853)
                        Case String.Compare(source, StringTable.GetString(45949), EmbeddedResources.ReadInt32(31304) <> 0) = EmbeddedResources.ReadInt32(31308)
                            fmt = StringTable.GetString(204999)
                        Case String.Compare(source, StringTable.GetString(45958), EmbeddedResources.ReadInt32(31312) <> 0) = EmbeddedResources.ReadInt32(31316)
                            fmt = StringTable.GetString(205143)
                        ' Case Else is reached only when no Case expression equals hasValue, which
                        ' for a True hasValue means source matched none of the stored texts.
                        Case Else
                            ' Source is passed through unchanged as the result. A Nothing source
                            ' that reaches this line makes the method return Nothing, not "".
                            ' String.Compare accepts Nothing without throwing, so this Select
                            ' block, unlike the prefix chain, does not fail on a null source.
                            fmt = source
                    End Select

                End If
            End If
            ' Callers can receive "" from several distinct causes: the empty-source check, an
            ' unknown kind, an unmatched prefix, a prefix branch that assigns "", or an unmatched
            ' nested comparison. Callers cannot tell these apart from the return value.
            Return fmt
        End Function
    End Class
End Namespace
