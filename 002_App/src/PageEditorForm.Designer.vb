Imports TenTec.Windows.iGridLib
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class PageEditorForm
    Inherits Form

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents ItemsGrid As iGrid
    Friend WithEvents UserTextBox As TextBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ItemsGrid = New iGrid()
        Me.UserTextBox = New TextBox()
        Me.SuspendLayout()
        '
        'UserTextBox
        '
        Me.UserTextBox.Location = New Point(12, 12)
        Me.UserTextBox.Name = "UserTextBox"
        Me.UserTextBox.Size = New Size(200, 20)
        '
        'ItemsGrid
        '
        Me.ItemsGrid.Cols.AddRange({"payment", "price", "total_price", "qty", "num_of_pcs", "IsFree", "czk_price"})
        Me.ItemsGrid.Location = New Point(12, 44)
        Me.ItemsGrid.Name = "ItemsGrid"
        Me.ItemsGrid.Size = New Size(660, 300)
        '
        'PageEditorForm
        '
        Me.ClientSize = New Size(684, 356)
        Me.Controls.Add(Me.ItemsGrid)
        Me.Controls.Add(Me.UserTextBox)
        Me.Name = "PageEditorForm"
        Me.Text = "PageEditorForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
