/*
 * Runs the LightSpeed script on trade CSVs. It checks stock and option rows, option details, the
 * view's sort order, securities, log entries and the ids given to options that lack a CUSIP. Each
 * test row lists its first 15 fields and takes the other 30 from Rest, so every row matches the
 * 45-column header.
 */
using System;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 026, LightSpeed: its trades CSV, chosen in the script's own dialog.</summary>
    public class Script026Tests
    {
        const string Head = "Account Type,Side,Symbol,CUSIP,Currency Code,Security Type,Buy/Sell,Trade Date,Settlement Date,Process Date,Price,Qty,Trade Number,Principal Amount,NET Amount,Commission Amount,Execution Time,Raw Exec. Time,Market Code,Trailer,FeeSEC,FeeMF,Fee1,Fee2,Fee3,FeeStamp,FeeTAF,Fee4,Sequence Number,Side Seq Code,Capacity Code,Office Code,Rep Code,Special Code,Instructions Trade Legend Code,Factor Type2,Trade Interest,Original TradeNumber,Entry Time,Entered By,YieldToMature,YieldToCall,Mutual Fund Sales Charge Rate,Mutual Fund Load Indicator,Transtype";
        /// <summary>
        /// Thirty commas add 30 empty fields after the NET Amount column.
        /// </summary>
        static readonly string Rest = new string(',', 30);

        [Fact]
        public void ReadsStockAndOptionTradesSortedByDate()
        {
            // The option row has the earlier trade date but is listed second.
            var rows = BrokerCsv.Import("LightSpeed", Head,
                "Margin,B,AAPL,037833100,USD,equity,Buy,3/5/2024,3/7/2024,3/5/2024,150.00,10,T1001,1500.00,1504.95" + Rest,
                "Margin,S,AAPL 20240119C150,,USD,call,Sell,1/10/2024,1/11/2024,1/10/2024,2.50,-1,T1002,250.00,-249.35" + Rest);
            Assert.Equal(new[] { "Stock - Buy", "Option - Sell" }, rows.Col<string>("Action"));
            Assert.Equal(new[] { "AAPL", "AAPL 20240119C150" }, rows.Col<string>("Ticker"));
            // Totals are the NET Amount without its sign. Fees are the gap between NET and
            // Principal: 1504.95 - 1500 = 4.95, and 250 - 249.35 = 0.65.
            Assert.Equal(new[] { 1504.95m, 249.35m }, rows.Col<decimal>("Total"));
            Assert.Equal(new[] { 4.95m, 0.65m }, rows.Col<decimal>("Fees"));
            Assert.Equal(new[] { "T1001", "T1002" }, rows.Col<string>("FITID"));
            // From AAPL 20240119C150, the C gives CALL, 150 gives the strike and 20240119 gives
            // the expiry, with 100 in Option1. The sell with quantity -1 is expected as
            // SELLTOCLOSE.
            Assert.Equal(new object[] { "SELLTOCLOSE", "100", "150", "CALL", new DateTime(2024, 1, 19) },
                new[] { "Option", "Option1", "Option2", "Option3", "dtExpire" }.Select(c => rows[1][c]));
            // The rows keep their file order, and only the PayLoad default view sorts them by
            // trade date.
            Assert.Equal("tDate ASC", SerializedTables.PayLoad.DefaultView.Sort);
            // Each symbol, options included, becomes its own security at price 0.
            Assert.Equal(new[] { "AAPL AAPL 0", "AAPL 20240119C150 AAPL 20240119C150 0" }, BrokerCsv.Securities);
        }

        [Fact]
        public void AFileOfAnotherLayoutIsRefused()
        {
            // A two-column header is not the trade layout and is refused.
            Assert.Equal(new[] { "Error(s) loading Lightspeed CSV file" }, BrokerCsv.Boxes("LightSpeed", "Symbol,Qty", "AAPL,10"));
            Assert.Empty(Harness.Rows);
        }

        [Fact]
        public void ARowThatFailsBesideRowsThatLoadIsLogged()
        {
            // The MSFT row has a blank NET Amount and fails, while the AAPL row before it is kept.
            var rows = BrokerCsv.Import("LightSpeed", Head,
                "Margin,B,AAPL,037833100,USD,equity,Buy,3/5/2024,3/7/2024,3/5/2024,150.00,10,T1001,1500.00,1504.95" + Rest,
                "Margin,B,MSFT,594918104,USD,equity,Buy,3/6/2024,3/8/2024,3/6/2024,400.00,2,T1002,800.00," + Rest);
            Assert.Equal(new[] { "T1001" }, rows.Col<string>("FITID"));
            // The log entry starts with Add row: and names the failing trade number.
            Assert.StartsWith("Add row: ", ScriptFile.Log);
            Assert.Contains("T1002", ScriptFile.Log);
        }

        [Fact]
        public void OptionsWithoutCUSIPEachGetAnIdOfTheirOwn()
        {
            Assert.Empty(ScriptFile.Import("LightSpeed", ScriptFile.Data("026", "options.csv")));
            Assert.Equal(new[] { "AAPL", "AAPL 20240419C170", "SPY 20240419P500" }, Harness.Rows.Col<string>("Ticker"));
            // The stock keeps its CUSIP, and the options without one get iCreateOFX ids numbered
            // 0001 and 0002 in the order they are listed.
            Assert.Equal(new[] { "AAPL|AAPL|037833100|0.00", "AAPL 20240419C170|AAPL 20240419C170|iCreateOFX0001|0.00", "SPY 20240419P500|SPY 20240419P500|iCreateOFX0002|0.00" }, ScriptFile.Securities);
        }
    }
}
