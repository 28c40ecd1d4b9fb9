/*
 * Contract an importer meets: supply a toolbar button and parse a file into transaction and stock
 * tables.
 */
using System.Windows.Forms;
using System.Data;

namespace BNYMellon
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
