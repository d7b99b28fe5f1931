' Computes the totals, encodings and JSON used by the ProvCyvetor provider for B2G documents.
' BuildVatTotals reads amounts from the invoice XML and the cyvetor extra details and groups them
' into a dictionary. ComputeSignature turns the XML text into a hex string. BuildLineTaxProperty
' wraps an empty array in a line-element property.
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi.SendInvoices

Namespace TeldaTec.Providers
Partial Public Class ProvCyvetor

    ''' <summary>
    ''' Returns an empty dictionary unless b2g is set; otherwise sums rounded amounts by key from
    ''' the XML, then may replace them all with the additional-document amounts.
    ''' </summary>
    Private Function BuildVatTotals(ByVal xmlData As String, ByVal cyvetor As cyvetorData, ByVal inv As invoice) As Dictionary(Of String, Double)
        Dim results As New Dictionary(Of String, Double)
        results.Clear()
        If cyvetor.extraDetails.b2g = False Then Return results
        ' The XML goes through XDocument and is then loaded into an XmlDocument, so that XPath
        ' with a namespace manager can be used.
        Dim xmlDoc As XDocument = XDocument.Parse(xmlData)
        Dim xmlReader As XmlReader = xmlDoc.CreateReader
        Dim xDoc As XmlDocument = New XmlDocument
        xDoc.Load(xmlReader)
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
        nsmgr.AddNamespace("", "")
        nsmgr.AddNamespace("", "")
        nsmgr.AddNamespace("", "")
        'get child nodes of rootNode (simple loop)
        Dim nodes As XmlNodeList = xDoc.DocumentElement.SelectNodes("istream", nsmgr)
        ' Example: two istream nodes with mark "A" and net values 10.25 and 5.5 give A = 15.75,
        ' and the waste class also reaches 15.75, because each amount is added under both keys;
        ' the running total is rounded after each addition.
        For Each subnode As Object In nodes
            Dim eTot As String = ""
            Dim vNormal As Double = 0
            Dim vWaste As String = ECD_B2G_WASTE_CLASS
            Dim vCost As Double = 0
            ' Any exception on a node is swallowed, so that node adds nothing from the failing
            ' read onward and the loop continues.
            Try
                eTot = CStr(GetNodeValue(subnode.SelectSingleNode("mark", nsmgr)))
                vNormal = GetNodeValue(subnode.SelectSingleNode("net_value", nsmgr))
                vCost = GetNodeValue(subnode.SelectSingleNode("net_value", nsmgr))
                ' Amounts that round to zero or below, such as 0.004, are skipped.
                If Math.Round(vNormal, 2) > 0 Then
                    If results.ContainsKey(eTot) = True Then
                        results(eTot) = Math.Round(results(eTot) + vNormal, 2)
                    Else
                        results.Add(eTot, Math.Round(vNormal, 2))
                    End If
                End If
                If Math.Round(vCost, 2) > 0 Then
                    If results.ContainsKey(vWaste) = True Then
                        results(vWaste) = Math.Round(results(vWaste) + vCost, 2)
                    Else
                        results.Add(vWaste, Math.Round(vCost, 2))
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        ' Runs when line data is set or when the document's net total is zero, and only when
        ' LoadValues finds the totals. Only a positive net total is added to the waste class.
        Dim totalvalues As Dictionary(Of String, Double) = LoadValues(xmlData)
        ' Expects LoadValues to return a dictionary that contains totals_netValue whenever it is
        ' not Nothing.
        If totalvalues IsNot Nothing AndAlso (inv.elements.lineData = True OrElse totalvalues(totalDataTransfer.totals_netValue) = 0) Then
            If totalvalues(totalDataTransfer.totals_netValue) > 0 Then
                If results.ContainsKey(ECD_B2G_WASTE_CLASS) = True Then
                    ' Adds to the line sums rather than replacing them: a waste class of 15.75
                    ' plus a net total of 20 gives 35.75.
                    results(ECD_B2G_WASTE_CLASS) = Math.Round(results(ECD_B2G_WASTE_CLASS) + totalvalues(totalDataTransfer.totals_netValue), 2)
                Else
                    results.Add(ECD_B2G_WASTE_CLASS, Math.Round(totalvalues(totalDataTransfer.totals_netValue), 2))
                End If
            End If
        End If

        ' Any additional document discards all earlier results; amounts with a duplicate ID are
        ' summed, so ID 7 with 3.1 and 2.4 gives "7" = 5.5.
        Try
            If cyvetor.extraDetails.b2gAddDocs.Count > 0 Then
                results.Clear()
                Dim maxRows As Integer = cyvetor.extraDetails.b2gAddDocs.Count - 1
                For i As Integer = 0 To maxRows
                    Dim docs As B2GDocs = cyvetor.extraDetails.b2gAddDocs(i)
                    If results.ContainsKey(CStr(docs.ID)) = True Then
                        results(CStr(docs.ID)) = Math.Round(results(CStr(docs.ID)) + docs.amount, 2)
                    Else
                        results.Add(CStr(docs.ID), Math.Round(docs.amount, 2))
                    End If
                Next
            End If
        Catch e As Exception
        End Try

        Return results
    End Function

    ''' <summary>
    ''' Returns the UTF-8 bytes as hyphen-separated uppercase hex pairs, so "AB" gives "41-42" (3n-1
    ''' characters for n bytes); empty input gives an empty string.
    ''' </summary>
    Private Function ComputeSignature(ByVal xmlData As String) As String
        Dim myNum As String = ""
        Dim vtPayment As Byte() = {}
        vtPayment = Encoding.UTF8.GetBytes(xmlData)
        myNum = BitConverter.ToString(vtPayment)
        Return myNum
    End Function

    ''' <summary>
    ''' Both arguments are ignored, and every call returns a property named elements_lineElement
    ''' that holds an empty array.
    ''' </summary>
    Private Function BuildLineTaxProperty(line As invoiceLine, includeNode As Boolean) As JProperty
        Dim myData As New JArray
        Return New JProperty(totalDataTransfer.elements_lineElement, myData)
    End Function

End Class
End Namespace
