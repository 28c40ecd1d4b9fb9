' Interface pairing a lookup of a ToolStripButton by name with a Boolean method taking a path, two
' DataTables and a TextBox.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

Public Interface IDynamic
    Function GetButton(btName As String) As ToolStripButton
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
End Interface
