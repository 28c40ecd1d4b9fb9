' Importer contract: a toolbar button, plus a file reader filling transaction and holding tables.
Imports System.Windows.Forms

Public Interface IDynamic
    Function GetButton(ByVal btName As String) As ToolStripButton
    ''' <summary>
    ''' CryptoCom's implementation always returns False, reporting row errors in tBox.
    ''' </summary>
    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
End Interface
