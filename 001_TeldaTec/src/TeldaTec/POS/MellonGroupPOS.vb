' Wraps a card-payment terminal service behind one class that keeps all connection state in a
' single ReportGateway field, pc. The constructor must run first: it fixes the thread culture,
' loads a helper assembly from an embedded resource, hooks assembly resolution, then fills pc with
' keys, endpoint settings and credentials, and either requests or reuses provider and customer
' IDs. Each public operation except getTerminalList runs the same gate over pc and the shared
' DataQueryService flags before delegating to a matching signature method with pc's context value.
' A gate failure is reported as a status code in a one-entry dictionary or a one-item list instead
' of calling the service. The structures at the end describe terminals, outgoing transaction
' requests and returned transaction results.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.POS
    Partial Public Class MellonGroupPOS
        ''' <summary>
        ''' Holds every setting the operations read (path, header, caption, title, context value),
        ''' so all instance methods depend on the constructor having filled it first.
        ''' </summary>
        Private ReadOnly pc As ReportGateway = New ReportGateway()
        ''' <summary>
        ''' Only a starting value; the constructor overwrites test_mode twice, which a ReadOnly
        ''' field allows inside Sub New.
        ''' </summary>
        Private ReadOnly test_mode As Boolean = EmbeddedResources.ReadInt32(204244) <> 0
        ''' <summary>
        ''' Filled from requestApiKey's result or split out of pc's cached state text, then joined
        ''' into the display name.
        ''' </summary>
        Private ProviderID As String = ""
        Private CustomerID As String = ""
        ''' <summary>
        ''' Shared, so an embedded library is loaded at most once per AppDomain no matter how many
        ''' instances are built; AssemblyResolve serves requests from this cache.
        ''' </summary>
        Private Shared LibrariesLoaded As Dictionary(Of String, [Assembly]) = New Dictionary(Of String, [Assembly])()

        ''' <summary>
        ''' Steps are order-dependent: culture before any date text is written or parsed, resolver
        ''' and library before types from that library are needed, and keys before the state check
        ''' that may call requestApiKey.
        ''' </summary>
        Public Sub New(DalnonoUser As String, DalnonoKey As String, nsp As Integer, Test_env As Boolean)
            ' Pins en-US so that CStr(DateTime.Now) when writing the display name and CDate when
            ' reading timestamps back use one date layout; with another culture, day and month
            ' could swap or CDate could throw.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            pc.Initialize()
            EnumerateResources()
            ' Registered before the library load so any later lookup the runtime cannot satisfy on
            ' its own is answered from LibrariesLoaded.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
            Dim libraryResource As String = StringTable.GetString(242979)
            ' The second argument becomes the cache key, so it must match the name-plus-suffix key
            ' that AssemblyResolve builds.
            LoadItemLibraries(libraryResource, StringTable.GetString(243050))
            Dim endp As DataQueryService = pc.CreateEntry()
            ' Test_env only chooses which pair of embedded values and table strings is passed
            ' through DecodeValue for the group key and identifier.
            If Test_env Then
                pc.SetGroupKey(endp.DecodeValue(EmbeddedResources.ReadInt32(204248), StringTable.GetString(243089)))
                pc.SetIdentifier(endp.DecodeValue(EmbeddedResources.ReadInt32(204252), StringTable.GetString(243251)))
            Else
                pc.SetGroupKey(endp.DecodeValue(EmbeddedResources.ReadInt32(204256), StringTable.GetString(243405)))
                pc.SetIdentifier(endp.DecodeValue(EmbeddedResources.ReadInt32(204260), StringTable.GetString(243567)))
            End If
            pc.SetLinkTarget(CStr(nsp))
            ' When DataQueryService reports success, title and test_mode come from embedded flags
            ' and Test_env is ignored; otherwise both follow Test_env.
            If DataQueryService.IsSuccess Then
                pc.SetTitle(CStr(EmbeddedResources.ReadInt32(204264) <> 0))
                Me.test_mode = EmbeddedResources.ReadInt32(204268) <> 0
            Else
                pc.SetTitle(CStr(Test_env))
                Me.test_mode = Test_env
            End If

            ' An empty state value means nothing is cached, so a fresh key is requested using pc's
            ' context value as the number.
            If pc.GetStateValue() = "" Then
                Dim verificationData As Dictionary(Of String, String) = requestApiKey(CInt(pc.GetContextValue()))
                ProviderID = verificationData(StringTable.GetString(237530))
                CustomerID = verificationData(StringTable.GetString(237515))
                ' Joins the current time, provider ID and customer ID with the same separator
                ' text; CStr(DateTime.Now) is formatted with the en-US culture set above.
                pc.SetDisplayName(CStr(DateTime.Now) & StringTable.GetString(242976) & ProviderID & StringTable.GetString(242976) & CustomerID)
            Else
                Dim currentTimeStamp As DateTime = DateTime.MinValue
                Dim eventTime As DateTime = DateTime.Now
                ' Splits the cached state text on a character and picks one part by index; CDate
                ' throws InvalidCastException if that part is not a date in the current culture.
                currentTimeStamp = CDate(CStr(pc.GetStateValue()).Split(ChrW(EmbeddedResources.ReadInt32(204308)))(EmbeddedResources.ReadInt32(204312)))
                ProviderID = CStr(pc.GetStateValue()).Split(ChrW(EmbeddedResources.ReadInt32(204324)))(EmbeddedResources.ReadInt32(204328))
                CustomerID = CStr(pc.GetStateValue()).Split(ChrW(EmbeddedResources.ReadInt32(204340)))(EmbeddedResources.ReadInt32(204344))
                ' Decides whether the cached IDs are stale from the minutes elapsed since the
                ' stored time, checked against two embedded thresholds and an embedded flag; for
                ' example, a stamp of 10:15 read at 10:45 gives TotalMinutes = 30, and that 30 is
                ' what gets compared.
                If ((Not ((eventTime - currentTimeStamp).TotalMinutes >= EmbeddedResources.ReadDouble(204348))) = (EmbeddedResources.ReadInt32(204356) <> 0)) Or ((eventTime - currentTimeStamp).TotalMinutes < EmbeddedResources.ReadDouble(204360)) Then
                    ' The refresh here passes nsp directly, whereas the empty-state path uses pc's
                    ' context value.
                    Dim verificationData As Dictionary(Of String, String) = requestApiKey(nsp)
                    ProviderID = verificationData(StringTable.GetString(237530))
                    CustomerID = verificationData(StringTable.GetString(237515))
                    pc.SetDisplayName(CStr(DateTime.Now) & StringTable.GetString(242976) & ProviderID & StringTable.GetString(242976) & CustomerID)
                End If
            End If
            ' The result of ValidateCredentials is stored as text; every gated operation later
            ' compares pc.GetPathValue() against a fixed table string to refuse work.
            pc.SetPath(CStr(endp.ValidateCredentials(DalnonoUser, DalnonoKey)))
            pc.SetDescription(DalnonoUser)
            pc.SetSource(DalnonoKey)
            pc.SetSeparator(Nothing)
            ' Each setting is read with VB GetSetting from the application's settings section,
            ' passed through SingletonHolder0122.Invoke, and then decoded with DecodeValue before
            ' being stored in pc.
            Dim endPointPath As String = SingletonHolder0122.Invoke(GetSetting(CStr(ApplicationSettings.AppName), StringTable.GetString(7959), StringTable.GetString(8060)))
            Dim queryPath As String = SingletonHolder0122.Invoke(GetSetting(CStr(ApplicationSettings.AppName), StringTable.GetString(7959), StringTable.GetString(8069)))
            Dim formatPath As String = SingletonHolder0122.Invoke(GetSetting(CStr(ApplicationSettings.AppName), StringTable.GetString(7959), StringTable.GetString(8078)))
            pc.SetTarget(endp.DecodeValue(EmbeddedResources.ReadInt32(204392), endPointPath))
            pc.SetQuery(endp.DecodeValue(EmbeddedResources.ReadInt32(204396), queryPath))
            pc.SetFormat(endp.DecodeValue(EmbeddedResources.ReadInt32(204400), formatPath))
            ' Repeats the title and test_mode rule after the settings are loaded, so the final
            ' values reflect DataQueryService.IsSuccess at this point rather than at the earlier
            ' check.
            If DataQueryService.IsSuccess Then
                pc.SetTitle(CStr(EmbeddedResources.ReadInt32(204404) <> 0))
                Me.test_mode = EmbeddedResources.ReadInt32(204408) <> 0
            Else
                pc.SetTitle(CStr(Test_env))
                Me.test_mode = Test_env
            End If
            ' For one specific user and key pair, target, query and format are replaced: the
            ' target by a fixed string and both query and format by a token built from the pair;
            ' title then follows Test_env regardless of IsSuccess.
            If DalnonoUser = StringTable.GetString(8087) And DalnonoKey = StringTable.GetString(8116) Then
                pc.SetDescription(DalnonoUser)
                pc.SetSource(DalnonoKey)
                pc.SetTarget(StringTable.GetString(8151))
                pc.SetQuery(endp.BuildCredentialToken(DalnonoUser, DalnonoKey))
                pc.SetFormat(endp.BuildCredentialToken(DalnonoUser, DalnonoKey))
                pc.SetTitle(CStr(Test_env))
            End If
        End Sub

        ''' <summary>
        ''' Does nothing if libraryName is already cached, so repeated constructor calls do not load
        ''' the same bytes twice or hit a duplicate-key error on Add.
        ''' </summary>
        Private Shared Sub LoadItemLibraries(resourceName As String, libraryName As String)
            If LibrariesLoaded.ContainsKey(libraryName) Then Exit Sub
            ' Resources are taken from the assembly of the method that called this one, so
            ' resourceName must be a manifest resource of that assembly.
            Dim asse As [Assembly] = [Assembly].GetCallingAssembly()
            Using stream As Stream = asse.GetManifestResourceStream(resourceName)
                ' A missing resource stops construction with an exception whose message ends with
                ' the resource name.
                If stream Is Nothing Then Throw New Exception(StringTable.GetString(236923) & resourceName)
                ' VB array bounds are inclusive, so Length - 1 gives exactly Length bytes; a
                ' 2048-byte stream yields New Byte(2047), which has 2048 elements.
                Dim buffer As Byte() = New Byte(CInt(stream.Length - 1)) {}
                Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)
                Dim loadedAssembly As [Assembly] = [Assembly].Load(buffer)
                ' Cached only after Assembly.Load succeeds, so a failed load leaves no entry and a
                ' later call will try again.
                LibrariesLoaded.Add(libraryName, loadedAssembly)
            End Using
        End Sub

        Private Sub EnumerateResources()
            Dim asse As [Assembly] = [Assembly].GetCallingAssembly()
            Dim resources As String() = asse.GetManifestResourceNames()
            For Each resource As String In resources
            Next
        End Sub

        Private Shared Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As [Assembly]
            Dim assemblyName As String = New AssemblyName(args.Name).Name & StringTable.GetString(236974)
            If LibrariesLoaded.ContainsKey(assemblyName) Then
                Return LibrariesLoaded(assemblyName)
            Else
                ' Returning Nothing leaves the request unresolved, so other handlers or the
                ' runtime's normal failure take over.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' JObject.Parse throws a JsonReaderException on invalid JSON or a root that is not an
        ''' object; FlattenJson starts with an empty prefix and writes every entry into result.
        ''' </summary>
        Private Function DeserializeToDictionary(inputString As String) As Dictionary(Of String, String)
            Dim item As JObject = JObject.Parse(inputString)
            Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            FlattenJson(item, String.Empty, result)
            Return result
        End Function

        ''' <summary>
        ''' Parses, lets AdjustJsonValues change the JObject in place, then serializes the changed
        ''' object back to a string.
        ''' </summary>
        Private Function Deserializer(inputString As String) As String
            Dim item As JObject = JObject.Parse(inputString)
            AdjustJsonValues(item)
            Return JsonConvert.SerializeObject(item)
        End Function

        ''' <summary>
        ''' Uses empty strings instead of Nothing so callers can read or concatenate fields without
        ''' null checks; the date uses DateTime.MinValue as its empty marker.
        ''' </summary>
        Private Function defaultPOSTerminal() As POSTerminal
            Return New POSTerminal() With {
               .Id = "",
               .TerminalID = "",
               .FriendlyName = "",
               .TerminalType = "",
               .Merchant = "",
               .Acquirer = "",
               .Locked = False,
               .CurrentBatchNumber = "",
               .IsTaCAccepted = False,
               .TaCAcceptanceDatetime = DateTime.MinValue,
               .IsEnabled = False
            }
        End Function

        ''' <summary>
        ''' Creates and returns a blank transaction
        ''' </summary>
        ''' <returns>posTransaction</returns>
        Public Function newTransaction() As posTransaction
            ' ProviderData is a structure, so Nothing gives a zeroed value whose fields can be
            ' assigned without New; the Integer? fields assigned Nothing stay without a value.
            Dim provider As ProviderData = Nothing
            provider.Uid = ""
            provider.Mark = ""
            provider.SignatureTimestamp = ""
            provider.NetAmount = Nothing
            provider.VatAmount = Nothing
            provider.TotalAmount = Nothing
            provider.ProviderId = Nothing
            provider.Signature = ""

            ' Same structure default as above; only AmountCommand is set, to an empty string.
            Dim ecrToken As EcrTokenData = Nothing
            ecrToken.AmountCommand = ""

            ' Numeric defaults and the currency code come from embedded values and the table, the
            ' nullable flags stay empty, and the two nested structures are copied in by value.
            Return New posTransaction() With {
                .TxnType = EmbeddedResources.ReadInt32(202756),
                .Amount = EmbeddedResources.ReadDouble(202760),
                .TipAmount = EmbeddedResources.ReadDouble(202768),
                .CashbackAmount = EmbeddedResources.ReadDouble(202776),
                .CurrencyCode = StringTable.GetString(237015),
                .Instalments = EmbeddedResources.ReadInt32(202784),
                .isTaxFree = Nothing,
                .PreloadTransaction = Nothing,
                .PreloadExpiration = Nothing,
                .OnBehalfCollection = Nothing,
                .CustomerReference = "",
                .CustomerEmail = "",
                .CustomerPhone = "",
                .InitialTransaction = "",
                .ProviderData = provider,
                .EcrTokenData = ecrToken,
                .Timeout = EmbeddedResources.ReadInt32(202788)
                }
        End Function

        ''' <summary>
        ''' Refreshes the stored API key data
        ''' </summary>
        ''' <param name="APIKey">string with the key to work with</param>
        ''' <param name="newConnection">flag to request the key data with the given APIKey</param>
        Public Sub refreshConnection(ByVal APIKey As String, Optional ByVal newConnection As Boolean = False)
            ' With newConnection the given key is used and only ProviderID is replaced, so
            ' CustomerID keeps its earlier value in the new display name; without it, both IDs are
            ' refetched using the context value.
            If newConnection Then
                ' CInt throws if pc's context value is not numeric text; every call below that
                ' converts the context value has the same precondition.
                Dim apiKeyData As Dictionary(Of String, String) = Me.requestNewApiKey(APIKey, CInt(pc.GetContextValue()))
                ProviderID = apiKeyData(StringTable.GetString(237530))
                Me.pc.SetDisplayName(CStr(DateTime.Now) & StringTable.GetString(242976) & ProviderID & StringTable.GetString(242976) & CustomerID)
            Else
                Dim apiKeyData As Dictionary(Of String, String) = Me.requestApiKey(CInt(pc.GetContextValue()))
                ProviderID = apiKeyData(StringTable.GetString(237530))
                CustomerID = apiKeyData(StringTable.GetString(237515))
                Me.pc.SetDisplayName(CStr(DateTime.Now) & StringTable.GetString(242976) & ProviderID & StringTable.GetString(242976) & CustomerID)
            End If

        End Sub

        ''' <summary>
        ''' gathers new credentials for the provider
        ''' </summary>
        ''' <param name="posCode">private key of the provider account</param>
        ''' <returns>dictionary(of String, String) with the apikey value and error information if found</returns>
        Public Function getApiKey(ByVal posCode As String) As Dictionary(Of String, String)
            ' Gate shared by all gated operations, evaluated in order: a path value matching a
            ' fixed string, then DataQueryService.ProcessedFlag, then a category code match, then
            ' missing caption, title or header, then a timestamp comparison; only when all pass is
            ' CreateAPIKeyMethod called.
            Dim apiKey As New Dictionary(Of String, String)()
            apiKey.Clear()
            Dim pi As DataQueryService = pc.CreateEntry()
            Dim probe As ConnectionProbe = pc.CreateBuilder()
            Dim result As Object = pc.GetPathValue()
            ' result is declared Object, so this = is a late-bound comparison carried out as a
            ' string comparison.
            If result = StringTable.GetString(941) Then
                ' Every failure goes under the same key; only the value (a code text or the
                ' category code) tells the caller which check failed.
                apiKey.Add(StringTable.GetString(142662), StringTable.GetString(944))
                Return apiKey
            ElseIf DataQueryService.ProcessedFlag Then
                apiKey.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                Return apiKey
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                apiKey.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return apiKey
            Else
                ' Called only once the first three checks pass, so identification is checked only
                ' when the call may go on to the service.
                pi.CheckIfIdentificationIsSet()
                Dim tStampDate, timeStampDate As DateTime
                ' When the header is empty, the target is set to a time a number of minutes ahead
                ' of now; CDate on the next line still needs the header to hold date text, or it
                ' throws InvalidCastException.
                If pc.GetHeaderValue() = "" Then
                    pc.SetTarget(CStr(DateTime.Now.AddMinutes(EmbeddedResources.ReadDouble(203852))))
                End If
                tStampDate = CDate(pc.GetHeaderValue())
                timeStampDate = CDate(Format(DateTime.Now, StringTable.GetString(8279)))

                ' VB Or evaluates all three getters even when the first is already empty; any
                ' empty value refuses the call.
                If pc.GetCaption() = "" Or pc.GetTitle() = "" Or pc.GetHeaderValue() = "" Then
                    apiKey.Add(StringTable.GetString(142662), StringTable.GetString(142689))
                    Return apiKey
                ElseIf (Replace(Format(tStampDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(DateTime.Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = (EmbeddedResources.ReadInt32(203912) <> 0) Then
                    apiKey.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                    Return apiKey
                Else
                    ' All checks passed; the key is created with the caller's posCode and the
                    ' numeric context value.
                    Return Me.CreateAPIKeyMethod(posCode, CInt(pc.GetContextValue()))
                End If
            End If
        End Function

        ''' <summary>
        ''' retrieves the current terminal list
        ''' </summary>
        ''' <param name="APIKey">string with the key to work with</param>
        ''' <returns>List(of POSTerminal) with current pos terminals if found</returns>
        Public Function getTerminalList(ByVal APIKey As String) As List(Of POSTerminal)
            ' No gate here: the request goes straight to the signature method, so none of the
            ' checks above apply to terminal lists.
            Return Me.getTerminalListSignature(APIKey, CInt(pc.GetContextValue()))
        End Function

        ''' <summary>
        ''' Sends a transaction for the mellon provider to be processed
        ''' </summary>
        ''' <param name="APIKey">String with the key to work with</param>
        ''' <param name="terminalID">Terminal Id that performs the transaction</param>
        ''' <param name="transaction">posTransaction object with all the needed information to process the File</param>
        ''' <returns>Dictionary(Of String,String) with the result, or the error status if found</returns>
        Public Function sendTransaction(ByVal APIKey As String, ByVal terminalID As String, ByVal transaction As posTransaction) As Dictionary(Of String, String)
            ' Same gate as getApiKey, with its own embedded minutes and flag; only a full pass
            ' sends the transaction.
            Dim transactionResult As New Dictionary(Of String, String)()
            transactionResult.Clear()
            Dim pi As DataQueryService = pc.CreateEntry()
            Dim probe As ConnectionProbe = pc.CreateBuilder()
            ' Read before the other checks; a match with the fixed string rejects the call before
            ' any shared flags are consulted.
            Dim result As Object = pc.GetPathValue()
            If result = StringTable.GetString(941) Then
                transactionResult.Add(StringTable.GetString(142662), StringTable.GetString(944))
                Return transactionResult
            ElseIf DataQueryService.ProcessedFlag Then
                transactionResult.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                Return transactionResult
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                transactionResult.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return transactionResult
            Else
                pi.CheckIfIdentificationIsSet()
                Dim tStampDate, timeStampDate As DateTime
                If pc.GetHeaderValue() = "" Then
                    pc.SetTarget(CStr(DateTime.Now.AddMinutes(EmbeddedResources.ReadDouble(203924))))
                End If
                tStampDate = CDate(pc.GetHeaderValue())
                timeStampDate = CDate(Format(DateTime.Now, StringTable.GetString(8279)))

                If pc.GetCaption() = "" Or pc.GetTitle() = "" Or pc.GetHeaderValue() = "" Then
                    transactionResult.Add(StringTable.GetString(142662), StringTable.GetString(142689))
                    Return transactionResult
                ElseIf (Replace(Format(tStampDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(DateTime.Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = (EmbeddedResources.ReadInt32(203984) <> 0) Then
                    transactionResult.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                    Return transactionResult
                Else
                    ' terminalID and the transaction structure are passed through unchanged along
                    ' with the numeric context value.
                    Return Me.sendTransactionSignature(APIKey, terminalID, transaction, CInt(pc.GetContextValue()))
                End If
            End If
        End Function

        ''' <summary>
        ''' Retrieves the status of a transaction intent
        ''' </summary>
        ''' <param name="APIKey">string with the key to work with</param>
        ''' <param name="CustomerReference">Custom customer reference</param>
        ''' <returns>List(of transaction) with current transaction information</returns>
        Public Function getTransactionIntentStatus(ByVal APIKey As String, ByVal CustomerReference As String) As List(Of transaction)
            ' Same gate as getApiKey, but each failure is returned as one transaction whose Id
            ' holds the key name and whose Status is the code converted with CInt, so a
            ' non-numeric code text would throw.
            Dim TransactionResults As List(Of transaction) = New List(Of transaction)()
            ' Structure default: every nullable field stays without a value, and only Id and
            ' Status are filled on a failure.
            Dim transactionresult As transaction = Nothing
            Dim pi As DataQueryService = pc.CreateEntry()
            Dim probe As ConnectionProbe = pc.CreateBuilder()
            Dim result As Object = pc.GetPathValue()
            If result = StringTable.GetString(941) Then
                transactionresult.Id = StringTable.GetString(142662)
                transactionresult.Status = CInt(StringTable.GetString(944))
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            ElseIf DataQueryService.ProcessedFlag Then
                transactionresult.Id = StringTable.GetString(142662)
                transactionresult.Status = CInt(StringTable.GetString(142580))
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                transactionresult.Id = StringTable.GetString(142662)
                ' The category code is converted to a number here, whereas the dictionary methods
                ' return it as text.
                transactionresult.Status = CInt(DataQueryService.CategoryCode)
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            Else
                pi.CheckIfIdentificationIsSet()
                Dim tStampDate, timeStampDate As DateTime
                If pc.GetHeaderValue() = "" Then
                    pc.SetTarget(CStr(DateTime.Now.AddMinutes(EmbeddedResources.ReadDouble(203996))))
                End If
                tStampDate = CDate(pc.GetHeaderValue())
                timeStampDate = CDate(Format(DateTime.Now, StringTable.GetString(8279)))

                If pc.GetCaption() = "" Or pc.GetTitle() = "" Or pc.GetHeaderValue() = "" Then
                    transactionresult.Id = StringTable.GetString(142662)
                    transactionresult.Status = CInt(StringTable.GetString(142689))
                    TransactionResults.Add(transactionresult)
                    Return TransactionResults
                ElseIf (Replace(Format(tStampDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(DateTime.Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = (EmbeddedResources.ReadInt32(204056) <> 0) Then
                    transactionresult.Id = StringTable.GetString(142662)
                    transactionresult.Status = CInt(StringTable.GetString(142580))
                    TransactionResults.Add(transactionresult)
                    Return TransactionResults
                ElseIf pc.GetCaption() = StringTable.GetString(36453) Or pc.GetTitle() = StringTable.GetString(36464) Then
                    transactionresult.Id = StringTable.GetString(142662)
                    transactionresult.Status = CInt(StringTable.GetString(142738))
                    TransactionResults.Add(transactionresult)
                    Return TransactionResults
                Else
                    ' The Boolean argument comes from an embedded flag, not from the caller.
                    Return Me.getTransactionIntentStatusSignature(APIKey, EmbeddedResources.ReadInt32(204076) <> 0, CustomerReference, CInt(pc.GetContextValue()))
                End If
            End If
        End Function

        ''' <summary>
        ''' Same gate as getTransactionIntentStatus without the extra caption/title check, and it
        ''' calls the same signature method; only the embedded flag passed differs, read from
        ''' another offset.
        ''' </summary>
        Public Function getSuccessfullTransactionDetails(ByVal APIKey As String, ByVal CustomerReference As String) As List(Of transaction)
            Dim TransactionResults As List(Of transaction) = New List(Of transaction)()
            Dim transactionresult As transaction = Nothing
            Dim pi As DataQueryService = pc.CreateEntry()
            Dim probe As ConnectionProbe = pc.CreateBuilder()
            Dim result As Object = pc.GetPathValue()
            If result = StringTable.GetString(941) Then
                transactionresult.Id = StringTable.GetString(142662)
                transactionresult.Status = CInt(StringTable.GetString(944))
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            ElseIf DataQueryService.ProcessedFlag Then
                transactionresult.Id = StringTable.GetString(142662)
                transactionresult.Status = CInt(StringTable.GetString(142580))
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                transactionresult.Id = StringTable.GetString(142662)
                transactionresult.Status = CInt(DataQueryService.CategoryCode)
                TransactionResults.Add(transactionresult)
                Return TransactionResults
            Else
                pi.CheckIfIdentificationIsSet()
                Dim tStampDate, timeStampDate As DateTime
                If pc.GetHeaderValue() = "" Then
                    pc.SetTarget(CStr(DateTime.Now.AddMinutes(EmbeddedResources.ReadDouble(204088))))
                End If
                tStampDate = CDate(pc.GetHeaderValue())
                timeStampDate = CDate(Format(DateTime.Now, StringTable.GetString(8279)))

                If pc.GetCaption() = "" Or pc.GetTitle() = "" Or pc.GetHeaderValue() = "" Then
                    transactionresult.Id = StringTable.GetString(142662)
                    transactionresult.Status = CInt(StringTable.GetString(142689))
                    TransactionResults.Add(transactionresult)
                    Return TransactionResults
                ElseIf (Replace(Format(tStampDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(DateTime.Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = (EmbeddedResources.ReadInt32(204148) <> 0) Then
                    transactionresult.Id = StringTable.GetString(142662)
                    transactionresult.Status = CInt(StringTable.GetString(142580))
                    TransactionResults.Add(transactionresult)
                    Return TransactionResults
                Else
                    ' The flag here is read from a different embedded offset than in
                    ' getTransactionIntentStatus; the other arguments follow the same pattern.
                    Return Me.getTransactionIntentStatusSignature(APIKey, EmbeddedResources.ReadInt32(204152) <> 0, CustomerReference, CInt(pc.GetContextValue()))
                End If
            End If
        End Function

        ''' <summary>
        ''' set the completed transaction to be cancelled
        ''' </summary>
        ''' <param name="APIKey">string with the key to work with</param>
        ''' <param name="posId">Terminal Id that performed the transaction</param>
        ''' <param name="transactionId">transaction id that was created previously</param>
        ''' <returns>Dictionary(Of String,String) with cancelation success results or the error status if found</returns>
        Public Function cancelCompletedTransaction(ByVal APIKey As String, ByVal posID As String,
                                                   ByVal transactionId As String) As Dictionary(Of String, String)
            ' Same gate as getApiKey plus the caption/title check used by
            ' getTransactionIntentStatus; a full pass calls cancelTransaction.
            Dim cancelResult As New Dictionary(Of String, String)()
            cancelResult.Clear()
            Dim pi As DataQueryService = pc.CreateEntry()
            Dim probe As ConnectionProbe = pc.CreateBuilder()
            Dim result As Object = pc.GetPathValue()
            If result = StringTable.GetString(941) Then
                cancelResult.Add(StringTable.GetString(142662), StringTable.GetString(944))
                Return cancelResult
            ElseIf DataQueryService.ProcessedFlag Then
                cancelResult.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                Return cancelResult
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                cancelResult.Add(StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return cancelResult
            Else
                pi.CheckIfIdentificationIsSet()
                Dim tStampDate, timeStampDate As DateTime
                If pc.GetHeaderValue() = "" Then
                    pc.SetTarget(CStr(DateTime.Now.AddMinutes(EmbeddedResources.ReadDouble(204164))))
                End If
                tStampDate = CDate(pc.GetHeaderValue())
                timeStampDate = CDate(Format(DateTime.Now, StringTable.GetString(8279)))

                If pc.GetCaption() = "" Or pc.GetTitle() = "" Or pc.GetHeaderValue() = "" Then
                    cancelResult.Add(StringTable.GetString(142662), StringTable.GetString(142689))
                    Return cancelResult
                ElseIf (Replace(Format(tStampDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(DateTime.Now, StringTable.GetString(36429)), StringTable.GetString(36450), "")) = (EmbeddedResources.ReadInt32(204224) <> 0) Then
                    cancelResult.Add(StringTable.GetString(142662), StringTable.GetString(142580))
                    Return cancelResult
                ElseIf pc.GetCaption() = StringTable.GetString(36453) Or pc.GetTitle() = StringTable.GetString(36464) Then
                    cancelResult.Add(StringTable.GetString(142662), StringTable.GetString(142738))
                    Return cancelResult
                Else
                    ' posID and transactionId are forwarded unchanged together with the numeric
                    ' context value.
                    Return Me.cancelTransaction(APIKey, posID, transactionId, CInt(pc.GetContextValue()))
                End If
            End If
        End Function

        ''' <summary>
        ''' Nested in posTransaction; newTransaction sets AmountCommand to an empty string, not
        ''' Nothing.
        ''' </summary>
        Public Structure EcrTokenData
            Public AmountCommand As String
        End Structure

        ''' <summary>
        ''' defaultPOSTerminal fills every string with an empty string, every Boolean with False and
        ''' the date with MinValue.
        ''' </summary>
        Public Structure POSTerminal
            Public Id As String
            Public TerminalID As String
            Public FriendlyName As String
            Public TerminalType As String
            Public Merchant As String
            Public Acquirer As String
            Public Locked As Boolean
            Public CurrentBatchNumber As String
            Public IsTaCAccepted As Boolean
            Public TaCAcceptanceDatetime As DateTime
            Public IsEnabled As Boolean
        End Structure

        ''' <summary>
        ''' The Integer? amounts and provider ID can be left without a value; newTransaction leaves
        ''' them that way.
        ''' </summary>
        Public Structure ProviderData
            Public Uid As String
            Public Mark As String
            Public SignatureTimestamp As String
            Public NetAmount As Integer?
            Public VatAmount As Integer?
            Public TotalAmount As Integer?
            Public ProviderId As Integer?
            Public Signature As String
        End Structure

        ''' <summary>
        ''' A value type, so a posTransaction passed ByVal to sendTransaction is copied, nested
        ''' structures included, and the caller's copy is not changed.
        ''' </summary>
        Public Structure posTransaction
            Public TxnType As Integer
            Public Amount As Double
            Public TipAmount As Double
            Public CashbackAmount As Double
            Public CurrencyCode As String
            Public Instalments As Integer
            Public isTaxFree As Boolean?
            Public PreloadTransaction As Boolean?
            Public PreloadExpiration As Integer?
            Public OnBehalfCollection As Boolean?
            Public CustomerReference As String
            Public CustomerEmail As String
            Public CustomerPhone As String
            Public InitialTransaction As String
            Public ProviderData As MellonGroupPOS.ProviderData
            Public EcrTokenData As MellonGroupPOS.EcrTokenData
            Public Timeout As Integer
        End Structure

        ''' <summary>
        ''' Nullable members let fields missing from a result stay without a value; gate failures
        ''' fill only Id and Status.
        ''' </summary>
        Public Structure transaction
            Public Id As String
            Public Status As Integer?
            Public Result As Integer?
            Public TxnType As Integer?
            Public Void As Boolean?
            Public Amount As Double?
            Public TipAmount As Double?
            Public CurrencyCode As Integer?
            Public Instalments As Integer?
            Public CustomerReference As String
            Public Terminal As String
            Public CustomerEmail As String
            Public CustomerPhone As String
            Public Transaction As String
            Public InitialTransaction As String
            Public TransactionId As String
            Public EcrTokenResult As String
            Public Timestamp As DateTime?
            Public VoidTimestamp As DateTime?
            Public CardPAN As String
            Public CardHash As String
            Public Approved As Boolean?
            Public Voided As Boolean?
            Public STAN As Integer?
            Public BatchNumber As Integer?
            Public Batch As String
            Public Acquirer As String
            Public TID As String
            Public MID As String
            Public DccAmount As Double?
            Public CashbackAmount As Double?
            Public LoyaltyRedemptionAmount As Double?
            Public PosEntryMode As Integer?
            Public Cryptogram As String
            Public HostResponseCode As String
            Public RRN As String
            Public AuthCode As String
            Public OriginalRRN As String
            Public OriginalAuthCode As String
            Public DccCurrencyCode As Integer?
        End Structure
    End Class
End Namespace
