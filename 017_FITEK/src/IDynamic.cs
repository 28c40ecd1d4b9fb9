/*
 * Contract for an import plug-in: a toolbar button and transaction-file parsing into tables.
 */
using System.Data;
using System.Windows.Forms;

namespace FI_TEK
{
	public interface IDynamic
	{
		ToolStripButton GetButton(string btName);

		bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
	}
}
