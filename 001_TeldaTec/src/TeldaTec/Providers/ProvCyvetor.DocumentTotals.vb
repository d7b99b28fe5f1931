' Reads numeric values from an XML document and returns them rounded. The text is parsed with
' XDocument, then copied through a reader into an XmlDocument so that XPath queries with a
' namespace manager can be used. Eight пр2 child elements of the matched root are read through
' GetNodeValue. Each value is rounded to a digit count read from EmbeddedResources.
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq
Imports TeldaTec.Providers

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    Private Function LoadValues(ByVal XML_text As String) As Dictionary(Of String, Double)

        ' Sets the calling thread to the invariant culture and leaves it that way after returning,
        ' so later culture-sensitive formatting on that thread is also affected.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("")

        Dim Rez = New Dictionary(Of String, Double)
        Rez.Clear()

        Dim ItemXML As XDocument = XDocument.Parse(XML_text)

        Dim xmlReader As Xml.XmlReader = ItemXML.CreateReader()

        Dim XmlDoc = New Xml.XmlDocument()
        XmlDoc.Load(xmlReader)

        Dim mgr As XmlNamespaceManager = New XmlNamespaceManager(XmlDoc.NameTable)

        mgr.AddNamespace("пр2", "http://schemas.example/xsd/1.0.00")
        mgr.AddNamespace("пр", "https://portal.example/gpoPortal/data/document_format/OilMonth.xsd")
        mgr.AddNamespace("", "")

        ' This path is absolute, so it matches at most the single root element, and only when that
        ' element has this name in the пр namespace.
        Dim xPath As String = "/пр:ОснЗатрНефть"

        Dim NodeNefty As System.Xml.XmlNodeList = XmlDoc.DocumentElement.SelectNodes(xPath, mgr)

        For Each xnnn As System.Xml.XmlNode In NodeNefty

            Dim aaa = GetNodeValue(xnnn.SelectSingleNode("пр2:Увк", mgr))
            Dim bbb = GetNodeValue(xnnn.SelectSingleNode("пр2:Мкк", mgr))
            Dim ccc = GetNodeValue(xnnn.SelectSingleNode("пр2:Uт", mgr))
            Dim ddd = GetNodeValue(xnnn.SelectSingleNode("пр2:Он", mgr))
            Dim eee = GetNodeValue(xnnn.SelectSingleNode("пр2:Gн", mgr))
            Dim fff = GetNodeValue(xnnn.SelectSingleNode("пр2:Uс", mgr))
            Dim ggg = GetNodeValue(xnnn.SelectSingleNode("пр2:Ну", mgr))
            Dim hhh = GetNodeValue(xnnn.SelectSingleNode("пр2:Uо", mgr))

            ' Each value's number of decimal places comes from its own EmbeddedResources entry, at
            ' offsets that step by four.
            Rez.Add("", Math.Round(aaa, EmbeddedResources.ReadInt32(206660)))
            Rez.Add("", Math.Round(bbb, EmbeddedResources.ReadInt32(206664)))
            Rez.Add("", Math.Round(ccc, EmbeddedResources.ReadInt32(206668)))
            Rez.Add("", Math.Round(ddd, EmbeddedResources.ReadInt32(206672)))
            Rez.Add("", Math.Round(eee, EmbeddedResources.ReadInt32(206676)))
            Rez.Add("", Math.Round(fff, EmbeddedResources.ReadInt32(206680)))
            Rez.Add("", Math.Round(ggg, EmbeddedResources.ReadInt32(206684)))
            Rez.Add("", Math.Round(hhh, EmbeddedResources.ReadInt32(206688)))

            ' The result is assigned only inside the loop, so when the root does not match, the
            ' function returns Nothing.
            LoadValues = Rez

        Next

    End Function

End Class
End Namespace
