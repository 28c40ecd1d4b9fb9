Imports System.Net, System.Net.WebClient, System.ComponentModel, System.IO, System.IO.Path

Public Class Scripts

    ''' <summary>
    ''' The grid is built in code instead of by the designer. The constructor docks it into the
    ''' right panel of SplitContainer2, and WithEvents lets the Handles clauses below bind to it.
    ''' </summary>
    Private WithEvents DataGridView1 As New MyDataGridView()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' No new-row placeholder while the columns are added: Mono sizes the columns on it and fails.
        DataGridView1.AllowUserToAddRows = False
        ' Every handler reaches cells by index, so this column order is fixed: 0 image, 1 script
        ' tag, 2 installed version, 3 available version, 4 install checkbox, 5 Show/Hide button.
        ' Reordering these columns breaks CellClick, CellValueChanged, the list merge and
        ' OK_Button_Click.
        DataGridView1.Columns.AddRange(New DataGridViewColumn() _
                                    {New DataGridViewImageColumn() With {.ReadOnly = True, _
                                     .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter, .SelectionBackColor = Color.White}, _
                                     .MinimumWidth = 59, .Width = 60, .ImageLayout = DataGridViewImageCellLayout.Zoom}, _
                                    New DataGridViewTextBoxColumn() With {.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, .ReadOnly = True}, _
                                     New DataGridViewTextBoxColumn() With {.ReadOnly = True, .HeaderText = "Installed Version"}, _
                                      New DataGridViewTextBoxColumn() With {.ReadOnly = True, .HeaderText = "Available Version"}, _
                                        New DataGridViewCheckBoxColumn() With {.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, .DefaultCellStyle = New DataGridViewCellStyle() With {.SelectionBackColor = Color.White}}, _
                                        New DataGridViewButtonColumn() With {.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleCenter, .SelectionBackColor = Color.White}, .Text = "Show", .HeaderText = "Show / Hide"}})


        DataGridView1.DefaultCellStyle.Font = New System.Drawing.Font("Tahoma", 9, FontStyle.Regular)
        DataGridView1.BorderStyle = BorderStyle.None
        ' Fill sizing is set for the whole grid, so the image column is opted out here to keep its
        ' 60-pixel width.
        DataGridView1.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        DataGridView1.RowHeadersVisible = False
        DataGridView1.AllowUserToResizeRows = False
        DataGridView1.AllowUserToResizeColumns = False
        DataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridView1.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
        SplitContainer2.Panel2.Controls.Add(DataGridView1)
        DataGridView1.Dock = DockStyle.Fill
    End Sub

    Private Sub Scripts_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' When the dialog closes, the main form's grid is set back to a white background and
        ' repainted.
        Form1.DataGridView1.DefaultCellStyle.BackColor = Color.White
        Form1.DataGridView1.Refresh()
    End Sub

    Private Sub Scripts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Load reapplies DPI scaling and resumes layout. It also re-enables the form, because
        ' OK_Button_Click disables it while an install runs.
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ResumeLayout(False)
        Me.PerformLayout()
        Me.Enabled = True

        ' The rows are rebuilt on every load, so the grid always reflects the main toolbar as it
        ' stands now.
        DataGridView1.Rows.Clear()

        ' Each toolbar button stands for an installed script. Its Tag is the script name, and the
        ' installed version is the second comma field of its Text with "Version=" removed; for
        ' example, "Broker, Version=1.2" gives "1.2". A Text with no comma throws here, and
        ' nothing in this method catches it. The button reads "Hide" when the script is currently
        ' shown, meaning it is in DisplayedDictionary or is one of the three built-in tags.
        For Each tob As ToolStripButton In Form1.ToolStrip1.Items.OfType(Of ToolStripButton).ToList()
            DataGridView1.Rows.Add(tob.Image,
                                   tob.Tag,
                                   tob.Text.Split(","c)(1).Replace("Version=", "").Trim(),
                                   "Not Available",
                                   False,
                                   If(SerializedTables.DisplayedDictionary.ContainsKey(CStr(tob.Tag)) OrElse {"Generic", "QIF File", "OFX File"}.Contains(CStr(tob.Tag)), "Hide", "Show"))
        Next


        ' The checkbox column's style is reset to a white selection background only, dropping any
        ' other per-column style.
        DataGridView1.Columns(4).DefaultCellStyle = New DataGridViewCellStyle() With {.SelectionBackColor = Color.White}

        ' The remote list fetch starts unless one is already running, for example one started with
        ' F4.
        If Not scriptList.IsBusy Then scriptList.RunWorkerAsync()

        ' Selections from a previous opening of the dialog are dropped so they are not installed
        ' again.
        installList.Clear()

    End Sub

    Private Sub DataGridView1_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles DataGridView1.CellClick

        ' Only the Show/Hide button column is handled. The text is toggled and then read back.
        ' "Hide" now means the script is visible, so its toolbar button is shown and the tag is
        ' added to DisplayedDictionary. "Show" hides the button and removes the tag. A header
        ' click (row -1), a duplicate key on Add, or a row with no matching toolbar button (tob is
        ' Nothing) all throw and end in the Catch.
        If e.ColumnIndex = 5 Then
            Try
                With CType(sender, DataGridView)
                    Dim buttonVal As String = CStr(.Item(e.ColumnIndex, e.RowIndex).Value)
                    .Item(e.ColumnIndex, e.RowIndex).Value = If(buttonVal = "Hide", "Show", "Hide")
                    Dim scriptTag As String = CStr(.Item(1, e.RowIndex).Value)

                    Dim tob As ToolStripButton = Form1.ToolStrip1.Items.OfType(Of ToolStripButton).FirstOrDefault(Function(x) CStr(x.Tag) = scriptTag)
                    buttonVal = CStr(.Item(e.ColumnIndex, e.RowIndex).Value)
                    tob.Visible = (buttonVal = "Hide")
                    If buttonVal = "Show" Then
                        If SerializedTables.DisplayedDictionary.ContainsKey(scriptTag) Then
                            SerializedTables.DisplayedDictionary.Remove(scriptTag)
                        End If
                    Else
                        SerializedTables.DisplayedDictionary.Add(scriptTag, tob.Text)
                    End If

                End With

            Catch ex As Exception
                Form1.TextBox1.AppendText("Error toggling scripts: " + ex.Message + vbCrLf)
            End Try
        End If

    End Sub

    Private Sub DataGridView1_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles DataGridView1.CellValueChanged
        Dim dgv As DataGridView = CType(sender, DataGridView)
        ' This reacts when column 3, the available version, is written, for example by the list
        ' merge. Equal installed and available versions mean the script is current. The row is
        ' then greyed and italicised and its install checkbox is locked; for example, "1.2"
        ' against "1.2" gives a grey row. Different values restore a white, editable row.
        If e.ColumnIndex = 3 Then
            If CStr(dgv.Item(2, e.RowIndex).Value) = CStr(dgv.Item(3, e.RowIndex).Value) Then
                dgv.Rows(e.RowIndex).DefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.LightGray,
                                                                                          .Font = New Font("Tahoma", 9, FontStyle.Italic)
                                                                                          }
                dgv.Item(4, e.RowIndex).ReadOnly = True
                CType(dgv.Item(5, e.RowIndex), DataGridViewButtonCell).ReadOnly = True
            Else
                dgv.Rows(e.RowIndex).DefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.White,
                                                                                         .Font = New Font("Tahoma", 9, FontStyle.Regular)
                                                                                         }
                dgv.Item(4, e.RowIndex).ReadOnly = False
            End If
        End If
    End Sub

    Private Sub DataGridView1_ColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs) _
        Handles DataGridView1.ColumnAdded
        ' Each column passes through this handler when AddRange inserts it, so no column can be
        ' sorted. Sorting would break the row order the merge relies on.
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Panel1.Paint
        Dim graphs As Graphics = e.Graphics
        Dim rc As Rectangle = New Rectangle(Point.Empty, DirectCast(sender, Panel).Size)
        Dim color1 As Color = Color.Khaki
        Dim color2 As Color = Color.SaddleBrown
        ' A vertical Khaki-to-SaddleBrown gradient fills the whole panel on each paint, and the
        ' brush is disposed each time.
        Dim brush As New Drawing2D.LinearGradientBrush(rc, color1, color2, Drawing2D.LinearGradientMode.Vertical)
        graphs.FillRectangle(brush, rc)
        brush.Dispose()
    End Sub

    Private Sub ScriptList_DoWork(ByVal sender As Object,
                                ByVal e As DoWorkEventArgs) Handles scriptList.DoWork

        ' The progress percentage is used as a channel flag, not a percentage. A value of 0 is
        ' status text for Label2, and 1 is an error line for the main form's log.
        CType(sender, BackgroundWorker).WorkerReportsProgress = True

        Try
            CType(sender, BackgroundWorker).ReportProgress(0, "Retrieving script list ... ")
            Dim listResult As New List(Of String)
            Using client As New WebClient()
                ' Each line of the remote list is expected as "name, version", and the whole list
                ' is read before returning. On failure e.Result stays Nothing, so the completion
                ' handler skips the merge.
                Using sr As New StreamReader(client.OpenRead("http://downloads.example/Downloads/investment/list.txt"))
                    While Not sr.EndOfStream()
                        listResult.Add(sr.ReadLine())
                    End While
                End Using
            End Using
            e.Result = listResult
        Catch ex As Exception
            CType(sender, BackgroundWorker).ReportProgress(1, "Error getting scripts list: " + ex.Message + vbCrLf)
        End Try
    End Sub

    Private Sub ScriptList_ProgressChanged(ByVal sender As Object,
                                ByVal e As ProgressChangedEventArgs) Handles scriptList.ProgressChanged
        If e.ProgressPercentage = 0 Then
            Label2.Text = CStr(e.UserState)
        Else
            Form1.TextBox1.AppendText(CStr(e.UserState))
        End If
    End Sub

    Private Sub ScriptList_RunWorkerCompleted(ByVal sender As Object,
                                ByVal e As RunWorkerCompletedEventArgs) Handles scriptList.RunWorkerCompleted
        If Not IsNothing(e.Result) Then
            Label2.Text = String.Empty
            Dim newScriptFound As Boolean = False

            ' Blank lines are skipped. For each remaining line the rows are scanned for a matching
            ' tag. A match writes the available version into column 3, which fires
            ' CellValueChanged, and ends the scan. No match adds a row with the default image,
            ' "Not Installed." and an unchecked box. For example, "Broker, 1.3" against an
            ' installed 1.2 leaves the row white and checkable. The Show/Hide text is recomputed
            ' only for rows scanned before the match.
            For Each li As String In CType(e.Result, List(Of String))
                If Not String.IsNullOrEmpty(li) Then
                    Try
                        newScriptFound = False
                        For Each row As DataGridViewRow In DataGridView1.Rows
                            CType(row.Cells(5), DataGridViewButtonCell).Value = If({"Generic", "QIF File", "OFX File"}.Contains(CStr(row.Cells(1).Value)) OrElse SerializedTables.DisplayedDictionary.ContainsKey(CStr(row.Cells(1).Value)), "Hide", "Show")

                            If li.Split(","c)(0).Trim() = CStr(row.Cells(1).Value) Then
                                row.Cells(3).Value = li.Split(","c)(1).Trim()
                                newScriptFound = True
                                Exit For
                            End If
                        Next
                        If Not newScriptFound Then
                            DataGridView1.Rows.Add(Global.Investment_OFX_Writer.My.Resources.Resources.ResourceManager.GetObject("_Default"), _
                                                   li.Split(","c)(0).Trim(), _
                                                   "Not Installed.", _
                                                   li.Split(","c)(1).Trim(), _
                                                   False)
                        End If
                    Catch ex As Exception
                        ' A line without a comma throws in Split(...)(1). The error is handled for
                        ' that line alone, so the remaining lines are still merged.
                        Label2.Text = "Error adding item: " + li.Split(","c)(0)
                        Form1.TextBox1.AppendText("Error getting script list: " + ex.Message + vbCrLf)
                    End Try
                End If
            Next

        End If

        ' When the screenshot file is missing, a capture is scheduled 20 seconds later, which
        ' leaves time for the list to fill the grid.
        If Not System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "images"), "scripts.bmp")) Then
            Timer1.Interval = 20000
            Timer1.Start()
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim pathName As String
        Try
            pathName = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "images")

            ' The capture is 300 pixels wide and as tall as the form, saved as a BMP with explicit
            ' encoder parameters. Any error is swallowed, and the timer is stopped either way, so
            ' each start produces at most one capture.
            Dim thumb As Bitmap = Form1.GetFormImage(Me, 300, Me.Height)

            'Create new EncoderParameters collection
            Dim encodeParams As New System.Drawing.Imaging.EncoderParameters(2)
            Dim encoderInfo As System.Drawing.Imaging.ImageCodecInfo

            ' Get the encoder info
            encoderInfo = Form1.GetEncoderInfo("image/bmp")
            encodeParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 64L)
            encodeParams.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)
            thumb.Save(System.IO.Path.Combine(pathName, "scripts.bmp"), encoderInfo, encodeParams)


        Catch ex As Exception
        End Try
        Timer1.Stop()
    End Sub

    ''' <summary>
    ''' Handling this event, even with an empty body, suppresses the grid's default error dialog for
    ''' cell value errors.
    ''' </summary>
    Private Sub DataGridView1_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError

    End Sub

    ''' <summary>
    ''' This list holds the tags chosen in OK_Button_Click. The install worker and its completion
    ''' handler both read it, and Load clears it.
    ''' </summary>
    Private installList As New List(Of String)

    Private Sub ScriptInstall_DoWork(ByVal sender As Object,
                            ByVal e As DoWorkEventArgs) Handles scriptInstall.DoWork

        CType(sender, BackgroundWorker).WorkerReportsProgress = True

        Dim thePath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "downloads")
        Dim dllFile As String = Nothing
        ' DownloadFile below is given a full address, so BaseAddress does not affect where each
        ' file comes from.
        Dim myWebClient As New WebClient() With {.BaseAddress = "http://downloads.example/products/investment/"}

        ' Removing before adding guarantees exactly one subscription of the callback.
        RemoveHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressCallback
        AddHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressCallback

        For Each sc As String In installList
            ' Whitespace is stripped from the tag to form the file name; for example, "My Broker"
            ' becomes downloads\MyBroker.dll. Any existing copy is deleted before the fresh
            ' download.
            Dim scStrip As String = System.Text.RegularExpressions.Regex.Replace(sc, "\s", String.Empty)
            Try
                dllFile = System.IO.Path.Combine(thePath, scStrip + ".dll")
                If System.IO.File.Exists(dllFile) Then System.IO.File.Delete(dllFile)

                myWebClient.DownloadFile("http://downloads.example/Downloads/investment/" + scStrip + ".dll",
                                               dllFile)
                ' The status line is reported after the download returns. A per-script failure is
                ' logged and the loop moves on, and e.Result is set True whatever happened to
                ' individual scripts.
                CType(sender, BackgroundWorker).ReportProgress(0, "Downloading .. " + sc)
            Catch ex As Exception
                CType(sender, BackgroundWorker).ReportProgress(1, "Error downloading script: " + sc + vbCrLf + "Error: " + ex.Message + vbCrLf)
            End Try
        Next
        e.Result = True
    End Sub
    Sub DownloadProgressCallback(sender As Object, e As DownloadProgressChangedEventArgs)
        Label2.Text = "Downloading update: " + CStr(e.ProgressPercentage) + "% Completed."
    End Sub
    ''' <summary>
    ''' Status messages go to Label2, and error messages get an extra line break before they are
    ''' appended to the main log.
    ''' </summary>
    Private Sub ScriptInstall_ProgressChanged(ByVal sender As Object,
                            ByVal e As ProgressChangedEventArgs) Handles scriptInstall.ProgressChanged
        If e.ProgressPercentage = 0 Then
            Label2.Text = CStr(e.UserState)
        Else
            Form1.TextBox1.AppendText(CStr(e.UserState) + vbCrLf)
        End If
    End Sub

    Private Sub ScriptInstall_RunWorkerCompleted(ByVal sender As Object,
                            ByVal e As RunWorkerCompletedEventArgs) Handles scriptInstall.RunWorkerCompleted
        ' Enabled first: Mono does not close a disabled form.
        Me.Enabled = True
        ' Every script in the list is loaded from the same whitespace-stripped path, including
        ' those whose download failed. The form closes only on a Boolean True result. If DoWork
        ' threw, reading e.Result throws too, and that is logged in the Catch.
        Try
            Label2.Text = String.Empty
            Dim thePath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "downloads")
            For Each sc As String In installList
                Form1.LoadPlugins(System.IO.Path.Combine(thePath, System.Text.RegularExpressions.Regex.Replace(sc, "\s", String.Empty) + ".dll"), True)
            Next
            If TypeOf e.Result Is Boolean AndAlso CBool(e.Result) = True Then Me.Close()
        Catch ex As Exception
            Form1.TextBox1.AppendText("Install script Error: " + ex.Message + vbCrLf)
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The tags of all checked rows are appended to installList. With none checked, the dialog
        ' just closes. Otherwise it stays disabled until the install completion handler re-enables
        ' it.
        installList.AddRange((From x As DataGridViewRow In DataGridView1.Rows _
                            Where CBool(x.Cells(4).Value) _
                            Select CStr(x.Cells(1).Value)).ToList())
        If installList.Count > 0 Then
            Me.Enabled = False
            scriptInstall.RunWorkerAsync()
        Else
            Me.Close()
        End If

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        ' A fixed tooltip text is shown, anchored at Label2.
        Form1.ToolTip1.Show("This is the test text for the onHover tooltip handling the actions help system.", Label2)
    End Sub

    Private Sub Scripts_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Try
            ' F4 fetches the list again. The result merges into the existing rows, updating
            ' available versions rather than duplicating rows that match by tag.
            If e.KeyCode = Keys.F4 Then
                If (Not scriptList.IsBusy) Then
                    scriptList.RunWorkerAsync()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
