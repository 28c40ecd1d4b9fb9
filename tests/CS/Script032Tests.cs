/*
 * Runs the Scottrade Advisors script on account activity lines. It checks mapped actions, tickers,
 * amounts, fees, ids and securities, and the message for a file that holds only a total line.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 032, Scottrade Advisors: its account activity CSV.</summary>
    public class Script032Tests
    {
        const string Head = "Date,Action,Quantity,Description,Symbol,Price,Amount,Type,Account,Fees";

        [Fact]
        public void ReadsBuysDividendsAndDeposits()
        {
            var rows = BrokerCsv.Import("ScottradeAdvisors", Head,
                "1/10/2024,Buys,10,VANGUARD 500 INDEX,VFIAX,$400.00,$4000.00,Debit,IRA,1.00",
                "1/31/2024,Dividends,,VANGUARD 500 INDEX,VFIAX,,$12.00,Credit,IRA,",
                "2/1/2024,Deposits & Withdrawals,,CONTRIBUTION,,,$500.00,Credit,IRA,");
            Assert.Equal(new[] { "Buy Mutual Fund", "Investment Income", "Other Income" }, rows.Col<string>("Action"));
            // The deposit has no symbol, and its Ticker is an empty string rather than DBNull.
            Assert.Equal(new[] { "VFIAX", "VFIAX", "" }, rows.Col<string>("Ticker"));
            Assert.Equal(new[] { 4000m, 12m, 500m }, rows.Col<decimal>("Total"));
            // A blank Fees field reads as 0.
            Assert.Equal(new[] { 1m, 0m, 0m }, rows.Col<decimal>("Fees"));
            // Ids count per date, and each of the three dates has one row, so each id ends in 001.
            Assert.Equal(new[] { "FITID20240110001", "FITID20240131001", "FITID20240201001" }, rows.Col<string>("FITID"));
            Assert.Equal(new[] { "VFIAX VANGUARD 500 INDEX 0" }, BrokerCsv.Securities);
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            // A Total line yields no row, so the file counts as empty.
            Assert.Equal(new[] { "File empty error." }, BrokerCsv.Boxes("ScottradeAdvisors", Head, "Total,,,,,,$0.00,,,"));
        }
    }
}
