/*
 * Reads a comma-delimited brokerage export into transaction rows and gathers ticker prices to
 * merge into a stock table. Gettrans maps fixed column positions to named columns, builds a
 * per-date sequential FITID, drops rows whose total stays zero, and reports problems in the text
 * box. After the whole file is read, it passes the gathered prices to UpdateStockTable. That
 * method adds tickers it has not seen, each with a generated CUSIP, and refreshes a known ticker's
 * price only when the new one is later.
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


namespace Scottrade
{
	
	public class Scottrade : IDynamic
	{
		
		public Scottrade()
		{
		}

		/// <summary>
		/// The button is 140x40 and shows only the image, so btName becomes Text but is not drawn.
		/// </summary>
		public ToolStripButton GetButton(string btName)
		{
			ToolStripButton tsButton = new ToolStripButton
			{
				AutoSize = false,
				Size = new Size(140, 40),
				Name = "Scottrade",
				Text = btName,
				ToolTipText = string.Empty,
				AutoToolTip = false,
				DisplayStyle = ToolStripItemDisplayStyle.Image,
				Image = global::Scottrade.My.Resources.Resources.ScotTrade,
				ImageScaling = ToolStripItemImageScaling.None,
				Tag = "Scottrade"
			};
			return tsButton;
		}

		/// <summary>
		/// retTable must already have columns tDate, sDate, Action, OAction, Units, Ticker, Memo,
		/// Price, Total and FITID; tBox is cleared first so it shows only messages from this file,
		/// and the result is false whatever happens.
		/// </summary>
		public bool Gettrans(string fpath, DataTable retTable, DataTable stockTable, TextBox tBox)
		{
			tBox.Clear();
			TextFieldParser txtrdr = new TextFieldParser(fpath)
			{
				TextFieldType = FieldType.Delimited,
				Delimiters = new string[]
				{
					","
				},

				// we have to set HasFieldsEnclosedInQuotes, else
				// the fields might look like "field content, with part
				// after the comma"
				HasFieldsEnclosedInQuotes = true
			};
			List<StockID> stockList = new List<StockID>();
			DateTime dDat = DateTime.MinValue;
			DataRow dr = null;
			StringBuilder sBulder = new StringBuilder();
			Dictionary<DateTime, int> tranDates = new Dictionary<DateTime, int>();
			// Dates are accepted only in the short date pattern of the UI culture or the current
			// culture.
			string[] formats = new string[]
			{
				CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern,
				CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
			};
			// Column positions are ticker 0, units 1, price 2, action 3, total 10 and memo 11;
			// trade and settle dates are read separately from 4 and 5.
			Dictionary<string, int> fieldMap = new Dictionary<string, int>
			{
				{
					"Action",
					3
				},
				{
					"Units",
					1
				},
				{
					"Ticker",
					0
				},
				{
					"Memo",
					11
				},
				{
					"Price",
					2
				},
				{
					"Total",
					10
				}
			};

			while (!txtrdr.EndOfData)
			{
				string[] fields = txtrdr.ReadFields();
				try
				{
					// Records with fewer than 11 fields or an empty first field are skipped
					// without any message.
					if (fields.Count() < 11 || string.IsNullOrEmpty(fields[0]))
					{
						continue;
					}

					// When the trade date fails to parse, the record is logged to sBulder and no
					// row is built.
					if (DateTime.TryParseExact(fields[4].Trim(), formats, null, DateTimeStyles.None, out dDat))
					{
						dr = retTable.NewRow();
						dr["tDate"] = dDat;
						// dDat is reused here; if the settle date does not parse, sDate takes the
						// trade date.
						if (DateTime.TryParseExact(fields[5].Trim(), formats, null, DateTimeStyles.None, out dDat))
						{
							dr["sDate"] = dDat;
						}
						else
						{
							dr["sDate"] = dr["tDate"];
						}
						foreach (KeyValuePair<string, int> item in fieldMap)
						{
							// A row of 11 fields has no Memo (Description) field.
							if (item.Value < fields.Length && !string.IsNullOrEmpty(fields[item.Value]))
							{
								try
								{
									// Total is stored as its absolute value with two decimals, so
									// "-1234.5" becomes "1,234.50" in a culture with comma
									// grouping; a value that fails to convert is logged with its
									// key and leaves that column unset.
									dr[item.Key] = item.Key.Equals("Total") ? Strings.FormatNumber(Math.Abs(Conversions.ToDecimal(fields[item.Value].Trim())), 2) : fields[item.Value].Trim();
								}
								catch (Exception ex)
								{
									ProjectData.SetProjectError(ex);
									tBox.AppendText("Line:" + Conversions.ToString(txtrdr.LineNumber) + ", Key: " + item.Key + ", value: " + fields[item.Value] + "\r\n");
									ProjectData.ClearProjectError();
								}
							}
						}
						dr["OAction"] = dr["Action"];
						dDat = Conversions.ToDate(dr["tDate"]);
						// A counter per trade date keeps FITIDs unique within the file: the third
						// row on one date gets "FITID", that date as yyyyMMdd, then "003".
						if (tranDates.ContainsKey(dDat))
						{
							tranDates[dDat] = checked(tranDates[dDat] + 1);
						}
						else
						{
							tranDates.Add(dDat, 1);
						}
						dr["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(dr["tDate"].ToString()), "yyyyMMdd") + tranDates[dDat].ToString("000");

						// Only rows with a ticker and a nonzero total give a price; an empty Price
						// field converts from null to 0.
						if (!string.IsNullOrEmpty(fields[fieldMap["Ticker"]]) && Conversions.ToDecimal(dr["Total"]) != 0)
						{
							stockList.Add(new StockID
							{
								xTicker = fields[fieldMap["Ticker"]],
								xName = fields[fieldMap["Ticker"]],
								xPriceDate = Conversions.ToDate(dr["tDate"]),
								xPrice = Conversions.ToDecimal(string.IsNullOrEmpty(fields[fieldMap["Price"]]) ? null : dr["Price"])
							});
						}

						// A zero total takes the units when they are positive, otherwise "0.00",
						// which makes the check below discard the row.
						if (Conversions.ToDecimal(dr["Total"]) == 0)
						{
							try
							{
								dr["Total"] = Conversions.ToDecimal(dr["Units"]) > 0 ? dr["Units"] : Strings.FormatNumber(0, 2);
							}
							catch (Exception ex)
							{
								ProjectData.SetProjectError(ex);
								sBulder.Append("Err fixing Total: " + ex.Message + "\r\n" + string.Join(txtrdr.Delimiters[0], dr.ItemArray)
									+ "\r\n\r\n");
								ProjectData.ClearProjectError();
							}
						}
						// Rows whose total is still empty or zero are dropped; kept rows store
						// Total as a positive decimal.
						if (string.IsNullOrEmpty(dr["Total"].ToString()) || Conversions.ToDecimal(dr["Total"]) == 0)
						{
							dr.Delete();
						}
						else
						{
							try
							{
								dr["Total"] = Math.Abs(Conversions.ToDecimal(dr["Total"]));
								retTable.Rows.Add(dr);
							}
							catch (Exception ex)
							{
								ProjectData.SetProjectError(ex);
								sBulder.Append("Err adding row: " + ex.Message + "\r\n" + string.Join(txtrdr.Delimiters[0], dr.ItemArray)
									+ "\r\n\r\n");
								ProjectData.ClearProjectError();
							}
						}
					}
					else
					{
						sBulder.Append("Date Parse fail, Line number: " + Conversions.ToString(txtrdr.LineNumber) + "\r\n" + string.Join<string>(txtrdr.Delimiters[0], fields)
							+ "\r\n\r\n");
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					tBox.AppendText("Line:" + Conversions.ToString(txtrdr.LineNumber) + ", Msg: " + ex.Message + "\r\n" + string.Join<string>(txtrdr.Delimiters[0], fields) 
						+ "\r\n");
					ProjectData.ClearProjectError();
				}
			}
			if (sBulder.Length > 0)
			{
				tBox.AppendText(sBulder.ToString());
			}
			if (stockList.Count > 0)
			{
				UpdateStockTable(stockTable, stockList);
			}
			// This counts every row in retTable, including rows present before the call.
			if (retTable.Rows.Count == 0)
			{
				MessageBox.Show("No transactions found.\r\nMake sure you have selected a Scottrade CSV file."
					, "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
			return false;
		}

		/// <summary>
		/// Each gathered price is matched to an existing row by a case-sensitive exact Ticker
		/// comparison.
		/// </summary>
		public void UpdateStockTable(DataTable stockTable, List<StockID> stockList)
		{
			foreach (StockID ic in stockList)
			{
				DataRow dr = stockTable.Rows.Cast<DataRow>().Where(delegate (DataRow x)
				{
					return Operators.CompareString(x["Ticker"].ToString(), ic.xTicker, false) == 0;
				}).FirstOrDefault();
				if (dr == null)
				{
					int iID;
					try
					{
						// The new CUSIP is the largest numeric suffix among "iCreateOFX" CUSIPs
						// plus one, so iCreateOFX0007 leads to iCreateOFX0008; with none present,
						// Max throws and the id falls back to 1, as it also does for a non-numeric
						// suffix.
						iID = checked(stockTable.Rows.Cast<DataRow>().Where(x => x["CUSIP"].ToString().StartsWith("iCreateOFX")).Select(x => Conversions.ToInteger(x["CUSIP"].ToString().Replace("iCreateOFX", ""))).Max() + 1);
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						iID = 1;
						ProjectData.ClearProjectError();
					}
					DataRow newRow = stockTable.NewRow();
					// The value order assumes stockTable columns Ticker, Name, CUSIP, Price,
					// PriceDate.
					newRow.ItemArray = new object[]
					{
						ic.xTicker,
						ic.xName,
						"iCreateOFX" + iID.ToString("0000"),
						ic.xPrice,
						ic.xPriceDate
					};
					stockTable.Rows.Add(newRow);
				}
				else
				{
					dr.BeginEdit();
					// A stored price is replaced only when it is null, or when the new date is
					// later and the new price is nonzero; PriceDate follows the same test so price
					// and date stay paired.
					dr["Price"] = Information.IsDBNull(dr["Price"]) ? ic.xPrice : (ic.xPriceDate.ToOADate() > Conversions.ToDate(dr["PriceDate"]).ToOADate() && ic.xPrice != Conversions.ToDecimal(Strings.FormatNumber(0, 2)) && !Information.IsNothing(ic.xPrice) ? ic.xPrice : dr["Price"]);
					dr["PriceDate"] = Information.IsDBNull(dr["PriceDate"]) ? ic.xPriceDate : (ic.xPriceDate.ToOADate() > Conversions.ToDate(dr["PriceDate"]).ToOADate() && ic.xPrice != Conversions.ToDecimal(Strings.FormatNumber(0, 2)) && !Information.IsNothing(ic.xPrice) ? ic.xPriceDate : dr["PriceDate"]);
					dr.EndEdit();
				}
			}
		}

		/// <summary>
		/// Holds one price seen for a ticker; Gettrans fills the name with the ticker itself.
		/// </summary>
		public struct StockID
		{
			public string xTicker;

			public string xName;

			public decimal xPrice;

			public DateTime xPriceDate;
		}
	}
}
