Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Namespace TeldaTec.Providers
Partial Public Class ProvValnelix

    ''' <summary>
    ''' Stand-in: the texts passed here are encrypted with a key that is not part of these sources,
    ''' so, like the other hidden values, each answers String.Empty.
    ''' </summary>
    Private Function b(ByVal encrypted As String) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Empties a result before the caller fills it.
    ''' </summary>
    Private Sub ClearResult(ByVal result As Dictionary(Of String, String))
        result.Clear()
    End Sub

    ''' <summary>
    ''' The QR code of the transaction's address (aade False) or of its tax-office address (aade True).
    ''' </summary>
    Private Function CreateQRImage(ByVal size As Integer, ByVal aade As Boolean) As Image
        Return ProviderQR.Render(If(aade, _qrAadeUrl, _qrUrl), size)
    End Function

    ''' <summary>
    ''' An amount as note text: two decimals and the euro sign, as the line descriptions write it.
    ''' </summary>
    Private Function CurrencyCode(ByVal amount As Double) As String
        Return Format(amount, "0.00") & " €"
    End Function

    ' The provider's invoice exchange past the myDATA send, and its invoice and delivery-note
    ' requests: what they send and to which address is nowhere in these sources, so each job
    ' stops here.
    Private Function cacheInvoice(ByVal mark As String) As String
        Throw ProviderSettings.NotInSources("The provider's invoice cache")
    End Function

    Private Function getMydataParams(ByVal responseXml As String, ByVal valnelixData As MyDataApi.SendInvoices.valnelixData) As String
        Throw ProviderSettings.NotInSources("The provider's invoice parameters")
    End Function

    Private Function parseInvoiceResponse(ByVal inv As MyDataApi.SendInvoices.invoice, ByVal responseXml As String, ByVal valnelixData As MyDataApi.SendInvoices.valnelixData, ByVal user As String, ByVal key As String) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's invoice request")
    End Function

    Private Function getInvoice_morePreviews(ByVal uid As String, ByVal user As String, ByVal key As String) As Object
        Throw ProviderSettings.NotInSources("The provider's invoice preview request")
    End Function

    Private Function cancelAPIdeliveryNote(ByVal vatNumber As String, ByVal mark As String) As Dictionary(Of String, String)
        Throw ProviderSettings.NotInSources("The provider's delivery-note cancel request")
    End Function

#Region "Names of the provider's JSON fields and of the myDATA document's parts"

    ' JSON field names hold their own name.
    Private NotInheritable Class ElementName
        Friend Const feesAmount As String = "feesAmount"
        Friend Const stampDutyAmount As String = "stampDutyAmount"
        Friend Const otherTaxesAmount As String = "otherTaxesAmount"
        Friend Const taxType As String = "taxType"
        Friend Const underlyingValue As String = "underlyingValue"
        Friend Const info As String = "info"
        Friend Const type As String = "type"
        Friend Const taxAmount As String = "taxAmount"
        Friend Const taxCategory As String = "taxCategory"
        Friend Const laographyCategory As String = "laographyCategory"
        Friend Const taxes_ As String = "taxes"
    End Class

    Private NotInheritable Class Fixed
        ' myDATA's tax type of other taxes.
        Friend Const OtherTaxesTypeCode As Integer = 3
    End Class

    Private NotInheritable Class MyDataTax
        Friend Const fpaSumKey As String = "fpaSumKey"
    End Class

    Private NotInheritable Class MyDataMsg
        ''' <summary>
        ''' One entry of the taxes note: the element's name and its amount.
        ''' </summary>
        Friend Shared Function AddSummaryTaxesMsg(ByVal elementName As String, ByVal amount As String) As String
            Return elementName & ": " & amount & "; "
        End Function
    End Class

    ' The myDATA invoice document's namespaces (as written out in ProvValnelix.VatSummaryAndPayments
    ' and ProvValnelix.DeductionOffsets), their prefixes and the paths of a line's amounts.
    Private NotInheritable Class ns
        Friend Const v1 As String = "http://www.aade.gr/myDATA/invoice/v1.0"
        Friend Const icls As String = "https://www.aade.gr/myDATA/incomeClassificaton/v1.0"
        Friend Const ecls As String = "https://www.aade.gr/myDATA/expensesClassificaton/v1.0"
    End Class

    Private NotInheritable Class ns_
        Friend Const inv As String = "inv"
        Friend Const icls As String = "icls"
        Friend Const ecls As String = "ecls"
    End Class

    Private NotInheritable Class P_
        Friend Const invoiceDetail As String = "//inv:invoiceDetails"
        Friend Const inv_lineNetValue As String = "inv:netValue"
        Friend Const inv_lineVatAmount As String = "inv:vatAmount"
        Friend Const inv_lineDeductionAmount As String = "inv:deductionsAmount"
        Friend Const inv_lineWithheldAmount As String = "inv:withheldAmount"
        Friend Const inv_lineStampDutyAmount As String = "inv:stampDutyAmount"
        Friend Const inv_lineFeesAmount As String = "inv:feesAmount"
        Friend Const inv_lineOtherTaxesAmount As String = "inv:otherTaxesAmount"
    End Class

    Private NotInheritable Class MyDataXmlNamespaces
        Friend Const invoicesNs As String = ns.v1
        Friend Const classificationNs As String = ns.icls
        Friend Const commonTypesNs As String = "https://www.aade.gr/myDATA/commonTypes/v1.0"
    End Class

    Private NotInheritable Class ActionNames
        Friend Const SendDocTypes As String = "SendDocTypes"
    End Class

    Private NotInheritable Class MyDataOptions
        Friend Const nsKey As String = "ns"
        ' The namespace of each action's document.
        Friend Shared ReadOnly AadeActionsUrl As New Dictionary(Of String, String) From {{ActionNames.SendDocTypes, ns.v1}}
    End Class

    Private Const XPathTaxTotals As String = "//ns:taxesTotals"

#End Region

#Region "Database and JSON helpers of fixNegativeLines"

    Private NotInheritable Class Dbc
        ''' <summary>
        ''' The provider's database is not part of these sources: no connection string is known.
        ''' </summary>
        Friend Shared ReadOnly Property GetMyDConString As String = String.Empty

        Friend Shared Sub ExecuteTransaction(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String)
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using transaction As SqlTransaction = connection.BeginTransaction()
                    Using command As New SqlCommand(commandText, connection, transaction)
                        command.CommandType = commandType
                        command.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                End Using
            End Using
        End Sub

        Friend Shared Function GetTable(ByVal connectionString As String, ByVal commandText As String) As DataTable
            Dim table As New DataTable
            Using adapter As New SqlDataAdapter(commandText, connectionString)
                adapter.Fill(table)
            End Using
            Return table
        End Function
    End Class

    Private NotInheritable Class tb
        ''' <summary>
        ''' Fills the table's empty cells: "" in text columns, 0 in the others.
        ''' </summary>
        Friend Shared Sub FillTE(ByVal table As DataTable)
            For Each row As DataRow In table.Rows
                For Each column As DataColumn In table.Columns
                    If IsDBNull(row(column)) Then row(column) = If(column.DataType Is GetType(String), CObj(""), CObj(0))
                Next
            Next
        End Sub
    End Class

    Private NotInheritable Class tc
        ''' <summary>
        ''' A property's value; Nothing for a missing property.
        ''' </summary>
        Friend Shared Function NvlItem(ByVal item As JProperty) As Object
            If item Is Nothing Then Return Nothing
            Return item.Value
        End Function
    End Class

    Private NotInheritable Class pc
        ''' <summary>
        ''' The array to send: a copy of the given one.
        ''' </summary>
        Friend Shared Function getJarray(ByVal items As JArray) As JArray
            Return New JArray(items)
        End Function
    End Class

    Private NotInheritable Class Classes
        Friend NotInheritable Class utils
            Friend Shared Sub ClearList(ByVal list As IList)
                list.Clear()
            End Sub

            Friend Shared Sub LogError(ByVal ex As Exception)
                Trace.TraceError(ex.ToString())
            End Sub
        End Class
    End Class

#End Region

End Class
End Namespace
