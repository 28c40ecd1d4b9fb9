Imports System.IO
Imports System.Reflection

''' <summary>
''' For the tests of the Excel-reading scripts (004, 016, 027, 028, 030): their data files, the grid's
''' rows, and an answer for the dialogs they open themselves (Mono's forms).
''' </summary>
Public Module ScriptDialogs
    ''' <summary>The message boxes the last Answer saw: "caption: text".</summary>
    Public ReadOnly Shown As New List(Of String)

    ''' <summary>
    ''' The program finds the scripts' packages (ExcelDataReader) in downloads through its App.config's
    ''' probing; the test process, whose configuration is its own, looks there too.
    ''' </summary>
    Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim dll = Path.Combine(Downloads, New AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(dll), Assembly.LoadFrom(dll), Nothing)
            End Function
    End Sub

    Public Function Data(part As String, name As String) As String
        Return Path.Combine(Root, "tests", "data", part, name)
    End Function

    Public Function Rows() As List(Of DataRow)
        Return SerializedTables.PayLoad.Rows.Cast(Of DataRow).ToList
    End Function

    Public Function Column(Of T)(name As String, Optional table As DataTable = Nothing) As List(Of T)
        Return If(table, SerializedTables.PayLoad).Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(name)), Nothing, CType(r(name), T))).ToList
    End Function

    ''' <summary>
    ''' A handler for Harness.Answering: each file dialog gets the next of files (Cancel when none is
    ''' left), the currency dialog currency, a message box its button messageButton; other forms go to other.
    ''' </summary>
    Public Function Answer(files As String(), Optional currency As String = "USD", Optional messageButton As String = "OK",
                           Optional other As Action(Of Form) = Nothing) As Action(Of Form)
        Dim pending As New Queue(Of String)(files)
        Shown.Clear()
        Return Sub(f)
                   Select Case f.GetType.Name
                       Case "DialogForm"
                           If pending.Count = 0 Then
                               Click(f, "Cancel")
                           Else
                               Dim owner = f.GetType.GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                               CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), ComboBox).Text = pending.Dequeue()
                               Click(f, "Open")
                           End If
                       Case "CurrencyDialog"
                           f.Controls.OfType(Of ComboBox).Single.SelectedItem = currency
                           Click(f, "OK")
                       Case "MessageBoxForm"
                           Shown.Add($"{f.Text}: {f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)}")
                           Click(f, messageButton)
                       Case Else
                           other(f)
                   End Select
               End Sub
    End Function
End Module
