/*
 * Defines an import plugin contract: a toolbar button, plus a CSV transaction loader.
 */
using System.Data;
using System.Windows.Forms;

namespace  LightSpeed
{
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
