' Declares an interface that looks up a toolbar button by name and runs a Boolean-returning
' operation on a path, two tables and a text box.
Imports System.Windows.Forms
Imports System.Data

Public Interface IDynamic
 Function GetButton(btName As String) As ToolStripButton
 Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
End Interface
