/*
 * Runs the Stock Market Eye script on transaction lines and checks rows, ids, securities and the
 * empty-file message. It then checks that importing a buy of a security already in the stock table
 * updates that row's price and keeps its alias.
 */
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 033, Stock Market Eye: its transactions CSV.</summary>
    public class Script033Tests
    {
        const string Head = "Date,Action,Symbol,Shares,Price,Cost,Fees,Total,Notes,Account,Currency,Rate,Type,Name,Detail";

        [Fact]
        public void ReadsTradesDividendsAndCash()
        {
            var rows = BrokerCsv.Import("StockMarketEye", Head,
                "2023-03-07,Buy,AAPL,10,150.00,,1.00,1501.00,,Main,USD,1.2,Stock,Apple Inc,",
                "2023-03-07,Dividend,AAPL,,,,,2.40,,Main,USD,1.2,Stock,Apple Inc,Q1 dividend",
                "2023-03-08,Cash In,,,,,,1000.00,,Main,USD,1.2,,,");
            Assert.Equal(new[] { "Stock - Buy", "Stock - DIV Income", "Cash Deposit" }, rows.Col<string>("Action"));
            Assert.Equal(new object[] { "AAPL", "AAPL", System.DBNull.Value }, rows.Col<object>("Ticker"));
            Assert.Equal(new[] { 1501m, 2.4m, 1000m }, rows.Col<decimal>("Total"));
            // These ids have no FITID prefix. The two rows on 3/7 give 001 and 002.
            Assert.Equal(new[] { "20230307001", "20230307002", "20230308001" }, rows.Col<string>("FITID"));
            // The security's price is the buy's 150.00.
            Assert.Equal(new[] { "AAPL Apple Inc 150.00" }, BrokerCsv.Securities);
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            // Only the yyyy-MM-dd dates of the first test load; 7 March 2023 leaves no row, so the
            // file counts as empty.
            Assert.Equal(new[] { "File empty error." }, BrokerCsv.Boxes("StockMarketEye", Head, "7 March 2023,Buy,AAPL,10,150.00,,1.00,1501.00,,Main,USD,1.2,Stock,Apple Inc,"));
        }

        [Fact]
        public void ABuyOfAKnownSecurityKeepsItsAlias()
        {
            // Clear runs first so the stock table holds only the row added next.
            Harness.Clear();
            // The known AAPL row is added on the UI thread, with price 140 and alias Apple
            // Computer.
            Harness.OnUI(() => SerializedTables.StockTable.Rows.Add("AAPL", "Apple Inc", "037833100", 140m, new System.DateTime(2023, 3, 1), null, "Apple Computer"));
            Harness.Import(Harness.LoadScript("StockMarketEye"), Harness.TempFile("sme.csv", Head,
                "2023-03-07,Buy,AAPL,10,150.00,,1.00,1501.00,,Main,USD,1.2,Stock,Apple Inc,"));
            // The buy must update that row, not add a second one. The price becomes 150 and the
            // alias is unchanged.
            var stock = Assert.Single(SerializedTables.StockTable.Rows.Cast<DataRow>());
            Assert.Equal(new object[] { 150m, "Apple Computer" }, new[] { stock["Price"], stock["Alias"] });
        }
    }
}
