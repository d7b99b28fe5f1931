Imports App

Public Class PageEditorFormTests
    ''' <summary>
    ''' One price row for code P1 (total 250, price 125, qty 2). The columns are added without a
    ''' type, so every value is a string, and the assertions compare cell text against these
    ''' strings.
    ''' </summary>
    Private Shared Function PriceList() As DataTable
        Dim prices As New DataTable
        For Each name In {"payment_code", "total_price", "price", "qty"}
            prices.Columns.Add(name)
        Next
        prices.Rows.Add("P1", "250", "125", "2")
        Return prices
    End Function

    <Fact>
    Public Sub OpensWithItsGridAndUserBox()
        Using form As New PageEditorForm
            form.Show()
            Assert.True(form.ItemsGrid.Visible AndAlso form.UserTextBox.Visible)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CommittedPaymentWithoutPriceClearsTheRow()
        Using form As New PageEditorForm
            form.PriceTable = PriceList()
            ' A first row that is never edited, so the committed row gets index 1 and row 0 can be
            ' checked for staying unchanged.
            form.ItemsGrid.AddRow()
            Dim row = form.ItemsGrid.AddRow()
            row.Cells("price").Value = "9"
            row.Cells("IsFree").Value = True
            ' P9 has no row in the price table. The assertions expect that row's price to be
            ' emptied, its IsFree to become False, and row 0's IsFree to stay Nothing.
            form.ItemsGrid.CommitEdit(row.Index, "payment", "P9 - Card")
            Assert.Equal("", row.Cells("price").Text)
            Assert.Equal(False, row.Cells("IsFree").Value)
            Assert.Null(form.ItemsGrid.Cells(0, "IsFree").Value)
        End Using
    End Sub

    ' A price row of the payment's code is taken even where the row's total differs; the hidden
    ' column name of the number of pieces then stops the job.
    <Fact>
    Public Sub CommittedPaymentTakesThePriceOfItsCode()
        Using form As New PageEditorForm
            form.PriceTable = PriceList()
            Dim row = form.ItemsGrid.AddRow()
            row.Cells("total_price").Value = "100"
            ' The assertions after the throw show that price 125 and total 250 were copied from
            ' the P1 row, over the 100 set above, before the exception was raised.
            Assert.Throws(Of ArgumentException)(Sub() form.ItemsGrid.CommitEdit(row.Index, "payment", "P1 - Cash"))
            Assert.Equal("125", row.Cells("price").Text)
            Assert.Equal("250", row.Cells("total_price").Text)
        End Using
    End Sub
End Class
