' Rewrites one text entry using two regex-driven tables: a per-instance table of templates picked
' by the constructor flag, and a fixed table of literal substitutions. Translate first normalizes
' the entry, then tries the templates in turn. The first template whose pattern matches yields new
' text, built by copying captured groups into the template's value, and that text goes through the
' literal-substitution pass. Whether or not a template matched, the literal-substitution pass runs
' once more on the current result, which is then trimmed and returned. The only state is the
' template table, written once in the constructor and afterwards only read, so an instance's
' behavior is fixed by the flag it was built with.
Imports System.Text.RegularExpressions

Namespace Singletons

    ''' <summary>
    ''' The choice between the two template tables is made only at construction, so code that needs
    ''' both behaviors needs two instances, one built with each flag value.
    ''' </summary>
    Friend Class TextRewriter

        ''' <summary>
        ''' Each instance's own pattern table, chosen in its constructor and read in Translate.
        ''' </summary>
        Private _sensitiveData As New Dictionary(Of String, String)

        ''' <summary>
        ''' Builds this instance's template table. The flag defaults to False, so a caller that
        ''' passes nothing gets the larger second table. Both branches assign a fresh dictionary, so
        ''' the empty one created by the field initializer is always replaced before Translate can
        ''' run. Each table is filled by a From initializer, which calls Add for every pair, so a
        ''' key repeated within one table would make Add throw and the constructor fail. Protected
        ''' Friend limits construction to this assembly and to derived types.
        ''' </summary>
        Protected Friend Sub New(Optional ByVal includeSensitiveLoghandlerData As Boolean = False)

            ' Some keys occur in both tables with different values, so the flag changes what the
            ' same matched text becomes. The key read at 7846 maps to an empty value in the
            ' flagged table but to a non-empty value in the other. The key read at 77375 does the
            ' reverse.
            If includeSensitiveLoghandlerData Then

                ' This table holds 25 pairs. Each key is a template that Translate turns into a
                ' pattern by rewriting its placeholder tokens. Each value is the text produced on
                ' a match, in which the same tokens are filled with captured text. The first four
                ' pairs and the pair keyed at 78613 are identical to pairs in the other table.
                _sensitiveData = New Dictionary(Of String, String) From {
                    {StringTable.GetString(76676), StringTable.GetString(76737)},
                    {StringTable.GetString(76881), StringTable.GetString(76976)},
                    {StringTable.GetString(77077), StringTable.GetString(77178)},
                    {StringTable.GetString(77279), StringTable.GetString(77326)},
                    {StringTable.GetString(77375), StringTable.GetString(77496)},
                    {StringTable.GetString(77605), StringTable.GetString(77692)},
                    {StringTable.GetString(77799), StringTable.GetString(77862)},
                    {StringTable.GetString(77927), StringTable.GetString(78119)},
                    {StringTable.GetString(78321), StringTable.GetString(78459)},
                    {StringTable.GetString(78613), StringTable.GetString(78662)},
                    {StringTable.GetString(78707), StringTable.GetString(78748)},
                    {StringTable.GetString(78817), StringTable.GetString(78967)},
                    {StringTable.GetString(79127), StringTable.GetString(79174)},
                    {StringTable.GetString(79362), StringTable.GetString(79487)},
                    {StringTable.GetString(79606), StringTable.GetString(79711)},
                    {StringTable.GetString(79794), StringTable.GetString(79893)},
                    {StringTable.GetString(80008), StringTable.GetString(80097)},
                    {StringTable.GetString(80178), StringTable.GetString(80322)},
                    {StringTable.GetString(80456), StringTable.GetString(80630)},
                    {StringTable.GetString(80854), StringTable.GetString(80921)},
                    {StringTable.GetString(81008), StringTable.GetString(81129)},
                    {StringTable.GetString(81279), StringTable.GetString(81409)},
                    {StringTable.GetString(7846), ""},
                    {StringTable.GetString(81545), StringTable.GetString(81666)},
                    {StringTable.GetString(81840), StringTable.GetString(82004)}
                }

            Else

                ' Used when the flag is False. Three pairs here have an empty value: the keys read
                ' at 77375, 121952 and 129742. A match on one of them rewrites the entry to empty
                ' text. Translate's fallback then returns the normalized input, provided the
                ' replacement passes leave that text empty. Because only the first matching
                ' template is used, a catch-all template placed early in this list would hide
                ' every later one.
                _sensitiveData = New Dictionary(Of String, String) From {
                    {StringTable.GetString(76676), StringTable.GetString(76737)},
                    {StringTable.GetString(76881), StringTable.GetString(76976)},
                    {StringTable.GetString(77077), StringTable.GetString(77178)},
                    {StringTable.GetString(77279), StringTable.GetString(77326)},
                    {StringTable.GetString(77375), ""},
                    {StringTable.GetString(82236), StringTable.GetString(82321)},
                    {StringTable.GetString(77799), StringTable.GetString(82410)},
                    {StringTable.GetString(77927), StringTable.GetString(82495)},
                    {StringTable.GetString(78321), StringTable.GetString(82719)},
                    {StringTable.GetString(78613), StringTable.GetString(78662)},
                    {StringTable.GetString(82875), StringTable.GetString(82992)},
                    {StringTable.GetString(83136), StringTable.GetString(83221)},
                    {StringTable.GetString(83357), StringTable.GetString(83444)},
                    {StringTable.GetString(83680), StringTable.GetString(83866)},
                    {StringTable.GetString(84100), StringTable.GetString(84294)},
                    {StringTable.GetString(84530), StringTable.GetString(84718)},
                    {StringTable.GetString(84946), StringTable.GetString(85154)},
                    {StringTable.GetString(85438), StringTable.GetString(85572)},
                    {StringTable.GetString(85750), StringTable.GetString(85940)},
                    {StringTable.GetString(86138), StringTable.GetString(86233)},
                    {StringTable.GetString(86375), StringTable.GetString(86474)},
                    {StringTable.GetString(86606), StringTable.GetString(86723)},
                    {StringTable.GetString(86883), StringTable.GetString(87010)},
                    {StringTable.GetString(87182), StringTable.GetString(87326)},
                    {StringTable.GetString(87510), StringTable.GetString(87611)},
                    {StringTable.GetString(87751), StringTable.GetString(87846)},
                    {StringTable.GetString(87988), StringTable.GetString(88103)},
                    {StringTable.GetString(88287), StringTable.GetString(88465)},
                    {StringTable.GetString(88671), StringTable.GetString(88792)},
                    {StringTable.GetString(88964), StringTable.GetString(89013)},
                    {StringTable.GetString(89088), StringTable.GetString(89230)},
                    {StringTable.GetString(89416), StringTable.GetString(89604)},
                    {StringTable.GetString(89862), StringTable.GetString(90074)},
                    {StringTable.GetString(90366), StringTable.GetString(90554)},
                    {StringTable.GetString(90824), StringTable.GetString(90996)},
                    {StringTable.GetString(91208), StringTable.GetString(91307)},
                    {StringTable.GetString(91473), StringTable.GetString(91572)},
                    {StringTable.GetString(91728), StringTable.GetString(91874)},
                    {StringTable.GetString(92046), StringTable.GetString(92129)},
                    {StringTable.GetString(92234), StringTable.GetString(92386)},
                    {StringTable.GetString(92552), StringTable.GetString(92718)},
                    {StringTable.GetString(92912), StringTable.GetString(93064)},
                    {StringTable.GetString(93258), StringTable.GetString(93454)},
                    {StringTable.GetString(93670), StringTable.GetString(93874)},
                    {StringTable.GetString(94156), StringTable.GetString(94267)},
                    {StringTable.GetString(94429), StringTable.GetString(94577)},
                    {StringTable.GetString(94791), StringTable.GetString(94908)},
                    {StringTable.GetString(95116), StringTable.GetString(95239)},
                    {StringTable.GetString(95409), StringTable.GetString(95599)},
                    {StringTable.GetString(95825), StringTable.GetString(95924)},
                    {StringTable.GetString(96056), StringTable.GetString(96232)},
                    {StringTable.GetString(96420), StringTable.GetString(96582)},
                    {StringTable.GetString(96756), StringTable.GetString(96934)},
                    {StringTable.GetString(97140), StringTable.GetString(97300)},
                    {StringTable.GetString(97462), StringTable.GetString(97555)},
                    {StringTable.GetString(97672), StringTable.GetString(97868)},
                    {StringTable.GetString(98134), StringTable.GetString(98280)},
                    {StringTable.GetString(98460), StringTable.GetString(98674)},
                    {StringTable.GetString(98896), StringTable.GetString(99058)},
                    {StringTable.GetString(99224), StringTable.GetString(99392)},
                    {StringTable.GetString(99576), StringTable.GetString(99649)},
                    {StringTable.GetString(99789), StringTable.GetString(100049)},
                    {StringTable.GetString(100373), StringTable.GetString(100503)},
                    {StringTable.GetString(100701), StringTable.GetString(100792)},
                    {StringTable.GetString(100956), StringTable.GetString(101057)},
                    {StringTable.GetString(101203), StringTable.GetString(101409)},
                    {StringTable.GetString(101659), StringTable.GetString(101851)},
                    {StringTable.GetString(102061), StringTable.GetString(102205)},
                    {StringTable.GetString(102373), StringTable.GetString(102533)},
                    {StringTable.GetString(102759), StringTable.GetString(103055)},
                    {StringTable.GetString(103457), StringTable.GetString(103599)},
                    {StringTable.GetString(103773), StringTable.GetString(103977)},
                    {StringTable.GetString(104249), StringTable.GetString(104340)},
                    {StringTable.GetString(104459), StringTable.GetString(104558)},
                    {StringTable.GetString(104665), StringTable.GetString(104790)},
                    {StringTable.GetString(104946), StringTable.GetString(105069)},
                    {StringTable.GetString(105253), StringTable.GetString(105487)},
                    {StringTable.GetString(105741), StringTable.GetString(105911)},
                    {StringTable.GetString(106131), StringTable.GetString(106345)},
                    {StringTable.GetString(106571), StringTable.GetString(106771)},
                    {StringTable.GetString(106993), StringTable.GetString(107317)},
                    {StringTable.GetString(107677), StringTable.GetString(107859)},
                    {StringTable.GetString(108075), StringTable.GetString(108301)},
                    {StringTable.GetString(108545), StringTable.GetString(108831)},
                    {StringTable.GetString(109155), StringTable.GetString(109451)},
                    {StringTable.GetString(109781), StringTable.GetString(109973)},
                    {StringTable.GetString(110285), StringTable.GetString(110358)},
                    {StringTable.GetString(110439), StringTable.GetString(110560)},
                    {StringTable.GetString(110692), StringTable.GetString(110898)},
                    {StringTable.GetString(111188), StringTable.GetString(111305)},
                    {StringTable.GetString(111437), StringTable.GetString(111635)},
                    {StringTable.GetString(111885), StringTable.GetString(111948)},
                    {StringTable.GetString(112037), StringTable.GetString(112156)},
                    {StringTable.GetString(112318), StringTable.GetString(112389)},
                    {StringTable.GetString(112494), StringTable.GetString(112638)},
                    {StringTable.GetString(113014), StringTable.GetString(113176)},
                    {StringTable.GetString(113434), StringTable.GetString(113535)},
                    {StringTable.GetString(113771), StringTable.GetString(114033)},
                    {StringTable.GetString(114335), StringTable.GetString(114731)},
                    {StringTable.GetString(115229), StringTable.GetString(115437)},
                    {StringTable.GetString(115727), StringTable.GetString(116173)},
                    {StringTable.GetString(116641), StringTable.GetString(116847)},
                    {StringTable.GetString(117095), StringTable.GetString(117311)},
                    {StringTable.GetString(117545), StringTable.GetString(117893)},
                    {StringTable.GetString(118301), StringTable.GetString(118509)},
                    {StringTable.GetString(118775), StringTable.GetString(118965)},
                    {StringTable.GetString(119173), StringTable.GetString(119290)},
                    {StringTable.GetString(119530), StringTable.GetString(119668)},
                    {StringTable.GetString(119820), StringTable.GetString(119929)},
                    {StringTable.GetString(120046), StringTable.GetString(120210)},
                    {StringTable.GetString(120452), StringTable.GetString(120614)},
                    {StringTable.GetString(120858), StringTable.GetString(121012)},
                    {StringTable.GetString(121244), StringTable.GetString(121380)},
                    {StringTable.GetString(121598), StringTable.GetString(121750)},
                    {StringTable.GetString(121952), ""},
                    {StringTable.GetString(7846), StringTable.GetString(122178)},
                    {StringTable.GetString(122356), StringTable.GetString(122524)},
                    {StringTable.GetString(122742), StringTable.GetString(122940)},
                    {StringTable.GetString(123202), StringTable.GetString(123382)},
                    {StringTable.GetString(123588), StringTable.GetString(123750)},
                    {StringTable.GetString(124136), StringTable.GetString(124259)},
                    {StringTable.GetString(124391), StringTable.GetString(124623)},
                    {StringTable.GetString(124821), StringTable.GetString(125071)},
                    {StringTable.GetString(125351), StringTable.GetString(125831)},
                    {StringTable.GetString(126337), StringTable.GetString(126573)},
                    {StringTable.GetString(126771), StringTable.GetString(127079)},
                    {StringTable.GetString(127423), StringTable.GetString(127538)},
                    {StringTable.GetString(127674), StringTable.GetString(127918)},
                    {StringTable.GetString(128222), StringTable.GetString(128402)},
                    {StringTable.GetString(128612), StringTable.GetString(128758)},
                    {StringTable.GetString(128954), StringTable.GetString(129186)},
                    {StringTable.GetString(129404), StringTable.GetString(129554)},
                    {StringTable.GetString(129742), ""},
                    {StringTable.GetString(129924), StringTable.GetString(130176)},
                    {StringTable.GetString(130414), StringTable.GetString(130610)},
                    {StringTable.GetString(130766), StringTable.GetString(130944)},
                    {StringTable.GetString(131164), StringTable.GetString(131306)},
                    {StringTable.GetString(131482), StringTable.GetString(131648)},
                    {StringTable.GetString(131858), StringTable.GetString(131913)},
                    {StringTable.GetString(131968), StringTable.GetString(132019)},
                    {StringTable.GetString(132072), StringTable.GetString(132157)},
                    {StringTable.GetString(132291), StringTable.GetString(132352)},
                    {StringTable.GetString(132441), StringTable.GetString(132506)},
                    {StringTable.GetString(132591), StringTable.GetString(132656)},
                    {StringTable.GetString(132721), StringTable.GetString(132758)},
                    {StringTable.GetString(132825), StringTable.GetString(133193)},
                    {StringTable.GetString(133617), StringTable.GetString(133899)},
                    {StringTable.GetString(134229), StringTable.GetString(134495)},
                    {StringTable.GetString(134761), StringTable.GetString(134870)},
                    {StringTable.GetString(135004), StringTable.GetString(135206)},
                    {StringTable.GetString(135408), StringTable.GetString(135481)},
                    {StringTable.GetString(135570), StringTable.GetString(135786)}
                }

            End If

        End Sub

        ''' <summary>
        ''' Returns the rewritten form of one entry. Null input is not handled here. normalizeEntry
        ''' runs before the Try, and Regex.Replace rejects a null input string with
        ''' ArgumentNullException, so that exception reaches the caller instead of being swallowed.
        ''' </summary>
        Friend Function Translate(ByVal entry As String) As String

            ' safeEntry is the working result that the steps below overwrite. It starts as the
            ' normalized text, so it stays that way if no step replaces it. Both calls produce the
            ' same text, because normalizeEntry reads no state.
            Dim safeEntry = normalizeEntry(entry)
            ' Reassigning the parameter means the unnormalized input is gone past this point. Both
            ' the template match and the final fallback see only the normalized form.
            entry = normalizeEntry(entry)

            ' Every exception inside this block is swallowed, and safeEntry keeps whatever it last
            ' held. A failure while filling a template leaves the normalized entry. A failure
            ' inside a replacement pass leaves the text from before that pass. Any failure also
            ' skips the trailing replacement pass.
            Try
                ' Templates are tried in the dictionary's enumeration order, and the loop stops at
                ' the first match. When two templates could match the same entry, the one
                ' enumerated first decides the result and the other is never used.
                For Each _entry In _sensitiveData
                    ' Builds the matching pattern by rewriting every span of the key that matches
                    ' the placeholder pattern read at 64068 into the text read at 64087. The same
                    ' placeholder pattern is applied to the key again below. So the spans
                    ' rewritten here are exactly the tokens that get filled with captures.
                    Dim expressionToMatchSensitiveData As String = Regex.Replace(_entry.Key, StringTable.GetString(64068), StringTable.GetString(64087))
                    ' Regex.Match with default options returns the first occurrence anywhere in
                    ' the entry, unless the pattern anchors itself. A malformed pattern throws
                    ' ArgumentException, which the Catch swallows; this ends the whole loop and
                    ' leaves the normalized entry.
                    Dim matchedSensitiveData = Regex.Match(entry, expressionToMatchSensitiveData)

                    ' On a match, the whole entry is replaced by the filled template value, not
                    ' just the matched span. Text of the entry outside the match survives only if
                    ' a placeholder in the value carries it over.
                    If matchedSensitiveData.Success Then

                        ' Placeholders are substituted into this local copy. The dictionary's own
                        ' value is unaffected, because strings are immutable.
                        Dim replacementData = _entry.Value
                        ' Collects the placeholder tokens of the original key in left-to-right
                        ' order. Their position in this collection fixes which capture group each
                        ' token reads below.
                        Dim placeholders = Regex.Matches(_entry.Key, StringTable.GetString(64068))

                        ' The start, end offset and step are integers read from EmbeddedResources,
                        ' so the range is not visible here. For example, with three tokens
                        ' placeholders.Count is 3, and the bound is 3 minus the value read at
                        ' 23580. If the range is empty, the body never runs and the value keeps
                        ' its tokens as they are.
                        For index = EmbeddedResources.ReadInt32(23584) To placeholders.Count - EmbeddedResources.ReadInt32(23580) Step EmbeddedResources.ReadInt32(23592)
                            ' An index past the collection's end throws
                            ' ArgumentOutOfRangeException. The Catch takes it, and safeEntry still
                            ' holds the normalized entry, because it is only assigned after this
                            ' loop.
                            Dim placeholder = placeholders(index).Value
                            ' The token at position n reads the group numbered n plus the value
                            ' read at 23588. This pairing holds only while each placeholder became
                            ' exactly one capturing group and no other capturing group shifts the
                            ' numbering. A group number beyond the match's groups does not throw;
                            ' it yields a failed group whose Value is an empty string, so the
                            ' token is simply removed.
                            Dim capturedValue = matchedSensitiveData.Groups(index + EmbeddedResources.ReadInt32(23588)).Value

                            ' String.Replace fills every occurrence of the token text at once. If
                            ' the same token appears twice in the key, the first iteration fills
                            ' all its occurrences with the first capture, and the second capture
                            ' finds nothing left to replace. Substitutions run in sequence, so a
                            ' captured value that contains a later token's text gets rewritten
                            ' too.
                            replacementData = replacementData.Replace(placeholder, capturedValue)
                        Next

                        ' The filled template goes through the literal-substitution pass here and
                        ' again after the loop, so on a match that pass runs twice. Output of the
                        ' first run can be rewritten by the second if it still contains a
                        ' delimited key.
                        safeEntry = replaceSensitiveData(replacementData)

                        ' Leaves after the first matching template. Later templates are not tried,
                        ' even if they would match the rewritten text.
                        Exit For
                    End If
                Next

                ' Runs for every entry that got this far without an exception. With no match it
                ' rewrites the normalized entry itself; after a match it is the second run over
                ' the template result.
                safeEntry = replaceSensitiveData(safeEntry)

            Catch ex As Exception

            End Try

            ' An empty result falls back to the normalized entry, which is not trimmed again here.
            ' normalizeEntry's last step deletes substrings after its own trims, so this fallback
            ' can still carry leading or trailing whitespace. A non-empty result is trimmed, so
            ' whitespace left at either end by the replacement passes is dropped.
            Return If(String.IsNullOrEmpty(safeEntry), entry, safeEntry.Trim())

        End Function

        ''' <summary>
        ''' Applies a fixed table of literal substitutions to the given text and returns the result.
        ''' It is Shared and uses only its argument and this local table, which is rebuilt on every
        ''' call. Translate calls it once after a template match and once more on the current
        ''' result.
        ''' </summary>
        Private Shared Function replaceSensitiveData(ByVal unsafeEntry As String) As String

            ' Keys are matched as literal text because they are escaped below, but values are used
            ' as Regex replacement patterns: a $ sequence in a value is read as a substitution,
            ' not copied. Several keys share one value; for example, the keys read at 10520 and
            ' 64218 both map to the value read at 64201. A duplicate key would make Add throw
            ' while this table is built. That exception is not caught in this method; coming from
            ' Translate, it lands in the Catch.
            Dim replacements As New Dictionary(Of String, String) From {
                {StringTable.GetString(64096), StringTable.GetString(64135)},
                {StringTable.GetString(10507), StringTable.GetString(64182)},
                {StringTable.GetString(10520), StringTable.GetString(64201)},
                {StringTable.GetString(64218), StringTable.GetString(64201)},
                {StringTable.GetString(64241), StringTable.GetString(64270)},
                {StringTable.GetString(64305), StringTable.GetString(64334)},
                {StringTable.GetString(64379), StringTable.GetString(64402)},
                {StringTable.GetString(64431), StringTable.GetString(64460)},
                {StringTable.GetString(64503), StringTable.GetString(64546)},
                {StringTable.GetString(11310), StringTable.GetString(64611)},
                {StringTable.GetString(14410), StringTable.GetString(64622)},
                {StringTable.GetString(14425), StringTable.GetString(64635)},
                {StringTable.GetString(64664), StringTable.GetString(64673)},
                {StringTable.GetString(64694), StringTable.GetString(64709)},
                {StringTable.GetString(64732), StringTable.GetString(64757)},
                {StringTable.GetString(64792), StringTable.GetString(64823)},
                {StringTable.GetString(64898), StringTable.GetString(64933)},
                {StringTable.GetString(64998), StringTable.GetString(65011)},
                {StringTable.GetString(65024), StringTable.GetString(65037)},
                {StringTable.GetString(65056), StringTable.GetString(65077)},
                {StringTable.GetString(65086), StringTable.GetString(65095)},
                {StringTable.GetString(14443), StringTable.GetString(65108)},
                {StringTable.GetString(14438), StringTable.GetString(65123)},
                {StringTable.GetString(10543), StringTable.GetString(65134)},
                {StringTable.GetString(10562), StringTable.GetString(65175)},
                {StringTable.GetString(65216), StringTable.GetString(65257)},
                {StringTable.GetString(14456), StringTable.GetString(65306)},
                {StringTable.GetString(65325), StringTable.GetString(65350)},
                {StringTable.GetString(65371), StringTable.GetString(65408)},
                {StringTable.GetString(10585), StringTable.GetString(65463)},
                {StringTable.GetString(65496), StringTable.GetString(65521)},
                {StringTable.GetString(65582), StringTable.GetString(65607)},
                {StringTable.GetString(65654), StringTable.GetString(65681)},
                {StringTable.GetString(65736), StringTable.GetString(65759)},
                {StringTable.GetString(65798), StringTable.GetString(65841)},
                {StringTable.GetString(65908), StringTable.GetString(65931)},
                {StringTable.GetString(65994), StringTable.GetString(66039)},
                {StringTable.GetString(66102), StringTable.GetString(66143)},
                {StringTable.GetString(66178), StringTable.GetString(66225)},
                {StringTable.GetString(66292), StringTable.GetString(66313)},
                {StringTable.GetString(19568), StringTable.GetString(66354)},
                {StringTable.GetString(66389), StringTable.GetString(66404)},
                {StringTable.GetString(66435), StringTable.GetString(66452)},
                {StringTable.GetString(66489), StringTable.GetString(66506)},
                {StringTable.GetString(66527), StringTable.GetString(66558)},
                {StringTable.GetString(66593), StringTable.GetString(66628)},
                {StringTable.GetString(66653), StringTable.GetString(66670)},
                {StringTable.GetString(19621), StringTable.GetString(66697)},
                {StringTable.GetString(19602), StringTable.GetString(66730)},
                {StringTable.GetString(19644), StringTable.GetString(66751)},
                {StringTable.GetString(66802), StringTable.GetString(66821)},
                {StringTable.GetString(66860), StringTable.GetString(66889)},
                {StringTable.GetString(66928), StringTable.GetString(66957)},
                {StringTable.GetString(67008), StringTable.GetString(67055)},
                {StringTable.GetString(67120), StringTable.GetString(67151)},
                {StringTable.GetString(67186), StringTable.GetString(67235)},
                {StringTable.GetString(67284), StringTable.GetString(67305)},
                {StringTable.GetString(67330), StringTable.GetString(67369)},
                {StringTable.GetString(67408), StringTable.GetString(67459)},
                {StringTable.GetString(67508), StringTable.GetString(67541)},
                {StringTable.GetString(67580), StringTable.GetString(67613)},
                {StringTable.GetString(67646), StringTable.GetString(67671)},
                {StringTable.GetString(67704), StringTable.GetString(67745)},
                {StringTable.GetString(67790), StringTable.GetString(67835)},
                {StringTable.GetString(67880), StringTable.GetString(67745)},
                {StringTable.GetString(67929), StringTable.GetString(67835)},
                {StringTable.GetString(67982), StringTable.GetString(68003)},
                {StringTable.GetString(68070), StringTable.GetString(68089)},
                {StringTable.GetString(68126), StringTable.GetString(68153)},
                {StringTable.GetString(68242), StringTable.GetString(68273)},
                {StringTable.GetString(68314), StringTable.GetString(68321)},
                {StringTable.GetString(68348), StringTable.GetString(68361)},
                {StringTable.GetString(68396), StringTable.GetString(68411)},
                {StringTable.GetString(68438), StringTable.GetString(68461)},
                {StringTable.GetString(68496), StringTable.GetString(68527)},
                {StringTable.GetString(68562), StringTable.GetString(68581)},
                {StringTable.GetString(10608), StringTable.GetString(68606)},
                {StringTable.GetString(10635), StringTable.GetString(68651)},
                {StringTable.GetString(10664), StringTable.GetString(68688)},
                {StringTable.GetString(10703), StringTable.GetString(68733)},
                {StringTable.GetString(10734), StringTable.GetString(68762)},
                {StringTable.GetString(10775), StringTable.GetString(68801)},
                {StringTable.GetString(10818), StringTable.GetString(68844)},
                {StringTable.GetString(10861), StringTable.GetString(68881)},
                {StringTable.GetString(19730), StringTable.GetString(68924)},
                {StringTable.GetString(19685), StringTable.GetString(68971)},
                {StringTable.GetString(19589), StringTable.GetString(69022)},
                {StringTable.GetString(69035), StringTable.GetString(69090)},
                {StringTable.GetString(69135), StringTable.GetString(69194)},
                {StringTable.GetString(69239), StringTable.GetString(69278)},
                {StringTable.GetString(69339), StringTable.GetString(69346)},
                {StringTable.GetString(69353), StringTable.GetString(69362)},
                {StringTable.GetString(69375), StringTable.GetString(65077)},
                {StringTable.GetString(69398), StringTable.GetString(69445)},
                {StringTable.GetString(69506), StringTable.GetString(69533)},
                {StringTable.GetString(69592), StringTable.GetString(69609)},
                {StringTable.GetString(69656), StringTable.GetString(69687)},
                {StringTable.GetString(69722), StringTable.GetString(69751)},
                {StringTable.GetString(69800), StringTable.GetString(64135)},
                {StringTable.GetString(69841), StringTable.GetString(69870)},
                {StringTable.GetString(69913), StringTable.GetString(64402)},
                {StringTable.GetString(69938), StringTable.GetString(64460)},
                {StringTable.GetString(69969), StringTable.GetString(64546)},
                {StringTable.GetString(70016), StringTable.GetString(64546)},
                {StringTable.GetString(70061), StringTable.GetString(64611)},
                {StringTable.GetString(70082), StringTable.GetString(64757)},
                {StringTable.GetString(70111), StringTable.GetString(64823)},
                {StringTable.GetString(70146), StringTable.GetString(64933)},
                {StringTable.GetString(70185), StringTable.GetString(65134)},
                {StringTable.GetString(70206), StringTable.GetString(65175)},
                {StringTable.GetString(70231), StringTable.GetString(65257)},
                {StringTable.GetString(70276), StringTable.GetString(65350)},
                {StringTable.GetString(70303), StringTable.GetString(65408)},
                {StringTable.GetString(70342), StringTable.GetString(65463)},
                {StringTable.GetString(70367), StringTable.GetString(65521)},
                {StringTable.GetString(70394), StringTable.GetString(65607)},
                {StringTable.GetString(70421), StringTable.GetString(65681)},
                {StringTable.GetString(70450), StringTable.GetString(65759)},
                {StringTable.GetString(70475), StringTable.GetString(65931)},
                {StringTable.GetString(70500), StringTable.GetString(66039)},
                {StringTable.GetString(70549), StringTable.GetString(66143)},
                {StringTable.GetString(70594), StringTable.GetString(66225)},
                {StringTable.GetString(70645), StringTable.GetString(66313)},
                {StringTable.GetString(70668), StringTable.GetString(66354)},
                {StringTable.GetString(70691), StringTable.GetString(66404)},
                {StringTable.GetString(70708), StringTable.GetString(66452)},
                {StringTable.GetString(70727), StringTable.GetString(66558)},
                {StringTable.GetString(70760), StringTable.GetString(66628)},
                {StringTable.GetString(70799), StringTable.GetString(66670)},
                {StringTable.GetString(70818), StringTable.GetString(66697)},
                {StringTable.GetString(70843), StringTable.GetString(66730)},
                {StringTable.GetString(70864), StringTable.GetString(66751)},
                {StringTable.GetString(70909), StringTable.GetString(66889)},
                {StringTable.GetString(70940), StringTable.GetString(66957)},
                {StringTable.GetString(70971), StringTable.GetString(67055)},
                {StringTable.GetString(71022), StringTable.GetString(67151)},
                {StringTable.GetString(71057), StringTable.GetString(67235)},
                {StringTable.GetString(71112), StringTable.GetString(67305)},
                {StringTable.GetString(71135), StringTable.GetString(67369)},
                {StringTable.GetString(71178), StringTable.GetString(67459)},
                {StringTable.GetString(71235), StringTable.GetString(67541)},
                {StringTable.GetString(71272), StringTable.GetString(67613)},
                {StringTable.GetString(71307), StringTable.GetString(67671)},
                {StringTable.GetString(71334), StringTable.GetString(67745)},
                {StringTable.GetString(71377), StringTable.GetString(67835)},
                {StringTable.GetString(71424), StringTable.GetString(67745)},
                {StringTable.GetString(71475), StringTable.GetString(67835)},
                {StringTable.GetString(71530), StringTable.GetString(68003)},
                {StringTable.GetString(71553), StringTable.GetString(68089)},
                {StringTable.GetString(71574), StringTable.GetString(68153)},
                {StringTable.GetString(71603), StringTable.GetString(68273)},
                {StringTable.GetString(71636), StringTable.GetString(68361)},
                {StringTable.GetString(71651), StringTable.GetString(68411)},
                {StringTable.GetString(71668), StringTable.GetString(68461)},
                {StringTable.GetString(71693), StringTable.GetString(68527)},
                {StringTable.GetString(71726), StringTable.GetString(68581)},
                {StringTable.GetString(71747), StringTable.GetString(68606)},
                {StringTable.GetString(71778), StringTable.GetString(68651)},
                {StringTable.GetString(71811), StringTable.GetString(68688)},
                {StringTable.GetString(71854), StringTable.GetString(68733)},
                {StringTable.GetString(71889), StringTable.GetString(68762)},
                {StringTable.GetString(71936), StringTable.GetString(68801)},
                {StringTable.GetString(71985), StringTable.GetString(68844)},
                {StringTable.GetString(72032), StringTable.GetString(68881)},
                {StringTable.GetString(72067), StringTable.GetString(68924)},
                {StringTable.GetString(72106), StringTable.GetString(68971)},
                {StringTable.GetString(72153), StringTable.GetString(69090)},
                {StringTable.GetString(72212), StringTable.GetString(69194)},
                {StringTable.GetString(72275), StringTable.GetString(69278)},
                {StringTable.GetString(72314), StringTable.GetString(69278)},
                {StringTable.GetString(72351), StringTable.GetString(69445)},
                {StringTable.GetString(72404), StringTable.GetString(69533)},
                {StringTable.GetString(72433), StringTable.GetString(69609)},
                {StringTable.GetString(72452), StringTable.GetString(69751)},
                {StringTable.GetString(72485), StringTable.GetString(72510)},
                {StringTable.GetString(72549), StringTable.GetString(72586)},
                {StringTable.GetString(72621), StringTable.GetString(72632)},
                {StringTable.GetString(72655), StringTable.GetString(72690)},
                {StringTable.GetString(72731), StringTable.GetString(72764)},
                {StringTable.GetString(1031), StringTable.GetString(72829)},
                {StringTable.GetString(72860), StringTable.GetString(72893)},
                {StringTable.GetString(72948), StringTable.GetString(72983)},
                {StringTable.GetString(73020), StringTable.GetString(73061)},
                {StringTable.GetString(73112), StringTable.GetString(73149)},
                {StringTable.GetString(73200), StringTable.GetString(73225)},
                {StringTable.GetString(73260), StringTable.GetString(73295)},
                {StringTable.GetString(73320), StringTable.GetString(73351)},
                {StringTable.GetString(73378), StringTable.GetString(73409)},
                {StringTable.GetString(73460), StringTable.GetString(73477)},
                {StringTable.GetString(73494), StringTable.GetString(73509)},
                {StringTable.GetString(73546), StringTable.GetString(73567)},
                {StringTable.GetString(73636), StringTable.GetString(73649)},
                {StringTable.GetString(73672), StringTable.GetString(73701)},
                {StringTable.GetString(73766), StringTable.GetString(73779)},
                {StringTable.GetString(73820), StringTable.GetString(73871)},
                {StringTable.GetString(73932), StringTable.GetString(73997)},
                {StringTable.GetString(74078), StringTable.GetString(74109)},
                {StringTable.GetString(74150), StringTable.GetString(74179)},
                {StringTable.GetString(74222), StringTable.GetString(74267)},
                {StringTable.GetString(74318), StringTable.GetString(74381)},
                {StringTable.GetString(74452), StringTable.GetString(74499)},
                {StringTable.GetString(74578), StringTable.GetString(74621)},
                {StringTable.GetString(74674), StringTable.GetString(74697)},
                {StringTable.GetString(74756), StringTable.GetString(74779)},
                {StringTable.GetString(74812), StringTable.GetString(74837)},
                {StringTable.GetString(74874), StringTable.GetString(74897)},
                {StringTable.GetString(74928), StringTable.GetString(74981)},
                {StringTable.GetString(75040), StringTable.GetString(75071)},
                {StringTable.GetString(75110), StringTable.GetString(75141)},
                {StringTable.GetString(75208), StringTable.GetString(75245)},
                {StringTable.GetString(75372), StringTable.GetString(75419)},
                {StringTable.GetString(75498), StringTable.GetString(75541)},
                {StringTable.GetString(75596), StringTable.GetString(75643)},
                {StringTable.GetString(75710), StringTable.GetString(75767)},
                {StringTable.GetString(75856), StringTable.GetString(75879)},
                {StringTable.GetString(75920), StringTable.GetString(75965)},
                {StringTable.GetString(76040), StringTable.GetString(76065)},
                {StringTable.GetString(76158), StringTable.GetString(76199)},
                {StringTable.GetString(76238), StringTable.GetString(76261)},
                {StringTable.GetString(76340), StringTable.GetString(76377)},
                {StringTable.GetString(76450), StringTable.GetString(76489)},
                {StringTable.GetString(76536), StringTable.GetString(76589)}
            }

            ' Pairs are applied one after another to the same string, in the dictionary's
            ' enumeration order. A later key can therefore match text inserted by an earlier
            ' value, and reordering pairs can change the output.
            For Each _entry In replacements
                ' Regex.Escape makes the key a literal pattern, so characters such as a dot or a
                ' parenthesis in a key match themselves. The text read at 76638 is placed on both
                ' sides without escaping, so it acts as pattern syntax around the literal key. The
                ' same text is used before and after.
                Dim expressionToMatchSensitiveData As String = String.Concat(StringTable.GetString(76638), Regex.Escape(_entry.Key), StringTable.GetString(76638))
                Dim replacementData = _entry.Value

                ' Every non-overlapping occurrence is replaced, not only the first. The options
                ' come from an integer read at 23596 and cast to RegexOptions. Since RegexOptions
                ' is a flags enum, that integer can combine several options, and the same options
                ' apply to every pair in the table.
                unsafeEntry = Regex.Replace(unsafeEntry, expressionToMatchSensitiveData, replacementData, CType(EmbeddedResources.ReadInt32(23596), RegexOptions))
            Next

            ' Each Regex.Replace returns a new string, so the caller's string is not modified. The
            ' returned text reflects every pair applied in order.
            Return unsafeEntry

        End Function

        ''' <summary>
        ''' Produces the normalized form of an entry, which both template matching and the fallback
        ''' result use. The steps run in a fixed order: a regex rewrite, a trim, a second regex
        ''' rewrite, another trim, and finally deletion of two literal substrings. A null entry
        ''' makes the first Regex.Replace throw ArgumentNullException.
        ''' </summary>
        Private Function normalizeEntry(ByVal entry As String) As String

            ' This rewrite runs before any trim, so it also sees leading and trailing text. Its
            ' output is trimmed on the next line.
            Dim normalized As String = Regex.Replace(entry, StringTable.GetString(76643), StringTable.GetString(22032))
            normalized = normalized.Trim()
            ' The second rewrite works on text that is already trimmed, so it cannot act on
            ' whitespace the first trim removed. The trim that follows removes any whitespace this
            ' rewrite leaves at either end.
            normalized = Regex.Replace(normalized, StringTable.GetString(76650), StringTable.GetString(76665))
            normalized = normalized.Trim()
            ' String.Replace with an empty new value deletes every occurrence of each substring,
            ' using ordinal comparison. The deletion comes after both trims, so removing text next
            ' to an end can expose whitespace that stays in the returned value.
            normalized = normalized.Replace(StringTable.GetString(76670), "").Replace(StringTable.GetString(76673), "")

            Return normalized

        End Function

    End Class

End Namespace
