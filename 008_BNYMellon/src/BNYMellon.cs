/*
 * Reads a comma-separated transaction export and turns each line with a valid date into a row of
 * the caller's transaction table. It then registers the tickers it derived in a separate stock
 * table. Gettrans drives the parse. GetTicker builds a ticker from the initials of a holding's
 * description. UpdateStockTable adds or updates stock rows, giving new ones numbered placeholder
 * CUSIPs. Per-line failures are collected and shown either in the caller's text box or in a
 * warning box.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;


namespace BNYMellon
{
    public class BNYMellon : IDynamic
    {
        public BNYMellon()
        {
        }

        /// <summary>
        /// A stock entry collected while parsing. Only Ticker and Name are filled during import, so
        /// CUSIP, Price and PriceDate keep their defaults.
        /// </summary>
        public struct StockID : IEquatable<StockID>
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
            public string xCUSIP;

            public bool Equals(StockID other)
            {
                // Tickers and names must match, and the other entry's price date must be strictly
                // earlier than this one's. CUSIPs are compared only when both are set.
                return (Information.IsNothing(other.xCUSIP) || Information.IsNothing(this.xCUSIP)) ? (other.xPriceDate.ToOADate() < this.xPriceDate.ToOADate()) && this.xTicker.Equals(other.xTicker) && this.xName.Equals(other.xName) : (other.xPriceDate.ToOADate() < this.xPriceDate.ToOADate()) && this.xTicker.Equals(other.xTicker) && this.xCUSIP.Equals(other.xCUSIP) && this.xName.Equals(other.xName);
            }
        }

        public ToolStripButton GetButton(string btName)
        {
            // The button draws only the unscaled image, at a fixed 140x40 size.
            return new ToolStripButton() { AutoSize = false, Size = new Size(140, 40), Name = "BNYMellon", Text = btName, ToolTipText = string.Empty, AutoToolTip = false, DisplayStyle = ToolStripItemDisplayStyle.Image, Image = Properties.Resources.BNYMellon, ImageScaling = ToolStripItemImageScaling.None, Tag = "BNY Mellon" };
        }

        /// <summary>
        /// Fills retTable from the file at fpath and reports problems into tBox, which is cleared
        /// first. Returns false on every path.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            List<StockID> stockList = new List<StockID>();
            var errInfo = new System.Text.StringBuilder();
            DateTime dvalue = DateTime.MinValue;

            // Rows never set Currency themselves, so every imported row takes this default.
            retTable.Columns["Currency"].DefaultValue = "GBP";
            // The en-GB culture makes dates parse day-first and sets the decimal and currency
            // conventions used below.
            var UKculture = new System.Globalization.CultureInfo("en-GB");

            using (var MyReader = new TextFieldParser(fpath))
            {
                MyReader.TextFieldType = FieldType.Delimited;
                MyReader.Delimiters = new string[] { "," };
                // Quoted fields may contain commas without being split.
                MyReader.HasFieldsEnclosedInQuotes = true;
                while (!MyReader.EndOfData)
                {
                    var fields = MyReader.ReadFields();
                    // Only lines whose second field is a date count as transactions, so header and
                    // summary lines are skipped. For example, "5/3/2021" parses as 5 March 2021.
                    if (fields.Length > 1 && DateTime.TryParseExact(fields[1].Trim(), new string[] { "dd/M/yyyy", "d/M/yyyy"}, UKculture, System.Globalization.DateTimeStyles.None, out dvalue))
                    {
                        try
                        {
                            var row = retTable.NewRow();
                            // Trade and settlement dates get the same value, formatted as a short
                            // date in the current culture.
                            row["tDate"] = dvalue.ToShortDateString();
                            row["sDate"] = dvalue.ToShortDateString();
                            // "Distribution" becomes "Dividend" and "Regular Investment" becomes
                            // "Buy". Any other action text is kept as it is.
                            row["Action"] = fields[4].Trim().Equals("Distribution") ? "Dividend" : fields[4].Trim().Equals("Regular Investment") ? "Buy" : fields[4].Trim();
                            row["OAction"] = row["Action"];
                            row["FITID"] = fields[3].Trim();
                            row["Memo"] = string.Format("{0} {1}", fields[4].Trim(), fields[5].Trim()).Trim();
                            if (!string.IsNullOrEmpty(fields[5]))
                            {
                                row["Ticker"] = GetTicker(fields[5].Trim());
                            }
                            // Units and Fees allow only a decimal point, so a sign or a thousands
                            // separator throws into the catch. Price and Total use Currency style,
                            // which accepts values like "£1,234.50".
                            row["Units"] = decimal.Parse(fields[8].Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, UKculture);
                            row["Fees"] = decimal.Parse(fields[10].Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, UKculture);
                            row["Price"] = decimal.Parse(fields[7].Trim(), System.Globalization.NumberStyles.Currency, UKculture);
                            row["Total"] = decimal.Parse(fields[11].Trim(), System.Globalization.NumberStyles.Currency, UKculture);
                            // Any exception before this line, including a field index past the
                            // end, leaves the row out of the table.
                            retTable.Rows.Add(row);
                            // Each ticker is added once, using a case-sensitive binary comparison.
                            // The ticker doubles as the stock's name.
                            if (!Information.IsDBNull(row["Ticker"]) && !stockList.Where(x => Operators.CompareString(x.xTicker, Conversions.ToString(row["Ticker"]), false) == 0).Any())
                            {
                                stockList.Add(new StockID() { xTicker = Conversions.ToString(row["Ticker"]), xName = Conversions.ToString(row["Ticker"]) });
                            }
                        }
                        catch (Exception ex)
                        {
                            // Records the message plus the raw fields, then continues with the
                            // next line.
                            errInfo.Append(ex.Message + "\r\n" + string.Join(", ", fields) + "\r\n\r\n");
                        }
                    }
                }
                // The stock table is updated once, after all lines are read.
                if (stockList.Count > 0)
                {
                    UpdateStockTable(stockTable, stockList.Distinct().ToList(), tBox);
                }
            }
            // With no rows imported, errors go into the warning box. Otherwise they are appended
            // to the text box.
            if (retTable.Rows.Count == 0)
                MessageBox.Show(string.Format("No transactions found.{0}Make sure you have selected a BNY Mellon CSV file.{1}", Constants.vbCrLf, ((errInfo.Length > 0) ? string.Format("{0}Errors encountered:{1}{2}", Constants.vbCrLf, Constants.vbCrLf + Constants.vbCrLf, errInfo) : "")), "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            else if (errInfo.Length > 0)
                tBox.AppendText(errInfo.ToString());
            return false;
        }

        /// <summary>
        /// Joins the first character of each word that starts with a letter or digit. For example,
        /// "Global Equity Fund" gives "GEF".
        /// </summary>
        private string GetTicker(string description)
        {
            var words = description.Split(' ');

            return string.Join(string.Empty, words.Where(x => char.IsLetter(Conversions.ToChar(x)) || char.IsNumber(Conversions.ToChar(x))).Select(x => x[0]));
        }

        /// <summary>
        /// Adds or updates one stock row per entry. A failure for one entry is written to xBox and
        /// the loop moves on.
        /// </summary>
        private void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
        {
            foreach (StockID xStock in stockList)
            {
                try
                {
                    var xID = 0;

                    // Matches an existing row by an exact Ticker value.
                    var drTest = stockTable.Rows.Cast<DataRow>().Where(x => x["Ticker"].Equals(xStock.xTicker)).FirstOrDefault();
                    // The next placeholder number is the highest existing suffix plus one, or 1
                    // when there is none. For example, iCreateOFX0007 leads to 8. It is recomputed
                    // for each entry, so rows added earlier in this loop count.
                    try
                    {
                        // looking for the ID portion of the iCreateOFX#### CUSIP
                        xID = checked(stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).DefaultIfEmpty(0).Max() + 1);
                    }
                    catch (Exception)
                    {
                        // A suffix that is not an integer, or an overflow, resets the number to 1.
                        xID = 1;
                    }
                    // checking to see whether the stock exists
                    if (drTest is null)
                    {
                        var drStock = stockTable.NewRow();
                        // The array is positional, so the stock table's columns must be ordered
                        // Ticker, Name, CUSIP, Price, PriceDate. Padding turns 8 into
                        // iCreateOFX0008.
                        drStock.ItemArray = new object[] { xStock.xTicker, xStock.xName, Information.IsNothing(xStock.xCUSIP) ? "iCreateOFX" + xID.ToString("0000") : xStock.xCUSIP, xStock.xPrice, xStock.xPriceDate };
                        stockTable.Rows.Add(drStock);
                    }
                    else
                    {
                        drTest.BeginEdit();
                        // A null name or CUSIP keeps the stored value. Price and PriceDate are
                        // always overwritten.
                        drTest["Name"] = Information.IsNothing(xStock.xName) ? drTest["Name"] : xStock.xName;
                        drTest["CUSIP"] = Information.IsNothing(xStock.xCUSIP) ? drTest["CUSIP"] : xStock.xCUSIP;
                        drTest["Price"] = xStock.xPrice;
                        drTest["PriceDate"] = xStock.xPriceDate;
                        drTest.EndEdit();
                    }
                }
                catch (Exception ex)
                {
                    xBox.AppendText("updStock: " + ex.Message + "\r\n" + string.Join(", ", new string[] { xStock.xName, xStock.xTicker, xStock.xCUSIP }) + "\r\n\r\n");
                }
            }
        }

    }
}
