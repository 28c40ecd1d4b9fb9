' Contract for an importer: build its toolbar button and parse a file into transaction and stock
' tables.
Imports System.Data
Imports System.Windows.Forms

Public Interface IDynamic
    Function GetButton(ByVal btName As String) As ToolStripButton
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
End Interface
