/*
 * Runs the Fidelity UK script on both its layouts and checks rows, securities, messages and logs.
 * In the older layout a Holding line names the fund for the trade lines under it. The newer layout
 * names the fund in each row and has a title line above its header. Several tests check that a
 * failing row is reported while the rows around it are kept.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 019, Fidelity UK: its older sectioned CSV and its newer 12-column one.</summary>
    public class Script019Tests
    {
        const string Head = "Account Number,Deal Date,Type,Reference,Units,Price,Amount,Status";
        const string NewHead = "Order date,Completion date,Transaction type,Investments,Product Wrapper,Account Number,Source investment,Amount,Quantity,Price per unit,Reference Number,Status";

        [Fact]
        public void ReadsTheSectionsOfTheOlderLayout()
        {
            // Each Holding line sets the fund for the trades that follow it, up to the next
            // Holding line.
            var rows = BrokerCsv.Import("FidelityUK", Head,
                "Holding,Global Index Fund Acc",
                "AB123,12/3/24,Buy,R1,400,250,1000.00,Completed",
                "Holding,Sterling Bond Inc",
                "AB123,14/3/24,Sell,R2,10,10050,1005.00,");
            Assert.Equal(new[] { "Buy", "Sell" }, rows.Col<string>("OAction"));
            // A ticker is the initials of every word but the last, plus the last word whole.
            // Global Index Fund Acc gives GIFAcc.
            Assert.Equal(new[] { "GIFAcc", "SBInc" }, rows.Col<string>("Ticker"));
            Assert.Equal(new[] { 1000m, 1005m }, rows.Col<decimal>("Total"));
            // Prices in the older layout are divided by 100: 250 gives 2.5 and 10050 gives 100.5.
            Assert.Equal(new[] { 2.5m, 100.5m }, rows.Col<decimal>("Price"));
            // In this layout the Reference column is used as the id unchanged.
            Assert.Equal(new[] { "R1", "R2" }, rows.Col<string>("FITID"));
            Assert.Equal(new[] { "GIFAcc Global Index Fund Acc 2.5", "SBInc Sterling Bond Inc 100.5" }, BrokerCsv.Securities);
        }

        [Fact]
        public void TheNewerLayoutNamesEachSecurityAfterItsInvestment()
        {
            // The two rows use different date forms, 12 Mar 2024 and 15-Mar-2024, and the second
            // has no completion date. Both rows must still load.
            var rows = BrokerCsv.Import("FidelityUK", "Transaction history",
                "Order date,Completion date,Transaction type,Investments,Product Wrapper,Account Number,Source investment,Amount,Quantity,Price per unit,Reference Number,Status",
                "12 Mar 2024,14 Mar 2024,Buy,Global Index Fund Acc,ISA,AB123,Cash,\"1,000.00\",400,2.50,R100,Completed",
                "15-Mar-2024,,Sell,Global Index Fund Acc,ISA,AB123,Cash,260.00,100,2.60,R101,");
            // Ids in the newer layout are FITID followed by the Reference Number.
            Assert.Equal(new[] { "FITIDR100", "FITIDR101" }, rows.Col<string>("FITID"));
            // The fund gets one entry, at the 2.60 price of its latest row.
            Assert.Equal(new[] { "Global Index Fund Acc Global Index Fund Acc 2.60" }, BrokerCsv.Securities);
        }

        [Fact]
        public void RowsThatCannotBeReadAreReported()
        {
            // Units of many cannot be parsed, so the row fails, the error box shows and no row is
            // kept.
            Assert.Equal(new[] { "Error loading" }, BrokerCsv.Boxes("FidelityUK", Head, "Holding,Global Index Fund Acc", "AB123,12/3/24,Buy,R1,many,250,1000.00,"));
            Assert.Empty(Harness.Rows);
        }

        [Fact]
        public void AnEmptyFileIsReadAsNoRows()
        {
            // With no lines at all there are no messages, no rows and nothing logged.
            Assert.Empty(BrokerCsv.Boxes("FidelityUK"));
            Assert.Empty(Harness.Rows);
            Assert.Empty(ScriptFile.Log);
        }

        [Fact]
        public void ReadsMonthNamesOnAMachineOfAnotherCulture()
        {
            // Under German culture the English month name Mar must still parse. sDate is the
            // completion date, 14 Mar.
            Harness.InCulture("de-DE", () => BrokerCsv.Import("FidelityUK", "Transaction history", NewHead,
                "12 Mar 2024,14 Mar 2024,Buy,Global Index Fund Acc,ISA,AB123,Cash,\"1,000.00\",400,2.50,R100,Completed"));
            Assert.Equal(new[] { new System.DateTime(2024, 3, 14) }, Harness.Rows.Col<System.DateTime>("sDate"));
            Assert.Equal(new[] { 1000m }, Harness.Rows.Col<decimal>("Total"));
        }
    

        [Fact]
        public void ARowThatFailsIsReportedBesideTheRowsRead()
        {
            // The second row has units of many and fails, but the first row must still be kept.
            Assert.Equal(new[] { "Error loading" }, BrokerCsv.Boxes("FidelityUK", "Transaction history", NewHead,
                "12 Mar 2024,14 Mar 2024,Buy,Global Index Fund Acc,ISA,AB123,Cash,1000.00,400,2.50,R100,Completed",
                "13 Mar 2024,15 Mar 2024,Buy,Global Index Fund Acc,ISA,AB123,Cash,1000.00,many,2.50,R101,Completed"));
            Assert.Equal(new[] { "FITIDR100" }, Harness.Rows.Col<string>("FITID"));
        }
    

        [Fact]
        public void ARepeatedSectionHeaderIsNoError()
        {
            // The header repeated in mid-file must not raise a message, and both trades are kept.
            Assert.Empty(BrokerCsv.Boxes("FidelityUK", Head, "Holding,Global Index Fund Acc", "AB123,12/3/24,Buy,R1,400,250,1000.00,Completed",
                Head, "Holding,Sterling Bond Inc", "AB123,14/3/24,Sell,R2,10,10050,1005.00,"));
            Assert.Equal(new[] { "R1", "R2" }, Harness.Rows.Col<string>("FITID"));
        }
    }
}
