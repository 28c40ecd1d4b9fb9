/*
 * Imports a comma-delimited brokerage transaction export into two caller-supplied DataTables, and
 * supplies the toolbar button for the importer. Gettrans reads each record and copies fixed field
 * positions into a new transaction row. It then builds a per-day sequence ID, recategorizes the
 * action, and keeps only rows that carry a Total. While reading, it keeps one StockID per ticker
 * holding the latest-dated price seen. It then passes that list to UpdateStockTable, which appends
 * unknown tickers with a generated CUSIP and refreshes price data on known ones. A failure in one
 * record skips that record without stopping the file.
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

namespace ScottradeAdvisors;

public class ScottradeAdvisors : IDynamic
{
    /// <summary>
    /// Per-ticker snapshot built during parsing; xCUSIP is always left null here, and the CUSIP is
    /// assigned later in UpdateStockTable.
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
    /// Builds a fixed 140x40 image-only toolbar button; btName becomes its Text, and Tag carries
    /// the display name.
    /// </summary>
    public ToolStripButton GetButton(string btName)
    {
        return new ToolStripButton
        {
            AutoSize = false,
            Size = new Size(140, 40),
            Name = "ScottradeAdvisors",
            Text = btName,
            ToolTipText = string.Empty,
            AutoToolTip = false,
            DisplayStyle = ToolStripItemDisplayStyle.Image,
            Image = global::ScottradeAdvisors.My.Resources.Resources.iScottradeAdvisors,
            ImageScaling = ToolStripItemImageScaling.None,
            Tag = "Scottrade Advisors"
        };
    }

    /// <summary>
    /// Results are delivered by adding rows to retTable and editing stockTable; the returned value
    /// is false on every path.
    /// </summary>
    public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
    {
        using (TextFieldParser textFieldParser = new TextFieldParser(fpath))
        {
            textFieldParser.TextFieldType = FieldType.Delimited;
            textFieldParser.Delimiters = new string[1] { "," };
            textFieldParser.HasFieldsEnclosedInQuotes = true;
            List<StockID> stockList = new List<StockID>();
            DataRow values = null;
            // Maps retTable column names to zero-based CSV field positions; field 0 (date) and
            // field 7 (debit/credit flag) are read directly below.
            Dictionary<string, int> colID = new Dictionary<string, int>
            {
                { "Action", 1 },
                { "Units", 2 },
                { "Ticker", 4 },
                { "Price", 5 },
                { "Memo", 3 },
                { "Total", 6 },
                { "Fees", 9 }
            };
            // Counts transactions per date so each one gets a distinct FITID suffix within its
            // day.
            Dictionary<DateTime, int> sameDayTrans = new Dictionary<DateTime, int>();
            StringBuilder emsgBuilder = new StringBuilder();
            while (!textFieldParser.EndOfData)
            {
                string[] array = textFieldParser.ReadFields();
                // Records with fewer than 10 fields, or no action in field 1, are treated as
                // headers or filler and skipped.
                if (array.Count() < 10 || string.IsNullOrEmpty(array[1]))
                {
                    continue;
                }
                try
                {
                    // A date not in M/d/yyyy form throws, and the outer catch drops the whole
                    // record.
                    DateTime transDate = DateTime.ParseExact(array[0], "M/d/yyyy", null);
                    if (!Information.IsDate(transDate))
                    {
                        continue;
                    }
                    values = retTable.NewRow();
                    values["tDate"] = transDate.ToShortDateString();
                    values["sDate"] = transDate.ToShortDateString();
                    if (sameDayTrans.ContainsKey(transDate))
                    {
                        sameDayTrans[transDate]++;
                    }
                    else
                    {
                        sameDayTrans.Add(transDate, 1);
                    }
                    // For example, the third record on a given day gets "FITID" + that day as
                    // yyyyMMdd + "003"; the counter starts at 1 per date.
                    values["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(values["tDate"].ToString()), "yyyyMMdd") + sameDayTrans[transDate].ToString("000");
                    foreach (KeyValuePair<string, int> item in colID)
                    {
                        try
                        {
                            // Only Total and Price drop a leading "$" and are reformatted to two
                            // decimals, so "$12.5" becomes "12.50"; a failing column is logged to
                            // emsgBuilder and the remaining columns are still filled.
                            values[item.Key] = ((new string[2] { "Total", "Price" }.Contains(item.Key) && array[item.Value].StartsWith("$")) ? Strings.FormatNumber(array[item.Value].Substring(1), 2) : array[item.Value]);
                        }
                        catch (Exception ex2)
                        {
                            ProjectData.SetProjectError(ex2);
                            emsgBuilder.Append(ex2.Message + "\r\n");
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Keeps the source action text before Action is rewritten into the categories
                    // below; actions not listed in the switch stay unchanged.
                    values["OAction"] = values["Action"];
                    switch (values["Action"].ToString())
                    {
                        case "Dividends":
                        case "Interest":
                            values["Option"] = ((Operators.CompareString(values["Action"].ToString(), "Interest", TextCompare: false) == 0) ? "INTEREST" : "DIV");
                            // Dividend or interest rows with a ticker become investment income;
                            // without one, field 7 decides: "Debit" maps to expense, anything else
                            // to income.
                            values["Action"] = ((Information.IsDBNull(values["Ticker"]) || string.IsNullOrEmpty(values["Ticker"].ToString())) ? ((Operators.CompareString(array[7], "Debit", TextCompare: false) == 0) ? "Other Expense" : "Other Income") : "Investment Income");
                            break;
                        case "Deposits & Withdrawals":
                            values["Action"] = ((Operators.CompareString(array[7], "Debit", TextCompare: false) == 0) ? "Other Expense" : "Other Income");
                            break;
                        case "Buys":
                            values["Action"] = "Buy Mutual Fund";
                            break;
                    }
                    // Rows with an empty Total are discarded instead of added, but the record can
                    // still update the stock list below.
                    if (!string.IsNullOrEmpty(values["Total"].ToString()))
                    {
                        retTable.Rows.Add(values);
                    }
                    else
                    {
                        values.Delete();
                    }
                    if (string.IsNullOrEmpty(array[colID["Ticker"]]))
                    {
                        continue;
                    }
                    // Looks up the entry for this record's ticker.
                    StockID stockID = stockList.Where((StockID x) => x.xTicker.Equals(values["Ticker"])).FirstOrDefault();
                    if (Information.IsNothing(stockID))
                    {
                        stockList.Add(new StockID
                        {
                            xTicker = array[4],
                            xName = array[3],
                            xCUSIP = null,
                            xPriceDate = transDate,
                            xPrice = Conversions.ToDecimal(new string[2] { "Dividends", "Interest" }.Contains(array[1]) ? null : values["Price"])
                        });
                        continue;
                    }
                    // An entry is replaced only by a strictly later transaction date; equal or
                    // earlier dates keep the existing price.
                    if (Conversions.ToDate(values["tDate"]).ToOADate() <= stockID.xPriceDate.ToOADate())
                    {
                        continue;
                    }
                    stockList.Remove(stockID);
                    stockList.Add(new StockID
                    {
                        xTicker = array[4],
                        xName = array[3],
                        xCUSIP = null,
                        xPriceDate = transDate,
                        xPrice = Conversions.ToDecimal(new string[2] { "Dividends", "Interest" }.Contains(array[1]) ? null : values["Price"])
                    });
                }
                catch (Exception ex5)
                {
                    // Any other failure in a record silently skips that record and moves on to the
                    // next.
                    ProjectData.SetProjectError(ex5);
                    ProjectData.ClearProjectError();
                }
            }
            if (stockList.Count > 0)
            {
                UpdateStockTable(stockTable, stockList);
            }
            // An empty retTable after the whole file means nothing matched the expected layout.
            if (retTable.Rows.Count == 0)
            {
                MessageBox.Show("No transactions found.\r\nMake sure you have selected a Scottrade Advisors CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }
        return false;
    }

    /// <summary>
    /// Merges the parsed snapshots into stockTable by ticker, one row per StockID; an error on one
    /// stock is shown and the loop continues with the next.
    /// </summary>
    public void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
    {
        foreach (StockID stock in stockList)
        {
            try
            {
                DataRow dataRow = stockTable.Rows.Cast<DataRow>().Where((DataRow x) => x["Ticker"].Equals(stock.xTicker))
                    .FirstOrDefault();
                if (dataRow is null)
                {
                    int num;
                    try
                    {
                        // Generates the next CUSIP as one past the highest existing prefixed
                        // number: with a stored maximum of 0007 the new one is 0008. With no
                        // prefixed rows, Max throws on the empty sequence and the catch falls back
                        // to 1.
                        num = stockTable.Rows.Cast<DataRow>().Where((DataRow x) => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select((DataRow x) => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null)))
                            .Max() + 1;
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        num = 1;
                        ProjectData.ClearProjectError();
                    }
                    DataRow dataRow2 = stockTable.NewRow();
                    // Values are assigned by position, so stockTable's columns must be in the
                    // order Ticker, Name, CUSIP, Price, PriceDate.
                    dataRow2.ItemArray = new object[]
                    {
                        stock.xTicker,
                        stock.xName,
                        "iCreateOFX" + num.ToString("0000"),
                        Information.IsNothing(stock.xPriceDate) ? decimal.Zero : stock.xPrice,
                        stock.xPriceDate
                    };
                    stockTable.Rows.Add(dataRow2);
                    continue;
                }
                dataRow.BeginEdit();
                // Price is set before PriceDate on purpose: both compare against the stored date.
                // Updating the date first would make the price comparison never see a later date.
                dataRow["Price"] = Information.IsDBNull(dataRow["Price"]) ? ((object)stock.xPrice) : ((!(stock.xPriceDate.ToOADate() > Conversions.ToDate(dataRow["PriceDate"]).ToOADate())) ? dataRow["Price"] : ((object)stock.xPrice));
                dataRow["PriceDate"] = Information.IsDBNull(dataRow["PriceDate"]) ? ((object)stock.xPriceDate) : ((!(stock.xPriceDate.ToOADate() > Conversions.ToDate(dataRow["PriceDate"]).ToOADate())) ? dataRow["PriceDate"] : ((object)stock.xPriceDate));
                dataRow.EndEdit();
            }
            catch (Exception ex4)
            {
                ProjectData.SetProjectError(ex4);
                MessageBox.Show(ex4.Message);
                ProjectData.ClearProjectError();
            }
        }
    }
}
