' Turns an invoice XML text into one JSON property that holds eleven amount fields. The text is
' parsed and copied into an XmlDocument with a namespace manager. The first node matched by an
' XPath expression then supplies the net, discount and tax amounts. When all of those amounts are
' zero, totals from ComputeInvoiceTotals on invoiceData are used in their place. The b2g flag of
' details and the type of the first payment then adjust the amounts before they are written into a
' JObject, and the calling thread's culture is changed as a side effect.
Imports System.Globalization
Imports System.Threading
Imports System.Xml
Imports TeldaTec.MyDataApi.SendInvoices
Imports Newtonsoft.Json.Linq
Imports Singletons

Namespace TeldaTec.Providers
    Partial Public Class ProvValnelix
        ''' <summary>
        ''' When no node matches, the function returns the placeholder property created first,
        ''' unchanged.
        ''' </summary>
        Private Function BuildInvoiceDetailProperty(ByVal xmlText As String,
                                                    ByVal invoiceData As invoice,
                                                    ByVal details As extraDetails) As JProperty
            ' The culture is set on the current thread rather than just this call, so it stays in
            ' effect after the function returns and governs later culture-sensitive parsing and
            ' formatting on that thread.
            Thread.CurrentThread.CurrentCulture = New CultureInfo(StringTable.GetString(7948))
            ' This placeholder uses the same name argument as the wrapper built at the end and is
            ' returned as it is when the loop never runs.
            Dim oMainJson As JProperty = New JProperty(b("eJwdyUEOgjAQQNGrNLPHDVWQxEBCMOUAHqCxow6WwbSI4fathP/+v1p3tXaQpiVFGE3KiogkxNz6xMhp3iES97wM/PCEEiPRcl4d4MgjiVHkERq/q4MwxbxDXXB8UFsFxg/QUriWrm/RahpSea6MbkgFKy3svEAwUVB8jF7egnjf2lszjoXCBATX2PKPbkQNeFMdz7kS79SkKTxZYMDC7RzJYBMtpSGShTucg5lvx/OEffnHH/yhzNgAZJFGSC8yea8bw69XFqQV+jszQlW1YLjQA8n79s9wMEoHN+C98+3vl4VoIi/k/O2UffIU1AjxmHxBia6gL07Qi1kRXlkCv4d/K1kdXFu7TutMo78rOiwovIZ/Vqh0NHwnma5T/Lztk70RFCWl1ECmoBjkHxSz0Rs="))
            ' Parse throws an XmlException on malformed text; the reader then streams the tree
            ' into an XmlDocument, whose SelectNodes and SelectSingleNode calls below take the
            ' namespace manager.
            Dim xDoc As XDocument = XDocument.Parse(xmlText)
            Dim reader As XmlReader = xDoc.CreateReader
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(reader)
            ' Every prefix used in the XPath expressions below must be registered here, or the
            ' selection throws an XPathException.
            Dim NSMGR As New XmlNamespaceManager(xmlDoc.NameTable)
            NSMGR.AddNamespace("paymentMethod", b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaesq7H67CycV5stGqe+shfZ++uFr5vv6raV6r6DLwMI="))
            NSMGR.AddNamespace((b("oxBC2+2f7p8A+njBldVaiMrkEnfM9OIkv/RIL7mi0MQ=")), (b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUCU0lnpBT5COCr2/laTgpuh+Pdvh2J0ErSU4oN0UJ2dT4AJv2il")))
            NSMGR.AddNamespace((b("BoouOyv5O3rBaIPC5R4fvmeYgghZkKV9jBHhXSDFeh4=")), (b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUCU0lnpBT5COCr2/laTgpt5HO6h6dvSW0/LdbcT2Yzj")))

            ' An empty result skips the loop entirely.
            Dim nodeList As XmlNodeList = xmlDoc.DocumentElement.SelectNodes((b("jw6GOSKgflgn8MdXKsefv24xwaG2A1TVriMIepilzA1j")), NSMGR)
            For Each node As XmlNode In nodeList

                ' Each amount is read from a path relative to the matched node; a path that finds
                ' nothing passes Nothing to GetNodeValue.
                Dim iDiscount As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUewhefVCE0hBqAov5r9pWdQ")), NSMGR))
                Dim iVatAmount As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUKgWR9olPnjfuv+UDo0Kzgo")), NSMGR))
                Dim iVatAmount0 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUCGhSzArk8jNlKlnOl+ZE1V")), NSMGR))
                Dim iVatAmount17 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUewhefVCE0hBqAov5r9pWdQ")), NSMGR))
                Dim iVatAmount4 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaSL3HJQ7enpWQiLc8jniOFs3")), NSMGR))
                Dim iVatAmount6 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUewhefVCE0hBqAov5r9pWdQ")), NSMGR))
                Dim iVatAmount13 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUewhefVCE0hBqAov5r9pWdQ")), NSMGR))
                Dim ipvAmount As Double = 0.0
                Dim iNetAmount As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaSOqWb/11JCMcgubGCFSgGgB")), NSMGR))
                ' This is net plus the three added amounts, minus the discount and iVatAmount, so
                ' 100 + 24 - 10 - 5 = 109. Math.Round to two digits sends midpoint values to the
                ' even digit.
                Dim MainAmount As Double = Math.Round(iNetAmount + iVatAmount17 + iVatAmount0 + iVatAmount4 - iDiscount - iVatAmount, 2)
                Dim iVatRate As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaSOqWb/11JCMcgubGCFSgGgB")), NSMGR))
                Dim ivatp0 As Double = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaVAEIKbdiC+msY6SsKWxYl3x")), NSMGR))
                ' When the first read gives zero, a second path supplies the value and ivatp0 is
                ' reset to zero.
                If iVatRate = 0.0 Then
                    iVatRate = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaVAEIKbdiC+msY6SsKWxYl3x")), NSMGR))
                    ivatp0 = 0.0
                End If

                ' Looking up a key the dictionary lacks throws KeyNotFoundException.
                Dim declinationInfo As Dictionary(Of String, Double) = ComputeInvoiceTotals(invoiceData)
                ' The fallback applies only when all five XML amounts are zero. Since each of them
                ' is zero, Math.Abs leaves the absolute dictionary value, so -3.5 becomes 3.5.
                If iDiscount = 0.0 And iVatAmount = 0.0 And iVatAmount0 = 0.0 And iVatAmount17 = 0.0 And iVatAmount4 = 0.0 Then
                    iDiscount = Math.Abs(iDiscount + declinationInfo((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaXPrVuuil9J4O0SdQvmnWh4="))))
                    iVatAmount = Math.Abs(iVatAmount + declinationInfo((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaWTgTKMp3PBahAlIsnGHOnwa"))))
                    iVatAmount0 = Math.Abs(iVatAmount0 + declinationInfo((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaUewhefVCE0hBqAov5r9pWdQ"))))
                    iVatAmount17 = Math.Abs(iVatAmount17 + declinationInfo((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaQ4OgQsxtNHdNUveIflXBsYw"))))
                    iVatAmount4 = Math.Abs(iVatAmount4 + declinationInfo(StringTable.GetString(248188)))
                    iVatRate = Math.Round(iNetAmount + iVatAmount17 + iVatAmount0 + iVatAmount4 - iDiscount - iVatAmount, 2)
                    If iVatRate = 0.0 Then
                        iVatRate = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaVAEIKbdiC+msY6SsKWxYl3x")), NSMGR))
                        ivatp0 = 0.0
                    End If
                    MainAmount = Math.Round(iNetAmount + iVatAmount17 + iVatAmount0 + iVatAmount4 - iDiscount - iVatAmount, 2)
                    ' iVatAmount13 and iVatAmount6 receive the same sum, which starts from
                    ' iVatRate and ivatp0 instead of iNetAmount.
                    iVatAmount13 = Math.Round(iVatRate + ivatp0 + iVatAmount17 + iVatAmount0 + iVatAmount4 - iDiscount - iVatAmount, 2)
                    iVatAmount6 = Math.Round(iVatRate + ivatp0 + iVatAmount17 + iVatAmount0 + iVatAmount4 - iDiscount - iVatAmount, 2)
                End If

                ' This total is captured before the b2g and payment adjustments, so those steps
                ' never change it.
                Dim IAmount_TotalIN As Double = Math.Round(iVatAmount0 + iVatAmount17 + iVatAmount4, 2)
                ' The discount and iVatAmount are folded back into the three totals and then
                ' zeroed, so the combined field written later is 0. For example, 109 with 10 and 5
                ' becomes 124.
                If details.b2g Then
                    iVatAmount6 = Math.Round(iVatAmount6 + iDiscount + iVatAmount, 2)
                    MainAmount = Math.Round(MainAmount + iDiscount + iVatAmount, 2)
                    iVatAmount13 = Math.Round(iVatAmount13 + iDiscount + iVatAmount, 2)
                    iDiscount = 0.0
                    iVatAmount = 0.0
                End If
                ' When iVatRate equals the value at this path, that value is added once more to
                ' MainAmount, so 109 + 2 = 111.
                If iVatRate = GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaVAEIKbdiC+msY6SsKWxYl3x")), NSMGR)) Then MainAmount = Math.Round(MainAmount + GetNodeValue(node.SelectSingleNode((b("lwf5uXXifV/Uk0iSZp9WwOnye3kol3v4MX693+z72sZhaVAEIKbdiC+msY6SsKWxYl3x")), NSMGR)), 2)
                ' Only the first payment is examined. When its type matches the stored integer,
                ' iVatAmount13 moves into ipvAmount and the field written from iVatAmount13
                ' becomes 0; otherwise ipvAmount stays 0.
                If invoiceData.payments.Count > 0 Then
                    Dim paymentMethod0 As paymentMethod = invoiceData.payments(0)
                    If paymentMethod0.type = EmbeddedResources.ReadInt32(210364) Then
                        ipvAmount = iVatAmount13
                        iVatAmount13 = 0.0
                    End If
                End If

                ' An upper bound of 10 gives eleven slots, and the JObject constructor throws if
                ' two property names coincide.
                Dim oo As Object() = New Object(10) {}
                oo(0) = New JProperty(StringTable.GetString(255946), CObj(ipvAmount))
                oo(1) = New JProperty(StringTable.GetString(255985), CObj(Math.Round(iDiscount + iVatAmount, 2)))
                oo(2) = New JProperty(StringTable.GetString(256038), CObj(IAmount_TotalIN))
                ' This field is always written as zero, whatever the input.
                oo(3) = New JProperty("iiaiii", CObj(0.0))
                oo(4) = New JProperty(StringTable.GetString(256085), CObj(iVatRate))
                oo(5) = New JProperty(StringTable.GetString(256134), CObj(Math.Round(iVatAmount6, 2)))
                oo(6) = New JProperty(StringTable.GetString(256185), CObj(ivatp0))
                ' This property is created with a name only and no value passed.
                oo(7) = New JProperty(StringTable.GetString(256228))
                oo(8) = New JProperty(StringTable.GetString(256311), CObj(Math.Round(MainAmount, 2)))
                oo(9) = New JProperty(StringTable.GetString(256356), CObj(Math.Round(iVatAmount13, 2)))
                oo(10) = New JProperty(StringTable.GetString(256377), CObj(EmbeddedResources.ReadDouble(210448)))
                Dim oJsonB7 As JObject = New JObject(oo)
                ' The object is wrapped under the same name argument used for the placeholder
                ' property.
                Dim oJsonB8 As JProperty = New JProperty(b("eJwdyUEOgjAQQNGrNLPHDVWQxEBCMOUAHqCxow6WwbSI4fathP/+v1p3tXaQpiVFGE3KiogkxNz6xMhp3iES97wM/PCEEiPRcl4d4MgjiVHkERq/q4MwxbxDXXB8UFsFxg/QUriWrm/RahpSea6MbkgFKy3svEAwUVB8jF7egnjf2lszjoXCBATX2PKPbkQNeFMdz7kS79SkKTxZYMDC7RzJYBMtpSGShTucg5lvx/OEffnHH/yhzNgAZJFGSC8yea8bw69XFqQV+jszQlW1YLjQA8n79s9wMEoHN+C98+3vl4VoIi/k/O2UffIU1AjxmHxBia6gL07Qi1kRXlkCv4d/K1kdXFu7TutMo78rOiwovIZ/Vqh0NHwnma5T/Lztk70RFCWl1ECmoBjkHxSz0Rs="), oJsonB7)
                oMainJson = oJsonB8
                ' The loop stops after the first matched node, so any later matches are ignored.
                Exit For
            Next
            Return oMainJson
        End Function
    End Class
End Namespace
