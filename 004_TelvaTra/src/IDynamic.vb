' Defines a contract for looking up ToolStripButtons by name and for a Boolean-returning Gettrans.
Imports System.Data

Imports System.Windows.Forms

Public Interface IDynamic
    Function GetButton(ByVal btName As String) As ToolStripButton

    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
End Interface
