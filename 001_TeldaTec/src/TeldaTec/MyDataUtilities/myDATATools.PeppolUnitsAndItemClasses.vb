' Two public functions, one returning measurement units and one returning item classes, each as a
' key-to-text dictionary. Both run the same chain of guard checks on the shared session and the
' DataQueryService shared state. The first failing guard returns a one-entry dictionary holding a
' status message. When every guard passes, each function reads a block of text from its own
' source, splits it into CRLF lines, and splits each line into a key and a value. Apart from the
' text source and the resource offsets they read, the two bodies are identical, so a change to one
' usually belongs in the other.
Option Strict Off
Imports System.Data
Imports System.IO
Imports System.IO.Path
Imports System.IO.Directory
Imports System.Text
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports TeldaTec.AADETools
Imports TeldaTec.myDATATools
Imports TeldaTec.MyDataUtilities.RequestEnums
Imports TeldaTec.MyDataUtilities.myDATACommunication
Imports TeldaTec.MyDataUtilities.myDATASchema
Imports System.Dynamic
Imports Singletons
Namespace TeldaTec.MyDataUtilities
    Partial Public Class myDATATools


        ''' <summary>
        ''' Get All Peppol Measurments
        ''' </summary>
        ''' <returns></returns>
        Function getPeppolMeasurmentUnit() As Dictionary(Of String, String)

            ' This sets the culture on the calling thread and does not restore it, so later date
            ' and number formatting on the same thread also uses it.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))
            Dim response As New Dictionary(Of String, String)
            response.Clear()
            ' queryService is used only after the three early exits below, where
            ' CheckIfIdentificationIsSet is called on it.
            Dim queryService As DataQueryService = _session.CreateEntry()
            Dim probe As ConnectionProbe = _session.CreateBuilder()
            Dim pathValue As Object = SingletonHolder0233.Invoke(_session.GetPathValue())
            ' Each early exit stores a message under the same key (StringTable entry 142662). A
            ' caller tells failure from data by that key, because the success path returns a
            ' different dictionary.
            If SingletonHolder0602.Invoke(pathValue, StringTable.GetString(941), EmbeddedResources.ReadInt32(29096) <> 0) Then
                SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(944))
                Return response
            ElseIf DataQueryService.ProcessedFlag Then
                SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142580))
                Return response
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                ' In this branch the message stored is CategoryCode itself, not a table string.
                SingletonHolder03.Call(response, StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return response
            Else
                queryService.CheckIfIdentificationIsSet()
                Dim expiryDate, today As Date
                Dim content As String
                Dim lines As String()
                Dim dataout As Dictionary(Of String, String)
                ' This branch runs only when the header value matches the empty string. It then
                ' builds a value from the current date and a stored double through
                ' SingletonHolder029 and SingletonHolder128, and passes it to SetTarget.
                If SingletonHolder0602.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(29100) <> 0) Then
                    Dim currentDate As Date = SingletonHolder0833.Invoke()
                    _session.SetTarget(SingletonHolder128.Invoke(SingletonHolder029.Invoke(currentDate, EmbeddedResources.ReadDouble(29104))))
                End If
                ' expiryDate is read after the branch above, so any SetTarget call there has
                ' already happened.
                expiryDate = SingletonHolder141.Invoke(_session.GetHeaderValue())
                today = SingletonHolder131.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(8279)))
                ' This combines three tests: caption against empty, title against empty, and
                ' header value against empty. SingletonHolder086 and SingletonHolder0612 decide
                ' how the tests combine. Because VB Or does not short-circuit, both caption and
                ' title are always fetched.
                If SingletonHolder0612.Invoke(SingletonHolder086.Invoke((SingletonHolder23.Compare(_session.GetCaption(), "", EmbeddedResources.ReadInt32(29112) <> 0) = EmbeddedResources.ReadInt32(29116)) Or (SingletonHolder23.Compare(_session.GetTitle(), "", EmbeddedResources.ReadInt32(29120) <> 0) = EmbeddedResources.ReadInt32(29124)), SingletonHolder0202.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(29128) <> 0))) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142689))
                    Return response
                ElseIf If(SingletonHolder23.Compare(SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(expiryDate, StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(29132), EmbeddedResources.ReadInt32(29136), CType(EmbeddedResources.ReadInt32(29140), CompareMethod)), SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(29144), EmbeddedResources.ReadInt32(29148), CType(EmbeddedResources.ReadInt32(29152), CompareMethod)), EmbeddedResources.ReadInt32(29156) <> 0) > EmbeddedResources.ReadInt32(29160), 1, 0) = EmbeddedResources.ReadInt32(29164) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142580))
                    Return response
                ElseIf (SingletonHolder23.Compare(_session.GetCaption(), StringTable.GetString(36453), EmbeddedResources.ReadInt32(29168) <> 0) = EmbeddedResources.ReadInt32(29172)) Or (SingletonHolder23.Compare(_session.GetTitle(), StringTable.GetString(36464), EmbeddedResources.ReadInt32(29176) <> 0) = EmbeddedResources.ReadInt32(29180)) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142738))
                    Return response
                Else
                    'Get All Peppol Measurments
                    content = Marker07.Invoke()
                    ' The separator array's size and the slot that gets vbCrLf both come from
                    ' stored integers. If the array has more slots, the unset ones stay Nothing.
                    Dim lineSeparators As String() = New String(EmbeddedResources.ReadInt32(29184) - 1) {}
                    lineSeparators(EmbeddedResources.ReadInt32(29188)) = vbCrLf
                    ' The split options come from a stored integer. If they do not remove empty
                    ' entries, a trailing CRLF produces an empty last line, and that line then
                    ' goes through the field split below.
                    lines = content.Split(lineSeparators, CType(EmbeddedResources.ReadInt32(29192), StringSplitOptions))
                    dataout = New Dictionary(Of String, String)
                    ' The start index and step are stored values, so not every line is necessarily
                    ' visited. The upper bound is the last index of lines.
                    For lineIndex As Integer = EmbeddedResources.ReadInt32(29196) To CInt(lines.Length) - 1 Step EmbeddedResources.ReadInt32(29220)
                        Dim line As String = lines(lineIndex)
                        ' The field separator array is rebuilt on every pass, although its
                        ' contents never change between lines.
                        Dim fieldSeparators As String() = New String(EmbeddedResources.ReadInt32(29200) - 1) {}
                        fieldSeparators(EmbeddedResources.ReadInt32(29204)) = StringTable.GetString(193366)
                        Dim fields As String() = line.Split(fieldSeparators, CType(EmbeddedResources.ReadInt32(29208), StringSplitOptions))
                        ' Dictionary.Add throws ArgumentException on a repeated key, so two lines
                        ' with the same key end the call with an exception. A line that splits
                        ' into fewer fields than the indexes read throws IndexOutOfRangeException.
                        dataout.Add(fields(EmbeddedResources.ReadInt32(29212)), fields(EmbeddedResources.ReadInt32(29216)))
                    Next
                    ' The parsed dictionary is returned, never response, so a successful result
                    ' never contains the status key unless the source text has it.
                    Return dataout
                End If
            End If

        End Function


        ''' <summary>
        ''' Not Documented by Market For item Class that can be used for items Class getInvoice
        ''' </summary>
        ''' <returns></returns>
        Function getPeppolItemClass() As Dictionary(Of String, String)

            ' This is the same thread-culture side effect as in getPeppolMeasurmentUnit, and it
            ' lasts beyond this call.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(StringTable.GetString(7948))
            Dim response As New Dictionary(Of String, String)
            response.Clear()
            Dim queryService As DataQueryService = _session.CreateEntry()
            Dim probe As ConnectionProbe = _session.CreateBuilder()
            Dim pathValue As Object = SingletonHolder0233.Invoke(_session.GetPathValue())
            ' These guards match the measurement-unit function one for one, with the same status
            ' key and messages, so callers can handle both results the same way.
            If SingletonHolder0602.Invoke(pathValue, StringTable.GetString(941), EmbeddedResources.ReadInt32(29224) <> 0) Then
                SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(944))
                Return response
            ElseIf DataQueryService.ProcessedFlag Then
                SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142580))
                Return response
            ElseIf SingletonHolder126.Matches(DataQueryService.CategoryCode, StringTable.GetString(983)) Then
                SingletonHolder03.Call(response, StringTable.GetString(142662), DataQueryService.CategoryCode)
                Return response
            Else
                queryService.CheckIfIdentificationIsSet()
                Dim expiryDate, today As Date
                Dim content As String
                Dim lines As String()
                Dim dataout As Dictionary(Of String, String)
                ' When the header value is empty, a target is derived from the current date and
                ' the stored double read at offset 29232.
                If SingletonHolder0602.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(29228) <> 0) Then
                    Dim currentDate As Date = SingletonHolder0833.Invoke()
                    _session.SetTarget(SingletonHolder128.Invoke(SingletonHolder029.Invoke(currentDate, EmbeddedResources.ReadDouble(29232))))
                End If
                ' expiryDate is read after the header branch above, in the same order as the other
                ' function.
                expiryDate = SingletonHolder141.Invoke(_session.GetHeaderValue())
                today = SingletonHolder131.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(8279)))
                ' Caption, title and header value are all tested against empty here. Every operand
                ' is evaluated, because Or does not short-circuit.
                If SingletonHolder0612.Invoke(SingletonHolder086.Invoke((SingletonHolder23.Compare(_session.GetCaption(), "", EmbeddedResources.ReadInt32(29240) <> 0) = EmbeddedResources.ReadInt32(29244)) Or (SingletonHolder23.Compare(_session.GetTitle(), "", EmbeddedResources.ReadInt32(29248) <> 0) = EmbeddedResources.ReadInt32(29252)), SingletonHolder0202.Invoke(_session.GetHeaderValue(), "", EmbeddedResources.ReadInt32(29256) <> 0))) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142689))
                    Return response
                ElseIf If(SingletonHolder23.Compare(SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(expiryDate, StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(29260), EmbeddedResources.ReadInt32(29264), CType(EmbeddedResources.ReadInt32(29268), CompareMethod)), SingletonHolder0703.Invoke(SingletonHolder0953.Invoke(SingletonHolder0833.Invoke(), StringTable.GetString(36429)), StringTable.GetString(36450), "", EmbeddedResources.ReadInt32(29272), EmbeddedResources.ReadInt32(29276), CType(EmbeddedResources.ReadInt32(29280), CompareMethod)), EmbeddedResources.ReadInt32(29284) <> 0) > EmbeddedResources.ReadInt32(29288), 1, 0) = EmbeddedResources.ReadInt32(29292) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142580))
                    Return response
                ElseIf (SingletonHolder23.Compare(_session.GetCaption(), StringTable.GetString(36453), EmbeddedResources.ReadInt32(29296) <> 0) = EmbeddedResources.ReadInt32(29300)) Or (SingletonHolder23.Compare(_session.GetTitle(), StringTable.GetString(36464), EmbeddedResources.ReadInt32(29304) <> 0) = EmbeddedResources.ReadInt32(29308)) Then
                    SingletonHolder03.Call(response, StringTable.GetString(142662), StringTable.GetString(142738))
                    Return response
                Else
                    ' The text comes from SingletonHolder099, which is the only place where this
                    ' function's data source differs from getPeppolMeasurmentUnit.
                    content = SingletonHolder099.Invoke()
                    Dim lineSeparators As String() = New String(EmbeddedResources.ReadInt32(29312) - 1) {}
                    lineSeparators(EmbeddedResources.ReadInt32(29316)) = vbCrLf
                    ' Lines are split on CRLF with options read from a stored integer, so whether
                    ' empty lines survive depends on that value.
                    lines = content.Split(lineSeparators, CType(EmbeddedResources.ReadInt32(29320), StringSplitOptions))
                    dataout = New Dictionary(Of String, String)
                    For lineIndex As Integer = EmbeddedResources.ReadInt32(29324) To CInt(lines.Length) - 1 Step EmbeddedResources.ReadInt32(29348)
                        Dim line As String = lines(lineIndex)
                        Dim fieldSeparators As String() = New String(EmbeddedResources.ReadInt32(29328) - 1) {}
                        fieldSeparators(EmbeddedResources.ReadInt32(29332)) = StringTable.GetString(193366)
                        ' Each line is split with the same stored field separator as the unit
                        ' list. Both lists must therefore use that one delimiter.
                        Dim fields As String() = line.Split(fieldSeparators, CType(EmbeddedResources.ReadInt32(29336), StringSplitOptions))
                        ' A repeated key, or a line with too few fields, throws here and aborts
                        ' the whole list rather than skipping that line.
                        dataout.Add(fields(EmbeddedResources.ReadInt32(29340)), fields(EmbeddedResources.ReadInt32(29344)))
                    Next
                    ' Only pairs added before any exception are built, and the dictionary reaches
                    ' the caller only when every visited line parsed.
                    Return dataout
                End If
            End If

        End Function


    End Class
End Namespace
