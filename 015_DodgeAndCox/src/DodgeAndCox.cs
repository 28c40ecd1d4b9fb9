/*
 * Reads a comma-delimited transaction export and adds a row to retTable for each line that parses.
 * Along the way it keeps the latest trade price for each ticker, then merges those prices into
 * stockTable once the whole file has been read. GetButton gives the caller a toolbar button, and
 * Gettrans does the import into tables the caller supplies. retTable must already have the columns
 * written below, and stockTable must take Ticker, Name, CUSIP, Price and PriceDate in that order.
 * A line that fails to parse is skipped without notice.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace DodgeAndCox
{
    /// <summary>
    /// Contract implemented by DodgeAndCox: a factory for a toolbar button and an import method
    /// that fills caller-supplied tables.
    /// </summary>
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }

    public class DodgeAndCox : IDynamic
    {
        /// <summary>
        /// Holds one ticker's most recent price from the file. It is a struct, so a changed copy
        /// must be written back into the list.
        /// </summary>
        public struct StockID
        {
            public string xTicker, xName;
            public decimal xPrice;
            public DateTime xPriceDate;
        }

        public DodgeAndCox()
        {
        }

        /// <summary>
        /// btName goes into Text, but DisplayStyle is Image, so only the embedded image is drawn.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton()
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "DodgeAndCox",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = global::DodgeAndCox.My.Resources.Resources.DodgeAndCox,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Dodge And Cox"
            };
        }

        /// <summary>
        /// Returns true once the file has been read, even if no rows were added. It returns false
        /// only when an exception escapes the per-line catch, for example when the file cannot be
        /// opened.
        /// </summary>
        public bool Gettrans(string spath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            try
            {
                // Quoted fields are honoured, so a quoted amount that contains thousands commas
                // stays in one field.
                TextFieldParser parser = new TextFieldParser(spath) { TextFieldType = FieldType.Delimited, Delimiters = new string[] { "," }, HasFieldsEnclosedInQuotes = true };
                string[] fields;
                DataRow dr = null; List<StockID> stockList = new List<StockID>();
                // Counts rows per trade date so that each FITID is unique within a date.
                Dictionary<DateTime, int> dDateFitid = new Dictionary<DateTime, int>();
                while (!parser.EndOfData)
                {
                    fields = parser.ReadFields();
                    // Needs at least eight fields with a trade date in field 0 and a settle date
                    // in field 7. A header line passes this test but then fails the date parse
                    // below and is skipped.
                    if (fields.Count() >= 8 && !string.IsNullOrEmpty(fields[0]) && !string.IsNullOrEmpty(fields[7]))
                    {
                        try
                        {
                            // The pattern "M/d/yyyy" accepts both 3/5/2021 and 03/05/2021.
                            DateTime settleDate = DateTime.ParseExact(fields[7].Trim(), "M/d/yyyy", CultureInfo.InvariantCulture);
                            if (Information.IsDate(settleDate))
                            {
                                dr = retTable.NewRow();
                                dr["tDate"] = DateTime.ParseExact(fields[0].Trim(), "M/d/yyyy", CultureInfo.InvariantCulture);
                                dr["sDate"] = settleDate;
                                dr["Memo"] = fields[2];
                                // Substring(1) drops the first character before parsing, and a "$"
                                // left behind it ("-$1,020.00") goes too. An empty or malformed
                                // amount throws, and the inner catch skips the whole row.
                                dr["Total"] = Strings.FormatNumber(decimal.Parse(fields[3].Trim().Substring(1).TrimStart('$'), NumberStyles.Any, CultureInfo.InvariantCulture), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault);
                                // Drops the first character regardless of what it is, so "$12.34"
                                // parses as 12.34.
                                dr["Price"] = decimal.Parse(fields[4].Trim().Substring(1), NumberStyles.Any, CultureInfo.InvariantCulture);
                                dr["Units"] = decimal.Parse(fields[5].Trim(), NumberStyles.Any, CultureInfo.InvariantCulture);

                                // Rows are counted per trade date. The ID is the trade date as
                                // yyyyMMdd followed by that count in three digits, so a third row
                                // with the same trade date ends in 003.
                                DateTime t = (DateTime)dr["tDate"]; if (dDateFitid.ContainsKey(t)) dDateFitid[t] += 1; else dDateFitid.Add(t, 1);
                                dr["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(dr["tDate"].ToString()), "yyyyMMdd") + dDateFitid[t].ToString("000");

                                // A memo containing a hyphen counts as a buy, and the text after
                                // the last hyphen is the ticker: "Purchase - DODGX" gives "DODGX".
                                if (fields[2].Contains("-"))
                                {
                                    string Tick = fields[2].Split('-').Last().Trim();
                                    dr["Ticker"] = Tick;

                                    if (!stockList.Select(x => x.xTicker).ToList().Contains(Tick))
                                    {
                                        stockList.Add(new StockID
                                        {
                                            xTicker = Tick,
                                            xName = Tick,
                                            xPriceDate = Conversions.ToDate(dr["tDate"]),
                                            xPrice = Conversions.ToDecimal(dr["Price"])
                                        });
                                    }
                                    else
                                    {
                                        StockID q = stockList.Where(x => x.xTicker.Equals(Tick)).FirstOrDefault();
                                        // Keeps the latest trade date's price. A row with an equal
                                        // or earlier date leaves the stored price unchanged.
                                        if (q.xPriceDate.ToOADate() < Conversions.ToDate(dr["tDate"]).ToOADate())
                                        {
                                            int qIndex = stockList.FindIndex(x => x.xTicker.Equals(Tick));
                                            q.xPriceDate = Conversions.ToDate(dr["tDate"]);
                                            q.xPrice = Conversions.ToDecimal(dr["Price"]);
                                            // Writes the changed struct copy back into the list,
                                            // because q is a copy and editing it alone has no
                                            // effect.
                                            stockList[qIndex] = q;
                                        }
                                    }

                                    dr["Action"] = "Buy";
                                }
                                else
                                {
                                    dr["OAction"] = fields[2].Trim();
                                    // A memo starting with "DIV" becomes a reinvestment, and any
                                    // other memo without a hyphen becomes a fee. The ticker is the
                                    // first one met in file order, or null if no buy row has come
                                    // before this line.
                                    dr["Action"] = fields[2].StartsWith("DIV") ? "Re Invest" : "Fee";
                                    dr["Ticker"] = stockList.Count > 0 ? stockList[0].xName : null;
                                }
                                retTable.Rows.Add(dr);
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                // Prices are merged only after every line has been read, so stockTable sees one
                // final price per ticker.
                if (stockList.Count > 0) UpdateStockTable(stockTable, stockList);

                // Shows the warning but still returns true.
                if (retTable.Rows.Count == 0)
                {
                    MessageBox.Show("No transactions found." + "\r\n" + "Make sure you have selected a Dodge & Cox CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                return true;
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Adds a stockTable row for each ticker that is not yet present. For a ticker already
        /// present, it updates the price only when this file has a newer one.
        /// </summary>
        public void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
        {
            foreach (StockID x in stockList)
            {
                DataRow drow = stockTable.Rows.Cast<DataRow>().Where(i => i["Ticker"].Equals(x.xTicker)).FirstOrDefault();

                if (drow == null)
                {
                    int cusipNumber;
                    try
                    {
                        // The next CUSIP is the largest numeric suffix among "iCreateOFX" CUSIPs
                        // plus one: "iCreateOFX0007" gives 8, which becomes "iCreateOFX0008". Max
                        // throws on an empty sequence, and a suffix that is not numeric also
                        // throws. Both fall back to 1.
                        cusipNumber = stockTable.Rows.Cast<DataRow>().Where(i => i["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(i => Conversions.ToInteger(i["CUSIP"].ToString().Replace("iCreateOFX", null))).Max() + 1;
                    }
                    catch (Exception)
                    {
                        cusipNumber = 1;
                    }
                    DataRow dr = stockTable.NewRow();
                    dr.ItemArray = new object[] { x.xTicker, x.xName, "iCreateOFX" + cusipNumber.ToString("0000"), x.xPrice, x.xPriceDate };
                    stockTable.Rows.Add(dr);
                }
                else
                {
                    drow.BeginEdit();
                    // Price is replaced only when the stored value is null or the file's date is
                    // strictly later than the stored PriceDate. It must be assigned before
                    // PriceDate, because this comparison reads the old date.
                    drow["Price"] = Information.IsDBNull(drow["Price"]) ? (object)x.xPrice : (x.xPriceDate.ToOADate() > Conversions.ToDate(drow["PriceDate"]).ToOADate() ? (object)x.xPrice : drow["Price"]);
                    // Uses the same test as the Price line, so the price and its date change
                    // together.
                    drow["PriceDate"] = Information.IsDBNull(drow["PriceDate"]) ? (object)x.xPriceDate : (x.xPriceDate.ToOADate() > Conversions.ToDate(drow["PriceDate"]).ToOADate() ? (object)x.xPriceDate : drow["PriceDate"]);
                    drow.EndEdit();
                }
            }
        }
    }
}
