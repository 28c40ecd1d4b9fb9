/*
 * Runs the DailyAccess script on plan CSVs, either from data files or built as temp files, and
 * checks the rows, securities, log and messages it leaves in the ScriptFile helpers. Each test
 * reads those helpers right after its own import, so the assertions depend on that import having
 * just run.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 014, Daily Access: its plan CSV, in either of its two layouts.</summary>
    public class Script014Tests
    {
        [Fact]
        public void ReadsContributionsAndTransfers()
        {
            Assert.Empty(ScriptFile.Import("DailyAccess", ScriptFile.Data("014", "dailyaccess.csv")));
            // Ids number the rows within each trade date. The 3/5 contribution is 001, and the 3/6
            // transfer out, which keeps its minus sign, is also 001.
            Assert.Equal(new[] { "Contribution VFIAX 600.00 FITID20240305001", "TrOut VBTLX -50.00 FITID20240306001" }, ScriptFile.Rows);
            // Each security entry is ticker, name, CUSIP and price, joined by bars.
            Assert.Equal(new[] { "VFIAX|Vanguard 500 Index|922908710|400.00", "VBTLX|Vanguard Total Bond|921937603|10.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void RowsOfOneDayAtOtherTimesAreAllKept()
        {
            // Both rows fall on 3/5/2024 but at different times, so they must get 001 and 002
            // rather than one replacing the other.
            ScriptFile.Import("DailyAccess", Harness.TempFile("da.csv",
                "transtypecd,Trade Date,fundid,fundnam,cusipnum,Price,Shares,Dollars,source,plan",
                "Contribution,3/5/2024 09:30:00,VFIAX,Vanguard 500 Index,922908710,400.00,1.5,600.00,EE,401k",
                "Contribution,3/5/2024 10:15:00,VFIAX,Vanguard 500 Index,922908710,400.00,0.5,200.00,ER,401k"));
            Assert.Equal(new[] { "Contribution VFIAX 600.00 FITID20240305001", "Contribution VFIAX 200.00 FITID20240305002" }, ScriptFile.Rows);
        }

        [Fact]
        public void ABadDateIsReportedAndTheEmptyFileSaysSo()
        {
            // This header is the layout with Investment Name first. Its ISO date cannot be parsed,
            // so the row is dropped and the script is expected to end with the empty-file message.
            ScriptFile.Rejects("DailyAccess", Harness.TempFile("da.csv",
                "Investment Name,Transaction Type,Trade Date,Fund Id,Fund Name,Cusip,Price,Shares,Dollars,Source",
                "ACME 401k,Contribution,2024-03-05,VFIAX,Vanguard 500 Index,922908710,400.00,1.5,600.00,EE"), "File empty error.");
            Assert.Contains("not recognized as a valid DateTime", ScriptFile.Log);
        }

        [Fact]
        public void AfternoonRowsOfTheTimedLayoutAreRead()
        {
            Assert.Empty(ScriptFile.Import("DailyAccess", ScriptFile.Data("014", "afternoon.csv")));
            // Two rows on 3/5 are numbered 001 and 002, and the lone 3/6 row is 001.
            Assert.Equal(new[] { "Contribution VFIAX 600.00 FITID20240305001", "Contribution VFIAX 200.00 FITID20240305002", "Contribution VBTLX 50.00 FITID20240306001" }, ScriptFile.Rows);
        }
    }
}
