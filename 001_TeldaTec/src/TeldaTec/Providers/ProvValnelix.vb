' Sets up a provider client. Both constructors force the thread's UI culture and load a library
' stored as a manifest resource into a shared cache. The public constructor also registers an
' AssemblyResolve handler that answers later lookups from that cache. It then fills a
' ReportGateway with a path, credentials, and target, query and format values decoded from
' registry settings, and one special login replaces those values. The remaining helpers reshape
' service payloads: XML is stripped of text nodes and indented, JSON is adjusted and reprinted or
' flattened into a string dictionary, text is Base64-encoded, and codes or search text are mapped
' to amounts or values held in resource tables.
#Region "Imports"
Imports System.Reflection
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Singletons

#End Region

Namespace TeldaTec.Providers

    ''' <summary>
    ''' ProvValnelix API connection class
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class ProvValnelix

        ''' <summary>
        ''' Gateway configured entirely by the public constructor; its path, description, source,
        ''' target, query, format and title are all set there.
        ''' </summary>
        Private ReadOnly _arbClient As New ReportGateway()
        Private ReadOnly _useTestEnvironment As Boolean
        Private ReadOnly _providerUserName As String
        Private ReadOnly _subscriptionKey As String
        Private _qrUrl As String
        Private _qrAadeUrl As String
        ''' <summary>
        ''' Shared by every instance, so an embedded library is loaded at most once per process. It
        ''' is keyed by the name_source passed to LoadEmbeddedAssembly, and ResolveAssembly reads it
        ''' with keys built the same way.
        ''' </summary>
        Private Shared _loadedAssemblies As New Dictionary(Of String, Assembly)

        ''' <summary>
        ''' Parameterless path: reads the test flag from the resource table and loads the embedded
        ''' library, but registers no resolve handler.
        ''' </summary>
        Private Sub New()
            _useTestEnvironment = EmbeddedResources.ReadInt32(213100) <> 0
            '' force the UI language
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))

            Dim dlls = StringTable.GetString(242979)
            LoadEmbeddedAssembly(dlls, StringTable.GetString(243050))
        End Sub

        Public Sub New(providerUser As String, providerPassword As String, arbUser As String, arbKey As String, Test_env As Boolean)
            ' This resource value is only provisional, because Test_env replaces it further down.
            _useTestEnvironment = EmbeddedResources.ReadInt32(213104) <> 0
            '' force the UI language
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))
            ListResourceNames()

            ' Registered before the library is loaded, so any dependency request the runtime
            ' raises for it can be answered from _loadedAssemblies.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
            Dim dlls = StringTable.GetString(242979)
            LoadEmbeddedAssembly(dlls, StringTable.GetString(243050))

            ' The caller's flag is the final word on the test environment, whatever the resource
            ' table said.
            Me._useTestEnvironment = Test_env

            _providerUserName = providerUser
            _subscriptionKey = providerPassword

            Dim queryService As DataQueryService = _arbClient.CreateEntry()

            ' The gateway path is whatever ValidateCredentials returns for the arb credentials, so
            ' the service must be reachable at construction time.
            _arbClient.SetPath(CStr(queryService.ValidateCredentials(arbUser, arbKey)))
            _arbClient.SetDescription(arbUser)
            _arbClient.SetSource(arbKey)
            ' GetValue returns the supplied default when the named value is absent, so a machine
            ' without these settings passes an empty string to DecodeValue.
            Dim targetSetting As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8060), ""))
            Dim querySetting As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8069), ""))
            Dim formatSetting As String = CStr(My.Computer.Registry.GetValue(StringTable.GetString(7959), StringTable.GetString(8078), ""))
            ' Each stored setting is decoded with its own integer from the resource table before
            ' it reaches the gateway.
            _arbClient.SetTarget(queryService.DecodeValue(EmbeddedResources.ReadInt32(213108), targetSetting))
            _arbClient.SetQuery(queryService.DecodeValue(EmbeddedResources.ReadInt32(213112), querySetting))
            _arbClient.SetFormat(queryService.DecodeValue(EmbeddedResources.ReadInt32(213116), formatSetting))
            ' IsSuccess is a shared flag on DataQueryService. When it is set, the title comes from
            ' the resource table; otherwise it echoes Test_env.
            If DataQueryService.IsSuccess Then
                _arbClient.SetTitle(CStr(EmbeddedResources.ReadInt32(213120) <> 0))
            Else
                _arbClient.SetTitle(CStr(Test_env))
            End If

            '' check for the special login
            If arbUser = StringTable.GetString(8087) And arbKey = StringTable.GetString(8116) Then
                _arbClient.SetDescription(arbUser)
                _arbClient.SetSource(arbKey)
                _arbClient.SetTarget(StringTable.GetString(8151))
                _arbClient.SetQuery(queryService.BuildCredentialToken(arbUser, arbKey))
                _arbClient.SetFormat(queryService.BuildCredentialToken(arbUser, arbKey))
                _arbClient.SetTitle(CStr(Test_env))
            End If

        End Sub


        ''' <summary>
        ''' LoadEmbeddedAssembly - loads an assembly from the manifest resources of this assembly
        ''' </summary>
        ''' <param name="name_DLL"></param>
        ''' <param name="name_source"></param>
        ''' <remarks></remarks>
        Private Shared Sub LoadEmbeddedAssembly(name_DLL As String, name_source As String)
            ' A repeated call with the same name_source returns at once, leaving the first loaded
            ' assembly in place.
            If _loadedAssemblies.ContainsKey(name_source) Then Exit Sub
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            Dim stream As System.IO.Stream = asm.GetManifestResourceStream(name_DLL)
            Try
                If stream Is Nothing Then
                    ' A missing resource is reported with the resource name, and the Finally block
                    ' still runs.
                    Throw New InvalidOperationException(String.Format(StringTable.GetString(236923), name_DLL))
                End If

                ' The buffer length is derived from the stream length, adjusted by two
                ' resource-table values.
                Dim bytes(CInt(stream.Length - EmbeddedResources.ReadInt32(208980)) + EmbeddedResources.ReadInt32(208984) - 1) As Byte
                ' A single Read call fills the buffer starting at a resource-table offset; the
                ' returned count is not checked.
                stream.Read(bytes, EmbeddedResources.ReadInt32(208988), bytes.Length)

                Dim LoadedAssembly As Assembly = Assembly.Load(bytes)

                ' Cached only after Assembly.Load succeeds, so a failed load leaves no entry and a
                ' later call tries again.
                _loadedAssemblies.Add(name_source, LoadedAssembly)
            Finally
                If stream IsNot Nothing Then
                    stream.Dispose()
                End If
            End Try
        End Sub


        ''' <summary>
        ''' ListResourceNames - walks the manifest resource names of this assembly
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ListResourceNames()
            Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim allResourceNames() As String = executingAssembly.GetManifestResourceNames()
            For Each name As String In allResourceNames
            Next

        End Sub


        ''' <summary>
        ''' ResolveAssembly - resolves libraries loaded from the resources
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="args"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Assembly
            ' The key is the requested assembly's short name plus a fixed suffix, and it must
            ' match the name_source used when loading for a hit.
            Dim name_Assembly As String = New AssemblyName(args.Name).Name & StringTable.GetString(236974)
            If _loadedAssemblies.ContainsKey(name_Assembly) Then Return _loadedAssemblies(name_Assembly)
            ' Returning Nothing lets the runtime carry on with its normal failure for assemblies
            ' not in the cache.
            Return Nothing
        End Function


        ''' <summary>
        ''' Format XML indented
        ''' </summary>
        ''' <param name="XMLString"></param>
        ''' <remarks></remarks>
        Private Function FormatXml(XMLString As String) As String
            Dim XD As System.Xml.XmlDocument = New XmlDocument
            ' LoadXml throws on malformed input; nothing here catches it.
            XD.LoadXml(XMLString)
            ' All text nodes under the root are removed before writing, so only element structure
            ' and attributes survive into the indented output.
            TrimXmlNodes(XD.DocumentElement)
            Dim sw As New StringWriter
            Dim xw As New XmlTextWriter(sw)
            Try
                xw.Formatting = Formatting.Indented
                XD.WriteTo(xw)
            Finally
                If xw IsNot Nothing Then xw.Dispose()
            End Try
            ' sw is read after xw is disposed; disposing flushes the writer's buffered output into
            ' sw.
            Return sw.ToString

        End Function


        ''' <summary>
        ''' Recursive node cleanup
        ''' </summary>
        ''' <param name="XNode"></param>
        ''' <remarks></remarks>
        Private Sub TrimXmlNodes(XNode As System.Xml.XmlNode)
            If XNode.NodeType = System.Xml.XmlNodeType.Text Then
                ' A text node removes itself from its parent, so the parent's ChildNodes shrinks
                ' while the parent's loop is still running.
                XNode.ParentNode.RemoveChild(XNode)
            Else
                ' Children are visited by index, with start, end and step taken from the resource
                ' table; those indices refer to a collection that self-removing text children
                ' change during the walk.
                Dim XN As Integer = XNode.ChildNodes.Count - EmbeddedResources.ReadInt32(209048)
                For N As Integer = XN To EmbeddedResources.ReadInt32(209056) Step EmbeddedResources.ReadInt32(209052)
                    Dim XC As XmlNode = XNode.ChildNodes.Item(N)
                    TrimXmlNodes(XC)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Format JSON returned from WEB
        ''' </summary>
        ''' <param name="JsonStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FormatJson(JsonStr As String) As String
            ' JObject.Parse accepts only a JSON object at the top level; other input throws to the
            ' caller.
            Dim ParsedObject As Newtonsoft.Json.Linq.JObject = JObject.Parse(JsonStr)
            AdjustJsonValues(ParsedObject)
            ' JObject.ToString prints the adjusted tree with indentation.
            Return ParsedObject.ToString
        End Function


        ''' <summary>
        ''' Look up the amount for a code
        ''' </summary>
        ''' <param name="casetBDf"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function LookupAmount(casetBDf As Integer) As Double
            ' The starting value is a default that is returned unchanged when the code matches
            ' none of the table entries.
            Dim jj As Double = EmbeddedResources.ReadDouble(209124)
            ' The code is compared with ten table entries in order, and the first match picks the
            ' amount.
            If casetBDf = EmbeddedResources.ReadInt32(209132) Then
                jj = EmbeddedResources.ReadDouble(209136)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209144) Then
                jj = EmbeddedResources.ReadDouble(209148)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209156) Then
                jj = EmbeddedResources.ReadDouble(209160)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209168) Then
                jj = EmbeddedResources.ReadDouble(209172)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209180) Then
                jj = EmbeddedResources.ReadDouble(209184)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209192) Then
                jj = EmbeddedResources.ReadDouble(209196)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209204) Then
                jj = EmbeddedResources.ReadDouble(209208)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209216) Then
                jj = EmbeddedResources.ReadDouble(209220)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209228) Then
                jj = EmbeddedResources.ReadDouble(209232)
            ElseIf casetBDf = EmbeddedResources.ReadInt32(209240) Then
                jj = EmbeddedResources.ReadDouble(209244)
            End If
            Return jj
        End Function


        ''' <summary>
        ''' Find the value that belongs to the matching entry of the list
        ''' </summary>
        ''' <param name="searchText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function FindMatchingValue(searchText As String) As String
            Dim result As String = ""
            Dim query As String = StringTable.GetString(140697)
            Dim values As New ArrayList
            values.Clear()
            Dim service As New DataQueryService
            ' The query string is split into a flat list read as key/value positions: a matching
            ' entry's value sits at a fixed offset after it.
            values = CType(service.Explode(query), ArrayList)
            Try
                For index As Integer = EmbeddedResources.ReadInt32(209256) To values.Count - EmbeddedResources.ReadInt32(209252) Step EmbeddedResources.ReadInt32(209264)
                    ' Matching is by substring: the first list entry contained anywhere in
                    ' searchText wins, even if a later entry would match more of it.
                    If searchText.Contains(CStr(values(index))) Then
                        result = CStr(values(index + EmbeddedResources.ReadInt32(209260)))
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            ' With no match, the result is a fixed string from the table rather than an empty one.
            If result = "" Then result = StringTable.GetString(254396)
            Return result
        End Function


        ''' <summary>
        ''' Encode the text as Base64
        ''' </summary>
        ''' <param name="XMLString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ComputeHash(XMLString As String) As String
            Dim result As String = ""
            Dim bytes As Byte() = Nothing
            ' Despite the name, no digest is computed: the UTF-8 bytes are simply Base64-encoded,
            ' so the result can be decoded back to the input.
            bytes = Encoding.UTF8.GetBytes(XMLString)
            result = Convert.ToBase64String(bytes)
            Return result
        End Function


        ''' <summary>
        ''' Parse JSON into a flat dictionary
        ''' </summary>
        ''' <param name="JsonStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ParseJsonToDictionary(JsonStr As String) As Dictionary(Of String, String)
            Dim ParsedObject As Newtonsoft.Json.Linq.JObject = JObject.Parse(JsonStr)
            Dim values As New Dictionary(Of String, String)
            ' FlattenJson receives String.Empty as the starting key prefix and fills the values
            ' dictionary in place.
            FlattenJson(ParsedObject, String.Empty, values)
            Return values
        End Function

    End Class

End Namespace
