' Wraps an exchange-rate web lookup around one ReportGateway instance, which holds every request
' setting and every parsed result. The constructor sets the thread culture and validates the
' currency codes. It then loads the configured credentials through the gateway's DataQueryService
' and stores the call mode, currencies, amount and start date. executeMethod runs state and date
' checks, then hands off to RequestRates. RequestRates picks a URL shape from a status value,
' downloads the body and calls ParseResponse to copy JSON fields back into the gateway. The
' getters only carry results after executeMethod has run, and its outcomes come back as returned
' strings rather than exceptions.
Imports System.Web
Imports System.IO
Imports System.Net
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Web.Script.Serialization
Imports Microsoft.VisualBasic.CompilerServices
Imports Singletons

Namespace TeldaTec.MyDataUtilities
Public Class ExchangeRates

    ''' <summary>
    ''' Single shared state store: the constructor, the request, the parser and every getter read
    ''' and write fields through this gateway, so one instance serves one lookup.
    ''' </summary>
    Private exchangeRate As New ReportGateway
    Sub New(ByVal DalnonoUser As String, ByVal DalnonoKey As String, ByVal method As Integer, ByVal baseCurrency As String, ByVal targetCurrency As String, Optional ByVal Amount As Double = 0.0, Optional ByVal startDate As Date = Nothing)

        ' Setting the culture first matters because later code parses and formats dates with CDate
        ' and Format. This changes the culture of the whole calling thread, not just this object.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))

        ' A null or empty currency code throws before any settings are read. The second argument
        ' names the offending parameter.
        If String.IsNullOrEmpty(baseCurrency) Then Throw New ArgumentException(String.Format(StringTable.GetString(198187), StringTable.GetString(198248)), StringTable.GetString(198248))
        If String.IsNullOrEmpty(targetCurrency) Then Throw New ArgumentException(String.Format(StringTable.GetString(198187), StringTable.GetString(198273)), StringTable.GetString(198273))

        Dim dalnono As DataQueryService = exchangeRate.CreateEntry()

        ' Five settings are read from the same section of the application settings. Each read
        ' passes an empty string as its final argument.
        Dim ErApiUser As String = CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196211), ""))
        Dim ErApiKey As String = CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(196220), ""))
        Dim ErApiKey2 As String = CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8060), ""))
        Dim ErApiKey3 As String = CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8069), ""))
        Dim ErApiKey4 As String = CStr(SingletonHolder0072.Invoke(Marker103.Invoke(ApplicationSettings.Current), StringTable.GetString(7959), StringTable.GetString(8078), ""))

        ' Each setting passes through DecodeValue with its own resource integer before it is
        ' stored. The block below can overwrite all five.
        exchangeRate.SetDescription(dalnono.DecodeValue(EmbeddedResources.ReadInt32(29996), ErApiUser))
        exchangeRate.SetSource(dalnono.DecodeValue(EmbeddedResources.ReadInt32(30000), ErApiKey))
        exchangeRate.SetTarget(dalnono.DecodeValue(EmbeddedResources.ReadInt32(30004), ErApiKey2))
        exchangeRate.SetQuery(dalnono.DecodeValue(EmbeddedResources.ReadInt32(30008), ErApiKey3))
        exchangeRate.SetFormat(dalnono.DecodeValue(EmbeddedResources.ReadInt32(30012), ErApiKey4))

        exchangeRate.SetCount(method)


        exchangeRate.SetKey(baseCurrency)
        exchangeRate.SetCode(targetCurrency)
        exchangeRate.SetAmount(Amount)
        exchangeRate.SetStartDate(startDate)

        ' When the value read back compares equal to Nothing, the start date is replaced with the
        ' current UTC time.
        If exchangeRate.GetPropertiesValue() = Nothing Then exchangeRate.SetStartDate(Date.UtcNow)

        ' And evaluates both comparisons. Only when both caller values match the fixed pair are
        ' the configured values replaced by the caller's own values and by tokens built from them.
        If DalnonoUser = StringTable.GetString(8087) And DalnonoKey = StringTable.GetString(8116) Then

            exchangeRate.SetDescription(DalnonoUser)
            exchangeRate.SetSource(DalnonoKey)
            exchangeRate.SetTarget(StringTable.GetString(8151))
            exchangeRate.SetQuery(dalnono.BuildCredentialToken(DalnonoUser, DalnonoKey))
            exchangeRate.SetFormat(dalnono.BuildCredentialToken(DalnonoUser, DalnonoKey))
        End If

    End Sub

    ''' <summary>
    ''' Runs a series of early-return checks, each returning a status string, before any network
    ''' call; only the last step issues a request.
    ''' </summary>
    Public Function executeMethod() As String
        Dim method As Object = exchangeRate.GetPathValue()
        ' A matching path value short-circuits with a fixed reply, and no request is made.
        If method = StringTable.GetString(941) Then Return StringTable.GetString(944)
        Dim Currencies As DataQueryService = exchangeRate.CreateEntry()

        ' ProcessedFlag and CategoryCode are read through the type name, so this state is shared
        ' across all instances, not per lookup.
        If DataQueryService.ProcessedFlag Then Return StringTable.GetString(142580)
        If SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then Return DataQueryService.CategoryCode

        Currencies.Verify(exchangeRate.GetCaption(), exchangeRate.GetTitle())

        Dim rateDate, today, tempDate As Date
        ' When the header value is empty, a formatted current UTC date is stored first, so the
        ' CDate conversion below has something to parse.
        If exchangeRate.GetHeaderValue() = "" Then
            tempDate = Date.UtcNow
            exchangeRate.SetTarget(CStr(SingletonHolder029.Invoke(tempDate, EmbeddedResources.ReadDouble(29560))))
        End If
        rateDate = CDate(exchangeRate.GetHeaderValue())
        today = CDate(Format(Date.UtcNow, StringTable.GetString(8279)))

        ' Or, not OrElse, is used here, so all three getters are evaluated even when the first is
        ' already empty.
        If exchangeRate.GetCaption() = "" Or exchangeRate.GetTitle() = "" Or exchangeRate.GetHeaderValue() = "" Then Return StringTable.GetString(142611)
        ' The two dates are compared as formatted strings with a separator removed. That ordering
        ' matches date order only if the format is fixed-width with the most significant part
        ' first. The 1/0 result is then compared with a stored integer.
        If If(Replace(Format(rateDate, StringTable.GetString(36429)), StringTable.GetString(36450), "") > Replace(Format(Date.UtcNow, StringTable.GetString(36429)), StringTable.GetString(36450), ""), 1, 0) = EmbeddedResources.ReadInt32(29620) Then Return StringTable.GetString(142580)

        ' Both branches end in RequestRates. The special caption/title case first moves the start
        ' date to a value built from a fixed prefix and a shifted current date.
        If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then
            tempDate = Date.UtcNow
            exchangeRate.SetStartDate(CDate(StringTable.GetString(196229) & Format(Marker108.Invoke(tempDate, EmbeddedResources.ReadInt32(29640)), StringTable.GetString(196236))))
            Return RequestRates()
        Else
            Return RequestRates()
        End If

    End Function

    ''' <summary>
    ''' Builds the request URL, downloads the body, stores it raw and maps the parsed status to a
    ''' reply string. Any failure becomes one of two fixed strings instead of an exception.
    ''' </summary>
    Private Function RequestRates() As String
        Dim Currencies As DataQueryService = exchangeRate.CreateEntry()
        Try
            ' ServicePointManager.SecurityProtocol is process-wide, so this assignment also
            ' affects every later web request in the process.
            ServicePointManager.SecurityProtocol = CType(EmbeddedResources.ReadInt32(29644), SecurityProtocolType)
            Dim dataStream As Stream
            Dim reader As StreamReader
            Dim request As WebRequest
            Dim filter As String = ""

            ' A Math function is called by name through late binding on the parameters value. The
            ' filter suffix is built only when that result exceeds a stored threshold; otherwise
            ' it stays empty.
            If CompilerServices.Operators.ConditionalCompareObjectGreater(NewLateBinding.LateGet(Nothing, GetType(Math), StringTable.GetString(62785), New Object() {exchangeRate.GetParametersValue(), EmbeddedResources.ReadInt32(29664)}, Nothing, Nothing, Nothing), EmbeddedResources.ReadInt32(29668), False) Then
                filter = Replace(CStr(StringTable.GetString(36450) & exchangeRate.GetParametersValue()), StringTable.GetString(7727), StringTable.GetString(7685))
            End If

            Dim service As String = StringTable.GetString(196251)
            ' The special caption/title case switches to another service string and, unless the
            ' status has one particular value, returns at once without a request.
            If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then
                service = StringTable.GetString(196469)
                If Not exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29704) Then Return StringTable.GetString(196687)
            End If

            ' The status value selects one of five URL shapes, each decoding the service string
            ' with its own resource integer. Any other status returns a fixed string with no
            ' request.
            If exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29712) Then
                request = WebRequest.Create(StringTable.GetString(196776) & Currencies.DecodeValue(EmbeddedResources.ReadInt32(29720), service) & StringTable.GetString(196847))
            ElseIf exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29724) Then
                ' Three members of the properties object are read by name with CallByName. If it
                ' lacks any of them, the exception reaches the outer Catch.
                Dim url As Object = StringTable.GetString(196776) & Currencies.DecodeValue(EmbeddedResources.ReadInt32(29740), service) & StringTable.GetString(196873) & exchangeRate.GetTypeValue() & StringTable.GetString(36450) & CallByName(exchangeRate.GetPropertiesValue(), StringTable.GetString(196892), CallType.Get).ToString() & StringTable.GetString(36450) & CallByName(exchangeRate.GetPropertiesValue(), StringTable.GetString(196901), CallType.Get).ToString() & StringTable.GetString(36450) & CallByName(exchangeRate.GetPropertiesValue(), StringTable.GetString(196912), CallType.Get).ToString() & filter
                ' WebRequest is created through a late-bound call by name on the type, with the
                ' assembled URL as its only argument.
                request = CType(NewLateBinding.LateGet(Nothing, GetType(WebRequest), StringTable.GetString(196860), New Object() {url}, Nothing, Nothing, Nothing), WebRequest)
            ElseIf exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29756) Then
                Dim url As Object = StringTable.GetString(196776) & Currencies.DecodeValue(EmbeddedResources.ReadInt32(29772), service) & StringTable.GetString(196919) & exchangeRate.GetTypeValue() & StringTable.GetString(36450) & exchangeRate.GetLocationValue()
                request = CType(NewLateBinding.LateGet(Nothing, GetType(WebRequest), StringTable.GetString(196860), New Object() {url}, Nothing, Nothing, Nothing), WebRequest)
            ElseIf exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29776) Then
                Dim url As Object = StringTable.GetString(196776) & Currencies.DecodeValue(EmbeddedResources.ReadInt32(29792), service) & StringTable.GetString(196940) & exchangeRate.GetTypeValue()
                request = CType(NewLateBinding.LateGet(Nothing, GetType(WebRequest), StringTable.GetString(196860), New Object() {url}, Nothing, Nothing, Nothing), WebRequest)
            ElseIf exchangeRate.GetStatusValue() = EmbeddedResources.ReadInt32(29796) Then
                Dim url As Object = StringTable.GetString(196776) & Currencies.DecodeValue(EmbeddedResources.ReadInt32(29812), service) & StringTable.GetString(196957) & exchangeRate.GetTypeValue() & StringTable.GetString(36450) & exchangeRate.GetLocationValue() & filter
                request = CType(NewLateBinding.LateGet(Nothing, GetType(WebRequest), StringTable.GetString(196860), New Object() {url}, Nothing, Nothing, Nothing), WebRequest)
            Else
                Return StringTable.GetString(196970)
            End If

            ' GetResponse throws a WebException for HTTP error statuses, which the outer Catch
            ' turns into its fixed reply.
            Dim response As WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            reader = New StreamReader(dataStream)
            ' The Finally closes the reader and the stream even when one of the Return statements
            ' below exits early.
            Try
                exchangeRate.SetRawValue(reader.ReadToEnd())
                ParseResponse()
                ' The result status is checked against five values in order, then the error code;
                ' only when none match is the default string returned.
                If GetResultStatus() = StringTable.GetString(197011) Then Return StringTable.GetString(197044)
                If GetResultStatus() = StringTable.GetString(197097) Then Return StringTable.GetString(197132)
                If GetResultStatus() = StringTable.GetString(197173) Then Return StringTable.GetString(197196)
                If GetResultStatus() = StringTable.GetString(197237) Then Return StringTable.GetString(197270)
                If GetResultStatus() = StringTable.GetString(197311) Then Return StringTable.GetString(197338)
                If GetErrorCode() = StringTable.GetString(197457) Then Return StringTable.GetString(197468)
                Return StringTable.GetString(22333)
            Catch ex As Exception
                ' Failures while reading the body return a string distinct from the outer Catch,
                ' so callers can tell them apart from request or URL failures.
                Return StringTable.GetString(197531)
            Finally
                reader.Close()
                dataStream.Close()
            End Try
        Catch ex As Exception
            Return StringTable.GetString(197572)
        End Try
    End Function

    ''' <summary>
    ''' Each field is fetched with a separate ReadJsonKey call, so the whole body is deserialized
    ''' once per key. Any exception is swallowed: fields set before the failure keep their new
    ''' values, and later fields keep their old ones.
    ''' </summary>
    Private Sub ParseResponse()
        Try
            exchangeRate.SetNote(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197647))))
            exchangeRate.SetComment(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197660))))
            exchangeRate.SetPrefix(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197687))))
            exchangeRate.SetSuffix(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197712))))
            exchangeRate.SetTag(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197755))))
            exchangeRate.SetCategory(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197796))))
            exchangeRate.SetOwner(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197839))))
            exchangeRate.SetRegion(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197880))))
            exchangeRate.SetUnit(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197899))))
            ' Status and type get the reverse of the character substitution RequestRates applies
            ' when it builds the filter.
            exchangeRate.SetStatus(Replace(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197922))), StringTable.GetString(7685), StringTable.GetString(7727)))
            exchangeRate.SetType(Replace(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197953))), StringTable.GetString(7685), StringTable.GetString(7727)))
            exchangeRate.SetLocation(CStr(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(197988))))
            ' For these dictionary keys ReadJsonKey returns Nothing on failure, so CType yields
            ' Nothing rather than throwing on a missing key.
            exchangeRate.SetProperties(CType(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(198009)), Dictionary(Of String, Object)))
            exchangeRate.SetParameters(CType(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(198042)), Dictionary(Of String, Object)))
            exchangeRate.SetOptions(CType(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(198079)), Dictionary(Of String, Object)))
            exchangeRate.SetWrappedValue(ReadJsonKey(CStr(exchangeRate.GetUnitValue()), StringTable.GetString(198102)))
            ' When the owner value is present, a late-bound property on it is compared with a
            ' threshold. If it is greater, a late-bound method is called on it with a fixed
            ' argument.
            If If(IsNothing(exchangeRate.GetOwnerValue()), 1, 0) = EmbeddedResources.ReadInt32(29864) Then
                If CompilerServices.Operators.ConditionalCompareObjectGreater(CallByName(exchangeRate.GetOwnerValue(), StringTable.GetString(198133), CallType.Get), EmbeddedResources.ReadInt32(29872), False) Then
                    CallByName(exchangeRate.GetOwnerValue(), StringTable.GetString(198144), CallType.Method, StringTable.GetString(198157))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' JavaScriptSerializer turns a JSON object into a Dictionary(Of String, Object), and
    ''' result(key) indexes it through late binding. Invalid JSON or a missing key lands in the
    ''' Catch.
    ''' </summary>
    Private Function ReadJsonKey(ByVal json As String, ByVal key As String) As Object

        Try

            Dim result As Object = New JavaScriptSerializer().Deserialize(Of Object)(json)
            Return result(key)

        Catch ex As Exception
            ' On failure the dictionary-valued keys and the wrapped-value key get Nothing; every
            ' other key gets a fixed fallback string, so string fields are never left Nothing by a
            ' failed lookup.
            If key = StringTable.GetString(198009) Or _
             key = StringTable.GetString(198079) Or _
              key = StringTable.GetString(198042) Then
                Return Nothing
            ElseIf key = StringTable.GetString(198102) Then
                Return Nothing
            Else

                Return StringTable.GetString(198174)


            End If
        End Try
    End Function

    ''' <summary>
    ''' These Friend accessors hand back raw gateway values with no conversion; RequestRates uses
    ''' GetErrorCode and GetResultStatus to choose its reply.
    ''' </summary>
    Friend Function GetErrorCode() As Object
        Return exchangeRate.GetNameValue()
    End Function

    Friend Function GetCachedRates() As Object
        Return exchangeRate.GetSourceValue()
    End Function

    Friend Function GetRateHistory() As Object
        Return exchangeRate.GetTargetValue()
    End Function

    Friend Function GetRateTimestamp() As Object
        Return exchangeRate.GetQueryValue()
    End Function

    Friend Function GetRateSource() As Object
        Return exchangeRate.GetFormatValue()
    End Function

    Friend Function GetRateExpiry() As Object
        Return exchangeRate.GetLabelValue()
    End Function

    Friend Function GetRateNote() As Object
        Return exchangeRate.GetKeyValue()
    End Function

    ''' <summary>
    ''' CStr turns a Nothing value into an empty string, so these getters return "" before a
    ''' successful parse.
    ''' </summary>
    Public Function get_base_code() As String
        Return CStr(exchangeRate.GetCodeValue())
    End Function
    Public Function get_target_code() As String
        Return CStr(exchangeRate.GetNoteValue())
    End Function
    Public Function get_conversion_rate() As String
        ' In the special caption/title case a fixed string replaces the stored rate; the result
        ' getter and both dictionary getters below use the same check.
        If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then

            Return StringTable.GetString(142738)
        End If
        Return CStr(exchangeRate.GetCommentValue())
    End Function

    Public Function get_conversion_result() As String
        If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then

            Return StringTable.GetString(142738)
        End If
        Return CStr(exchangeRate.GetPrefixValue())
    End Function

    Friend Function GetResultStatus() As Object
        Return exchangeRate.GetSuffixValue()
    End Function

    Public Function get_conversion_rates() As Dictionary(Of String, Object)

        ' Returns Nothing when the field was never parsed or the parse failed; a non-dictionary
        ' value makes the cast throw.
        Return CType(exchangeRate.GetTagValue(), Dictionary(Of String, Object))

    End Function
    Public Function get_conversion_amounts() As Dictionary(Of String, Object)

        ' In the special case a new one-entry dictionary holding a fixed message is returned
        ' instead of the stored value.
        If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then
            Dim json__ As New Dictionary(Of String, Object)
            json__.Clear()
            json__.Add(StringTable.GetString(36453), StringTable.GetString(142738))
            Return json__
        End If
        Return CType(exchangeRate.GetCategoryValue(), Dictionary(Of String, Object))
    End Function
    Public Function get_target_data() As Dictionary(Of String, Object)

        If exchangeRate.GetCaption() = StringTable.GetString(36453) Or exchangeRate.GetTitle() = StringTable.GetString(36464) Then
            Dim json__ As New Dictionary(Of String, Object)
            json__.Clear()
            json__.Add(StringTable.GetString(36453), StringTable.GetString(142738))
            Return json__
        End If
        Return CType(exchangeRate.GetOwnerValue(), Dictionary(Of String, Object))
    End Function

    Public Function get_supported_codes() As Object

        ' Returned as Object because whatever shape the parsed JSON held is passed through uncast.
        Return exchangeRate.GetRegionValue()
    End Function
End Class
End Namespace
