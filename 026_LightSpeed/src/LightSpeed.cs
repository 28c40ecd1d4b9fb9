/*
 * Imports trade rows from a Lightspeed CSV file that the user picks, writing them into a
 * caller-supplied transaction table and recording each traded symbol in a securities table.
 * Gettrans shows a file dialog and checks the header row. It then maps each data row by fixed
 * column positions into retTable and collects one StockID per new ticker. GetAction names each
 * row's action from the security type, side and NET amount sign. After reading, UpdateStockTable
 * adds or updates securities rows and generates numbered "iCreateOFX" CUSIPs for symbols that have
 * none. Row errors are counted by message and shown either in a message box or in the text box.
 */
using System;
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace  LightSpeed
{
    public class LightSpeed : IDynamic
    {

        public bool ownDialog;
        public bool sortGrid;
        public LightSpeed()
        {
            ownDialog = true;
            sortGrid = true;
        }
        /// <summary>
        /// Builds a fixed 140x40 image-only button; btName becomes Text but only the resource image
        /// shows, and both Name and Tag are "LightSpeed".
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton
            {

                AutoSize = false,
                Size = new Size(140, 40),
                Name = "LightSpeed",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = My.Resources.Resources.lightspeed,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "LightSpeed"
            };
        }


        /// <summary>
        /// One symbol collected during import and passed to UpdateStockTable; Gettrans leaves price
        /// and price date at their defaults, so an existing stored price is not overwritten.
        /// </summary>
        public struct StockID : IEquatable<StockID>
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP;

            /// <summary>
            /// True only when this instance's price date is strictly later than other's and ticker
            /// and name match; CUSIP is compared as well when both sides have one.
            /// </summary>
            public bool Equals(StockID other)
            {
                bool xistance;
                if (other.xCUSIP is null || xCUSIP is null)
                {
                    xistance = other.xPriceDate.ToOADate() < xPriceDate.ToOADate() && xTicker.Equals(other.xTicker) && xName.Equals(other.xName);
                }
                else
                {
                    xistance = other.xPriceDate.ToOADate() < xPriceDate.ToOADate() && xTicker.Equals(other.xTicker) && xCUSIP.Equals(other.xCUSIP) && xName.Equals(other.xName);
                }
                return xistance;
            }
        }

        /// <summary>
        /// retTable needs the columns written below (tDate, sDate, FITID, Ticker, Action, Total,
        /// dtExpire, Memo and others); fpath is replaced by the chosen file, and cancelling returns
        /// false before the table is touched.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            var stockItems = new List<StockID>();
            var errorMsgs = new StringBuilder();

            DateTime tDate, sDate;

            // Counts how often each exception message occurs, so each message is reported with row
            // data only once.
            var errorLog = new Dictionary<string, int>();
            using (OpenFileDialog ofd = new OpenFileDialog())
            {
                // browse for Lightspeed csv-file with trade data
                ofd.FileName = null;
                ofd.Filter = "Lightspeed CSV Files|*.csv;*.CSV";
                ofd.Title = "Select Lightspeed CSV File";
                if (ofd.ShowDialog() == DialogResult.OK)
                {
                    fpath = ofd.FileName;
                    retTable.Rows.Clear();
                }
                else
                {
                    return false;
                }

                string[] fields = null;
                // Row fields are read by their index in this list, e.g. 2 Symbol, 3 CUSIP, 7 Trade
                // Date, 12 Trade Number, 13 Principal Amount, 14 NET Amount.
                string[] header = new[]
                {
                    "Account Type", "Side", "Symbol", "CUSIP", "Currency Code", "Security Type", "Buy/Sell", "Trade Date",
                    "Settlement Date", "Process Date", "Price", "Qty", "Trade Number", "Principal Amount", "NET Amount",
                    "Commission Amount", "Execution Time", "Raw Exec. Time", "Market Code", "Trailer", "FeeSEC", "FeeMF",
                    "Fee1", "Fee2", "Fee3", "FeeStamp", "FeeTAF", "Fee4", "Sequence Number", "Side Seq Code",
                    "Capacity Code", "Office Code", "Rep Code", "Special Code", "Instructions Trade Legend Code",
                    "Factor Type2", "Trade Interest", "Original TradeNumber", "Entry Time", "Entered By", "YieldToMature",
                    "YieldToCall", "Mutual Fund Sales Charge Rate", "Mutual Fund Load Indicator", "Transtype"
                };
                var tp = new TextFieldParser(fpath);
                tp.TextFieldType = FieldType.Delimited;
                tp.Delimiters = new[] { "," };
                // Quoted fields may contain commas without being split.
                tp.HasFieldsEnclosedInQuotes = true;

                using (tp)
                {
                    fields = tp.ReadFields();
                    // Passes when every expected name appears somewhere in the first line; extra
                    // columns are allowed.
                    if (fields.Intersect(header).Count() == header.Count())
                    {
                        while (!tp.EndOfData)
                        {
                            try
                            {
                                // get new row
                                fields = tp.ReadFields();

                                // A row whose trade date isn't in M/d/yyyy form is skipped without
                                // any error entry.
                                if (DateTime.TryParseExact(fields[7].Trim(), "M/d/yyyy", null, System.Globalization.DateTimeStyles.None, out tDate))
                                {
                                    DataRow rw;
                                    rw = retTable.NewRow();
                                    rw["tDate"] = tDate;
                                    // The settlement date falls back to the trade date when it
                                    // doesn't parse.
                                    rw["sDate"] = DateTime.TryParseExact(fields[8].Trim(), "M/d/yyyy", null, System.Globalization.DateTimeStyles.None, out sDate) ? sDate : rw["tDate"];
                                    rw["FITID"] = fields[12].Trim();

                                    if (!string.IsNullOrWhiteSpace(fields[2].Trim()))
                                    {
                                        rw["Ticker"] = fields[2].Trim();
                                    }

                                    rw["OAction"] = string.Format("{0} {1}", fields[6].Trim(), fields[5].Trim());
                                    // The NET amount is converted here for GetAction; a blank or
                                    // non-numeric value throws, and the whole row goes to the
                                    // error log.
                                    rw["Action"] = GetAction(fields[6].Trim(), fields[5].Trim(), fields[1].Trim(), Conversions.ToDouble(fields[14].Trim()));
                                    // Quantity and price are stored as absolute values and stay
                                    // unset when blank or zero.
                                    if (!string.IsNullOrWhiteSpace(fields[11].Trim()) && double.Parse(fields[11].Trim()) != 0d)
                                    {
                                        rw["Units"] = Math.Abs(double.Parse(fields[11].Trim()));
                                    }

                                    if (!string.IsNullOrWhiteSpace(fields[10].Trim()) && double.Parse(fields[10].Trim()) != 0d)
                                    {
                                        rw["Price"] = Math.Abs(double.Parse(fields[10].Trim()));
                                    }
                                    // Total is |NET| and Fees is the gap between |Principal| and
                                    // |NET|; e.g. principal 1000 and net -1005.25 give Total
                                    // 1005.25 and Fees "5.2500". Fees stays unset when the
                                    // principal is blank or zero.
                                    if (!string.IsNullOrWhiteSpace(fields[14].Trim()) && double.Parse(fields[14].Trim()) != 0d)
                                    {
                                        var total = Math.Abs(double.Parse(fields[14].Trim()));
                                        var fee = string.IsNullOrWhiteSpace(fields[13].Trim()) ? 0d : Math.Abs(double.Parse(fields[13].Trim()));
                                        if (fee != 0d)
                                        {
                                            rw["Fees"] = ((fee > total) ? (fee - total) : (total - fee)).ToString("N4");
                                        }

                                        rw["Total"] = total;
                                    }

                                    // The match is exact and case-sensitive. An option row with a
                                    // negative NET amount is marked SELLTOCLOSE, and Option1 is
                                    // always set to 100.
                                    if (new[] { "call", "put" }.Contains(fields[5].Trim()))
                                    {
                                        if (double.Parse(fields[14].Trim()) < 0d)
                                            rw["Option"] = "SELLTOCLOSE";
                                        rw["Option1"] = 100;
                                        // The last space-separated token of Symbol is read by
                                        // position: characters 0-7 are a yyyyMMdd expiry,
                                        // character 8 is C or P, and the rest is the strike text.
                                        // E.g. a token with "C150" after its eight date digits
                                        // yields CALL and "150". A shorter token throws and the
                                        // row is logged.
                                        rw["Option2"] = fields[2].Trim().Split(' ').Last().Substring(9);
                                        rw["Option3"] = fields[2].Trim().Split(' ').Last().Substring(8, 1) == "C" ? "CALL" : "PUT";
                                        rw["dtExpire"] = DateTime.ParseExact(fields[2].Trim().Split(' ').Last().Substring(0, 8), "yyyyMMdd", null);
                                    }
                                    else
                                    {
                                        // Non-option rows get the fixed expiry parsed from this
                                        // constant, so dtExpire is always filled.
                                        rw["dtExpire"] = DateTime.ParseExact("19700101", "yyyyMMdd", null);
                                    }

                                    rw["Currency"] = fields[4].Trim();
                                    rw["Memo"] = string.Format("{0} {1} {2}", fields[6].Trim(), fields[2].Trim(), fields[5].Trim());
                                    retTable.Rows.Add(rw);

                                    // Only the first row of each ticker adds a StockID. The symbol
                                    // serves as both ticker and name, and CUSIP is null when the
                                    // column is empty.
                                    if (!string.IsNullOrWhiteSpace(fields[2].Trim()) && !stockItems.Where(x => x.xTicker == fields[2].Trim()).Any())
                                    {
                                        stockItems.Add(new StockID()
                                        {
                                            xTicker = fields[2].Trim(),
                                            xName = fields[2].Trim(),
                                            xCUSIP = string.IsNullOrEmpty(fields[3].Trim()) ? null : fields[3].Trim()
                                        });
                                    }
                                }
                            }
                            // catch row parse errors
                            catch (Exception ex)
                            {
                                // Records the exception in the Visual Basic runtime error state,
                                // which is cleared again after logging.
                                ProjectData.SetProjectError(ex);
                                var errorEx = ex;

                                if (errorLog.ContainsKey(errorEx.Message))
                                {
                                    errorLog[errorEx.Message] = checked(errorLog[errorEx.Message] + 1);
                                }
                                else
                                {
                                    errorLog.Add(errorEx.Message, 1);
                                }

                                // Only the first row that hits a given message is written out,
                                // with its fields joined by commas.
                                if (errorLog[errorEx.Message] == 1)
                                {
                                    errorMsgs.Append(string.Format("Add row: {0} => {1}{2}", errorEx.Message, string.Join(", ", fields), "\r\n"));
                                }

                                ProjectData.ClearProjectError();
                            }
                        }
                    }
                    else
                    {
                        // On a header mismatch no rows are read, and the message gives both field
                        // counts, e.g. 44 in the file against the 45 expected.
                        errorMsgs.Append(string.Format("File header does not match expected Lightspeed CSV file{0}In File: => {1} fields.{0}Expected: => {2} fields", "\r\n", fields.Count(), header.Count()));
                    }
                }
            }

            // Errors are shown in a box when no row was loaded; if any row loaded, the collected
            // row errors are written to the text box.
            if (retTable.Rows.Count == 0)
            {
                MessageBox.Show(string.Format("The following errors were logged:{0}{0}{1}", "\r\n", errorMsgs), "Error(s) loading Lightspeed CSV file", MessageBoxButtons.OK, MessageBoxIcon.Error);
                errorMsgs.Clear();
            }
            else if (stockItems.Count > 0)
            {
                // The securities table is updated only when at least one transaction row loaded.
                UpdateStockTable(stockTable, stockItems.Distinct().ToList(), tBox);
            }
            // In the no-row case the builder was cleared after the box, so nothing is appended
            // here; otherwise row errors follow any updStock messages.
            tBox.AppendText(errorMsgs.ToString());

            return false;
        }


        /// <summary>
        /// Equity with side B or S becomes "Stock - ", and call or put becomes "Option - ",
        /// followed by Buy when amount &gt; 0 and Sell otherwise, so zero counts as Sell. Anything
        /// else joins buysell and sectype, e.g. "X" and "Y" give "X Y".
        /// </summary>
        private string GetAction(string buysell, string sectype, string side, double amount)
        {
            string actionRetVal;
            if (sectype == "equity" && new[] { "B", "S" }.Contains(side))
            {
                actionRetVal = string.Format("Stock - {0}", amount > 0d ? "Buy" : "Sell");
            }
            else if (new[] { "call", "put" }.Contains(sectype))
            {
                actionRetVal = string.Format("Option - {0}", amount > 0d ? "Buy" : "Sell");
            }
            else
            {
                actionRetVal = string.Format("{0} {1}", buysell, sectype);
            }

            return actionRetVal;
        }

        /// <summary>
        /// Merges collected symbols into stockTable by Ticker. New rows assume the column order
        /// Ticker, Name, CUSIP, Price, PriceDate. A failure on one symbol is reported, and the loop
        /// goes on with the rest.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
        {
            foreach (var item in stockList)
            {
                var iNum = 0;
                try
                {
                    // Equals on the boxed cell value matches only when the Ticker column holds
                    // strings equal to the item's ticker.
                    var xRow = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(item.xTicker)).FirstOrDefault();
                    // The next number is the largest numeric suffix among CUSIPs starting with
                    // "iCreateOFX", plus one, or 1 when none exist. E.g. iCreateOFX0007 and
                    // iCreateOFX0012 give 13. It is recomputed per item, so rows added earlier in
                    // this loop raise it.
                    try
                    {
                        // last 'iCreateOFX' in range
                        iNum = checked(stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).DefaultIfEmpty(0).Max() + 1);
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        // A suffix that isn't an integer lands here and restarts numbering at 1.
                        iNum = 1;
                        ProjectData.ClearProjectError();
                    }

                    if (xRow is null)
                    {
                        var rw = stockTable.NewRow();
                        // A missing CUSIP becomes "iCreateOFX" plus the number padded to four
                        // digits, e.g. 13 gives iCreateOFX0013.
                        rw.ItemArray = new object[] { item.xTicker, item.xName, (item.xCUSIP is null) ? "iCreateOFX" + iNum.ToString("0000") : item.xCUSIP, item.xPrice, item.xPriceDate };
                        stockTable.Rows.Add(rw);
                    }
                    else
                    {
                        // update row, price only if one is given
                        xRow.BeginEdit();
                        // Name and CUSIP keep their stored values when the item's are null.
                        xRow["Name"] = (item.xName is null) ? xRow["Name"] : item.xName;
                        xRow["CUSIP"] = (item.xCUSIP is null) ? xRow["CUSIP"] : item.xCUSIP;
                        if (decimal.Compare(item.xPrice, 0M) != 0)
                        {
                            xRow["Price"] = item.xPrice;
                            xRow["PriceDate"] = item.xPriceDate;
                        }

                        xRow.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    // Logs the message with the item's name, ticker and CUSIP, then moves on to
                    // the next symbol.
                    xBox.AppendText("updStock: " + ex.Message + "\r\n" + string.Join(", ", new[] { item.xName, item.xTicker, item.xCUSIP }) + "\r\n\r\n");

                    ProjectData.ClearProjectError();
                }
            }
        }
    }
}
