' Wraps a payment-terminal gateway object held in _VivaWallet and exposes terminal listing, sale,
' refund, abort and transaction lookups over it. The constructor must run first: it loads an
' embedded assembly, hooks AssemblyResolve, and fills the gateway's settings from the caller's
' credentials, registry values and decoded resources. Every public operation then reads that state
' back through the same gates: path value, the shared DataQueryService flags, a verify call, a
' stored header date compared with now, and only then a call to RequestTerminals, SendSale,
' SendRefund, RequestTransactionDetails or PostAbort. Failures come back as string codes,
' one-entry lists or one-entry dictionaries, not exceptions. JSON helpers and a line-based parser
' turn responses into dictionaries and POSTerminals values.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.POS
Partial Public Class VivaWalletPOS

    ''' <summary>
    ''' Per-instance gateway state shared by every method below. The constructor calls Initialize
    ''' before any setter, and each public method reads caption, title, header and path values back
    ''' from it, so its contents decide which gate a call stops at.
    ''' </summary>
    Private ReadOnly _VivaWallet As New ReportGateway()

#Region " Dynamic Loading Library "

    ''' <summary>
    ''' Shared across all instances and keyed by file name with a ".dll" suffix, the same form
    ''' ResolveLibs builds from a requested assembly name, so a lookup hits only when both sides use
    ''' that suffix.
    ''' </summary>
    Private Shared _loadedDLLs As Dictionary(Of String, Assembly) = New Dictionary(Of String, Assembly)()

    ''' <summary>
    ''' appPath is the manifest resource name and assemblyName the cache key. The early return means
    ''' constructing many instances loads each embedded assembly once per process.
    ''' </summary>
    Private Shared Sub CheckAndLoadEmbeddedDll(ByVal appPath As String, ByVal assemblyName As String)
        If _loadedDLLs.ContainsKey(assemblyName) Then
            'DLL already loaded
            Return
        End If

        'DLL is not yet loaded
        'Load it from embedded bytes
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        ' GetManifestResourceStream returns Nothing when no resource has that name. VB's Using
        ' skips disposal for Nothing, so the null check can sit inside the block.
        Dim embeddedStream As Stream = asm.GetManifestResourceStream(appPath)

        Using embeddedStream
            If embeddedStream Is Nothing Then
                ' The message is a string-table text followed by the resource name that could not
                ' be found.
                Throw New Exception(StringTable.GetString(236923) & appPath)
            End If

            ' VB array bounds are inclusive, so Length - 1 gives exactly Length elements; a
            ' 100-byte resource yields New Byte(99), which holds 100 bytes. CInt limits this to
            ' resources that fit in an Integer.
            Dim buffer As Byte() = New Byte(CInt(embeddedStream.Length - 1)) {}
            embeddedStream.Read(buffer, 0, buffer.Length)

            'Load realy the DLL from bytes 
            Dim loadedAssembly As Assembly = Assembly.Load(buffer)
            ' The key is added only after Assembly.Load succeeds, so a load that throws leaves the
            ' cache without the entry and a later call will try again.
            _loadedDLLs.Add(assemblyName, loadedAssembly) 'Store the DLL as a loaded DLL
        End Using
    End Sub

    ''' <summary>
    ''' The runtime raises AssemblyResolve only after normal probing fails. The handler reduces the
    ''' full display name to its simple name and adds ".dll"; for example "Serilog, Culture=neutral,
    ''' PublicKeyToken=null" becomes "Serilog.dll", which matches the key the constructor stores.
    ''' </summary>
    Private Shared Function ResolveLibs(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        'Check if the DLL is not yet loaded
        Dim name As String = New AssemblyName(args.Name).Name & ".dll"

        If _loadedDLLs.ContainsKey(name) Then
            'DLL is loaded
            Return _loadedDLLs(name)
        End If

        ' Returning Nothing lets the runtime fall through to other handlers or report the load
        ' failure as usual.
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Order matters: Initialize prepares the gateway before the setters, and the resolve hook plus
    ''' embedded load happen before any further type use that might need the embedded assembly.
    ''' Test_env decides the title unless the shared IsSuccess flag is set or the fixed credential
    ''' pair below matches.
    ''' </summary>
    Public Sub New(DalnonoUser As String, DalnonoKey As String, ClientID As String, ClientSecret As String, Test_env As Boolean)
        ' Only the calling thread's culture changes, and it stays changed after the constructor
        ' returns. The CStr(Now...) and CDate calls in the gate checks format and parse dates with
        ' the current culture, so they agree only when run under this same culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("el-GR")
        _VivaWallet.Initialize()

        ' The handler is shared; one attached by an earlier instance is taken off first, so it
        ' stands once.
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLibs
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLibs

        ' The first argument is looked up as a manifest resource name. The second is the cache key
        ' and keeps the ".dll" form that ResolveLibs produces.
        Dim appPath As String = "lib\Serilog.dll" 'path of your embedded lib 
        CheckAndLoadEmbeddedDll(appPath, "Serilog.dll")

        ' One DataQueryService instance handles both the credential validation and the three
        ' registry decodes below.
        Dim globalValues As DataQueryService = _VivaWallet.CreateEntry()

        Call _VivaWallet.SetAlignment(ClientID)
        Call _VivaWallet.SetFilterText(ClientSecret)
        ' The stringified result of ValidateCredentials becomes the path value. Each public method
        ' compares it first and bails out with a fixed code on a match.
        Call _VivaWallet.SetPath(CStr(globalValues.ValidateCredentials(DalnonoUser, DalnonoKey)))
        Call _VivaWallet.SetDescription(DalnonoUser)
        Call _VivaWallet.SetSource(DalnonoKey)
        Call _VivaWallet.SetSeparator(Nothing)

        ' Registry.GetValue returns the given default when the value is absent and Nothing when
        ' the key is absent; CStr turns Nothing into an empty string, so both cases give "".
        Dim SourceCode As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim SerialNumber As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim UniqueTerminalID As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8078), ""))

        ' Each registry value is decoded with its own resource integer. The public methods parse
        ' the header value as a date and, when it is empty, fill it through SetTarget, so whatever
        ' is set here is what they compare against the current time.
        Call _VivaWallet.SetTarget(globalValues.DecodeValue(EmbeddedResources.ReadInt32(205852), SourceCode))
        Call _VivaWallet.SetQuery(globalValues.DecodeValue(EmbeddedResources.ReadInt32(205856), SerialNumber))
        Call _VivaWallet.SetFormat(globalValues.DecodeValue(EmbeddedResources.ReadInt32(205860), UniqueTerminalID))

        ' CStr of a Boolean yields "True" or "False", which the public methods later turn back
        ' with CBool. When IsSuccess is set, the title comes from a resource flag and Test_env is
        ' ignored.
        If DataQueryService.IsSuccess Then _VivaWallet.SetTitle(CStr(EmbeddedResources.ReadInt32(205864) <> 0)) Else _VivaWallet.SetTitle(CStr(Test_env))
        ' VB's And evaluates both comparisons. When both credentials match the fixed pair, target,
        ' query, format and title are overwritten, so the registry-derived values and the
        ' IsSuccess choice are discarded and Test_env decides the title.
        If DalnonoUser = StringTable.GetString(8087) And DalnonoKey = StringTable.GetString(8116) Then
            Call _VivaWallet.SetDescription(DalnonoUser)
            Call _VivaWallet.SetSource(DalnonoKey)
            Call _VivaWallet.SetTarget(StringTable.GetString(8151))
            Call _VivaWallet.SetQuery(globalValues.BuildCredentialToken(DalnonoUser, DalnonoKey))
            Call _VivaWallet.SetFormat(globalValues.BuildCredentialToken(DalnonoUser, DalnonoKey))
            Call _VivaWallet.SetTitle(CStr(Test_env))
        End If
    End Sub

    ''' <summary>
    ''' FlattenJson is given an empty prefix and fills the dictionary in place. JObject.Parse throws
    ''' on malformed text or on JSON whose root is not an object, and the exception reaches the
    ''' caller.
    ''' </summary>
    Private Function JsonToDictionary(json As String) As Dictionary(Of String, String)
        Dim jsonObject As JObject = JObject.Parse(json)
        Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)
        FlattenJson(jsonObject, String.Empty, values)
        Return values
    End Function

    ''' <summary>
    ''' Going through JObject re-serializes the text after AdjustJsonValues runs. ToString uses
    ''' Newtonsoft's indented formatting by default.
    ''' </summary>
    Private Function NormalizeJson(json As String) As String
        Dim jsonObject As JObject = JObject.Parse(json)
        AdjustJsonValues(jsonObject)
        Return jsonObject.ToString()
    End Function

    ''' <summary>
    ''' Returns whatever JsonToDictionary builds. The attribute hides this member from editor
    ''' completion.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Private Function ParseJson(json As String) As Dictionary(Of String, String)
        Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)
        values = JsonToDictionary(json)
        Return values
    End Function

    ''' <summary>
    ''' Reads a text response as key/value lines where each terminal's fields repeat the same keys.
    ''' A key already seen marks the start of the next terminal, so the collected group is turned
    ''' into a POSTerminals and collection restarts. For keys A, B, C, A, B, C, the first terminal
    ''' is emitted when the second A arrives and the second after the loop.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Private Function ParseTerminalList(response As String) As List(Of POSTerminals)
        Dim values As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim POSList As List(Of POSTerminals) = New List(Of POSTerminals)

        ' Characters named by resource codes are trimmed from both ends before the text is split
        ' into lines on another resource character.
        response = response.Trim({ChrW(EmbeddedResources.ReadInt32(204852)), ChrW(EmbeddedResources.ReadInt32(204860))})
        Dim lines As String() = response.Split({ChrW(EmbeddedResources.ReadInt32(204872))})

        For Each line As String In lines
            ' A line without the separator gives a one-element array, and reading parts(1) then
            ' throws. This code sits outside any Try, so that exception ends the whole parse.
            Dim parts As String() = Split(line, StringTable.GetString(62412))
            Dim key As String = parts(0).Trim().Trim({ChrW(EmbeddedResources.ReadInt32(204900))})
            Dim value As String = parts(1).Trim().Trim({ChrW(EmbeddedResources.ReadInt32(204916))})

            ' The same five substrings are removed from both key and value, so keys compare equal
            ' regardless of those characters.
            key = Replace(Replace(Replace(Replace(Replace(key, StringTable.GetString(246252), ""), StringTable.GetString(246255), ""), StringTable.GetString(246258), ""), StringTable.GetString(246261), ""), StringTable.GetString(37062), "")
            value = Replace(Replace(Replace(Replace(Replace(value, StringTable.GetString(246252), ""), StringTable.GetString(246255), ""), StringTable.GetString(246258), ""), StringTable.GetString(246261), ""), StringTable.GetString(37062), "")

            ' A repeated key is the only record boundary. Two records that share no keys would
            ' merge, and a record repeating a key would be split early.
            If values.ContainsKey(key) Then
                Try
                    ' Known raw statuses are mapped to display texts. A status matching no Case
                    ' keeps its raw value.
                    Dim status As String = values(StringTable.GetString(246264))
                    Select Case status
                        Case StringTable.GetString(14273)
                            status = StringTable.GetString(246281)
                        Case StringTable.GetString(941)
                            status = StringTable.GetString(246300)
                        Case StringTable.GetString(8172)
                            status = StringTable.GetString(246309)
                        Case StringTable.GetString(8175)
                            status = StringTable.GetString(246336)
                        Case StringTable.GetString(8178)
                            status = StringTable.GetString(246353)
                        Case StringTable.GetString(8181)
                            status = StringTable.GetString(246396)
                        Case StringTable.GetString(8184)
                            status = StringTable.GetString(246405)
                        Case StringTable.GetString(8187)
                            status = StringTable.GetString(239220)
                    End Select
                    ' A group missing any required key raises KeyNotFoundException. The Catch then
                    ' adds a placeholder terminal with a fixed status and empty fields, so one bad
                    ' record still yields an entry and does not stop the list.
                    Dim terminal As New POSTerminals(status, values(StringTable.GetString(246418)), values(StringTable.GetString(244573)), values(StringTable.GetString(246439)))
                    POSList.Add(terminal)
                Catch ex As Exception
                    POSList.Add(New POSTerminals(StringTable.GetString(246474), "", "", ""))
                End Try
                ' Clearing happens before the current line is added, so the key that triggered the
                ' boundary becomes the first field of the new group.
                values.Clear()
            End If
            values.Add(key, value)
        Next

        ' The last group is never followed by a repeated key, so it is emitted here with the same
        ' status mapping and the same placeholder on failure.
        Try
            Dim lastStatus As String = values(StringTable.GetString(246264))
            Select Case lastStatus
                Case StringTable.GetString(14273)
                    lastStatus = StringTable.GetString(246281)
                Case StringTable.GetString(941)
                    lastStatus = StringTable.GetString(246300)
                Case StringTable.GetString(8172)
                    lastStatus = StringTable.GetString(246309)
                Case StringTable.GetString(8175)
                    lastStatus = StringTable.GetString(246336)
                Case StringTable.GetString(8178)
                    lastStatus = StringTable.GetString(246353)
                Case StringTable.GetString(8181)
                    lastStatus = StringTable.GetString(246396)
                Case StringTable.GetString(8184)
                    lastStatus = StringTable.GetString(246405)
                Case StringTable.GetString(8187)
                    lastStatus = StringTable.GetString(239220)
            End Select
            Dim lastTerminal As New POSTerminals(lastStatus, values(StringTable.GetString(246418)), values(StringTable.GetString(244573)), values(StringTable.GetString(246439)))
            POSList.Add(lastTerminal)
        Catch ex As Exception
            POSList.Add(New POSTerminals(StringTable.GetString(246474), "", "", ""))
        End Try

        ' There is one entry per group, with placeholder entries included, so the count equals the
        ' number of record boundaries plus one.
        Return POSList
    End Function

    ''' <summary>
    ''' Returns a template with empty strings and numeric defaults read from resources. The aade
    ''' fields keep their default values. Transaction is a structure, so the caller gets its own
    ''' copy to fill before newSale.
    ''' </summary>
    Function NewTransaction() As Transaction
        Return New Transaction With {.sessionID = "",
           .terminalID = "",
           .cashRegisterID = "",
           .amount = EmbeddedResources.ReadDouble(205196),
           .currencyCode = "",
           .merchantReference = "",
           .customerTrns = "",
           .preauth = EmbeddedResources.ReadInt32(205204) <> 0,
           .maxInstalments = EmbeddedResources.ReadInt32(205208),
           .tipAmount = EmbeddedResources.ReadDouble(205212)
          }
    End Function

    ''' <summary>
    ''' Builds the refund counterpart of NewTransaction: empty strings plus a resource-defined
    ''' amount, returned by value.
    ''' </summary>
    Function NewRefundTransaction() As RefundTransaction
        Return New RefundTransaction With {.sessionID = "",
           .terminalID = "",
           .cashRegisterID = "",
           .parentSessionID = "",
           .amount = EmbeddedResources.ReadDouble(205220),
           .currencyCode = "",
           .merchantReference = "",
           .customerTrns = ""
          }
    End Function

    ''' <summary>
    ''' Each gate returns a one-entry list with a fixed status and source, carrying the reason code
    ''' in both ID fields, so callers must check the entry before treating it as a real terminal.
    ''' Only when every gate passes does it call RequestTerminals.
    ''' </summary>
    Function getAvailablePOS() As List(Of POSTerminals)
        Dim POSList As List(Of POSTerminals) = New List(Of POSTerminals)
        Dim token As Object = _VivaWallet.GetPathValue()

        ' token is Object, so the comparison is late-bound and compares as text against the path
        ' value the constructor stored.
        If token = StringTable.GetString(941) Then
            POSList.Add(New POSTerminals(StringTable.GetString(22501), StringTable.GetString(246493), StringTable.GetString(944), StringTable.GetString(944)))
            Return POSList
        End If

        Dim _globalValue As DataQueryService = _VivaWallet.CreateEntry()
        ' ProcessedFlag and CategoryCode are Shared on DataQueryService. They reflect process-wide
        ' state, not just this instance.
        If DataQueryService.ProcessedFlag Then
            POSList.Add(New POSTerminals(StringTable.GetString(22501), StringTable.GetString(246493), StringTable.GetString(142580), StringTable.GetString(142580)))
            Return POSList
        End If

        ' A category code with this prefix is passed back verbatim as the reason.
        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
            POSList.Add(New POSTerminals(StringTable.GetString(22501), StringTable.GetString(246493), DataQueryService.CategoryCode, DataQueryService.CategoryCode))
            Return POSList
        End If

        ' Verify runs with the current caption and title before the header checks, whatever it
        ' returns.
        Dim verified As Boolean = _globalValue.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

        Dim lastValidTokenTime, currentTime As Date
        ' With no stored header, it stores Now plus a resource-defined number of days as
        ' culture-formatted text, so the CDate below always has something to parse. An unparseable
        ' stored value makes CDate throw.
        If _VivaWallet.GetHeaderValue() = "" Then
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205236))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        ' VB's Or evaluates all three tests. Any empty value among caption, title or header
        ' returns the missing-data code.
        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            POSList.Add(New POSTerminals(StringTable.GetString(22501), StringTable.GetString(246493), StringTable.GetString(34383), StringTable.GetString(142689)))
            Return POSList
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205296)) Then
            POSList.Add(New POSTerminals(StringTable.GetString(22501), StringTable.GetString(246493), StringTable.GetString(34383), StringTable.GetString(142580)))
            Return POSList
        End If

        ' CBool accepts "True" or "False" text. Other text in the default label throws
        ' InvalidCastException.
        Return RequestTerminals(CBool(_VivaWallet.GetDefaultLabel()))
    End Function

    ''' <summary>
    ''' Returns a string code from the first gate that fails, using the same order as
    ''' getAvailablePOS. Otherwise it returns SendSale's result with the environment flag parsed
    ''' from the default label.
    ''' </summary>
    Function newSale(sale As Transaction) As String
        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then Return StringTable.GetString(944)

        Dim _globalValues As DataQueryService = _VivaWallet.CreateEntry()
        If DataQueryService.ProcessedFlag Then Return StringTable.GetString(142580)
        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then Return DataQueryService.CategoryCode

        _globalValues.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

        Dim lastValidTokenTime, currentTime As Date
        If _VivaWallet.GetHeaderValue() = "" Then
            ' Fills an empty header the same way as getAvailablePOS so the parse below does not
            ' fail on empty text.
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205308))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            Return StringTable.GetString(246498)
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205368)) Then
            Return StringTable.GetString(246581)
        Else
            Return SendSale(sale, CBool(_VivaWallet.GetDefaultLabel()))
        End If
    End Function

    ''' <summary>
    ''' Runs the sale gates plus one more: if the caption or title equals a fixed text, the refund
    ''' stops with its own code before SendRefund is reached.
    ''' </summary>
    Function newRefund(refund As RefundTransaction) As String
        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then Return StringTable.GetString(944)

        Dim _globalValues As DataQueryService = _VivaWallet.CreateEntry()
        If DataQueryService.ProcessedFlag Then Return StringTable.GetString(142580)
        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then Return DataQueryService.CategoryCode

        Dim Preauth As Boolean = _globalValues.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

        Dim lastValidTokenTime, currentTime As Date
        If _VivaWallet.GetHeaderValue() = "" Then
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205380))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            Return StringTable.GetString(246498)
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205440)) Then
            Return StringTable.GetString(246581)
        ElseIf _VivaWallet.GetCaption() = StringTable.GetString(36453) Or _VivaWallet.GetTitle() = StringTable.GetString(36464) Then
            Return StringTable.GetString(188900)
        Else
            ' CStr converts SendRefund's result so this method always returns text.
            Return CStr(SendRefund(refund, CBool(_VivaWallet.GetDefaultLabel())))
        End If
    End Function

    ''' <summary>
    ''' Failures come back as a one-entry dictionary under a single fixed key, so callers tell
    ''' errors from details by checking that key. This path calls CheckIfIdentificationIsSet where
    ''' the others call Verify.
    ''' </summary>
    Function getTransactionDetails(sessionID As String) As Dictionary(Of String, String)

        Dim returnValue As Dictionary(Of String, String) = New Dictionary(Of String, String)
        returnValue.Clear()

        Dim _globalValue As DataQueryService = _VivaWallet.CreateEntry()
        Dim connection As ConnectionProbe = _VivaWallet.CreateBuilder()
        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then
            returnValue.Add(StringTable.GetString(142662), StringTable.GetString(944))
            Return returnValue
        End If

        If DataQueryService.ProcessedFlag Then
            returnValue.Add(StringTable.GetString(142662), StringTable.GetString(142580))
            Return returnValue
        End If

        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
            returnValue.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return returnValue
        End If

        ' Runs after the token and shared-flag gates, in the place where the other operations call
        ' Verify.
        _globalValue.CheckIfIdentificationIsSet()

        Dim lastValidTokenTime, currentTime As Date
        If _VivaWallet.GetHeaderValue() = "" Then
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205468))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            returnValue.Add(StringTable.GetString(142662), StringTable.GetString(142689))
            Return returnValue
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205528)) Then
            returnValue.Add(StringTable.GetString(142662), StringTable.GetString(142580))
            Return returnValue
        ElseIf _VivaWallet.GetCaption() = StringTable.GetString(36453) Or _VivaWallet.GetTitle() = StringTable.GetString(36464) Then
            returnValue.Add(StringTable.GetString(142662), StringTable.GetString(142738))
            Return returnValue
        End If

        Return RequestTransactionDetails(sessionID, CBool(_VivaWallet.GetDefaultLabel()))

    End Function

    ''' <summary>
    ''' Reduces RequestTransactionDetails to one status string. An error-shaped reply, a reply
    ''' carrying a transaction status, and any other reply each map to their own prefix or code.
    ''' </summary>
    Function checkSession(sessionID As String) As String

        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then Return StringTable.GetString(944)

        Dim _globalValue As DataQueryService = _VivaWallet.CreateEntry()
        If DataQueryService.ProcessedFlag Then Return StringTable.GetString(142580)
        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then Return DataQueryService.CategoryCode

        _globalValue.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

        Dim lastValidTokenTime, currentTime As Date
        Dim details As Dictionary(Of String, String)
        If _VivaWallet.GetHeaderValue() = "" Then
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205556))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            Return StringTable.GetString(246498)
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205616)) Then
            Return StringTable.GetString(246581)
        End If

        details = RequestTransactionDetails(sessionID, CBool(_VivaWallet.GetDefaultLabel()))
        ' An error-shaped reply has the error key and exactly the resource-defined number of
        ' entries. One specific value gets its own prefix, and any other value is appended after a
        ' different prefix.
        If details.ContainsKey(StringTable.GetString(246644)) And details.Count = EmbeddedResources.ReadInt32(205620) Then
            If details(StringTable.GetString(246644)) = StringTable.GetString(246657) Then
                Return StringTable.GetString(246718) & details(StringTable.GetString(246644))
            Else
                Return StringTable.GetString(246731) & details(StringTable.GetString(246644))
            End If
        ElseIf details.ContainsKey(StringTable.GetString(4826)) Then
            ' ToUpper makes the flag comparisons case-insensitive. The specific flag and status
            ' pair means a completed outcome.
            If details(StringTable.GetString(22333)).ToUpper() = StringTable.GetString(10134) And details(StringTable.GetString(4826)) = StringTable.GetString(246744) Then
                Return StringTable.GetString(246789)
            ElseIf details(StringTable.GetString(22333)).ToUpper() = StringTable.GetString(60016) And details(StringTable.GetString(246846)).ToUpper() = StringTable.GetString(10134) And String.IsNullOrEmpty(details(StringTable.GetString(246871)).ToUpper()) Then
                Return StringTable.GetString(246900)
            ElseIf details(StringTable.GetString(22333)).ToUpper() = StringTable.GetString(60016) And details(StringTable.GetString(246846)).ToUpper() = StringTable.GetString(60016) Then
                Return StringTable.GetString(246977) & details(StringTable.GetString(4826))
            Else
                Return StringTable.GetString(246977) & details(StringTable.GetString(4826))
            End If
        Else
            ' Neither expected key is present, so the reply shape is unknown and a fixed code is
            ' returned.
            Return StringTable.GetString(246990)
        End If
    End Function

    ''' <summary>
    ''' Unlike the other operations, it collects its result in one variable and returns once at the
    ''' end. The only exception is the early Return of the preferred ID inside the Try.
    ''' </summary>
    Function getTransactionID(sessionID As String) As String

        Dim returnValue As String

        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then
            returnValue = StringTable.GetString(944)
        Else
            Dim _globalValue As DataQueryService = _VivaWallet.CreateEntry()
            If DataQueryService.ProcessedFlag Then
                returnValue = StringTable.GetString(142580)
            ElseIf DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then
                returnValue = DataQueryService.CategoryCode
            Else
                Dim verified As Boolean = _globalValue.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

                Dim lastValidTokenTime, currentTime As Date
                Dim details As Dictionary(Of String, String)
                If _VivaWallet.GetHeaderValue() = "" Then
                    Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205688))))
                End If
                lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
                currentTime = CDate(Format(Now, StringTable.GetString(8279)))

                If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
                    returnValue = StringTable.GetString(246498)
                ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205748)) Then
                    returnValue = StringTable.GetString(246581)
                Else
                    details = RequestTransactionDetails(sessionID, CBool(_VivaWallet.GetDefaultLabel()))

                    If details.ContainsKey(StringTable.GetString(247029)) Then
                        Try
                            ' Val reads leading numeric text and returns 0 when there is none: "
                            ' 12ab" gives 12 and "ab" gives 0. So only values above the resource
                            ' threshold are returned, and anything else falls back to the second
                            ' ID key.
                            If Trim(details(StringTable.GetString(247029))) <> "" And Val(Trim(details(StringTable.GetString(247029)))) > EmbeddedResources.ReadInt32(205760) Then
                                Return details(StringTable.GetString(247029))
                            End If
                            returnValue = details(StringTable.GetString(69506))
                        Catch ex As Exception
                            returnValue = details(StringTable.GetString(69506))
                        End Try
                    ElseIf details.ContainsKey(StringTable.GetString(69506)) Then
                        returnValue = details(StringTable.GetString(69506))
                    Else
                        returnValue = StringTable.GetString(246990)
                    End If
                End If
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Uses the same gate order as newRefund, including the fixed caption/title block, before
    ''' PostAbort receives the session, the cash register and the parsed environment flag.
    ''' </summary>
    Function sendAbort(sessionID As String, cashRegisterId As String) As String
        Dim token As Object = _VivaWallet.GetPathValue()

        If token = StringTable.GetString(941) Then Return StringTable.GetString(944)

        Dim _globalValues As DataQueryService = _VivaWallet.CreateEntry()
        If DataQueryService.ProcessedFlag Then Return StringTable.GetString(142580)
        If DataQueryService.CategoryCode.StartsWith(StringTable.GetString(983)) Then Return DataQueryService.CategoryCode

        Dim verified As Boolean = _globalValues.Verify(_VivaWallet.GetCaption(), _VivaWallet.GetTitle())

        Dim lastValidTokenTime, currentTime As Date
        If _VivaWallet.GetHeaderValue() = "" Then
            Call _VivaWallet.SetTarget(CStr(Now.AddDays(EmbeddedResources.ReadDouble(205772))))
        End If
        lastValidTokenTime = CDate(_VivaWallet.GetHeaderValue())
        currentTime = CDate(Format(Now, StringTable.GetString(8279)))

        If _VivaWallet.GetCaption() = "" Or _VivaWallet.GetTitle() = "" Or _VivaWallet.GetHeaderValue() = "" Then
            Return StringTable.GetString(246498)
        ElseIf (Replace(Format(lastValidTokenTime, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = CBool(EmbeddedResources.ReadInt32(205832)) Then
            Return StringTable.GetString(246581)
        ElseIf _VivaWallet.GetCaption() = StringTable.GetString(36453) Or _VivaWallet.GetTitle() = StringTable.GetString(36464) Then
            Return StringTable.GetString(188900)
        Else
            Return PostAbort(sessionID, cashRegisterId, CBool(_VivaWallet.GetDefaultLabel()))
        End If
    End Function


    ''' <summary>
    ''' Read-only result record. The gate methods reuse its fields for reason codes, so Status and
    ''' the ID fields carry error texts on failure entries.
    ''' </summary>
    Public Structure POSTerminals

        Public ReadOnly Status As String
        Public ReadOnly SourceCode As String
        Public ReadOnly TerminalID As String
        Public ReadOnly VirtualTerminalID As String

        Public Sub New(status As String, sourceCode As String, terminalID As String, virtualTerminalID As String)
            ' Every construction resets the calling thread's culture. Building a terminal list
            ' therefore also changes how later date parsing behaves on that thread.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("el-GR")

            Me.Status = status
            Me.SourceCode = sourceCode
            Me.TerminalID = terminalID
            Me.VirtualTerminalID = virtualTerminalID
        End Sub

    End Structure


    ''' <summary>
    ''' A mutable value type copied on assignment. Fields must be set on the variable that is
    ''' actually passed to newRefund.
    ''' </summary>
    Public Structure RefundTransaction

        Public sessionID As String
        Public terminalID As String
        Public cashRegisterID As String
        Public parentSessionID As String
        Public amount As Double
        Public currencyCode As String
        Public merchantReference As String
        Public customerTrns As String

    End Structure


    Public Structure Transaction

        Public sessionID As String
        Public terminalID As String
        Public cashRegisterID As String
        Public amount As Double
        Public currencyCode As String
        Public merchantReference As String
        Public customerTrns As String
        Public preauth As Boolean
        Public maxInstalments As Integer
        Public tipAmount As Double

        ''' <summary>
        ''' Nullable, so Nothing can be told apart from zero. NewTransaction leaves it and the two
        ''' signature strings at their default values.
        ''' </summary>
        Public aadeProviderId As Integer?
        Public aadeProviderSignatureData As String
        Public aadeProviderSignature As String

    End Structure

End Class

End Namespace
