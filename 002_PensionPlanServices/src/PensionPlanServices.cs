/*
 * Imports a delimited transaction export into the caller's transaction table and keeps a security
 * table in step with the tickers found, behind an `IDynamic` entry point that a toolbar host can
 * call. The host takes a toolbar button from `GetButton`, then passes a file path, two tables and
 * a log text box to `Gettrans`. `Gettrans` reads each line and appends a row per dated, non-zero
 * transaction with a per-date FITID. It collects ticker prices as it goes and hands them to
 * `UpdateStockTable` once the file is done. Problems are written to the text box rather than
 * thrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using PensionPlanServices.My.Resources;


namespace PensionPlanServices
{
    /// <summary>
    /// Has no fields, so each call works only on the tables and text box passed in.
    /// </summary>
    public class PensionPlanServices : IDynamic
    {
        public PensionPlanServices()
        {
        }

        /// <summary>
        /// Builds an image-only 140x40 button; btName goes into Text, but with DisplayStyle set to
        /// Image that text is not drawn and the tooltip is off.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton()
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "PensionPlanServices",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image =Resources.Inv_PPS_Inc,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Pension Plan Services"
            };
        }

        /// <summary>
        /// Parses the CSV at fpath into retTable rows, which need the columns tDate, sDate, Action,
        /// OAction, Units, Ticker, Memo, Price, Total and FITID; the text box is cleared first and
        /// then gets the line-level messages.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            // Instantiate an instance of the TextFieldParser Class,  passing in the file
            // to the constructor
            TextFieldParser TFParser = new TextFieldParser(fpath)
            {
                TextFieldType = FieldType.Delimited,
                Delimiters = new string[] { "," },
                HasFieldsEnclosedInQuotes = true
            };
            

            var stockList = new List<StockID>();
            var dt = DateTime.MinValue;
            DataRow newRow = null;
            var errorStr = new StringBuilder();
            // Counts rows per trade date so that FITIDs stay unique within one import.
            var doubleDates = new Dictionary<DateTime, int>();
            // Accepts a date in either culture's short pattern, such as M/d/yyyy under en-US; with
            // a null provider the parse uses the current culture.
            string[] dateFormats = { CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern,
                CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            };


            // Maps each retTable column to a zero-based CSV column: Action and Memo both come from
            // column 4, and Ticker and Name both come from column 5. Name is never written to the
            // row; it is only used for the stock list.
            var fieldMap = new Dictionary<string, int>
            {
                { "Action", 4 },
                { "Units", 7 },
                { "Ticker", 5 },
                { "Name", 5 },
                { "Memo", 4 },
                { "Price", 8 },
                { "Total", 6 }
            };

            while (!TFParser.EndOfData)
            {
                string[] fields = TFParser.ReadFields();
                try
                {
                    // Lines with fewer than 9 fields or an empty first field are dropped silently,
                    // so every index in fieldMap (at most 8) is in range below.
                    if (fields.Count() < 9 || string.IsNullOrEmpty(fields[0]))
                        continue;
                    // Column 3 is the trade date, and a line whose date fails to parse is reported
                    // in errorStr instead of being imported.
                    if (DateTime.TryParseExact(fields[3].Trim(), dateFormats, null, DateTimeStyles.None, out dt))
                    {
                        newRow = retTable.NewRow();
                        newRow["tDate"] = dt;
                        // Column 9, when present and parseable, is the settlement date; otherwise
                        // the settlement date equals the trade date.
                        if (fields.Count() > 9 && DateTime.TryParseExact(fields[9].Trim(), dateFormats, null, DateTimeStyles.None, out
                            dt))
                        {
                            newRow["sDate"] = dt;
                        } else
                        {
                            newRow["sDate"] = newRow["tDate"];
                        }

                        foreach (var kvp in fieldMap )
                        {
                            // An empty cell leaves that column unset (DBNull) instead of writing
                            // an empty string.
                            if (string.IsNullOrEmpty(fields[kvp.Value])) continue;
                            if (kvp.Key.Equals("Name")) continue;
                            try
                            {
                                // Total is stored as a two-decimal string of its absolute value,
                                // for example "-1234.5" becomes "1,234.50" in an en-US culture.
                                newRow[kvp.Key] = kvp.Key.Equals("Total") ? 
                                        Strings.FormatNumber(Math.Abs(Conversions.ToDecimal(fields[kvp.Value].Trim())),2)
                                        : fields[kvp.Value].Trim();
                            }
                            catch (Exception ex)
                            {
                                // A bad value only skips that one column, so the row can still be
                                // added with that column left empty.
                                tBox.AppendText("Line:" + Conversions.ToString(TFParser.LineNumber) + ", Key: " + kvp.Key + ", value: " + fields[kvp.Value] + "\r\n" );
                            }
                        }
                        // OAction keeps the file's own action text before the contribution types
                        // below are renamed to "Buy Stock".
                        newRow["OAction"] = newRow["Action"];
                        if (new[]
                            {
                                "Employer Matching contribution", "Salary Deferral Contribution",
                                "Employer Matching contribution"
                            }.Contains(Conversions.ToString(newRow["Action"]))
                           )
                            newRow["Action"] = "Buy Stock";

                        // The counter is keyed on the trade date. The three-digit suffix numbers
                        // the rows sharing that date; for example, the third one dated 2024-01-15
                        // becomes FITID20240115003.
                        dt = Conversions.ToDate(newRow["tDate"]);
                        // The counter is incremented before the zero-total check, so a dropped row
                        // still uses up a suffix number.
                        if (doubleDates.ContainsKey(dt)) ++doubleDates[dt];
                        else doubleDates.Add(dt, 1);

                        newRow["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(newRow["tDate"].ToString()), "yyyyMMdd") + doubleDates[dt].ToString("000");

                        // Price falls back to 0 when the price cell is empty, because the null is
                        // converted to decimal zero. A stock is recorded once for each qualifying
                        // line, so a ticker can appear many times in the list.
                        if (!string.IsNullOrEmpty(fields[fieldMap["Ticker"]]) && Conversions.ToDecimal(newRow["Total"]) != 0)
                            stockList.Add(new StockID()
                            {
                                xTicker = fields[fieldMap["Ticker"]],
                                xName = fields[fieldMap["Name"]],
                                xPriceDate = Conversions.ToDate(newRow["tDate"]),
                                xPrice = Conversions.ToDecimal(string.IsNullOrEmpty(fields[fieldMap["Price"]]) ? null : newRow["Price"])
                            });
                        // An empty or zero Total means the row is not added to retTable.
                        if (string.IsNullOrEmpty(newRow["Total"].ToString()) || Conversions.ToDecimal(newRow["Total"])
                            == 0)
                        {
                            newRow.Delete();
                            continue;
                        }
                        // no point in importing zero values;
                        try
                        {
                            // Turns the formatted string back into a decimal; the string carries
                            // current-culture group separators, which the culture-aware conversion
                            // reads back.
                            newRow["Total"] = Math.Abs(Conversions.ToDecimal(newRow["Total"]));
                            retTable.Rows.Add(newRow);
                        } catch(Exception ex)
                        {
                            // Errors from adding the row are logged together with all its values,
                            // and the loop moves on.
                            errorStr.Append(ex.Message +"\r\n"+ string.Join(", ", newRow.ItemArray) +"\r\n\r\n");
                        }
                    }
                    else
                        errorStr.Append("Date Parse fail, Line number: " +
                                           Conversions.ToString(TFParser.LineNumber) +
                                           "\r\n" + string.Join(TFParser.Delimiters[0], fields) +
                                           "\r\n\r\n");
                }
                catch (Exception ex)
                {
                    // Errors anywhere else on the line go straight to the text box, so they appear
                    // ahead of the buffered errorStr messages.
                    tBox.AppendText("Line:" + Conversions.ToString(TFParser.LineNumber) + ", Msg: " + ex.Message + "\r\n" + string.Join(", ", fields) +"\r\n");
                }
            }
            if (errorStr.Length > 0) tBox.AppendText(errorStr.ToString());

            // Stock updates run once, after the whole file is read, and in file order.
            if (stockList.Count > 0) UpdateStockTable(stockTable, stockList);
            if (retTable.Rows.Count == 0)
            {
                MessageBox.Show("No transactions found." + "\r\n" +
                                "Make sure you have selected a Pension Plan Services INC CSV file.",
                                "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            
            return false;
        }

        /// <summary>
        /// For each collected price, either adds a new security row or refreshes the price of the
        /// existing row with that ticker.
        /// </summary>
        public void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
        {
            foreach (var stockItem in stockList)
            {
                // Ticker matching is ordinal, so it is case-sensitive.
                var existStock =
                    stockTable.Rows.Cast<DataRow>()
                        .Where(x => string.Compare(x["Ticker"].ToString(), stockItem.xTicker, StringComparison.Ordinal) == 0)
                        .FirstOrDefault();
                if (existStock == null)
                {
                    int cId;
                    try
                    {
                        // Takes the highest numeric suffix among the generated CUSIPs and adds
                        // one. For example, iCreateOFX0007 and iCreateOFX0012 give 13, which
                        // becomes iCreateOFX0013.
                        cId = stockTable.Rows.Cast<DataRow>()
                                .Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX"))
                                .Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null)))
                                .Max() + 1;
                    } catch (Exception ex)
                    {
                        // Reached when no generated CUSIP exists yet (Max on an empty sequence
                        // throws) or when a suffix isn't numeric.
                        cId = 1;
                    }
                    var newStock = stockTable.NewRow();
                    // The positional array assumes the column order Ticker, Name, CUSIP, Price,
                    // PriceDate.
                    newStock.ItemArray = new object[]
                    { stockItem.xTicker, stockItem.xName, "iCreateOFX" + cId.ToString("0000"), stockItem.xPrice, stockItem.xPriceDate };
                    stockTable.Rows.Add(newStock);
                }
                else
                {
                    existStock.BeginEdit();
                    // An empty stored price is always replaced. Otherwise the new price is taken
                    // only if its date is strictly later than PriceDate and it is not zero, so the
                    // zero placeholder never overwrites a real price.
                    existStock["Price"] =  Information.IsDBNull(existStock["Price"]) ? stockItem.xPrice :
                            stockItem.xPriceDate.ToOADate() > Conversions.ToDate(existStock["PriceDate"]).ToOADate() &&
                                        !(stockItem.xPrice.Equals(Conversions.ToDecimal(Strings.FormatNumber(0, 2)))) &&
                                        !Information.IsNothing(stockItem.xPrice) ? stockItem.xPrice : existStock["Price"];
                    // Uses the same test as the price, checked against the PriceDate still stored,
                    // so the date moves forward only together with a non-zero price.
                    existStock["PriceDate"] = Information.IsDBNull(existStock["PriceDate"]) ? stockItem.xPriceDate :
                        stockItem.xPriceDate.ToOADate() > Conversions.ToDate(existStock["PriceDate"]).ToOADate() &&
                                         !(stockItem.xPrice.Equals(Conversions.ToDecimal(Strings.FormatNumber(0, 2)))) &&
                                         !Information.IsNothing(stockItem.xPrice) ? stockItem.xPriceDate : existStock["PriceDate"];
                    existStock.EndEdit();
                }
            }
        }

        /// <summary>
        /// A value type that carries one ticker's name, price and trade date from Gettrans into
        /// UpdateStockTable.
        /// </summary>
        public struct StockID
        {
            public string xTicker;
            public string xName;
            public decimal xPrice;
            public DateTime xPriceDate;
        }
    }

    /// <summary>
    /// The contract the host uses to get a toolbar button and run an import.
    /// </summary>
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
