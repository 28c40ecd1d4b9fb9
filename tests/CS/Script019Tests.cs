using System.Collections.Generic;
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 019, Fidelity UK: its older sectioned CSV and its newer 12-column one.</summary>
    public class Script019Tests
    {
        const string Head = "Account Number,Deal Date,Type,Reference,Units,Price,Amount,Status";

        [Fact]
        public void ReadsTheSectionsOfTheOlderLayout()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fidelityuk.csv", Head,
                "Holding,Global Index Fund Acc",
                "AB123,12/3/24,Buy,R1,400,250,1000.00,Completed",
                "Holding,Sterling Bond Inc",
                "AB123,14/3/24,Sell,R2,10,10050,1005.00,");
            Harness.Import(Harness.LoadScript("FidelityUK"), csv);
            var rows = Harness.Rows;
            Assert.Equal(new[] { "Buy", "Sell" }, rows.Select(r => (string)r["OAction"]));
            Assert.Equal(new[] { "GIFAcc", "SBInc" }, rows.Select(r => (string)r["Ticker"]));
            Assert.Equal(new[] { 1000m, 1005m }, rows.Select(r => (decimal)r["Total"]));
            Assert.Equal(new[] { 2.5m, 100.5m }, rows.Select(r => (decimal)r["Price"]));
            Assert.Equal(new[] { "R1", "R2" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new[] { "GIFAcc Global Index Fund Acc", "SBInc Sterling Bond Inc" },
                SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]} {r["Name"]}"));
        }

        [Fact]
        public void TheNewerLayoutNamesEachSecurityAfterItsInvestment()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fidelityuk.csv", "Transaction history",
                "Order date,Completion date,Transaction type,Investments,Product Wrapper,Account Number,Source investment,Amount,Quantity,Price per unit,Reference Number,Status",
                "12 Mar 2024,14 Mar 2024,Buy,Global Index Fund Acc,ISA,AB123,Cash,\"1,000.00\",400,2.50,R100,Completed",
                "15-Mar-2024,,Sell,Global Index Fund Acc,ISA,AB123,Cash,260.00,100,2.60,R101,");
            Harness.Import(Harness.LoadScript("FidelityUK"), csv);
            Assert.Equal(new[] { "FITIDR100", "FITIDR101" }, Harness.Rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new[] { "Global Index Fund Acc Global Index Fund Acc 2.60" },
                SerializedTables.StockTable.Rows.Cast<DataRow>().Select(r => $"{r["Ticker"]} {r["Name"]} {r["Price"]}"));
        }

        [Fact]
        public void RowsThatCannotBeReadAreReported()
        {
            Harness.Clear();
            var csv = Harness.TempFile("fidelityuk.csv", Head, "Holding,Global Index Fund Acc", "AB123,12/3/24,Buy,R1,many,250,1000.00,");
            var bt = Harness.LoadScript("FidelityUK");
            var shown = new List<string>();
            Harness.Answering(f => { shown.Add(f.Text); f.Close(); }, () => Harness.Program.ImportFile(bt, csv));
            Assert.Equal(new[] { "Error loading" }, shown);
            Assert.Empty(Harness.Rows);
        }
    }
}
