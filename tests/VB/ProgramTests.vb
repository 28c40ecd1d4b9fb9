''' <summary>
''' The program's start: its licence check (a new machine is in its trial) and its script stack.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub StartsInTheTrialWithTheScriptStackOpen()
        ' The start log and the toolbar belong to the form, so they are read through OnUI rather
        ' than from the test's own thread.
        Assert.Contains("Info: Timestamps collected:", OnUI(Function() StartLog))
        Assert.Matches("Trial: \d+ days remaining", OnUI(Function() StartLog))
        Assert.True(OnUI(Function() Program.ToolStrip1.Enabled))
        ' ValidateLicense is called directly here; a machine with no license file must report
        ' TrialActive with between 1 and 30 days left.
        Dim result = LicenseValidator.ValidateLicense()
        Assert.Equal(LicenseValidator.ValidationResult.TrialActive, result.Result)
        Assert.InRange(result.DaysRemaining, 1, 30)
    End Sub

    <Fact>
    Public Sub ALicenseFileOfAnotherMachineIsRefused()
        ' The validator looks for InvLicense.dat in the program's own folder; the Finally deletes
        ' it so that other tests still see the trial.
        Dim licPath = IO.Path.Combine(Investment_OFX_Writer.My.MyProject.Application.Info.DirectoryPath, "InvLicense.dat")
        ' The written text is not a license issued for this machine, so the result must be
        ' InvalidLicense with the machine message and must not fall back to the trial.
        IO.File.WriteAllText(licPath, "bm90IHRoaXMgbWFjaGluZQ==")
        Try
            Dim result = LicenseValidator.ValidateLicense()
            Assert.Equal(LicenseValidator.ValidationResult.InvalidLicense, result.Result)
            Assert.Equal("The license file does not belong to this machine.", result.Message)
        Finally
            IO.File.Delete(licPath)
        End Try
    End Sub

    <Fact>
    Public Sub LoadPluginsPutsTheScriptsButtonInTheStack()
        ' LoadScript returns the toolbar button, whose Tag holds the script's name and whose Text
        ' starts with the assembly's full name.
        Dim bt = LoadScript("Generic")
        Assert.Equal("Generic", bt.Tag)
        Assert.StartsWith("Generic, Version=", bt.Text)
        Assert.True(bt.Available)
        ' Loading it again replaces the button.
        LoadScript("Generic")
        ' After the second load, a count of 1 rather than 2 shows that the earlier button was
        ' taken out of the toolbar.
        Assert.Equal(1, OnUI(Function() Program.ToolStrip1.Items.OfType(Of ToolStripButton).Count(Function(b) CStr(b.Tag) = "Generic")))
    End Sub

    <Fact>
    Public Sub GenericReadsAHeaderlessFileFromItsFirstRow()
        ' Clear empties the grid and the securities, so that row 0 of each belongs to this import.
        Clear()
        ' The file has no header line; if its first row were skipped as a header, the Memo column
        ' would hold only "Second row".
        Dim csv = TempFile("generic.csv",
                           "01/02/2024,01/04/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,First row",
                           "01/03/2024,01/05/2024,Stock - Sell,ABC,4,6.00,1.00,23.00,Second row")
        Assert.True(Import(LoadScript("Generic"), csv))
        Dim rows = Harness.Rows()
        Assert.Equal({"First row", "Second row"}, rows.Select(Function(r) CStr(r("Memo"))))
        ' Each FITID is the trade date as yyyyMMdd plus a three-digit count within that date, so
        ' 01/02/2024 gives FITID20240102001.
        Assert.Equal({"FITID20240102001", "FITID20240103001"}, rows.Select(Function(r) CStr(r("FITID"))))
        Assert.Equal(51D, CDec(rows(0)("Total")))
        ' The import adds the new ticker ABC to the securities table.
        Assert.Equal("ABC", SerializedTables.StockTable.Rows(0)("Ticker"))
    End Sub
End Class

Public Class CrashLogTests
    <Fact>
    Public Sub AnUnhandledExceptionIsLoggedAndMarkedAndTheProgramGoesOn()
        Dim app = Investment_OFX_Writer.My.MyProject.Application
        ' The arguments start with ExitApplication True, and the handler must clear it.
        Dim args As New Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs(True, New InvalidOperationException("crash for the log"))
        ' The handler is not public, so it is found by reflection and invoked on the UI thread
        ' with the application as its sender.
        OnUI(Sub() app.GetType.GetMethod("MyApplication_UnhandledException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, {app, args}))
        Assert.False(args.ExitApplication)
        Assert.Equal("T", OnUI(Function() Program.UnExcLbl.Text))
        Dim log = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs", "InvestmentOFXWriter_Unhandled.txt")
        ' The heading and the message are on the last line, so each exception is appended as a
        ' single line.
        Assert.Contains("Unhandled Exception", IO.File.ReadAllLines(log).Last)
        Assert.Contains("crash for the log", IO.File.ReadAllLines(log).Last)
    End Sub

    <Fact>
    Public Sub ALogThatCannotBeWrittenDoesNotCrashTheHandler()
        Dim app = Investment_OFX_Writer.My.MyProject.Application
        Dim args As New Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs(True, New InvalidOperationException("crash without a log"))
        Dim log = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "iCreateOFX Logs", "InvestmentOFXWriter_Unhandled.txt")
        Dim kept = log & ".kept"
        ' Any existing log is moved aside and restored in the Finally, so that this test keeps
        ' earlier entries.
        If IO.File.Exists(log) Then IO.File.Move(log, kept)
        ' A folder where the log file goes: the log cannot be appended to.
        IO.Directory.CreateDirectory(log)
        Try
            OnUI(Sub() app.GetType.GetMethod("MyApplication_UnhandledException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, {app, args}))
            ' Even when the append fails, the handler must still leave ExitApplication False.
            Assert.False(args.ExitApplication)
        Finally
            ' The folder must be removed first, because it occupies the path the kept log is moved
            ' back to.
            IO.Directory.Delete(log)
            If IO.File.Exists(kept) Then IO.File.Move(kept, log)
        End Try
    End Sub
End Class
