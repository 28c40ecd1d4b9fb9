#nullable enable
using System;
using System.Data;
using System.Windows.Forms;
namespace RetirementStrategies
{
    // The new module must implement the following input interface:
    public interface IDynamic
    {
        /// <summary>
        /// Builds the toolbar button the host shows for this plug-in.
        /// </summary>
        ToolStripButton GetButton(string btName);
        /// <summary>
        /// Fills retTable and stockTable from the file at fpath and writes diagnostics to tBox.
        /// </summary>
        bool Gettrans(System.String fpath, System.Data.DataTable retTable, System.Data.DataTable stockTable,
                             System.Windows.Forms.TextBox tBox);
    }
}
