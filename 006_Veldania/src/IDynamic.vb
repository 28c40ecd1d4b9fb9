''' <summary>
''' Declares two members: a Boolean-returning call taking a path, two DataTables and a TextBox, and
''' a ToolStripButton lookup by name.
''' </summary>
Public Interface IDynamic
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
    Function GetButton(btName As String) As ToolStripButton
End Interface
