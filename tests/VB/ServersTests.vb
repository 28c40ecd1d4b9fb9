Imports System.IO

''' <summary>
''' The Scripts dialog (Downloads) and the License dialog, reaching the outside servers through
''' their stand-in (stubs/Servers).
''' </summary>
Public Class ServersTests
    ''' <summary>Waits until start-up's own dialog is answered and only the main window is open.</summary>
    Private Shared Sub Idle()
        ' Polls, on the UI thread, for up to ten seconds until one form is open. If that never
        ' happens it returns anyway.
        Threading.SpinWait.SpinUntil(Function() OnUI(Function() Application.OpenForms.Count = 1), 10000)
    End Sub

    ''' <summary>
    ''' A breadth-first search of f's control tree that returns the first DataGridView found. If
    ''' there is none, Peek on the emptied queue throws.
    ''' </summary>
    Private Shared Function Grid(f As Form) As DataGridView
        Dim pending As New Queue(Of Control)({f})
        Do Until TypeOf pending.Peek Is DataGridView
            For Each c As Control In pending.Dequeue.Controls
                pending.Enqueue(c)
            Next
        Loop
        Return CType(pending.Peek, DataGridView)
    End Function

    <Fact>
    Public Sub DownloadsListsThePublishedScriptAndInstallsIt()
        StartServers()
        Idle()
        ' One second is taken off so that a coarse file write time still passes the >= check
        ' below.
        Dim started = Date.Now.AddSeconds(-1)
        ' The downloads folder under the application directory is created up front, so the install
        ' has a place to write.
        Dim installed = Path.Combine(Investment_OFX_Writer.My.MyProject.Application.Info.DirectoryPath, "downloads")
        Directory.CreateDirectory(installed)
        ' Generic is published but not in the stack.
        OnUI(Sub() Program.ToolStrip1.Items.OfType(Of ToolStripButton).Where(Function(b) CStr(b.Tag) = "Generic").ToList.ForEach(AddressOf Program.ToolStrip1.Items.Remove))
        Dim listed As String() = Nothing
        Dim leftOpen = False
        Answering(Sub(f)
                      ' Ticks every 100 ms. After 300 ticks, about 30 seconds, the dialog is
                      ' closed and counted as left open.
                      Dim ticks = 0
                      Dim t As New Timer With {.Interval = 100}
                      ' The timer stops when the form closes, so no later tick reads a closed
                      ' form.
                      AddHandler f.FormClosed, Sub() t.Stop()
                      ' Once the published list is in, Generic is checked and installed; the
                      ' dialog then closes itself.
                      AddHandler t.Tick, Sub()
                                             ticks += 1
                                             Dim row = Grid(f).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) CStr(r.Cells(1).Value) = "Generic")
                                             ' Setting listed makes the check-and-OK run only
                                             ' once. Cell 1 holds the name, 2 the installed state,
                                             ' 3 the published version and 4 the install box.
                                             If listed Is Nothing AndAlso row IsNot Nothing Then
                                                 listed = {CStr(row.Cells(2).Value), CStr(row.Cells(3).Value)}
                                                 row.Cells(4).Value = True
                                                 Click(f, "OK")
                                             ElseIf ticks > 300 Then
                                                 leftOpen = True
                                                 f.Close()
                                             End If
                                         End Sub
                      t.Start()
                  End Sub, Sub() Program.DownloadsToolStripMenuItem.PerformClick())
        ' The installed state is expected as "Not Installed." and the published version as
        ' 1.0.0.0.
        Assert.Equal({"Not Installed.", "1.0.0.0"}, listed)
        Assert.False(leftOpen)
        ' Single expects exactly one Generic button after the install, so it was added back once.
        Dim bt = OnUI(Function() Program.ToolStrip1.Items.OfType(Of ToolStripButton).Single(Function(b) CStr(b.Tag) = "Generic"))
        Assert.True(bt.Available)
        ' A write time on or after the start shows the dll was written by this install, not left
        ' from before.
        Assert.True(File.GetLastWriteTime(Path.Combine(installed, "Generic.dll")) >= started)
        Assert.DoesNotContain("Error downloading", OnUI(Function() Program.TextBox1.Text))
    End Sub

    ''' <summary>
    ''' Fills the License dialog (an empty string leaves that field empty), clicks OK, then Cancel.
    ''' Returns the captions of the boxes that opened and the fields' error marks after OK.
    ''' </summary>
    Private Shared Function Activate(ParamArray fields As String()) As (Boxes As List(Of String), Marks As String())
        Dim boxes As New List(Of String)
        Dim marks As String() = Nothing
        Idle()
        Answering(Sub(f)
                      If TypeOf f Is License Then
                          Dim lic = CType(f, License)
                          ' Fields go, in order, into the three text boxes and then the masked
                          ' box, which is given the key.
                          Dim inputs As Control() = {lic.TextBox1, lic.TextBox2, lic.TextBox3, lic.MaskedTextBox1}
                          For i = 0 To 3
                              inputs(i).Text = fields(i)
                          Next
                          ' BeginInvoke defers the clicks until ShowDialog's message loop is
                          ' running, so OK acts on the shown dialog.
                          lic.BeginInvoke(Sub()
                                              Click(lic, "OK")
                                              ' The error marks are read after OK and before
                                              ' Cancel closes the dialog.
                                              marks = inputs.Select(Function(c) lic.ErrorProvider1.GetError(c)).ToArray
                                              Click(lic, "Cancel")
                                          End Sub)
                      Else
                          ' Every other form, such as a message box, is recorded by caption and
                          ' closed.
                          boxes.Add(f.Text)
                          f.Close()
                      End If
                  End Sub, Sub()
                               ' The dialog is shown modally on the UI thread and disposed when it
                               ' closes.
                               Using dlg As New License
                                   dlg.ShowDialog(Program)
                               End Using
                           End Sub)
        Return (boxes, marks)
    End Function

    <Fact>
    Public Sub TheLicenceServerRefusesAndTheTrialGoesOn()
        StartServers()
        ' The validation result before activating, so that any change to it can be detected.
        Dim before = LicenseValidator.ValidateLicense().Result
        Dim answer = Activate("Ann", "Smith", "ann@example.org", "ABCDE12345FGHIJ67890KLMNO")
        ' The refusal shows as exactly one box with this caption.
        Assert.Equal({"Wrong Validation Details"}, answer.Boxes)
        ' All four fields were filled, so none is marked.
        Assert.Equal({"", "", "", ""}, answer.Marks)
        ' Validation is unchanged, so the trial goes on.
        Assert.Equal(before, LicenseValidator.ValidateLicense().Result)
        ' No license file is written after a refusal.
        Assert.False(File.Exists(Path.Combine(Investment_OFX_Writer.My.MyProject.Application.Info.DirectoryPath, "InvLicense.dat")))
        ' The rgKey setting stays False after a refusal.
        Assert.False(Investment_OFX_Writer.My.MySettings.Default.rgKey)
    End Sub

    <Fact>
    Public Sub AnEmptyFieldIsMarkedAndNothingIsSent()
        StartServers()
        ' The second field, given to TextBox2, is left empty.
        Dim answer = Activate("Ann", "", "ann@example.org", "ABCDE12345FGHIJ67890KLMNO")
        ' No box opens, which shows that nothing was sent to the server.
        Assert.Empty(answer.Boxes)
        ' Only the empty field carries the "Required field." mark.
        Assert.Equal({"", "Required field.", "", ""}, answer.Marks)
    End Sub
End Class
