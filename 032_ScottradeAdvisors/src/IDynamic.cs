/*
 * Contract for a pluggable importer: supplies a toolbar button and a transaction-file reader.
 */
using System.Data;
using System.Windows.Forms;

namespace ScottradeAdvisors;

public interface IDynamic
{
    ToolStripButton GetButton(string btName);
    bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
}
