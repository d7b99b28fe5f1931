' Wraps a reporting service client: the public constructor loads a library from the assembly's
' embedded resources, validates the user's credentials and fills a ReportGateway with path,
' target, query, format and title values, partly from application settings. The three public
' request methods CheckRequestId, CreateInvoicePayload and CreateInvoiceDataPayload share one
' gate: they read the gateway path and shared DataQueryService state and either return a one-entry
' status dictionary or pass the call on to the query or posting method. Private helpers reformat
' XML and JSON, flatten JSON into key/value pairs, merge matching invoice lines, read VAT totals
' from response XML and build JSON sections for extra properties and details. The ReportHeader,
' ExtraProperty and Credentials structures carry caller data, and two factory methods return
' instances whose string fields are set to empty strings.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports TeldaTec.MyDataApi
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Singletons
Partial Friend Class MyDataClient
    ''' <summary>
    ''' Receives the values the constructor sets (path, description, source, target, query, format,
    ''' title); the request methods read the path back through GetPathValue, and the invoice post
    ''' reads the caption and title.
    ''' </summary>
    Private ReadOnly _reportGateway As New ReportGateway
    ''' <summary>
    ''' Starts from a configured flag; the public constructor replaces it with isTest, so only the
    ''' private constructor keeps the configured value.
    ''' </summary>
    Private ReadOnly _useTestEnvironment As Boolean = EmbeddedResources.ReadInt32(214324) <> 0
    Private ReadOnly _userId As String
    Private ReadOnly _subscriptionKey As String
    ''' <summary>
    ''' SerializeInvoice resets this to an empty string, and GetLastResponse returns it unchanged.
    ''' </summary>
    Private _lastResponse As String
    ''' <summary>
    ''' Shared across all instances and keyed by the assemblyName given to LoadEmbeddedAssembly.
    ''' ResolveEmbeddedAssembly only looks entries up, so a key must equal the requested simple name
    ''' plus the suffix that the resolver appends.
    ''' </summary>
    Private Shared _loadedAssemblies As New Dictionary(Of String, Reflection.Assembly)

    ''' <summary>
    ''' Sets the thread culture and loads the embedded library, but registers no resolve handler and
    ''' leaves the gateway untouched.
    ''' </summary>
    Private Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(StringTable.GetString(7948))
        Dim resourceName As String = StringTable.GetString(242979)
        LoadEmbeddedAssembly(resourceName, StringTable.GetString(243050))
    End Sub

    ''' <summary>
    ''' Order matters here. The culture is set first, so later text handling on this thread uses it.
    ''' The resolve handler is hooked before the library loads. The gateway path comes from
    ''' validating userName and password before any setting is applied.
    ''' </summary>
    Public Sub New(userId As String, subscriptionKey As String, userName As String, password As String, isTest As Boolean)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(StringTable.GetString(7948))
        ListEmbeddedResources()
        ' The runtime raises AssemblyResolve when normal probing fails, and this handler then
        ' answers only from the shared cache.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf ResolveEmbeddedAssembly)
        Dim resourceName As String = StringTable.GetString(242979)
        LoadEmbeddedAssembly(resourceName, StringTable.GetString(243050))
        _useTestEnvironment = isTest
        _userId = userId
        _subscriptionKey = subscriptionKey
        ' The same service instance validates the credentials here and decodes the three settings
        ' below.
        Dim service As DataQueryService = _reportGateway.CreateEntry()
        ' The validation result, passed through SingletonHolder118, becomes the gateway path that
        ' the request methods later test through GetPathValue.
        _reportGateway.SetPath(SingletonHolder118.Invoke(service.ValidateCredentials(userName, password)))
        _reportGateway.SetDescription(userName)
        _reportGateway.SetSource(password)
        ' Each of the three settings is read under the same settings section, with an empty string
        ' as the last argument. Each is then passed to DecodeValue with its own configured integer
        ' to replace the target, the query and the format in turn.
        Dim targetSetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim querySetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim formatSetting As String = SingletonHolder0122.Invoke(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8078), ""))
        _reportGateway.SetTarget(service.DecodeValue(EmbeddedResources.ReadInt32(214332), targetSetting))
        _reportGateway.SetQuery(service.DecodeValue(EmbeddedResources.ReadInt32(214336), querySetting))
        _reportGateway.SetFormat(service.DecodeValue(EmbeddedResources.ReadInt32(214340), formatSetting))
        ' DataQueryService.IsSuccess is read after the DecodeValue calls. On success the title is
        ' a configured flag as text; otherwise it is isTest as text. CStr of a Boolean gives
        ' "True" or "False".
        If DataQueryService.IsSuccess Then
            _reportGateway.SetTitle(CStr(EmbeddedResources.ReadInt32(214344) <> 0))
        Else
            _reportGateway.SetTitle(CStr(isTest))
        End If
        ' Both comparisons must return the configured result, and And evaluates both even when the
        ' first fails. When userName and password match the two configured strings, every gateway
        ' value set above is overwritten: the target becomes a fixed string, and the query and the
        ' format both get the token built from the same credentials.
        If SingletonHolder23.Compare(userName, StringTable.GetString(8087), EmbeddedResources.ReadInt32(214348) <> 0) = EmbeddedResources.ReadInt32(214352) And
            SingletonHolder23.Compare(password, StringTable.GetString(8116), EmbeddedResources.ReadInt32(214356) <> 0) = EmbeddedResources.ReadInt32(214360) Then
            _reportGateway.SetDescription(userName)
            _reportGateway.SetSource(password)
            _reportGateway.SetTarget(StringTable.GetString(8151))
            _reportGateway.SetQuery(service.BuildCredentialToken(userName, password))
            _reportGateway.SetFormat(service.BuildCredentialToken(userName, password))
            ' In this branch the title ignores IsSuccess and follows isTest.
            _reportGateway.SetTitle(CStr(isTest))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when assemblyName is already cached, so the library loads once per process
    ''' however many instances are built. Otherwise the whole resource is read into memory and
    ''' loaded from bytes, so the loaded assembly has no file location.
    ''' </summary>
    Private Shared Sub LoadEmbeddedAssembly(resourceName As String, assemblyName As String)
        If _loadedAssemblies.ContainsKey(assemblyName) Then
        Else
            Dim executingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Using resourceStream As IO.Stream = executingAssembly.GetManifestResourceStream(resourceName)
                ' Throws with the resource name in the message when the resource stream is
                ' Nothing. Nothing is added to the cache in that case.
                If resourceStream Is Nothing Then Throw New Exception(String.Format(StringTable.GetString(236923), resourceName))
                ' The buffer length is the stream length adjusted by two configured values, and
                ' the read below starts at a configured offset into the buffer.
                Dim buffer As Byte() = New Byte((CInt(resourceStream.Length - EmbeddedResources.ReadInt32(213140)) + EmbeddedResources.ReadInt32(213144)) - 1) {}
                resourceStream.Read(buffer, EmbeddedResources.ReadInt32(213148), buffer.Length)
                Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.Load(buffer)
                ' The entry is added only after Assembly.Load returns, so an image that fails to
                ' load throws and leaves the cache unchanged.
                _loadedAssemblies.Add(assemblyName, loadedAssembly)
            End Using
        End If
    End Sub

    Private Sub ListEmbeddedResources()
        Dim executingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = executingAssembly.GetManifestResourceNames()
        For Each name As String In resourceNames
        Next
    End Sub

    ''' <summary>
    ''' Never loads anything on demand. An assembly not already in _loadedAssemblies resolves to
    ''' Nothing instead.
    ''' </summary>
    Private Shared Function ResolveEmbeddedAssembly(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        ' Builds the cache key from the simple name in the request, which drops version, culture
        ' and key token, followed by a configured suffix.
        Dim assemblyName As String = (New Reflection.AssemblyName(args.Name)).Name & StringTable.GetString(236974)
        If _loadedAssemblies.ContainsKey(assemblyName) Then
            Return _loadedAssemblies(assemblyName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses the text, removes nodes of one configured type throughout the tree and writes the
    ''' rest with a configured Formatting. Malformed input throws from LoadXml before any writer
    ''' exists.
    ''' </summary>
    Private Function FormatXml(xml As String) As String
        Dim xmlNode As New XmlDocument
        xmlNode.LoadXml(xml)
        CleanNode(xmlNode.DocumentElement)
        Dim sw As New StringWriter
        Dim xw As New XmlTextWriter(sw)
        Try
            xw.Formatting = CType(EmbeddedResources.ReadInt32(213160), Xml.Formatting)
            xmlNode.WriteTo(xw)
        Finally
            If xw IsNot Nothing Then
                xw.Close()
            End If
        End Try
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Recursive. A node of the configured node type is handed with its parent to
    ''' RemoveChild. Any other node has its children visited.
    ''' </summary>
    Private Sub CleanNode(xmlNode As XmlNode)
        If xmlNode.NodeType = EmbeddedResources.ReadInt32(213164) Then
            xmlNode.ParentNode.RemoveChild(xmlNode)
        Else
            ' The loop starts from an index computed from the child count. When the step runs
            ' downward, a child removed inside the recursive call does not shift the indexes still
            ' to be visited. For example, with three children visited as 2, 1, 0, removing child 2
            ' leaves children 1 and 0 in place.
            Dim lastIndex As Integer = xmlNode.ChildNodes.Count - EmbeddedResources.ReadInt32(213168)
            For i As Integer = lastIndex To EmbeddedResources.ReadInt32(213176) Step EmbeddedResources.ReadInt32(213172)
                Dim childNode As XmlNode = xmlNode.ChildNodes(i)
                CleanNode(childNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parses the text as a JSON object, so other JSON kinds throw. It hands the parsed tree to
    ''' JsonTools.AdjustJsonValues and then serializes that same object; JObject.ToString writes
    ''' indented text.
    ''' </summary>
    Private Function FormatJson(json As String) As String
        Dim jsonObject As JObject = JObject.Parse(json)
        TeldaTec.JsonTools.AdjustJsonValues(jsonObject)
        Return jsonObject.ToString()
    End Function

    ''' <summary>
    ''' Flattening starts with an empty key prefix and fills jsonAsDict through
    ''' JsonTools.FlattenJson. The caller gets whatever keys that routine writes.
    ''' </summary>
    Private Function FlattenJson(json As String) As Dictionary(Of String, String)
        Dim jsonObject As JObject = JObject.Parse(json)
        Dim jsonAsDict As New Dictionary(Of String, String)
        TeldaTec.JsonTools.FlattenJson(jsonObject, String.Empty, jsonAsDict)
        Return jsonAsDict
    End Function

    ''' <summary>
    ''' Builds a new line list in input order: each incoming line is either folded into a matching
    ''' earlier entry or appended. The invoice passed in has its lines member replaced by that list
    ''' and is then returned.
    ''' </summary>
    Private Function MergeInvoiceLines(invoice As SendInvoices.invoice) As SendInvoices.invoice
        Dim lines As New List(Of SendInvoices.invoiceLine)
        lines.Clear()
        For Each line As SendInvoices.invoiceLine In invoice.lines
            ' Starts at a configured default and switches when an earlier entry absorbs this line;
            ' only lines still marked new are appended below.
            Dim isNewLine As Boolean = EmbeddedResources.ReadInt32(213256) <> 0
            Dim lastIndex As Integer = lines.Count - EmbeddedResources.ReadInt32(213260)
            For i As Integer = EmbeddedResources.ReadInt32(213264) To lastIndex Step EmbeddedResources.ReadInt32(213428)
                Dim mergedLine As SendInvoices.invoiceLine = lines(i)
                ' And evaluates every operand, so all members are compared even after one differs.
                ' Most members of line are compared with the earlier entry. The deductions, fees,
                ' other taxes, stamp duty and withheld amounts of line, and their percent
                ' categories, are tested against configured values instead, so only lines that
                ' meet those values can merge.
                If line.RecType = lines(i).RecType And
                    String.Compare(line.classification.Category, lines(i).classification.Category, EmbeddedResources.ReadInt32(213268) <> 0) = EmbeddedResources.ReadInt32(213272) And
                    String.Compare(line.classification.vatCategory, lines(i).classification.vatCategory, EmbeddedResources.ReadInt32(213276) <> 0) = EmbeddedResources.ReadInt32(213280) And
                    String.Compare(line.classification.Type, lines(i).classification.Type, EmbeddedResources.ReadInt32(213284) <> 0) = EmbeddedResources.ReadInt32(213288) And
                    line.deductionsAmount = EmbeddedResources.ReadDouble(213292) And
                    String.Compare(line.dienergia.shipID, lines(i).dienergia.shipID, EmbeddedResources.ReadInt32(213300) <> 0) = EmbeddedResources.ReadInt32(213304) And
                    line.discountOption = lines(i).discountOption And
                    line.feesAmount = EmbeddedResources.ReadDouble(213308) And
                    (line.feesPercentCategory > EmbeddedResources.ReadInt32(213316)) = (EmbeddedResources.ReadInt32(213320) <> 0) And
                    line.invoiceDetailType = lines(i).invoiceDetailType And
                    String.Compare(line.itemCode, lines(i).itemCode, EmbeddedResources.ReadInt32(213324) <> 0) = EmbeddedResources.ReadInt32(213328) And
                    String.Compare(line.itemDescr, lines(i).itemDescr, EmbeddedResources.ReadInt32(213332) <> 0) = EmbeddedResources.ReadInt32(213336) And
                    String.Compare(line.lineComments, lines(i).lineComments, EmbeddedResources.ReadInt32(213340) <> 0) = EmbeddedResources.ReadInt32(213344) And
                    line.measurementUnit = lines(i).measurementUnit And
                    String.Compare(line.otherMeasurementTitle, lines(i).otherMeasurementTitle, EmbeddedResources.ReadInt32(213348) <> 0) = EmbeddedResources.ReadInt32(213352) And
                    line.otherQuantity = lines(i).otherQuantity And
                    line.otherTaxesAmount = EmbeddedResources.ReadDouble(213356) And
                    (line.otherTaxesPercentCategory > EmbeddedResources.ReadInt32(213364)) = (EmbeddedResources.ReadInt32(213368) <> 0) And
                    line.stampDutyAmount = EmbeddedResources.ReadDouble(213372) And
                    (line.stampDutyPercentCategory > EmbeddedResources.ReadInt32(213380)) = (EmbeddedResources.ReadInt32(213384) <> 0) And
                    String.Compare(line.taricNo, lines(i).taricNo, EmbeddedResources.ReadInt32(213388) <> 0) = EmbeddedResources.ReadInt32(213392) And
                    line.vatExemptionCategory = lines(i).vatExemptionCategory And
                    line.withheldAmount = EmbeddedResources.ReadDouble(213396) And
                    (line.withheldPercentCategory > EmbeddedResources.ReadInt32(213404)) = (EmbeddedResources.ReadInt32(213408) <> 0) And
                    line.VatCategory = lines(i).VatCategory Then
                    ' Quantity, VatAmount and netValue are summed and passed through
                    ' Math.Round with a configured integer. For example, lines with
                    ' quantity 2 and 3 and net 10.00 and 15.00 become one line with quantity 5 and
                    ' net 25.00 before that call.
                    mergedLine.Quantity = Math.Round(lines(i).Quantity + line.Quantity, EmbeddedResources.ReadInt32(213412))
                    mergedLine.VatAmount = Math.Round(lines(i).VatAmount + line.VatAmount, EmbeddedResources.ReadInt32(213416))
                    mergedLine.netValue = Math.Round(lines(i).netValue + line.netValue, EmbeddedResources.ReadInt32(213420))
                    ' Writing the entry back keeps the summed values when invoiceLine is a
                    ' structure, because lines(i) then returns a copy.
                    lines(i) = mergedLine
                    isNewLine = EmbeddedResources.ReadInt32(213424) <> 0
                End If
            Next
            ' The loop over earlier entries keeps running after a merge, so an incoming line adds
            ' its amounts to each earlier entry it matches.
            If isNewLine = (EmbeddedResources.ReadInt32(213432) <> 0) Then lines.Add(line)
        Next
        invoice.lines = lines
        Return invoice
    End Function

    ''' <summary>
    ''' Sets the thread culture before reading any number and leaves it set after returning. The XML
    ''' is parsed as an XDocument, then loaded into an XmlDocument through a reader so that XPath
    ''' with a namespace manager can be used.
    ''' </summary>
    Private Function ParseVatTotals(xml As String) As Dictionary(Of String, Double)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(StringTable.GetString(7948))
        Dim base_dict As Dictionary(Of String, Double) = Nothing
        Dim _basic_vat_dict As New Dictionary(Of String, Double)
        _basic_vat_dict.Clear()
        Dim doc As System.Xml.Linq.XDocument = XDocument.Parse(xml)
        Dim xmlReader As XmlReader = doc.CreateReader()
        Dim xmlNode As New XmlDocument
        xmlNode.Load(xmlReader)
        Dim nsmgr As New XmlNamespaceManager(xmlNode.NameTable)
        ' Registers three prefixes that the XPath queries below use; a query with an unregistered
        ' prefix throws.
        nsmgr.AddNamespace(StringTable.GetString(8611), StringTable.GetString(8614))
        nsmgr.AddNamespace(StringTable.GetString(8691), StringTable.GetString(8694))
        nsmgr.AddNamespace(StringTable.GetString(8797), StringTable.GetString(8800))
        Dim xmlNodeList As XmlNodeList = xmlNode.DocumentElement.SelectNodes(StringTable.GetString(248211), nsmgr)
        For Each xmlNode2 As XmlNode In xmlNodeList
            ' Each amount comes from one child selected relative to the matched node;
            ' ParseNodeValue receives Nothing when that child is missing.
            Dim netValue As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18618), nsmgr))
            Dim vatAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18448), nsmgr))
            Dim stampDuty As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18526), nsmgr))
            Dim otherTaxesAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18491), nsmgr))
            Dim deductionsAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18571), nsmgr))
            Dim withheldAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18665), nsmgr))
            Dim feesAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18384), nsmgr))
            Dim totalAmount As Double = ParseNodeValue(xmlNode2.SelectSingleNode(StringTable.GetString(18415), nsmgr))
            ' Every matching node writes the same eight keys into one dictionary. Values are
            ' rounded through Math.Round but are not summed across nodes here.
            _basic_vat_dict(StringTable.GetString(248114)) = Math.Round(netValue, EmbeddedResources.ReadInt32(213468))
            _basic_vat_dict(StringTable.GetString(248133)) = Math.Round(vatAmount, EmbeddedResources.ReadInt32(213472))
            _basic_vat_dict(StringTable.GetString(248160)) = Math.Round(stampDuty, EmbeddedResources.ReadInt32(213476))
            _basic_vat_dict(StringTable.GetString(248179)) = Math.Round(otherTaxesAmount, EmbeddedResources.ReadInt32(213480))
            _basic_vat_dict(StringTable.GetString(248188)) = Math.Round(deductionsAmount, EmbeddedResources.ReadInt32(213484))
            _basic_vat_dict(StringTable.GetString(158072)) = Math.Round(withheldAmount, EmbeddedResources.ReadInt32(213488))
            _basic_vat_dict(StringTable.GetString(66653)) = Math.Round(feesAmount, EmbeddedResources.ReadInt32(213492))
            _basic_vat_dict(StringTable.GetString(19602)) = Math.Round(totalAmount, EmbeddedResources.ReadInt32(213496))
            ' base_dict is set to the same dictionary on each pass, so the returned values are
            ' those of the last matching node.
            base_dict = _basic_vat_dict
        Next
        ' With no matching nodes this returns Nothing, not the dictionary
        ' built above.
        Return base_dict
    End Function

    ''' <summary>
    ''' Starting from Nothing gives a structure whose fields are all Nothing. Eleven string fields
    ''' are then set to empty strings, while Title, Notes and Footer stay Nothing. Items gets a new
    ''' empty list, so callers can add to it at once.
    ''' </summary>
    Public Function CreateEmptyReportHeader() As MyDataClient.ReportHeader
        Dim header As MyDataClient.ReportHeader = Nothing
        header.IssuerVat = ""
        header.IssuerName = ""
        header.IssuerCountry = ""
        header.IssuerAddress = ""
        header.CounterpartVat = ""
        header.CounterpartName = ""
        header.Status = ""
        header.Reason = ""
        header.Reference = ""
        header.Locale = ""
        header.Version = ""
        Dim items As New List(Of MyDataClient.ExtraProperty)
        items.Clear()
        header.Items = items
        Return header
    End Function

    ''' <summary>
    ''' All seven string fields are set to empty strings, so the result has no Nothing members.
    ''' </summary>
    Public Function CreateEmptyExtraProperty() As MyDataClient.ExtraProperty
        Dim extra As MyDataClient.ExtraProperty
        extra.Name = ""
        extra.Value = ""
        extra.Unit = ""
        extra.Description = ""
        extra.Code = ""
        extra.ReferenceCode = ""
        extra.Category = ""
        Return extra
    End Function

    ''' <summary>
    ''' Carries a user name and password for CreateInvoicePayload; as that method's optional
    ''' argument, its default has both fields Nothing.
    ''' </summary>
    Public Structure Credentials
        Public UserName As String
        Public Password As String
    End Structure

    ''' <summary>
    ''' Copying this structure copies the Items reference, so the copies share one list.
    ''' </summary>
    Public Structure ReportHeader
        Public IssuerVat As String
        Public IssuerName As String
        Public IssuerCountry As String
        Public IssuerAddress As String
        Public CounterpartVat As String
        Public CounterpartName As String
        Public Status As String
        Public Reason As String
        Public Reference As String
        Public Locale As String
        Public Version As String
        Public Title As String
        Public Notes As String
        Public Footer As String
        Public Items As List(Of MyDataClient.ExtraProperty)
    End Structure

    Public Structure ExtraProperty
        Public Name As String
        Public Value As String
        Public Unit As String
        Public Description As String
        Public Code As String
        Public Category As String
        Public ReferenceCode As String
    End Structure

    ''' <summary>
    ''' Produces one JSON object per item in list order, each holding the seven ExtraProperty fields
    ''' under configured key names and in configured slots, then wraps the array in one named
    ''' property. An items argument of Nothing throws on Count.
    ''' </summary>
    Private Function BuildExtraPropertiesJson(items As List(Of MyDataClient.ExtraProperty)) As JProperty
        Dim SendInvoices_paymentMethods_array As New JArray
        SendInvoices_paymentMethods_array.Clear()
        Dim jproperty1 As JProperty
        Dim lastIndex As Integer = items.Count - EmbeddedResources.ReadInt32(213608)
        For i As Integer = EmbeddedResources.ReadInt32(213612) To lastIndex Step EmbeddedResources.ReadInt32(213648)
            Dim values As Object() = New Object(EmbeddedResources.ReadInt32(213616) - 1) {}
            values(EmbeddedResources.ReadInt32(213620)) = New JProperty(StringTable.GetString(262441), items(i).Name)
            values(EmbeddedResources.ReadInt32(213624)) = New JProperty(StringTable.GetString(262458), items(i).Value)
            values(EmbeddedResources.ReadInt32(213628)) = New JProperty(StringTable.GetString(64998), items(i).Unit)
            values(EmbeddedResources.ReadInt32(213632)) = New JProperty(StringTable.GetString(65024), items(i).Description)
            values(EmbeddedResources.ReadInt32(213636)) = New JProperty(StringTable.GetString(262481), items(i).Code)
            values(EmbeddedResources.ReadInt32(213640)) = New JProperty(StringTable.GetString(68314), items(i).ReferenceCode)
            values(EmbeddedResources.ReadInt32(213644)) = New JProperty(StringTable.GetString(65086), items(i).Category)
            SendInvoices_paymentMethods_array.Add(New JObject(values))
        Next
        jproperty1 = New JProperty(StringTable.GetString(262486), SendInvoices_paymentMethods_array)
        Return jproperty1
    End Function

    ''' <summary>
    ''' Builds one named object from primerData.extraDetails, the issuer and counterpart VAT numbers
    ''' of invoice, two configured flags, the current time in a configured pattern and several
    ''' fields fixed to empty strings. issuerName is written under two different keys.
    ''' </summary>
    Private Function BuildExtraDetailsJson(invoice As SendInvoices.invoice, primerData As SendInvoices.primerData, credentials As MyDataClient.Credentials) As JProperty
        Dim propertyName As String = StringTable.GetString(262715)
        Dim values As Object() = New Object(EmbeddedResources.ReadInt32(213652) - 1) {}
        values(EmbeddedResources.ReadInt32(213656)) = New JProperty(StringTable.GetString(262726), EmbeddedResources.ReadInt32(213660) <> 0)
        values(EmbeddedResources.ReadInt32(213664)) = New JProperty(StringTable.GetString(262763), primerData.extraDetails.invoiceNotes)
        ' Now is local time, so this value follows the machine's clock and time zone.
        values(EmbeddedResources.ReadInt32(213668)) = New JProperty(StringTable.GetString(262774), Format(Now, StringTable.GetString(262783)))
        values(EmbeddedResources.ReadInt32(213672)) = New JProperty(StringTable.GetString(64694), primerData.extraDetails.counterpartAddress)
        values(EmbeddedResources.ReadInt32(213676)) = New JProperty(StringTable.GetString(262794), primerData.extraDetails.counterpartEmail)
        values(EmbeddedResources.ReadInt32(213680)) = New JProperty(StringTable.GetString(262805), EmbeddedResources.ReadInt32(213684) <> 0)
        values(EmbeddedResources.ReadInt32(213688)) = New JProperty(StringTable.GetString(262481), primerData.extraDetails.counterpartPostalCode)
        values(EmbeddedResources.ReadInt32(213692)) = New JProperty(StringTable.GetString(65086), primerData.extraDetails.issuerCity)
        values(EmbeddedResources.ReadInt32(213696)) = New JProperty(StringTable.GetString(262824), primerData.extraDetails.issuerName)
        values(EmbeddedResources.ReadInt32(213700)) = New JProperty(StringTable.GetString(262843), primerData.extraDetails.issuerName)
        values(EmbeddedResources.ReadInt32(213704)) = New JProperty(StringTable.GetString(262876), primerData.extraDetails.issuerEmail)
        values(EmbeddedResources.ReadInt32(213708)) = New JProperty(StringTable.GetString(262897), primerData.extraDetails.issuerGemh)
        values(EmbeddedResources.ReadInt32(213712)) = New JProperty(StringTable.GetString(262916), invoice.issuer.vatNumber)
        values(EmbeddedResources.ReadInt32(213716)) = New JProperty(StringTable.GetString(262933), "")
        values(EmbeddedResources.ReadInt32(213720)) = New JProperty(StringTable.GetString(262972), "")
        values(EmbeddedResources.ReadInt32(213724)) = New JProperty(StringTable.GetString(263017), primerData.extraDetails.counterpartCode)
        values(EmbeddedResources.ReadInt32(213728)) = New JProperty(StringTable.GetString(263042), primerData.extraDetails.counterpartName)
        values(EmbeddedResources.ReadInt32(213732)) = New JProperty(StringTable.GetString(263067), primerData.extraDetails.counterpartJob)
        values(EmbeddedResources.ReadInt32(213736)) = New JProperty(StringTable.GetString(263100), invoice.counterpart.vatNumber)
        values(EmbeddedResources.ReadInt32(213740)) = New JProperty(StringTable.GetString(263123), "")
        values(EmbeddedResources.ReadInt32(213744)) = New JProperty(StringTable.GetString(263148), "")
        values(EmbeddedResources.ReadInt32(213748)) = New JProperty(StringTable.GetString(263179), "")
        values(EmbeddedResources.ReadInt32(213752)) = New JProperty(StringTable.GetString(263204), "")
        values(EmbeddedResources.ReadInt32(213756)) = New JProperty(StringTable.GetString(263235), "")
        values(EmbeddedResources.ReadInt32(213760)) = New JProperty(StringTable.GetString(263270), "")
        values(EmbeddedResources.ReadInt32(213764)) = New JProperty(StringTable.GetString(65736), "")
        values(EmbeddedResources.ReadInt32(213768)) = New JProperty(StringTable.GetString(66593), "")
        values(EmbeddedResources.ReadInt32(213772)) = New JProperty(StringTable.GetString(65582), "")
        values(EmbeddedResources.ReadInt32(213776)) = New JProperty(StringTable.GetString(65654), "")
        Dim jproperty1 As New JProperty(propertyName, New JObject(values))
        Return jproperty1
    End Function

    ''' <summary>
    ''' Clears _lastResponse, then makes a SendInvoices with two empty leading arguments and two
    ''' configured flags. PrepareInvoiceAsXml runs twice on that sender with different configured
    ''' flag pairs, and GetInvoiceAsBase64 is called on the same sender only after both.
    ''' </summary>
    Private Function SerializeInvoice(invoice As SendInvoices.invoice, userName As String, userKey As String) As String
        _lastResponse = ""
        Dim sender As New SendInvoices("", "", userName, userKey, EmbeddedResources.ReadInt32(213780) <> 0, EmbeddedResources.ReadInt32(213784) <> 0)
        Dim firstResult As String = sender.PrepareInvoiceAsXml(invoice, EmbeddedResources.ReadInt32(213788) <> 0, EmbeddedResources.ReadInt32(213792) <> 0)
        Dim secondResult As String = sender.PrepareInvoiceAsXml(invoice, EmbeddedResources.ReadInt32(213796) <> 0, EmbeddedResources.ReadInt32(213800) <> 0)
        Return sender.GetInvoiceAsBase64()
    End Function

    ''' <summary>
    ''' Delegates to IsReportHeaderValid with the header unchanged.
    ''' </summary>
    Public Function ValidateReportHeader(header As MyDataClient.ReportHeader) As Boolean
        Return IsReportHeaderValid(header)
    End Function

    Public Function ValidateRequestId(requestId As String) As Boolean
        Return IsRequestIdValid(requestId)
    End Function

    ''' <summary>
    ''' The three checks run in order and the first true one wins. Each returns a dictionary with
    ''' one entry under a fixed key, holding either a fixed message or DataQueryService.CategoryCode
    ''' itself. QueryRequestId is called with requestId only when no check holds.
    ''' </summary>
    Public Function CheckRequestId(requestId As String, extended As Boolean) As Dictionary(Of String, String)
        Dim dict_to_send As New Dictionary(Of String, String)
        dict_to_send.Clear()
        Dim _env As Object = SingletonHolder0233.Invoke(_reportGateway.GetPathValue())
        ' The value tested here comes from the path the constructor stored after
        ' ValidateCredentials.
        If SingletonHolder0602.Invoke(_env, StringTable.GetString(941), EmbeddedResources.ReadInt32(214308) <> 0) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254154))
            Return dict_to_send
        ElseIf DataQueryService.ProcessedFlag Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254213))
            Return dict_to_send
        ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return dict_to_send
        End If
        Return QueryRequestId(requestId)
    End Function

    Public Function ProcessResponse(response As String) As String
        Return ParseResponse(response)
    End Function

    ''' <summary>
    ''' Runs the same three-step gate as CheckRequestId; past the gate, it posts with the gateway's
    ''' caption and title.
    ''' </summary>
    Public Function CreateInvoicePayload(pinvoice As SendInvoices.invoice, pdimPrimerData As SendInvoices.primerData, Optional p_extra_values As MyDataClient.Credentials = Nothing) As Dictionary(Of String, String)
        Dim dict_to_send As New Dictionary(Of String, String)
        dict_to_send.Clear()
        Dim _env As Object = SingletonHolder0233.Invoke(_reportGateway.GetPathValue())
        If SingletonHolder0602.Invoke(_env, StringTable.GetString(941), EmbeddedResources.ReadInt32(214312) <> 0) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254154))
            Return dict_to_send
        ElseIf DataQueryService.ProcessedFlag Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254213))
            Return dict_to_send
        ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return dict_to_send
        End If
        ' When IsNothing reports the credentials, they are reset to an empty Credentials before
        ' posting.
        If IsNothing(p_extra_values) Then p_extra_values = Nothing
        Return PostInvoice(pinvoice, pdimPrimerData, p_extra_values, _reportGateway.GetCaption(), _reportGateway.GetTitle())
    End Function

    ''' <summary>
    ''' The same gate again, then PostInvoiceData with the invoice and the mark string unchanged.
    ''' </summary>
    Public Function CreateInvoiceDataPayload(pinvoice As SendInvoices.invoice, p_mark As String) As Dictionary(Of String, String)
        Dim dict_to_send As New Dictionary(Of String, String)
        dict_to_send.Clear()
        Dim _env As Object = SingletonHolder0233.Invoke(_reportGateway.GetPathValue())
        If SingletonHolder0602.Invoke(_env, StringTable.GetString(941), EmbeddedResources.ReadInt32(214316) <> 0) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254154))
            Return dict_to_send
        ElseIf DataQueryService.ProcessedFlag Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), StringTable.GetString(254213))
            Return dict_to_send
        ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
            SingletonHolder03.Call(dict_to_send, StringTable.GetString(142662), DataQueryService.CategoryCode)
            Return dict_to_send
        End If
        Return PostInvoiceData(pinvoice, p_mark)
    End Function

    ''' <summary>
    ''' Only an upper bound is checked here; an index at or below the configured maximum goes
    ''' straight to GetImage.
    ''' </summary>
    Public Function LoadImage(index As Integer) As Image
        If index > EmbeddedResources.ReadInt32(214320) Then
            Throw New Exception(StringTable.GetString(35385))
        End If
        Return GetImage(index)
    End Function

    ''' <summary>
    ''' Returns Nothing until something assigns the field, and an empty string right after
    ''' SerializeInvoice.
    ''' </summary>
    Public Function GetLastResponse() As String
        Return _lastResponse
    End Function

    ''' <summary>
    ''' Holds one shared instance and a shared delegate slot whose type, Func(Of MethodInfo,
    ''' Boolean), fits the signature of MatchesMethodName.
    ''' </summary>
    <Serializable>
    Friend NotInheritable Class MethodFilter
        Public Shared ReadOnly Instance As New MethodFilter
        Public Shared _methodFilter As Func(Of Reflection.MethodInfo, Boolean)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A method whose name differs from the configured name, compared with a configured
        ''' ignore-case flag, yields a configured result. A method with that name matches only when
        ''' its parameter count equals a configured number.
        ''' </summary>
        Friend Function MatchesMethodName(method As Reflection.MethodInfo) As Boolean
            Return If(String.Compare(method.Name, StringTable.GetString(272834), EmbeddedResources.ReadInt32(216904) <> 0) <> 0,
                      EmbeddedResources.ReadInt32(216912) <> 0,
                      method.GetParameters().Length = EmbeddedResources.ReadInt32(216908))
        End Function
    End Class

End Class
End Namespace
