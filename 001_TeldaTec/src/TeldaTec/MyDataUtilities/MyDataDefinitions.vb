Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports Newtonsoft.Json

Namespace TeldaTec.MyDataUtilities

''' <summary>
''' The constants, code tables and helpers the myDATATools pieces use.
''' </summary>
Friend Module MyDataDefinitions
    ' Category lists: the status values, the list selectors and the "code=name" entry format.
    Friend Const DEF_ERROR_VALUE_STRING As String = "BOTH"
    ''' <summary>
    ''' Day comes before month and the clock runs 0 to 23 hours. In a .NET custom format string the
    ''' "/" stands for the culture's date separator, so the text matches this pattern only when the
    ''' formatting culture uses "/".
    ''' </summary>
    Friend Const DEF_DATE_FORMAT As String = "dd/MM/yyyy HH:mm:ss"
    ''' <summary>
    ''' Year, month and day come first and each field has a fixed width, so strings in this format
    ''' sort as text in the same order as the moments they stand for.
    ''' </summary>
    Friend Const DEF_COMPACT_DATE_FORMAT As String = "yyyy/MM/dd HH:mm:ss"
    Friend Const DEF_DATE_SEPARATOR As String = "/"
    Friend Const DEF_VALUE_SEPARATOR As String = "="
    Friend Const DEF_STRIP_CHARACTER As String = " "
    Friend Const CLASSIFY_USERTYPE_MEMBER As String = "OK"
    Friend Const CLASSIFY_DEFAULT_ACCESS_OFFSET_DAYS As Integer = 1
    Friend Const CLASSIFY_INDICATOR_ELEMENT_CAPTION As String = "JSON"
    Friend Const CLASSIFY_DESCRIPTION_ELEMENT_CAPTION As String = "XML"

    ' The myDATA model version the E3 field names belong to.
    Friend Const VERSION As String = "1.0"

    ''' <summary>
    ''' Hands over to initCustomer, which returns at once when the invoice tables are already
    ''' filled. Calling this more than once is therefore cheap and never duplicates entries.
    ''' </summary>
    Friend Sub CheckBaseInitial()
        initCustomer()
    End Sub

    ''' <summary>
    ''' Only Nothing and "" are rejected, with an ArgumentException naming the parameter. Any other
    ''' string passes, including one made only of spaces.
    ''' </summary>
    Friend Sub CheckModelBasicSetting(version As String)
        If String.IsNullOrEmpty(version) Then Throw New ArgumentException("No model version.", NameOf(version))
    End Sub

    Friend Sub CheckPars(pars As SortedDictionary(Of String, Object))
        ' Only a missing dictionary is rejected; an empty one passes.
        If pars Is Nothing Then Throw New ArgumentNullException(NameOf(pars))
    End Sub

    Friend Sub insertArrayList(target As ArrayList, items As ArrayList)
        ' The items are appended in their order after the existing ones, and duplicates are kept.
        target.AddRange(items)
    End Sub

    Friend Sub AddValue(dictionary As Dictionary(Of String, Object), key As String, value As String)
        ' Assigning through the indexer adds a new key or overwrites an existing one, where
        ' Dictionary.Add would throw on a duplicate.
        dictionary(key) = value
    End Sub

    ' The empty first choice of a selection list.
    Friend Sub AddEmptyOption(list As Dictionary(Of Integer, String))
        ' Dictionary.Add throws an ArgumentException if key 0 is already present, so each list can
        ' take this empty choice only once.
        list.Add(0, "")
    End Sub

    ''' <summary>
    ''' The Extension attribute lets callers write data.AddMulti(key, value), as GetBasicReturnData
    ''' does. Like AddValue, it overwrites an existing key instead of throwing.
    ''' </summary>
    <Extension>
    Friend Sub AddMulti(dictionary As Dictionary(Of String, Object), key As String, value As Object)
        dictionary(key) = value
    End Sub

#Region "Invoice types"
    ''' <summary>
    ''' Module-wide state shared by every caller. Each code is stored as both key and value, and
    ''' generateHeaderJsonDICT walks these keys in insertion order.
    ''' </summary>
    Friend _InvoiceType As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each array holds the Greek text at index 0 and the English text at index 1;
    ''' addDictionaryEntry picks between them by that position.
    ''' </summary>
    Friend _InvoiceType_description As New Dictionary(Of String, String())

    ''' <summary>
    ''' Fills the invoice types the lists offer (myDATA codes), each with its Greek and English
    ''' description.
    ''' </summary>
    Friend Sub initCustomer()
        ' A non-empty table means the loop below has already run, because both tables are filled
        ' together in that one loop.
        If _InvoiceType.Count > 0 Then Return
        ' Each row is code, Greek description, English description, in that order. The eight rows
        ' become eight keys.
        For Each entry As String() In {
            New String() {"11.1", "ΑΛΠ", "Retail Sales Receipt"},
            New String() {"11.2", "ΑΠΥ", "Service Rendered Receipt"},
            New String() {"11.3", "Απλοποιημένο Τιμολόγιο", "Simplified Invoice"},
            New String() {"11.4", "Πιστωτικό Στοιχ. Λιανικής", "Retail Sales Credit Note"},
            New String() {"11.5", "Απόδειξη Λιανικής Πώλησης για Λογ/σμό Τρίτων", "Retail Sales Receipt on Behalf of Third Parties"},
            New String() {"5.1", "Πιστωτικό Τιμολόγιο / Συσχετιζόμενο", "Credit Invoice / Associated"},
            New String() {"5.2", "Πιστωτικό Τιμολόγιο / Μη Συσχετιζόμενο", "Credit Invoice / Non-Associated"},
            New String() {"8.2", "Ειδικό Στοιχείο – Απόδειξη Είσπραξης Φόρου Διαμονής", "Special Record – Accommodation Tax Collection Receipt"}}
            ' The indexer is used, so a rerun would overwrite entries rather than throw.
            _InvoiceType(entry(0)) = entry(0)
            ' The Greek-then-English order of this array is what addDictionaryEntry depends on.
            _InvoiceType_description(entry(0)) = {entry(1), entry(2)}
        Next
    End Sub

    Friend Sub addDictionaryEntry(dictionary As Dictionary(Of String, Object), key As String, description As String(), English As Boolean)
        ' English True takes index 1, so key "11.1" gets "Retail Sales Receipt"; English False
        ' takes index 0, the Greek text. Add throws on a key already in the dictionary, which is
        ' why generateHeaderJsonDICT starts from a new dictionary on each call.
        dictionary.Add(key, description(If(English, 1, 0)))
    End Sub
#End Region

#Region "Payment methods"
    ''' <summary>
    ''' Passed as the default value to every generic-settings read in DB_Handler.
    ''' </summary>
    Friend Const BLANK_VALUE As String = ""
    Friend Const FREE_INFO_KEY As String = "FREE_INFO"
    Friend Const UB_Parameters_OK As String = "OK"
    Friend Const PRODUCTION_KEY As String = "PRODUCTION"
    ' The merchant and the secret that have their own payment types.
    Friend Const SofCovidMerchantAFM As String = "SOFCOVID_MERCHANT"
    Friend Const Dalnono_secret As String = "DALNONO_SECRET"

    Friend Function getUBParameters() As genericTools_2.UBParameters
        ' Each of the four fields comes from its own generic setting, read anew on every call.
        ' Nothing is cached, so a changed setting shows up on the next call.
        Return New genericTools_2.UBParameters With {
            .sECRET = DB_Handler.GET_GENERIC_SETTINGS_VALUE("UB_SECRET"),
            .uSERNAME = DB_Handler.GET_GENERIC_SETTINGS_VALUE("UB_USERNAME"),
            .uB_ID = DB_Handler.GET_GENERIC_SETTINGS_VALUE("UB_PARAMETERS"),
            .mERCHANT_AFM = DB_Handler.GET_GENERIC_SETTINGS_VALUE("MERCHANT_AFM")}
    End Function

    Friend Function isFixedSecretUser() As Boolean
        ' Only the exact text "1" gives True; "true", " 1" or a missing setting all give False.
        Return DB_Handler.GET_GENERIC_SETTINGS_VALUE("UB_FIXED_SECRET") = "1"
    End Function
#End Region

#Region "Measurement units"
    ''' <summary>
    ''' The result keys under which addResponseServiceInformation stores the exchange's exception
    ''' name and message.
    ''' </summary>
    Friend Const CodeMsg As String = "Code"
    Friend Const MessageErrorMsg As String = "Message"
    ' The address the description requests go to, and the entity they are made for.
    Friend currenDescribePath As String = ""
    Friend classroot As New DescribeRoot
    ''' <summary>
    ''' Starts as an empty response, so getHTTP_ResponseVyID returns an object even before any
    ''' request. Every SendRequestAndGetResponse call replaces it, whatever its outcome.
    ''' </summary>
    Private _lastResponse As New HttpResponseData

    Friend Function getHTTP_ResponseVyID() As HttpResponseData
        Return _lastResponse
    End Function

    Friend Sub SetLastResponse(response As HttpResponseData)
        _lastResponse = response
    End Sub

    Friend Sub createPath(exchange As DataExchange, ParamArray folders As String())
        ' The folders are joined in order under the program's base folder, for example
        ' "MyDataEntities" gives BaseDirectory\MyDataEntities. As with Path.Combine, a rooted
        ' folder argument discards everything before it. The result is the folder that
        ' createFoldersSetDataToCacheFromDictionary writes into.
        exchange.CachePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.Combine(folders))
    End Sub

    ''' <summary>
    ''' Adds one entry per node of the reply that the path selects: the first field's text is the key
    ''' and the second's the value.
    ''' </summary>
    Friend Sub genericELTAsDictionary(exchange As DataExchange, owner As Object, response As HttpResponseData, xpath As String, collect As Dictionary(Of String, Object), fields As String(), replace As Boolean)
        Dim document As New XmlDocument
        ' Parses the whole reply. LoadXml throws an XmlException on empty or non-XML text, which
        ' includes a response whose Text stayed "" because its request failed.
        document.LoadXml(response.Text)
        ' No namespace manager is passed, so the path can only name elements by unprefixed names.
        For Each node As XmlNode In document.SelectNodes(xpath)
            Dim key As XmlNode = node.SelectSingleNode(fields(0))
            ' A node without the key field adds nothing.
            If key Is Nothing Then Continue For
            ' With replace False the first value seen for a key wins: two nodes keyed "KG" with
            ' values "a" and "b" leave "a", while replace True leaves "b". A node without the
            ' second field stores Nothing, which ExcludeNull can drop later.
            If replace OrElse Not collect.ContainsKey(key.InnerText) Then collect(key.InnerText) = node.SelectSingleNode(fields(1))?.InnerText
        Next
    End Sub

    Friend Function ExcludeNull(values As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Builds a new dictionary and leaves the input untouched. Only Nothing values are removed;
        ' empty strings stay.
        Return values.Where(Function(v) v.Value IsNot Nothing).ToDictionary(Function(v) v.Key, Function(v) v.Value)
    End Function

    Friend Sub createFoldersSetDataToCacheFromDictionary(entitySet As String, exchange As DataExchange, values As Dictionary(Of String, Object), folder As String, append As Boolean, ParamArray subFolders As String())
        ' CreateDirectory does nothing when the folder already exists, and it creates any missing
        ' parent folders.
        Directory.CreateDirectory(exchange.CachePath)
        Dim file As String = Path.Combine(exchange.CachePath, entitySet & ".json")
        ' With append set and a cache file present, the old entries are kept and entries with the
        ' same key take the new value. Otherwise the file is replaced by exactly the given values.
        If append AndAlso IO.File.Exists(file) Then
            Dim cached = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(IO.File.ReadAllText(file))
            For Each value In values
                cached(value.Key) = value.Value
            Next
            ' values now refers to the merged dictionary, so the single write below saves the
            ' union.
            values = cached
        End If
        IO.File.WriteAllText(file, JsonConvert.SerializeObject(values))
    End Sub

    Friend Sub addResponseServiceInformation(result As Dictionary(Of String, Object), exchange As DataExchange, dataFound As Boolean, vatInUse As String, platform As MyDataObjectsProcessing.myDATAPlatform, vatNumber As String)
        ' Add throws if result already holds any of these six keys, so pass a dictionary that has
        ' none of them. The last two values come from the exchange and stay "" when its request
        ' never threw.
        result.Add("Success", dataFound)
        result.Add("Platform", platform.ToString())
        result.Add("VatInUse", vatInUse)
        result.Add("VatNumber", vatNumber)
        result.Add(CodeMsg, exchange.ApiException)
        result.Add(MessageErrorMsg, exchange.ApiExceptionMessage)
    End Sub
#End Region

#Region "Peppol lists"
    Friend ReadOnly Property UTCnow As Date
        Get
            ' Read anew on each access; two reads can differ.
            Return Date.UtcNow
        End Get
    End Property

    ''' <summary>
    ''' The number of days a setting holds, at least one.
    ''' </summary>
    Friend Function FixDays(key As String) As Double
        ' Val reads the leading number of the text. A missing or non-numeric setting gives 0 and
        ' so 1; "7 days" gives 7; "2.5" gives 2.5; "0.5" or a negative value gives 1.
        Return Math.Max(1, Val(DB_Handler.GET_GENERIC_SETTINGS_VALUE(key)))
    End Function

    ''' <summary>
    ''' A single Options instance for the whole module. GetOption hands out this same object, so
    ''' names added through D stay visible to every caller.
    ''' </summary>
    Private ReadOnly _options As New Options

    Friend Function GetOption() As Options
        Return _options
    End Function

    Friend Function GetOpt(type As Types) As String
        ' Returns the member's name, for example Types.Peppol gives "Peppol".
        Return type.ToString()
    End Function

    Friend Function LoadPeppolVatexJson() As String
        Return My.Resources.MyDataResources.PeppolVatex
    End Function

    ' The government bodies' list is not part of these sources: it answers String.Empty.
    Friend Function LoadPeppolGovsJson() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' getXSDcodeRestrictions appends to this list; nothing shown here clears it, so messages pile
    ''' up across calls.
    ''' </summary>
    Friend validateResults As New List(Of MyDataError)
    Friend CurrContragent As New Contragent
    ''' <summary>
    ''' These three enum fields start at their None member, the zero value, until something assigns
    ''' them.
    ''' </summary>
    Friend xsdTypeValidationType As UBLdocTypes
    Friend xsdActionType As UBLxsdModes
    Friend xsdActionSubCategory As UBLselfPricingSubTypes

    Friend Sub setPeppolRecords(text As String)
        ' The new document is assigned before LoadXml runs. If the text is not valid XML, the call
        ' throws and peppolRecords is left as an empty document, with the earlier records gone.
        GlobalVariables.peppolRecords = New XmlDocument
        GlobalVariables.peppolRecords.LoadXml(text)
    End Sub

    Friend Function getPeppolSchema() As XmlNamespaceManager
        ' The manager is bound to the current document's name table, so call this after
        ' setPeppolRecords. Before that, peppolRecords is Nothing and this line throws.
        Dim manager As New XmlNamespaceManager(GlobalVariables.peppolRecords.NameTable)
        manager.AddNamespace("gc", "http://docs.oasis-open.org/codelist/ns/genericode/1.0/")
        Return manager
    End Function

    ''' <summary>
    ''' Adds the code and name of every row of the Peppol code list with that short name; a list that
    ''' is not there is reported in validateResults.
    ''' </summary>
    Friend Sub getXSDcodeRestrictions(listName As String, manager As XmlNamespaceManager, codes As Dictionary(Of String, String))
        ' Only CodeList carries the gc prefix, so the child elements in this path must be in no
        ' namespace to match. ShortName is compared with listName as exact text.
        Dim rows As XmlNodeList = GlobalVariables.peppolRecords.SelectNodes("/gc:CodeList[Identification/ShortName='" & listName & "']/SimpleCodeList/Row", manager)
        ' When no list matches, the loop below runs zero times and codes is left unchanged.
        If rows.Count = 0 Then validateResults.Add(New MyDataError With {.Message = "No Peppol code list " & listName})
        For Each row As XmlNode In rows
            ' A later row with the same code overwrites an earlier one. A row missing its code or
            ' name value makes SelectSingleNode return Nothing, and reading InnerText then throws.
            codes(row.SelectSingleNode("Value[@ColumnRef='code']/SimpleValue").InnerText) = row.SelectSingleNode("Value[@ColumnRef='name']/SimpleValue").InnerText
        Next
    End Sub

    Private ReadOnly _marks As New Dictionary(Of String, String)

    ''' <summary>
    ''' The last myDATA mark received for a VAT number, or "-" when there is none.
    ''' </summary>
    Friend Function getMyDataMark(received As Boolean, vatNumber As String) As String
        Dim mark As String = Nothing
        ' A Nothing VAT number skips the lookup, because TryGetValue would throw on a Nothing key,
        ' and gives "-".
        Return If(vatNumber IsNot Nothing AndAlso _marks.TryGetValue(vatNumber, mark), mark, "-")
    End Function
#End Region

#Region "VAT exemption"
    ''' <summary>
    ''' Empty until LoadCodesByPath runs, so the lookup below returns an empty list before then.
    ''' </summary>
    Private _codes As New XmlDocument

    Friend Function CompletePath(relativePath As String) As String
        ' Backslashes become the platform's separator, so Windows-style relative paths also
        ' resolve elsewhere. A rooted path is returned as Path.Combine leaves it.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, relativePath.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Friend Sub LoadCodesByPath(file As String)
        ' The old document is dropped before loading. If Load throws, _codes stays empty and the
        ' earlier codes are lost.
        _codes = New XmlDocument
        _codes.Load(file)
    End Sub

    Friend Function GetCodeTextListByCategoryTypeCode(typeCode As String, category As String) As List(Of String)
        ' Matches Code elements at any depth whose type and category attributes both equal the
        ' arguments exactly. Their texts come in document order, and no match gives an empty list.
        Return _codes.SelectNodes("//Code[@type='" & typeCode & "' and @category='" & category & "']").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList()
    End Function

    Friend VatEx9 As Boolean
    ''' <summary>
    ''' Module-wide objects that every caller reads and changes in place; each starts with empty
    ''' strings.
    ''' </summary>
    Friend MyInvoice As New Invoice
    Friend sellOrBuy As New Parties
    Friend Company_Profile As New CompanyProfile
#End Region

End Module

Friend Class genericTools_2
    ''' <summary>
    ''' The four values getUBParameters reads from the generic settings.
    ''' </summary>
    Friend Class UBParameters
        Friend sECRET As String
        Friend uSERNAME As String
        Friend uB_ID As String
        Friend mERCHANT_AFM As String
    End Class
End Class

''' <summary>
''' The program's generic settings, one value under each name, kept in its registry key.
''' </summary>
Friend NotInheritable Class DB_Handler
    Friend Shared Function GET_GENERIC_SETTINGS_VALUE(name As String) As String
        ' Every generic setting comes from this single registry key under HKEY_CURRENT_USER, so
        ' getUBParameters, isFixedSecretUser and FixDays all read the same store.
        Return CStr(ApplicationSettings.Current.ReadValue("HKEY_CURRENT_USER\Software\" & ApplicationSettings.AppName & "\GenericSettings", name, BLANK_VALUE))
    End Function
End Class

Friend Class DescribeRoot
    Friend vatSellerInUse As String = ""
    Friend companyVatNumber As String = ""
End Class

Friend Class HttpResponseData
    ''' <summary>
    ''' Success is about the transport, while ApplicationException marks an error element inside a
    ''' reply that did arrive, so both can be True at once.
    ''' </summary>
    Friend Success As Boolean
    Friend ApplicationException As Boolean
    Friend ApplicationCode As String = ""
    Friend ApplicationExceptionMessage As String = ""
    Friend Text As String = ""
End Class

''' <summary>
''' One request to a myDATA platform: its reply becomes the last response; a failure leaves the
''' exception's name and message.
''' </summary>
Friend Class DataExchange
    ''' <summary>
    ''' Filled only in the Catch below, with the exception type's name and message. A later
    ''' successful call on the same exchange leaves them as they were.
    ''' </summary>
    Friend ApiException As String = ""
    Friend ApiExceptionMessage As String = ""
    ''' <summary>
    ''' Set by createPath; createFoldersSetDataToCacheFromDictionary writes its files here.
    ''' </summary>
    Friend CachePath As String = ""
    Private ReadOnly _address As String

    Friend Sub New(platform As MyDataObjectsProcessing.myDATAPlatform, address As String, root As DescribeRoot)
        _address = address
    End Sub

    Friend Function SendRequestAndGetResponse(timeout As Integer) As Boolean
        Dim response As New HttpResponseData
        Try
            ' The Using block disposes the client even when DownloadString throws.
            Using client As New Singletons.TimedWebClient With {.Timeout = timeout}
                response.Text = client.DownloadString(_address)
            End Using
            ' Success is set once the download returns but before the reply is parsed. A reply
            ' that is not XML makes LoadXml throw, so Success stays True while ApiException
            ' becomes "XmlException".
            response.Success = True
            Dim document As New XmlDocument
            document.LoadXml(response.Text)
            ' local-name() ignores namespaces, so the first element named error anywhere in the
            ' reply matches, whatever its prefix.
            Dim [error] As XmlNode = document.SelectSingleNode("//*[local-name()='error']")
            If [error] IsNot Nothing Then
                response.ApplicationException = True
                ' The ?. operator stores Nothing when the error element has no code or message
                ' child.
                response.ApplicationCode = [error].SelectSingleNode("*[local-name()='code']")?.InnerText
                response.ApplicationExceptionMessage = [error].SelectSingleNode("*[local-name()='message']")?.InnerText
            End If
        Catch ex As Exception
            ' For example, a failed connection typically shows up as a WebException, giving
            ' "WebException" here.
            ApiException = ex.GetType().Name
            ApiExceptionMessage = ex.Message
        End Try
        ' Stored on every path, failed ones included, so the last response always belongs to the
        ' most recent call.
        SetLastResponse(response)
        Return response.Success
    End Function
End Class

Friend NotInheritable Class ApplicationData
    Friend Const ApplicationException As String = "ApplicationException"
    Friend Const myDataAPIConnection As String = "myDataAPIConnection"
    Friend NotInheritable Class ApplicationFolders
        Friend Const MyDataEntities As String = "MyDataEntities"
    End Class
    Friend NotInheritable Class MyDataEntitySets
        ''' <summary>
        ''' Used as an entitySet, this name makes createFoldersSetDataToCacheFromDictionary write
        ''' MeasurementUnit.json.
        ''' </summary>
        Friend Const MeasurementUnit As String = "MeasurementUnit"
    End Class
End Class

Friend NotInheritable Class Messages
    Friend Const networkCredentailsError As String = "The myDATA service could not be reached with these credentials."
End Class

Friend Enum LastDataTypeEnum
    None
    VariationType
End Enum

Friend NotInheritable Class _LastUsed_Variables
    ''' <summary>
    ''' Starts as None. GetBasicReturnData adds its member name, for example "VariationType", under
    ''' the key "DataType".
    ''' </summary>
    Friend Shared LastDataVariable As LastDataTypeEnum

    Friend Shared Sub Set_LastDataVariable(type As LastDataTypeEnum)
        LastDataVariable = type
    End Sub
End Class

Friend NotInheritable Class dbTables
    Friend NotInheritable Class MyDATAFieldNames
        Friend Const CHECK_ERROR_TYPE As String = "CHECK_ERROR_TYPE"
    End Class
    Friend NotInheritable Class ConstClass
        Friend Const check_invoice_node As String = "checkInvoice"
        Friend Const sendInvoicesProcess As String = "sendInvoices"
        Friend Const ERROR_CODE As String = "ERROR_CODE"
    End Class
End Class

' The keys of the declaration (DCL) lists; they follow the keys of the fuel, service-type and
' vehicle-movement lists.
Friend NotInheritable Class xmlTags
    ''' <summary>
    ''' The fifteen keys are consecutive integers from 86 to 100.
    ''' </summary>
    Friend Const xmlDatamisoPareshMiafor_descr As Integer = 86
    Friend Const xmlDatamisoPareshTriafor_descr As Integer = 87
    Friend Const xmlDatamisoPareshTetarto_descr As Integer = 88
    Friend Const xmlDatamisoPareshPempto_descr As Integer = 89
    Friend Const xmlDatamisoPareshEkto_descr As Integer = 90
    Friend Const xmlTyposParastatikouParastatiko_descr As Integer = 91
    Friend Const xmlTyposParastatikouPistotiko_descr As Integer = 92
    Friend Const xmlTyposParastatikouTimologio_descr As Integer = 93
    Friend Const xmlPaspoudosEkkremousPaspudesEkkremaOnLine_descr As Integer = 94
    Friend Const xmlPaspoudosEkkremousPaspudosAllo_descr As Integer = 95
    Friend Const xmlEidosEkdosisKatharoEsodoPistotiko_descr As Integer = 96
    Friend Const xmlEidosEkdosisKatharoEsodoPistotikoTokou_descr As Integer = 97
    Friend Const xmlEidosEkdosisKatharoEsodoPistotikoDapanis_descr As Integer = 98
    Friend Const xmlEidosEkdosisKatharoEsodoPistotikoAxiopoieshs_descr As Integer = 99
    Friend Const xmlEidosEkdosisKatharoEsodoPistotikoEggrafaOffline_descr As Integer = 100
End Class

Friend Enum Types
    Peppol
End Enum

Friend NotInheritable Class Fields
    Friend Const LOAD_SALES_DATA_EVERY_DAYS As String = "LOAD_SALES_DATA_EVERY_DAYS"
End Class

' The options a list has switched on.
Friend Class Options
    ''' <summary>
    ''' A HashSet, so naming an option twice through D leaves a single entry.
    ''' </summary>
    Friend ReadOnly Active As New HashSet(Of String)

    Friend Sub D(name As String)
        Active.Add(name)
    End Sub
End Class

Friend NotInheritable Class GlobalVariables
    ''' <summary>
    ''' Nothing until setPeppolRecords first runs.
    ''' </summary>
    Friend Shared peppolRecords As XmlDocument
End Class

Friend NotInheritable Class GlobalXsd
    Friend NotInheritable Class UBL21
        Friend NotInheritable Class Code
            Friend Const CommodityCodeType As String = "CPV"
        End Class
    End Class
End Class

Friend Class MyDataError
    Friend Message As String
End Class

Friend Class Contragent
    Friend activity As String
    Friend vatnumber As String = ""
    Friend counterpartVat As String = ""
End Class

Friend Enum UBLdocTypes
    None
    cDN
End Enum

Friend Enum UBLxsdModes
    None
    SelfPricing
End Enum

Friend Enum UBLselfPricingSubTypes
    None
    attachment_Or_link
    wage_Tax_Statement
End Enum

Friend NotInheritable Class Eu_Countries
    Friend Const Greece As String = "EL"
End Class

' The CPV entries added for self-pricing, taxed activities and unmarked Greek counterparts: their
' codes and names are not part of these sources, so they are empty.
Friend NotInheritable Class Elink_S
    Friend Const cpv_Code As String = ""
End Class
Friend NotInheritable Class Elink_L
    Friend Const cpv_Code As String = ""
End Class
Friend NotInheritable Class Greek_Taxes_S
    Friend Const cpv_code_788 As String = ""
End Class
Friend NotInheritable Class Greek_Taxes_L
    Friend Const cpv_code_788 As String = ""
End Class
Friend NotInheritable Class myDATA_S
    Friend Const cpv_code As String = ""
End Class
Friend NotInheritable Class myDATA_L
    Friend Const cpv_code As String = ""
End Class

Friend NotInheritable Class dINVOICE
    Friend Const ERP_customer As Integer = 1
    Friend Const ERP_vendor As Integer = 2
    Friend Const ERP_customerVendor As Integer = 3
End Class

#Region "VAT exemption"
Friend Class Invoice
    Friend InvoiceHeader As New InvoiceHeaderData
End Class

Friend Class InvoiceHeaderData
    Friend invoiceType As String = ""
    Friend issueDate As String = ""
End Class

Friend Class Parties
    Friend getSeller As New Party
End Class

Friend Class Party
    Friend isForeign As Boolean
    Friend vatCategory As String = ""
    Friend Address As New PartyAddress
End Class

Friend Class PartyAddress
    Friend countryID As String = ""
    Friend i_date_modeUTC As String = ""
End Class

Friend Class CompanyProfile
    Friend IsForeignCompany As Boolean
    Friend Address As New PartyAddress
    Friend InvoiceFinancialDetails As New FinancialDetails
End Class

Friend Class FinancialDetails
    Friend invoiceDate As String = ""
End Class

Friend NotInheritable Class myDataLiterals
    ' myDATA VAT category 1: 24%.
    Friend Const VatCategory1 As String = "1"
End Class

''' <summary>
''' The myDATA VAT exemption categories (codes 1-31) in English; the records the lists use are
''' keyed by their own names.
''' </summary>
Friend NotInheritable Class myDataEn
    ''' <summary>
    ''' VatExemptions numbers the 31 texts by position, so code 1 is the article 2 and 3 entry and
    ''' code 31 is the Article 47d (IOSS) entry.
    ''' </summary>
    Friend Shared ReadOnly CodeVatExempt As Dictionary(Of String, String) = VatExemptions(
        "Without VAT - article 2 and 3 of the VAT code", "Without VAT - article 5 of the VAT code", "Without VAT - article 13 of the VAT code",
        "Without VAT - article 14 of the VAT code", "Without VAT - article 16 of the VAT code", "Without VAT - article 19 of the VAT code",
        "Without VAT - article 22 of the VAT code", "Without VAT - article 24 of the VAT code", "Without VAT - article 25 of the VAT code",
        "Without VAT - article 26 of the VAT code", "Without VAT - article 27 of the VAT code", "Without VAT - article 27 - Seagoing vessels of the VAT code",
        "Without VAT - article 27.1.γ - Seagoing vessels of the VAT code", "Without VAT - article 28 of the VAT code", "Without VAT - article 39 of the VAT code",
        "Without VAT - article 39a of the VAT code", "Without VAT - article 40 of the VAT code", "Without VAT - article 41 of the VAT code",
        "Without VAT - article 47 of the VAT code", "VAT included - article 43 of the VAT code", "VAT included - article 44 of the VAT code",
        "VAT included - article 45 of the VAT code", "VAT included - article 46 of the VAT code", "Without VAT - article 6 of the VAT code",
        "Without VAT - ΠΟΛ.1029/1995", "Without VAT - ΠΟΛ.1167/2015", "Without VAT - Other VAT exceptions",
        "Without VAT - Article 24 (b) (1) of the VAT Code (Tax Free)", "Without VAT - Article 47b of the VAT Code (OSS non-EU scheme)",
        "Without VAT - Article 47c of the VAT Code (OSS EU scheme)", "Excluding VAT - Article 47d of the VAT Code (IOSS)")

    Friend Shared Function GetRecord_Key(name As String) As Object
        ' Returns the name unchanged.
        Return name
    End Function

    Friend Shared Function classificationVatEXDecription(code As Integer) As Object
        ' The code is turned into the text key, so 24 gives "Without VAT - article 6 of the VAT
        ' code". A code outside 1 to 31 throws a KeyNotFoundException.
        Return CodeVatExempt(CStr(code))
    End Function

    ''' <summary>
    ''' Position i becomes key i + 1, so the keys are unique and Add never throws here. An empty
    ''' argument list gives an empty dictionary.
    ''' </summary>
    Friend Shared Function VatExemptions(ParamArray descriptions As String()) As Dictionary(Of String, String)
        Dim codes As New Dictionary(Of String, String)
        For i As Integer = 0 To descriptions.Length - 1
            codes.Add(CStr(i + 1), descriptions(i))
        Next
        Return codes
    End Function
End Class

Friend NotInheritable Class myDataGr
    ''' <summary>
    ''' The Greek texts are listed in the same order as the English ones, so code n means the same
    ''' exemption in both languages. The table is private and read only through
    ''' classificationVatEXDecription.
    ''' </summary>
    Private Shared ReadOnly CodeVatExempt As Dictionary(Of String, String) = myDataEn.VatExemptions(
        "Χωρίς ΦΠΑ - άρθρο 2 και 3 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 5 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 13 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 14 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 16 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 19 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 22 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 24 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 25 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 26 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 27 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 27 - Πλοία Ανοικτής Θαλάσσης του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 27.1.γ - Πλοία Ανοικτής Θαλάσσης του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 28 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 39 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 39α του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 40 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 41 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 47 του Κώδικα ΦΠΑ", "ΦΠΑ εμπεριεχόμενος - άρθρο 43 του Κώδικα ΦΠΑ", "ΦΠΑ εμπεριεχόμενος - άρθρο 44 του Κώδικα ΦΠΑ",
        "ΦΠΑ εμπεριεχόμενος - άρθρο 45 του Κώδικα ΦΠΑ", "ΦΠΑ εμπεριεχόμενος - άρθρο 46 του Κώδικα ΦΠΑ", "Χωρίς ΦΠΑ - άρθρο 6 του Κώδικα ΦΠΑ",
        "Χωρίς ΦΠΑ - ΠΟΛ.1029/1995", "Χωρίς ΦΠΑ - ΠΟΛ.1167/2015", "Χωρίς ΦΠΑ - Λοιπές Εξαιρέσεις ΦΠΑ",
        "Χωρίς ΦΠΑ - άρθρο 24 περ. β' παρ.1 του Κώδικα ΦΠΑ (Tax Free)", "Χωρίς ΦΠΑ - άρθρο 47β του Κώδικα ΦΠΑ (OSS μη ενωσιακό καθεστώς)",
        "Χωρίς ΦΠΑ - άρθρο 47γ του Κώδικα ΦΠΑ (OSS ενωσιακό καθεστώς)", "Χωρίς ΦΠΑ - άρθρο 47δ του Κώδικα ΦΠΑ (IOSS)")

    Friend Shared Function classificationVatEXDecription(code As Integer) As Object
        ' Same lookup as the English version: codes 1 to 31 only, and any other code throws.
        Return CodeVatExempt(CStr(code))
    End Function
End Class
#End Region

Namespace MyDataObjectsProcessing
    Friend Enum myDATAPlatform
        ''' <summary>
        ''' addResponseServiceInformation stores this member's name, "MIS", under the key
        ''' "Platform".
        ''' </summary>
        MIS
    End Enum
End Namespace

End Namespace
