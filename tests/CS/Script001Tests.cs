using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>
    /// Scripts 001 to 014 (C#): a broker's file read by the script through the program's import
    /// step into an emptied grid, each box it shows noted and closed.
    /// </summary>
    public static class ScriptFile
    {
        /// <summary>The test data file tests/data/part/name.</summary>
        public static string Data(string part, string name) => Path.Combine(Harness.Root, "tests", "data", part, name);

        /// <summary>
        /// The titles of the boxes the import showed. A script's own file dialog is answered with
        /// the file (its name typed into the dialog's file box, then Open); any other box is closed.
        /// </summary>
        public static List<string> Import(string script, string fpath)
        {
            Harness.Clear();
            var bt = Harness.LoadScript(script);
            var shown = new List<string>();
            Harness.Answering(f =>
            {
                var fileBox = f.Controls.OfType<ComboBox>().FirstOrDefault(c => c.DropDownStyle == ComboBoxStyle.DropDown);
                if (fileBox == null)
                {
                    shown.Add(f.Text);
                    f.Close();
                    return;
                }
                fileBox.Text = fpath;
                Harness.Click(f, "Open");
            }, () => Harness.Program.ImportFile(bt, fpath));
            return shown;
        }

        /// <summary>Imports a file the script takes no row from: it shows the one box titled caption.</summary>
        public static void Rejects(string script, string fpath, string caption)
        {
            Assert.Equal(new[] { caption }, Import(script, fpath));
            Assert.Empty(Harness.Rows);
        }

        /// <summary>The grid's rows, each as its action, ticker, total and FITID.</summary>
        public static List<string> Rows => Harness.Rows.Select(r => $"{r["Action"]} {r["Ticker"]} {r["Total"]:0.00} {r["FITID"]}").ToList();

        /// <summary>The securities, each as its ticker, name, CUSIP and price.</summary>
        public static List<string> Securities => SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]}|{r["Name"]}|{r["CUSIP"]}|{r["Price"]:0.00}").ToList();

        /// <summary>What the script wrote in the program's text box.</summary>
        public static string Log => Harness.OnUI(() => Harness.Program.TextBox1.Text);
    }

    /// <summary>Script 001, Retirement Strategies: its CSV of contributions.</summary>
    public class Script001Tests
    {
        const string Head = "Date,Plan,Source,Ticker,Fund,Activity,Description,Units,Price,Amount";

        [Fact]
        public void ReadsContributionsAndTheirFunds()
        {
            Assert.Empty(ScriptFile.Import("RetirementStrategies", ScriptFile.Data("001", "retirement.csv")));
            Assert.Equal(new[] { "Contribution VFIAX 600.00 FITID20240305001", "Contribution VFIAX 200.00 FITID20240305002",
                                 "Exchange In VBTLX 100.00 FITID20240306001" }, ScriptFile.Rows);
            Assert.Equal(new[] { "VFIAX|Vanguard 500 Index|iCreateOFX0001|400.00", "VBTLX|Vanguard Total Bond|iCreateOFX0002|10.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void ARowOfZeroTotalIsLeftOut()
        {
            ScriptFile.Import("RetirementStrategies", Harness.TempFile("rs.csv", Head,
                "3/5/2024,401k,EE,VFIAX,Vanguard 500 Index,Contribution,Payroll,1.5,$400.00,$600.00",
                "3/6/2024,401k,EE,VBTLX,Vanguard Total Bond,Fee,Admin fee,0,$10.00,$0.00"));
            Assert.Equal(new[] { "Contribution VFIAX 600.00 FITID20240305001" }, ScriptFile.Rows);
        }

        [Fact]
        public void ABadDateIsReportedAndTheEmptyFileSaysSo()
        {
            ScriptFile.Rejects("RetirementStrategies", Harness.TempFile("rs.csv", Head,
                "2024-03-05,401k,EE,VFIAX,Vanguard 500 Index,Contribution,Payroll,1.5,$400.00,$600.00"), "File empty error.");
            Assert.Matches("Date Parse fail, Line number: -?\\d+\r\n2024-03-05,401k", ScriptFile.Log);
        }
    }
}
