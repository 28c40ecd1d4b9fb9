/*
 * Reads a comma-delimited CSV of transactions and turns each dated line into a row of retTable,
 * keyed by a generated FITID. Lines with a ticker and a nonzero total also yield a StockID price
 * record, and these are merged into stockTable by UpdateStockTable once the file is read. Parse
 * problems are gathered and written to the text box rather than thrown, and GetButton separately
 * builds the toolbar button from an embedded image. Gettrans returns false whenever it runs to the
 * end.
 */
#nullable enable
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

namespace RetirementStrategies
{
    public class RetirementStrategies
        : IDynamic
    {
        public RetirementStrategies()
        {
        }

        /// <summary>
        /// btName goes only into Text, which does not show, because DisplayStyle is Image. The
        /// picture comes from the "RSI_INC" resource.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            var rm = global::RetirementStrategies.My.Resources.Resources.ResourceManager;
            return new ToolStripButton()
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = nameof(RetirementStrategies),
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = (Image)rm.GetObject("RSI_INC")!,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Retirement Strategies"
            };
        }

        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            // TryParseExact accepts a date matching either the UI culture's or the current
            // culture's short date pattern.
            var dateFormats = new[] {
                    System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern,
                    System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            };

            var parser = new TextFieldParser(fpath)
            {
                TextFieldType = FieldType.Delimited,
                Delimiters = ["," ],
                HasFieldsEnclosedInQuotes = true
            };

            var stockList = new List<StockID>();
            var tDate = DateTime.MinValue;
            DataRow? retRow = null;
            var errText = new StringBuilder();
            // Counts the rows seen per date so that each row on the same day gets its own FITID
            // suffix.
            Dictionary<DateTime, int> fitidsDict = new();
            // Maps retTable column names to zero-based CSV field positions. Field 0 holds the
            // date, and Name is read only for the stock records, never stored in retTable.
            Dictionary<string, int> fieldDict = new()
            {
                {"Action", 5},
                {"Units", 7},
                {"Ticker", 3},
                {"Name", 4},
                {"Memo", 6},
                {"Price", 8},
                {"Total", 9}
            };

            while (!parser.EndOfData)
            {
                var fields = parser.ReadFields();
                try
                {
                    // Short lines and lines with an empty first field are skipped without any
                    // message.
                    if (fields!.Count() < 9 || string.IsNullOrEmpty(fields[0])) continue;
                    // Lines whose date does not parse are logged with their fields and skipped, so
                    // a header line ends up in the error text.
                    if (!DateTime.TryParseExact(fields[0].Trim(), dateFormats, null!, System.Globalization.DateTimeStyles.None, out tDate))
                    {
                        errText.Append("Date Parse fail, Line number: " + Conversions.ToString(parser.LineNumber) + "\r\n" + string.Join(parser.Delimiters[0], fields) + "\r\n\r\n");
                        continue;
                    }
                    retRow = retTable.NewRow();
                    retRow["tDate"] = tDate;
                    retRow["sDate"] = tDate;
                    // Empty fields leave their column unset.
                    foreach (var item in fieldDict)
                    {
                        if (string.IsNullOrEmpty(fields[item.Value]) || item.Key.Equals("Name")) continue;
                        try
                        {
                            // Total drops its first character and stores the absolute value with
                            // two decimals, so "$12.5" becomes "12.50". Price also drops its first
                            // character but is stored as text.
                            retRow[item.Key] = item.Key switch
                            {
                                "Total" => (Strings.FormatNumber(Math.Abs(Conversions.ToDecimal(fields[item.Value].Trim().Substring(1))), 2)),
                                "Price" => fields[item.Value].Trim().Substring(1),
                                _ => fields[item.Value].Trim(),
                            };
                        }
                        catch (Exception ex)
                        {
                            // A failure on one field is logged here, and the rest of the row is
                            // still filled.
                            tBox.AppendText("Line:" + Conversions.ToString(parser.LineNumber) + ", Key: " + item.Key + ", value: " + fields[item.Value] + "\r\n");
                        }
                    }

                    // OAction keeps a copy of the Action text as read.
                    retRow["OAction"] = retRow["Action"];
                    if (fitidsDict.ContainsKey(tDate))
                        fitidsDict[tDate] += 1;
                    else
                        fitidsDict.Add(tDate, 1);

                    // Builds "FITID", then the date as yyyyMMdd, then the three-digit day counter,
                    // so the third row of a day ends in "003". The counter has already advanced
                    // for rows dropped below, so the numbers can have gaps.
                    retRow["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(retRow["tDate"].ToString()), "yyyyMMdd") + fitidsDict[tDate].ToString("000");
                    // An empty price field is passed as null, which VB conversion turns into 0.
                    // UpdateStockTable then ignores that 0 when it updates existing rows.
                    if (!string.IsNullOrEmpty(fields[fieldDict["Ticker"]]) && Conversions.ToDecimal(retRow["Total"]) != 0M)
                    {
                        stockList.Add(new StockID
                        {
                            xTicker = fields[fieldDict["Ticker"]],
                            xName = fields[fieldDict["Name"]],
                            xPriceDate = tDate,
                            xPrice = Conversions.ToDecimal(string.IsNullOrEmpty(fields[fieldDict["Price"]]) ? null : retRow["Price"])
                        });
                    }

                    // Only rows with a nonzero total are kept, and Total is stored again as a
                    // positive decimal. Other rows are discarded.
                    if (retRow["Total"] != null && retRow["Total"].ToString()!.Length > 0 && Conversions.ToDecimal(retRow["Total"]) != 0M)
                    {
                        try
                        {
                            retRow["Total"] = Math.Abs(Conversions.ToDecimal(retRow["Total"]));
                            retTable.Rows.Add(retRow);
                        }
                        catch (Exception ex)
                        {
                            // A row the table rejects, for example by a column constraint, is
                            // logged with all its values.
                            errText.Append((ex.Message + "\r\n" + string.Join(", ", retRow.ItemArray) + "\r\n\r\n"));
                        }
                    }
                    else
                        retRow.Delete();
                }
                catch (Exception ex)
                {
                    tBox.AppendText("Line:" + Conversions.ToString(parser.LineNumber) + ", Msg: " + ex.Message + "\r\n" + string.Join(", ", fields) + "\r\n");
                }
            }
            parser.Close();

            if (errText.Length > 0)
            {
                tBox.AppendText(errText.ToString());
            }

            if (stockList.Count > 0)
            {
                UpdateStockTable(stockTable, stockList);
            }

            // This counts every row in retTable, including rows that were already there before
            // this call.
            if (retTable.Rows.Count == 0)
                MessageBox.Show("No transactions found.\r\nMake sure you have selected a Retirement Strategies INC CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            return false; // Return true for error
        }

        /// <summary>
        /// Matches each record to a stock row by Ticker with a case-sensitive comparison. If a
        /// ticker repeats in the list, the first entry creates the row and later entries only
        /// update it.
        /// </summary>
        public void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
        {
            foreach (var item in stockList)
            {
                var xrow = stockTable.Rows.Cast<DataRow>().Where(x => Operators.CompareString(x["Ticker"].ToString(), item.xTicker, false) == 0).FirstOrDefault();
                if (xrow is null)
                {
                    int cId;
                    try
                    {
                        // Takes the highest numeric suffix among the generated "iCreateOFX" CUSIPs
                        // and adds 1, so iCreateOFX0007 leads to iCreateOFX0008. If there are
                        // none, Max throws, and the catch starts the numbering at 1.
                        cId = stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString()!.StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString()!.Replace("iCreateOFX", null))).Max() + 1;
                    }
                    catch
                    {
                        cId = 1;
                    }

                    xrow = stockTable.NewRow();
                    // The values are positional, so stockTable's columns must be in the order
                    // Ticker, Name, CUSIP, Price, PriceDate.
                    xrow.ItemArray = [item.xTicker, item.xName, "iCreateOFX" + cId.ToString("0000"), item.xPrice, item.xPriceDate];
                    stockTable.Rows.Add(xrow);
                }
                else
                {
                    xrow.BeginEdit();
                    // An empty stored Price takes the incoming value. Otherwise price and date
                    // change only when the incoming date is later and the incoming price is
                    // nonzero.
                    xrow["Price"] = Information.IsDBNull(xrow["Price"]) ? item.xPrice : ((item.xPriceDate.ToOADate() > Conversions.ToDate(xrow["PriceDate"]).ToOADate()) && (item.xPrice != Conversions.ToDecimal(Strings.FormatNumber(0, 2))) && (!Information.IsNothing(item.xPrice))) ? item.xPrice : xrow["Price"];
                    xrow["PriceDate"] = Information.IsDBNull(xrow["PriceDate"]) ? item.xPriceDate : ((item.xPriceDate.ToOADate() > Conversions.ToDate(xrow["PriceDate"]).ToOADate()) && (item.xPrice != Conversions.ToDecimal(Strings.FormatNumber(0, 2))) && (!Information.IsNothing(item.xPrice))) ? item.xPriceDate : xrow["PriceDate"];
                    xrow.EndEdit();
                }
            }
        }
        /// <summary>
        /// Holds one price observation taken from a CSV line.
        /// </summary>
        public struct StockID
        {
            public string? xTicker;
            public string? xName;
            public decimal xPrice;
            public DateTime xPriceDate;
        }
    }
}
