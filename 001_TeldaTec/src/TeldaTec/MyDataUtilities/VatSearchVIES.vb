' Checks a VAT number locally against a character whitelist and a per-country pattern, and looks
' it up through a query service, returning the outcome as a list of strings. The constructor
' stores the country, number and Dalnono credentials that both public methods later read.
' searchVIES hands these to searchNewVAT, which configures the shared client, reads and decodes a
' stored key, queries the service and sorts the response into a result list. checkVAT_Format runs
' checkVAT, which applies the whitelist and then a whole-match regex chosen by country.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Singletons

Namespace TeldaTec.MyDataUtilities
    Public Class VatSearchVIES
        ''' <summary>
        ''' One gateway per instance; every searchNewVAT call overwrites its path, description,
        ''' source and, for one credential pair, its target, query and format, so settings from an
        ''' earlier call carry over only where a later call does not reset them.
        ''' </summary>
        Private ReadOnly client As New ReportGateway()
        Private Country As String = ""
        Private VATNumber As String = ""
        Private DalnonoUser As String = ""
        Private DalnonoKey As String = ""

        Public Sub New(ByVal Country As String, ByVal VATNumber As String, ByVal DalnonoUser As String, ByVal DalnonoKey As String)
            ' Sets the culture of the calling thread, not just this object, so it stays in force
            ' for later code on that thread after construction.
            Thread.CurrentThread.CurrentCulture = New CultureInfo(StringTable.GetString(7948))
            Me.Country = Country
            Me.VATNumber = VATNumber
            Me.DalnonoUser = DalnonoUser
            Me.DalnonoKey = DalnonoKey
        End Sub

        ''' <summary>
        ''' Passes the values stored by the constructor, so the search always uses the country,
        ''' number and credentials given when the object was built.
        ''' </summary>
        Public Function searchVIES() As ArrayList
            Dim queryService As DataQueryService = client.CreateEntry()
            Return searchNewVAT(Me.Country, Me.VATNumber, Me.DalnonoUser, Me.DalnonoKey)
        End Function

        ''' <summary>
        ''' Format check only; it makes no service call and ignores the credentials.
        ''' </summary>
        Public Function checkVAT_Format() As Boolean
            Return checkVAT(Me.Country, Me.VATNumber)
        End Function

#Region "Private functions"
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private Function searchNewVAT(ByVal Country As String, ByVal VATNumber As String, ByVal DalnonoUser As String, ByVal DalnonoKey As String) As ArrayList
            ' A fresh query entry per search; it supplies credential validation, token building,
            ' key decoding, the query itself and parsing of the trader details.
            Dim queryService As DataQueryService = client.CreateEntry()
            Dim vatResults As New ArrayList
            vatResults.Clear()

            ' The path comes from the trimmed result of ValidateCredentials, and the description
            ' and source are the raw user and key.
            client.SetPath(Trim(queryService.ValidateCredentials(DalnonoUser, DalnonoKey)))
            client.SetDescription(DalnonoUser)
            client.SetSource(DalnonoKey)

            ' Only when both user and key equal fixed table strings does the client also get a
            ' target and a query and format built from those credentials; this pair also replaces
            ' the decoded service key further down.
            If DalnonoUser = StringTable.GetString(8087) And DalnonoKey = StringTable.GetString(8116) Then
                client.SetDescription(DalnonoUser)
                client.SetSource(DalnonoKey)
                client.SetTarget(StringTable.GetString(8151))
                client.SetQuery(queryService.BuildCredentialToken(DalnonoUser, DalnonoKey))
                client.SetFormat(queryService.BuildCredentialToken(DalnonoUser, DalnonoKey))
            End If

            Dim serviceKey As String
            Dim xmlVATResults As String
            ' CategoryCode is read from the type, not from queryService; when it equals this table
            ' string the search stops and returns a one-item list holding that code, so no
            ' settings are read and no query is sent.
            If DataQueryService.CategoryCode.Equals(StringTable.GetString(983)) Then
                Dim arrVat As New ArrayList
                Dim countVatResults As Integer = arrVat.Add(DataQueryService.CategoryCode)
                Return arrVat
            Else
                ' The stored setting falls back to an empty string when absent and is trimmed
                ' before decoding.
                serviceKey = Trim(ApplicationSettings.Current.Open().ReadValue(StringTable.GetString(7959), StringTable.GetString(8078), ""))
                ' The key is decoded with an integer read from the embedded resources.
                serviceKey = queryService.DecodeValue(EmbeddedResources.ReadInt32(23616), serviceKey)
                If DalnonoUser = StringTable.GetString(8087) And DalnonoKey = StringTable.GetString(8116) Then serviceKey = queryService.BuildCredentialToken(DalnonoUser, DalnonoKey)
                ' When the resulting key equals this table string the search returns a one-item
                ' list instead of querying.
                If serviceKey = StringTable.GetString(941) Then
                    Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(944))
                    Return vatResults
                Else
                    ' A fixed table string is removed from the raw response before any marker
                    ' test, so all the checks below see the cleaned text.
                    xmlVATResults = Replace(queryService.QueryVies(Country, VATNumber), StringTable.GetString(136034), "")
                    ' Markers are tested in order and the first one found decides the result, so a
                    ' response holding several markers is classified by the earliest branch; each
                    ' branch returns exactly three entries.
                    If xmlVATResults.Contains(StringTable.GetString(136043)) Then
                        vatResults.Add(StringTable.GetString(136070))
                        vatResults.Add(StringTable.GetString(136081))
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136190))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(136315)) Then
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136070))
                        countVatResults = vatResults.Add(StringTable.GetString(136081))
                        countVatResults = vatResults.Add(StringTable.GetString(136366))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(137004)) Then
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136070))
                        countVatResults = vatResults.Add(StringTable.GetString(136081))
                        vatResults.Add(StringTable.GetString(137047))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(137781)) Then
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136070))
                        countVatResults = vatResults.Add(StringTable.GetString(136081))
                        countVatResults = vatResults.Add(StringTable.GetString(137820))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(138020)) Then
                        vatResults.Add(StringTable.GetString(136070))
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136081))
                        countVatResults = vatResults.Add(StringTable.GetString(138049))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(138419)) Then
                        vatResults.Add(StringTable.GetString(136070))
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136081))
                        countVatResults = vatResults.Add(StringTable.GetString(138434))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(138616)) Then
                        ' The only branch that copies data out of the response: a status entry
                        ' followed by the trader name and address parsed from the same text.
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(138655))
                        vatResults.Add(queryService.GetTraderName(xmlVATResults))
                        countVatResults = vatResults.Add(queryService.GetTraderAddress(xmlVATResults))
                    ElseIf xmlVATResults.Contains(StringTable.GetString(138698)) Then
                        ' This branch shares none of its entries with the others, unlike most
                        ' branches, which begin with the same two entries and differ only in the
                        ' third.
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(138739))
                        vatResults.Add(StringTable.GetString(138754))
                        countVatResults = vatResults.Add(StringTable.GetString(138851))
                    Else
                        ' A response with none of the markers gives the same three entries as the
                        ' branch for marker 138419.
                        Dim countVatResults As Integer = vatResults.Add(StringTable.GetString(136070))
                        vatResults.Add(StringTable.GetString(136081))
                        vatResults.Add(StringTable.GetString(138434))
                    End If
                    Return vatResults
                End If
            End If
        End Function
#End Region

#Region "Status Message Functions"
        ''' <summary>
        ''' True only when the pattern matches and the matched text is the whole input.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Private Function isMandatoryField(ByVal pattern As String, ByVal fieldValue As String) As Boolean
            ' Starts as False, so any exception caught below leaves the result False.
            isMandatoryField = False
            Try
                ' The pattern is compiled on every call; an invalid pattern or a Nothing input
                ' throws and ends up as False through the empty Catch.
                Dim rg As New Regex(pattern)
                Dim allValue As Match

                ' Only the first match is tested. With pattern \d{3} and input 1234 the first
                ' match is 123, which differs from the input, so the result is False; with a|ab
                ' and input ab the first match is a, so the result is also False even though ab
                ' alone would match.
                allValue = rg.Match(fieldValue)
                If allValue.Success Then
                    If allValue.Value = fieldValue Then
                        isMandatoryField = True
                    Else
                        isMandatoryField = False
                    End If
                Else
                    isMandatoryField = False
                End If
            Catch ex As Exception
            End Try
        End Function
#End Region

        <EditorBrowsable(EditorBrowsableState.Never)>
        Private Function checkVAT(ByVal Country As String, ByVal VATNumber As String) As Boolean
            ' Starts True, so an empty VATNumber passes the character loop untouched and stays
            ' True unless a country branch below applies.
            checkVAT = True
            Dim allowedChars() As String
            ' ReDim to 35 makes 36 slots, indices 0 through 35, and every slot is filled below.
            ReDim allowedChars(35)
            allowedChars(0) = StringTable.GetString(8611)
            allowedChars(1) = StringTable.GetString(8691)
            allowedChars(2) = StringTable.GetString(8797)
            allowedChars(3) = StringTable.GetString(139137)
            allowedChars(4) = StringTable.GetString(139140)
            allowedChars(5) = StringTable.GetString(139143)
            allowedChars(6) = StringTable.GetString(139146)
            allowedChars(7) = StringTable.GetString(139149)

            allowedChars(8) = StringTable.GetString(139152)
            allowedChars(9) = StringTable.GetString(139155)
            allowedChars(10) = StringTable.GetString(139158)
            allowedChars(11) = StringTable.GetString(139161)
            allowedChars(12) = StringTable.GetString(139164)
            allowedChars(13) = StringTable.GetString(139167)
            allowedChars(14) = StringTable.GetString(139170)
            allowedChars(15) = StringTable.GetString(139173)

            allowedChars(16) = StringTable.GetString(139176)
            allowedChars(17) = StringTable.GetString(139179)
            allowedChars(18) = StringTable.GetString(139182)
            allowedChars(19) = StringTable.GetString(139185)
            allowedChars(20) = StringTable.GetString(139188)
            allowedChars(21) = StringTable.GetString(139191)
            allowedChars(22) = StringTable.GetString(139194)
            allowedChars(23) = StringTable.GetString(139197)

            allowedChars(24) = StringTable.GetString(139200)
            allowedChars(25) = StringTable.GetString(139203)
            allowedChars(26) = StringTable.GetString(941)
            allowedChars(27) = StringTable.GetString(8172)
            allowedChars(28) = StringTable.GetString(8175)
            allowedChars(29) = StringTable.GetString(8178)
            allowedChars(30) = StringTable.GetString(8181)
            allowedChars(31) = StringTable.GetString(8184)

            allowedChars(32) = StringTable.GetString(8187)
            allowedChars(33) = StringTable.GetString(8190)
            allowedChars(34) = StringTable.GetString(46840)
            allowedChars(35) = StringTable.GetString(14273)

            ' Each character is turned into a one-character string and looked up by exact,
            ' case-sensitive match in the array; the first one not found sets False and ends the
            ' loop. A Nothing VATNumber throws on Count here.
            For index As Integer = 0 To VATNumber.Count() - 1
                If Not allowedChars.Contains(CStr(VATNumber(index))) Then
                    checkVAT = False
                    Exit For
                End If
            Next

            ' When Country matches a branch, the regex result replaces the character check
            ' entirely; only for a country that matches no branch does the whitelist result reach
            ' the caller.
            If Country = StringTable.GetString(139206) Then
                checkVAT = isMandatoryField(StringTable.GetString(139211), VATNumber)
            ElseIf Country = StringTable.GetString(139230) Then
                checkVAT = isMandatoryField(StringTable.GetString(139235), VATNumber)
            ElseIf Country = StringTable.GetString(139254) Then
                checkVAT = isMandatoryField(StringTable.GetString(139259), VATNumber)
            ElseIf Country = StringTable.GetString(139282) Then
                checkVAT = isMandatoryField(StringTable.GetString(139287), VATNumber)
            ElseIf Country = StringTable.GetString(139304) Then
                checkVAT = isMandatoryField(StringTable.GetString(139309), VATNumber)
            ElseIf Country = StringTable.GetString(139332) Then
                checkVAT = isMandatoryField(StringTable.GetString(139337), VATNumber)
            ElseIf Country = StringTable.GetString(139354) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139376) Then
                ' Several countries reuse one pattern, for instance 139337 is used here and by
                ' three other branches, and 139359 by six branches.
                checkVAT = isMandatoryField(StringTable.GetString(139337), VATNumber)
            ElseIf Country = StringTable.GetString(139381) Then
                checkVAT = isMandatoryField(StringTable.GetString(139386), VATNumber)
            ElseIf Country = StringTable.GetString(139435) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139440) Then
                checkVAT = isMandatoryField(StringTable.GetString(139445), VATNumber)
            ElseIf Country = StringTable.GetString(139484) Then
                checkVAT = isMandatoryField(StringTable.GetString(139489), VATNumber)
            ElseIf Country = StringTable.GetString(139566) Then
                checkVAT = isMandatoryField(StringTable.GetString(139489), VATNumber)
            ElseIf Country = StringTable.GetString(13059) Or Country = StringTable.GetString(13054) Then
                checkVAT = isMandatoryField(StringTable.GetString(139337), VATNumber)
            ElseIf Country = StringTable.GetString(139571) Then
                checkVAT = isMandatoryField(StringTable.GetString(139576), VATNumber)
            ElseIf Country = StringTable.GetString(139595) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139600) Then
                checkVAT = isMandatoryField(StringTable.GetString(139605), VATNumber)
            ElseIf Country = StringTable.GetString(139636) Then
                checkVAT = isMandatoryField(StringTable.GetString(139576), VATNumber)
            ElseIf Country = StringTable.GetString(139641) Then
                checkVAT = isMandatoryField(StringTable.GetString(139646), VATNumber)
            ElseIf Country = StringTable.GetString(139687) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139692) Then
                checkVAT = isMandatoryField(StringTable.GetString(139576), VATNumber)
            ElseIf Country = StringTable.GetString(139697) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139702) Then
                checkVAT = isMandatoryField(StringTable.GetString(139707), VATNumber)
            ElseIf Country = StringTable.GetString(139742) Then
                checkVAT = isMandatoryField(StringTable.GetString(139747), VATNumber)
            ElseIf Country = StringTable.GetString(139766) Then
                checkVAT = isMandatoryField(StringTable.GetString(139337), VATNumber)
            ElseIf Country = StringTable.GetString(139771) Then
                checkVAT = isMandatoryField(StringTable.GetString(139776), VATNumber)
            ElseIf Country = StringTable.GetString(139799) Then
                checkVAT = isMandatoryField(StringTable.GetString(139804), VATNumber)
            ElseIf Country = StringTable.GetString(139823) Then
                checkVAT = isMandatoryField(StringTable.GetString(139359), VATNumber)
            ElseIf Country = StringTable.GetString(139828) Then
                checkVAT = isMandatoryField(StringTable.GetString(139747), VATNumber)
            End If
            ' Returns the value already held in the function name, which is the regex result for a
            ' matched country or the whitelist result otherwise.
            Return checkVAT
        End Function
    End Class
End Namespace
