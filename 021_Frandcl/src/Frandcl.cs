/*
 * Imports a comma-separated transactions export into a transaction table and keeps a stock table
 * in step with it. Gettrans reads the file, maps columns from a header row whose first field is
 * "Account", and for each dated row builds a transaction with a ticker from GetTicker and a
 * fee-adjusted unit price. UpdateStock then adds an unknown ticker to the stock table or refreshes
 * an older price, and the row is added only when it returns true. Row errors are counted rather
 * than thrown, and message boxes report problems after the whole file is read.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;


namespace Frandcl
{
    public class Frandcl : IDynamic
    {

        /// <summary>
        /// Tickers met during one Gettrans call; the list is emptied at the end of each call, so
        /// nothing carries over between files.
        /// </summary>
        private List<string> seenTickers;


        public Frandcl()
        {
            seenTickers = new List<string>();



        }


   public ToolStripButton GetButton(string btName)
        {
            // Fixed 140x40 size with image-only display, so btName is kept as Text but the picture
            // is what shows on the toolbar.
            var tsb=new ToolStripButton
            {
                AutoSize = false,
                Size= new Size(140,40),
                Name = "Frandcl",
                Text = btName,
                ToolTipText = string.Empty,
                AutoToolTip = false,
                DisplayStyle = ToolStripItemDisplayStyle.Image,
                Image = global::Frandcl.My.Resources.Resources.fandc,
                ImageScaling = ToolStripItemImageScaling.None,
                Tag = "Foreign and Colonial"
            };
           

            return tsb;
        }

     


     


        /// <summary>
        /// Fills retTable from the file at fpath and updates stockTable as a side effect; tBox is
        /// only cleared. The return value is false on every path.
        /// </summary>
        public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
        {

       


            tBox.Clear();

            DataRow row = null;
           int errCount = 0;
           var columns = new Dictionary<string, int>();
          IFormatProvider ci = new CultureInfo("en-GB");


            decimal dCharge;
            DateTime dt = DateTime.MinValue;

            int numCols = 0;
            string[] rfs;
            var badTickers=new List<string>();
            // The true argument makes the parser trim whitespace around fields, and quoted fields
            // may contain commas.
            using (var csvReader = new TextFieldParser(fpath, Encoding.GetEncoding("utf-8"), true))
            {
                csvReader.TextFieldType = FieldType.Delimited;
                csvReader.Delimiters =new[]{ ","};
                csvReader.HasFieldsEnclosedInQuotes = true;


                while (!csvReader.EndOfData)
                {
                    rfs = csvReader.ReadFields();

                    // A header row starting with Account maps each non-empty column name to its
                    // index; a repeated header throws, because Add refuses existing keys and this
                    // branch is outside the try.
                    if (rfs[0].Equals("Account"))
                    {
                        foreach (var v in rfs)
                        {
                            if (!string.IsNullOrEmpty(v))
                                columns.Add(v, Array.IndexOf(rfs, v));
                        }

                        numCols = columns.Values.Max();


                    }
                    else
                    {

                        // Rows before any header, or with fewer fields than the highest header
                        // index, are skipped without counting as errors.
                        if (!columns.ContainsKey("Date") || rfs.Count() < numCols) continue;
                        if (string.IsNullOrEmpty(rfs[columns["Date"]].Trim())) continue;
                        // Day-first dates only, so 5/3/2021 or 5-3-2021 means 5 March; a row whose
                        // date fails to parse is skipped silently.
                        if (!DateTime.TryParseExact(rfs[columns["Date"]].Trim(),
   new[] { "d/M/yyyy", "d-M-yyyy" }, ci,
   DateTimeStyles.None, out dt)) continue;
                        try
                        {
                            row = retTable.NewRow();
                         
                            row["tDate"] = dt;
                            row["sDate"]= dt;
                            row["FITID"] = rfs[columns["Reference"]];
                            // Quantity must be a whole number; a value such as 1.5 throws and the
                            // row is counted in errCount.
                            row["Units"] = int.Parse(rfs[columns["Quantity"]],ci);
                            // Costs is treated as a per-unit figure and multiplied by quantity,
                            // for example 2.50 x 100 = 250.
                            row["Total"] = decimal.Parse(rfs[columns["Costs"]].Trim(),ci) * Conversions.ToDecimal(row["Units"]);
                            row["Memo"] = rfs[columns["Description"]].Trim();
                            row["Action"] = rfs[columns["Transaction"]].Trim();
                            row["Ticker"] = GetTicker(stockTable, rfs[columns["Description"]].Trim());
                            row["OAction"] = row["Action"];

                            // The charge is 0.8% of Total, so 250 x 0.008 = 2.
                            dCharge = Conversions.ToDecimal(row["Total"]) * 0.008m;
                            // For a sale the charge is added back before dividing by units; for
                            // other actions it is subtracted, for example (250 - 2) / 100 =
                            // 2.48.
                            if (Conversions.ToString(row["Action"]).Equals("Sold"))
                            {
                                // With the figures above, a sale gives (250 + 2) / 100 = 2.52.
                                row["Price"] = (Conversions.ToDecimal(row["Total"]) + dCharge) /
                                               Conversions.ToDecimal(row["Units"]);
                            }
                            else
                            {
                                row["Price"] = (Conversions.ToDecimal(row["Total"]) - dCharge) /
                                               Conversions.ToDecimal(row["Units"]);
                            }

                            row["Fees"] = dCharge;
                            // The row reaches retTable only once the stock table holds its ticker
                            // with this price and date.
                            if (UpdateStock(stockTable,
                                new [] { row["Ticker"], rfs[columns["Description"]].Trim(), row["Price"], dt }))
                            {
                                retTable.Rows.Add(row);
                            }
                            else
                            {
                                badTickers.Add(rfs[columns["symbol"]].Trim());
                            }

                            if (!Information.IsDBNull(row["Ticker"]) &&
                                !seenTickers.Contains(Conversions.ToString(row["Ticker"])))
                            {
                                seenTickers.Add(Conversions.ToString(row["Ticker"]));
                            }

                        }

                        catch (Exception ex)
                        {
                            // Any failure in the row, including a column name missing from the
                            // header, is counted and the loop moves on to the next row.
                            ProjectData.SetProjectError(ex);
                            ++errCount;
                            ProjectData.ClearProjectError();
                        }


                    }
                }
            }
                if (badTickers.Count>0)
                {
                    MessageBox.Show(string.Format("Could not resolve {0} stocks (listed below). " +
                    "Ensure you are connected to the internet."+"{1}{2}", badTickers.Count, "\r\n\r\n", 
                        string.Join(", ", badTickers.Distinct().ToArray())), "Error resolving stocks", MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }


                // Parse errors are reported only when no row at all was added.
                if (errCount > 0 && retTable.Rows.Count == 0)
                {
                    MessageBox.Show(string.Format("Error parsing {0} transaction rows." +
        "{1}" +
        "The file format may have changed from the expected one, please send new format to support via website.",
        errCount,
        "\r\n"), "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                seenTickers.Clear();


            return false;
        }

        /// <summary>
        /// Looks up the ticker by exact security name; if none is found, or the stored ticker is
        /// longer than 32 characters, builds one from the name instead.
        /// </summary>
        public string GetTicker(DataTable stockTable, string security)
        {
            
            var r = stockTable.Rows.Cast<DataRow>().Where(x =>
                x["Name"].ToString().Equals(security)).FirstOrDefault();
            string sTicker;
            
            
            if (Information.IsNothing(r) || r["Ticker"].ToString().Trim().Length>32)
            {
                // Text after the last hyphen is dropped, so "Alpha Beta Holdings - Acc" becomes
                // "Alpha Beta Holdings".
                var securityName = security.Contains("-")
        ? security.Substring(0, Array.LastIndexOf(security.ToCharArray(), '-')).Trim()
        : security;

                char[] delimiterChars = {' '};
                string[] words = securityName.Split(delimiterChars, StringSplitOptions.RemoveEmptyEntries);
                // Initials of capitalised words before the last, then the last word's first three
                // letters: "Alpha Beta Holdings" gives "ABHol". A last word shorter than three
                // letters adds nothing, so "Alpha Co" gives just "A".
                sTicker = new string(words.Where(x=>Array.IndexOf(words,x)!=words.Length-1 &&char.IsUpper(x[0])).Select(x=>x[0]).ToArray()) + 
                            (words.Last().Trim().Length == 3 ? words.Last().Trim() : words.Last().Trim().Length>3 ? words.Last().Trim().Substring(0, 3) :
                                null) ; 

            }
            else
            {
                sTicker = r["Ticker"].ToString();
            }



            return sTicker;
        }

        /// <summary>
        /// Matches the ticker case-sensitively and returns true on every path.
        /// </summary>
        public bool UpdateStock( DataTable stockTable, Object[] stockDes)
        {


            var r = stockTable.Rows.Cast<DataRow>().Where(x =>
             Operators.CompareString(x["Ticker"].ToString(), Conversions.ToString(stockDes[0]), false) == 0).FirstOrDefault();
            if (Information.IsNothing(r))
            {
                // The next generated CUSIP is one above the highest numeric suffix of existing
                // iCreateOFX entries: with iCreateOFX0007 present the new one is iCreateOFX0008,
                // and with none it is iCreateOFX0001.
                var n =
                    stockTable.Rows.Cast<DataRow>().Where(x =>
                        x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x=>Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX",null))).DefaultIfEmpty(0).Max() + 1;
                var row = stockTable.NewRow();
                // Values fill the first five columns in order, so the stock table must be laid out
                // as ticker, name, CUSIP, price, price date.
                row.ItemArray = new[] { stockDes[0], stockDes[1], "iCreateOFX" + n.ToString("0000"), stockDes[2], stockDes[3] };
                stockTable.Rows.Add(row);

               
            }
            else if (Conversions.ToDate(stockDes[3]).ToOADate() > Conversions.ToDate(r["PriceDate"]).ToOADate())
            {
                // An existing stock gets the new price only when the transaction date is strictly
                // later than its stored price date; the price is written as a string.
                r.BeginEdit();
                r["Price"] = Conversions.ToString(stockDes[2]);
                r["PriceDate"] = Conversions.ToDate(stockDes[3]);
                r.EndEdit();
            }




            return true;
        }
    }
}
