/*
 * Contract for an importer: a toolbar button plus loading transactions from a file.
 */
using System.Data;
using System.Windows.Forms;

namespace Frandcl
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
