''' <summary>
''' Shows the securities in StockTable in a grid and lets the user edit them, import them from a CSV
''' file, export them (F3), delete one (Del on the first column) or purge all of them (F4). The grid
''' is created in code and added to the right panel of SplitContainer2. Deleting or purging is
''' refused while any of the affected tickers appears in PayLoad's rows. A CSV import updates rows
''' whose ticker already exists and collects the rest as StockID values, which UpdateStockTable then
''' appends, giving generated CUSIPs to rows that have none. LoadData binds and styles the grid and
''' Resizegrid sets column widths; both run after loading and after every change to the table.
''' </summary>
Public Class Stocks
    ''' <summary>
    ''' DataGridView1 is declared as a field rather than by the designer, so it can only be placed
    ''' in the panel after InitializeComponent. With AllowUserToAddRows off, new securities can only
    ''' come in through an import.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SplitContainer2.Panel2.Controls.Add(DataGridView1)
        DataGridView1.Dock = DockStyle.Fill
        DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridView1.RowHeadersVisible = False
        DataGridView1.AllowUserToResizeRows = False
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.ShowCellToolTips = False
        DataGridView1.MultiSelect = False
    End Sub
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub Stocks_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' No key does anything while the grid is empty. cnt holds the number of matching in-use
        ' tickers for F4 and Del.
        If DataGridView1.Rows.Count > 0 Then
            Dim cnt As Integer = 0
            Select Case e.KeyCode
                Case Keys.F3
                    If StockTable.Rows.Count > 0 Then
                        Dim SaveCSV As New System.Windows.Forms.SaveFileDialog
                        SaveCSV.Filter = "Stocks' CSV File (*.csv)|*.csv"
                        SaveCSV.Title = "iCreateOFX - Export Stocks' CSV File"
                        SaveCSV.AddExtension = True
                        SaveCSV.CheckFileExists = False

                        Using xSaveCSV As SaveFileDialog = SaveCSV
                            If xSaveCSV.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                                ' Each field is wrapped in quotes and the fields are joined by ","
                                ' so that columns Ticker and Name give the header line
                                ' "Ticker","Name".
                                Dim sep As String = """" & "," & """"
                                Dim headerString As String = """" & String.Join(sep, (From c As DataColumn In StockTable.Columns Select c.ColumnName)) & """"
                                ' Each row's ItemArray is quoted the same way as the header. Union
                                ' returns distinct lines, so identical lines are written only
                                ' once.
                                Dim csvString As String = String.Join(vbCrLf, {headerString}.Union(From r As DataRow In StockTable.Rows Select """" & String.Join(""",""", r.ItemArray) & """").ToArray)

                                If IO.File.Exists(xSaveCSV.FileName) Then IO.File.Delete(xSaveCSV.FileName)

                                Using SW As New System.IO.StreamWriter(xSaveCSV.FileName)
                                    SW.WriteLine(csvString)
                                End Using
                            End If
                        End Using
                    End If
                Case Keys.F4
                    If StockTable.Rows.Count > 0 Then
                        With PayLoad
                            If .Rows.Count > 0 Then
                                ' Gets the distinct non-null tickers in PayLoad, then counts the
                                ' StockTable rows whose ticker is one of them. Any count above
                                ' zero blocks the purge.
                                Dim tickers() As Object = .Rows.Cast(Of DataRow).Where(Function(x) Not IsDBNull(x.Item("Ticker"))).Select(Function(x) x.Item("Ticker")).Distinct.ToArray
                                cnt = StockTable.Rows.Cast(Of DataRow).Where(Function(x) tickers.Contains(x.Item("Ticker"))).Count()
                            End If
                        End With
                        If cnt > 0 Then
                            MessageBox.Show("You are attempting to purge securities currently active in the main grid. Close the Securties details dialog and clear the main grid then return to purge the securities.", "Error purging securities.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ElseIf MessageBox.Show($"Are you sure you want to purge all {StockTable.Rows.Count} securities?", "Delete ALL Stock items.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Yes Then
                            StockTable.Clear()
                            Resizegrid()
                        End If
                    End If
                Case Keys.Delete
                    ' Deletion only starts from column 0, whose value is used as the ticker both
                    ' for the in-use check and for finding the row to remove.
                    If DataGridView1.Rows.Count > 0 AndAlso DataGridView1.CurrentCell.ColumnIndex.Equals(0) Then
                        cnt = PayLoad.Rows.Cast(Of DataRow).Where(Function(x) x.Item("Ticker").Equals(DataGridView1.CurrentCell.Value)).Count()
                        If cnt > 0 Then
                            MessageBox.Show("Cannot delete selected security while it's being used in the main grid. Close the Securities details' dialog and clear the main grid, then reopen this dialog to delete the security.", "Error deleting security.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ElseIf MessageBox.Show($"Are you sure you want to delete the security:{vbCr}{String.Join(vbTab, {DataGridView1.CurrentCell.Value, DataGridView1.Item(1, DataGridView1.CurrentCell.RowIndex).Value})}", "Delete Stock item", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.Yes Then
                            ' Removes the first StockTable row whose ticker equals the selected
                            ' cell's value. Resizegrid then fits the columns to the remaining
                            ' rows.
                            StockTable.Rows.Remove(StockTable.Rows.Cast(Of DataRow).Where(Function(x) x.Item("Ticker").Equals(DataGridView1.CurrentCell.Value)).FirstOrDefault)
                            Resizegrid()
                        End If
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' DPI scaling is set before LoadData so that Resizegrid measures columns at the final scale.
    ''' </summary>
    Private Sub Stocks_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialize the form layout.
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ResumeLayout(False)
        Me.PerformLayout()
        LoadData()
        Resizegrid()
    End Sub
    Private Sub LoadData()
        ' The table is bound only when the grid has no source. The import clears DataSource first,
        ' so this check causes a rebind there.
        If IsNothing(DataGridView1.DataSource) Then
            DataGridView1.DataSource = StockTable
        End If

        ' Sorts the bound view by Ticker and then by Name, both ascending. Column header clicks
        ' are disabled, so this order stays in place.
        DirectCast(DataGridView1.DataSource, DataTable).DefaultView.Sort = "Ticker,Name ASC"
        With DataGridView1
            ' The Alias column is shown only when at least one row has a non-null Alias.
            .Columns("Alias").Visible = StockTable.Rows.Cast(Of DataRow).Where(Function(x) Not IsDBNull(x.Item("Alias"))).Count > 0
            .Columns("Ticker").ReadOnly = True
            .Columns("Index").Visible = False
            ' A null price is shown as zero formatted to two decimals and is right-aligned like
            ' the other prices.
            .Columns("Price").DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight, .NullValue = FormatNumber(0, 2)}
            .Columns("Price").MinimumWidth = 77

            .BackgroundColor = Color.Khaki
            For Each row As DataGridViewRow In DataGridView1.Rows
                ' Every row's PriceDate cell is replaced by a CalendarCell that carries the cell's
                ' existing value.
                row.Cells("PriceDate") = New CalendarCell() With {.Value = If(IsDBNull(row.Cells("PriceDate")), DateTime.Now, row.Cells("PriceDate").Value)}
            Next
            .Columns("Name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End With
    End Sub
    ''' <summary>
    ''' First measures every column at its AllCells width. If the panel is wider than that total,
    ''' the grid switches to Fill: column 1 takes up the spare space and the other columns fit their
    ''' content without counting the header. For example, a 600-pixel panel with columns totalling
    ''' 450 pixels switches to Fill. With columns totalling 700 pixels, each column keeps its
    ''' measured width.
    ''' </summary>
    Private Sub Resizegrid()
        With DataGridView1
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            Dim cols As Integer = 0
            For Each col As DataGridViewColumn In .Columns
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                cols += col.Width
            Next
            If SplitContainer2.Panel2.Width > cols Then
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                For Each col As DataGridViewColumn In .Columns
                    col.AutoSizeMode = If(col.Index = 1, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.AllCellsExceptHeader)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this code-created grid.
    ''' </summary>
    Public WithEvents DataGridView1 As New MyDataGridView
    Private Sub DataGridView1_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles DataGridView1.ColumnAdded
        ' Every column the binding generates is made unsortable, which keeps the DefaultView sort.
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
    End Sub

    Private Sub DataGridView1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick
        ' Header clicks (RowIndex -1) are ignored. A calendar cell opens its editor as soon as it
        ' is entered; other cells wait for a keystroke or F2.
        If e.RowIndex <> -1 Then DirectCast(sender, DataGridView).EditMode = If(TypeOf DirectCast(sender, DataGridView).CurrentCell Is CalendarCell, DataGridViewEditMode.EditOnEnter, DataGridViewEditMode.EditOnKeystrokeOrF2)
    End Sub

    Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' Commits a calendar cell as soon as it becomes dirty, so a picked date reaches the bound
        ' row without the user leaving the cell.
        If TypeOf DirectCast(sender, DataGridView).CurrentCell Is CalendarCell Then DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        With e.Graphics
            ' Fills the whole panel with a vertical gradient from khaki to saddle brown. The brush
            ' is disposed once it has been drawn.
            Dim brs As New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(Point.Empty, DirectCast(sender, Panel).Size), Color.Khaki, Color.SaddleBrown, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
            .FillRectangle(brs, New Rectangle(Point.Empty, DirectCast(sender, Panel).Size))
            brs.Dispose()
        End With
    End Sub

    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
        ' Handling this event stops the grid from showing its own error dialog. The message is
        ' only written to the debug output.
        Debug.Print(e.Exception.Message)
    End Sub

    Private Sub DataGridView1_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles DataGridView1.RowsAdded
        Try
            ' When rows are added and there is a current cell, that cell is replaced by a
            ' CalendarCell set to now. Failures are only printed to the debug output.
            If Not IsNothing(DirectCast(sender, DataGridView).CurrentCell) Then DirectCast(sender, DataGridView).Item(DirectCast(sender, DataGridView).CurrentCell.ColumnIndex, DirectCast(sender, DataGridView).CurrentCell.RowIndex) = New CalendarCell() With {.Value = DateTime.Now}
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim OpenCSV As New System.Windows.Forms.OpenFileDialog
        OpenCSV.Filter = "Stocks' CSV File (*.csv)|*.csv"
        OpenCSV.Title = "iCreateOFX - Select Stocks' CSV File"

        Using xOpenCSV As OpenFileDialog = OpenCSV
            If xOpenCSV.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim import() As String = Nothing
                Dim xStockRow As DataRow = Nothing
                Dim xStockList As New List(Of StockID)
                Dim CSVitems As Integer = 0
                Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(xOpenCSV.FileName)
                    With parser
                        ' Fields may be split by commas, semicolons or tabs, and a field may be
                        ' enclosed in quotes.
                        .Delimiters = New String() {",", ";", vbTab}
                        .HasFieldsEnclosedInQuotes = True
                    End With

                    While Not parser.EndOfData
                        Try
                            import = parser.ReadFields()
                            ' Skips lines with fewer than three fields and any line that contains
                            ' a field equal to "Ticker", which catches the header. A line with an
                            ' empty first field is also skipped.
                            If import.Count < 3 OrElse import.Contains("Ticker") Then
                                Continue While
                            ElseIf Not String.IsNullOrEmpty(import(0)) Then
                                ' Existing rows are matched on the trimmed ticker.
                                xStockRow = StockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x.Item("Ticker")) = import(0).Trim).FirstOrDefault
                                ' An unknown ticker is queued, not added at once. Its CUSIP comes
                                ' from field 2, its price from field 3 if it is numeric, its date
                                ' from field 4 if it is a date (today otherwise) and its alias
                                ' from field 6. Field 5 is not used for a new stock.
                                If IsNothing(xStockRow) Then
                                    'Create new Stock from imported value
                                    xStockList.Add(New StockID With {
                                        .xTicker = import(0),
                                        .xName = import(1),
                                        .xCUSIP = If(import.Count > 2, import(2), Nothing),
                                        .xPrice = If(import.Count > 3 AndAlso IsNumeric(import(3)), import(3), Nothing),
                                        .xPriceDate = If(import.Count > 4 AndAlso IsDate(import(4)), import(4), DateTime.Today.ToShortDateString),
                                        .xAlias = If(import.Count > 6, import(6).Trim, Nothing)
                                    })
                                Else
                                    ' An existing row only has columns 1 to 5 overwritten where
                                    ' the imported field is non-blank, numeric or a date as
                                    ' required. Each such row counts as updated.
                                    xStockRow.BeginEdit()
                                    If import.Count > 1 AndAlso Not String.IsNullOrEmpty(import(1).Trim) Then xStockRow(1) = import(1)
                                    If import.Count > 2 AndAlso Not String.IsNullOrEmpty(import(2).Trim) Then xStockRow(2) = import(2)
                                    If import.Count > 3 AndAlso IsNumeric(import(3)) Then xStockRow(3) = import(3)
                                    If import.Count > 4 AndAlso IsDate(import(4)) Then xStockRow(4) = import(4)
                                    If import.Count > 5 AndAlso IsDate(import(5)) Then xStockRow(5) = import(5)
                                    xStockRow.EndEdit()
                                    CSVitems += 1
                                End If
                            End If
                        Catch ex As Exception
                            ' A line that fails to parse is logged as read, one that fails to update
                            ' with its fields, and reading continues with the next line.
                            Form1.TextBox1.AppendText($"importStock1: {ex.Message}" & vbCrLf & String.Join(", ", If(TypeOf ex Is Microsoft.VisualBasic.FileIO.MalformedLineException, {parser.ErrorLine}, import)) & vbCrLf & vbCrLf)
                        End Try
                    End While
                End Using

                ' The grid is unbound before the message box is built. UpdateStockTable runs while
                ' that text is put together, so the rows are added before the box appears, and
                ' LoadData rebinds afterwards.
                DataGridView1.DataSource = Nothing
                MessageBox.Show($"Stock import complete." & vbCrLf & vbCrLf & "Items updated: " & CSVitems & vbCrLf & "Items added: " & If(xStockList.Count > 0, UpdateStockTable(StockTable, xStockList, Form1.TextBox1) & " (total found: " & xStockList.Count & ")", "0") & vbCrLf, "Imported Stocks result.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                LoadData()
                Resizegrid()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Holds one imported stock that is waiting to be added by UpdateStockTable.
    ''' </summary>
    Public Structure StockID
        Public xTicker, xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP, xAlias As String
    End Structure

    Public Function UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox) As Integer
        UpdateStockTable = 0
        Dim stockRow As DataRow = Nothing
        Try
            ' Starts numbering after the highest numeric suffix among CUSIPs that begin with
            ' "iCreateOFX"; a suffix of 41 gives 42. With no such CUSIP, Max fails and numbering
            ' starts at 1, and so does a suffix that CInt cannot convert.
            UpdateStockTable = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x.Item("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing))).Max + 1
        Catch ex As Exception
            UpdateStockTable = 1
        End Try
        For Each row As StockID In stockList
            Try
                stockRow = stockTable.NewRow
                ' The first five columns are filled in order: ticker, name cut to 120 characters,
                ' CUSIP, price and date. A blank CUSIP becomes "iCreateOFX" plus the six-digit
                ' counter, for example iCreateOFX000042.
                stockRow.ItemArray = {row.xTicker, If(row.xName.Length > 120, row.xName.Substring(0, 120), row.xName), If(String.IsNullOrEmpty(row.xCUSIP), "iCreateOFX" & UpdateStockTable.ToString("D6"), row.xCUSIP), row.xPrice, row.xPriceDate}
                stockRow.Item("Alias") = row.xAlias
                stockTable.Rows.Add(stockRow)
                ' The counter only moves forward when a CUSIP was generated, so the generated
                ' numbers follow on without gaps. A row that fails to add is logged to xBox and
                ' the loop continues.
                If String.IsNullOrEmpty(row.xCUSIP) Then UpdateStockTable += 1
            Catch ex As Exception
                xBox.AppendText($"importStock: {ex.Message}" & vbCrLf & String.Join(", ", {row.xName, row.xTicker, row.xCUSIP}) & vbCrLf & vbCrLf)
            End Try
        Next
        ' Returns the counter minus one when it is above one. Starting at 1, two generated CUSIPs
        ' leave the counter at 3, so the function returns 2.
        Return If(UpdateStockTable > 1, UpdateStockTable - 1, UpdateStockTable)
    End Function

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        ' The tooltip is anchored to Button1, not to the picture that was clicked.
        Form1.ToolTip1.Show("This is the test text for the onHover tooltip handling the actions help system.", Button1)
    End Sub

    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter, DataGridView1.CellLeave
        ' Runs on both cell enter and cell leave. The delete hint is only offered in column 0, the
        ' only column where Del acts.
        Label2.Text = If(e.ColumnIndex = 0, "Press 'Del' to delete stock, 'F4' to purge all stocks.", "Press 'F4' to purge all stocks.")
    End Sub

    Private Sub Stocks_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' After the form is shown, the Name column is set back to Fill, whatever mode Resizegrid
        ' left it in.
        DataGridView1.Columns("Name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
End Class
