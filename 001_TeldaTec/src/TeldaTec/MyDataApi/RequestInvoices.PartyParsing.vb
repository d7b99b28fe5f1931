' Turns an XML response string into one issuer and one counterpart object by reading the party
' elements under the root's dataList. Both functions follow the same path: parse the text, load it
' into an XmlDocument so XPath with a namespace manager can be used, select the matching party
' elements, and copy each child element's text onto a new object from CreateIssuer or
' CreateCounterpart. Missing text fields become empty strings, and branch is parsed as an integer.
' The two functions share no state, so they can be called in any order on the same response.
Imports System.Xml

Namespace TeldaTec.MyDataApi
Partial Public Class RequestInvoices
    Private Function ParseIssuer(ByVal result As String) As issuer
        ' Starts from the object CreateIssuer builds; if no Issuer element matches, that object is
        ' returned unchanged.
        Dim issuer As issuer = CreateIssuer()
        ' XDocument.Parse throws an XmlException on malformed text, so a bad response fails here
        ' before any field is set.
        Dim docreader As XmlReader = XDocument.Parse(result).CreateReader()
        Dim doc As XmlDocument = New XmlDocument
        doc.Load(docreader)
        'Assign Namespace from root node
        Dim nspace As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)
        ' Only the namespace URIs have to match the response; these prefixes exist just for the
        ' XPath below, so a response that uses other prefixes still matches, but elements in no
        ' namespace would not.
        nspace.AddNamespace("pj", "http://schema.dalnono.el/value/1.2.1.073")
        nspace.AddNamespace("tf", "http://schema.dalnono.el/translate/1.2.1.073")
        nspace.AddNamespace("mult", "http://schema.dalnono.el/multitaxid/1.2.1.073")
        ' The path is relative to the root element, so Issuer elements must sit in a dataList
        ' directly under the root; deeper ones are not found.
        Dim nodeList = doc.DocumentElement.SelectNodes("tf:dataList/tf:Issuer", nspace)
        Dim pages As New ArrayList()
        pages.Clear()
        ' Every match overwrites the same object, so with two Issuer elements the values of the
        ' last one win.
        For Each invoiceNode As XmlNode In nodeList
            Dim vatNumber = invoiceNode.SelectSingleNode("tf:vatNumber", nspace)
            ' A missing child makes the ?. chain Nothing, and If falls back to an empty string; an
            ' empty element also gives an empty string.
            issuer.vatNumber = If(vatNumber?.InnerText.ToString(), "")
            Dim country = invoiceNode.SelectSingleNode("tf:country", nspace)
            issuer.country = If(country?.InnerText.ToString(), "")
            Dim branch = invoiceNode.SelectSingleNode("tf:branch", nspace)
            ' On failure TryParse writes 0 into branch: "12" gives 12, while "1a" or a missing
            ' element gives 0.
            Dim parsed As Boolean = Integer.TryParse(branch?.InnerText.ToString(), issuer.branch)
            Dim name = invoiceNode.SelectSingleNode("tf:name", nspace)
            issuer.name = If(name?.InnerText.ToString(), "")
            Dim street = invoiceNode.SelectSingleNode("tf:street", nspace)
            issuer.street = If(street?.InnerText.ToString(), "")
            Dim streetNo = invoiceNode.SelectSingleNode("tf:streetNo", nspace)
            issuer.streetNo = If(streetNo?.InnerText.ToString(), "")
            Dim postalCode = invoiceNode.SelectSingleNode("tf:postalCode", nspace)
            issuer.postalCode = If(postalCode?.InnerText.ToString(), "")
            Dim city = invoiceNode.SelectSingleNode("tf:city", nspace)
            issuer.city = If(city?.InnerText.ToString(), "")
            Dim documentNo = invoiceNode.SelectSingleNode("tf:documentNo", nspace)
            issuer.documentNo = If(documentNo?.InnerText.ToString(), "")
            Dim supplyAccountNo = invoiceNode.SelectSingleNode("tf:supplyAccountNo", nspace)
            issuer.supplyAccountNo = If(supplyAccountNo?.InnerText.ToString(), "")
            Dim countryDocumentId = invoiceNode.SelectSingleNode("tf:countryDocumentId", nspace)
            issuer.countryDocumentId = If(countryDocumentId?.InnerText.ToString(), "")
        Next
        Return issuer
    End Function
    Private Function ParseCounterpart(ByVal result As String) As counterpart
        ' Mirrors ParseIssuer step for step, with only the selected element name and target type
        ' differing, so a change to one field list usually needs the same change here.
        Dim counterpart As counterpart = CreateCounterpart()
        Dim docreader As XmlReader = XDocument.Parse(result).CreateReader()
        Dim doc As XmlDocument = New XmlDocument
        doc.Load(docreader)
        'Assign Namespace from root node
        Dim nspace As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)
        nspace.AddNamespace("pj", "http://schema.dalnono.el/value/1.2.1.073")
        nspace.AddNamespace("tf", "http://schema.dalnono.el/translate/1.2.1.073")
        nspace.AddNamespace("mult", "http://schema.dalnono.el/multitaxid/1.2.1.073")
        ' Counterpart elements come from the same dataList, so one response string can be passed
        ' to both functions.
        Dim nodeList = doc.DocumentElement.SelectNodes("tf:dataList/tf:Counterpart", nspace)
        Dim pages As New ArrayList()
        pages.Clear()
        For Each invoiceNode As XmlNode In nodeList
            Dim vatNumber = invoiceNode.SelectSingleNode("tf:vatNumber", nspace)
            counterpart.vatNumber = If(vatNumber?.InnerText.ToString(), "")
            Dim country = invoiceNode.SelectSingleNode("tf:country", nspace)
            counterpart.country = If(country?.InnerText.ToString(), "")
            Dim branch = invoiceNode.SelectSingleNode("tf:branch", nspace)
            ' Same rule as for the issuer: missing or non-numeric text leaves branch at 0.
            Integer.TryParse(branch?.InnerText.ToString(), counterpart.branch)
            Dim name = invoiceNode.SelectSingleNode("tf:name", nspace)
            counterpart.name = If(name?.InnerText.ToString(), "")
            Dim street = invoiceNode.SelectSingleNode("tf:street", nspace)
            counterpart.street = If(street?.InnerText.ToString(), "")
            Dim streetNo = invoiceNode.SelectSingleNode("tf:streetNo", nspace)
            counterpart.streetNo = If(streetNo?.InnerText.ToString(), "")
            Dim postalCode = invoiceNode.SelectSingleNode("tf:postalCode", nspace)
            counterpart.postalCode = If(postalCode?.InnerText.ToString(), "")
            Dim city = invoiceNode.SelectSingleNode("tf:city", nspace)
            counterpart.city = If(city?.InnerText.ToString(), "")
            Dim documentNo = invoiceNode.SelectSingleNode("tf:documentNo", nspace)
            counterpart.documentNo = If(documentNo?.InnerText.ToString(), "")
            Dim supplyAccountNo = invoiceNode.SelectSingleNode("tf:supplyAccountNo", nspace)
            counterpart.supplyAccountNo = If(supplyAccountNo?.InnerText.ToString(), "")
            Dim countryDocumentId = invoiceNode.SelectSingleNode("tf:countryDocumentId", nspace)
            counterpart.countryDocumentId = If(countryDocumentId?.InnerText.ToString(), "")
        Next
        ' With no Counterpart element the result still holds whatever CreateCounterpart set.
        Return counterpart
    End Function
End Class
End Namespace
