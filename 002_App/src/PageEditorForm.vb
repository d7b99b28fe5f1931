Imports TenTec.Windows.iGridLib
Imports System.Data.SqlClient
Partial Public NotInheritable Class PageEditorForm
    Inherits Form
    Dim serverName As String
    Dim databaseName As String
    ''' <summary>
    ''' Fills the pricing cells of a grid row from the price table, keyed on the payment code taken
    ''' from paymentText; a rowIndex of -1 means the grid's current row. Each branch returns a flag
    ''' read from ConstantTable.
    ''' </summary>
    Private Function ApplyPaymentPrice(paymentText As String, priceTable As DataTable, Optional rowIndex As Integer = -1) As Boolean
        If rowIndex = -1 Then rowIndex = ItemsGrid.CurrentRow.Index
        ' The total is always read from the grid's current row, whatever rowIndex is.
        Dim paymentCode As String = GetPaymentCode(paymentText), totalPrice As String = GetPaymentTotal(paymentCode)
        ' The preferred match is a price row with both the same payment code and the same total.
        ' For "CARD - Card" with a total of "100", this is the row with payment_code "CARD" and
        ' total_price "100".
        Dim match As DataRow = priceTable.AsEnumerable.FirstOrDefault(Function(r) r("payment_code").ToString = paymentCode AndAlso r("total_price").ToString = totalPrice)
        ' If no total matches, the first price row with the code is used, so among several rows
        ' for one code the table's order decides.
        If match Is Nothing Then match = priceTable.AsEnumerable.FirstOrDefault(Function(r) r("payment_code").ToString = paymentCode)
        If Not match Is Nothing Then
            ItemsGrid.Cells(rowIndex, "price").Value = match.Field(Of String)("price")
            ItemsGrid.Cells(rowIndex, "total_price").Value = match.Field(Of String)("total_price")
            ItemsGrid.Cells(rowIndex, "qty").Value = match.Field(Of String)("qty")
            ItemsGrid.Cells(rowIndex, "num_of_pcs").Value = match.Field(Of String)(StringTable.GetString(2657))
            ' The piece count is stored as an integer: "12" becomes 12, while empty or non-numeric
            ' text becomes 0.
            ItemsGrid.Cells(rowIndex, "num_of_pcs").Value = NormalizeQuantity(ItemsGrid.Cells(rowIndex, "num_of_pcs").Value)
            ItemsGrid.Cells(rowIndex, StringTable.GetString(2686)).Value = match.Field(Of String)(StringTable.GetString(2703))
            ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Value = match.Field(Of String)(StringTable.GetString(2735))
            ' The cell is blanked when its text equals one particular table string, so that value
            ' is never shown in the grid.
            If ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Text = StringTable.GetString(2525) Then ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Value = ""
            Return CBool(ConstantTable.GetValue(2392))
        Else
            ' With no price row for the code, both prices are cleared and the two flag cells are
            ' set from ConstantTable.
            ItemsGrid.Cells(rowIndex, "price").Value = ""
            ItemsGrid.Cells(rowIndex, "total_price").Value = ""
            ItemsGrid.Cells(rowIndex, "IsFree").Value = CBool(ConstantTable.GetValue(2396))
            ItemsGrid.Cells(rowIndex, "czk_price").Value = CBool(ConstantTable.GetValue(2400))
            Return CBool(ConstantTable.GetValue(2404))
        End If
    End Function
    ''' <summary>
    ''' Registers the current page's edit record. A read checks whether a record exists; if none
    ''' does, one is inserted with the user name and current time, and otherwise the time is
    ''' updated. The result changes only on the update path.
    ''' </summary>
    Private Function RegisterEditRecord() As Boolean
        Dim result As Boolean = CBool(ConstantTable.GetValue(2408))
        Dim connection As New SqlConnection
        With connection
            ' The server and database names pass through DecodeValue and are spliced between fixed
            ' table strings.
            .ConnectionString = StringTable.GetString(2768) & DecodeValue(ConstantTable.GetValue(2424), serverName) & StringTable.GetString(2982) & DecodeValue(ConstantTable.GetValue(2436), databaseName) & StringTable.GetString(3003)
        End With
        Dim cmd As New SqlCommand
        cmd.Connection = connection
        Try
            Dim reader As SqlDataReader
            Dim exists As Boolean = False
            cmd.CommandText = StringTable.GetString(3195) & EditorContext.Session.Current.Page.Code & StringTable.GetString(3284)
            connection.Open()
            reader = cmd.ExecuteReader()
            ' Only whether any row came back matters; no values are read.
            If reader.HasRows Then exists = True
            ' Closing here lets the same command and connection be reopened for the write that
            ' follows.
            connection.Close()
            If exists = False Then
                With cmd
                    .CommandText = StringTable.GetString(3287) & EditorContext.Session.Current.Page.Code & StringTable.GetString(3406) & "@user" & StringTable.GetString(3406) & Format(Now, StringTable.GetString(3415)) & StringTable.GetString(3436)
                    ' Only the user name is sent as a parameter; the page code and timestamp are
                    ' joined into the command text.
                    .Parameters.AddWithValue("@user", UserTextBox.Text)
                End With
                connection.Open()
                cmd.ExecuteNonQuery()
                connection.Close()
            ElseIf exists Then
                With cmd
                    .CommandText = StringTable.GetString(3441) & Format(Now, StringTable.GetString(3415)) & StringTable.GetString(3504) & EditorContext.Session.Current.Page.Code & StringTable.GetString(3284)
                End With
                connection.Open()
                cmd.ExecuteNonQuery()
                connection.Close()
                result = CBool(ConstantTable.GetValue(2512))
            End If
        Catch ex As Exception
            ' Any failure closes the connection, and result keeps its initial value.
            connection.Close()
        End Try
        Return result
    End Function
    ' The price list that a payment's prices are taken from.
    Friend PriceTable As New DataTable
    Private Sub PageEditorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The result of registration is not used when the form loads.
        RegisterEditRecord()
    End Sub
    Private Sub ItemsGrid_AfterCommitEdit(sender As Object, e As iGAfterCommitEditEventArgs) Handles ItemsGrid.AfterCommitEdit
        ' Only commits in the payment column reprice a row, and they target the edited row.
        If e.ColKey = "payment" Then ApplyPaymentPrice(ItemsGrid.Cells(e.RowIndex, e.ColKey).Text, PriceTable, e.RowIndex)
    End Sub
    ' A payment is shown as "code - description"; the code is the part before the dash.
    Private Function GetPaymentCode(paymentText As String) As String
        ' "CARD - Card" gives "CARD"; text with no dash is returned whole, trimmed.
        Return paymentText.Split("-"c)(0).Trim()
    End Function
    ' The total price that the row being edited holds for the payment.
    Private Function GetPaymentTotal(paymentCode As String) As String
        Return ItemsGrid.CurrentRow.Cells("total_price").Text
    End Function
    ' A number of pieces as a whole number; anything else counts as none.
    Private Function NormalizeQuantity(value As Object) As Object
        ' CInt rounds to the nearest integer, with halves going to even: "3.6" gives 4 and "2.5"
        ' gives 2.
        If IsNumeric(value) Then Return CInt(value)
        Return 0
    End Function
    ' Decodes a stored, hidden setting. The key is not part of these sources: the text comes back as given.
    Private Function DecodeValue(key As Object, text As String) As String
        ' The key is ignored, and the text is returned unchanged.
        Return text
    End Function
End Class
