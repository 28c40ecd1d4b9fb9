/*
 * Checks script 011 on City National Bank files through ScriptFile.Import. A transactions CSV is
 * expected in the grid newest first with FITIDs of the form ID plus date plus counter. A holdings
 * CSV only sets the securities' prices. Malformed lines are skipped, and a file of neither kind is
 * rejected.
 */
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 011, City National Bank: its transactions CSV, oldest first, and its holdings CSV.</summary>
    public class Script011Tests
    {
        [Fact]
        public void ReadsTransactionsNewestFirst()
        {
            Assert.Empty(ScriptFile.Import("CityNationalBank", ScriptFile.Data("011", "citynational.csv")));
            // The 3/5 dividend comes before the 3/4 buy, and the buy's total stays negative, as in
            // the file.
            Assert.Equal(new[] { "Dividend MSFT 7.50 ID20240305001", "Buy AAPL -1900.00 ID20240304001" }, ScriptFile.Rows);
            // MSFT has only a dividend row, so its price is expected to stay at 0.00.
            Assert.Equal(new[] { "MSFT|MICROSOFT CORP|594918104|0.00", "AAPL|APPLE INC|037833100|190.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void EachSecurityGetsItsOwnPrice()
        {
            ScriptFile.Import("CityNationalBank", Harness.TempFile("cnb.csv",
                "Trade Date,Settlement Date,Transaction Type,Transaction Description,Asset Name,TICKER,CUSIP,Quantity,Price ($),Amount ($)",
                "03/04/2024,03/06/2024,Buy,BOUGHT APPLE INC,APPLE INC,AAPL,037833100,10,190.00,-1900.00",
                "03/05/2024,03/07/2024,Buy,BOUGHT MICROSOFT CORP,MICROSOFT CORP,MSFT,594918104,10,,4100.00"));
            // The MSFT row has no price, so its price is expected to be derived as 4100.00 / 10 =
            // 410.00, while AAPL keeps its own 190.00.
            Assert.Equal(new[] { "MSFT|MICROSOFT CORP|594918104|410.00", "AAPL|APPLE INC|037833100|190.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void AMalformedLineIsReportedAndTheOtherRowsLoad()
        {
            // The dividend description has quotes inside a quoted field, so that line cannot be
            // parsed and one error box is shown. The two other rows still load, newest first.
            Assert.Equal(new[] { "Error loading transactions" }, ScriptFile.Import("CityNationalBank", Harness.TempFile("cnb.csv",
                "Trade Date,Settlement Date,Transaction Type,Transaction Description,Asset Name,TICKER,CUSIP,Quantity,Price ($),Amount ($)",
                "03/04/2024,03/06/2024,Buy,BOUGHT APPLE INC,APPLE INC,AAPL,037833100,10,190.00,-1900.00",
                "03/05/2024,03/05/2024,Dividend,\"DIVIDEND \"MICROSOFT\" CORP\",MICROSOFT CORP,MSFT,594918104,0,0,7.50",
                "03/06/2024,03/06/2024,Dividend,DIVIDEND APPLE INC,APPLE INC,AAPL,037833100,0,0,2.40")));
            Assert.Equal(new[] { "Dividend AAPL 2.40 ID20240306001", "Buy AAPL -1900.00 ID20240304001" }, ScriptFile.Rows);
        }

        [Fact]
        public void AMalformedHoldingsLineIsSkipped()
        {
            // A header with Market Value marks a holdings file. Each price is derived as the value
            // over the quantity, for example 1900.00 / 10 = 190.00. The badly quoted MSFT line
            // gives no security.
            Assert.Equal(new[] { "Holdings file detected." }, ScriptFile.Import("CityNationalBank", Harness.TempFile("cnb.csv",
                "Date,Asset Name,Symbol,CUSIP,Quantity,Market Value ($)",
                "03/04/2024,APPLE INC,AAPL,037833100,10,1900.00",
                "03/04/2024,\"MICROSOFT \"CORP\"\",MSFT,594918104,10,4100.00",
                "03/04/2024,ALPHABET INC,GOOG,02079K107,10,1400.00")));
            Assert.Equal(new[] { "AAPL|APPLE INC|037833100|190.00", "GOOG|ALPHABET INC|02079K107|140.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void AnUnknownFileSaysSo()
        {
            // None of the script's known headers match, so it shows the not-recognized box and
            // leaves the grid empty.
            ScriptFile.Rejects("CityNationalBank", Harness.TempFile("cnb.csv",
                "Account,Settlement Date,Amount", "03/04/2024,03/06/2024,-1900.00"), "File not recognized error");
        }
    }
}
