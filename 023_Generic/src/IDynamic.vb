' Declares a contract pairing a toolbar-button lookup with a Boolean-returning path-and-tables
' routine.
Option Explicit On

Public Interface IDynamic
    Function GetButton(ByVal btName As String) As ToolStripButton
    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
End Interface
