/*
 * Imports transaction rows from a comma-separated export into the caller's transaction table and
 * keeps a companion stock table up to date. Gettrans reads the whole file into memory first, then
 * picks one of two layouts: one whose header row holds all twelve expected column names, or one
 * with an "Account Number" header and "Holding" lines that have dated deal rows beneath them. Each
 * parsed row hands its ticker, name, price and date to UpdateStock, which adds an unseen security
 * under a generated id or moves a known one's price forward. Row failures are counted instead of
 * stopping the import, and message boxes summarise them at the end.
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
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace FidelityUK
{
    public class FidelityUK : IDynamic
    {
        /// <summary>
        /// Builds this importer's toolbar button at a fixed 140x40 size; DisplayStyle Image means
        /// the btName text set on it is not drawn.
        /// </summary>
        public ToolStripButton GetButton(string btName)
        {
            return new ToolStripButton
            {
                AutoSize = false,
                Size = new Size(140, 40),
                Name = "fidelityuk",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = My.Resources.Resources.fidelityuk,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Fidelity UK"
            };
        }

        /// <summary>
        /// Fills retTable from the file at fpath and adds or refreshes securities in stockTable;
        /// tBox is only cleared.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {
            tBox.Clear();
            DataRow dataRow = null;
            int errorCount = 0;
            Dictionary<string, int> columns = new Dictionary<string, int>();
            DateTime dealDate = DateTime.MinValue;
            DateTime settleDate = DateTime.MinValue;
            DateTime orderDate = DateTime.MinValue;
            int maxColumn = 0;
            // en-GB governs the month-name and day-first date formats and the decimal format used
            // by every Parse below.
            CultureInfo cultureInfo = new CultureInfo("en-GB");
            // ticker and holdingName carry over between rows in the second layout. Each data row
            // uses the values from the latest "Holding" line above it, and ticker is null before
            // the first such line.
            string ticker = null;
            string holdingName = null;
            List<string> unresolved = new List<string>();
            List<string[]> rows;
            // The third argument lets the parser detect a byte-order mark, and quoted fields may
            // contain commas.
            using (TextFieldParser textFieldParser = new TextFieldParser(fpath, Encoding.GetEncoding("utf-8"), true))
            {
                textFieldParser.TextFieldType = FieldType.Delimited;
                textFieldParser.Delimiters = new string[]
                {
                    ","
                };
                textFieldParser.HasFieldsEnclosedInQuotes = true;
                rows = new List<string[]>();
                // A zero-length file yields no entry.
                while (!textFieldParser.EndOfData)
                {
                    // Every record is held in memory so that the header row can be found before
                    // any data row is read.
                    rows.Add(textFieldParser.ReadFields());
                }
            }
            string[] wordsToFind = "Order date,Completion date,Transaction type,Investments,Product Wrapper,Account Number,Source investment,Amount,Quantity,Price per unit,Reference Number,Status".Split(new char[]
            {
                ','
            });
            // Intersect yields distinct values, so the count reaches twelve only when every
            // expected name is in the row; the first such row is chosen.
            string[] headerRow = (from x in rows
            where x.Intersect(wordsToFind).Count<string>() == wordsToFind.Count<string>()
            select x).FirstOrDefault<string[]>();
            if (headerRow != null)
            {
                foreach (string header in headerRow)
                {
                    if (!string.IsNullOrEmpty(header.Trim()))
                    {
                        // Add throws on a repeated header name, and this runs outside any try.
                        // IndexOf records the first position of each name.
                        columns.Add(header, Array.IndexOf<string>(headerRow, header));
                    }
                }
                foreach (string[] fields in rows)
                {
                    try
                    {
                        // Only rows with exactly twelve fields are read. The header row also
                        // passes this test, but its Order date text fails the date parse, so it is
                        // skipped.
                        if (fields.Count<string>() == wordsToFind.Count<string>())
                        {
                            if (DateTime.TryParseExact(fields[columns["Order date"]].Trim(), new string[]
                            {
                                "d MMM yyyy",
                                "d-MMM-yyyy"
                            }, cultureInfo, DateTimeStyles.None, out orderDate))
                            {
                                dataRow = retTable.NewRow();
                                dataRow["tDate"] = orderDate;
                                // A blank or unreadable completion date falls back to the order
                                // date.
                                dataRow["sDate"] = (DateTime.TryParseExact(fields[columns["Completion date"]].Trim(), new string[]
                                {
                                    "d MMM yyyy",
                                    "d-MMM-yyyy"
                                }, cultureInfo, DateTimeStyles.None, out settleDate) ? settleDate : orderDate);
                                dataRow["FITID"] = string.Format("FITID{0}", fields[columns["Reference Number"]]);
                                // A failing decimal.Parse throws, so the row is dropped and
                                // counted in errorCount.
                                dataRow["Units"] = decimal.Parse(fields[columns["Quantity"]], cultureInfo);
                                dataRow["Price"] = decimal.Parse(fields[columns["Price per unit"]], cultureInfo);
                                dataRow["Total"] = decimal.Parse(fields[columns["Amount"]], cultureInfo);
                                dataRow["Action"] = fields[columns["Transaction type"]].Trim();
                                dataRow["Ticker"] = fields[columns["Investments"]].Trim();
                                // Type "Buy" with Status "Completed" gives "Buy - Completed". When
                                // Status is empty, the two trims strip the trailing dash.
                                dataRow["Memo"] = string.Format("{0} - {1}", fields[columns["Transaction type"]].Trim(), columns.ContainsKey("Status") ? fields[columns["Status"]] : null).Trim().Trim(new char[]
                                {
                                    '-'
                                });
                                dataRow["OAction"] = dataRow["Action"];
                                // In this layout the security's name is the row's Investments
                                // value.
                                if (this.UpdateStock(stockTable, new object[]
                                {
                                    Conversions.ToString(dataRow["Ticker"]),
                                    holdingName = fields[columns["Investments"]].Trim(),
                                    Conversions.ToDecimal(dataRow["Price"]),
                                    orderDate
                                }))
                                {
                                    // Only rows that UpdateStock accepts are added; the others are
                                    // listed by reference.
                                    retTable.Rows.Add(dataRow);
                                }
                                else
                                {
                                    unresolved.Add(fields[columns["Reference Number"]].Trim());
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                        errorCount = checked(errorCount + 1);
                    }
                }
            }
            else
            {
                foreach (string[] fields in rows)
                {
                    try
                    {
                        // A row starting with "Account Number" is this layout's header. Indexer
                        // assignment lets a repeated header row overwrite earlier positions
                        // instead of throwing.
                        if (fields[0].Equals("Account Number"))
                        {
                            foreach (string header in fields)
                            {
                                if (!string.IsNullOrEmpty(header))
                                {
                                    columns[header] = Array.IndexOf<string>(fields, header);
                                }
                            }
                            Dictionary<string, int>.ValueCollection values = columns.Values;
                            // maxColumn is the highest mapped index, and data rows shorter than it
                            // are skipped below.
                            maxColumn = values.Max<int>();
                        }
                        else if (fields[0].Equals("Holding"))
                        {
                            // A "Holding" line names the security for the rows that follow. Its
                            // ticker comes from the stock table by name or, failing that, is built
                            // from the name.
                            holdingName = fields[1].Trim();
                            ticker = this.GetTicker(stockTable, fields[1].Trim());
                        }
                        else if (columns.Keys.Count != 0 && fields.Count<string>() >= maxColumn && !string.IsNullOrEmpty(fields[columns["Deal Date"]].Trim()) && DateTime.TryParseExact(fields[columns["Deal Date"]].Trim(), new string[]
                        {
                            "d/M/yy",
                            "d-M-yy"
                        }, cultureInfo, DateTimeStyles.None, out dealDate))
                        {
                            // Rows reach here only after a header has been seen and when their
                            // Deal Date parses as day/month/two-digit year; other rows are ignored
                            // without being counted.
                            try
                            {
                                dataRow = retTable.NewRow();
                                dataRow["tDate"] = dealDate;
                                // This layout has no separate settlement date, so the deal date
                                // fills both.
                                dataRow["sDate"] = dealDate;
                                dataRow["FITID"] = fields[columns["Reference"]];
                                dataRow["Units"] = decimal.Parse(fields[columns["Units"]], cultureInfo);
                                // The Price field is divided by 100, so a field of 250 gives 2.5.
                                dataRow["Price"] = decimal.Divide(decimal.Parse(fields[columns["Price"]], cultureInfo), 100m);
                                dataRow["Total"] = decimal.Parse(fields[columns["Amount"]], cultureInfo);
                                dataRow["Action"] = fields[columns["Type"]].Trim();
                                dataRow["Ticker"] = ticker;
                                dataRow["Memo"] = string.Format("{0} - {1}", fields[columns["Type"]].Trim(), columns.ContainsKey("Status") ? fields[columns["Status"]] : null).Trim().Trim(new char[]
                                {
                                    '-'
                                });
                                dataRow["OAction"] = dataRow["Action"];
                                if (this.UpdateStock(stockTable, new object[]
                                {
                                    Conversions.ToString(dataRow["Ticker"]),
                                    holdingName,
                                    Conversions.ToDecimal(dataRow["Price"]),
                                    dealDate
                                }))
                                {
                                    retTable.Rows.Add(dataRow);
                                }
                                else
                                {
                                    unresolved.Add(fields[columns["Reference"]].Trim());
                                }
                            }
                            catch (Exception)
                            {
                                // A failure while building the row is counted once here and does
                                // not reach the outer catch.
                                errorCount = checked(errorCount + 1);
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // The outer catch counts failures that happen before the row is built,
                        // such as a header that lacks a "Deal Date" key.
                        errorCount = checked(errorCount + 1);
                    }
                }
            }
            if (unresolved.Count > 0)
            {
                // The count includes repeats, while the listed references are de-duplicated.
                MessageBox.Show(string.Format("Could not resolve {0} stocks (references listed below).{1}{2}", unresolved.Count, "\r\n\r\n", string.Join(", ", unresolved.Distinct<string>().ToArray<string>())), "Error resolving stocks", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            // The parse-error message appears whenever a row could not be read.
            if (errorCount > 0)
            {
                MessageBox.Show(string.Format("Error parsing {0} transaction rows.{1}The file format may have changed from the expected one, please send new format to support via website.", errorCount, "\r\n"), "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            return false;
        }

        /// <summary>
        /// Returns the ticker of the stock row whose Name matches security exactly and
        /// case-sensitively, and otherwise builds a ticker from the name.
        /// </summary>
        public string GetTicker(DataTable stockTable, string security)
        {
            DataRow dataRow = (from DataRow x in stockTable.Rows
            where x["Name"].ToString().Equals(security)
            select x).FirstOrDefault<DataRow>();
            string result;
            if (dataRow == null)
            {
                // The name is split on single spaces, so consecutive spaces give empty words, and
                // x[0] then throws.
                string[] words = security.Split(new char[]
                {
                    ' '
                });
                // Takes the first letter of each capitalised word except the last. IndexOf matches
                // a word's first occurrence, so an earlier copy of the last word is also skipped.
                string[] parts = new string[]
                {
                    new string((from x in words
                    where Array.IndexOf<string>(words, x) != checked(words.Length - 1) && char.IsUpper(x[0])
                    select x[0]).ToArray<char>())
                };
                // Appends the last word if it has three characters, or its first three characters
                // if it is longer; a shorter last word adds nothing. "Global Growth Accumulation"
                // gives "GG" + "Acc" = "GGAcc".
                result = string.Join(null, parts) + ((words.Last<string>().Trim().Length == 3) ? words.Last<string>().Trim() : ((words.Last<string>().Trim().Length > 3) ? words.Last<string>().Trim().Substring(0, 3) : null));
            }
            else
            {
                result = dataRow["Ticker"].ToString();
            }
            return result;
        }

        /// <summary>
        /// stockDes holds ticker, name, price and date in that order. An unknown ticker becomes a
        /// new stock row, and a known ticker's price is moved forward.
        /// </summary>
        public bool UpdateStock(DataTable stockTable, object[] stockDes)
        {
            // CompareString with textCompare false makes this a binary, case-sensitive ticker
            // match.
            DataRow dataRow = (from DataRow x in stockTable.Rows
            where Operators.CompareString(x["Ticker"].ToString(), Conversions.ToString(stockDes[0]), false) == 0
            select x).FirstOrDefault<DataRow>();
            if (dataRow == null)
            {
                // The next generated id is one above the highest numeric suffix after
                // "iCreateOFX". Suffixes 0007 and 0012 give 13, and no generated ids give 1. A
                // suffix that is not a number throws.
                int val = checked((from x in stockTable.Rows.Cast<DataRow>()
                where x["CUSIP"].ToString().StartsWith("iCreateOFX")
                select x).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", null))).DefaultIfEmpty(0).Max() + 1);
                DataRow dataRow2 = stockTable.NewRow();
                // ItemArray assigns by position, so the table's columns must run ticker, name, id,
                // price, price date. The id is padded to four digits, as in "iCreateOFX0013".
                dataRow2.ItemArray = new object[]
                {
                    stockDes[0],
                    stockDes[1],
                    "iCreateOFX" + val.ToString("0000"),
                    stockDes[2],
                    stockDes[3]
                };
                stockTable.Rows.Add(dataRow2);
            }
            else if (Conversions.ToDate(stockDes[3]).ToOADate() > Conversions.ToDate(dataRow["PriceDate"]).ToOADate())
            {
                // Only a strictly later date replaces the stored price; an equal or earlier date
                // leaves the row unchanged.
                dataRow.BeginEdit();
                dataRow["Price"] = Conversions.ToString(stockDes[2]);
                dataRow["PriceDate"] = Conversions.ToDate(stockDes[3]);
                dataRow.EndEdit();
            }
            return true;
        }
    }
}
