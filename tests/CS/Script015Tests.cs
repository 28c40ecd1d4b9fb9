/*
 * Feeds Dodge and Cox transaction lines through BrokerCsv and checks each resulting column, the
 * securities and the messages. Rows come back in file order, so every expected array lines up with
 * the input lines.
 */
using System.Linq;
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
            var rows = BrokerCsv.Import("DodgeAndCox", Head,
                "1/5/2024,1234,Purchase - DODGX,\"$1,000.00\",$250.00,4,4,1/8/2024",
                "2/1/2024,1234,DIVIDEND REINVEST,$10.00,$250.00,0.04,4.04,2/1/2024",
                "3/1/2024,1234,Purchase - DODFX,$500.00,$10.00,50,50,3/4/2024",
                "4/1/2024,1234,Redemption - DODFX,\"-$1,020.00\",$51.00,-20,30,4/3/2024");
            // The dividend reinvest row names no fund, yet it is expected to carry DODGX, the
            // ticker of the purchase above it.
            Assert.Equal(new[] { "Buy", "Re Invest", "Buy", "Buy" }, rows.Col<string>("Action"));
            Assert.Equal(new[] { "DODGX", "DODGX", "DODFX", "DODFX" }, rows.Col<string>("Ticker"));
            // Quoted amounts with a dollar sign and a thousands comma read as plain numbers, and
            // the -$1,020.00 row is expected as 1020.
            Assert.Equal(new[] { 1000m, 10m, 500m, 1020m }, rows.Col<decimal>("Total"));
            Assert.Equal(new[] { "FITID20240105001", "FITID20240201001", "FITID20240301001", "FITID20240401001" }, rows.Col<string>("FITID"));
            // There is one entry per ticker, at its latest price. DODFX was bought at 10.00 and
            // last seen at 51.00.
            Assert.Equal(new[] { "DODGX DODGX 250.00", "DODFX DODFX 51.00" }, BrokerCsv.Securities);
        }

        [Fact]
        public void RowsOfOneTradeDateWithOtherSettlementDatesAreAllKept()
        {
            // The trade date is the same and the settlement dates differ. Ids must count by trade
            // date, giving 001 and 002.
            var rows = BrokerCsv.Import("DodgeAndCox", Head,
                "1/5/2024,1234,Purchase - DODGX,$1000.00,$250.00,4,4,1/8/2024",
                "1/5/2024,1234,DIVIDEND REINVEST,$10.00,$250.00,0.04,4.04,1/5/2024");
            Assert.Equal(new[] { "FITID20240105001", "FITID20240105002" }, rows.Col<string>("FITID"));
        }

        [Fact]
        public void AFileReadReportsSuccess()
        {
            // Clear resets what earlier tests left behind, and only then is the raw Import call
            // made; it is expected to return true.
            Harness.Clear();
            Assert.True(Harness.Import(Harness.LoadScript("DodgeAndCox"), Harness.TempFile("dc.csv", Head, "1/5/2024,1234,Purchase - DODGX,$1000.00,$250.00,4,4,1/8/2024")));
        }

        [Fact]
        public void ReadsPricesOnAMachineOfAnotherCulture()
        {
            // Under German culture a comma is the decimal mark, so $250.00 must still read as 250.
            Harness.InCulture("de-DE", () => BrokerCsv.Import("DodgeAndCox", Head, "1/5/2024,1234,Purchase - DODGX,$500.00,$250.00,2,2,1/8/2024"));
            Assert.Equal(new[] { 250m }, Harness.Rows.Col<decimal>("Price"));
        }

        [Fact]
        public void AFileWithoutTransactionsSaysSo()
        {
            // The blank Amount leaves no usable row, so the script reports an empty file and adds
            // nothing.
            Assert.Equal(new[] { "File empty error." }, BrokerCsv.Boxes("DodgeAndCox", Head, "1/5/2024,1234,Purchase - DODGX,,$250.00,4,4,1/8/2024"));
            Assert.Empty(Harness.Rows);
        }
    }
}
