using System.Collections.Generic;
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 015, Dodge And Cox: its transactions CSV.</summary>
    public class Script015Tests
    {
        const string Head = "Trade Date,Account,Description,Amount,Price,Shares,Balance,Settlement Date";

        [Fact]
        public void ReadsPurchasesAndDividends()
        {
            Harness.Clear();
            var csv = Harness.TempFile("dc.csv", Head,
                "1/5/2024,1234,Purchase - DODGX,\"$1,000.00\",$250.00,4,4,1/8/2024",
                "2/1/2024,1234,DIVIDEND REINVEST,$10.00,$250.00,0.04,4.04,2/1/2024",
                "3/1/2024,1234,Purchase - DODFX,$500.00,$10.00,50,50,3/4/2024");
            Harness.Import(Harness.LoadScript("DodgeAndCox"), csv);
            var rows = Harness.Rows;
            Assert.Equal(new[] { "Buy", "Re Invest", "Buy" }, rows.Select(r => (string)r["Action"]));
            Assert.Equal(new[] { "DODGX", "DODGX", "DODFX" }, rows.Select(r => (string)r["Ticker"]));
            Assert.Equal(new[] { 1000m, 10m, 500m }, rows.Select(r => (decimal)r["Total"]));
            Assert.Equal(new[] { "FITID20240105001", "FITID20240201001", "FITID20240301001" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new[] { "DODGX 250.00", "DODFX 10.00" },
                SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Name"]} {r["Price"]:0.00}"));
        }

        [Fact]
        public void RowsOfOneTradeDateWithOtherSettlementDatesAreAllKept()
        {
            Harness.Clear();
            var csv = Harness.TempFile("dc.csv", Head,
                "1/5/2024,1234,Purchase - DODGX,$1000.00,$250.00,4,4,1/8/2024",
                "1/5/2024,1234,DIVIDEND REINVEST,$10.00,$250.00,0.04,4.04,1/5/2024");
            Harness.Import(Harness.LoadScript("DodgeAndCox"), csv);
            Assert.Equal(new[] { "FITID20240105001", "FITID20240105002" }, Harness.Rows.Select(r => (string)r["FITID"]));
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            Harness.Clear();
            var csv = Harness.TempFile("dc.csv", Head, "1/5/2024,1234,Purchase - DODGX,,$250.00,4,4,1/8/2024");
            var bt = Harness.LoadScript("DodgeAndCox");
            var shown = new List<string>();
            Harness.Answering(f => { shown.Add(f.Text); f.Close(); }, () => Harness.Program.ImportFile(bt, csv));
            Assert.Equal(new[] { "File empty error." }, shown);
            Assert.Empty(Harness.Rows);
        }
    }
}
