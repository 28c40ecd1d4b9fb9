/*
 * Runs the FITEK script on statement CSVs that have Account No. and Account Name columns. It
 * checks the rows, the stock table in SerializedTables and the text in the program's first text
 * box. The import may start with a title line above the header or with the header itself.
 */
using System.Data;
using System.Linq;
using Investment_OFX_Writer;
using Xunit;

namespace Tests.CS
{
    /// <summary>Script 017, FI TEK: its statement CSV in the layout with account columns.</summary>
    public class Script017Tests
    {
        const string Head = "Date,Cusip,Type,Account No.,Account Name,Description,Income ($),Principal ($)";

        [Fact]
        public void ReadsTheLayoutWithAccountColumns()
        {
            // The Transactions line sits above the header, and the closing Total line yields no
            // row, so three rows remain.
            var rows = BrokerCsv.Import("FITEK", "Transactions", Head,
                "5/7/2024,912828XX1,Dividend,A-100,\"Smith, J\",ABC: Alpha Bond Corp Dividend paid,12.50,0.00",
                "5/7/2024,,Cash Disbursement,A-100,\"Smith, J\",Monthly payment,-100.00,0.00",
                "5/8/2024,,Unknown Thing,A-100,\"Smith, J\",Other,1.00,0.00",
                "Total,,,,,,13.50,");
            Assert.Equal(new[] { "Stock - DIV Income", "Cash Withdrawal", "Not Applicable" }, rows.Col<string>("Action"));
            // Only the dividend row names a security, taken from the text before the colon in its
            // Description. The cash rows hold DBNull.
            Assert.Equal(new object[] { "ABC", System.DBNull.Value, System.DBNull.Value }, rows.Col<object>("Ticker"));
            Assert.Equal(new[] { 12.5m, -100m, 1m }, rows.Col<decimal>("Total"));
            // Ids count rows per date. The two rows on 5/7 give 1.000 and 2.000, and the lone 5/8
            // row gives 1.000.
            Assert.Equal(new[] { "FITID202405071.000", "FITID202405072.000", "FITID202405081.000" }, rows.Col<string>("FITID"));
            var stock = SerializedTables.StockTable.Rows.Cast<DataRow>().Single();
            // The stock's name comes from the Description, and its CUSIP comes from its own
            // column.
            Assert.Equal(new object[] { "ABC", "Alpha Bond Corp", "912828XX1" }, new[] { stock["Ticker"], stock["Name"], stock["CUSIP"] });
        }

        [Fact]
        public void ARowWithoutANumberForIncomeIsLoggedAndLeftOut()
        {
            // The value n/a in Income cannot be parsed. That row is dropped and its error goes to
            // the text box, while the next row is still read.
            var rows = BrokerCsv.Import("FITEK", Head,
                "5/7/2024,,Interest,A-100,J,Interest paid,n/a,0.00",
                "5/8/2024,,Interest,A-100,J,Interest paid,2.00,0.00");
            // The surviving row is the only one on 5/8, so its id ends in 1.000.
            Assert.Equal(new[] { "FITID202405081.000" }, rows.Col<string>("FITID"));
            Assert.Contains("Input string was not in a correct format", Harness.OnUI(() => Harness.Program.TextBox1.Text));
        }

        [Fact]
        public void AnAmountInThePrincipalColumnIsReadWhenIncomeIsBlank()
        {
            // Income is blank on both rows, so Total must come from Principal and keep its minus
            // sign.
            var rows = BrokerCsv.Import("FITEK", Head,
                "5/9/2024,912828XX1,Buy,A-100,J,ABC: Alpha Bond Corp Buy,,-1000.00",
                "5/10/2024,,Cash Disbursement,A-100,J,Monthly payment,,-100.00");
            Assert.Equal(new[] { "Stock - Buy", "Cash Withdrawal" }, rows.Col<string>("Action"));
            Assert.Equal(new[] { -1000m, -100m }, rows.Col<decimal>("Total"));
        }

        [Fact]
        public void ReadsDatesAndAmountsOnAMachineOfAnotherCulture()
        {
            // Under German culture 5/7/2024 must still be May 7, and "1,234.50" must read as
            // 1234.5, not as a comma decimal.
            Harness.InCulture("de-DE", () => BrokerCsv.Import("FITEK", Head, "5/7/2024,,Interest,A-100,J,Interest paid,\"1,234.50\",0.00"));
            Assert.Equal(new[] { new System.DateTime(2024, 5, 7) }, Harness.Rows.Col<System.DateTime>("tDate"));
            Assert.Equal(new[] { 1234.5m }, Harness.Rows.Col<decimal>("Total"));
        }
    }
}
