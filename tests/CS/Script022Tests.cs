/*
 * Runs the FreeTrade script on activity CSVs with a 29-column header and checks rows, fees, ids,
 * securities and messages. The Order constant is a buy row shared by several tests. Other tests
 * check that a header with different columns, or with the same columns in another order, is
 * refused.
 */
using System.Linq;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 022, FreeTrade: its activity CSV, chosen in the script's own dialog.</summary>
    public class Script022Tests
    {
        const string Head = "Title,Type,Timestamp,Account Currency,Total Amount,Buy / Sell,Ticker,ISIN,Price per Share in Account Currency,Stamp Duty,Quantity,Venue,Order ID,Order Type,Instrument Currency,Total Shares Amount,Price per Share,FX Rate,Base FX Rate,FX Fee (BPS),FX Fee Amount,Dividend Ex Date,Dividend Pay Date,Dividend Eligible Quantity,Dividend Amount Per Share,Dividend Gross Distribution Amount,Dividend Net Distribution Amount,Dividend Withheld Tax Percentage,Dividend Withheld Tax Amount";

        /// <summary>
        /// This buy has 1000.00 of shares plus 5.00 stamp duty, giving the 1005.00 total. Its
        /// 100.00 account-currency price differs from the 125.00 instrument-currency price.
        /// </summary>
        const string Order = "Apple Inc,ORDER,2024-03-05T10:00:00,GBP,1005.00,BUY,AAPL,US0378331005,100.00,5.00,10,XLON,O1,BASIC,USD,1000.00,125.00,0.8,0.8,0,,,,,,,,,";

        [Fact]
        public void ReadsTopUpsOrdersAndDividends()
        {
            var rows = BrokerCsv.Import("FreeTrade", Head,
                "Top up,TOP_UP,2024-03-04T09:00:00,GBP,2000.00,,,,,,,,,,,,,,,,,,,,,,,,",
                Order,
                "Apple Inc,DIVIDEND,2024-03-06T08:00:00,GBP,2.40,,AAPL,US0378331005,,,,,,,,,,,,,,2024-02-10,2024-03-06,10,0.24,2.40,2.40,0,0");
            Assert.Equal(new[] { "Cash Deposit", "Stock - Buy", "Stock - DIV Income" }, rows.Col<string>("Action"));
            Assert.Equal(new object[] { System.DBNull.Value, "AAPL", "AAPL" }, rows.Col<object>("Ticker"));
            Assert.Equal(new[] { 2000m, 1005m, 2.4m }, rows.Col<decimal>("Total"));
            // Fees hold the stamp duty: 5 on the order, and 0 on the rows where it is blank.
            Assert.Equal(new[] { 0m, 5m, 0m }, rows.Col<decimal>("Fees"));
            // Ids count rows per timestamp date, and each of the three dates has one row.
            Assert.Equal(new[] { "FITID20240304001", "FITID20240305001", "FITID20240306001" }, rows.Col<string>("FITID"));
            // AAPL appears on two rows but is listed once, with a price of 0.
            Assert.Equal(new[] { "AAPL Apple Inc 0" }, BrokerCsv.Securities);
            // The ISIN is stored in the stock table's CUSIP column.
            Assert.Equal("US0378331005", Investment_OFX_Writer.SerializedTables.StockTable.Rows[0]["CUSIP"]);
        }

        [Fact]
        public void ReadsAmountsOnAMachineOfAnotherCulture()
        {
            Harness.InCulture("de-DE", () => BrokerCsv.Import("FreeTrade", Head, Order));
            Assert.Equal(new[] { 1005m }, Harness.Rows.Col<decimal>("Total"));
            // Price is the account-currency 100, not the 125 per-share price in the instrument
            // currency.
            Assert.Equal(new[] { 100m }, Harness.Rows.Col<decimal>("Price"));
            Assert.Equal(new[] { 5m }, Harness.Rows.Col<decimal>("Fees"));
        }

        [Fact]
        public void ARowThatFailsIsReportedBesideTheRowsRead()
        {
            // The top-up with a blank Total Amount fails, and the order above it is still kept.
            Assert.Equal(new[] { "Error loading transactions" }, BrokerCsv.Boxes("FreeTrade", Head, Order, "Top up,TOP_UP,2024-03-04T09:00:00,GBP,,,,,,,,,,,,,,,,,,,,,,,,,"));
            Assert.Equal(new[] { "FITID20240305001" }, Harness.Rows.Col<string>("FITID"));
        }

        [Fact]
        public void AFileOfAnotherLayoutIsRefused()
        {
            Assert.Equal(new[] { "Error loading transactions" }, BrokerCsv.Boxes("FreeTrade", "Title,Type,Timestamp", "Top up,TOP_UP,2024-03-04"));
            Assert.Empty(Harness.Rows);
            // Title and Type swap places while the rest of the header stays the same, and the file
            // must still be refused.
            var swapped = "Type,Title" + Head.Substring("Title,Type".Length);
            Assert.Equal(new[] { "Error loading transactions" }, BrokerCsv.Boxes("FreeTrade", swapped, "TOP_UP,Top up,2024-03-04T09:00:00,GBP,2000.00,,,,,,,,,,,,,,,,,,,,,,,,"));
            Assert.Empty(Harness.Rows);
        }
    }
}
