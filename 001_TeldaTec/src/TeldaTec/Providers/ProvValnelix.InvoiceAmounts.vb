' Gathers amounts from an invoice XML into the dictionary that BuildInvoiceAmounts returns.
' Payment-method amounts are summed per payment type, and their VAT amounts are summed under
' MyDataTax.fpaSumKey. The VAT total from ParseVatSummary can be added on top of that. Additional
' B2G documents replace everything with amounts keyed by document ID, and a b2g invoice gets an
' empty dictionary.
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Data.SqlClient
Imports TeldaTec.MyDataApi
Imports TeldaTec.MyDataApi.SendInvoices
Imports TeldaTec.MyDataApi.GetMydataData
Imports Newtonsoft.Json.Linq
Imports System.Linq.Enumerable

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    Private Function BuildInvoiceAmounts(xmldoc As String, valnelixInfo As valnelixData, lineData As invoice) As Dictionary(Of String, Double)
        Dim aadeMarksDict As New Dictionary(Of String, Double)
        aadeMarksDict.Clear()

        ' A b2g invoice returns before the XML is parsed, so the B2G document step below never
        ' runs for it.
        If valnelixInfo.extraDetails.b2g = True Then Return aadeMarksDict

        Dim doc As XDocument = XDocument.Parse(xmldoc)
        Dim respReader As XmlReader = doc.CreateReader()
        Dim respXml As New XmlDocument()
        respXml.Load(respReader)
        ' add namespace handling
        Dim ns As New XmlNamespaceManager(respXml.NameTable)
        ns.AddNamespace("ns2", MyDataXmlNamespaces.invoicesNs)
        ns.AddNamespace("ns3", MyDataXmlNamespaces.classificationNs)
        ns.AddNamespace("ns5", MyDataXmlNamespaces.commonTypesNs)

        ' Only payment details under the root's own invoicePaymentsMethods child are read.
        Dim invnodeList As XmlNodeList = respXml.DocumentElement.SelectNodes("ns3:invoicePaymentsMethods/ns3:paymentMethodDetails", ns)

        For Each node In invnodeList
            Dim fpaKey As String = ""
            Dim fpaValue As Double = 0
            Dim suggesKey As String = MyDataTax.fpaSumKey
            Dim suggesValue As Double = 0
            ' All three reads come before any addition, so a node whose read throws adds nothing
            ' and the loop moves on.
            Try
                fpaKey = GetNodeValue(node.SelectSingleNode("ns3:type", ns))
                fpaValue = GetNodeValue(node.SelectSingleNode("ns5:amount", ns))
                suggesValue = GetNodeValue(node.SelectSingleNode("ns5:vatAmount", ns))

                ' Amounts that round to zero or below are skipped, and repeats of a type
                ' accumulate: type 3 with 10.004 and then 5 gives 15.
                If Math.Round(fpaValue, 2) > 0 Then
                    If aadeMarksDict.ContainsKey(fpaKey) Then
                        aadeMarksDict(fpaKey) = Math.Round(aadeMarksDict(fpaKey) + fpaValue, 2)
                    Else
                        aadeMarksDict.Add(fpaKey, Math.Round(fpaValue, 2))
                    End If
                End If

                If Math.Round(suggesValue, 2) > 0 Then
                    If aadeMarksDict.ContainsKey(suggesKey) Then
                        aadeMarksDict(suggesKey) = Math.Round(aadeMarksDict(suggesKey) + suggesValue, 2)
                    Else
                        aadeMarksDict.Add(suggesKey, Math.Round(suggesValue, 2))
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        ' The summary VAT is added to the payment VAT under fpaSumKey when the lineData flag is
        ' set; if the summary total is zero, the condition holds but nothing is added.
        If lineData.elements.lineData = True Or ParseVatSummary(xmldoc)(MyDataTax.fpaSumKey) = 0 Then
            Dim dict As Dictionary(Of String, Double) = ParseVatSummary(xmldoc)
            If dict(MyDataTax.fpaSumKey) > 0 Then
                If aadeMarksDict.ContainsKey(MyDataTax.fpaSumKey) Then
                    aadeMarksDict(MyDataTax.fpaSumKey) = Math.Round(aadeMarksDict(MyDataTax.fpaSumKey) + dict(MyDataTax.fpaSumKey), 2)
                Else
                    aadeMarksDict.Add(MyDataTax.fpaSumKey, Math.Round(dict(MyDataTax.fpaSumKey), 2))
                End If
            End If
        End If

        Try
            ' B2G documents discard the amounts gathered above and sum each amount by document ID;
            ' if the list is Nothing, the exception is caught and the earlier amounts are kept.
            If valnelixInfo.extraDetails.b2gAddDocs.Count > 0 Then
                aadeMarksDict.Clear()

                For i As Integer = 0 To valnelixInfo.extraDetails.b2gAddDocs.Count - 1
                    Dim b2gDoc As B2GDocs = valnelixInfo.extraDetails.b2gAddDocs(i)
                    If aadeMarksDict.ContainsKey(CStr(b2gDoc.ID)) Then
                        aadeMarksDict(CStr(b2gDoc.ID)) = Math.Round(aadeMarksDict(CStr(b2gDoc.ID)) + b2gDoc.amount, 2)
                    Else
                        aadeMarksDict.Add(CStr(b2gDoc.ID), Math.Round(b2gDoc.amount, 2))
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Return aadeMarksDict
    End Function

End Class
End Namespace
