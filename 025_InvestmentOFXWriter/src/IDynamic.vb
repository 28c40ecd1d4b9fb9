''' <summary>
''' Implementers give a toolbar button by name and a Boolean method over a path, two tables and a
''' text box.
''' </summary>
Public Interface IDynamic
    Function GetButton(btName As String) As Windows.Forms.ToolStripButton
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As Windows.Forms.TextBox) As Boolean
End Interface
