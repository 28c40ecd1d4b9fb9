/*
 * Declares the toolbar-button and transaction-import members that FreeTrade implements.
 */
namespace FreeTrade
{
    public interface IDynamic
    {
        System.Windows.Forms.ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, System.Data.DataTable retTable,
                System.Data.DataTable stockTable, System.Windows.Forms.TextBox tBox);
    }
}
