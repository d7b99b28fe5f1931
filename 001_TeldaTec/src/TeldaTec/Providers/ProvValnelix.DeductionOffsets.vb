' Builds a JSON property that reports the invoice's deduction and withholding offset. It totals
' deduction, withheld, stamp duty, fee and other-tax amounts, either from the lines of the invoice
' object when its lineData flag is set or from the invoiceDetails nodes of the XML text. The
' deduction and withheld totals are turned into a short label text. Only for B2G invoices with a
' positive combined total is one offset object placed in the returned array.
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports TeldaTec.MyDataApi.SendInvoices

Namespace TeldaTec.Providers
    Partial Public Class ProvValnelix
        ''' <summary>
        ''' XmlLoc is parsed as XML text by XDocument.Parse, so it must hold markup rather than a
        ''' file path, and malformed input throws before any totals are computed.
        ''' </summary>
        Private Function BuildValnelixTaxProperty(XmlLoc As String, InvTemp As invoice, baseData As valnelixData) As JProperty

            Dim myDeductionsAmount As Double = 0
            Dim mywithheldAmount As Double = 0
            Dim mystampDutyAmount As Double = 0
            Dim myfeesAmount As Double = 0
            Dim myotherTaxesAmount As Double = 0
            Dim myGoods As Double = 0
            Dim myServices As Double = 0

            Dim xdoc As XDocument = XDocument.Parse(XmlLoc)
            ' The parsed document is reloaded into an XmlDocument through a reader so that XPath
            ' queries with a namespace manager can run against it.
            Dim reader As XmlReader = xdoc.CreateReader()
            Dim doc As New XmlDocument
            doc.Load(reader)
            Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
            nsmgr.AddNamespace("ns", "http://www.aade.gr/myDATA/invoice/v1.0")
            nsmgr.AddNamespace("myData", "https://www.aade.gr/myDATA/invoice/v1.0/PaymentMethodDetailType")
            nsmgr.AddNamespace("itm", "http://www.aade.gr/myDATA/incomeClassificaton/v1.0/ExpensesClassificationType")


            ' The descendant axis collects invoiceDetails elements at any depth, and their prefix
            ' must match the registered ns namespace or no lines are found.
            Dim ListOflines As XmlNodeList = doc.DocumentElement.SelectNodes("descendant::ns:invoiceDetails", nsmgr)

            Dim xmlValue As String
            If InvTemp.elements.lineData Then

                For Each x In InvTemp.lines
                    ' Rounding after each addition keeps every running total at two decimals, so
                    ' 0.1 plus 0.2 is stored as 0.3.
                    myDeductionsAmount = Math.Round(myDeductionsAmount + x.deductionsAmount, 2)
                    mywithheldAmount = Math.Round(mywithheldAmount + x.withheldAmount, 2)
                    mystampDutyAmount = Math.Round(mystampDutyAmount + x.stampDutyAmount, 2)
                    myfeesAmount = Math.Round(myfeesAmount + x.feesAmount, 2)
                    myotherTaxesAmount = Math.Round(myotherTaxesAmount + x.otherTaxesAmount, 2)
                Next

                For Each inv As XmlNode In ListOflines
                    myGoods += GetNodeValue(inv.SelectSingleNode("ns:netValue", nsmgr))
                    myServices += GetNodeValue(inv.SelectSingleNode("ns:vatAmount", nsmgr))

                Next
            Else
                For Each inv As XmlNode In ListOflines
                    myGoods += GetNodeValue(inv.SelectSingleNode("ns:netValue", nsmgr))
                    myServices += GetNodeValue(inv.SelectSingleNode("ns:vatAmount", nsmgr))
                    ' The self predicate makes each amount count only on lines that have an
                    ' incomeClassification child, and other lines yield Nothing for GetNodeValue.
                    myDeductionsAmount += GetNodeValue(inv.SelectSingleNode("self::*[ns:incomeClassification]/ns:deductionsAmount", nsmgr))
                    mywithheldAmount += GetNodeValue(inv.SelectSingleNode("self::*[ns:incomeClassification]/ns:withheldAmount", nsmgr))
                    mystampDutyAmount += GetNodeValue(inv.SelectSingleNode("self::*[ns:incomeClassification]/ns:stampDutyAmount", nsmgr))
                    myfeesAmount += GetNodeValue(inv.SelectSingleNode("self::*[ns:incomeClassification]/ns:feesAmount", nsmgr))
                    myotherTaxesAmount += GetNodeValue(inv.SelectSingleNode("self::*[ns:incomeClassification]/ns:otherTaxesAmount", nsmgr))
                Next
            End If

            xmlValue = ""

            ' The first positive amount takes one prefix string and a later one takes another
            ' appended after it, so with deductions at 0 and withheld at 5.5, only the first-form
            ' withheld prefix followed by 5.5 is produced.
            If Math.Round(myDeductionsAmount, 2) > 0 Then
                If xmlValue = "" Then
                    xmlValue = StringTable.GetString(257792) & Math.Round(myDeductionsAmount, 2)
                Else
                    xmlValue = xmlValue & StringTable.GetString(257817) & Math.Round(myDeductionsAmount, 2)
                End If
            End If

            If Math.Round(mywithheldAmount, 2) > 0 Then
                If xmlValue = "" Then
                    xmlValue = StringTable.GetString(257848) & Math.Round(mywithheldAmount, 2)
                Else
                    xmlValue = xmlValue & StringTable.GetString(257869) & Math.Round(mywithheldAmount, 2)
                End If
            End If


            Dim offsetArray As JArray = New JArray
            ' With deductions of 10 and withheld of 2.5, the offset entry carries 12.5, and the
            ' label text built above goes into it.
            If baseData.extraDetails.b2g = True And Math.Round(myDeductionsAmount + mywithheldAmount, 2) > 0 Then
                offsetArray.Add(New JObject(New JProperty(StringTable.GetString(254653), StringTable.GetString(194805)),
                                            New JProperty(StringTable.GetString(19589), Math.Round(myDeductionsAmount + mywithheldAmount, 2)),
                                            New JProperty(StringTable.GetString(254751), xmlValue),
                                            New JProperty(StringTable.GetString(254709), 12.0)))

                BuildValnelixTaxProperty = New JProperty(StringTable.GetString(257896), offsetArray)
            Else
                ' Without the B2G flag or a positive total, the same property name is returned
                ' without any offset entry.
                BuildValnelixTaxProperty = New JProperty(StringTable.GetString(257896))

            End If
        End Function

    End Class
End Namespace
