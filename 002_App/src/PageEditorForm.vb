Imports TenTec.Windows.iGridLib
Imports System.Data.SqlClient
Partial Public NotInheritable Class PageEditorForm
    Inherits Form
    Dim serverName As String
    Dim databaseName As String
    Private Function ApplyPaymentPrice(paymentText As String, priceTable As DataTable, Optional rowIndex As Integer = -1) As Boolean
        If rowIndex = -1 Then rowIndex = ItemsGrid.CurrentRow.Index
        Dim paymentCode As String = GetPaymentCode(paymentText), totalPrice As String = GetPaymentTotal(paymentCode), prices As DataTable = priceTable
        Dim match As DataRow = prices.AsEnumerable.FirstOrDefault(Function(r) r("payment_code").ToString = paymentCode AndAlso r("total_price").ToString = totalPrice)
        If match Is Nothing Then match = prices.AsEnumerable.Where(Function(r) r("payment_code").ToString = paymentCode).FirstOrDefault(Function(r) r("total_price").ToString = totalPrice)
        If Not match Is Nothing Then
            ItemsGrid.Cells(rowIndex, "price").Value = match.Field(Of String)("price")
            ItemsGrid.Cells(rowIndex, "total_price").Value = match.Field(Of String)("total_price")
            ItemsGrid.Cells(rowIndex, "qty").Value = match.Field(Of String)("qty")
            ItemsGrid.Cells(rowIndex, "num_of_pcs").Value = match.Field(Of String)(StringTable.GetString(2657))
            ItemsGrid.Cells(rowIndex, "num_of_pcs").Value = NormalizeQuantity(ItemsGrid.Cells(rowIndex, "num_of_pcs").Value)
            ItemsGrid.Cells(rowIndex, StringTable.GetString(2686)).Value = match.Field(Of String)(StringTable.GetString(2703))
            ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Value = match.Field(Of String)(StringTable.GetString(2735))
            If ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Text = StringTable.GetString(2525) Then ItemsGrid.Cells(rowIndex, StringTable.GetString(2722)).Value = ""
            Return CBool(ConstantTable.GetValue(2392))
        Else
            ItemsGrid.Cells(rowIndex, "price").Value = ""
            ItemsGrid.Cells(rowIndex, "total_price").Value = ""
            ItemsGrid.CurrentRow.Cells("IsFree").Value = CBool(ConstantTable.GetValue(2396))
            ItemsGrid.CurrentRow.Cells("czk_price").Value = CBool(ConstantTable.GetValue(2400))
            Return CBool(ConstantTable.GetValue(2404))
        End If
    End Function
    Private Function RegisterEditRecord() As Boolean
        Dim result As Boolean = CBool(ConstantTable.GetValue(2408))
        Dim connection As New SqlConnection
        With connection
            .ConnectionString = StringTable.GetString(2768) & DecodeValue(ConstantTable.GetValue(2424), serverName) & StringTable.GetString(2982) & DecodeValue(ConstantTable.GetValue(2436), databaseName) & StringTable.GetString(3003)
        End With
        Dim cmd As New SqlCommand
        cmd.Connection = connection
        Try
            Dim reader As SqlDataReader
            Dim exists As Boolean = False
            cmd.CommandText = StringTable.GetString(3195) & NullHolder.NullValueHolder.Current.Page.Code & StringTable.GetString(3284)
            connection.Open()
            reader = cmd.ExecuteReader()
            If reader.HasRows Then exists = True
            connection.Close()
            If exists = False Then
                With cmd
                    .CommandText = StringTable.GetString(3287) & NullHolder.NullValueHolder.Current.Page.Code & StringTable.GetString(3406) & UserTextBox.Text & StringTable.GetString(3406) & Format(Now, StringTable.GetString(3415)) & StringTable.GetString(3436)
                End With
                connection.Open()
                cmd.ExecuteNonQuery()
                connection.Close()
            ElseIf exists Then
                With cmd
                    .CommandText = StringTable.GetString(3441) & Format(Now, StringTable.GetString(3415)) & StringTable.GetString(3504) & NullHolder.NullValueHolder.Current.Page.Code & StringTable.GetString(3284)
                End With
                connection.Open()
                cmd.ExecuteNonQuery()
                connection.Close()
                result = CBool(ConstantTable.GetValue(2512))
            End If
        Catch ex As Exception
            connection.Close()
        End Try
        Return result
    End Function
End Class
