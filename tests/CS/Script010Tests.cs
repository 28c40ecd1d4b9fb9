/*
 * Checks script 010 on CIBC Investor's Edge activity through ScriptFile.Import. Rows are read only
 * below the file's header row, and lines before it are skipped.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 010, CIBC Investor's Edge: its CSV of activity below a header row.</summary>
    public class Script010Tests
    {
        [Fact]
        public void ReadsTradesDividendsAndTransfers()
        {
            Assert.Empty(ScriptFile.Import("CIBCInvestorsEdge", ScriptFile.Data("010", "cibc.csv")));
            // The deposit has no ticker, so its string shows two spaces between the action and the
            // total.
            Assert.Equal(new[] { "Stock - Buy RY 1306.95 FITID20240305001", "Stock - DIV Income RY 13.80 FITID20240305002",
                                 "Cash Deposit  2000.00 FITID20240306001" }, ScriptFile.Rows);
            Assert.Equal(new[] { "RY|ROYAL BANK OF CANADA|iCreateOFX0001|130.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void ALineOfTenToTwelveFieldsBeforeTheHeaderIsSkipped()
        {
            var cibc = System.IO.File.ReadAllLines(ScriptFile.Data("010", "cibc.csv"));
            // The first line of the data file is replaced with an 11-field account line, and its
            // second and third lines are kept, so only the first activity row is expected.
            Assert.Empty(ScriptFile.Import("CIBCInvestorsEdge", Harness.TempFile("cibc.csv", "Account,12345678,,,,,,,,,", cibc[1], cibc[2])));
            Assert.Equal(new[] { "Stock - Buy RY 1306.95 FITID20240305001" }, ScriptFile.Rows);
        }

        [Fact]
        public void AFileWithoutTheHeaderSaysSo()
        {
            // A single activity row with no header row above it is not read, so the import reports
            // an empty file.
            ScriptFile.Rejects("CIBCInvestorsEdge", Harness.TempFile("cibc.csv",
                "\"March 5, 2024\",\"March 7, 2024\",CAD,Buy,RY,CDN,ROYAL BANK,10,130.00,CAD,6.95,1,-1306.95,CAD"), "File empty error.");
        }
    }
}
