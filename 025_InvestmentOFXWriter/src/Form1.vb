Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The main window: the script stack that reads brokers' files into the transactions' grid, the
''' File Settings and the Save Menu that writes the grid as an OFX statement, and the top menu that
''' opens the program's dialogs.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Set once start-up is through, so the tables may be saved (SerializedTables waits for it).
    ''' Shared: the save on exit runs after the main form is closed, when Form1 is a new instance.
    ''' </summary>
    Public Shared _initializationComplete As Boolean = False
    ''' <summary>
    ''' The program's actions, one for each OFXClass builder, and "Not Applicable" for rows left out.
    ''' </summary>
    Public ReadOnly ActionCollect As New List(Of String)
    ' Each action's OFXClass builder.
    Private ReadOnly Builders As New Dictionary(Of String, String)
    ' For the builders that write the Option cell: the element it becomes, then its values.
    Private ReadOnly OptionValues As New Dictionary(Of String, String()) From {
        {"BuyStock", {"BUYTYPE", "BUY", "BUYTOCOVER"}}, {"BuyMutual", {"BUYTYPE", "BUY", "BUYTOCOVER"}},
        {"SellStock", {"SELLTYPE", "SELL", "SELLSHORT"}}, {"SellMF", {"SELLTYPE", "SELL", "SELLSHORT"}},
        {"BuyOption", {"OPTBUYTYPE", "BUYTOOPEN", "BUYTOCLOSE"}}, {"SellOption", {"OPTSELLTYPE", "SELLTOCLOSE", "SELLTOOPEN"}},
        {"SellDebt", {"SELLREASON", "CALL", "SELL", "MATURITY"}},
        {"InvIncome", {"INCOMETYPE", "DIV", "INTEREST", "CGLONG", "CGSHORT", "MISC"}}, {"ReInvest", {"INCOMETYPE", "DIV", "INTEREST", "CGLONG", "CGSHORT", "MISC"}},
        {"CloseOption", {"OPTACTION", "EXERCISE", "ASSIGN", "EXPIRE"}}, {"StockTransfer", {"POSTYPE", "LONG", "SHORT"}},
        {"PositionStock", {"POSTYPE", "LONG", "SHORT"}}, {"PositionMF", {"POSTYPE", "LONG", "SHORT"}}, {"PositionDebt", {"POSTYPE", "LONG", "SHORT"}},
        {"PositionOPT", {"POSTYPE", "LONG", "SHORT"}}, {"PositionOther", {"POSTYPE", "LONG", "SHORT"}},
        {"JournalCash", {"SUBACCTFROM", "CASH", "MARGIN", "SHORT", "OTHER"}}}
    ' The income actions' own INCOMETYPE.
    Private ReadOnly IncomeTypes As New Dictionary(Of String, String) From {
        {"DIV Income", "DIV"}, {"INT Income", "INTEREST"}, {"CG Long", "CGLONG"}, {"CG Short", "CGSHORT"}, {"MISC Income", "MISC"}}
    ' The builders that write SecAcc as SUBACCTSEC and FundAcc as SUBACCTFUND.
    Private ReadOnly SecAccBuilders As String() = {"BuyStock", "BuyMutual", "BuyDebt", "BuyOption", "BuyOther", "SellStock", "SellMF", "SellDebt", "SellOption", "SellOther",
        "InvIncome", "ReInvest", "InvExpense", "ReturnCapital", "StockSplit", "StockTransfer", "CloseOption"}
    Private ReadOnly FundAccBuilders As String() = {"BuyStock", "BuyMutual", "BuyDebt", "BuyOption", "BuyOther", "SellStock", "SellMF", "SellDebt", "SellOption", "SellOther",
        "InvIncome", "InvExpense", "ReturnCapital", "MarginInterestExp", "BankTransactions"}
    Private ReadOnly SubAccounts As String() = {"CASH", "MARGIN", "SHORT", "OTHER"}
    ' Each script's object, by its button's Tag.
    Private ReadOnly ScriptObjects As New Dictionary(Of String, Object)
    Private ReadOnly Undo As New UndoManager
    Private Splash As SplashLabel

    Public ReadOnly Property MapsTables As Dictionary(Of String, DataTable)
        Get
            Return SerializedTables.MapsDictionary
        End Get
    End Property

    Public ReadOnly Property StocksTable As DataTable
        Get
            Return SerializedTables.StockTable
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        For Each kind In {({"Stock", "BuyStock", "SellStock", "PositionStock"}), ({"Mutual Fund", "BuyMutual", "SellMF", "PositionMF"}),
                          ({"Debt", "BuyDebt", "SellDebt", "PositionDebt"}), ({"Option", "BuyOption", "SellOption", "PositionOPT"}),
                          ({"Other", "BuyOther", "SellOther", "PositionOther"})}
            Builders.Add(kind(0) & " - Buy", kind(1))
            Builders.Add(kind(0) & " - Sell", kind(2))
            For Each income In IncomeTypes.Keys
                Builders.Add(kind(0) & " - " & income, "InvIncome")
            Next
            Builders.Add(kind(0) & " - Re Invest", "ReInvest")
            Builders.Add(kind(0) & " - Expense", "InvExpense")
            Builders.Add(kind(0) & " - Return of Capital", "ReturnCapital")
            Builders.Add(kind(0) & " - Transfer", "StockTransfer")
            Builders.Add(kind(0) & " - Split", "StockSplit")
            Builders.Add(kind(0) & " - Journal", "JournalSecurity")
            Builders.Add(kind(0) & " - Position", kind(3))
        Next
        Builders.Add("Option - Close", "CloseOption")
        For Each cash In {"Cash Deposit", "Cash Withdrawal", "Cash Interest Paid", "Cash Interest Received", "Account Expense"}
            Builders.Add(cash, "BankTransactions")
        Next
        Builders.Add("Journal Cash", "JournalCash")
        Builders.Add("Margin Interest", "MarginInterestExp")
        ActionCollect.AddRange(Builders.Keys)
        ActionCollect.Add("Not Applicable")
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Splash = New SplashLabel
        Controls.Add(Splash)
        Splash.BringToFront()
        Splash.Visible = True
        Splash.StrapLine = "Loading scripts ..."
        Dim downloads As String = Path.Combine(My.Application.Info.DirectoryPath, "downloads")
        If Directory.Exists(downloads) Then
            For Each dll In Directory.GetFiles(downloads, "*.dll")
                LoadPlugins(dll, False)
            Next
        End If
        Splash.StrapLine = "Loading transactions ..."
        CurrencyBox.Items.AddRange((From c In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)
                                    Select New Globalization.RegionInfo(c.Name).ISOCurrencySymbol).Distinct.OrderBy(Function(x) x).ToArray)
        CurrencyBox.Text = New Globalization.RegionInfo(Threading.Thread.CurrentThread.CurrentCulture.Name).ISOCurrencySymbol
        AccountIDBox.Items.AddRange(SerializedTables.AccountsDictionary.Keys.ToArray)
        DataGridView1.DataSource = SerializedTables.PayLoad
        RefreshGrid()
        Splash.StrapLine = "Checking the license ..."
        Bizwrk.RunWorkerAsync()
    End Sub

    Private Sub Bizwrk_DoWork(sender As Object, e As DoWorkEventArgs) Handles Bizwrk.DoWork
        e.Result = LicenseValidator.ValidateLicense(Sub(msg) BeginInvoke(Sub() TextBox1.AppendText(msg & vbCrLf)))
    End Sub

    ''' <summary>
    ''' A licence opens the script stack; a trial opens it and offers the License dialog, whose
    ''' Cancel goes on with the trial. Otherwise the stack stays shut and the dialog's Abort ends
    ''' the program; an activation in the dialog runs this check again.
    ''' </summary>
    Private Sub Bizwrk_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles Bizwrk.RunWorkerCompleted
        Splash.Visible = False
        _initializationComplete = True
        Dim res = DirectCast(e.Result, LicenseValidator.ValidationResultData)
        TextBox1.AppendText($"[{Date.Now:s}] {res.Message} {res.ErrorDetails}".Trim & vbCrLf)
        Select Case res.Result
            Case LicenseValidator.ValidationResult.Valid
                ToolStrip1.Enabled = True
            Case LicenseValidator.ValidationResult.TrialActive
                ToolStrip1.Enabled = True
                Using lic As New License
                    lic.ShowDialog(Me)
                End Using
            Case Else
                ToolStrip1.Enabled = False
                Using lic As New License With {._cButton = "Close"}
                    If lic.ShowDialog(Me) = DialogResult.Abort Then Close()
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' Adds the buttons of a script DLL to the stack. The file is read into memory, so it stays
    ''' free for the Scripts dialog to replace. isNew is an install from the Scripts dialog: its
    ''' button is shown and remembered as shown.
    ''' </summary>
    Public Sub LoadPlugins(path As String, isNew As Boolean)
        Try
            Dim asm = Reflection.Assembly.Load(File.ReadAllBytes(path))
            For Each t In asm.GetTypes.Where(Function(x) x.IsClass AndAlso Not x.IsAbstract AndAlso x.GetInterface("IDynamic") IsNot Nothing)
                Dim script As Object = Activator.CreateInstance(t)
                Dim bt As ToolStripButton = script.GetButton(asm.FullName)
                Dim tag As String = CStr(bt.Tag)
                For Each old In ToolStrip1.Items.OfType(Of ToolStripButton).Where(Function(b) CStr(b.Tag) = tag).ToList
                    ToolStrip1.Items.Remove(old)
                Next
                If isNew AndAlso Not SerializedTables.DisplayedDictionary.ContainsKey(tag) Then SerializedTables.DisplayedDictionary.Add(tag, bt.Text)
                bt.Visible = SerializedTables.DisplayedDictionary.ContainsKey(tag) OrElse {"Generic", "QIF File", "OFX File"}.Contains(tag)
                ScriptObjects(tag) = script
                AddHandler bt.Click, AddressOf ScriptButton_Click
                ToolStrip1.Items.Add(bt)
            Next
        Catch ex As Exception
            TextBox1.AppendText($"Error loading script {IO.Path.GetFileName(path)}: {ex.Message}{vbCrLf}")
        End Try
    End Sub

    Private Sub ScriptButton_Click(sender As Object, e As EventArgs)
        Dim bt = DirectCast(sender, ToolStripButton)
        Dim fpath As String = Nothing
        ' A script with its own dialog picks its file itself.
        If Not ScriptFlag(ScriptObjects(CStr(bt.Tag)), "ownDialog") Then
            Using ofd As New OpenFileDialog With {.Title = $"iCreateOFX - Select the {bt.Tag} file"}
                If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                fpath = ofd.FileName
            End Using
        End If
        ImportFile(bt, fpath)
    End Sub

    Private Shared Function ScriptFlag(script As Object, name As String) As Boolean
        Dim field = script.GetType.GetField(name)
        Return field IsNot Nothing AndAlso CBool(field.GetValue(script))
    End Function

    ''' <summary>
    ''' The import after the file is chosen: the script reads the file into the tables, its Action
    ''' Map learns the new source codes and maps the new rows (the rows not in the grid before: some
    ''' scripts empty it first), then the grid is refreshed. A mapped action is for a row whose Action
    ''' is still its source code or Not Applicable; one the script chose stays.
    ''' </summary>
    Public Function ImportFile(bt As ToolStripButton, fpath As String) As Boolean
        For Each b In ToolStrip1.Items.OfType(Of ToolStripButton)
            b.Checked = b Is bt
        Next
        Dim tag As String = CStr(bt.Tag)
        Dim script = ScriptObjects(tag)
        Dim payLoad = SerializedTables.PayLoad
        Dim before As New HashSet(Of DataRow)(payLoad.Rows.Cast(Of DataRow))
        ' A script's own currency (some set the column's default) is not the next script's.
        payLoad.Columns("Currency").DefaultValue = New Globalization.RegionInfo(Threading.Thread.CurrentThread.CurrentCulture.Name).ISOCurrencySymbol
        Undo.RecordState(payLoad)
        TextBox1.Tag = Nothing
        ImportFile = False
        Try
            ImportFile = CBool(script.Gettrans(fpath, payLoad, SerializedTables.StockTable, TextBox1))
        Catch ex As Exception
            TextBox1.AppendText($"{tag}: {ex.Message}{vbCrLf}")
        End Try
        If Not MapsTables.ContainsKey(tag) Then
            Dim newMap As New DataTable(tag)
            newMap.Columns.Add(New DataColumn("OAction", GetType(String)) With {.Caption = "Source Action"})
            newMap.Columns.Add(New DataColumn("Action", GetType(String)) With {.Caption = "Program Action"})
            MapsTables.Add(tag, newMap)
        End If
        Dim map = MapsTables(tag)
        For Each row In payLoad.Rows.Cast(Of DataRow).Where(Function(r) Not before.Contains(r)).ToList
            Dim code = Convert.ToString(row("OAction"))
            If String.IsNullOrEmpty(code) Then Continue For
            Dim mapped = map.Rows.Cast(Of DataRow).FirstOrDefault(Function(m) CStr(m(0)) = code)
            If mapped Is Nothing Then
                map.Rows.Add(code, If(ActionCollect.Contains(CStr(row("Action"))), row("Action"), String.Empty))
            ElseIf Not String.IsNullOrEmpty(Convert.ToString(mapped(1))) AndAlso
                   (Not ActionCollect.Contains(Convert.ToString(row("Action"))) OrElse Convert.ToString(row("Action")) = "Not Applicable") Then
                row("Action") = mapped(1)
            End If
        Next
        If TypeOf TextBox1.Tag Is String AndAlso CStr(TextBox1.Tag).StartsWith("AC:") Then AccountIDBox.Text = CStr(TextBox1.Tag).Substring(3)
        If ScriptFlag(script, "sortGrid") Then payLoad.DefaultView.Sort = "tDate ASC"
        RefreshGrid()
    End Function

    ''' <summary>
    ''' Shows Currency and FX Rate only for a grid of several currencies, checks every total and has
    ''' comboWorker set the drop-downs.
    ''' </summary>
    Private Sub RefreshGrid()
        Dim multi = DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) Convert.ToString(r.Cells("Currency").Value)).Distinct.Count > 1
        DataGridView1.Columns("Currency").Visible = multi
        DataGridView1.Columns("Rate").Visible = multi
        For i = 0 To DataGridView1.Rows.Count - 1
            Checktotals(i)
        Next
        If Not comboWorker.IsBusy Then comboWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' A buy or reinvestment totals Units x Price + Fees, a sell Units x Price - Fees (absolute
    ''' values); an option's Units are contracts, each of Option1 shares when that is set. A gap up
    ''' to 0.5% of that is rounding and shows yellow, a larger one red; either way the cell's error
    ''' text gives the expected total.
    ''' </summary>
    Public Sub Checktotals(rowIndex As Integer)
        If rowIndex < 0 OrElse rowIndex >= DataGridView1.Rows.Count Then Exit Sub
        Dim row = DataGridView1.Rows(rowIndex)
        Dim cell = row.Cells("Total")
        cell.Style.BackColor = Color.Empty
        cell.ErrorText = String.Empty
        Dim builder As String = Nothing
        If Not Builders.TryGetValue(Convert.ToString(row.Cells("Action").Value), builder) Then Exit Sub
        Dim isSell = builder.StartsWith("Sell")
        If Not (isSell OrElse builder.StartsWith("Buy") OrElse builder = "ReInvest") Then Exit Sub
        Dim gross = Math.Abs(CDec(row.Cells("Units").Value) * CDec(row.Cells("Price").Value))
        If builder.EndsWith("Option") AndAlso IsNumeric(row.Cells("Option1").Value) Then gross *= CDec(row.Cells("Option1").Value)
        Dim fees = Math.Abs(CDec(row.Cells("Fees").Value))
        Dim expected = If(isSell, gross - fees, gross + fees)
        Dim gap = Math.Abs(Math.Abs(CDec(row.Cells("Total").Value)) - expected)
        If gap = 0 Then Exit Sub
        cell.Style.BackColor = If(gap <= Math.Abs(expected) * 0.005D, Color.Yellow, Color.Red)
        cell.ErrorText = $"Total should be {expected:N2} (Units x Price {If(isSell, "-", "+")} Fees)."
    End Sub

    Private Sub comboWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles comboWorker.DoWork
        ' The cells belong to the grid's thread: they are set when the worker completes.
    End Sub

    Private Sub comboWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles comboWorker.RunWorkerCompleted
        For Each row As DataGridViewRow In DataGridView1.Rows
            SetCombos(row)
        Next
    End Sub

    ''' <summary>
    ''' An action of ActionCollect gets the actions' drop-down (any other stays text until mapped),
    ''' its Option cell the values OFXClass writes from it, and its sub-account cells CASH, MARGIN,
    ''' SHORT or OTHER. An empty or foreign value takes the action's own or the first.
    ''' </summary>
    Private Sub SetCombos(row As DataGridViewRow)
        Dim action = Convert.ToString(row.Cells("Action").Value)
        If Not ActionCollect.Contains(action) Then Exit Sub
        If Not TypeOf row.Cells("Action") Is DataGridViewComboBoxCell Then ReplaceCell(row, row.Cells("Action").ColumnIndex, New DataGridViewComboBoxCell With {.DataSource = ActionCollect, .FlatStyle = FlatStyle.Flat})
        Dim builder As String = Nothing
        Builders.TryGetValue(action, builder)
        Dim values As String() = Nothing
        If builder IsNot Nothing AndAlso OptionValues.TryGetValue(builder, values) Then
            Dim own As String = Nothing
            IncomeTypes.TryGetValue(action.Split({" - "}, StringSplitOptions.None).Last, own)
            SetCombo(row, "Option", values.Skip(1).ToArray, If(own, values(1)))
        ElseIf TypeOf row.Cells("Option") Is DataGridViewComboBoxCell Then
            ReplaceCell(row, row.Cells("Option").ColumnIndex, New DataGridViewTextBoxCell)
        End If
        If SecAccBuilders.Contains(builder) Then SetCombo(row, "SecAcc", SubAccounts, "CASH")
        If FundAccBuilders.Contains(builder) Then SetCombo(row, "FundAcc", SubAccounts, "CASH")
    End Sub

    Private Shared Sub SetCombo(row As DataGridViewRow, column As String, values As String(), fill As String)
        If Not values.Contains(Convert.ToString(row.Cells(column).Value)) Then row.Cells(column).Value = fill
        Dim combo As New DataGridViewComboBoxCell With {.FlatStyle = FlatStyle.Flat}
        combo.Items.AddRange(values)
        ReplaceCell(row, row.Cells(column).ColumnIndex, combo)
    End Sub

    ''' <summary>
    ''' Puts cell in the row's place index. Mono's grid inserts an assigned cell before the old one,
    ''' which is then removed.
    ''' </summary>
    Public Shared Sub ReplaceCell(row As DataGridViewRow, index As Integer, cell As DataGridViewCell)
        row.Cells(index) = cell
        If row.Cells.Count > row.DataGridView.ColumnCount Then row.Cells.RemoveAt(index + 1)
    End Sub

    Private Sub DataGridView1_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles DataGridView1.ColumnAdded
        If SerializedTables.PayLoad.Columns.Contains(e.Column.Name) Then e.Column.HeaderText = SerializedTables.PayLoad.Columns(e.Column.Name).Caption
    End Sub

    Private Sub DataGridView1_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DataGridView1.CellBeginEdit
        Undo.RecordState(SerializedTables.PayLoad)
    End Sub

    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If e.RowIndex < 0 Then Exit Sub
        If DataGridView1.Columns(e.ColumnIndex).Name = "Action" Then SetCombos(DataGridView1.Rows(e.RowIndex))
        Checktotals(e.RowIndex)
    End Sub

    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' A drop-down's choice is committed at once, so the row follows it.
        If DataGridView1.IsCurrentCellDirty AndAlso TypeOf DataGridView1.CurrentCell Is DataGridViewComboBoxCell Then DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter
        OptionLabel.Text = String.Empty
        If e.RowIndex < 0 OrElse DataGridView1.Columns(e.ColumnIndex).Name <> "Option" Then Exit Sub
        Dim action = Convert.ToString(DataGridView1.Rows(e.RowIndex).Cells("Action").Value)
        Dim builder As String = Nothing
        Dim values As String() = Nothing
        If Builders.TryGetValue(action, builder) AndAlso OptionValues.TryGetValue(builder, values) Then
            OptionLabel.Text = $"Option for {action}: the {values(0)} element, one of {String.Join(", ", values.Skip(1))}."
        End If
    End Sub

    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
        TextBox1.AppendText($"Grid: {e.Exception.Message}{vbCrLf}")
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.Z Then
            Undo.Undo(SerializedTables.PayLoad)
        ElseIf e.Control AndAlso e.KeyCode = Keys.Y Then
            Undo.Redo(SerializedTables.PayLoad)
        Else
            Exit Sub
        End If
        e.Handled = True
        RefreshGrid()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As EventArgs) Handles ClearButton.Click
        Undo.RecordState(SerializedTables.PayLoad)
        SerializedTables.PayLoad.Clear()
        RefreshGrid()
    End Sub

    Private Sub DownloadsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DownloadsToolStripMenuItem.Click
        Using dlg As New Scripts
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ActionMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ActionMapToolStripMenuItem.Click
        Undo.RecordState(SerializedTables.PayLoad)
        Using dlg As New Actions
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub SecurityDetailsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SecurityDetailsToolStripMenuItem.Click
        Using dlg As New Stocks
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub HelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem.Click
        Using dlg As New Help
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' A chosen account brings back its Broker ID and Currency; editing them, or writing a file,
    ''' remembers them.
    ''' </summary>
    Private Sub AccountIDBox_TextChanged(sender As Object, e As EventArgs) Handles AccountIDBox.TextChanged, AccountIDBox.SelectedIndexChanged
        Dim account As Dictionary(Of String, String) = Nothing
        If SerializedTables.AccountsDictionary.TryGetValue(AccountIDBox.Text, account) Then
            BrokerIDBox.Text = account("BrokerID")
            CurrencyBox.Text = account("Currency")
        End If
    End Sub

    Private Sub RememberAccount(sender As Object, e As EventArgs) Handles BrokerIDBox.Validated, CurrencyBox.Validated
        If String.IsNullOrEmpty(AccountIDBox.Text) Then Exit Sub
        If Not AccountIDBox.Items.Contains(AccountIDBox.Text) Then AccountIDBox.Items.Add(AccountIDBox.Text)
        SerializedTables.AccountsDictionary(AccountIDBox.Text) = New Dictionary(Of String, String) From {{"BrokerID", BrokerIDBox.Text}, {"Currency", CurrencyBox.Text}}
    End Sub

    Private Sub WriteOFXButton_Click(sender As Object, e As EventArgs) Handles WriteOFXButton.Click
        Using sfd As New SaveFileDialog With {.Filter = "OFX File (*.ofx)|*.ofx", .DefaultExt = "ofx", .AddExtension = True, .Title = "iCreateOFX - Write OFX File"}
            If sfd.ShowDialog(Me) = DialogResult.OK Then
                Dim leftOut As Integer = 0
                Dim written = WriteOFX(sfd.FileName, leftOut)
                MessageBox.Show($"{written} transaction(s) written to {sfd.FileName}, {leftOut} left out.", "Write OFX", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the grid as an OFX 2 statement for the account in the File Settings. Each row goes
    ''' through the OFXClass builder of its action; Not Applicable rows, rows of other actions and
    ''' rows a builder refuses (logged) are left out and counted in leftOut. Returns the rows written.
    ''' </summary>
    Public Function WriteOFX(fileName As String, ByRef leftOut As Integer) As Integer
        RememberAccount(Nothing, EventArgs.Empty)
        Dim ofx As New OFXClass With {.Currency = CurrencyBox.Text}
        Dim transactions As New List(Of XElement), positions As New List(Of XElement), dates As New List(Of Date)
        ' Each security the written rows use: its SECID as the rows carry it, its kind and first row.
        Dim securities As New Dictionary(Of String, Tuple(Of XElement, String, Integer))
        For i = 0 To DataGridView1.Rows.Count - 1
            Dim row = DataGridView1.Rows(i)
            Dim action = Convert.ToString(row.Cells("Action").Value)
            Dim builder As String = Nothing
            If Not Builders.TryGetValue(action, builder) Then
                leftOut += 1
                Continue For
            End If
            Try
                Dim el As XElement = CallByName(ofx, builder, CallType.Method, i)
                If builder.StartsWith("Position") Then positions.Add(el) Else transactions.Add(el)
                dates.Add(CDate(row.Cells("tDate").Value))
                Dim ticker = Convert.ToString(row.Cells("Ticker").Value)
                If el.Descendants("SECID").Any AndAlso Not securities.ContainsKey(ticker) Then
                    securities.Add(ticker, Tuple.Create(New XElement(el.Descendants("SECID").First), action.Split({" - "}, StringSplitOptions.None)(0), i))
                End If
                WriteOFX += 1
            Catch ex As Exception
                TextBox1.AppendText(If(ex.InnerException, ex).Message)
                leftOut += 1
            End Try
        Next
        Dim stamp = Date.Now.ToString("yyyyMMddHHmmss")
        Dim status = Function() New XElement("STATUS", New XElement("CODE", 0), New XElement("SEVERITY", "INFO"))
        Dim statement As New XElement("INVSTMTRS",
            New XElement("DTASOF", stamp),
            New XElement("CURDEF", CurrencyBox.Text),
            New XElement("INVACCTFROM", New XElement("BROKERID", BrokerIDBox.Text), New XElement("ACCTID", AccountIDBox.Text)),
            New XElement("INVTRANLIST",
                New XElement("DTSTART", If(dates.Any, dates.Min, Date.Now).ToString("yyyyMMddHHmmss")),
                New XElement("DTEND", If(dates.Any, dates.Max, Date.Now).ToString("yyyyMMddHHmmss")),
                transactions))
        If positions.Any Then statement.Add(New XElement("INVPOSLIST", positions))
        Dim doc As New XDocument(New XDeclaration("1.0", "UTF-8", "no"),
            New XProcessingInstruction("OFX", "OFXHEADER=""200"" VERSION=""211"" SECURITY=""NONE"" OLDFILEUID=""NONE"" NEWFILEUID=""NONE"""),
            New XElement("OFX",
                New XElement("SIGNONMSGSRSV1", New XElement("SONRS", status(), New XElement("DTSERVER", stamp), New XElement("LANGUAGE", "ENG"))),
                New XElement("INVSTMTMSGSRSV1", New XElement("INVSTMTTRNRS", New XElement("TRNUID", stamp), status(), statement)),
                New XElement("SECLISTMSGSRSV1", New XElement("SECLIST", securities.Select(Function(s) SecInfo(s.Key, s.Value.Item1, s.Value.Item2, s.Value.Item3))))))
        doc.Save(fileName)
    End Function

    ''' <summary>
    ''' The security's entry in SECLIST, by the kind in its rows' action.
    ''' </summary>
    Private Function SecInfo(ticker As String, secId As XElement, kind As String, rowIndex As Integer) As XElement
        Dim stock = StocksTable.Rows.Cast(Of DataRow).First(Function(r) CStr(r("Ticker")) = ticker)
        Dim info As New XElement("SECINFO", secId, New XElement("SECNAME", stock("Name")), New XElement("TICKER", ticker))
        If Not IsDBNull(stock("Price")) Then
            info.Add(New XElement("UNITPRICE", stock("Price")))
            If Not IsDBNull(stock("PriceDate")) Then info.Add(New XElement("DTASOF", CDate(stock("PriceDate")).ToString("yyyyMMddHHmmss")))
        End If
        Dim row = DataGridView1.Rows(rowIndex)
        Select Case kind
            Case "Stock"
                Return New XElement("STOCKINFO", info)
            Case "Mutual Fund"
                Return New XElement("MFINFO", info)
            Case "Debt"
                Return New XElement("DEBTINFO", info, New XElement("PARVALUE", 1000), New XElement("DEBTTYPE", "COUPON"))
            Case "Option"
                Return New XElement("OPTINFO", info,
                                    New XElement("OPTTYPE", row.Cells("Option3").Value),
                                    New XElement("STRIKEPRICE", row.Cells("Option2").Value),
                                    New XElement("DTEXPIRE", CDate(row.Cells("dtExpire").Value).ToString("yyyyMMddHHmmss")),
                                    New XElement("SHPERCTRCT", row.Cells("Option1").Value))
            Case Else
                Return New XElement("OTHERINFO", info)
        End Select
    End Function

    ''' <summary>
    ''' A picture of a form, scaled to the given size.
    ''' </summary>
    Public Function GetFormImage(frm As Form, width As Integer, height As Integer) As Bitmap
        Using full As New Bitmap(frm.Width, frm.Height)
            frm.DrawToBitmap(full, New Rectangle(Point.Empty, frm.Size))
            Return New Bitmap(full, width, height)
        End Using
    End Function

    Public Function GetEncoderInfo(mimeType As String) As Imaging.ImageCodecInfo
        Return Imaging.ImageCodecInfo.GetImageEncoders.FirstOrDefault(Function(c) c.MimeType = mimeType)
    End Function
End Class
