''' <summary>
''' Contract requiring Gettrans, taking a file path, two tables and a text box, and GetButton, which
''' returns a toolbar button by name.
''' </summary>
Public Interface IDynamic
    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
    Function GetButton(ByVal btName As String) As ToolStripButton
End Interface
