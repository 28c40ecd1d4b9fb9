/*
 * Checks script 002 through ScriptFile.Import, which empties the grid, loads the script and
 * answers its boxes. Each test compares the grid's rows, written as action, ticker, total and
 * FITID, or the securities, written as ticker|name|CUSIP|price, with what the script should make
 * of a pension CSV.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 002, Pension Plan Services: its CSV of contributions.</summary>
    public class Script002Tests
    {
        /// <summary>
        /// Ten columns, with the trade date fourth and the settle date last, in the order the test
        /// lines below follow.
        /// </summary>
        const string Head = "Plan,Participant,Source,Trade Date,Activity,Fund,Amount,Units,Price,Settle Date";

        [Fact]
        public void ReadsContributionsAsBuys()
        {
            Assert.Empty(ScriptFile.Import("PensionPlanServices", ScriptFile.Data("002", "pension.csv")));
            Assert.Equal(new[] { "Buy Stock VFIAX 600.00 FITID20240305001", "Buy Stock VFIAX 200.00 FITID20240306001",
                                 "Dividend VBTLX 3.20 FITID20240307001" }, ScriptFile.Rows);
            Assert.Equal(new[] { "VFIAX|VFIAX|iCreateOFX0001|400.00", "VBTLX|VBTLX|iCreateOFX0002|10.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void RowsOfOneTradeDateWithOtherSettleDatesAreAllKept()
        {
            ScriptFile.Import("PensionPlanServices", Harness.TempFile("pps.csv", Head,
                "ACME 401k,1001,EE,3/5/2024,Salary Deferral Contribution,VFIAX,600.00,1.5,400.00,3/6/2024",
                "ACME 401k,1001,ER,3/5/2024,Employer Matching contribution,VFIAX,200.00,0.5,400.00,3/7/2024"));
            // Both rows share trade date 3/5/2024 but settle on 3/6 and 3/7, and they are expected
            // as 001 and 002 of 20240305, so the FITID counts rows per trade date.
            Assert.Equal(new[] { "Buy Stock VFIAX 600.00 FITID20240305001", "Buy Stock VFIAX 200.00 FITID20240305002" }, ScriptFile.Rows);
        }

        [Fact]
        public void ARowOfZeroTotalIsLeftOut()
        {
            ScriptFile.Import("PensionPlanServices", Harness.TempFile("pps.csv", Head,
                "ACME 401k,1001,EE,3/5/2024,Fee,VBTLX,0.00,0,10.00,3/5/2024",
                "ACME 401k,1001,EE,3/6/2024,Dividend,VBTLX,3.20,0.32,10.00,3/6/2024"));
            // The 0.00 fee row is dropped, and the 3/6 dividend is still numbered 001 for its
            // date.
            Assert.Equal(new[] { "Dividend VBTLX 3.20 FITID20240306001" }, ScriptFile.Rows);
        }

        [Fact]
        public void ABadDateIsReportedAndTheEmptyFileSaysSo()
        {
            // The ISO date 2024-03-05 fails the script's date parse, so no row is kept and the
            // only box is the empty-file one.
            ScriptFile.Rejects("PensionPlanServices", Harness.TempFile("pps.csv", Head,
                "ACME 401k,1001,EE,2024-03-05,Dividend,VBTLX,3.20,0.32,10.00,3/6/2024"), "File empty error.");
            Assert.Contains("Date Parse fail", ScriptFile.Log);
        }
    }
}
