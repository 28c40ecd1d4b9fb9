' The trades the Rabobank file lists without units and price, for the user to complete: a modal form
' built in code. The caller adds a row per trade to DataGridView1 (date, ticker, FITID, units, price,
' fees, total, memo), shows it, and on OK reads the rows back.
Public Class transfers
    Inherits Form

    Public ReadOnly DataGridView1 As New DataGridView With {.Name = "DataGridView1", .Dock = DockStyle.Fill,
        .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    Public Sub New()
        Text = "Complete the trades' units and price"
        ClientSize = New Size(760, 300)
        ShowInTaskbar = False
        For Each col As String In {"Date", "Ticker", "FITID", "Units", "Price", "Fees", "Total", "Memo"}
            DataGridView1.Columns.Add(col, col)
        Next
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK}
        buttons.Controls.AddRange({btnCancel, btnOK})
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange({DataGridView1, buttons})
    End Sub
End Class
