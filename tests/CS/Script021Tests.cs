/*
 * Runs the Foreign and Colonial script on transaction lines. It checks the actions, tickers,
 * totals, the charge taken from each total, the ids and the security price, including under
 * cultures with other number formats or calendars.
 */
using System;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 021, Foreign and Colonial: its transactions CSV.</summary>
    public class Script021Tests
    {
        const string Head = "Account,Date,Transaction,Description,Quantity,Costs,Reference";

        [Fact]
        public void ReadsPurchasesAndSales()
        {
            var rows = BrokerCsv.Import("ForeignandColonial", Head,
                "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1",
                "SIP 1,6/3/2021,Sold,Alpha Beta Fund - Acc,40,3.00,FC2");
            // The raw Transaction word is kept as OAction.
            Assert.Equal(new[] { "Bought", "Sold" }, rows.Col<string>("OAction"));
            // The ticker is the initials of the words before the dash, plus the first three
            // letters of the last of those words. Alpha Beta Fund gives ABFun.
            Assert.Equal(new[] { "ABFun", "ABFun" }, rows.Col<string>("Ticker"));
            // Total is Quantity times Costs: 100 times 2.50 is 250, and 40 times 3.00 is 120.
            Assert.Equal(new[] { 250m, 120m }, rows.Col<decimal>("Total"));
            Assert.Equal(new[] { "FC1", "FC2" }, rows.Col<string>("FITID"));
            // The listed price comes from the sale. Its 0.8% charge on 120 is 0.96, and (120 +
            // 0.96) / 40 = 3.024.
            Assert.Equal(new[] { "ABFun Alpha Beta Fund - Acc 3.02400" }, BrokerCsv.Securities);
        }

        [Fact]
        public void TheChargeIsPointEightPercentOfTheTotal()
        {
            var rows = BrokerCsv.Import("ForeignandColonial", Head, "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1");
            // The charge is 0.8% of 250, which is 2, and the price is (250 - 2) / 100 = 2.48.
            Assert.Equal(2m, (decimal)rows[0]["Fees"]);
            Assert.Equal(2.48m, (decimal)rows[0]["Price"]);
        }

        [Fact]
        public void ALineBeforeTheHeaderIsSkipped()
        {
            // A title line before the header must be skipped, not read as a row.
            var rows = BrokerCsv.Import("ForeignandColonial", "Transactions for SIP 1", Head, "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1");
            Assert.Equal(new[] { "FC1" }, rows.Col<string>("FITID"));
        }

        [Fact]
        public void ADescriptionWithTwoSpacesInARowGetsItsTicker()
        {
            // The double space must not count as an empty word, so the initials are still G and D.
            var rows = BrokerCsv.Import("ForeignandColonial", Head, "SIP 1,5/3/2021,Bought,Gamma  Delta Trust - Inc,40,3.00,FC2");
            Assert.Equal(new[] { "GDTru" }, rows.Col<string>("Ticker"));
        }

        /// <summary>On a machine set to German (comma decimals) or Thai (its own calendar).</summary>
        [Theory]
        [InlineData("de-DE")]
        [InlineData("th-TH")]
        public void TheDateAndChargeAreTheSameInAnotherCulture(string culture)
        {
            // Thai culture uses its own calendar, yet the date must still come out as Gregorian
            // 2021.
            Harness.InCulture(culture, () =>
            {
                var rows = BrokerCsv.Import("ForeignandColonial", Head, "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,100,2.50,FC1");
                Assert.Equal(new[] { new DateTime(2021, 3, 5) }, rows.Col<DateTime>("tDate"));
                Assert.Equal(2m, (decimal)rows[0]["Fees"]);
                Assert.Equal(2.48m, (decimal)rows[0]["Price"]);
            });
        }

        [Fact]
        public void RowsThatCannotBeReadAreReported()
        {
            // A quantity of 1.5 is expected to fail, so the error box shows and no row is kept.
            Assert.Equal(new[] { "Error loading" }, BrokerCsv.Boxes("ForeignandColonial", Head, "SIP 1,5/3/2021,Bought,Alpha Beta Fund - Acc,1.5,2.50,FC1"));
            Assert.Empty(Harness.Rows);
        }
    }
}
