using System.Collections.Generic;
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 018, Fidelity Investments: its account history CSV.</summary>
    public class Script018Tests
    {
        const string Head = "Run Date,Action,Symbol,Security Description,Security Type,Quantity,Price ($),Commission ($),Fees ($),Accrued Interest ($),Amount ($),Settlement Date";

        [Fact]
        public void ReadsDividendsReinvestmentsAndTaxes()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fidelity.csv", Head,
                "3/5/2024,DIVIDEND RECEIVED,FXAIX,FIDELITY 500 INDEX,Cash,,,,,,12.34,",
                "3/5/2024,REINVESTMENT,FXAIX,FIDELITY 500 INDEX,Cash,0.07,176.29,,0.01,,-12.34,",
                "3/6/2024,FED TAX WITHHELD,,No Description,Cash,,,,,,-5.00,");
            Harness.Import(Harness.LoadScript("FidelityInvestments"), csv);
            var rows = Harness.Rows;
            Assert.Equal(new[] { "Investment Income", "Re Invest", "Other Expense" }, rows.Select(r => (string)r["Action"]));
            Assert.Equal(new object[] { "FXAIX", "FXAIX", System.DBNull.Value }, rows.Select(r => r["Ticker"]));
            Assert.Equal(new[] { 12.34m, 12.34m, 5m }, rows.Select(r => (decimal)r["Total"]));
            Assert.Equal(new[] { 0m, 0.01m, 0m }, rows.Select(r => (decimal)r["Fees"]));
            Assert.Equal(new[] { "ID20240305001", "ID20240305002", "ID20240306001" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new[] { "FXAIX FIDELITY 500 INDEX 176.29" },
                SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]} {r["Name"]} {r["Price"]}"));
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fidelity.csv", Head);
            var bt = Harness.LoadScript("FidelityInvestments");
            var shown = new List<string>();
            Harness.Answering(f => { shown.Add(f.Text); f.Close(); }, () => Harness.Program.ImportFile(bt, csv));
            Assert.Equal(new[] { "File empty error." }, shown);
            Assert.Contains("Date Parse fail", Harness.OnUI(() => Harness.Program.TextBox1.Text));
        }
    }
}
