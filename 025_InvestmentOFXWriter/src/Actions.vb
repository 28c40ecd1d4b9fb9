' Edits the action mapping of a script map, where each row of a Form1.MapsTables table pairs a
' source code with an action picked from Form1.ActionCollect. On load it selects the map named by
' the checked toolstrip button and snapshots that map's pairs into origAction, so Cancel can write
' them back into the tables and into Form1's grid. OK folds the grid rows into a code-to-action
' dictionary and, when the edited map is the active one, rewrites the Action of matching
' SerializedTables.PayLoad rows, rechecks totals for each changed row and starts Form1.comboWorker
' if any row changed. Del and F4 remove one mapping or all of them straight from the bound table.
Imports System.ComponentModel

Public Class Actions
    Public LoadingMode As Boolean = False
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WithEvents DataGridView1 As New MyDataGridView
    ''' <summary>
    ''' Per map name, the (code, action) pairs as they stood before this showing's edits; a map is
    ''' added at most once, so its first snapshot is the one Cancel restores.
    ''' </summary>
    Private origAction As Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
    ''' <summary>
    ''' When True, OK still rewrites PayLoad actions but does not start comboWorker.
    ''' </summary>
    Public SuppressWorkerStart As Boolean = False
    Public Sub New()
        InitializeComponent()
        DataGridView1.BorderStyle = BorderStyle.None
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.RowHeadersVisible = False 'Hides left border
        DataGridView1.AllowUserToResizeRows = False 'no resizing rows
        DataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridView1.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
        SplitContainer2.Panel2.Controls.Add(DataGridView1)
        DataGridView1.Dock = DockStyle.Fill
        DataGridView1.MultiSelect = False
    End Sub
    ''' <summary>
    ''' Puts Form1's grid colour back and re-enables ComboBox1, which Load disables whenever a map
    ''' is active, so the next showing starts unlocked.
    ''' </summary>
    Private Sub Actions_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Form1.DataGridView1.DefaultCellStyle.BackColor = Color.White
        ComboBox1.Enabled = True
    End Sub
    Private Sub Actions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.ResumeLayout(False)
        Me.PerformLayout()
        ' The binding is dropped before Items.Clear because WinForms refuses to change Items while
        ' DataSource is set; the list is then rebound to the current map names.
        ComboBox1.DataSource = Nothing
        ComboBox1.Items.Clear()
        ComboBox1.DataSource = Form1.MapsTables.Keys.ToArray
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        'Get current selected Script Map from toolstrip
        Dim CurrentScriptMap = (From x In Form1.ToolStrip1.Items.OfType(Of ToolStripButton) Where x.Checked Select x.Tag).FirstOrDefault
        ComboBox1.SelectedIndex = If(CurrentScriptMap Is Nothing, -1, ComboBox1.Items.IndexOf(CurrentScriptMap))

        ' With an active map the user cannot switch to another map in this dialog.
        If Not IsNothing(CurrentScriptMap) Then ComboBox1.Enabled = False

        ' Recreated on every load, and the preselected map is captured here rather than by
        ' SelectedIndexChanged; here DBNull actions are stored as Nothing, which Cancel later
        ' turns into "Not Applicable".
        origAction = New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
        If Not String.IsNullOrEmpty(ComboBox1.Text) Then
            origAction.Add(ComboBox1.Text, (From x In Form1.MapsTables(ComboBox1.Text).Rows.Cast(Of DataRow) Select New KeyValuePair(Of String, String)(CStr(x(0)), CStr(If(IsDBNull(x(1)), Nothing, x(1))))).ToList)
        End If
        Label2.Text = Nothing
        DataGridView1.DefaultCellStyle.BackColor = Color.White
        ' Keeps at least two button heights below the splitter, for example Height 300, distance
        ' 260, button 30: 40 is under 60, so the distance becomes 240.
        SplitContainer1.SplitterDistance = If(SplitContainer1.Height - SplitContainer1.SplitterDistance < OK_Button.Height * 2, SplitContainer1.Height - OK_Button.Height * 2, SplitContainer1.SplitterDistance)

    End Sub
    ''' <summary>
    ''' Handles both enter and leave; leave fires first, so the final text follows the entered cell,
    ''' and the hint shows only on the code column.
    ''' </summary>
    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter, DataGridView1.CellLeave
        Label2.Text = If(e.ColumnIndex = 0, "Press 'Del' to delete action, 'F4' to purge all script actions.", String.Empty)
    End Sub
    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If e.ColumnIndex = 1 AndAlso DataGridView1.IsCurrentCellDirty Then
            ' Commits the action choice right away and moves focus back to the grid. Once
            ' committed the cell is clean, so EndEdit's own commit (Mono raises this event again)
            ' ends here.
            DataGridView1.EndEdit(DataGridViewDataErrorContexts.Commit)
            DataGridView1.Focus()
        End If
    End Sub
    Private Sub DataGridView1_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles DataGridView1.ColumnAdded
        ' Every added column is unsortable, and when bound its header is the Caption of the
        ' DataTable column with the same name.
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
        If DirectCast(sender, DataGridView).DataSource IsNot Nothing Then
            e.Column.HeaderText = CType(DirectCast(sender, DataGridView).DataSource, DataTable).Columns(e.Column.Name).Caption
        End If
    End Sub
    Private Sub DataGridView1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick
        ' Combo cells open for editing on entry, other cells wait for a keystroke or F2; header
        ' clicks (row -1) leave the mode as it is.
        If e.RowIndex <> -1 Then
            DirectCast(sender, DataGridView).EditMode = If(TypeOf DirectCast(sender, DataGridView).CurrentCell Is DataGridViewComboBoxCell, DataGridViewEditMode.EditOnEnter, DataGridViewEditMode.EditOnKeystrokeOrF2)
        End If
    End Sub
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Dim g As Graphics = e.Graphics
        Dim tRect As New Rectangle(Point.Empty, DirectCast(sender, Panel).Size)
        Dim BeginColor As Color = Color.Khaki
        Dim EndColor As Color = Color.SaddleBrown
        ' A vertical Khaki-to-SaddleBrown gradient over the whole panel; the brush is disposed
        ' once drawn.
        Dim backBrush As New Drawing2D.LinearGradientBrush(tRect, BeginColor, EndColor, Drawing2D.LinearGradientMode.Vertical)
        g.FillRectangle(backBrush, tRect)
        backBrush.Dispose()
    End Sub
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        If String.IsNullOrEmpty(ComboBox1.Text) Then
            DataGridView1.DataSource = Nothing
            Return
        End If
        ' The grid is bound directly to the shared map table, so edits change Form1.MapsTables at
        ' once, which is why Cancel must restore from origAction.
        DataGridView1.DataSource = Form1.MapsTables(ComboBox1.Text)
        DataGridView1.Columns(0).ReadOnly = True
        ' A map chosen later is snapshotted only the first time it is seen, with DBNull stored as
        ' "Not Applicable".
        If origAction IsNot Nothing AndAlso Not origAction.ContainsKey(ComboBox1.Text) Then
            origAction.Add(ComboBox1.Text, (From x In DirectCast(DataGridView1.DataSource, DataTable).Rows.Cast(Of DataRow) Select New KeyValuePair(Of String, String)(CStr(x(0)), CStr(If(IsDBNull(x(1)), "Not Applicable", x(1))))).ToList)
        End If
    End Sub
    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' Committing on the dirty-state change makes a combo choice raise CellValueChanged without
        ' leaving the cell.
        If DataGridView1.IsCurrentCellDirty AndAlso TypeOf DirectCast(sender, DataGridView).CurrentCell Is DataGridViewComboBoxCell Then
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        DataGridView1.DefaultCellStyle.BackColor = Color.LightGray
        ' The form stays disabled while PayLoad is rewritten, then is re-enabled before closing.
        Me.Enabled = False
        If DataGridView1.Rows.Count > 0 Then
            Dim CurrentScriptMap = (From x In Form1.ToolStrip1.Items.OfType(Of ToolStripButton) Where x.Checked Select x).FirstOrDefault
            Try 'don't like trys, but a quick fix
                ' Duplicate codes: the first row adds its action, an empty one as "Not
                ' Applicable", and later rows overwrite only with a non-empty action. Rows
                ' ("DIV","") then ("DIV","Income") give "Income"; ("DIV","Income") then ("DIV","")
                ' also give "Income".
                Dim ActionList = New Dictionary(Of String, String)
                For Each mRow As DataGridViewRow In DataGridView1.Rows
                    If ActionList.ContainsKey(CStr(mRow.Cells(0).FormattedValue)) Then
                        If Not String.IsNullOrEmpty(CStr(mRow.Cells(1).FormattedValue)) Then ActionList(CStr(mRow.Cells(0).FormattedValue)) = CStr(mRow.Cells(1).FormattedValue)
                    Else
                        ActionList.Add(CStr(mRow.Cells(0).FormattedValue), CStr(If(String.IsNullOrEmpty(CStr(mRow.Cells(1).FormattedValue)), "Not Applicable", mRow.Cells(1).FormattedValue)))
                    End If
                Next
                ' PayLoad is touched only when the edited map is the one checked on the toolstrip.
                If Not IsNothing(CurrentScriptMap) AndAlso Not String.IsNullOrEmpty(ComboBox1.Text) AndAlso CStr(CurrentScriptMap.Tag).Equals(ComboBox1.Text) Then
                    Dim payLoad As DataTable = SerializedTables.PayLoad
                    ' Maps each action to the PayLoad row indexes changed to it in this pass.
                    Dim ActionIndexTable As New Dictionary(Of String, List(Of Integer))
                    For Each action In ActionList.Keys
                        ' A transaction matches on an exact OAction or on one that starts with the
                        ' source code. For example, code "DIV" also matches "DIVX", unless the map
                        ' holds a longer code that it starts with ("DIVX" itself).
                        Dim matches = (From dRow In payLoad.Rows.Cast(Of DataRow) Where Not IsDBNull(dRow("OAction")) AndAlso
                                      (CStr(dRow("OAction")).Equals(action) OrElse CStr(dRow("OAction")).StartsWith(action) AndAlso
                                      Not ActionList.Keys.Any(Function(k) k.Length > action.Length AndAlso CStr(dRow("OAction")).StartsWith(k))) Select dRow).ToArray
                        If Not ActionIndexTable.ContainsKey(ActionList(action)) Then ActionIndexTable.Add(ActionList(action), New List(Of Integer))
                        For Each item In matches
                            ' Rows with a DBNull Action or one already equal are skipped, so only
                            ' real changes are recorded and rechecked.
                            If Not IsDBNull(item("Action")) AndAlso Not CStr(item("Action")).Equals(ActionList(action)) Then
                                item.BeginEdit()
                                ' A whitespace-only action is written as "Not Applicable", though
                                ' the index list stays keyed by the untrimmed value.
                                item("Action") = If(String.IsNullOrEmpty(ActionList(action).Trim), "Not Applicable", ActionList(action))
                                item.EndEdit()
                                ActionIndexTable(ActionList(action)).Add(payLoad.Rows.IndexOf(item))
                                ' Totals are rechecked by row index after each individual change.
                                Form1.Checktotals(payLoad.Rows.IndexOf(item))
                            End If
                        Next
                    Next
                    ' Actions with no changed rows are dropped; the worker starts only if at least
                    ' one row changed, SuppressWorkerStart is False and the worker is idle.
                    Dim ActionIndexList = (From x In ActionIndexTable.Keys.Where(Function(k) ActionIndexTable(k).Count > 0) Select New KeyValuePair(Of String, List(Of Integer))(x, ActionIndexTable(x))).ToDictionary(Function(x) x.Key, Function(x) x.Value)
                    If Not SuppressWorkerStart AndAlso ActionIndexList IsNot Nothing AndAlso ActionIndexList.Keys.Count > 0 Then
                        If Not Form1.comboWorker.IsBusy Then Form1.comboWorker.RunWorkerAsync() ' Start the background worker.
                    End If
                End If
            Catch ex As Exception
            End Try

        End If
        Me.Enabled = True
        ' The grid is unbound before closing so it no longer holds the shared map table.
        DataGridView1.DataSource = Nothing
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
    Private Sub DataGridView1_RowsAdded(sender As Object, e As EventArgs) Handles DataGridView1.RowsAdded, DataGridView1.DataBindingComplete
        ' Swaps each row's action cell for a combo listing Form1.ActionCollect. The old value is kept
        ' first and put back into the new cell. Mono raises no RowsAdded for bound rows, only
        ' DataBindingComplete.
        For Each row As DataGridViewRow In DirectCast(sender, DataGridView).Rows
            ' Runs on every RowsAdded batch and on binding completion, so rows already holding a
            ' combo cell are left alone and keep their value.
            If TypeOf row.Cells(1) Is DataGridViewComboBoxCell Then Continue For
            ' Saved first because ReplaceCell puts in a fresh cell without the old value.
            Dim comboValue = row.Cells(1).Value
            Form1.ReplaceCell(row, 1, New DataGridViewComboBoxCell With {.DataSource = Form1.ActionCollect, .FlatStyle = FlatStyle.Flat})
            row.Cells(1).Value = comboValue
        Next
    End Sub
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' Restores every map snapshotted in this showing; table rows are matched by code, and rows
        ' with no snapshot entry keep their current action.
        Dim CurrentScriptMap = (From x In Form1.ToolStrip1.Items.OfType(Of ToolStripButton) Where x.Checked Select x).FirstOrDefault
        For Each script In origAction.Keys
            Dim mapTable As DataTable = Form1.MapsTables(script)
            For Each irow As DataRow In mapTable.Rows
                irow.BeginEdit()
                Array.ForEach(origAction(script).ToArray, Sub(w) If w.Key.Equals(CStr(irow(0))) Then irow(1) = If(IsNothing(w.Value), "Not Applicable", w.Value))
                irow.EndEdit()
                Dim cAction = If(IsDBNull(irow(1)), "Not Applicable", irow(1))
                ' When the restored map is the active one, Form1 grid rows whose Action cell
                ' equals this code get the restored action.
                If Not CurrentScriptMap Is Nothing AndAlso CStr(CurrentScriptMap.Tag).Equals(ComboBox1.Text) Then
                    Dim res = (From x In Form1.DataGridView1.Rows.Cast(Of DataGridViewRow) Where CStr(x.Cells("Action").Value).Equals(CStr(irow(0))) Select x)
                    If res.Count > 0 Then Array.ForEach(res.ToArray, Sub(x) x.Cells("Action").Value = cAction)
                End If
            Next irow
        Next
    End Sub
    ''' <summary>
    ''' An empty handler stops the grid's default error dialog, for example for a stored action that
    ''' is not in ActionCollect.
    ''' </summary>
    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
    End Sub
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        Form1.ToolTip1.Show("This is the test text for the onHover tooltip handling the actions help system.", Label2)
    End Sub
    Private Sub Actions_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Del and F4 act only when a map is chosen.
        If Not String.IsNullOrEmpty(ComboBox1.Text) OrElse ComboBox1.SelectedIndex > -1 Then
            Select Case e.KeyCode
                Case Keys.Delete
                    If DataGridView1.Rows.Count <= 0 Then Exit Sub
                    Dim colIdx = DataGridView1.CurrentCell.ColumnIndex
                    ' Delete works only from the code column, after a Yes on the confirmation
                    ' showing code and action.
                    If colIdx.Equals(0) Then
                        If MessageBox.Show(String.Join(vbCr, "Are you sure you want to delete the mapped Action:",
                                                       String.Join(vbTab & "=>" & vbTab, DataGridView1.CurrentCell.Value, DataGridView1(1, DataGridView1.CurrentCell.RowIndex).Value)),
                                       "Delete Stock item", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then
                            Dim mapTable = Form1.MapsTables(ComboBox1.Text)
                            ' The first map row with the same code is removed from the shared
                            ' table, and AcceptChanges then commits the table's pending changes.
                            Dim foundRow = (From x In mapTable.Rows.Cast(Of DataRow) Where x(0).Equals(DataGridView1.CurrentCell.Value) Select x).FirstOrDefault
                            If IsNothing(foundRow) Then Exit Sub
                            mapTable.Rows.Remove(foundRow)
                            mapTable.AcceptChanges()
                        End If
                    End If
                Case Keys.F4
                    Try
                        Dim mapTable = Form1.MapsTables(ComboBox1.Text)
                        If mapTable.Rows.Count > 0 Then
                            If MessageBox.Show(String.Format("All actions associated with {0} will be cleared.{1}Do you wish to continue?",
                                                             ComboBox1.Text.Trim, vbCrLf),
                                             "Clear all actions", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                                ' F4 empties the whole map after confirmation, rebinds the grid
                                ' and clears the map selection; any failure is swallowed.
                                mapTable.Rows.Clear()
                                mapTable.AcceptChanges()
                                DataGridView1.DataSource = mapTable
                                ComboBox1.SelectedIndex = -1
                            End If
                        End If
                    Catch ex As Exception
                    End Try
            End Select
        End If
    End Sub
End Class
