/*
 * Runs the Fidelity Investments script on account history lines. It checks the mapped actions,
 * tickers, amounts, fees, ids and securities, and the messages for a file with no data rows.
 */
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
            var rows = BrokerCsv.Import("FidelityInvestments", Head,
                "3/5/2024,DIVIDEND RECEIVED,FXAIX,FIDELITY 500 INDEX,Cash,,,,,,12.34,",
                "3/5/2024,REINVESTMENT,FXAIX,FIDELITY 500 INDEX,Cash,0.07,176.29,,0.01,,-12.34,",
                "3/6/2024,FED TAX WITHHELD,,No Description,Cash,,,,,,-5.00,");
            Assert.Equal(new[] { "Investment Income", "Re Invest", "Other Expense" }, rows.Col<string>("Action"));
            Assert.Equal(new object[] { "FXAIX", "FXAIX", System.DBNull.Value }, rows.Col<object>("Ticker"));
            // Totals are unsigned, so the -12.34 reinvestment and the -5.00 tax withheld read as
            // 12.34 and 5.
            Assert.Equal(new[] { 12.34m, 12.34m, 5m }, rows.Col<decimal>("Total"));
            Assert.Equal(new[] { 0m, 0.01m, 0m }, rows.Col<decimal>("Fees"));
            // These ids start with ID, not FITID, and count per run date: two rows on 3/5 and one
            // on 3/6.
            Assert.Equal(new[] { "ID20240305001", "ID20240305002", "ID20240306001" }, rows.Col<string>("FITID"));
            // FXAIX is listed once, at the 176.29 price of its reinvestment row.
            Assert.Equal(new[] { "FXAIX FIDELITY 500 INDEX 176.29" }, BrokerCsv.Securities);
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            // With only the header there is no date to parse. The log reports a date parse
            // failure, and the empty-file message follows.
            Assert.Equal(new[] { "File empty error." }, BrokerCsv.Boxes("FidelityInvestments", Head));
            Assert.Contains("Date Parse fail", Harness.OnUI(() => Harness.Program.TextBox1.Text));
        }
    }
}
