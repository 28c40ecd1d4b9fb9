/*
 * Reads a comma-delimited transaction export into rows of a caller-supplied transactions table,
 * and keeps a caller-supplied stock table's latest price for each ticker. Gettrans reads the file
 * line by line and finds column positions from a header row. For each dated line it builds one row
 * with a per-day FITID and collects a StockID, then passes that list to UpdateStockTable after the
 * loop. Errors are gathered in a buffer and shown in the given TextBox, and a warning box appears
 * when the transactions table ends up empty.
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

namespace DailyAccess
{
    public class DailyAccess : IDynamic
    {
        /// <summary> this gets ToolStripButton. </summary>
        /// <returns> button. </returns>
        public ToolStripButton GetButton(string qName)
        {
            // Only the image is drawn and no tooltip is generated, so the qName text does not show
            // on the button.
            return new ToolStripButton { AutoSize = false, Size = new Size(140, 40), Name = "DailyAccess", Text = qName, ToolTipText = string.Empty, AutoToolTip = false, DisplayStyle = ToolStripItemDisplayStyle.Image, Image = My.Resources.Resources.DailyAccess, ImageScaling = ToolStripItemImageScaling.None, Tag = "Daily Access" };
        }

        /// <summary>
        /// One price observation per parsed transaction line, holding what UpdateStockTable needs
        /// to add or refresh a ticker row.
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
        /// gets transaction datatable to be uploaded to DB. </summary>
        /// <param name="spath"> name of transaction sheet. </param>
        /// <param name="resTable"> where returned transaction DataTable will be stored. </param>
        /// <param name="stockTable"> stock price table. </param>
        /// <returns> flag of a datatable to return: True - identified, False - unknown. </returns>
        public bool Gettrans(string spath, DataTable resTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            using (TextFieldParser MyReader = new TextFieldParser(spath))
            {
                MyReader.TextFieldType = FieldType.Delimited;
                MyReader.Delimiters = new string[] { "," };
                MyReader.HasFieldsEnclosedInQuotes = true;
                List<StockID> stockList = new List<StockID>();
                DataRow dRow = null;
                // Fallback column positions used until a header row remaps them; it has no Date or
                // flag entry, so a data line read before any header fails the date lookup below
                // and only its error message is logged.
                Dictionary<string, int> myHeads = new Dictionary<string, int> { { "Action", 0 }, { "Units", 7 }, { "Ticker", 9 }, { "Price", 6 }, { "Memo", 10 }, { "Total", 8 }, { "CUSIP", 12 } };
                Dictionary<DateTime, int> _dates = new Dictionary<DateTime, int>();
                StringBuilder ln = new StringBuilder();
                while (!MyReader.EndOfData)
                {
                    string[] currentRow = MyReader.ReadFields();
                    // Lines with fewer than ten fields, or with an empty first or fifth field, are
                    // skipped without any log entry.
                    if (currentRow.Count() >= 10 && !string.IsNullOrEmpty(currentRow[0]) && !string.IsNullOrEmpty(currentRow[4]))
                    {
                        // A header row is recognised by its first cell; its two spellings choose
                        // the column names and, through flag, the date format (99 for the
                        // transtypecd layout, 100 otherwise).
                        if (new[] { "Investment Name", "transtypecd" }.Contains(currentRow[0]))
                        {
                            myHeads["Action"] = Array.IndexOf(currentRow, currentRow[0] == "transtypecd" ? "transtypecd" : "Transaction Type");
                            myHeads["Units"] = Array.IndexOf(currentRow, "Shares");
                            myHeads["Ticker"] = Array.IndexOf(currentRow, currentRow[0] == "transtypecd" ? "fundid" : "Fund Id");
                            myHeads["Price"] = Array.IndexOf(currentRow, "Price");
                            myHeads["Memo"] = Array.IndexOf(currentRow, currentRow[0] == "transtypecd" ? "fundnam" : "Fund Name");
                            myHeads["Total"] = Array.IndexOf(currentRow, "Dollars");
                            myHeads["CUSIP"] = Array.IndexOf(currentRow, currentRow[0] == "transtypecd" ? "cusipnum" : "Cusip");
                            myHeads["Date"] = Array.IndexOf(currentRow, "Trade Date");
                            myHeads["flag"] = currentRow[0] == "transtypecd" ? 99 : 100;
                        }
                        try
                        {
                            // M/d/yyyy HH:mm:ss applies to the transtypecd layout and dd-MMM-yyyy
                            // to the other; any mismatch, including the header row's own label
                            // text, throws into the catch and adds its message to the log.
                            DateTime txD = DateTime.ParseExact(currentRow[myHeads["Date"]].Trim(), myHeads["flag"] == 99 ? "M/d/yyyy HH:mm:ss" : "dd-MMM-yyyy", null);

                            if (Information.IsDate(txD))
                            {
                                dRow = resTable.NewRow();
                                dRow["tDate"] = txD.ToShortDateString();
                                dRow["sDate"] = txD.ToShortDateString();
                                // Per-date counter that makes FITIDs unique. It is keyed by the
                                // day alone, as the FITID is, without any time part.
                                if (_dates.ContainsKey(txD.Date))
                                {
                                    _dates[txD.Date] += 1;
                                }
                                else
                                {
                                    _dates.Add(txD.Date, 1);
                                }
                                // The day's counter is padded to three digits, so the second line
                                // of a day ends in 002; from the thousandth line on it grows to
                                // four digits.
                                dRow["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(dRow["tDate"].ToString()), "yyyyMMdd") + _dates[txD.Date].ToString("000");

                                foreach (KeyValuePair<string, int> item in myHeads)
                                {
                                    // Copies Action, Units, Ticker, Price, Memo and Total into
                                    // same-named columns, so resTable must have them; Total gets
                                    // two decimals, e.g. 1234.5 gives 1234.50 plus any grouping
                                    // the regional settings add.
                                    if (!new[] { "CUSIP", "Date", "flag" }.Contains(item.Key)) dRow[item.Key] = item.Key.Equals("Total") ? Strings.FormatNumber(currentRow[item.Value], 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) : currentRow[item.Value];
                                }
                                // OAction keeps the file's action code before a transfer is
                                // rewritten below.
                                dRow["OAction"] = dRow["Action"];
                                if (new[] { "Tr" }.Contains(Conversions.ToString(dRow["Action"])))
                                {
                                    // A positive Units count marks a transfer in; zero or negative
                                    // gives OUT and TrOut.
                                    dRow["FundAcc"] = Conversions.ToDecimal(dRow["Units"]) > 0 ? "IN" : "OUT";
                                    dRow["Action"] = Conversions.ToDecimal(dRow["Units"]) > 0 ? "TrIn" : "TrOut";
                                }

                                // Every line that gets this far yields a StockID, even one whose
                                // empty Total keeps it out of resTable.
                                stockList.Add(new StockID { xTicker = currentRow[myHeads["Ticker"]], xName = currentRow[myHeads["Memo"]], xCUSIP = currentRow[myHeads["CUSIP"]], xPriceDate = txD, xPrice = Conversions.ToDecimal(dRow["Price"]) });
                                if (!string.IsNullOrEmpty(dRow["Total"].ToString())) resTable.Rows.Add(dRow); else dRow.Delete();
                            }
                            else
                            {
                                ln.Append("Date Parse fail:\r\n" + string.Join(", ", currentRow) + "\r\n\r\n");
                            }
                        }
                        catch (Exception ex)
                        {
                            ln.Append(ex.Message + "\r\n\r\n");
                        }
                    }
                }
                // Errors are shown together only after the whole file is read.
                if (ln.Length > 0) tBox.AppendText(ln.ToString());
                if (stockList.Count > 0)
                {
                    UpdateStockTable(stockTable, stockList, tBox);
                }
                // Counts every row in resTable, so rows present before this call also suppress the
                // warning.
                if (resTable.Rows.Count == 0)
                {
                    MessageBox.Show("No transactions found.\r\nMake sure you have selected a Daily Access CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                ln.Length = 0;
            }
            return false;
        }

        /// <summary> updates stock datatable. </summary>
        public void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
        {
            foreach (StockID stock in stockList)
            {
                try
                {
                    // Takes the first row whose Ticker equals the string; a DBNull Ticker never
                    // matches.
                    DataRow dRow = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(stock.xTicker)).FirstOrDefault();

                    if (dRow == null)
                    {
                        DataRow stRow = stockTable.NewRow();
                        // stockTable's first five columns must take ticker, name, CUSIP, price and
                        // price date in this order.
                        stRow.ItemArray = new object[] { stock.xTicker, stock.xName, stock.xCUSIP, stock.xPrice, stock.xPriceDate };
                        stockTable.Rows.Add(stRow);
                    }
                    else
                    {
                        dRow.BeginEdit();
                        // Price is replaced only when it is null or the new date is strictly later
                        // than the stored PriceDate. This must run before the PriceDate line,
                        // which would otherwise already hold the new date and block the update.
                        // Equal dates keep the existing price, so among duplicates for one ticker
                        // the first price read for the latest date wins.
                        dRow["Price"] = Information.IsDBNull(dRow["Price"]) ? (object)stock.xPrice : (stock.xPriceDate.ToOADate() > Conversions.ToDate(dRow["PriceDate"]).ToOADate() ? (object)stock.xPrice : dRow["Price"]);
                        dRow["PriceDate"] = Information.IsDBNull(dRow["PriceDate"]) ? (object)stock.xPriceDate : (stock.xPriceDate.ToOADate() > Conversions.ToDate(dRow["PriceDate"]).ToOADate() ? (object)stock.xPriceDate : dRow["PriceDate"]);
                        dRow.EndEdit();
                    }
                }
                catch (Exception exc)
                {
                    // A failing stock is logged with its name, ticker and CUSIP, and the loop
                    // continues with the next one.
                    xBox.AppendText("updStock: " + exc.Message + "\r\n" + string.Join(", ", new string[] { stock.xName, stock.xTicker, stock.xCUSIP }) + "\r\n\r\n");
                }
            }
        }
    }
}
