Imports System.Xml

Namespace TeldaTec.MyDataApi
Partial Public Class RequestVatInfo

    ''' <summary>
    ''' One row per document of the stored pages (each element under a page's root), one column
    ''' per field name met, holding the field's text.
    ''' </summary>
    Private Function BuildVatInfoTable() As DataTable
        Dim table As New DataTable
        For Each page As XmlDocument In _client.GetRowList()
            For Each record As XmlNode In page.DocumentElement.ChildNodes
                If record.NodeType <> XmlNodeType.Element Then Continue For
                For Each field As XmlNode In record.ChildNodes
                    If field.NodeType = XmlNodeType.Element AndAlso Not table.Columns.Contains(field.LocalName) Then table.Columns.Add(field.LocalName)
                Next
                Dim row As DataRow = table.NewRow()
                For Each field As XmlNode In record.ChildNodes
                    If field.NodeType = XmlNodeType.Element Then row(field.LocalName) = field.InnerText
                Next
                table.Rows.Add(row)
            Next
        Next
        Return table
    End Function

End Class

''' <summary>
''' Wrapping text put around a stored setting before it is decoded.
''' </summary>
Friend NotInheritable Class myDATA
    Friend Shared Prefix As String = ""
    Friend Shared Postfix As String = ""
End Class

Friend NotInheritable Class Type_Request_Content
    Friend Const x_www_form_urlencoded As String = "application/x-www-form-urlencoded"
End Class

Friend NotInheritable Class Utils
    ''' <summary>
    ''' The reply text as an XML document.
    ''' </summary>
    Friend Shared Function GetXmlDocFromBFF(ByVal text As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml(text)
        Return doc
    End Function
End Class

''' <summary>
''' Namespaces and paths of the tax registry's SOAP reply on a company: its name and business
''' activity.
''' </summary>
Friend NotInheritable Class MyDataConfig
    Friend Const SchemasXmlNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Friend Const xmlds As String = "http://www.w3.org/2001/XMLSchema"
    Friend Const Applications_Ns As String = "http://rgwspublic2/RgWsPublic2"
    Friend Const Applications_AddUser_no As String = "//t:basic_rec"
    Friend Const NameGreek As String = "t:onomasia"
    Friend Const busActivity_ns As String = "//t:firm_act_descr"
End Class

End Namespace

Namespace renneLia
Friend Module PublicFunctions

    ''' <summary>
    ''' Sets the calling thread's culture to en-US, as the other requests do.
    ''' </summary>
    Friend Sub SendCultureSetting()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
    End Sub

    ''' <summary>
    ''' A stored value as text; .NET text is already Unicode, so it comes back unchanged.
    ''' </summary>
    Friend Function ConvertoUTF8(ByVal value As Object) As String
        Return CStr(value)
    End Function

    Friend Function Chrs(ByVal code As Integer) As String
        Return ChrW(code)
    End Function

End Module
End Namespace
