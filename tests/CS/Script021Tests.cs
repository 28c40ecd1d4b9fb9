using System.Collections.Generic;
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 021, Foreign and Colonial: its transactions CSV.</summary>
    public class Script021Tests
    {
        const string Head = "Account,Date,Transaction,Description,Quantity,Costs,Reference";

        [Fact]
        public void ReadsPurchasesAndSales()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fandc.csv", Head,
                "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1",
                "SIP 1,6/3/2021,Sold,Alpha Beta Fund - Acc,40,3.00,FC2");
            Harness.Import(Harness.LoadScript("ForeignandColonial"), csv);
            var rows = Harness.Rows;
            Assert.Equal(new[] { "Bought", "Sold" }, rows.Select(r => (string)r["OAction"]));
            Assert.Equal(new[] { "ABFun", "ABFun" }, rows.Select(r => (string)r["Ticker"]));
            Assert.Equal(new[] { 250m, 120m }, rows.Select(r => (decimal)r["Total"]));
            Assert.Equal(new[] { "FC1", "FC2" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new[] { "ABFun Alpha Beta Fund - Acc" },
                SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]} {r["Name"]}"));
        }

        [Fact]
        public void TheChargeIsPointEightPercentOfTheTotal()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fandc.csv", Head,
                "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1",
                "SIP 1,6/3/2021,Sold,Alpha Beta Fund - Acc,40,3.00,FC2");
            Harness.Import(Harness.LoadScript("ForeignandColonial"), csv);
            Assert.Equal(new[] { 2m, 0.96m }, Harness.Rows.Select(r => (decimal)r["Fees"]));
            Assert.Equal(new[] { 2.48m, 3.024m }, Harness.Rows.Select(r => (decimal)r["Price"]));
        }

        [Fact]
        public void RowsThatCannotBeReadAreReported()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fandc.csv", Head, "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,1.5,2.50,FC1");
            var bt = Harness.LoadScript("ForeignandColonial");
            var shown = new List<string>();
            Harness.Answering(f => { shown.Add(f.Text); f.Close(); }, () => Harness.Program.ImportFile(bt, csv));
            Assert.Equal(new[] { "Error loading" }, shown);
            Assert.Empty(Harness.Rows);
        }
    }
}
