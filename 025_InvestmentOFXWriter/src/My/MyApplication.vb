' Sets up a Windows Forms app on the Visual Basic application framework and handles its unhandled
' exceptions. The constructor sets framework options, OnCreateMainForm picks Form1, and Startup
' hooks an assembly-resolve handler. When an exception goes unhandled, the app keeps running.
' Settings are reset if configuration caused the failure, the error is appended to a text file
' under the machine-wide data folder, and Form1 shows a flag. If those steps fail, the framework
' log records the exception instead.
Imports System.Configuration
Imports System.IO

Namespace My
Partial Friend Class MyApplication
    Private Sub AppStart(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblies
    End Sub

    Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        ' Keeps the app running after the exception instead of letting the framework shut it down.
        e.ExitApplication = False
        Dim dataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim dir = Path.Combine(dataPath, "iCreateOFX Logs")

        Try
            ' Matches a configuration error raised directly or wrapped one level deep, so a
            ' corrupt settings file is replaced with defaults.
            If TypeOf e.Exception Is ConfigurationErrorsException OrElse
               TypeOf e.Exception.InnerException Is ConfigurationErrorsException Then
                My.Settings.Reset()
                My.Settings.Save()
            End If
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            File.AppendAllText(Path.Combine(dir, $"{My.Application.Info.AssemblyName}_Unhandled.txt"),
                           $"{My.Computer.Clock.GmtTime} - Unhandled Exception ({My.Application.Info.Version}): {e.Exception.Message} - {e.Exception.StackTrace}{vbCrLf}")
        Catch ex As ConfigurationErrorsException
            ' A failed reset or save lands here, which skips the file append above.
            My.Application.Log.WriteException(e.Exception, TraceEventType.Warning, $"Error resetting configuraion in iCreateOFX Basic {My.Application.Info.Version.ToString} at {My.Computer.Clock.GmtTime.ToString} {vbCrLf}StackTrace=> {e.Exception.StackTrace}.")
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' The log could not be written: the notice's own write below is tried, its failure logged.
        End Try
        'give the user notice of the error 
        Try
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            File.AppendAllText(Path.Combine(dir, $"{My.Application.Info.AssemblyName}_Unhandled.txt"), $"{My.Computer.Clock.GmtTime} - Unhandled Exception ({My.Application.Info.Version}): {e.Exception.Message} - {e.Exception.StackTrace}{vbCrLf}")
            ' Form1 is the main form's default instance, so the user sees this label change on the
            ' open window.
            My.Forms.Form1.UnExcLbl.Text = "T"
        Catch ex As Exception
            ' If the notice fails, the exception goes to the framework log at Critical level.
            My.Application.Log.WriteException(e.Exception, TraceEventType.Critical, $"Unhandled Exception in iCreateOFX Basic {My.Application.Info.Version.ToString} at {My.Computer.Clock.GmtTime.ToString} {vbCrLf}StackTrace=> {e.Exception.StackTrace}.")
        End Try
    End Sub
    Private Function ResolveAssemblies(sender As Object, e As ResolveEventArgs) As System.Reflection.Assembly
        'Gets the name of the DLL
        Dim desiredAssembly = New System.Reflection.AssemblyName(e.Name)
        Select Case desiredAssembly.Name
            Case "the name of your assembly"
        End Select
        ' Returning Nothing tells the runtime this handler supplied no assembly.
        Return Nothing
    End Function

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        ' Allows several instances, saves settings on exit and ends the app when the main form
        ' closes.
        Me.IsSingleInstance = False
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.Form1
    End Sub
End Class
End Namespace
