/*
 * Runs the U.S Bank script on account activity lines. It checks actions, tickers, totals, fees,
 * ids and securities, and how sells and cash rows with missing fields are read.
 */
using System;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 037, U.S Bank: its account activity CSV.</summary>
    public class Script037Tests
    {
        const string Head = "Date,Activity,Description,Symbol,Quantity,Price,Amount,Settlement Date";

        [Fact]
        public void ReadsTradesDividendsAndCash()
        {
            var rows = BrokerCsv.Import("U.SBank", Head,
                "3/5/2024,BUY,ISHARES CORE S&P 500,IVV,10,$500.00,\"$5,005.00\",3/7/2024",
                "3/6/2024,CASH DIVIDEND,ISHARES CORE S&P 500,IVV,0,$0.00,$15.00,3/6/2024",
                "3/6/2024,DEPOSIT,CASH,,0,$0.00,$100.00,");
            Assert.Equal(new[] { "BUY", "Cash Deposit", "DEPOSIT" }, rows.Col<string>("Action"));
            Assert.Equal(new object[] { "IVV", "IVV", System.DBNull.Value }, rows.Col<object>("Ticker"));
            Assert.Equal(new[] { 5005m, 15m, 100m }, rows.Col<decimal>("Total"));
            // The buy's fee is Amount less Quantity times Price: 5005 - 10 times 500 = 5.
            Assert.Equal(new[] { 5m, 0m, 0m }, rows.Col<decimal>("Fees"));
            // Ids count per date: one row on 3/5 and two on 3/6.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240306001", "FITID20240306002" }, rows.Col<string>("FITID"));
            Assert.Equal(new[] { "IVV ISHARES CORE S&P 500 500.00" }, BrokerCsv.Securities);
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            // An ISO date is not read, so no row loads and the file counts as empty.
            Assert.Equal(new[] { "File empty error." }, BrokerCsv.Boxes("U.SBank", Head, "2024-03-05,BUY,ISHARES CORE S&P 500,IVV,10,$500.00,$5005.00,"));
        }

        [Fact]
        public void ASellsFeeIsPositive()
        {
            Assert.Empty(ScriptFile.Import("U.SBank", ScriptFile.Data("037", "sell.csv")));
            // Sells must report a positive fee, 5, just as the buy does.
            Assert.Equal(new[] { 5m, 5m }, Harness.Rows.Col<decimal>("Fees"));
            Assert.Equal(new[] { 5005m, 2035m }, Harness.Rows.Col<decimal>("Total"));
        }

        [Fact]
        public void ACashRowWithoutPriceOrUnitsOrSettlementDateIsKept()
        {
            // The first row has a blank Quantity and Price. The second row has no Settlement Date
            // field at all.
            var rows = BrokerCsv.Import("U.SBank", Head,
                "3/6/2024,DEPOSIT,CASH,,,,$100.00,3/6/2024",
                "3/7/2024,DEPOSIT,CASH,,0,$0.00,$50.00");
            // With a blank or zero quantity, Units is expected to equal the Amount: 100 and 50.
            Assert.Equal(new[] { 100m, 50m }, rows.Col<decimal>("Units"));
            Assert.Equal(new[] { 0m, 0m }, rows.Col<decimal>("Fees"));
            // sDate is the settlement date when one is given and the trade date otherwise, so the
            // second row gets 3/7.
            Assert.Equal(new[] { new DateTime(2024, 3, 6), new DateTime(2024, 3, 7) }, rows.Col<DateTime>("sDate"));
            // Neither row writes anything to the log.
            Assert.Equal("", ScriptFile.Log);
        }
    }
}
