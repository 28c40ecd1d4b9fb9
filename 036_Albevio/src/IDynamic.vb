''' <summary>
''' Contract for looking up a ToolStripButton by name, and for taking a file path, two DataTables
''' and a TextBox and returning a Boolean.
''' </summary>
Public Interface IDynamic

    Function GetButton(btName As String) As ToolStripButton
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean

End Interface
