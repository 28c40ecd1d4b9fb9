/*
 * Checks script 008 on BNY Mellon dealings through ScriptFile.Import: rows must carry GBP as their
 * currency and the dealing's Reference as their FITID, and the securities must be priced at 0.00.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 008, BNY Mellon: its CSV of fund dealings, in pounds.</summary>
    public class Script008Tests
    {
        [Fact]
        public void ReadsInvestmentsAndDistributionsInPounds()
        {
            Assert.Empty(ScriptFile.Import("BNYMellon", ScriptFile.Data("008", "bnymellon.csv")));
            Assert.Equal(new[] { "Buy GEF 100.00 REF1001", "Dividend GEF 3.20 REF1002", "Buy UB2F 1000.00 REF1003" }, ScriptFile.Rows);
            Assert.All(Harness.Rows, r => Assert.Equal("GBP", r["Currency"]));
            Assert.Equal(new[] { "GEF|GEF|iCreateOFX0001|0.00", "UB2F|UB2F|iCreateOFX0002|0.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void ATitleLineOfOneFieldIsSkipped()
        {
            // The file opens with a single-field title line and has no header, yet its one dealing
            // is still read, with REF1001 taken from the fourth field as the FITID.
            Assert.Empty(ScriptFile.Import("BNYMellon", Harness.TempFile("bny.csv", "BNY Mellon Fund Dealings",
                "ISA001,05/03/2024,Fund,REF1001,Regular Investment,Global Equity Fund,GBP,2.50,40.00,1,0.00,100.00")));
            Assert.Equal(new[] { "Buy GEF 100.00 REF1001" }, ScriptFile.Rows);
        }

        [Fact]
        public void AFileWithoutDealingsSaysSo()
        {
            // A header with no dealings below it gives no rows and the empty-file box.
            ScriptFile.Rejects("BNYMellon", Harness.TempFile("bny.csv",
                "Account,Date,Type,Reference,Transaction,Description,Currency,Price,Units,Rate,Charges,Value"), "File empty error.");
        }
    }
}
