Imports System.Xml

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices

    ' Prefixes of the classification namespaces, and the paths of the correlated entities,
    ' transport details and delivery-note addresses of the invoice namespace (prefix "def").
    Private Const TAG_232 As String = "icls"
    Private Const TAG_233 As String = "ecls"
    Private Const TAG_109 As String = "//def:otherCorrelatedEntities"
    Private Const TAG_91 As String = "def:type"
    Private Const TAG_61 As String = "def:entityData/def:vatNumber"
    Private Const TAG_79 As String = "def:entityData/def:country"
    Private Const TAG_62 As String = "def:entityData/def:branch"
    Private Const TAG_100 As String = "def:entityData/def:name"
    Private Const TAG_101 As String = "def:entityData/def:address/def:street"
    Private Const TAG_102 As String = "def:entityData/def:address/def:number"
    Private Const TAG_103 As String = "def:entityData/def:address/def:postalCode"
    Private Const TAG_104 As String = "def:entityData/def:address/def:city"
    Private Const TAG_106 As String = "def:entityData/def:documentIdNo"
    Private Const TAG_107 As String = "def:entityData/def:supplyAccountNo"
    Private Const TAG_108 As String = "def:entityData/def:countryDocumentId"
    Private Const TAG_110 As String = "//def:otherTransportDetails"
    Private Const TAG_95 As String = "def:vehicleNumber"
    Private Const TAG_111 As String = "//def:otherDeliveryNoteHeader"
    Private Const TAG_112 As String = "def:loadingAddress/def:street"
    Private Const TAG_113 As String = "def:loadingAddress/def:number"
    Private Const TAG_114 As String = "def:loadingAddress/def:postalCode"
    Private Const TAG_115 As String = "def:loadingAddress/def:city"
    Private Const TAG_116 As String = "def:deliveryAddress/def:street"
    Private Const TAG_117 As String = "def:deliveryAddress/def:number"
    Private Const TAG_118 As String = "def:deliveryAddress/def:postalCode"
    Private Const TAG_119 As String = "def:deliveryAddress/def:city"

    ''' <summary>
    ''' The text without its line breaks.
    ''' </summary>
    Private Shared Function EraseCRLF(ByVal text As String) As String
        Return Replace(Replace(text, vbCr, ""), vbLf, "")
    End Function

    ''' <summary>
    ''' Reads a whole number into value. Missing or unreadable text leaves value as it was.
    ''' </summary>
    Private Shared Function GetValueStr(ByVal text As String, ByRef value As Integer) As Boolean
        Dim number As Integer
        If Not Integer.TryParse(text, number) Then Return False
        value = number
        Return True
    End Function

    ''' <summary>
    ''' Reads "true" or "false" into value. Missing or unreadable text leaves value as it was.
    ''' </summary>
    Private Shared Function GetValueStr(ByVal text As String, ByRef value As Boolean) As Boolean
        Dim flag As Boolean
        If Not Boolean.TryParse(text, flag) Then Return False
        value = flag
        Return True
    End Function

    ''' <summary>
    ''' Reads a number into value. Missing or unreadable text leaves value as it was.
    ''' </summary>
    Private Shared Function IsNum(ByVal text As String, ByRef value As Double) As Boolean
        Dim number As Double
        If Not Double.TryParse(text, number) Then Return False
        value = number
        Return True
    End Function

    ''' <summary>
    ''' Whether the text is a date; when it is and result is given, result takes the date.
    ''' </summary>
    Private Shared Function IsDate(ByVal expression As Object, Optional ByRef result As Date = Nothing) As Boolean
        If Not Information.IsDate(expression) Then Return False
        result = CDate(expression)
        Return True
    End Function

    Private Shared Function convertStringToinvoiceRequestedDocType(ByVal text As String) As Integer
        Dim docType As Integer
        Integer.TryParse(text, docType)
        Return docType
    End Function

    ''' <summary>
    ''' The expenses twin of ReadIncomeClassification: the last expensesClassification element
    ''' gives the classification. Absent elements give "".
    ''' </summary>
    Private Function getExpenseClass(ByVal p_xmlStr As String) As expensesclassification
        Dim retVal As expensesclassification = CreateExpensesClassification()
        If p_xmlStr = String.Empty Then
            Return retVal
        End If
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.Load(XDocument.Parse(p_xmlStr).CreateReader())
        For Each node As XmlNode In xmlDoc.SelectNodes("//*[local-name()='expensesClassification']")
            retVal.classificationType = If(node.SelectSingleNode("*[local-name()='classificationType']")?.InnerText.Trim, "")
            retVal.classificationCategory = If(node.SelectSingleNode("*[local-name()='classificationCategory']")?.InnerText.Trim, "")
            retVal.vatCategory = If(node.SelectSingleNode("*[local-name()='vatCategory']")?.InnerText.Trim, "")
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' The details of one entry: one row per child element that holds fields, each field going
    ''' to the column of its name.
    ''' </summary>
    Private Function GetDetailsTable(ByVal xmlText As String) As DataTable
        Dim details As New DataTable
        details.Columns.Add(My.Resources.Sql_db.s19568, GetType(Integer))
        details.Columns.Add(My.Resources.Sql_db.s19589, GetType(Double))
        details.Columns.Add(My.Resources.Sql_db.s19602, GetType(Double))
        details.Columns.Add(My.Resources.Sql_db.s19621, GetType(Integer))
        details.Columns.Add(My.Resources.Sql_db.s19644, GetType(Integer))
        details.Columns.Add(My.Resources.Sql_db.s19685, GetType(String))
        details.Columns.Add(My.Resources.Sql_db.s19730, GetType(String))
        details.Columns.Add(My.Resources.Sql_db.s19767, GetType(String))
        Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment}
        Using reader As XmlReader = XmlReader.Create(New IO.StringReader(xmlText), settings)
            reader.MoveToContent()
            While Not reader.EOF
                If reader.NodeType = XmlNodeType.Element Then
                    Dim record As XElement = CType(XNode.ReadFrom(reader), XElement)
                    If record.HasElements Then
                        Dim row As DataRow = details.NewRow()
                        For Each field As XElement In record.Elements()
                            If details.Columns.Contains(field.Name.LocalName) Then row(field.Name.LocalName) = field.Value
                        Next
                        details.Rows.Add(row)
                    End If
                Else
                    reader.Read()
                End If
            End While
        End Using
        Return details
    End Function

End Class
End Namespace
