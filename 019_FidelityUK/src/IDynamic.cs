/*
 * Contract each importer plugin meets: supply its toolbar button and load a transaction file.
 */
using System.Data;
using System.Windows.Forms;

namespace FidelityUK
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);

        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
