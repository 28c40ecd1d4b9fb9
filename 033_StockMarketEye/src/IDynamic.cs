/*
 * Contract for an importer that supplies its toolbar button and loads a transaction file into
 * tables.
 */
using System.Data;
using System.Windows.Forms;

namespace StockMarketEye
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
