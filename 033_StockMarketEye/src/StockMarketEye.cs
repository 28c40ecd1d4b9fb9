/*
 * Reads a comma-separated transaction export and turns each line that starts with a date into a
 * new row of retTable. Buy and Sell lines are also collected into a list of securities. After the
 * whole file is read, that list is merged into stockTable by UpdateStockTable. Lines without a
 * leading yyyy-M-d date, such as a header row, are skipped. GetButton only builds the toolbar
 * button for this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace StockMarketEye
{
    public class StockMarketEye : IDynamic
    {
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton()
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "StockMarketEye",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = Properties.Resources.SME,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Stock Market Eye"
            };
        }

        /// <summary>
        /// Carries one security's ticker, name, price and price date from a transaction line to
        /// UpdateStockTable.
        /// </summary>
        public struct StockID
        {
            public string xTicker, xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP, xAlias;
        }

        /// <summary>
        /// Appends rows to retTable and never removes existing ones; retTable must already have
        /// every column named below. tBox is cleared first and receives any collected rejected-line
        /// text at the end.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            var stockList = new List<StockID>();
            var retRow = default(DataRow);
            // Zero-based field positions in each CSV line; positions 8, 9 and 12 are never read.
            // Detail sits at position 14, so each dated line needs at least 15 fields.
            var dCols = new Dictionary<string, int>
            {
                { "Date", 0 },
                { "Action", 1 },
                { "Ticker", 2 },
                { "Units", 3 },
                { "Price", 4 },
                { "Cost", 5 },
                { "Fees", 6 },
                { "Total", 7 },
                { "Currency", 10 },
                { "Rate", 11 },
                { "Name", 13 },
                { "Detail", 14 }
            };
            // Counts the rows already seen for each date, so each row gets a different FITID
            // within its day.
            var sdict = new Dictionary<DateTime, int>();
            var rejLines = new StringBuilder();
            var tDate = DateTime.MinValue;
            // The final true argument lets the parser switch encoding if the file starts with a
            // byte order mark.
            using (var MyReader = new TextFieldParser(fpath, Encoding.GetEncoding("utf-8"), true))
            {
                MyReader.TextFieldType = FieldType.Delimited;
                MyReader.Delimiters = new string[] { ","};
                MyReader.HasFieldsEnclosedInQuotes = true;
                string curRef = null;
                while (!MyReader.EndOfData)
                {
                    string[] curLine = MyReader.ReadFields();
                    // Only an exact year-month-day date passes; any other line is dropped without
                    // a message.
                    if (DateTime.TryParseExact(curLine[dCols["Date"]].Trim(),"yyyy-M-d", null, System.Globalization.DateTimeStyles.None, out tDate))
                    {
                        if (sdict.ContainsKey(tDate))
                            sdict[tDate] += 1;
                        else
                            sdict.Add(tDate, 1);
                        curRef = curLine[dCols["Action"]].Trim();
                        retRow = retTable.NewRow();
                        retRow["OAction"] = curRef;
                        retRow["tDate"] = tDate.ToShortDateString();
                        retRow["sDate"] = tDate.ToShortDateString();
                        // The date as yyyyMMdd followed by that date's running count padded to
                        // three digits, so the third row on a day ends in "003".
                        retRow["FITID"] = tDate.ToString("yyyyMMdd") + sdict[tDate].ToString("D3");
                        retRow["Total"] = curLine[dCols["Total"]];
                        if (!string.IsNullOrEmpty(curLine[dCols["Detail"]].Trim()))
                            retRow["Memo"] = curLine[dCols["Detail"]].Trim();
                        if (!string.IsNullOrEmpty(curLine[dCols["Units"]].Trim()))
                            retRow["Units"] = curLine[dCols["Units"]].Trim();
                        if (!string.IsNullOrEmpty(curLine[dCols["Price"]].Trim()))
                            retRow["Price"] = Conversions.ToDecimal(curLine[dCols["Price"]].Trim()) / (Conversions.ToDecimal(curLine[dCols["Rate"]].Trim()) == 1 ? 100 : 1);
                        // Cost is stored in Fees, and the Fees field is then added to it. For
                        // example, Cost 1.50 and Fees 0.25 give a Fees value of 1.75.
                        if (!string.IsNullOrEmpty(curLine[dCols["Cost"]].Trim()))
                            retRow["Fees"] = curLine[dCols["Cost"]].Trim();
                        if (!string.IsNullOrEmpty(curLine[dCols["Fees"]].Trim()))
                            retRow["Fees"] = Conversions.ToDecimal(curLine[dCols["Fees"]].Trim()) + Conversions.ToDecimal(retRow["Fees"]);
                        retRow["Currency"] = curLine[dCols["Currency"]].Trim();
                        retRow["Rate"] = curLine[dCols["Rate"]].Trim();
                        // Buy and Sell become "Stock - Buy" and "Stock - Sell", and Dividend
                        // becomes "Stock - DIV Income". Only Buy and Sell add an entry to the
                        // stock list, so a dividend never changes stockTable.
                        if (new string[] { "Buy", "Sell", "Dividend" }.Contains(curRef))
                        {
                            retRow["Action"] = "Stock - " + (curRef.Equals("Dividend") ? "DIV Income" : curRef);
                            retRow["Ticker"] = curLine[dCols["Ticker"]].Trim();
                            if (!curRef.Equals("Dividend"))
                                stockList.Add(new StockID
                                {
                                    xCUSIP = null,
                                    xName = curLine[dCols["Name"]].Trim(),
                                    xTicker = Conversions.ToString(retRow["Ticker"]),
                                    xPriceDate = tDate,
                                    xPrice = Conversions.ToDecimal(retRow["Price"])
                                });
                        }
                        else if (curRef.Equals("Fees"))
                        {
                            retRow["Action"] = "Cash Withdrawal";
                        }
                        else if (new string[] { "Cash In", "Cash Out" }.Contains(curRef))
                        {
                            retRow["Action"] = "Cash " + (curRef.Equals("Cash In") ? "Deposit" : "Withdrawal");
                        }
                        else if (new string[] { "Interest In", "Interest Out" }.Contains(curRef))
                        {
                            // Setting Units to 1 and Price to Total makes Units times Price equal
                            // the interest amount.
                            retRow["Units"] = 1;
                            retRow["Price"] = retRow["Total"];
                            retRow["Action"] = "Cash Interest " + (curRef.Equals("Interest In") ? "Received" : "Paid");
                        }
                        else
                        {
                            // Any action not matched above is copied unchanged, together with its
                            // ticker.
                            retRow["Ticker"] = curLine[dCols["Ticker"]].Trim();
                            retRow["Action"] = curRef;
                        }
                        // When Detail was empty, the memo becomes the action and the Name field
                        // joined by a space, for example "Sell" plus the security name.
                        if (retRow["Memo"] is DBNull)
                            retRow["Memo"] = String.Join(" ", new string[] { curRef, curLine[dCols["Name"]] }).Trim();
                        retTable.Rows.Add(retRow);
                    }
                }

            }
            if (rejLines.Length > 0)
                tBox.AppendText(rejLines.ToString());
            // stockTable is touched only when at least one Buy or Sell line was read.
            if (stockList.Count > 0)
                UpdateStockTable(stockTable, stockList);
            if (retTable.Rows.Count == 0)
                MessageBox.Show("No transactions found.\r\nMake sure you have selected a Novia Finanacial (UK) CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            return false;
        }

        /// <summary>
        /// Merges each collected security into stockTable one at a time. An existing row is matched
        /// by ticker; otherwise a new row is added with a generated CUSIP. Entries are handled in
        /// file order, so a later entry sees rows added by an earlier one.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
        {
            foreach (var stock in stockList)
            {
                try
                {
                    // Uses an exact ticker match and takes the first matching row.
                    var curStock = (from DataRow x in stockTable.Rows
                                    where x["Ticker"].Equals(stock.xTicker)
                                    select x).FirstOrDefault();
                    if (curStock is null)
                    {
                        var n = 0;
                        try
                        {
                            // The next number is one more than the largest numeric suffix after
                            // "iCreateOFX". If iCreateOFX0007 is the highest, n becomes 8 and the
                            // new CUSIP is iCreateOFX0008.
                            n = (from DataRow x in stockTable.Rows
                                 where x["CUSIP"].ToString().StartsWith("iCreateOFX")
                                 select Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).Max() + 1;
                        }
                        catch (Exception ex)
                        {
                            // Max throws on an empty sequence, and the integer conversion throws
                            // on a non-numeric suffix. In either case numbering falls back to 1.
                            n = 1;
                        }
                        var newStock = stockTable.NewRow();
                        // The values are assigned by position, so stockTable's columns must be in
                        // the order Ticker, Name, CUSIP, Price, PriceDate, Alias.
                        newStock.ItemArray = new object[] {
                            stock.xTicker, stock.xName, "iCreateOFX" + n.ToString("0000"),
                            Information.IsNothing(stock.xPrice) ? 0M :  stock.xPrice,
                            stock.xPriceDate, stock.xAlias
                        };
                        stockTable.Rows.Add(newStock);
                    }
                    else
                    {
                        curStock.BeginEdit();
                        // The new price replaces the stored one when the stored price is null or
                        // zero, or when the new price date is strictly later than the stored one.
                        // Otherwise the stored price is kept.
                        curStock["Price"] = ((curStock["Price"] is DBNull || Conversions.ToDecimal(curStock["Price"]).CompareTo(0M).Equals(0)) ? stock.xPrice : stock.xPriceDate.ToOADate() > Conversions.ToDate(curStock["PriceDate"]).ToOADate() ? stock.xPrice : curStock["Price"]);
                        // PriceDate moves forward only, so an older transaction never overwrites a
                        // newer date.
                        curStock["PriceDate"] = (curStock["PriceDate"] is DBNull ? stock.xPriceDate : stock.xPriceDate.ToOADate() > Conversions.ToDate(curStock["PriceDate"]).ToOADate() ? stock.xPriceDate : curStock["PriceDate"]);
                        // This class never sets xAlias on any entry it creates, so the stored
                        // alias is kept unless one is given.
                        curStock["Alias"] = stock.xAlias ?? curStock["Alias"];
                        curStock.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one security is shown in a message box, and the loop continues
                    // with the next one.
                    MessageBox.Show(ex.Message);
                }
            }
        }
    }
}
