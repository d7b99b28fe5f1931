' Configures a report gateway for invoice requests from the caller's credentials and application
' settings. The constructor initializes the gateway, creates a connector from it, and sets
' identity values. It then sets target, query and format from settings decoded by the connector,
' and picks the title flag from the connector's shared success state or the test-environment
' argument. A later credential comparison can overwrite those values with connector-built tokens.
' ResolveCategory maps an input string to a category string.
Imports Singletons

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private _apiClient As New ReportGateway()
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private _lastRequest As String = ""

    Sub New(ByVal AADEUserID As String, ByVal OcpApimSubscriptionKey As String, ByVal ExecuteEntityVatNumber As String, User As String, Key As String, Test_env As Boolean)

        ' Changes the culture of the calling thread, not just this object, so later formatting on
        ' that thread also uses en-US.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")

        ' Initialize runs before CreateEntry, so the connector comes from an already initialized
        ' gateway.
        _apiClient.Initialize()
        Dim connector As DataQueryService = _apiClient.CreateEntry()

        _apiClient.SetName(ExecuteEntityVatNumber)
        _apiClient.SetHeader(AADEUserID)
        _apiClient.SetFooter(OcpApimSubscriptionKey)
        _apiClient.SetPath(SingletonHolder118.Invoke(connector.ValidateCredentials(User, Key)))
        _apiClient.SetDescription(User)
        _apiClient.SetSource(Key)
        _apiClient.SetSeparator(StringHolder.Text)

        ' All three settings are read from the same section under different keys, with an empty
        ' string as the default.
        Dim strTargetSetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim strQuerySetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim strFormatSetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8078), ""))

        _apiClient.SetTarget(connector.DecodeValue(EmbeddedResources.ReadInt32(5740), strTargetSetting))
        _apiClient.SetQuery(connector.DecodeValue(EmbeddedResources.ReadInt32(5744), strQuerySetting))
        _apiClient.SetFormat(connector.DecodeValue(EmbeddedResources.ReadInt32(5748), strFormatSetting))

        ' IsSuccess is read through the type, so its value is shared state rather than per
        ' connector.
        If DataQueryService.IsSuccess Then
            ' CStr of a Boolean yields "True" or "False", so the title holds the text of the flag.
            _apiClient.SetTitle(CStr(EmbeddedResources.ReadInt32(5752) <> 0))
        Else
            _apiClient.SetTitle(CStr(Test_env))
        End If

        Me.SetVatNumber(ExecuteEntityVatNumber)
        ' And, unlike AndAlso, runs both comparisons every time; when both match, this block
        ' overwrites target, query, format and title.
        If SingletonHolder23.Compare(User, StringTable.GetString(8087), EmbeddedResources.ReadInt32(5756) <> 0) = EmbeddedResources.ReadInt32(5760) And SingletonHolder23.Compare(Key, StringTable.GetString(8116), EmbeddedResources.ReadInt32(5764) <> 0) = EmbeddedResources.ReadInt32(5768) Then
            _apiClient.SetDescription(User)
            _apiClient.SetSource(Key)
            _apiClient.SetTarget(StringTable.GetString(8151))
            ' Query and format receive tokens built from the same User and Key.
            _apiClient.SetQuery(connector.BuildCredentialToken(User, Key))
            _apiClient.SetFormat(connector.BuildCredentialToken(User, Key))
            _apiClient.SetTitle(CStr(Test_env))
        End If
    End Sub

    ''' <summary>
    ''' Maps an input string to a category string; the empty string, two listed cases and every
    ''' unmatched value all map to the same default result.
    ''' </summary>
    Private Function ResolveCategory(ByVal val As String) As String
        Dim result As String = val

        Select Case val
            Case ""
                result = StringTable.GetString(8193)
            Case StringTable.GetString(941)
                result = StringTable.GetString(8202)
            Case StringTable.GetString(8172)
                result = StringTable.GetString(8213)
            Case StringTable.GetString(8175)
                result = StringTable.GetString(8224)
            Case StringTable.GetString(8178)
                result = StringTable.GetString(8233)
            Case StringTable.GetString(8181)
                result = StringTable.GetString(8244)
            Case StringTable.GetString(8184)
                result = StringTable.GetString(8253)
            Case StringTable.GetString(8187)
                result = StringTable.GetString(8193)
            Case StringTable.GetString(8190)
                result = StringTable.GetString(8193)
            Case Else
                result = StringTable.GetString(8193)
        End Select
        Return result
    End Function

    Private Sub SetVatNumber(ByVal vatNumber As String)
        _apiClient.SetName(vatNumber)
    End Sub

End Class
End Namespace
