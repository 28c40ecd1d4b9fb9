/*
 * Imports a bank's comma-separated export into caller-supplied DataTables and exposes a toolbar
 * button for it through IDynamic. The first field of the first readable line picks the mode:
 * "Trade Date" means transactions and "Date" means holdings. Holdings rows only refresh the
 * securities table through UpdateStock, and the method then returns early. Transaction rows are
 * first collected and reversed, then each becomes a row of retTable with a generated FITID, and
 * its security is added or refreshed through UpdateStock. Read and row errors are gathered and
 * shown in one message box, and the import always returns false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace CityNationalBank
{
    /// <summary>
    /// Holds no state of its own; every call works only on the tables and path passed in, so one
    /// instance can serve repeated imports.
    /// </summary>
    public class CityNationalBank : IDynamic
    {
        public CityNationalBank()
        {
        }

        /// <summary>
        /// Builds a fixed 140x40 button that shows only the logo image, because DisplayStyle is
        /// Image. btName becomes Text but is not drawn, and Tag carries the display name.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton
            {
                AutoSize = false,
                Size = new System.Drawing.Size(140, 40),
                Name = "citynationalbank",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = global::CityNationalBank.My.Resources.Resources.city_national_bank_logo,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "City National Bank"
            };
        }

        /// <summary>
        /// Passes straight through to StartProcessing, whose every return path gives false. Callers
        /// see the results in retTable and stockTable, not in the return value.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            return StartProcessing(fpath, retTable, stockTable, tBox);
        }

        /// <summary>
        /// The outer loop looks for a header line. Both recognized branches read the rest of the
        /// file in their own inner loops, so the outer loop only runs again after a line throws. In
        /// that case the next line is tried as the header.
        /// </summary>
        private static bool StartProcessing(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();

            DataRow drh = null;

            int errCount = 0;
            // Maps each header name, with "($)" removed and trimmed, to its column position. For
            // example, "Amount ($)" at position 5 is stored as "Amount" -> 5.
            Dictionary<string, int> headers = new Dictionary<string, int>();

            // Dates.
            DateTime transDate = DateTime.MinValue;
            // Shared by both modes: it holds the holdings as-of date, then each transaction's
            // settlement date.
            DateTime sDate = DateTime.MinValue;

            // In transactions mode this is the highest header index, not the header count. Headers
            // at positions 0 through 9 give 9, so a row needs at least 9 fields.
            int maxFieldCount = 0;                                                                     //   find the maximum number of fields seen.  We'll skip short fields

            string[] fields = null;
            // Counts transactions per trade date, so each row on the same day gets the next
            // sequence number in its FITID. The dictionary is local, so the numbering restarts
            // with every import.
            Dictionary<DateTime, int> trackDates = new Dictionary<DateTime, int>();
            // Raw transaction rows wait here so they can be reversed before being converted.
            List<string[]> rowList = new List<string[]>();
            List<string> errDetails = new List<string>();

            // The third argument turns on encoding detection, so UTF-8 is only the fallback when
            // the file carries no byte-order mark.
            using (TextFieldParser MyReader = new TextFieldParser(fpath, System.Text.Encoding.GetEncoding("utf-8"), true))
            {
                MyReader.TextFieldType = FieldType.Delimited;
                MyReader.Delimiters = new string[] { "," };
                // Quoted fields may contain commas without being split.
                MyReader.HasFieldsEnclosedInQuotes = true;

                //   we don't know what kind of file this is, holdings or transactions, handle for either one.

                while (!MyReader.EndOfData)
                {
                    try
                    {
                        fields = MyReader.ReadFields();
                        if (fields[0].Equals("Trade Date"))                                                  //   transactions, top-line at 0
                        {
                            foreach (string fieldName in fields)                                              //   for each name in the header row...
                            {
                                if (!string.IsNullOrEmpty(fieldName))
                                {
                                    // Array.IndexOf returns the first position of that exact name.
                                    // A repeated header name therefore throws on Add, and the
                                    // outer catch then tries the next line as a header.
                                    headers.Add(fieldName.Replace("($)", string.Empty).Trim(), Array.IndexOf(fields, fieldName));      //   set index position of field names.
                                }
                            }

                            maxFieldCount = headers.Values.Max();                             //   find the maximum number of fields seen.  We'll skip short fields

                            while (!MyReader.EndOfData)                                                        //   if we really found a transactions file header line...
                            {
                                try
                                {
                                    fields = MyReader.ReadFields();                                                  //   fetch next record
                                }
                                catch (MalformedLineException ex)
                                {
                                    errDetails.Add(ex.Message + " => " + MyReader.ErrorLine);
                                    continue;
                                }
                                // Rows whose first cell is empty are dropped as well.
                                if (fields.Count() >= maxFieldCount && !string.IsNullOrEmpty(fields[0]))                                                   //   IOW, it isn't a short one with unequal numbers of columns
                                {
                                    rowList.Add(fields);
                                }
                            }

                            // After reversal, FITID sequence numbers within a day follow the
                            // reversed order.
                            rowList.Reverse();   //   the file puts oldest transactions at the top
                        }
                        else
                        {
                            if (fields[0].Equals("Date"))                                                   //   holdings file, top-line 0
                            {
                                foreach (string fieldName in fields)
                                {
                                    if (!string.IsNullOrEmpty(fieldName))
                                    {
                                        headers.Add(fieldName.Replace("($)", string.Empty).Trim(), Array.IndexOf(fields, fieldName));      //   set index position of field names.
                                    }
                                }

                                // Holdings rows must match the header width exactly, unlike the
                                // minimum used for transactions.
                                maxFieldCount = fields.Length;

                                // Counts only the securities that reached UpdateStock; it drives
                                // the summary message.
                                int Index = 0;

                                // p_Date is reused below for the Market Value column.
                                int p_Date;       //   date column for normal rows
                                int quantity;     //   quantity

                                while (!MyReader.EndOfData)
                                {
                                    try
                                    {
                                        fields = MyReader.ReadFields();
                                    }
                                    catch (MalformedLineException)
                                    {
                                        continue;
                                    }
                                    if (fields.Length == maxFieldCount && !string.IsNullOrEmpty(fields[0].Trim()))
                                    {
                                        // Accepts two- or four-digit years. Rows without a
                                        // parseable date are skipped silently.
                                        if (headers.TryGetValue("Date", out p_Date) && DateTime.TryParseExact(fields[p_Date], new string[] { "M/d/yy", "MM/dd/yy", "M/d/yyyy", "MM/dd/yyyy" }, null, System.Globalization.DateTimeStyles.None, out sDate))
                                        {
                                            try
                                            {
                                                // The unit price is Market Value divided by
                                                // Quantity, so 2500 and 50 give 50. A zero quantity
                                                // yields an infinite or NaN double, and the decimal
                                                // cast then throws. The empty catch drops that row
                                                // uncounted.
                                                if (headers.TryGetValue("Market Value", out p_Date) && Information.IsNumeric(fields[p_Date].Trim()) && headers.TryGetValue("Quantity", out quantity) && Information.IsNumeric(fields[quantity]))
                                                {
                                                    // The symbol falls back to the CUSIP when Symbol is
                                                    // blank. A missing Symbol, Asset Name or CUSIP
                                                    // header throws KeyNotFoundException, which the
                                                    // empty catch also swallows.
                                                    UpdateStock(stockTable, new object[] {
                                                                                !string.IsNullOrEmpty(fields[headers["Symbol"]].Trim()) ? fields[headers["Symbol"]].Trim() : fields[headers["CUSIP"]].Trim(),
                                                                                fields[headers["Asset Name"]].Trim(),
                                                                                fields[headers["CUSIP"]].Trim(),
                                                                                (decimal)(Conversions.ToDouble(fields[p_Date]) / Conversions.ToDouble(fields[quantity])),
                                                                                sDate
                                                                            });
                                                    Index += 1;
                                                }
                                            }
                                            catch (Exception)
                                            {
                                                //   probably, no index or was invalid.
                                            }
                                        }
                                    }
                                }

                                if (Index > 0)
                                {
                                    MessageBox.Show(string.Format("{0} securities found in file and have been added or, where appropriate, updated.", Index), "Holdings file detected.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }

                                // Holdings imports end here without touching retTable or showing
                                // logged errors.
                                return false;
                            }
                            else
                            {
                                //   format not recognized.  Put Up the MsgBox
                                MessageBox.Show("The first line of the file does not match the expected header(s) for neither the Holdings nor Transactions file(s).", "File not recognized error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                return false;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Reached when a line can't be read or a header line fails to register.
                        // The loop then moves on to the next line.
                        errCount += 1;
                    }
                }
            }

            // retTable is cleared only when at least one transaction row was collected. A
            // transactions file with no usable rows leaves the existing rows in place.
            if (rowList.Count > 0)
            {
                retTable.Rows.Clear();      //   we got a transactions file, so delete whatcha got
            }
            int iCol;             //   working column index, used to set idx and other uses.
            int iOff;             //   quantity column index

            int p_col = 0;        //   price column
            string symbol = string.Empty;     //   the row's identifier

            decimal unitPrice = 0;        //   computed price

            foreach (string[] row in rowList)
            {
                try
                {
                    // Strips double quotes and equals signs from every cell, so ="12345" becomes
                    // 12345 before parsing.
                    for (int i = 0; i <= row.Length - 1; i++)                                                         //   strip extraneous characters
                    {
                        row[i] = row[i].Replace("\"", string.Empty).Replace("=", string.Empty);
                    }

                    // Trade dates here need four-digit years. Rows that fail to parse are skipped
                    // without being logged.
                    if (DateTime.TryParseExact(row[headers["Trade Date"]].Trim(), new string[] { "M/d/yyyy", "MM/dd/yyyy" }, null, System.Globalization.DateTimeStyles.None, out transDate))     //   ok, got a valid row, with a transaction.
                    {
                        drh = retTable.NewRow();           //   initialize a new row

                        if (trackDates.ContainsKey(transDate))
                        {
                            trackDates[transDate] += 1;
                        }
                        else
                        {
                            trackDates.Add(transDate, 1);
                        }

                        drh["tDate"] = transDate;

                        // A missing or unparseable settlement date falls back to the trade date.
                        if (DateTime.TryParseExact(row[headers["Settlement Date"]].Trim(), new string[] { "M/d/yyyy", "MM/dd/yyyy" }, null, System.Globalization.DateTimeStyles.None, out sDate))
                        {
                            drh["sDate"] = sDate;
                        }
                        else
                        {
                            drh["sDate"] = transDate;
                        }

                        // The identifier is the first non-blank value among TICKER, CUSIP, ISIN
                        // and SEDOL, in that order. If all are blank, Ticker is left unset and no
                        // stock update happens.
                        symbol = headers.TryGetValue("TICKER", out iCol) && !string.IsNullOrEmpty(row[iCol].Trim()) ? row[iCol].Trim() : string.Empty;
                        if (string.IsNullOrEmpty(symbol))
                        {
                            symbol = headers.TryGetValue("CUSIP", out iCol) && !string.IsNullOrEmpty(row[iCol].Trim()) ? row[iCol].Trim() : string.Empty;
                        }
                        if (string.IsNullOrEmpty(symbol))
                        {
                            symbol = headers.TryGetValue("ISIN", out iCol) && !string.IsNullOrEmpty(row[iCol].Trim()) ? row[iCol].Trim() : string.Empty;
                        }
                        if (string.IsNullOrEmpty(symbol))
                        {
                            symbol = headers.TryGetValue("SEDOL", out iCol) && !string.IsNullOrEmpty(row[iCol].Trim()) ? row[iCol].Trim() : string.Empty;
                        }

                        if (!string.IsNullOrEmpty(symbol))
                        {
                            drh["Ticker"] = symbol;
                        }

                        // The FITID is "ID" plus the trade date as yyyyMMdd plus the day's count
                        // padded to three digits. The second row on a day ends in 002. Counts
                        // above 999 simply gain digits.
                        drh["FITID"] = "ID" + transDate.ToString("yyyyMMdd") + trackDates[transDate].ToString("000");
                        // Each numeric column falls back to 0 when its header is absent or its
                        // value isn't numeric.
                        drh["Units"] = headers.TryGetValue("Quantity", out iCol) && Information.IsNumeric(row[iCol]) ? Convert.ToDouble(decimal.Parse(row[iCol])) : 0d;
                        drh["Price"] = headers.TryGetValue("Price", out p_col) && Information.IsNumeric(row[p_col]) ? Convert.ToDouble(decimal.Parse(row[p_col])) : 0d;
                        drh["Fees"] = 0d;
                        drh["Total"] = headers.TryGetValue("Amount", out iCol) && Information.IsNumeric(row[iCol]) ? Convert.ToDouble(decimal.Parse(row[iCol])) : 0d;
                        drh["Memo"] = headers.TryGetValue("Transaction Description", out iCol) ? row[iCol].Trim() : string.Empty;

                        // With no Transaction Type column, the FITID doubles as the action.
                        drh["Action"] = headers.TryGetValue("Transaction Type", out iCol) ? row[iCol].Trim() : Conversions.ToString(drh["FITID"]);
                        // "_FI" is appended only when a TICKER column exists but is blank for this
                        // row and a CUSIP is present.
                        if (headers.TryGetValue("TICKER", out iCol) && string.IsNullOrEmpty(row[iCol].Trim()))
                        {
                            if (headers.TryGetValue("CUSIP", out iCol) && !string.IsNullOrEmpty(row[iCol].Trim()))
                            {
                                drh["Action"] = Conversions.ToString(drh["Action"]) + "_FI";
                            }
                        }
                        drh["OAction"] = Conversions.ToString(drh["Action"]);               //   save a copy of action that's protected after edits

                        unitPrice = Conversions.ToDecimal(drh["Price"]);                           //   the file's price, unless derived below
                        // A price is derived only when the file's price is zero and both Amount
                        // and Quantity are positive. A zero or negative amount or quantity keeps
                        // unitPrice at 0.
                        if (decimal.Compare(Conversions.ToDecimal(drh["Price"]), decimal.Zero) == 0 && headers.TryGetValue("Amount", out iCol) && Information.IsNumeric(row[iCol].Trim()) && decimal.Compare(Conversions.ToDecimal(row[iCol]), decimal.Zero) > 0 && headers.TryGetValue("Quantity", out iOff) && Information.IsNumeric(row[iOff].Trim()) && decimal.Compare(Conversions.ToDecimal(row[iOff]), decimal.Zero) > 0)
                        {
                            try
                            {
                                // For example, Amount 1500 and Quantity 10 give a price of 150.
                                unitPrice = (decimal)(Conversions.ToDouble(row[iCol]) / Conversions.ToDouble(row[iOff]));
                            }
                            catch (Exception)
                            {
                                // A failed division leaves the security with a zero price.
                                // UpdateStock ignores non-positive prices when it is refreshing an
                                // existing row.
                                unitPrice = 0;
                            }
                        }

                        if (!string.IsNullOrEmpty(symbol))
                        {
                            // The CUSIP slot uses the row's CUSIP when present, otherwise the
                            // chosen symbol. A missing Asset Name column throws here, so the row
                            // lands in errDetails and is never added to retTable.
                            UpdateStock(stockTable, new object[] {
                                        Conversions.ToString(drh["Ticker"]),
                                        row[headers["Asset Name"]].Trim(),
                                        headers.TryGetValue("CUSIP", out iCol) && !string.IsNullOrEmpty(row[iCol]) ? row[headers["CUSIP"]] : symbol,
                                        unitPrice,
                                        transDate});
                        }
                        retTable.Rows.Add(drh);                                        //   add the forTable row.
                    }
                }
                catch (Exception ex)
                {
                    // The failing row is logged as its comma-joined cells after the exception
                    // message.
                    errDetails.Add(ex.Message + " => " + string.Join(",", row));
                }
            }

            if (retTable.Rows.Count == 0 || errDetails.Count > 0)
            {
                // Logged errors are shown when no row loaded at all or when any line or row failed.
                MessageBox.Show(string.Format("The following errors were logged:{0}{1}{2}", "\r\n", "\r\n", string.Join(",", errDetails)), "Error loading transactions", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            errDetails.Clear();

            return false;
        }

        /// <summary>
        /// Finds the first stock row whose Ticker text equals the new symbol, using case-sensitive
        /// ordinal comparison. Unknown symbols are appended positionally, so stockTable's columns
        /// must run in the order of stockDes: symbol, name, CUSIP, price, date. It always returns
        /// true.
        /// </summary>
        private static bool UpdateStock(DataTable stockTable, object[] stockDes)
        {
            DataRow drr = (from x in stockTable.Rows.Cast<DataRow>() where x["Ticker"].ToString() == Conversions.ToString(stockDes[0]) select x).FirstOrDefault();

            if (drr == null)
            {
                DataRow newStock = stockTable.NewRow();
                newStock.ItemArray = new object[] { stockDes[0], stockDes[1], stockDes[2], stockDes[3], stockDes[4] };
                stockTable.Rows.Add(newStock);
            }
            else
            {
                // An existing row is refreshed when the new price is positive and either its date
                // is later or the stored price is zero or less. A positive price on the same date
                // as a positive stored price is ignored.
                if ((Conversions.ToDate(stockDes[4]).ToOADate() > Conversions.ToDate(drr["PriceDate"]).ToOADate() && Conversions.ToDouble(stockDes[3]) > 0d) || (Conversions.ToDouble(drr["Price"]) <= 0d && Conversions.ToDouble(stockDes[3]) > 0d))
                {
                    // BeginEdit and EndEdit group the price and date changes into one row edit.
                    drr.BeginEdit();
                    drr["Price"] = Conversions.ToString(stockDes[3]);
                    drr["PriceDate"] = Conversions.ToDate(stockDes[4]);
                    drr.EndEdit();
                }
            }

            return true;
        }
    }

    /// <summary>
    /// The contract CityNationalBank fulfils: a toolbar button to present, plus an import method
    /// that fills the given tables from a file path.
    /// </summary>
    public interface IDynamic
    {
        ToolStripButton GetButton(string btName);
        bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox);
    }
}
