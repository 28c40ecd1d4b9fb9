Imports System.Reflection

''' <summary>
''' For the tests of 004, 016, 024, 027, 028, 030, 031, 035, 036 and 038: a column of the grid's (or
''' another table's) rows, and an answer for the dialogs and boxes their imports open (Mono's forms).
''' </summary>
Public Module ScriptDialogs
    ''' <summary>The message boxes the last Answer saw: "caption: text".</summary>
    Public ReadOnly Shown As New List(Of String)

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
                               ChooseFile(f, pending.Dequeue())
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
