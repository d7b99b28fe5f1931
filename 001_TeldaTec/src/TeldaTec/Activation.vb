Imports TeldaTec.MyDataApi
Imports Singletons

Namespace TeldaTec
''' <summary>
''' Wraps one ReportGateway whose stored values feed each service call. Every method creates its own
''' DataQueryService from that gateway.
''' </summary>
Public Class Activation
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private conn As New ReportGateway

    Sub New()
        SingletonHolder097.Invoke(SingletonHolder054.Invoke(), New System.Globalization.CultureInfo(StringTable.GetString(7948)))
        Dim dbsettings As DataQueryService = conn.CreateEntry()
        ' Missing settings fall back to an empty string, so a first run still decodes and stores
        ' something instead of failing.
        Dim User As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
        Dim Pass As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
        conn.SetDescription(dbsettings.DecodeValue(EmbeddedResources.ReadInt32(206036), User))
        conn.SetSource(dbsettings.DecodeValue(EmbeddedResources.ReadInt32(206040), Pass))
    End Sub

    Function ActivateSubscription(ByVal User As String, ByVal Key As String) As String
        ' Applies the same named culture as the constructor, before any comparisons below.
        SingletonHolder097.Invoke(SingletonHolder054.Invoke(), SingletonHolder0992.Invoke(StringTable.GetString(7948)))
        ' When both the caption and title checks succeed, this returns a fixed message without
        ' calling the service.
        If SingletonHolder23.Compare(conn.GetCaption(), "", EmbeddedResources.ReadInt32(205884) <> 0) <> EmbeddedResources.ReadInt32(205888) And SingletonHolder23.Compare(conn.GetTitle(), "", EmbeddedResources.ReadInt32(205892) <> 0) <> EmbeddedResources.ReadInt32(205896) Then
            Return StringTable.GetString(247064)
        Else
            Dim rmd As TeldaTec.MyDataApi.CancelInvoice = SingletonHolder0963.Invoke("", "", "", User, Key, EmbeddedResources.ReadInt32(205900) <> 0)
            Dim md As DataQueryService = conn.CreateEntry()
            If SingletonHolder23.Compare(User, StringTable.GetString(8087), EmbeddedResources.ReadInt32(205904) <> 0) = EmbeddedResources.ReadInt32(205908) And SingletonHolder23.Compare(Key, StringTable.GetString(8116), EmbeddedResources.ReadInt32(205912) <> 0) = EmbeddedResources.ReadInt32(205916) Then
                conn.SetDescription(User)
                conn.SetSource(Key)
                conn.SetTarget(StringTable.GetString(8151))
                ' Username is called once for each setter, and both calls get the same user and
                ' key.
                conn.SetQuery(md.BuildCredentialToken(User, Key))
                conn.SetFormat(md.BuildCredentialToken(User, Key))
                Return StringTable.GetString(247292)
            Else
                ' The stored values are decoded before the service call, so the gateway starts
                ' from the saved state.
                Dim countkey_ As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(247534), ""))
                Dim key_ As String = md.DecodeValue(EmbeddedResources.ReadInt32(205920), countkey_)

                Dim countUser As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
                Dim count_ As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
                conn.SetDescription(md.DecodeValue(EmbeddedResources.ReadInt32(205924), countUser))
                conn.SetSource(md.DecodeValue(EmbeddedResources.ReadInt32(205928), count_))
                conn.SetPath(SingletonHolder118.Invoke(md.ValidateCredentials(User, Key)))

                ' This check alone decides success. On failure the gateway is reset and the
                ' message carries DataQueryService.CategoryCode.
                If SingletonHolder0602.Invoke(conn.GetPathValue(), EmbeddedResources.ReadInt32(205932) <> 0, EmbeddedResources.ReadInt32(205936) <> 0) Then
                    If SingletonHolder0692.Invoke(key_) And SingletonHolder23.Compare(User, StringTable.GetString(36453), EmbeddedResources.ReadInt32(205940) <> 0) = EmbeddedResources.ReadInt32(205944) And SingletonHolder23.Compare(Key, StringTable.GetString(36464), EmbeddedResources.ReadInt32(205948) <> 0) = EmbeddedResources.ReadInt32(205952) Then
                        ' These writes must come before the reads below, because the same setting
                        ' names are read back into the gateway.
                        SingletonHolder064.Apply(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), countkey_)
                        SingletonHolder064.Apply(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), md.DecodeValue(EmbeddedResources.ReadInt32(205956), SingletonHolder1073.ToText(EmbeddedResources.ReadInt32(205960))))
                    End If
                    Dim acct As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
                    Dim acct_p As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
                    Dim st As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8078), ""))
                    conn.SetTarget(md.DecodeValue(EmbeddedResources.ReadInt32(205964), acct))
                    conn.SetQuery(md.DecodeValue(EmbeddedResources.ReadInt32(205968), acct_p))
                    conn.SetFormat(md.DecodeValue(EmbeddedResources.ReadInt32(205972), st))
                    ' This repeats the condition used before the writes, so the message matches
                    ' whether the settings were rewritten.
                    If SingletonHolder0692.Invoke(key_) And SingletonHolder23.Compare(User, StringTable.GetString(36453), EmbeddedResources.ReadInt32(205976) <> 0) = EmbeddedResources.ReadInt32(205980) And SingletonHolder23.Compare(Key, StringTable.GetString(36464), EmbeddedResources.ReadInt32(205984) <> 0) = EmbeddedResources.ReadInt32(205988) Then
                        Return StringTable.GetString(247543)
                    Else
                        Return StringTable.GetString(247697)
                    End If
                Else
                    conn.Initialize()
                    Return SingletonHolder1403.Invoke(DataQueryService.CategoryCode, StringTable.GetString(247742))
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Any failure is swallowed, and the caller cannot tell whether the refresh happened.
    ''' </summary>
    Public Sub Refresh()
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            Call md.MarksInfo("", "", EmbeddedResources.ReadInt32(205992) <> 0)
        Catch ex As Exception
        End Try
    End Sub

    Public Function getSubscriptionInfo() As System.Array
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            getSubscriptionInfo = md.BuildTable()
        Catch ex As Exception
            ' On failure this returns a string array instead of throwing, so callers must tell
            ' errors apart by the array's contents.
            Dim errInfo As String(,) = SingletonHolder0272.Invoke(EmbeddedResources.ReadInt32(205996), EmbeddedResources.ReadInt32(206000))
            SingletonHolder046.Invoke(errInfo, EmbeddedResources.ReadInt32(206004), EmbeddedResources.ReadInt32(206008), "")
            getSubscriptionInfo = errInfo
        End Try
    End Function

    Function DeactivateLicense() As Object
        Dim md As DataQueryService = conn.CreateEntry()

        ' Without stored caption and title values, this returns a message and the service is never
        ' called.
        If SingletonHolder23.Compare(conn.GetCaption(), "", EmbeddedResources.ReadInt32(206012) <> 0) = EmbeddedResources.ReadInt32(206016) And SingletonHolder23.Compare(conn.GetTitle(), "", EmbeddedResources.ReadInt32(206020) <> 0) = EmbeddedResources.ReadInt32(206024) Then
            Return StringTable.GetString(247938)
        Else
            Try
                Return md.DeactivateAccount(conn.GetCaption(), conn.GetTitle())
            Catch ex As Exception
                ' Every exception becomes the same fixed message, so the original cause is lost.
                Return StringTable.GetString(248039)
            End Try
        End If
    End Function

    Function getDLInfo(ByVal Support_Code As String) As System.Array
        ' This default is returned whenever the service call throws.
        getDLInfo = ArrayHolder.Array
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            ' This overload passes a fixed second argument and a value derived from the current
            ' context. The overload below passes the converted PCode and an empty third argument.
            getDLInfo = md.getInfoDL(Support_Code, StringTable.GetString(248082), Marker057.Invoke(SingletonHolder0182.Invoke()))
        Catch ex As Exception
        End Try
    End Function

    Function getDLInfo(ByVal Support_Code As String, ByVal PCode As Integer) As System.Array
        getDLInfo = ArrayHolder.Array
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            getDLInfo = md.getInfoDL(Support_Code, SingletonHolder1073.ToText(PCode), "")
        Catch ex As Exception
        End Try
    End Function

    Function getAllDLInfo(ByVal Support_Code As String) As System.Data.DataTable
        ' If loading fails, the caller gets this default table instead of an exception.
        getAllDLInfo = DataTableHolder.Table
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            getAllDLInfo = md.LoadTable(Support_Code)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Lock and unlock make the same call and differ only in the third argument. Both return the
    ''' default string when the call throws.
    ''' </summary>
    Function lockDL(ByVal Support_Code As String, ByVal PCode As Integer) As String
        lockDL = StringTable.GetString(60016)
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            lockDL = md.LookupValue(Support_Code, SingletonHolder1073.ToText(PCode), EmbeddedResources.ReadInt32(206028))
        Catch ex As Exception
        End Try
    End Function

    Function unlockDL(ByVal Support_Code As String, ByVal PCode As Integer) As String
        unlockDL = StringTable.GetString(60016)
        Dim md As DataQueryService = conn.CreateEntry()
        Try
            unlockDL = md.LookupValue(Support_Code, SingletonHolder1073.ToText(PCode), EmbeddedResources.ReadInt32(206032))
        Catch ex As Exception
        End Try
    End Function
End Class
End Namespace
