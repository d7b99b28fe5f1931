Imports System.IO
Imports System.Xml
Imports Singletons

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor


    Private ReadOnly _apiClient As New ReportGateway()
    Private ReadOnly _isTestMode As Boolean = True
    Private ReadOnly _providerUser As String
    Private ReadOnly _providerPassword As String
    Private _qrUrl As String
    Private _qrAadeUrl As String
    Private _authToken As String = ""
    Private _lastError As String = ""
    Private Shared _loadedAssemblies As Dictionary(Of String, System.Reflection.Assembly) = New Dictionary(Of String, System.Reflection.Assembly)()
#Region "Constructors"

    Private Sub New()
        ' Fixing en-US makes CStr and CDate use the same date text on every machine, so a saved
        ' timestamp parses back on read.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        Dim assemblyName As String = "DocMapping_classes"
        LoadEmbeddedAssembly(assemblyName, assemblyName & ".dll")
    End Sub
    Public Sub New(ByVal providerUser As String, ByVal providerPassword As String, ByVal arbUser As String, ByVal arbPassword As String, ByVal Test_env As Boolean)
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        ListAssemblyNames()
        ' The resolver is registered before the embedded assembly loads, so later references to it
        ' can be answered from the shared cache.
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveCachedAssembly
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveCachedAssembly

        Dim assemblyName As String = "DocMapping_classes"
        LoadEmbeddedAssembly(assemblyName, assemblyName & ".dll")

        Dim queryService As DataQueryService = _apiClient.CreateEntry()
        _isTestMode = Test_env
        _providerUser = providerUser
        _providerPassword = providerPassword
        Dim str_adt, str_Ser_no, str_Date As String
        If _apiClient.GetTempValue() = "" Then


            _authToken = SendRequest(providerUser, providerPassword)
            ' Saved as "timestamp,token". On read, field 0 is the time and field 1 is the token,
            ' so a token containing a comma would come back cut short.
            _apiClient.SetSortKey(CStr(DateTime.Now) & "," & _authToken)
        Else

            Dim last_access As Date = Nothing
            Dim current_time As Date = DateTime.Now
            ' This parse relies on the en-US culture set above. A date written under another
            ' culture may fail here.
            last_access = CDate(CStr(_apiClient.GetTempValue()).Split(","c)(0))
            _authToken = CStr(_apiClient.GetTempValue()).Split(","c)(1)

            If (current_time - last_access).TotalMinutes >= 241 Or (current_time - last_access).TotalMinutes < 239 Then


                _authToken = SendRequest(providerUser, providerPassword)
                _apiClient.SetSortKey(CStr(DateTime.Now) & "," & _authToken)


            End If
        End If

        _apiClient.SetPath(CStr(queryService.ValidateCredentials(arbUser, arbPassword)))
        _apiClient.SetDescription(arbUser)
        _apiClient.SetSource(arbPassword)

        ' A missing registry value under AppName\Connection comes back as "", and each value is
        ' trimmed before decoding.
        str_adt = Trim(GetSetting(ApplicationSettings.AppName.ToString(), "Connection", "var1", ""))
        str_Ser_no = Trim(GetSetting(ApplicationSettings.AppName.ToString(), "Connection", "var2", ""))
        str_Date = Trim(GetSetting(ApplicationSettings.AppName.ToString(), "Connection", "var3", ""))

        _apiClient.SetTarget(queryService.DecodeValue(1, str_adt))
        _apiClient.SetQuery(queryService.DecodeValue(2, str_Ser_no))
        _apiClient.SetFormat(queryService.DecodeValue(3, str_Date))

        ' When IsSuccess is set, the title is True even if Test_env is False.
        If DataQueryService.IsSuccess Then _apiClient.SetTitle(CStr(True)) Else _apiClient.SetTitle(CStr(Test_env))

        ' With the placeholder credentials, the target, query, format and title read from the
        ' settings above are all overwritten with demo values.
        If arbUser = "<ARB_USER>" And arbPassword = "<ARB_PASSWORD>" Then
            _apiClient.SetDescription(arbUser)
            _apiClient.SetSource(arbPassword)
            _apiClient.SetTarget("<DEMO_TARGET>")
            _apiClient.SetQuery(queryService.BuildCredentialToken(arbUser, arbPassword))
            _apiClient.SetFormat(queryService.BuildCredentialToken(arbUser, arbPassword))
            _apiClient.SetTitle(CStr(Test_env))
        End If
    End Sub


    ''' <summary>
    ''' The cache is Shared, so each key loads at most once per process. A second call with the same
    ''' key does nothing.
    ''' </summary>
    Private Shared Sub LoadEmbeddedAssembly(ByVal resourceName As String, ByVal key As String)
        If _loadedAssemblies.ContainsKey(key) Then
        Else
            Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Using resourceLayout As Stream = loadedAssembly.GetManifestResourceStream(resourceName)
                If resourceLayout Is Nothing Then
                    ' A missing manifest resource fails the constructor instead of leaving the
                    ' mapping classes unloaded.
                    Throw New Exception("assembly " & resourceName)
                End If

                Dim buffer As Byte() = New Byte(CInt(resourceLayout.Length - 1)) {}
                Dim intReadByte As Integer = resourceLayout.Read(buffer, 0, buffer.Length)


                Dim load As Reflection.Assembly = Reflection.Assembly.Load(buffer)
                _loadedAssemblies.Add(key, load)
            End Using
        End If
    End Sub
#End Region

    Private Sub ListAssemblyNames()
        Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim layoutNames() As String = loadedAssembly.GetManifestResourceNames()



        For Each filename As String In layoutNames

        Next

    End Sub


    Private Function XmlDocumentToString(ByVal xml As String) As String
        Dim document As New System.Xml.XmlDocument()
        document.LoadXml(xml)
        TrimXmlNodes(document.DocumentElement)

        Dim sb As New System.IO.StringWriter()
        Using writer As New XmlTextWriter(sb)
            ' This writes indented output for display. XmlDocumentToText writes the same document
            ' unindented.
            writer.Formatting = System.Xml.Formatting.Indented

            document.WriteTo(writer)
        End Using

        Return sb.ToString()
    End Function

    Private Function XmlDocumentToText(ByVal xml As String) As Object
        Dim document As New System.Xml.XmlDocument()
        document.LoadXml(xml)
        TrimXmlNodes(document.DocumentElement)

        Dim sb As New System.Text.StringBuilder()
        Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb)
            document.WriteTo(writer)
        End Using

        Return sb.ToString()
    End Function

    Private Sub TrimXmlNodes(ByVal xn As XmlNode)
        If xn.NodeType = XmlNodeType.Text Then
            Dim removedNode As XmlNode = xn.ParentNode.RemoveChild(xn)
        Else
            For i As Integer = xn.ChildNodes.Count - 1 To 0 Step -1
                Dim childNode As XmlNode = xn.ChildNodes(i)
                TrimXmlNodes(childNode)
            Next
        End If
    End Sub



#Region "Proxy myFunctions"
    Private Shared Function ResolveCachedAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        Dim requestedAssembly As String = New System.Reflection.AssemblyName(args.Name).Name & ".dll"

        If _loadedAssemblies.ContainsKey(requestedAssembly) Then
            Return _loadedAssemblies(requestedAssembly)
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
End Namespace
