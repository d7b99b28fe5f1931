' Reads a company's Greek name and business activity from an XML document built from the client's
' default value, and returns them as a two-item array. The namespaces are registered before the
' XPath queries so that their prefixes resolve. Any exception leaves both values empty.
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.XPath

Namespace TeldaTec.MyDataApi
Partial Public Class RequestVatInfo
    Private Function ReadVatPair() As String()

        Dim CoName As String = ""
        Dim CoActivity As String = ""
        Try
            Dim xmlDoc As New XmlDocument()
            ' Drops the first two characters of the default value, so "ABxyz" becomes "xyz"; a
            ' value shorter than two characters throws, which leaves both results empty.
            xmlDoc = Utils.GetXmlDocFromBFF(_client.GetDefaultValue().Substring(2, _client.GetDefaultValue().Length - 2))

            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            nsmgr.AddNamespace("soapenv", MyDataConfig.SchemasXmlNs)
            nsmgr.AddNamespace("xsd", MyDataConfig.xmlds)
            nsmgr.AddNamespace("t", MyDataConfig.Applications_Ns)

            Dim root As XmlNodeList = xmlDoc.SelectNodes(MyDataConfig.Applications_AddUser_no, nsmgr)

            ' Each matching node overwrites both values, so the last match wins; with no matches
            ' both stay empty.
            For Each node As XmlNode In root
                Dim nodeName = node.SelectSingleNode(MyDataConfig.NameGreek, nsmgr)
                Dim _name As String = If((nodeName IsNot Nothing), nodeName.InnerText, "")
                CoName = If((_name Is Nothing), "", _name)

                Dim nodeCActivity = node.SelectSingleNode(MyDataConfig.busActivity_ns, nsmgr)
                Dim _CoActivity As String = If((nodeCActivity IsNot Nothing), nodeCActivity.InnerText, "")
                CoActivity = If((_CoActivity Is Nothing), "", _CoActivity)

            Next

        Catch ex As Exception

        End Try
        ' Upper bound 1 gives the two slots that Request takes back as its page keys.
        Dim resultXmlParse(1) As String
        resultXmlParse(0) = CoName
        resultXmlParse(1) = CoActivity
        Return resultXmlParse
    End Function
End Class
End Namespace
