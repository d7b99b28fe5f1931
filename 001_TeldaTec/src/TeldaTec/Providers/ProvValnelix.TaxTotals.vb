' Builds the summary taxes property of an invoice's JSON payload from its XML document and its
' invoice object. BuildTaxTotalsProperty reads the invoice detail nodes from the XML and sums
' per-line amounts, taking them either from invoice.lines or from those nodes. It then folds fees,
' stamp duty and other taxes into a single tax entry, with info text assembled from MyDataMsg
' summary messages. The result is a JProperty named ElementName.taxes_ whose value is either an
' array holding that entry or null.
Imports System.Xml.Linq
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports TeldaTec.MyDataApi.SendInvoices
Imports TeldaTec.Code128

Namespace TeldaTec.Providers
    Partial Public Class ProvValnelix

        ''' <summary>
        ''' Expects document to be well-formed XML that uses the namespaces registered below. A
        ''' parse failure, or a detail node missing one of the queried elements, raises an exception
        ''' rather than counting as zero.
        ''' </summary>
        Private Function BuildTaxTotalsProperty(document As String, invoice As invoice, valnelixData As valnelixData) As JProperty

            Dim TotalDeductionAmount As Double = 0
            Dim TotalWithheldAmount As Double = 0
            Dim TotalStampDutyAmount As Double = 0
            Dim TotalFeesAmount As Double = 0
            Dim TotalOtherTaxes As Double = 0
            Dim totalNetValue As Double = 0
            Dim totalVatAmount As Double = 0

            ' The XML is re-read into an XmlDocument so that XPath with a namespace manager can be
            ' used. The prefixes held in ns_ must match the ones written inside the P_ path
            ' strings.
            Dim xDoc As XDocument = XDocument.Parse(document)
            Dim reader = xDoc.CreateReader()
            Dim pardesXml As XmlDocument = New XmlDocument()
            pardesXml.Load(reader)
            Dim xmlManager As XmlNamespaceManager = New XmlNamespaceManager(pardesXml.NameTable)
            xmlManager.AddNamespace(ns_.inv, ns.v1)
            xmlManager.AddNamespace(ns_.icls, ns.icls)
            xmlManager.AddNamespace(ns_.ecls, ns.ecls)
            Dim p As XmlNodeList = pardesXml.SelectNodes(P_.invoiceDetail, xmlManager)

            Dim nodeValue As String
            Dim Taxes As JArray
            ' With lineData set, the five tax amounts come from invoice.lines and are rounded to 2
            ' decimals after each addition. Otherwise every amount comes from the XML detail nodes
            ' and is summed unrounded.
            If invoice.elements.lineData Then

                For Each i In invoice.lines
                    TotalDeductionAmount = Math.Round(TotalDeductionAmount + i.deductionsAmount, 2)
                    TotalWithheldAmount = Math.Round(TotalWithheldAmount + i.withheldAmount, 2)
                    TotalStampDutyAmount = Math.Round(TotalStampDutyAmount + i.stampDutyAmount, 2)
                    TotalFeesAmount = Math.Round(TotalFeesAmount + i.feesAmount, 2)
                    TotalOtherTaxes = Math.Round(TotalOtherTaxes + i.otherTaxesAmount, 2)
                Next

                For Each item As XmlNode In p
                    ' XmlConvert follows XML number rules, so a decimal comma or empty text throws
                    ' instead of reading as zero.
                    totalNetValue += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineNetValue, xmlManager).InnerText)
                    totalVatAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineVatAmount, xmlManager).InnerText)
                Next
            Else
                For Each item As XmlNode In p
                    TotalDeductionAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineDeductionAmount, xmlManager).InnerText)
                    TotalWithheldAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineWithheldAmount, xmlManager).InnerText)
                    TotalStampDutyAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineStampDutyAmount, xmlManager).InnerText)
                    TotalFeesAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineFeesAmount, xmlManager).InnerText)
                    TotalOtherTaxes += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineOtherTaxesAmount, xmlManager).InnerText)
                    totalNetValue += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineNetValue, xmlManager).InnerText)
                    totalVatAmount += XmlConvert.ToDouble(item.SelectSingleNode(P_.inv_lineVatAmount, xmlManager).InnerText)
                Next

            End If


            nodeValue = ""

            ' Each amount is tested after rounding, so 0.004 counts as absent and adds no message.
            ' Messages are appended in the fixed order fees, stamp duty, other taxes.
            If Math.Round(TotalFeesAmount, 2) > 0 Then
                If nodeValue = "" Then
                    nodeValue = MyDataMsg.AddSummaryTaxesMsg(ElementName.feesAmount, CurrencyCode(Math.Round(TotalFeesAmount, 2)))
                Else
                    nodeValue += MyDataMsg.AddSummaryTaxesMsg(ElementName.feesAmount, CurrencyCode(Math.Round(TotalFeesAmount, 2)))
                End If
            End If

            If Math.Round(TotalStampDutyAmount, 2) > 0 Then
                If nodeValue = "" Then
                    nodeValue = MyDataMsg.AddSummaryTaxesMsg(ElementName.stampDutyAmount, CurrencyCode(Math.Round(TotalStampDutyAmount, 2)))
                Else
                    nodeValue += MyDataMsg.AddSummaryTaxesMsg(ElementName.stampDutyAmount, CurrencyCode(Math.Round(TotalStampDutyAmount, 2)))
                End If
            End If

            If Math.Round(TotalOtherTaxes, 2) > 0 Then
                If nodeValue = "" Then
                    nodeValue = MyDataMsg.AddSummaryTaxesMsg(ElementName.otherTaxesAmount, CurrencyCode(Math.Round(TotalOtherTaxes, 2)))
                Else
                    nodeValue += MyDataMsg.AddSummaryTaxesMsg(ElementName.otherTaxesAmount, CurrencyCode(Math.Round(TotalOtherTaxes, 2)))
                End If
            End If

            Taxes = New JArray
            ' Example: fees 1.234, stamp duty 2.5 and other 0 give underlyingValue
            ' Math.Round(3.734, 2) = 3.73, with info holding only the fees and stamp-duty
            ' messages.
            If Math.Round(TotalFeesAmount + TotalStampDutyAmount + TotalOtherTaxes, 2) > 0 Then
                Dim jt As JArray = Taxes
                ' All three kinds collapse into one entry under Fixed.OtherTaxesTypeCode.
                ' taxAmount is fixed at 0.0, and the type, category and laography fields are sent
                ' as JSON null.
                jt.Add(New JObject(New JProperty(ElementName.taxType, Fixed.OtherTaxesTypeCode), New JProperty(ElementName.underlyingValue, Math.Round(TotalFeesAmount + TotalStampDutyAmount + TotalOtherTaxes, 2)), New JProperty(ElementName.info, nodeValue), New JProperty(ElementName.type, Nothing), New JProperty(ElementName.taxAmount, 0.0), New JProperty(ElementName.taxCategory, Nothing), New JProperty(ElementName.laographyCategory, Nothing)))
                Return New JProperty(ElementName.taxes_, New JArray(Taxes))
            Else
                ' With nothing to report, the property is still emitted, with a null value rather
                ' than an empty array.
                Return New JProperty(ElementName.taxes_, Nothing)

            End If

        End Function


    End Class

End Namespace
