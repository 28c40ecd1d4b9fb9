/*
 * Declares the toolbar button builder and file-to-tables transaction reader that DailyAccess
 * implements.
 */
using System.Data;
using System.Windows.Forms;

namespace DailyAccess
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);

        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
