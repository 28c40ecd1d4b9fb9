/*
 * Imports a transaction CSV, chosen by the user in a file dialog, into a caller-supplied
 * transaction table and adds its instruments to a stock table. Gettrans checks the header against
 * a fixed column list. It turns each data row into a table row with a per-day FITID, an action
 * mapped by GetAction, a memo, amounts and fees, and collects one StockID per ticker. Row errors
 * are grouped by message and shown in a message box. When any row was imported, UpdateStockTable
 * then inserts or updates stock rows and writes its own errors to the text box. GetButton supplies
 * the toolbar button for the import.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace FreeTrade
{
    public class FreeTrade : IDynamic
    {
        public bool ownDialog;

        public FreeTrade()
        {
            ownDialog = true;
        }

        /// <summary>
        /// Builds a fixed 140 by 40 button that shows only the resource image. btName becomes its
        /// Text, which the image-only display style does not draw, and the name and tag are both
        /// FreeTrade.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "FreeTrade",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = global::FreeTrade.My.Resources.Resources.freetrade_app,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "FreeTrade"
            };
        }

        /// <summary>
        /// The incoming fpath is not read, because the path always comes from the file dialog. tBox
        /// is cleared first, and cancelling the dialog returns false before either table is
        /// touched.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();

            // Holds one entry per ticker, filled as rows import, for UpdateStockTable at the end.
            List<StockID> stocks = new List<StockID>();
            StringBuilder sb = new StringBuilder();

            string[] expectedFields = { "Title", "Type", "Timestamp", "Account Currency",
                "Total Amount", "Buy / Sell", "Ticker", "ISIN", "Price per Share in Account Currency",
                "Stamp Duty", "Quantity", "Venue", "Order ID", "Order Type", "Instrument Currency",
                "Total Shares Amount", "Price per Share", "FX Rate", "Base FX Rate", "FX Fee (BPS)",
                "FX Fee Amount", "Dividend Ex Date", "Dividend Pay Date", "Dividend Eligible Quantity",
                "Dividend Amount Per Share", "Dividend Gross Distribution Amount",
                "Dividend Net Distribution Amount", "Dividend Withheld Tax Percentage",
                "Dividend Withheld Tax Amount" };
            string[] tFields;
            DataRow dataRow;
            DateTime transactionDate;
            // Counts rows per calendar day so that each row on a day gets the next sequence number
            // in its FITID.
            var transcount = new Dictionary<DateTime, int>();
            // Counts each exception message so that only the first row failing with a given
            // message is written to the log.
            var errCollection = new Dictionary<string, int>();
            using (OpenFileDialog openFile = new OpenFileDialog
            {
                FileName = null,
                Filter = "Trading 212 CSV Files|*.csv;*.CSV",
                Title = "Select Trading 212 CSV File"
            })
            {
                if (openFile.ShowDialog() == DialogResult.OK)
                {
                    fpath = openFile.FileName;
                    // Rows from an earlier import are cleared only once a file has been chosen.
                    retTable.Rows.Clear();
                }
                else
                    return false;
            }

            // Splits on commas and honours quotes, so a Title containing a comma stays in one
            // field.
            using (TextFieldParser tFile = new TextFieldParser(fpath)
            {
                TextFieldType = FieldType.Delimited,
                Delimiters = new string[] { "," },
                HasFieldsEnclosedInQuotes = true
            })
            {
                tFields = tFile.ReadFields();
                // The expected fields must lead in the expected order, as the field indexes below
                // assume; extra columns after them are tolerated.
                if (tFields.Take(expectedFields.Count()).SequenceEqual(expectedFields))
                {
                    tBox.Tag = "AC:0123456789";

                    while (!tFile.EndOfData)
                    {
                        tFields = tFile.ReadFields();
                        dataRow = retTable.NewRow();

                        // A row whose Timestamp fails to parse is skipped without any log entry.
                        if (DateTime.TryParse(tFields[2], out transactionDate))
                        {
                            try
                            {
                                // Keys on the date part only, through a round trip via the short
                                // date string. The count is raised before anything else can fail,
                                // so a row dropped below still uses up its number.
                                if (transcount.ContainsKey(Conversions.ToDate(transactionDate.ToShortDateString())))
                                    transcount[Conversions.ToDate(transactionDate.ToShortDateString())] += 1;
                                else
                                    transcount.Add(Conversions.ToDate(transactionDate.ToShortDateString()), 1);

                                dataRow["tDate"] = transactionDate;
                                dataRow["sDate"] = transactionDate;
                                // FITID is yyyyMMdd plus a three-digit day count, so the third row
                                // of a day ends in 003; a 1000th row would widen the count to four
                                // digits.
                                dataRow["FITID"] = string.Format("FITID{0}{1:000}",
                                    Strings.Format(Conversions.ToDate(dataRow["tDate"].ToString()), "yyyyMMdd"),
                                    transcount[Conversions.ToDate(transactionDate.ToShortDateString())]);
                                // Buy / Sell wins over Type when it is present. A Title starting
                                // with UK T-Bill marks the row as debt, so BUY becomes Debt - Buy.
                                dataRow["Action"] = GetAction(string.IsNullOrEmpty(tFields[5].Trim())
                                            ? tFields[1].Trim()
                                            : tFields[5].Trim(),
                                    tFields[0].Trim().StartsWith("UK T-Bill"));
                                // Keeps the unmapped action text next to the mapped one.
                                dataRow["OAction"] = string.IsNullOrEmpty(tFields[5].Trim())
                                            ? tFields[1].Trim()
                                            : tFields[5].Trim();
                                if (!string.IsNullOrEmpty(tFields[6].Trim()))
                                    dataRow["Ticker"] = tFields[6].Trim();

                                // With a Buy / Sell value the memo is side, ticker and price, e.g.
                                // BUY ABC @ 10.5. Without one it is ticker and Type, or just the
                                // Title when there is no ticker.
                                dataRow["Memo"] = string.IsNullOrEmpty(tFields[5].Trim())
                                            ? (string.IsNullOrEmpty(tFields[6].Trim())
                                            ? tFields[0].Trim()
                                            : $"{tFields[6].Trim()} {tFields[1].Trim()}")
                                            : $"{tFields[5].Trim()} {tFields[6].Trim()} @ {tFields[8].Trim()}";

                                // double.Parse reads a point decimal and throws on a blank Total
                                // Amount; the catch below then drops the row.
                                dataRow["Total"] = double.Parse(tFields[4].Trim(), CultureInfo.InvariantCulture);
                                // Units is left unset when Quantity is blank.
                                if (!string.IsNullOrEmpty(tFields[10].Trim()))
                                    dataRow["Units"] = double.Parse(tFields[10].Trim(), CultureInfo.InvariantCulture);
                                // T-Bill prices are multiplied by 100, so 0.99 is stored as 99.
                                if (!string.IsNullOrEmpty(tFields[8].Trim()))
                                    dataRow["Price"] = double.Parse(tFields[8].Trim(), CultureInfo.InvariantCulture) * (tFields[0].Trim().StartsWith("UK T-Bill") ? 100 : 1);
                                // Fees add Stamp Duty and FX Fee Amount, with a blank counted as
                                // zero; e.g. 0.5 plus 0.15 gives 0.65. Fees stays unset unless the
                                // sum is positive.
                                double fees = string.IsNullOrEmpty(tFields[9].Trim()) ? 0 : double.Parse(tFields[9].Trim(), CultureInfo.InvariantCulture);
                                fees += string.IsNullOrEmpty(tFields[20].Trim()) ? 0 : double.Parse(tFields[20].Trim(), CultureInfo.InvariantCulture);
                                if (fees > 0)
                                    dataRow["Fees"] = fees;

                                retTable.Rows.Add(dataRow);

                                // A stock is recorded only after its row has been added. The first
                                // row for a ticker supplies its Title as the name and its ISIN as
                                // xCUSIP.
                                if (!string.IsNullOrEmpty(tFields[6].Trim()))
                                    if (!stocks.Where(x => x.xTicker == tFields[6].Trim()).Any())
                                        stocks.Add(new StockID
                                        {
                                            xTicker = tFields[6].Trim(),
                                            xName = tFields[0].Trim(),
                                            xCUSIP = tFields[7].Trim()
                                        });
                            }
                            catch (Exception ex)
                            {
                                if (errCollection.ContainsKey(ex.Message))
                                    errCollection[ex.Message] += 1;
                                else
                                    errCollection.Add(ex.Message, 1);

                                // Logs the values of the partly filled row so that the failing
                                // input can be found.
                                if (errCollection[ex.Message] == 1)
                                    sb.Append($"Add row: {ex.Message}" +
                                        $" => {string.Join(", ", dataRow.ItemArray)}{"\r\n"}");
                            }
                        }
                    }
                }
                else
                {
                    // Reports both field counts. The check also fails on a same-sized header whose
                    // names or order differ.
                    sb.Append($"File header does not match expected{"\r\n"}" +
                        $"In File: => {tFields.Count()} fields.{"\r\n"}" +
                        $"Expected: => {expectedFields.Count()} fields");
                }
            }

            // With no row imported the errors are shown as an error; otherwise as a warning.
            if (retTable.Rows.Count == 0)
            {
                // This branch is also reached with an empty log when every data row was skipped by
                // the timestamp check.
                MessageBox.Show($"The following errors were logged:{"\r\n"}{"\r\n"}" + $"{sb}",
                    "Error loading transactions", MessageBoxButtons.OK, MessageBoxIcon.Error);
                sb.Clear();
            }
            else
            {
                if (sb.Length > 0)
                    MessageBox.Show($"The following errors were logged:{"\r\n"}{"\r\n"}" + $"{sb}",
                        "Error loading transactions", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                // Stocks are merged only when at least one row was imported.
                if (stocks.Count > 0)
                    UpdateStockTable(stockTable, stocks.Distinct().ToList(), tBox);
            }
            // Returns false on every path; the imported rows are left in retTable.
            return false;
        }

        /// <summary>
        /// Maps a raw action to a label by ordered, case-sensitive tests. Substring matches for
        /// TOP_UP, WITHDRAWAL, BUY and SELL come first, then exact matches for INTEREST_FROM_CASH
        /// and DIVIDEND. Anything else is returned unchanged, and isBond only changes the prefix of
        /// Buy and Sell.
        /// </summary>
        private string GetAction(string action, bool isBond = false)
        {
            string value;

            if (action.Contains("TOP_UP"))
                value = "Cash Deposit";
            else if (action.Contains("WITHDRAWAL"))
                value = "Cash Withdrawal";
            else if (action.Contains("BUY"))
                value = $"{(isBond ? "Debt" : "Stock")} - Buy";
            else if (action.Contains("SELL"))
                value = $"{(isBond ? "Debt" : "Stock")} - Sell";
            else if (action.Equals("INTEREST_FROM_CASH"))
                value = "Cash Interest Received";
            else if (action.Equals("DIVIDEND"))
                value = "Stock - DIV Income";
            else
                value = action;
            return value;
        }

        /// <summary>
        /// Merges each StockID into stockTable by Ticker, inserting missing stocks and updating
        /// existing ones. A failure on one stock is appended to xBox and the loop moves on.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable,
                    List<StockID> stockList, TextBox xBox)
        {
            foreach (StockID sID in stockList)
            {
                try
                {
                    int maxValue = 0;
                    DataRow stockRow = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(sID.xTicker)).FirstOrDefault();
                    try
                    {
                        // The next generated identifier is the largest numeric suffix among
                        // iCreateOFX values plus one. For example, iCreateOFX0003 and
                        // iCreateOFX0007 give 8, and no such values give 1. A non-numeric suffix
                        // throws, and the catch falls back to 1.
                        maxValue = stockTable.Rows.Cast<DataRow>()
                                        .Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX"))
                                        .Select(x => Conversions.ToInteger(x["CUSIP"].ToString()
                                                    .Replace("iCreateOFX", ""))).DefaultIfEmpty(0).Max() + 1;
                    }
                    catch (Exception)
                    {
                        maxValue = 1;
                    }
                    if (stockRow == null)
                    {
                        stockRow = stockTable.NewRow();
                        // Item order must match stockTable's columns: Ticker, Name, CUSIP, Price,
                        // PriceDate. The generated identifier is used only when xCUSIP is null; an
                        // empty string is stored as it is.
                        stockRow.ItemArray = new object[] { sID.xTicker,
                                        sID.xName,
                                        Information.IsNothing(sID.xCUSIP)
                                            ? "iCreateOFX" + maxValue.ToString("0000")
                                            : sID.xCUSIP,
                                        sID.xPrice,
                                        sID.xPriceDate };
                        stockTable.Rows.Add(stockRow);
                    }
                    else
                    {
                        stockRow.BeginEdit();
                        // A null name or CUSIP keeps the stored value.
                        stockRow["Name"] = Information.IsNothing(sID.xName)
                                            ? stockRow["Name"]
                                            : sID.xName;
                        stockRow["CUSIP"] = Information.IsNothing(sID.xCUSIP)
                                        ? stockRow["CUSIP"]
                                        : sID.xCUSIP;
                        // A zero price leaves price and date untouched. Gettrans sets no price, so
                        // an import never overwrites them.
                        if (sID.xPrice != 0)
                        {
                            stockRow["Price"] = sID.xPrice;
                            stockRow["PriceDate"] = sID.xPriceDate;
                        }
                        stockRow.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    xBox.AppendText("updStock: " + ex.Message +
                                    "\r\n" + string.Join(", ",
                                    new string[] { sID.xName,
                                                   sID.xTicker,
                                                   sID.xCUSIP }) + "\r\n\r\n");
                }
            }
        }

        /// <summary>
        /// Per-instrument record passed from Gettrans to UpdateStockTable; there, xCUSIP holds the
        /// ISIN column.
        /// </summary>
        public struct StockID : IEquatable<StockID>
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP;

            /// <summary>
            /// Returns if the StockID has a more recent xPriceDate
            /// </summary>
            public bool Equals(StockID other)
            {
                // True only when this instance's xPriceDate is strictly later than other's and the
                // ticker and name match. The CUSIP is compared too unless either side is null, and
                // two copies with the same date give false.
                return Information.IsNothing(other.xCUSIP) || Information.IsNothing(xCUSIP)
                    ? other.xPriceDate.ToOADate() < xPriceDate.ToOADate() &&
                        xTicker.Equals(other.xTicker) && xName.Equals(other.xName)
                    : other.xPriceDate.ToOADate() < xPriceDate.ToOADate() &&
                        xTicker.Equals(other.xTicker) && xCUSIP.Equals(other.xCUSIP) &&
                            xName.Equals(other.xName);
            }
        }
    }
}
