''' <summary>
''' Contract: Gettrans takes a file path, two DataTables and a TextBox and returns a Boolean, while
''' GetButton returns a ToolStripButton for a name.
''' </summary>
Public Interface IDynamic

    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
    Function GetButton(btName As String) As ToolStripButton

End Interface
