/*
 * Declares what a bank plugin provides: a toolbar button and a CSV transaction reader.
 */
using System.Data;
using System.Windows.Forms;

namespace USBank
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
