using Xunit;

namespace Tests.CS
{
    /// <summary>Script 011, City National Bank: its transactions CSV, oldest first.</summary>
    public class Script011Tests
    {
        [Fact]
        public void ReadsTransactionsNewestFirst()
        {
            Assert.Empty(ScriptFile.Import("CityNationalBank", ScriptFile.Data("011", "citynational.csv")));
            Assert.Equal(new[] { "Dividend MSFT 7.50 ID20240305001", "Buy AAPL -1900.00 ID20240304001" }, ScriptFile.Rows);
            Assert.Equal(new[] { "MSFT|MICROSOFT CORP|594918104|0.00", "AAPL|APPLE INC|037833100|190.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void EachSecurityGetsItsOwnPrice()
        {
            ScriptFile.Import("CityNationalBank", Harness.TempFile("cnb.csv",
                "Trade Date,Settlement Date,Transaction Type,Transaction Description,Asset Name,TICKER,CUSIP,Quantity,Price ($),Amount ($)",
                "03/04/2024,03/06/2024,Buy,BOUGHT APPLE INC,APPLE INC,AAPL,037833100,10,190.00,-1900.00",
                "03/05/2024,03/07/2024,Buy,BOUGHT MICROSOFT CORP,MICROSOFT CORP,MSFT,594918104,10,,4100.00"));
            Assert.Equal(new[] { "MSFT|MICROSOFT CORP|594918104|410.00", "AAPL|APPLE INC|037833100|190.00" }, ScriptFile.Securities);
        }

        [Fact]
        public void AnUnknownFileSaysSo()
        {
            ScriptFile.Rejects("CityNationalBank", Harness.TempFile("cnb.csv",
                "Account,Settlement Date,Amount", "03/04/2024,03/06/2024,-1900.00"), "File not recognized error");
        }
    }
}
