/*
 * Checks script 003 on Scottrade trade CSVs through ScriptFile.Import, comparing the grid's rows
 * and the securities the script adds, including a file that lacks the last column.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 003, Scottrade: its CSV of trades.</summary>
    public class Script003Tests
    {
        /// <summary>
        /// Twelve columns, ending with Amount and Description; the second test removes Description
        /// to leave eleven.
        /// </summary>
        const string Head = "Symbol,Quantity,Price,Action,TradeDate,SettledDate,Interest,Commission,Fees,CUSIP,Amount,Description";

        [Fact]
        public void ReadsBuysAndSells()
        {
            Assert.Empty(ScriptFile.Import("Scottrade", ScriptFile.Data("003", "scottrade.csv")));
            Assert.Equal(new[] { "Buy MSFT 4106.95 FITID20240305001", "Sell AAPL 943.05 FITID20240305002" }, ScriptFile.Rows);
            Assert.Equal(new[] { "MSFT|MSFT|iCreateOFX0001|410.00", "AAPL|AAPL|iCreateOFX0002|190.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void AFileWithoutDescriptionsIsRead()
        {
            Assert.Empty(ScriptFile.Import("Scottrade", Harness.TempFile("scottrade.csv", Head.Replace(",Description", ""),
                "AAPL,5,190.00,Sell,3/6/2024,3/8/2024,0,6.95,0,037833100,943.05")));
            // The sell's total, 943.05, is the Amount field, which equals 5 × 190.00 = 950.00 less
            // the 6.95 commission; it is numbered 001 because it is the file's only row on 3/6.
            Assert.Equal(new[] { "Sell AAPL 943.05 FITID20240306001" }, ScriptFile.Rows);
        }

        [Fact]
        public void ARowOfZeroTotalIsLeftOut()
        {
            ScriptFile.Import("Scottrade", Harness.TempFile("scottrade.csv", Head,
                "MSFT,0,0,Journal,3/5/2024,3/5/2024,0,0,0,594918104,0,MICROSOFT CORP",
                "AAPL,5,190.00,Sell,3/6/2024,3/8/2024,0,6.95,0,037833100,943.05,APPLE INC"));
            // The Journal row has a zero amount and is left out, so the sell is the only row and
            // keeps 001 for 3/6.
            Assert.Equal(new[] { "Sell AAPL 943.05 FITID20240306001" }, ScriptFile.Rows);
        }

        [Fact]
        public void ABadDateIsReportedAndTheEmptyFileSaysSo()
        {
            // Only the trade date is ISO-formatted (2024-03-06), which is enough for the script to
            // reject the row and report an empty file.
            ScriptFile.Rejects("Scottrade", Harness.TempFile("scottrade.csv", Head,
                "AAPL,5,190.00,Sell,2024-03-06,3/8/2024,0,6.95,0,037833100,943.05,APPLE INC"), "File empty error.");
            Assert.Contains("Date Parse fail", ScriptFile.Log);
        }
    }
}
