<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New MenuStrip()
        Me.DownloadsToolStripMenuItem = New ToolStripMenuItem()
        Me.ActionMapToolStripMenuItem = New ToolStripMenuItem()
        Me.SecurityDetailsToolStripMenuItem = New ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStrip1 = New ToolStrip()
        Me.SettingsPanel = New Panel()
        Me.FileSettingsBox = New GroupBox()
        Me.Label1 = New Label()
        Me.BrokerIDBox = New TextBox()
        Me.Label2 = New Label()
        Me.AccountIDBox = New ComboBox()
        Me.Label3 = New Label()
        Me.CurrencyBox = New ComboBox()
        Me.SaveMenuBox = New GroupBox()
        Me.WriteOFXButton = New Button()
        Me.ClearButton = New Button()
        Me.OptionLabel = New Label()
        Me.DataGridView1 = New MyDataGridView()
        Me.TextBox1 = New TextBox()
        Me.UnExcLbl = New Label()
        Me.ToolTip1 = New ToolTip(Me.components)
        Me.Bizwrk = New System.ComponentModel.BackgroundWorker()
        Me.comboWorker = New System.ComponentModel.BackgroundWorker()
        Me.MenuStrip1.SuspendLayout()
        Me.SettingsPanel.SuspendLayout()
        Me.FileSettingsBox.SuspendLayout()
        Me.SaveMenuBox.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New ToolStripItem() {Me.DownloadsToolStripMenuItem, Me.ActionMapToolStripMenuItem, Me.SecurityDetailsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.DownloadsToolStripMenuItem.Text = "Downloads"
        Me.DownloadsToolStripMenuItem.Image = My.Resources.scripts
        Me.ActionMapToolStripMenuItem.Text = "Action Map"
        Me.ActionMapToolStripMenuItem.Image = My.Resources.actions
        Me.SecurityDetailsToolStripMenuItem.Text = "Security Details"
        Me.SecurityDetailsToolStripMenuItem.Image = My.Resources.stocks
        Me.HelpToolStripMenuItem.Text = "Help"
        Me.HelpToolStripMenuItem.Image = My.Resources.help
        '
        'ToolStrip1 (the script stack)
        '
        Me.ToolStrip1.Dock = DockStyle.Left
        Me.ToolStrip1.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Enabled = False
        '
        'SettingsPanel: the File Settings and the Save Menu
        '
        Me.SettingsPanel.Controls.Add(Me.SaveMenuBox)
        Me.SettingsPanel.Controls.Add(Me.FileSettingsBox)
        Me.SettingsPanel.Dock = DockStyle.Top
        Me.SettingsPanel.Height = 80
        Me.SettingsPanel.Name = "SettingsPanel"
        Me.FileSettingsBox.Controls.AddRange(New Control() {Me.Label1, Me.BrokerIDBox, Me.Label2, Me.AccountIDBox, Me.Label3, Me.CurrencyBox})
        Me.FileSettingsBox.Dock = DockStyle.Left
        Me.FileSettingsBox.Width = 560
        Me.FileSettingsBox.Text = "File Settings"
        Me.Label1.Text = "Broker ID"
        Me.Label1.Location = New Point(10, 22)
        Me.Label1.AutoSize = True
        Me.BrokerIDBox.Location = New Point(10, 42)
        Me.BrokerIDBox.Width = 170
        Me.BrokerIDBox.Name = "BrokerIDBox"
        Me.Label2.Text = "Account ID"
        Me.Label2.Location = New Point(190, 22)
        Me.Label2.AutoSize = True
        Me.AccountIDBox.Location = New Point(190, 42)
        Me.AccountIDBox.Width = 200
        Me.AccountIDBox.Name = "AccountIDBox"
        Me.Label3.Text = "Currency"
        Me.Label3.Location = New Point(400, 22)
        Me.Label3.AutoSize = True
        Me.CurrencyBox.Location = New Point(400, 42)
        Me.CurrencyBox.Width = 80
        Me.CurrencyBox.Name = "CurrencyBox"
        Me.SaveMenuBox.Controls.AddRange(New Control() {Me.WriteOFXButton, Me.ClearButton, Me.OptionLabel})
        Me.SaveMenuBox.Dock = DockStyle.Fill
        Me.SaveMenuBox.Text = "Save Menu"
        Me.WriteOFXButton.Text = "Write OFX"
        Me.WriteOFXButton.Location = New Point(10, 38)
        Me.WriteOFXButton.Size = New Size(90, 28)
        Me.WriteOFXButton.Name = "WriteOFXButton"
        Me.ClearButton.Text = "Clear"
        Me.ClearButton.Location = New Point(106, 38)
        Me.ClearButton.Size = New Size(70, 28)
        Me.ClearButton.Name = "ClearButton"
        Me.OptionLabel.Location = New Point(186, 16)
        Me.OptionLabel.Size = New Size(420, 58)
        Me.OptionLabel.Name = "OptionLabel"
        '
        'DataGridView1 (the transactions' grid)
        '
        Me.DataGridView1.Dock = DockStyle.Fill
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        '
        'TextBox1 (the log)
        '
        Me.TextBox1.Dock = DockStyle.Bottom
        Me.TextBox1.Multiline = True
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = ScrollBars.Vertical
        Me.TextBox1.Height = 90
        Me.TextBox1.Name = "TextBox1"
        '
        'UnExcLbl (marked "T" after a crash was logged)
        '
        Me.UnExcLbl.Name = "UnExcLbl"
        Me.UnExcLbl.Visible = False
        '
        'Form1
        '
        Me.ClientSize = New Size(1100, 650)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.SettingsPanel)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.UnExcLbl)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Icon = My.Resources.FXLogo1
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "Investment OFX Writer"
        Me.MenuStrip1.ResumeLayout(False)
        Me.FileSettingsBox.ResumeLayout(False)
        Me.FileSettingsBox.PerformLayout()
        Me.SaveMenuBox.ResumeLayout(False)
        Me.SettingsPanel.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents DownloadsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ActionMapToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SecurityDetailsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents SettingsPanel As Panel
    Friend WithEvents FileSettingsBox As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents BrokerIDBox As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents AccountIDBox As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents CurrencyBox As ComboBox
    Friend WithEvents SaveMenuBox As GroupBox
    Friend WithEvents WriteOFXButton As Button
    Friend WithEvents ClearButton As Button
    Friend WithEvents OptionLabel As Label
    Friend WithEvents DataGridView1 As MyDataGridView
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents UnExcLbl As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Bizwrk As System.ComponentModel.BackgroundWorker
    Friend WithEvents comboWorker As System.ComponentModel.BackgroundWorker
End Class
