' The currency dialog of the importing scripts (035 TDTrustCanada, 027 MorganStanley, 028 Pershing link
' this file): a small modal form built in code. The caller sets currencies (ISO codes) before ShowDialog
' and reads SelectedCurrency after it: the chosen code on OK, Nothing when none is chosen or on Cancel.
Public Class CurrencyDialog
    Inherits Form

    Public currencies As String()
    Public SelectedCurrency As String

    Private ReadOnly cbCurrency As New ComboBox With {.Name = "cbCurrency", .DropDownStyle = ComboBoxStyle.DropDownList,
        .Location = New Point(12, 30), .Size = New Size(200, 21)}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK,
        .Location = New Point(56, 64), .Size = New Size(75, 23)}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel,
        .Location = New Point(137, 64), .Size = New Size(75, 23)}

    Public Sub New()
        Text = "Currency"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(224, 99)
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange({New Label With {.Text = "Currency of the transactions:", .Location = New Point(12, 9), .AutoSize = True},
                           cbCurrency, btnOK, btnCancel})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        cbCurrency.Items.Clear()
        If currencies IsNot Nothing Then cbCurrency.Items.AddRange(currencies)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        SelectedCurrency = If(DialogResult = DialogResult.OK, TryCast(cbCurrency.SelectedItem, String), Nothing)
        MyBase.OnFormClosing(e)
    End Sub
End Class
