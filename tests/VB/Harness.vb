Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's main window (the default Form1, past its licence check) on one UI thread
''' for every test, and answers the forms that open modally.
''' </summary>
Public Module Harness
    Private ui As Thread
    Private main As Form1
    Private answer As Action(Of Form)
    ''' <summary>The log as start-up left it (scripts clear the log when they read a file).</summary>
    Public StartLog As String
    Private failure As Exception
    Private ReadOnly handled As New HashSet(Of Form)

    ''' <summary>The repository's root folder.</summary>
    Public ReadOnly Property Root As String
        Get
            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(dir, "Directory.Build.props"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Return dir
        End Get
    End Property

    ''' <summary>Where the build puts the scripts: the program's downloads folder.</summary>
    Public ReadOnly Property Downloads As String
        Get
            Return Path.Combine(Root, "025_InvestmentOFXWriter", "src", "bin", "Debug", "net48", "downloads")
        End Get
    End Property

    Private ReadOnly started As New ManualResetEventSlim

    ''' <summary>
    ''' The started main window; start-up's own dialog (the trial's License) is cancelled. Once
    ''' closed (Restart), the settings are saved as at the program's Shutdown, after its main form,
    ''' the tables read back, and the program started again on the same thread.
    ''' </summary>
    Public ReadOnly Property Program As Form1
        Get
            If ui Is Nothing Then
                ' The program finds the scripts' packages (ExcelDataReader) in downloads through its App.config's
                ' probing; the test process, whose configuration is its own, looks there too.
                AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                    Function(sender, e)
                        Dim dll = Path.Combine(Downloads, New Reflection.AssemblyName(e.Name).Name & ".dll")
                        Return If(File.Exists(dll), Reflection.Assembly.LoadFrom(dll), Nothing)
                    End Function
                ui = New Thread(Sub()
                                    Dim timer As New Windows.Forms.Timer With {.Interval = 100}
                                    AddHandler timer.Tick, AddressOf Answer_Tick
                                    timer.Start()
                                    Do
                                        main = Investment_OFX_Writer.My.MyProject.Forms.Form1
                                        AddHandler main.Bizwrk.RunWorkerCompleted, Sub() started.Set()
                                        Application.Run(main)
                                        Investment_OFX_Writer.My.MySettings.Default.Save()
                                        SerializedTables.ReloadFromSettings()
                                    Loop
                                End Sub) With {.IsBackground = True}
                ui.SetApartmentState(ApartmentState.STA)
                ui.Start()
                WaitForStart()
            End If
            Return main
        End Get
    End Property

    ''' <summary>
    ''' Waits until the licence check's completion, and so its dialog (the trial's License), has
    ''' returned: a main form closed while that dialog's modal loop runs never ends its Application.Run.
    ''' </summary>
    Private Sub WaitForStart()
        If Not started.Wait(60000) OrElse Not SpinWait.SpinUntil(Function() CBool(main.Invoke(Function() main._initializationComplete AndAlso main.ToolStrip1.Enabled)), 60000) Then
            Throw New InvalidOperationException("The program did not open its script stack (run the tests with the console runner beside them, as the README says): " & main.TextBox1.Text)
        End If
        StartLog = CStr(main.Invoke(Function() main.TextBox1.Text))
    End Sub

    Private Sub Answer_Tick(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList
            If f Is main OrElse Not f.Visible OrElse Not handled.Add(f) Then Continue For
            ' Answered from the message loop, so a dialog the answer opens gets its own turn.
            Dim handler = answer
            f.BeginInvoke(Sub()
                              Try
                                  If handler Is Nothing Then f.Close() Else handler(f)
                              Catch ex As Exception
                                  ' A handler that fails closes the form, so the test reports it instead of waiting.
                                  failure = ex
                                  f.Close()
                              End Try
                          End Sub)
        Next
    End Sub

    ''' <summary>Runs code on the UI thread; its exceptions come back to the test.</summary>
    Public Sub OnUI(action As Action)
        Program.Invoke(action)
    End Sub

    Public Function OnUI(Of T)(func As Func(Of T)) As T
        Return CType(Program.Invoke(func), T)
    End Function

    ''' <summary>Runs action with the program's UI thread in the given culture (as on a machine set to it).</summary>
    Public Sub InCulture(name As String, action As Action)
        ' Mono's Invoke runs a call in the culture of the thread that invokes it: both are set.
        Dim was = Thread.CurrentThread.CurrentCulture
        Dim culture As New Globalization.CultureInfo(name)
        Thread.CurrentThread.CurrentCulture = culture
        OnUI(Sub() Thread.CurrentThread.CurrentCulture = culture)
        Try
            action()
        Finally
            Thread.CurrentThread.CurrentCulture = was
            OnUI(Sub() Thread.CurrentThread.CurrentCulture = was)
        End Try
    End Sub

    ''' <summary>While action runs, each form that opens is handed to handler to answer.</summary>
    Public Sub Answering(handler As Action(Of Form), action As Action)
        Dim started = Program
        answer = handler
        failure = Nothing
        Try
            OnUI(action)
        Finally
            answer = Nothing
        End Try
        If failure IsNot Nothing Then Throw New InvalidOperationException("A dialog's answer failed.", failure)
    End Sub

    ''' <summary>Clicks the form's button whose text (without its "&amp;") is text.</summary>
    Public Sub Click(f As Form, text As String)
        Dim all As New List(Of Control)
        Dim pending As New Queue(Of Control)({f})
        Do While pending.Count > 0
            Dim c = pending.Dequeue()
            all.Add(c)
            For Each child As Control In c.Controls
                pending.Enqueue(child)
            Next
        Loop
        all.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>The file dialog (Mono's) whose form f is, or Nothing for any other form.</summary>
    Public Function FileDialogOf(f As Form) As FileDialog
        If f.GetType.Name <> "DialogForm" Then Return Nothing
        Return TryCast(f.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), FileDialog)
    End Function

    ''' <summary>Answers a file dialog's form with the file's full path: typed as its file name, then Open (Save in a save dialog).</summary>
    Public Sub ChooseFile(f As Form, fpath As String)
        Dim dialog = FileDialogOf(f)
        CType(GetType(FileDialog).GetField("fileNameComboBox", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog), ComboBox).Text = fpath
        Click(f, If(TypeOf dialog Is SaveFileDialog, "Save", "Open"))
    End Sub

    ''' <summary>A script's button clicked as a user does, the file chosen in the file dialog it opens.</summary>
    Public Sub ClickScript(button As ToolStripButton, fpath As String)
        Answering(Sub(f) ChooseFile(f, fpath), Sub() button.PerformClick())
    End Sub

    ''' <summary>A grid's cell edited as a user does: made current, its editor given the value (picked in a drop-down), left.</summary>
    Public Sub EditCell(cell As DataGridViewCell, value As String)
        Dim grid = cell.DataGridView
        grid.CurrentCell = cell
        grid.BeginEdit(True)
        If TypeOf grid.EditingControl Is ComboBox Then DirectCast(grid.EditingControl, ComboBox).SelectedItem = value Else grid.EditingControl.Text = value
        grid.EndEdit()
    End Sub

    ''' <summary>A key pressed on a form.</summary>
    Public Sub Press(f As Form, key As Keys)
        f.GetType.GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>Form1.LoadPlugins on the built script, and the button it put in the stack.</summary>
    Public Function LoadScript(name As String) As ToolStripButton
        Return OnUI(Function()
                        Program.LoadPlugins(Path.Combine(Downloads, name & ".dll"), False)
                        Return Program.ToolStrip1.Items.OfType(Of ToolStripButton).Last(Function(b) CStr(b.Tag).Replace(" ", "") = name)
                    End Function)
    End Function

    ''' <summary>The import step after the file dialog, as the button's click runs it.</summary>
    Public Function Import(button As ToolStripButton, fpath As String) As Boolean
        Return OnUI(Function() Program.ImportFile(button, fpath))
    End Function

    ''' <summary>Empties the grid, the securities and the maps.</summary>
    Public Sub Clear()
        OnUI(Sub()
                 SerializedTables.PayLoad.Clear()
                 SerializedTables.PayLoad.DefaultView.Sort = String.Empty
                 SerializedTables.StockTable.Clear()
                 SerializedTables.MapsDictionary.Clear()
             End Sub)
    End Sub

    ''' <summary>A restart: the main form closed (disposed), and the program started again (see Program).</summary>
    Public Sub Restart()
        Dim closed = Program
        started.Reset()
        OnUI(Sub() closed.Close())
        WaitForStart()
        Assert.True(closed.IsDisposed)
    End Sub

    Private servers As String

    ''' <summary>
    ''' Starts the built stand-in (stubs/Servers) once per run on a free port, publishing the
    ''' program's downloads folder; the program's web requests then go through it as their proxy,
    ''' and the scripts' OpenFIGI searches (OPENFIGI_URL) to its /v2/search. Returns its address.
    ''' </summary>
    Public Function StartServers() As String
        If servers Is Nothing Then
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Dim exe = Path.Combine(Root, "stubs", "Servers", "bin", "Debug", "net48", "Servers.exe")
            Dim p = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port} ""{Downloads}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim ends As EventHandler = Sub() If Not p.HasExited Then p.Kill()
            AddHandler AppDomain.CurrentDomain.DomainUnload, ends
            AddHandler AppDomain.CurrentDomain.ProcessExit, ends
            Dim line As String
            Do
                line = p.StandardOutput.ReadLine()
                If line Is Nothing Then Throw New InvalidOperationException("The servers' stand-in ended before listening.")
            Loop Until line = "listening"
            servers = $"http://127.0.0.1:{port}/"
            Environment.SetEnvironmentVariable("OPENFIGI_URL", servers & "v2/search")
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy(servers)
        End If
        Return servers
    End Function

    ''' <summary>A test data file: tests/data/part/name.</summary>
    Public Function DataFile(part As String, name As String) As String
        Return Path.Combine(Root, "tests", "data", part, name)
    End Function

    ''' <summary>The grid's rows.</summary>
    Public Function Rows() As List(Of DataRow)
        Return SerializedTables.PayLoad.Rows.Cast(Of DataRow).ToList
    End Function

    ''' <summary>A file of the given lines in a fresh temporary folder.</summary>
    Public Function TempFile(name As String, ParamArray lines As String()) As String
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim fpath = Path.Combine(dir, name)
        File.WriteAllLines(fpath, lines)
        Return fpath
    End Function
End Module
