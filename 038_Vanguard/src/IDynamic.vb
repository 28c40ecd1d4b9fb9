''' <summary>
''' Contract for implementers: look up a toolbar button by name, and process a file with two tables
''' and a text box.
''' </summary>
Public Interface IDynamic

    Function GetButton(ByVal btName As String) As ToolStripButton
    ''' <summary>
    ''' The Boolean result's meaning is left to each implementation.
    ''' </summary>
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
End Interface
