''' <summary>
''' Declares two members: one returns a ToolStripButton for a name, the other takes a path, two
''' DataTables and a TextBox and returns a Boolean.
''' </summary>
Public Interface IDynamic

    Function GetButton(ByVal btName As String) As ToolStripButton

    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable,
                       ByVal tBox As TextBox) As Boolean

End Interface
