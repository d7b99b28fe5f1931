' Checks invoice classifications through a session held in the private _session gateway, and keeps
' that gateway's state between calls. The constructor validates the user and key and stores the
' result as the session path. It then fills the description, source, target, query and format
' fields from five application settings, each decoded by the query service, and overrides them
' when both arguments match fixed strings. checkClassification reads the session state back,
' returns early on several checks, and only then calls TryFetchPage.
Imports System.Web
Imports System.Text
Imports System.Threading
Imports System.Globalization
Imports System.Web.Script.Serialization
Imports Singletons
Namespace TeldaTec.MyDataUtilities
Partial Public Class myDATATools
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Private _session As ReportGateway = New ReportGateway

    Public Sub New(ByVal DalnonoUser As [String], ByVal DalnonoKey As String)
        ' This sets the culture on the current thread only, and it stays set after the constructor
        ' returns. Any later culture-sensitive formatting or parsing on that thread is affected.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("el-GR")
        Dim queryService = _session.CreateEntry()
        ' The path is the result of ValidateCredentials passed through SingletonHolder118.
        ' checkClassification tests this value first.
        _session.SetPath(SingletonHolder118.Invoke(queryService.ValidateCredentials(DalnonoUser, DalnonoKey)))
        _session.SetDescription(DalnonoUser)
        _session.SetSource(DalnonoKey)
        ' All five settings are read from the same section string (7959) with different keys, and
        ' each call passes an empty string as its last argument.
        Dim descriptionSetting = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
        Dim sourceSetting = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
        Dim targetSetting = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim querySetting = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim formatSetting = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8078), ""))
        ' Each setting is decoded with its own integer, read from EmbeddedResources at offsets
        ' that rise in steps of four (29516 through 29532). These lines overwrite the description
        ' and source set just above.
        _session.SetDescription(queryService.DecodeValue(EmbeddedResources.ReadInt32(29516), descriptionSetting))
        _session.SetSource(queryService.DecodeValue(EmbeddedResources.ReadInt32(29520), sourceSetting))
        _session.SetTarget(queryService.DecodeValue(EmbeddedResources.ReadInt32(29524), targetSetting))
        _session.SetQuery(queryService.DecodeValue(EmbeddedResources.ReadInt32(29528), querySetting))
        _session.SetFormat(queryService.DecodeValue(EmbeddedResources.ReadInt32(29532), formatSetting))

        ' Each Compare result is tested against its own resource value, and both tests must hold.
        ' Because And is used rather than AndAlso, both comparisons are always evaluated.
        If SingletonHolder23.Compare(DalnonoUser, StringTable.GetString(8087), EmbeddedResources.ReadInt32(29536) <> 0) = EmbeddedResources.ReadInt32(29540) And SingletonHolder23.Compare(DalnonoKey, StringTable.GetString(8116), EmbeddedResources.ReadInt32(29544) <> 0) = EmbeddedResources.ReadInt32(29548) Then
            _session.SetDescription(DalnonoUser)

            _session.SetSource(DalnonoKey)

            _session.SetTarget(StringTable.GetString(8151))

            ' Query and format both get the same token, built from the raw user and key.
            _session.SetQuery(queryService.BuildCredentialToken(DalnonoUser, DalnonoKey))

            _session.SetFormat(queryService.BuildCredentialToken(DalnonoUser, DalnonoKey))

        End If
    End Sub


    ''' <summary>
    ''' The early returns and the final result are all fixed values read from EmbeddedResources,
    ''' except for the value TryFetchPage returns.
    ''' </summary>
    Public Function checkClassification(ByVal InvoiceType As [String], ByVal classificationCategory As [String], ByVal classificationType As [String], ByVal checkType As Integer) As Boolean

        ' The culture is set again because this call may run on a thread the constructor never
        ' touched.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("el-GR")
        Dim queryService = _session.CreateEntry()
        Dim Client = _session.CreateBuilder()
        Dim pathValue As Object = _session.GetPathValue()

        If SingletonHolder0602.Invoke(pathValue, StringTable.GetString(941), EmbeddedResources.ReadInt32(24192) <> 0) Then
            Return EmbeddedResources.ReadInt32(24196) <> 0
        End If

        ' ProcessedFlag is read through the type name, so one value short-circuits this check for
        ' every instance.
        If DataQueryService.ProcessedFlag Then Return EmbeddedResources.ReadInt32(24200) <> 0
        Dim authorized As Boolean = queryService.Verify(_session.GetCaption(), _session.GetTitle())


        Dim periodFrom As DateTime
        Dim periodEnds As DateTime

        ' When the header value matches an empty string, the target is filled from a value derived
        ' from SingletonHolder0833 and a double resource before the header is parsed below.
        If SingletonHolder0602.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(24204) <> 0) Then
            _session.SetTarget(SingletonHolder128.Invoke(SingletonHolder029.Invoke(SingletonHolder0833.Invoke(), EmbeddedResources.ReadDouble(24208))))
        End If

        periodFrom = SingletonHolder141.Invoke(_session.GetHeaderValue())
        periodEnds = SingletonHolder131.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(8279)))
        If SingletonHolder0612.Invoke(SingletonHolder086.Invoke(SingletonHolder23.Compare(_session.GetCaption(), "", EmbeddedResources.ReadInt32(24216) <> 0) = EmbeddedResources.ReadInt32(24220) Or SingletonHolder23.Compare(_session.GetTitle(), "", EmbeddedResources.ReadInt32(24224) <> 0) = EmbeddedResources.ReadInt32(24228), SingletonHolder0202.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(24232) <> 0))) Then
            Return EmbeddedResources.ReadInt32(24236) <> 0
        End If

        ' Both sides are built the same way, one from periodFrom and one from SingletonHolder0833,
        ' with the same format and the same find string. If(...,1,0) turns the ordering test into
        ' 0 or 1 before it is compared with the resource value.
        If If(SingletonHolder23.Compare(SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(periodFrom, StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(24240), EmbeddedResources.ReadInt32(24244), CType(EmbeddedResources.ReadInt32(24248), CompareMethod)), SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(24252), EmbeddedResources.ReadInt32(24256), CType(EmbeddedResources.ReadInt32(24260), CompareMethod)), EmbeddedResources.ReadInt32(24264) <> 0) > EmbeddedResources.ReadInt32(24268), 1, 0) = EmbeddedResources.ReadInt32(24272) Then
            Return EmbeddedResources.ReadInt32(24276) <> 0
        End If

        ' Any exception thrown by TryFetchPage is caught here, and a fixed resource value is
        ' returned instead.
        Try
            If checkType = EmbeddedResources.ReadInt32(24280) Then
                ' The arguments go in as type, then classificationType, then
                ' classificationCategory, which is not the order of this method's parameters. The
                ' two branches differ only in their fifth string.
                Return Client.TryFetchPage(InvoiceType, classificationType, classificationCategory, "", StringTable.GetString(142558), EmbeddedResources.ReadInt32(24284) <> 0)
            ElseIf checkType = EmbeddedResources.ReadInt32(24288) Then
                Return Client.TryFetchPage(InvoiceType, classificationType, classificationCategory, "", StringTable.GetString(142569), EmbeddedResources.ReadInt32(24292) <> 0)
            Else
                ' Any other checkType returns without fetching.
                Return EmbeddedResources.ReadInt32(24296) <> 0
            End If
        Catch ex As Exception
            Return EmbeddedResources.ReadInt32(24300) <> 0
        End Try


    End Function

End Class
End Namespace
