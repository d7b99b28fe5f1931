' Reads payment-method records out of XML. ParsePaymentMethods turns each
' /paymentMethods/paymentMethodDetails element of one XML string into a paymentMethod object.
' BuildPaymentSignatureTable walks every XmlDocument in the API client's row list and copies the
' provider-signature and ECR session fields of the same elements into rows of a DataTable. Both
' use the same absolute XPath and child paths, so a change to the element layout has to be made in
' both places. Missing text becomes an empty string in the objects but DBNull in the table.
Imports System.Xml
Imports Singletons

Namespace TeldaTec.MyDataApi
    Partial Public Class RequestInvoices

        ''' <summary>
        ''' Returns one paymentMethod per paymentMethodDetails element, in document order. If the
        ''' root element is not paymentMethods, the list is empty. Malformed input makes
        ''' XDocument.Parse throw before any element is read.
        ''' </summary>
        Private Function ParsePaymentMethods(ByVal invoiceProviderSignatureXmlStr As String) As List(Of paymentMethod)
            ' s is used only further down, to pass the amount text through s.Normalize.
            Dim s As DataQueryService = Me._apiClient.CreateEntry()
            Dim invoiceProviderSignatureXml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(invoiceProviderSignatureXmlStr)
            ' The parsed XDocument is loaded into an XmlDocument through its reader, so the
            ' SelectNodes and SelectSingleNode XPath API with a namespace manager can run on it.
            Dim invoiceProviderSignatureXmlReader As System.Xml.XmlReader = invoiceProviderSignatureXml.CreateReader()
            Dim providerSignatureXmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument 'Define XmlDocument
            providerSignatureXmlDoc.Load(invoiceProviderSignatureXmlReader)
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(providerSignatureXmlDoc.NameTable) 'Define Namespace Manager
            ' None of the XPath expressions below use these prefixes. Unprefixed names match only
            ' elements in no namespace, so a document with a default namespace would yield no
            ' nodes.
            nsmgr.AddNamespace("xdt", "http://www.w3.org/2000/09/xmldsig#") 'Enter Namespace
            nsmgr.AddNamespace("exc", "http://www.w3.org/2001/10/xml-exc-c14n#") 'Enter Namespace
            nsmgr.AddNamespace("wsc", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd") 'Enter Namespace
            'Namespace must be at the same line with the select of the XmlNodeList******************************************************************************************************************
            Dim paymentMethods As List(Of paymentMethod)
            Dim paymentMethodsList As New List(Of paymentMethod)
            ' The path starts with a slash, so it is evaluated from the document root whatever the
            ' context node is, and only a top-level paymentMethods element qualifies.
            Dim providerSignatureNodes As Xml.XmlNodeList = providerSignatureXmlDoc.DocumentElement.SelectNodes("/paymentMethods/paymentMethodDetails", nsmgr)
            For Each paymentMethodsNode As XmlNode In providerSignatureNodes
                Dim rowPaymentMethods As paymentMethod = CreatePaymentMethod()
                Dim typeScheme As XmlNode = paymentMethodsNode.SelectSingleNode("type", nsmgr)
                Dim type_Text As String = typeScheme?.InnerText
                ' A missing child gives Nothing through the ?. operator and is stored as an empty
                ' string, so the text members are never Nothing. The same pattern repeats for the
                ' other text fields.
                If type_Text Is Nothing Then type_Text = ""
                rowPaymentMethods.type = type_Text
                Dim amount As XmlNode = paymentMethodsNode.SelectSingleNode("amount", nsmgr)
                Dim amounttext As String = amount?.InnerText
                ' amount is the only text not defaulted to an empty string before use. The text
                ' goes through s.Normalize and then IsNum, which is given rowPaymentMethods.amount
                ' as its target.
                Dim s1 As Boolean = IsNum(s.Normalize(Replace(amounttext, "", "")), rowPaymentMethods.amount)
                Dim paymentMethodInfo As XmlNode = paymentMethodsNode.SelectSingleNode("paymentMethodInfo", nsmgr)
                Dim paymentMethodInfoText As String = paymentMethodInfo?.InnerText
                If paymentMethodInfoText Is Nothing Then paymentMethodInfoText = ""
                rowPaymentMethods.paymentMethodInfo = paymentMethodInfoText
                Dim tipAmountScheme As XmlNode = paymentMethodsNode.SelectSingleNode("tipAmount", nsmgr)
                ' It is held as Object so that the fallback 0 below can be assigned and then
                ' converted to text for TryParse.
                Dim tipAmount_Text As Object = tipAmountScheme?.InnerText
                ' A missing, empty or non-numeric tipAmount gives 0. The text is read in the
                ' invariant culture.
                If tipAmount_Text Is Nothing Then tipAmount_Text = 0
                Double.TryParse(tipAmount_Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, rowPaymentMethods.tipAmount)
                Dim transactionIDScheme As XmlNode = paymentMethodsNode.SelectSingleNode("transactionID", nsmgr)
                Dim transactionID_Text As String = transactionIDScheme?.InnerText
                If transactionID_Text Is Nothing Then transactionID_Text = ""
                rowPaymentMethods.transactionID = transactionID_Text


                ' The nested paths reach into the providerSignature child. When providerSignature
                ' itself is absent, both its values become empty strings.
                Dim ProviderSignatureSingningAuthor_Scheme As XmlNode = paymentMethodsNode.SelectSingleNode("providerSignature/signingAuthor", nsmgr)
                Dim ProviderSignatureSingningAuthor_Text As String = ProviderSignatureSingningAuthor_Scheme?.InnerText
                If ProviderSignatureSingningAuthor_Text Is Nothing Then ProviderSignatureSingningAuthor_Text = ""
                rowPaymentMethods.ProviderSignature.SigningAuthor = ProviderSignatureSingningAuthor_Text
                Dim ProviderSignatureSignature_Scheme As XmlNode = paymentMethodsNode.SelectSingleNode("providerSignature/signature", nsmgr)
                Dim ProviderSignatureSignature_Text As String = ProviderSignatureSignature_Scheme?.InnerText
                If ProviderSignatureSignature_Text Is Nothing Then ProviderSignatureSignature_Text = ""
                rowPaymentMethods.ProviderSignature.Signature = ProviderSignatureSignature_Text


                ' The element name here is ECRtoken with a lower-case t, while the member it fills
                ' is ECRToken. XPath names are case-sensitive, so an ECRToken element would not
                ' match.
                Dim ECRTokensSingningAuthor_Scheme As XmlNode = paymentMethodsNode.SelectSingleNode("ECRtoken/signingAuthor", nsmgr)
                Dim ECRTokensSingningAuthor_Text As String = ECRTokensSingningAuthor_Scheme?.InnerText
                If ECRTokensSingningAuthor_Text Is Nothing Then ECRTokensSingningAuthor_Text = ""
                rowPaymentMethods.ECRToken.SigningAuthor = ECRTokensSingningAuthor_Text
                Dim ECRTokensSesson_Scheme As XmlNode = paymentMethodsNode.SelectSingleNode("ECRtoken/sessionNumber", nsmgr)
                Dim ECRTokensSesson_Text As String = ECRTokensSesson_Scheme?.InnerText
                If ECRTokensSesson_Text Is Nothing Then ECRTokensSesson_Text = ""
                rowPaymentMethods.ECRToken.SessionNumber = ECRTokensSesson_Text
                ' The object is added only after all of its fields are filled, so the list order
                ' follows the node order.
                paymentMethodsList.Add(rowPaymentMethods)
            Next


            ' The returned list is the same instance that was built in the loop.
            paymentMethods = paymentMethodsList
            Return paymentMethods
        End Function

        ''' <summary>
        ''' Builds a table named Invoice with one row per paymentMethodDetails element across all
        ''' documents, ordered by list position and then by document order. Rows carry no link back
        ''' to their source document. An empty row list gives a table with columns but no rows.
        ''' </summary>
        Private Function BuildPaymentSignatureTable() As DataTable
            Dim invoices As New DataTable("Invoice")
            ' The columns hold the texts as they are, as the signature and token fields of
            ' paymentMethod do.
            Dim ProviderSignatureSingningAuthor As DataColumn = invoices.Columns.Add("ProviderSignatureSingningAuthor", GetType(String))
            Dim ProviderSignatureSignature As DataColumn = invoices.Columns.Add("ProviderSignatureSignature", GetType(String))
            Dim SessionNumber As DataColumn = invoices.Columns.Add("SessionNumber", GetType(String))

            Dim ip As New ConnectionProbe
            Dim ips As New ArrayList
            ip.addRandomIpsForDebugRun(ips)

            ' GetRowList is called again on each pass and again inside the body. Each element must
            ' be an XmlDocument, or the CType cast throws InvalidCastException.
            For index = 0 To Me._apiClient.GetRowList().Count - 1
                Dim providerSignatureXmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument 'Define XmlDocument
                providerSignatureXmlDoc = CType(Me._apiClient.GetRowList()(index), System.Xml.XmlDocument)
                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(providerSignatureXmlDoc.NameTable) 'Define Namespace Manager
                nsmgr.AddNamespace("xdt", "http://www.w3.org/2000/09/xmldsig#") 'Enter Namespace
                nsmgr.AddNamespace("exc", "http://www.w3.org/2001/10/xml-exc-c14n#") 'Enter Namespace
                nsmgr.AddNamespace("wsc", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd") 'Enter Namespace
                Dim ifix As Integer = 0
                ' This uses the same root-anchored path as ParsePaymentMethods, so a document
                ' whose root is not paymentMethods adds no rows.
                Dim providerSignatureNodes As Xml.XmlNodeList = providerSignatureXmlDoc.DocumentElement.SelectNodes("/paymentMethods/paymentMethodDetails", nsmgr)
                For Each providerSignatureNode As XmlNode In providerSignatureNodes
                    ' Rows.Add with no values appends a row whose columns are all DBNull. The
                    ' writes below address it as the last row, which is the one just added.
                    Dim row As DataRow = invoices.Rows.Add()
                    Dim ProviderSignatureSingningAuthor_ScHeMeName As String = "ProviderSignatureSingningAuthor"
                    Dim ProviderSignatureSingningAuthor_Scheme As XmlNode = providerSignatureNode.SelectSingleNode("providerSignature/signingAuthor", nsmgr)
                    Dim ProviderSignatureSingningAuthor_TeXt As Object = ProviderSignatureSingningAuthor_Scheme?.InnerText
                    ' A missing node stores DBNull rather than the empty string that
                    ' ParsePaymentMethods uses, so readers of the table can tell absent text from
                    ' empty text.
                    If ProviderSignatureSingningAuthor_TeXt Is Nothing Then ProviderSignatureSingningAuthor_TeXt = System.DBNull.Value
                    invoices.Rows(invoices.Rows.Count - 1)(ProviderSignatureSingningAuthor_ScHeMeName) = ProviderSignatureSingningAuthor_TeXt

                    Dim ProviderSignatureSignature_ScHeMeName As String = "ProviderSignatureSignature"
                    Dim ProviderSignatureSignature_Scheme As XmlNode = providerSignatureNode.SelectSingleNode("providerSignature/signature", nsmgr)
                    Dim ProviderSignatureSignature_Text As Object = ProviderSignatureSignature_Scheme?.InnerText
                    If ProviderSignatureSignature_Text Is Nothing Then ProviderSignatureSignature_Text = System.DBNull.Value
                    invoices.Rows(invoices.Rows.Count - 1)(ProviderSignatureSignature_ScHeMeName) = ProviderSignatureSignature_Text

                    Dim SessionNumber_ScHeMeName As String = "SessionNumber"
                    ' Only the session number is taken from ECRtoken. Its signing author has no
                    ' column in this table.
                    Dim SessionNumber_Scheme As XmlNode = providerSignatureNode.SelectSingleNode("ECRtoken/sessionNumber", nsmgr)
                    Dim SessionNumber_Text As Object = SessionNumber_Scheme?.InnerText
                    If SessionNumber_Text Is Nothing Then SessionNumber_Text = System.DBNull.Value
                    invoices.Rows(invoices.Rows.Count - 1)(SessionNumber_ScHeMeName) = SessionNumber_Text
                Next
            Next


            Return invoices
        End Function

    End Class

End Namespace
