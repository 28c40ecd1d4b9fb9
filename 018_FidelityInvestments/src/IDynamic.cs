/*
 * Declares the two members an import module exposes: its toolbar button and its file-to-tables
 * transaction parser.
 */
using System.Data;
using System.Windows.Forms;

namespace Fidelity_Investments
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);

        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
