/*
 * Reads a comma- or tab-delimited transaction export and turns each line whose first field parses
 * as an M/d/yyyy date into a row of the caller's transaction table. Fields are taken from fixed
 * column positions, the three fee columns are summed, action text is mapped to target action
 * names, and each row gets an ID built from its date and a per-date count. Every ticker seen is
 * collected as a StockID and, after all lines are read, merged into the caller's stock table.
 * Parse and row errors are gathered and written to the text box, and a message box warns if the
 * transaction table has no rows.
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

namespace Fidelity_Investments
{
    public class FidelityInvestments : IDynamic
    {
        #region Local Structures & Objects
        /// <summary>
        /// One ticker sighting from a transaction line; the same ticker can appear many times in
        /// the collected list.
        /// </summary>
        public struct StockID
        {
            public string xTicker;
            public string xName;
            /// <summary>
            /// Zero when the line's price column was empty.
            /// </summary>
            public decimal xPrice;
            /// <summary>
            /// The transaction date when a price was present, otherwise DateTime.MinValue, so that
            /// a missing price never counts as newer in the stock merge.
            /// </summary>
            public DateTime xPriceDate;
            public string xCUSIP;
        }
        #endregion

        #region Constructor
        public FidelityInvestments()
        {
        }
        #endregion
        #region Add to Custom Button List
        /// <summary>
        /// DisplayStyle is Image, so btName is set as Text but only the resource image shows on the
        /// 140x40 button.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton()
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "FidelityInvestments",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = Fidelity_Investments.My.Resources.Resources.iFidelity,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Fidelity Investments"
            };
        }
        #endregion

        #region Process CSV Transactions
        /// <summary>
        /// Always returns false; the results reach the caller by rows added to retTable, rows added
        /// or edited in stockTable, and messages in tBox, which is cleared first.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            using (TextFieldParser xParser = new TextFieldParser(fpath)
            {
                TextFieldType = FieldType.Delimited,
                Delimiters = new string[] { ",", "\t" },
                HasFieldsEnclosedInQuotes = true,
            })
            {
                List<StockID> stockList = new List<StockID>();
                DataRow tRow = null;
                // Maps target column names in retTable to field positions in each parsed line;
                // position 4 is never read.
                Dictionary<string, int> TheFields = new Dictionary<string, int>()
                {
                    { "Action", 1 },
                    { "Ticker", 2 },
                    { "Memo", 3 },
                    { "Units", 5 },
                    { "Price", 6 },
                    { "Total", 10 }
                };
                // These positions are not column names; their non-empty values are all added into
                // the single Fees column.
                Dictionary<string, int> feeFields = new Dictionary<string, int>()
                {
                    { "Commission", 7 },
                    { "Fees", 8 },
                    { "Interest", 9 }
                };
                // Counts rows per date so that each row on the same date gets the next sequence
                // number in its FITID.
                Dictionary<DateTime, int> nCount = new Dictionary<DateTime, int>();
                DateTime rDate = DateTime.MinValue;
                var ErrString = new StringBuilder();

                while (!xParser.EndOfData)
                {
                    string[] values = xParser.ReadFields();
                    // Lines with an empty first field, such as blank or header-like lines, are
                    // skipped with no message.
                    if (!string.IsNullOrEmpty(values[0]))
                    {
                        if (DateTime.TryParseExact(values[0].Trim(), "M/d/yyyy", null, DateTimeStyles.None, out rDate))
                        {
                            try
                            {
                                tRow = retTable.NewRow();
                                tRow["tDate"] = rDate.ToShortDateString();
                                tRow["sDate"] = rDate.ToShortDateString();
                                foreach (KeyValuePair<string, int> keyPair in TheFields)
                                {
                                    // A line with fewer fields than a mapped position throws here,
                                    // and the catch below drops the whole row and logs the
                                    // message.
                                    if (!string.IsNullOrEmpty(values[keyPair.Value]))
                                    {
                                        if (keyPair.Key.Equals("Total"))
                                        {
                                            // Total is stored without its sign, so the direction
                                            // of the money comes only from the mapped Action.
                                            tRow[keyPair.Key] = Math.Abs(Conversions.ToDecimal(values[keyPair.Value].Trim()));
                                        }
                                        else
                                        {
                                            tRow[keyPair.Key] = values[keyPair.Value].Trim();
                                        }
                                    }
                                }
                                // Keeps the source action text before the switch below rewrites
                                // Action.
                                tRow["OAction"] = tRow["Action"];
                                foreach (KeyValuePair<string, int> keyPair in feeFields)
                                {
                                    if (!string.IsNullOrEmpty(values[keyPair.Value]))
                                    {
                                        // The first non-empty fee value starts the sum while Fees
                                        // is DBNull; for example commission 1.00 and fees 0.05
                                        // with interest empty give 1.05.
                                        tRow["Fees"] = (Information.IsDBNull(tRow["Fees"])) ? Conversions.ToDecimal(values[keyPair.Value]) : decimal.Add(Conversions.ToDecimal(tRow["Fees"]), Conversions.ToDecimal(values[keyPair.Value]));
                                    }
                                }
                                // The count is raised before the Total check, so a row dropped
                                // later still uses up a sequence number for its date.
                                if (nCount.ContainsKey(rDate))
                                {
                                    nCount[rDate] += 1;
                                }
                                else
                                {
                                    nCount.Add(rDate, 1);
                                }
                                // For example, the third row dated 3/5/2024 gets "ID20240305003".
                                tRow["FITID"] = "ID" + Strings.Format(Conversions.ToDate(tRow["tDate"].ToString()), "yyyyMMdd") + nCount[rDate].ToString("000");
                                // Every line with a ticker adds a sighting, even when the row is
                                // later dropped for having no Total.
                                if (!string.IsNullOrEmpty(values[2]))
                                {
                                    StockID xID = new StockID
                                    {
                                        xCUSIP = null,
                                        xName = values[3],
                                        xTicker = values[2],
                                        xPriceDate = (string.IsNullOrEmpty(values[6])) ? DateTime.MinValue : rDate,
                                        xPrice = (string.IsNullOrEmpty(values[6])) ? 0M : Conversions.ToDecimal(values[6])
                                    };
                                    stockList.Add(xID);
                                }
                                // Matches the exact upper-case source text; unmatched actions keep
                                // their text, except state and federal tax lines, which become
                                // Other Expense.
                                switch (tRow["Action"].ToString())
                                {
                                    case "DIVIDEND RECEIVED":
                                        {
                                            tRow["Action"] = "Investment Income";
                                            tRow["Option"] = "DIV";
                                            break;
                                        }
                                    case "REINVESTMENT":
                                        {
                                            tRow["Action"] = "Re Invest";
                                            break;
                                        }
                                    case "PURCHASE INTO CORE ACCOUNT":
                                        {
                                            tRow["Action"] = "Buy Stock";
                                            break;
                                        }
                                    case "RETURN OF CAPITAL":
                                        {
                                            tRow["Action"] = "Return of Capital";
                                            break;
                                        }
                                    case "ADJ RETURN OF CAPITAL":
                                        {
                                            tRow["Action"] = "Investment Expense";
                                            break;
                                        }
                                    case "SHORT-TERM CAP GAIN":
                                        {
                                            tRow["Action"] = "Investment Income";
                                            tRow["Option"] = "CGSHORT";
                                            break;
                                        }
                                    case "REDEMPTION FROM CORE ACCOUNT":
                                        {
                                            tRow["Action"] = "Cash Deposit";
                                            break;
                                        }
                                    default:
                                        {
                                            if (Conversions.ToString(tRow["Action"]).StartsWith("STATE TAX") || Conversions.ToString(tRow["Action"]).StartsWith("FED TAX"))
                                            {
                                                tRow["Action"] = "Other Expense";
                                            }
                                            break;
                                        }
                                }

                                // A row whose Total column was never set holds DBNull, which gives
                                // an empty string here, so it is not added.
                                if (!string.IsNullOrEmpty(tRow["Total"].ToString()))
                                {
                                    retTable.Rows.Add(tRow);
                                }
                                else
                                {
                                    tRow.Delete();
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrString.Append(ex.Message + "\r\n");
                            }
                        }
                        else
                        {
                            // Logs the parser's line number with the joined fields so that the
                            // failing line can be found in the file.
                            ErrString.Append("Date Parse fail: " + Conversions.ToString(xParser.LineNumber) + "\r\n" + string.Join(", ", values) + "\r\n\r\n");
                        }
                    }
                }
                if (ErrString.Length > 0)
                {
                    tBox.AppendText(ErrString.ToString());
                }
                // The stock merge runs once, after every line has been read, so each ticker's
                // sightings are applied in file order.
                if (stockList.Count > 0)
                {
                    UpdateStockTable(stockTable, stockList, tBox);
                }
                // This counts every row in retTable, including rows that were there before this
                // call.
                if (retTable.Rows.Count == 0)
                {
                    MessageBox.Show("No transactions found.\r\nMake sure you have selected a Fidelity Investments CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            return false;
        }
        #endregion
        #region Unknown Stock lookup
        /// <summary>
        /// For each sighting, adds an unknown ticker with a generated code in the CUSIP column, or
        /// moves a known ticker's price forward when the sighting's date is later. A sighting added
        /// as a new row is found as an existing row by later sightings of the same ticker.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
        {
            foreach (var xStock in stockList)
            {
                try
                {
                    var findRow = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(xStock.xTicker)).FirstOrDefault();
                    if (findRow == null)
                    {
                        int iNum;
                        try
                        {
                            // Takes the highest number after the "iCreateOFX" prefix and adds one;
                            // for example existing codes iCreateOFX0003 and iCreateOFX0007 give 8.
                            // With no such codes Max throws on the empty sequence, as does a
                            // non-numeric suffix, and the catch starts at 1.
                            iNum = stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).Max() + 1;
                        }
                        catch (Exception)
                        {
                            iNum = 1;
                        }
                        DataRow tRow = stockTable.NewRow();
                        // The values are placed by position in the order ticker, name, generated
                        // code, price, date, so the stock table's columns must be in that order.
                        tRow.ItemArray = new object[] { xStock.xTicker, xStock.xName, "iCreateOFX" + iNum.ToString("0000"), (Information.IsNothing(xStock.xPriceDate)) ? 0M : xStock.xPrice, xStock.xPriceDate};
                        stockTable.Rows.Add(tRow);
                    }
                    else
                    {
                        findRow.BeginEdit();
                        // Price must be decided before PriceDate is changed on the next line,
                        // because both compare against the stored date; in the other order the new
                        // date would already be stored and the price would never be replaced.
                        findRow["Price"] = (Information.IsDBNull(findRow["Price"])) ? xStock.xPrice : (xStock.xPriceDate.ToOADate() > Conversions.ToDate(findRow["PriceDate"]).ToOADate()) ? xStock.xPrice : findRow["Price"];
                        // For example, a stored date of 1/10 and a sighting dated 2/3 replace both
                        // values, while a sighting dated 1/2 or a sighting with no price
                        // (MinValue) leaves both alone.
                        findRow["PriceDate"] = (Information.IsDBNull(findRow["PriceDate"])) ? xStock.xPriceDate : (xStock.xPriceDate.ToOADate() > Conversions.ToDate(findRow["PriceDate"]).ToOADate()) ? xStock.xPriceDate : findRow["PriceDate"];
                        findRow.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one sighting is logged and the loop goes on with the next.
                    xBox.AppendText("updStock: " + ex.Message + "\r\n\r\n");
                }
            }
        }
        #endregion
    }
}
