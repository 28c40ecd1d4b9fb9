/*
 * Contract for an importer: supplies a toolbar button and reads transactions into tables.
 */
using System.Data;
using System.Windows.Forms;

namespace Scottrade
{
	public interface IDynamic
	{
		ToolStripButton GetButton(string btName);
		bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
	}
}
