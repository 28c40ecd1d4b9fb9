' The Vanguard script's ticker dialog, a small modal form built in code. dsource holds one "name," entry
' per new fund; the user types each fund's ticker, and OK completes the entries in place to
' "name,TICKER" (the caller reads the array back after ShowDialog). Cancel leaves them as they were.
Public Class Ticker
    Inherits Form

    Public dsource As String()

    Private ReadOnly dgvTickers As New DataGridView With {.Name = "dgvTickers", .Location = New Point(12, 12), .Size = New Size(400, 160),
        .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK,
        .Location = New Point(256, 180), .Size = New Size(75, 23)}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel,
        .Location = New Point(337, 180), .Size = New Size(75, 23)}

    Public Sub New()
        Text = "Enter the tickers of the new funds"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(424, 215)
        AcceptButton = btnOK
        CancelButton = btnCancel
        dgvTickers.Columns.Add("Fund", "Fund")
        dgvTickers.Columns.Add("Ticker", "Ticker")
        dgvTickers.Columns("Fund").ReadOnly = True
        Controls.AddRange({dgvTickers, btnOK, btnCancel})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        For Each entry In If(dsource, {})
            dgvTickers.Rows.Add(entry.Substring(0, entry.LastIndexOf(","c)), entry.Substring(entry.LastIndexOf(","c) + 1))
        Next
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            dgvTickers.EndEdit()
            For i = 0 To dsource.Length - 1
                dsource(i) = $"{dgvTickers.Rows(i).Cells("Fund").Value},{dgvTickers.Rows(i).Cells("Ticker").Value}"
            Next
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
