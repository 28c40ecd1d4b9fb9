/*
 * Imports a comma-separated brokerage transaction export into a caller-supplied transaction
 * DataTable, then adds to or updates a securities DataTable. Gettrans first scans for the header
 * row whose first field is "Transaction Date" and maps the known column titles to internal column
 * names. It then parses each later row into a transaction row, maps transaction types to action
 * labels and numbers the rows per date into an FITID. Every parsed row also yields a StockID, and
 * after the loop UpdateStockTable adds unknown tickers with generated CUSIPs or refreshes prices
 * for known ones. Row failures are collected and reported in the text box or a message box.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace CIBCInvestorsEdge
{
    /// <summary>
    /// Contract for an importer: GetButton builds its toolbar entry and Gettrans fills the tables
    /// from a file.
    /// </summary>
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }

    public class CIBCInvestorsEdge : IDynamic
    {
        public CIBCInvestorsEdge()
        {
        }


        /// <summary>
        /// The button shows only the embedded image at a fixed 140x40 with no scaling; btName
        /// becomes the Text, and Name and Tag are fixed to the importer name.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton() { AutoSize = false, Size = new Size(140, 40), Name = "CIBCInvestorsEdge", Text = btName, ToolTipText = string.Empty, AutoToolTip = false, DisplayStyle = ToolStripItemDisplayStyle.Image, Image = global::CIBCInvestorsEdge.My.Resources.Resources.CIBCInvestorsEdge, ImageScaling = ToolStripItemImageScaling.None, Tag = "CIBCInvestorsEdge" };
        }

        /// <summary>
        /// Returns false only when no header row is found; otherwise returns true, even if nothing
        /// was imported. retTable must already have the columns written below, and its first column
        /// must accept a Boolean.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            // The box is cleared so it holds only messages from this import.
            tBox.Clear();
            using (var fParser = new TextFieldParser(fpath))
            {
                fParser.TextFieldType = FieldType.Delimited;
                fParser.Delimiters = new string[] { "," };
                // Quoted fields stay whole, so a description containing commas is read as one
                // field.
                fParser.HasFieldsEnclosedInQuotes = true;

                // headColumns maps an internal column name to its field index, and refnum counts
                // rows per transaction date so each FITID on a date is unique.
                Dictionary<string, int> headColumns = new Dictionary<string, int>();
                Dictionary<DateTime, int> refnum = new Dictionary<DateTime, int>();
                var errors = new StringBuilder();
                DateTime _dt = DateTime.MinValue;
                while (!fParser.EndOfData)
                {
                    var fields = fParser.ReadFields();
                    // Rows before the header are skipped; the header needs at least 13 fields with
                    // the first and thirteenth non-empty.
                    if (fields.Count() >= 13 && !string.IsNullOrEmpty(fields[0]) && !string.IsNullOrEmpty(fields[12]) && fields[0].Trim().Equals("Transaction Date"))
                    {
                        // Only these titles are mapped; any other column in the file is ignored.
                        var searchMap = new Dictionary<string, string>() { { "Transaction Date", "tDate" }, { "Settlement Date", "sDate" }, { "Currency of Sub-account Held In", "Currency" }, { "Transaction Type", "Action" }, { "Symbol", "Ticker" }, { "Description", "Memo" }, { "Quantity", "Units" }, { "Price", "Price" }, { "Commission", "Fees" }, { "Amount", "Total" } };
                        headColumns.Clear();
                        for (int i = 0, loopTo = fields.Count() - 1; i <= loopTo; i++)
                        {
                            if (searchMap.ContainsKey(fields[i].Trim()))
                            {
                                headColumns.Add(searchMap[fields[i].Trim()], i);
                            }
                        }
                        // Leaving here lets the second loop continue from the row right after the
                        // header.
                        break;
                    }
                }
                // Without a header the method stops before retTable is touched.
                if (headColumns.Keys.Count == 0)
                {
                    MessageBox.Show("Expected file header not found\r\nMake sure you have selected a CIBC Investors Edge CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
                if (retTable.Rows.Count > 0)
                    retTable.Rows.Clear();
                // Reinvest is booked as a buy; types not listed here keep their raw text.
                var filterMap = new SortedDictionary<string, string>() { { "Buy", "Stock - Buy" }, { "Sell", "Stock - Sell" }, { "Reinvest", "Stock - Buy" }, { "Dividend", "Stock - DIV Income" }, { "Interest", "Stock - INT Income" } };
                List<StockID> StockList = new List<StockID>();
                while (!fParser.EndOfData)
                {
                    try
                    {
                        var fields = fParser.ReadFields();
                        if (fields.Count() >= 10 && !string.IsNullOrEmpty(fields[0]) && !string.IsNullOrEmpty(fields[12]))
                        {
                            // Expects a full month name, a day without a leading zero and a
                            // four-digit year, parsed with the current culture; rows that fail are
                            // logged as errors.
                            if (DateTime.TryParseExact(fields[headColumns["tDate"]].Trim(), "MMMM d, yyyy", null, System.Globalization.DateTimeStyles.None, out _dt))
                            {
                                var nRow = retTable.NewRow();
                                nRow["tDate"] = _dt.ToShortDateString();
                                // An unparseable settlement date throws here, and the catch
                                // records it and drops the row.
                                nRow["sDate"] = DateTime.ParseExact(fields[headColumns["sDate"]].Trim(), "MMMM d, yyyy", null);
                                if (refnum.ContainsKey(_dt))
                                    refnum[_dt] += 1;
                                else
                                    refnum.Add(_dt, 1);
                                // The third row on a date gets that date as yyyyMMdd plus the
                                // counter formatted "003".
                                nRow["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(nRow["tDate"].ToString()), "yyyyMMdd") + refnum[_dt].ToString("000");
                                // Descending order puts Action last, so Units, Total and Price are
                                // already filled when the Action branch derives Price or Units
                                // from them, and its values overwrite the plain copy of Price.
                                foreach (var kvp in headColumns.OrderByDescending(x => x.Key))
                                {
                                    if (kvp.Key.CompareTo("Action") == 0)
                                    {
                                        // The mapped label is used only for rows with a ticker;
                                        // OAction keeps this first value before the cash cases
                                        // below replace Action.
                                        nRow[kvp.Key] = !string.IsNullOrEmpty(fields[headColumns["Ticker"]].Trim()) && filterMap.ContainsKey(fields[kvp.Value]) ? filterMap[fields[kvp.Value]] : fields[kvp.Value];
                                        nRow["OAction"] = nRow["Action"];
                                        if (fields[kvp.Value].Trim().CompareTo("EFT") == 0)
                                        {
                                            // Direction comes from the sign of the raw Amount
                                            // field: a positive amount is a deposit, otherwise a
                                            // withdrawal.
                                            nRow[kvp.Key] = "Cash " + (Conversions.ToDouble(fields[headColumns["Total"]]) > 0 ? "Deposit" : "Withdrawal");
                                        }
                                        else if (fields[kvp.Value].Trim().CompareTo("Conversion") == 0)
                                        {
                                            nRow[kvp.Key] = "Cash " + (Conversions.ToDouble(fields[headColumns["Total"]]) > 0 ? "Deposit" : "Withdrawal");
                                            // OAction keeps the currency, so a positive conversion
                                            // in USD gives "Cash Deposit_USD".
                                            nRow["OAction"] = string.Format("{0}_{1}", nRow["Action"], fields[headColumns["Currency"]].Trim());
                                        }
                                        else if (fields[kvp.Value].Trim().CompareTo("Reinvest") == 0)
                                        {
                                            // Price is derived as |Total / Units| to two decimals,
                                            // so a Total of -150 over 3 units gives 50.00; zero
                                            // units throws and the row is dropped.
                                            nRow["Price"] = Strings.FormatNumber(Math.Abs(decimal.Divide(Conversions.ToDecimal(nRow["Total"]), Conversions.ToDecimal(nRow["Units"]))), 2, TriState.False, TriState.False, TriState.True);
                                        }
                                        else if (fields[kvp.Value].Trim().CompareTo("Dividend") == 0)
                                        {
                                            // With a price of 1 and units equal to the cash
                                            // amount, units times price reproduces the dividend,
                                            // so a total of 12.34 gives 12.34 units.
                                            nRow["Price"] = 1;
                                            nRow["Units"] = Math.Abs(Conversions.ToDecimal(nRow["Total"]));
                                        }
                                    }
                                    else if (kvp.Key.CompareTo("Rate") == 0)
                                    {
                                        if (!string.IsNullOrEmpty(fields[kvp.Value].Trim()) && Information.IsNumeric(fields[kvp.Value].Trim()))
                                            nRow["Rate"] = fields[kvp.Value].Trim();
                                        else
                                            nRow["Rate"] = 1;
                                    }
                                    else if (!new[] { "sDate", "tDate" }.Contains(kvp.Key) && !string.IsNullOrEmpty(fields[kvp.Value]))
                                        nRow[kvp.Key] = kvp.Key.Equals("Total") ? Strings.FormatNumber(fields[kvp.Value], 2) : kvp.Key.Equals("Memo") ? fields[kvp.Value].Split(':').Last().Trim() : fields[kvp.Value];
                                }
                                // Every parsed row adds a StockID, named by the memo text before
                                // the first double space; rows without a ticker are skipped later.
                                StockList.Add(new StockID() { xTicker = fields[headColumns["Ticker"]], xName = fields[headColumns["Memo"]].Split(new[] { "  " }, StringSplitOptions.None).First().Trim(), xCUSIP = null, xPriceDate = _dt, xPrice = Conversions.ToDecimal(nRow["Price"]) });
                                // Rows without a Total are not added; the stored Total is always
                                // positive, so Action carries the direction.
                                if (!string.IsNullOrEmpty(nRow["Total"].ToString()))
                                {
                                    nRow["Total"] = Math.Abs(Conversions.ToDecimal(nRow["Total"]));
                                    if (decimal.Compare(Conversions.ToDecimal(nRow["Total"]), decimal.Zero) == 0)
                                        nRow[0] = true;
                                    retTable.Rows.Add(nRow);
                                }
                                else
                                    nRow.Delete();
                            }
                            else
                            {
                                errors.Append("Date Parse fail: => " + string.Join(", ", fields) + "\r\n");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        errors.Append(ex.Message + "\r\n");
                    }
                }
                // Securities are updated once, after all rows are read.
                if (StockList.Count > 0)
                    UpdateStockTable(stockTable, StockList, tBox);
                // With no rows added, the collected errors go to the text box, since no other
                // report of them appears.
                if (retTable.Rows.Count == 0)
                {
                    if (errors.Length > 0)
                        tBox.AppendText(errors.ToString());
                    MessageBox.Show("No transactions found.\r\nMake sure you have selected a CIBC Wood Gundy CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else if (errors.Length > 0)
                    MessageBox.Show("File processed with errors.\r\n" + errors.ToString(), "File import warning.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            return true;
        }

        /// <summary>
        /// Gettrans always leaves xCUSIP null.
        /// </summary>
        public struct StockID
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP;
        }

        /// <summary>
        /// Tickers are matched by exact equality; new rows are written by position, so stockTable
        /// must list Ticker, Name, CUSIP, Price and PriceDate in that order.
        /// </summary>
        public void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
        {
            foreach (var stock in stockList)
            {
                try
                {
                    if (string.IsNullOrEmpty(stock.xTicker))
                        continue;
                    var stockRow = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(stock.xTicker)).FirstOrDefault();
                    if (stockRow is null)
                    {
                        int _max;
                        try
                        {
                            // Generated CUSIPs continue the highest existing number, so if
                            // iCreateOFX0007 is the highest the next is iCreateOFX0008; a repeated
                            // ticker later in the list finds the row just added and is not added
                            // twice.
                            if (stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Count() == 0)
                                _max = 1;
                            else
                                _max = stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).Max() + 1;
                        }
                        catch (Exception)
                        {
                            // If any generated suffix is not a number, numbering restarts at 1.
                            _max = 1;
                        }
                        var newRow = stockTable.NewRow();
                        newRow.ItemArray = new object[] { stock.xTicker, stock.xName, "iCreateOFX" + _max.ToString("0000"), stock.xPrice, stock.xPriceDate };
                        stockTable.Rows.Add(newRow);
                    }
                    else
                    {
                        stockRow.BeginEdit();
                        // Price is set before PriceDate because it compares against the stored
                        // date; a value is replaced only when the stored one is null or the new
                        // date is strictly later.
                        stockRow["Price"] = Information.IsDBNull(stockRow["Price"]) ? stock.xPrice : stock.xPriceDate.ToOADate() > Conversions.ToDate(stockRow["PriceDate"]).ToOADate() ? stock.xPrice : stockRow["Price"];
                        stockRow["PriceDate"] = Information.IsDBNull(stockRow["PriceDate"]) ? stock.xPriceDate : stock.xPriceDate.ToOADate() > Conversions.ToDate(stockRow["PriceDate"]).ToOADate() ? stock.xPriceDate : stockRow["PriceDate"];
                        stockRow.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    // A failing stock is logged with its name, ticker and CUSIP, and the loop goes
                    // on with the next one.
                    xBox.AppendText("updStock: " + ex.Message + "\r\n" + string.Join(", ", new[] { stock.xName, stock.xTicker, stock.xCUSIP }) + "\r\n\r\n");
                }
            }
        }
    }
}
