/*
 * Reads a comma-delimited bank CSV export into retTable, one row for each line that has at least
 * seven fields, a M/d/yyyy first field and a nonzero currency total. A line that throws while its
 * row is built is dropped, and its message and fields are gathered for tBox. The first row seen
 * for each ticker also yields a StockID. After the whole file is read, UpdateStockTable merges
 * those StockIDs into stockTable. GetButton builds the toolbar button that stands for this reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;

namespace USBank
{
    public class USBank : IDynamic
    {
        public ToolStripButton GetButton(string btName)
        {
            // The button shows only its image at a fixed 140 by 40 size, with the tooltip turned
            // off.
            return new ToolStripButton { AutoSize = false, Size = new Size(140, 40), Name = "USBank", Text = btName, ToolTipText = string.Empty, AutoToolTip = false, DisplayStyle = ToolStripItemDisplayStyle.Image, Image = global::USBank.My.Resources.Resources.usbank, ImageScaling = ToolStripItemImageScaling.None, Tag = "U.S Bank" };
        }

        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            // Clearing first leaves only this file's errors in the box.
            tBox.Clear();
            using (TextFieldParser csv = new TextFieldParser(fpath))
            {
                csv.TextFieldType = FieldType.Delimited;
                csv.Delimiters = new string[] { "," };
                // Quoted fields keep their inner commas, so a total written as "$1,005.00" stays
                // one field.
                csv.HasFieldsEnclosedInQuotes = true;
                List<StockID> stockList = new List<StockID>();
                DateTime tradeDate;
                DateTime settleDate;
                DataRow xRow = null;
                decimal xAmount;     // Amount of transaction
                List<string> tickerList = new List<string>();
                // Column positions in each CSV line: the trade date is column 0, and an optional
                // settlement date is column 7.
                Dictionary<string, int> fieldDict = new Dictionary<string, int>
                {
                    { "Total", 6 },
                    { "Price", 5 },
                    { "Action", 1 },
                    { "Units", 4 },
                    { "Memo", 2 },
                    { "Ticker", 3 }
                };
                // Counts rows per trade date to make FITIDs unique. The third row on a day gets
                // that day's yyyyMMdd followed by 003. The count rises before the row is built, so
                // a row that fails still uses up its number.
                Dictionary<DateTime, int> seq = new Dictionary<DateTime, int>();
                StringBuilder sb = new StringBuilder();
                while (!csv.EndOfData)
                {
                    string[] fields = csv.ReadFields();
                    // Header lines, short lines and zero-total lines are skipped silently. The
                    // en-US currency style accepts a dollar sign, thousands separators and
                    // parentheses, so "($25.00)" reads as -25.
                    if (fields.Count() >= 7 && DateTime.TryParseExact(fields[0].Trim(), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out tradeDate) && decimal.TryParse(fields[fieldDict["Total"]], NumberStyles.Currency, new CultureInfo("en-US"), out xAmount) && xAmount != 0)
                    {
                        try
                        {
                            if (seq.ContainsKey(tradeDate))
                            {
                                seq[tradeDate] += 1;
                            }
                            else
                            {
                                seq.Add(tradeDate, 1);
                            }
                            xRow = retTable.NewRow();
                            // Dates are stored as short-date text in the current culture, not as
                            // DateTime values.
                            xRow["tDate"] = tradeDate.ToShortDateString();
                            // A row with exactly seven fields has no settlement date and takes
                            // the trade date.
                            xRow["sDate"] = (fields.Length > 7 && DateTime.TryParseExact(fields[7].Trim(), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out settleDate) ? settleDate : tradeDate).ToShortDateString();
                            xRow["FITID"] = "FITID" + tradeDate.ToString("yyyyMMdd") + seq[tradeDate].ToString("D3");
                            xRow["Total"] = xAmount;
                            // A blank ticker marks a cash row, which needs no security price.
                            if (string.IsNullOrEmpty(fields[fieldDict["Ticker"]].Trim()))
                            {
                                xRow["Price"] = 1;
                                xRow["Units"] = xRow["Total"];
                            }
                            else
                            {
                                // A Price or Units value that does not parse throws here, and the
                                // catch below reports and drops the whole row.
                                xRow["Price"] = decimal.Parse(fields[fieldDict["Price"]], NumberStyles.Currency, new CultureInfo("en-US"));
                                xRow["Units"] = decimal.Parse(fields[fieldDict["Units"]], NumberStyles.Any, new CultureInfo("en-US"));
                                xRow["Ticker"] = fields[fieldDict["Ticker"]];
                            }
                            // Fees are the total minus price times units, without sign: a total of
                            // 1005 (a buy) or 995 (a sell) with a price of 10 and 100 units gives
                            // fees of 5. A cash row's price of 1 and units of the total give no
                            // fees; when the product is zero, Fees is left unset.
                            decimal resultAmount = Convert.ToDecimal(xRow["Price"]) * Convert.ToDecimal(xRow["Units"]);
                            if (decimal.Compare(resultAmount, 0) != 0)
                            {
                                // resultAmount contains non-zero value
                                // this rule will apply to transactions with ticker, such as purchase, sale etc
                                xRow["Fees"] = Math.Abs(xAmount - resultAmount);
                            }
                            xRow["Memo"] = fields[fieldDict["Memo"]].Trim();
                            xRow["OAction"] = fields[fieldDict["Action"]];
                            // OAction keeps the bank's own action text, while Action holds the
                            // mapped action.
                            switch (fields[fieldDict["Action"]])
                            {
                                case "NETWORKING DIVIDEND":
                                    // The units field decides the action. Zero units count as a
                                    // cash withdrawal, and any other count counts as a reinvested
                                    // dividend.
                                    xRow["Action"] = decimal.Compare(decimal.Parse(fields[fieldDict["Units"]], NumberStyles.Currency, new CultureInfo("en-US")), 0) == 0 ? "Cash Withdrawal" : "Reinvest";
                                    if (xRow["Action"].ToString().Equals("Reinvest"))
                                    {
                                        // processing with transaction Type 'ReinvDiv'
                                        xRow["Option"] = "DIV";
                                        // The price is recomputed as the absolute total divided by
                                        // units and stored as N2 text. A total of 50 over 2.5
                                        // units gives "20.00". Fees were already computed from the
                                        // parsed price and are not redone.
                                        xRow["Price"] = Math.Abs(Convert.ToDecimal(xRow["Total"]) / Convert.ToDecimal(xRow["Units"])).ToString("N2");
                                    }
                                    break;
                                case "CASH DIVIDEND":
                                    xRow["Action"] = "Cash Deposit";
                                    break;
                                default:
                                    // Any other action is passed through unchanged. If its text
                                    // contains DIVIDEND, it is also tagged with the DIV option.
                                    if (fields[fieldDict["Action"]].Contains("DIVIDEND"))
                                    {
                                        xRow["Option"] = "DIV";
                                    }
                                    xRow["Action"] = fields[fieldDict["Action"]];
                                    // A ticker row with a zero price gets its price from the total
                                    // and units. If units are also zero, the division throws and
                                    // the row is dropped.
                                    if (!string.IsNullOrEmpty(fields[fieldDict["Ticker"]].Trim()) && Convert.ToDecimal(xRow["Price"]) == 0)
                                    {
                                        xRow["Price"] = Math.Abs(Convert.ToDecimal(xRow["Total"]) / Convert.ToDecimal(xRow["Units"])).ToString("N2");
                                    }
                                    break;
                            }
                            retTable.Rows.Add(xRow);
                        }
                        catch (Exception ex)
                        {
                            // Each failure is logged as its message, then the line's fields joined
                            // by commas, then a blank line.
                            sb.Append(ex.Message + "\r\n" + string.Join(", ", fields) + "\r\n\r\n");
                        }
                        //----------------------------
                        // Retrieve Security prices
                        //-----------------------------
                        decimal xunitprice;
                        // Parsed separately from the row, an unreadable price gives 0 here. This
                        // step runs even when the row above failed, so a dropped row can still
                        // supply a stock.
                        decimal.TryParse(fields[fieldDict["Price"]], NumberStyles.Currency, new CultureInfo("en-US"), out xunitprice);
                        // Only the first line for each ticker makes a StockID. Its price and price
                        // date therefore come from that line and its trade date.
                        if (!string.IsNullOrEmpty(fields[fieldDict["Ticker"]].Trim()) && !tickerList.Contains(fields[fieldDict["Ticker"]]))
                        {
                            tickerList.Add(fields[fieldDict["Ticker"]]);
                            try
                            {
                                StockID xStock = new StockID
                                {
                                    xCUSIP = null,
                                    xName = fields[fieldDict["Memo"]],
                                    xTicker = fields[fieldDict["Ticker"]],
                                    xPriceDate = tradeDate,
                                    xPrice = xunitprice
                                };
                                stockList.Add(xStock);
                            }
                            catch (Exception ex)
                            {
                                sb.Append(ex.Message + "\r\n" + string.Join(", ", fields) + "\r\n\r\n");
                            }
                        }
                    }
                }
                // Stocks are merged once, after the whole file is read.
                if (stockList.Count > 0)
                {
                    this.UpdateStockTable(stockTable, stockList);
                }
                if (sb.Length > 0)
                {
                    tBox.AppendText(sb.ToString());
                }
            }
            // This counts every row in retTable, including any that were already there before the
            // call.
            if (retTable.Rows.Count == 0)
            {
                MessageBox.Show("No transactions found.\r\nMake sure you have selected a U.S Bank CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            return false;
        }

        /// <summary>
        /// Merges the collected stocks into stockTable by ticker. It adds missing tickers and moves
        /// existing ones forward to newer prices. A failure on one stock shows a message box, and
        /// the loop goes on to the next stock.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
        {
            foreach (StockID stock in stockList)
            {
                try
                {
                    DataRow stockSearch = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(stock.xTicker)).FirstOrDefault();
                    if (stockSearch == null)
                    {
                        int iMax = 0;
                        try
                        {
                            // The next generated CUSIP is one more than the highest numeric suffix
                            // after "iCreateOFX". An existing iCreateOFX0007 leads to
                            // iCreateOFX0008. With no such rows, Max throws on the empty sequence,
                            // and a suffix that is not a number throws too, so both cases fall
                            // back to 1.
                            iMax = stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Convert.ToInt32(x["CUSIP"].ToString().Replace("iCreateOFX", ""))).Max() + 1;
                        }
                        catch (Exception)
                        {
                            iMax = 1;
                        }
                        DataRow xNewrow = stockTable.NewRow();
                        // The values are listed in column order: Ticker, Name, CUSIP, Price,
                        // PriceDate.
                        xNewrow.ItemArray = new object[] { stock.xTicker, stock.xName, "iCreateOFX" + iMax.ToString("0000"), Microsoft.VisualBasic.Information.IsNothing(stock.xPriceDate) ? 0m : stock.xPrice, stock.xPriceDate };
                        stockTable.Rows.Add(xNewrow);
                    }
                    else
                    {
                        // update stock table from transaction file
                        DataRow row = stockSearch;
                        // An existing ticker takes the file's price and date only when its stored
                        // value is DBNull or the file's date is later. Price is written before
                        // PriceDate because the price test reads the old PriceDate. Reversing them
                        // would compare against the new date, and the price would never change.
                        row.BeginEdit();
                        // update price
                        row["Price"] = Convert.IsDBNull(row["Price"]) ? stock.xPrice : (stock.xPriceDate.ToOADate() > Convert.ToDateTime(row["PriceDate"]).ToOADate() ? stock.xPrice : row["Price"]);
                        // update price date
                        row["PriceDate"] = Convert.IsDBNull(row["PriceDate"]) ? stock.xPriceDate : (stock.xPriceDate.ToOADate() > Convert.ToDateTime(row["PriceDate"]).ToOADate() ? stock.xPriceDate : row["PriceDate"]);
                        row.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        /// <summary>
        /// Holds one ticker's name, price and price date as first seen in the file. xCUSIP is set
        /// to null, and stockTable gets a generated CUSIP instead.
        /// </summary>
        public struct StockID
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP;
        }
    }
}
