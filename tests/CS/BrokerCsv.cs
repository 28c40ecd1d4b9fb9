using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Investment_OFX_Writer;

namespace Tests.CS
{
    /// <summary>
    /// A broker's file of the given lines, written for a test and read by a script through the
    /// program's import step (ScriptFile.Import), into an emptied grid.
    /// </summary>
    public static class BrokerCsv
    {
        /// <summary>The grid's rows after the script read the file.</summary>
        public static List<DataRow> Import(string script, params string[] lines)
        {
            Boxes(script, lines);
            return Harness.Rows;
        }

        /// <summary>The titles of the boxes the import showed.</summary>
        public static List<string> Boxes(string script, params string[] lines) => ScriptFile.Import(script, Harness.TempFile(script + ".csv", lines));

        /// <summary>A column of the rows.</summary>
        public static List<T> Col<T>(this IEnumerable<DataRow> rows, string name) => rows.Select(r => (T)r[name]).ToList();

        /// <summary>The securities, each as its ticker, name and price.</summary>
        public static List<string> Securities => SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]} {r["Name"]} {r["Price"]}").ToList();
    }
}
