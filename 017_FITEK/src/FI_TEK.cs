/*
 * Reads a comma-delimited transaction export, recognises section headers by their column names,
 * and turns each dated row after them into a row of the caller's result table. Type text is mapped
 * to an action name through the constructor's dictionary, and rows naming a security yield stock
 * entries that are merged into the stock table by ticker or CUSIP. Gettrans must run first, since
 * it stores the stock table and text box the other methods use.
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

namespace FI_TEK
{
	public partial class FI_TEK : IDynamic
	{
		public struct StockID
		{
			public string xTicker;

			public string xName;

			public decimal xPrice;

			public DateTime xPriceDate;

			public string xCUSIP;
		}

		private DataTable stockTable;

		private TextBox tBox;

		private Dictionary<string, string> actionDic;

		public FI_TEK()
		{
			// Keys must match the trimmed type column exactly, case included; one value holds two
			// action names joined by a pipe and is stored as is.
			actionDic = new Dictionary<string, string>
			{
				{ "Dividend", "Stock - DIV Income" },
				{ "Advance Suspense Balance", "Cash Withdrawal" },
				{ "Fee Suspense", "Stock - MISC Income" },
				{ "Foreign Tax Withholding", "Stock - Expense" },
				{ "Scheduled Cash Disbursement", "Cash Withdrawal" },
				{ "Scheduled Post Dated Cash Disbursement", "Cash Withdrawal" },
				{ "Transfer Between Accounts - Disbursement", "Stock - Transfer" },
				{ "Transfer Between Accounts - Deposit", "Stock - Transfer" },
				{ "Scheduled Cash Deposit", "Cash Deposit" },
				{ "Daily Factor - Interest", "Stock - INT Income" },
				{ "Common Fund Earnings", "Stock - MISC Income" },
				{ "Cash Disbursement", "Cash Withdrawal" },
				{ "Market Fee", "Stock - Expense" },
				{ "Activity Fee", "Stock - Expense" },
				{ "Issue Fee", "Stock - Expense" },
				{ "Clear Suspense Balance", "Stock - INT Income|Stock - DIV Income" },
				{ "Interest", "Stock - INT Income" },
				{ "Free Receipt", "Cash Deposit" },
				{ "Sell", "Stock - Sell" },
				{ "Buy", "Stock - Buy" },
				{ "Purchase Accrued Interest", "Debt - Re Invest" }
			};
		}

		public ToolStripButton GetButton(string qName)
		{
			return new ToolStripButton
			{
				AutoSize = false,
				Size = new Size(140, 40),
				Name = "FI_TEK",
				Text = qName,
				ToolTipText = string.Empty,
				AutoToolTip = false,
				DisplayStyle = ToolStripItemDisplayStyle.Image,
				Image = global::FI_TEK.My.Resources.Resources.FI_TEKx,
				ImageScaling = ToolStripItemImageScaling.None,
				Tag = "FI TEK"
			};
		}

		public bool Gettrans(string spath, DataTable resTable, DataTable stockTablex, TextBox txBox)
		{
			tBox = txBox;
			stockTable = stockTablex;
			txBox.Clear();
			using (TextFieldParser textFieldParser = new TextFieldParser(spath)
			{
				TextFieldType = FieldType.Delimited,
				Delimiters = new string[1] { "," },
				HasFieldsEnclosedInQuotes = true
			})
			{
				List<string> first = new List<string> { "Date", "Cusip", "Type", "Description", "Income ($)", "Principal ($)" };
				List<string> second = new List<string>
				{
					"Date", "Cusip", "Type", "Account No.", "Account Name", "Description", "Income ($)", "Principal ($)"
				};
				Dictionary<DateTime, int> fiDict = new Dictionary<DateTime, int>();
				while (!textFieldParser.EndOfData)
				{
					string[] fields = textFieldParser.ReadFields();
					// Intersect counts distinct names, so 8 means every eight-column header name
					// is present; this test comes first because the six-column names are a subset
					// and would also match.
					if (fields.Intersect(second).Count() == 8)
					{
						ParseFormat2(textFieldParser, resTable, fiDict);
					}
					else if (fields.Intersect(first).Count() == 6)
					{
						// ParseFormat1 reads to the end of the file, so later header rows are
						// skipped there as undated lines.
						ParseFormat1(textFieldParser, resTable, fiDict);
					}
				}
			}
			return false;
		}

		public void ParseFormat1(TextFieldParser sr, DataTable dTable, Dictionary<DateTime, int> fiDict)
		{
			string[] fields = null;
			DataRow dataRow = null;
			DateTime result = DateTime.MinValue;
			string[] source = null;
			List<StockID> stockList = new List<StockID>();
			StringBuilder stringBuilder = new StringBuilder();
			while (!sr.EndOfData)
			{
				fields = sr.ReadFields();
				// Header, summary and other lines whose first field is not an M/d/yyyy date are
				// skipped.
				if (!DateTime.TryParseExact(fields[0], "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
				{
					continue;
				}
				try
				{
					dataRow = dTable.NewRow();
					dataRow["tDate"] = result;
					dataRow["sDate"] = result;
					if (fiDict.ContainsKey(result))
					{
						// A checked overflow throws into the catch below, so that row is reported
						// and not added.
						fiDict[result] = checked(fiDict[result] + 1);
					}
					else
					{
						fiDict.Add(result, 1);
					}
					// The day's running count is appended with N3 formatting, so a day's second
					// row ends in its yyyyMMdd date followed by 2.000 under an en-US culture.
					dataRow["FITID"] = "FITID" + Strings.Format(Conversions.ToDate(dataRow["tDate"].ToString()), "yyyyMMdd") + fiDict[result].ToString("N3");
					dataRow["Action"] = (actionDic.ContainsKey(fields[2].Trim()) ? actionDic[fields[2].Trim()] : "Not Applicable");
					// The income column feeds Total, or the principal column when income is blank;
					// a non-numeric value throws and the row is reported in the error text instead
					// of being added.
					dataRow["Total"] = double.Parse((string.IsNullOrWhiteSpace(fields[4]) ? fields[5] : fields[4]).Trim(), CultureInfo.InvariantCulture);
					// A description with no colon leaves source with one element, so source[1]
					// throws and the row goes to the error text.
					if (!string.IsNullOrEmpty(fields[1]) && !string.IsNullOrEmpty(fields[3]))
					{
						source = fields[3].Trim().Split(':');
						dataRow["Ticker"] = source[0].Trim();
						dataRow["Memo"] = source[1].Trim();
						// Name is the memo text before the first occurrence of the type, e.g. memo
						// "Acme Corp Dividend" with type "Dividend" gives "Acme Corp".
						string name = source[1].Trim().Replace(fields[2], "|").Split('|')[0].Trim();
						StockID item = new StockID
						{
							xTicker = source[0].Trim(),
							xName = name,
							xCUSIP = fields[1].Trim(),
							xPriceDate = DateTime.MinValue,
							xPrice = 0m
						};
						stockList.Add(item);
					}
					else
					{
						dataRow["Memo"] = fields[3].Trim();
					}
					dTable.Rows.Add(dataRow);
				}
				catch (Exception ex)
				{
					stringBuilder.Append(ex.Message + "\r\n\r\n");
				}
			}
			if (stringBuilder.Length > 0)
			{
				tBox.AppendText(stringBuilder.ToString());
			}
			if (stockList.Count > 0)
			{
				UpdateStockTable(stockTable, stockList, tBox);
			}
		}

		public void UpdateStockTable(DataTable stockTable, List<StockID> stockList, TextBox xBox)
		{
			foreach (StockID stock in stockList)
			{
				try
				{
					// A stock listed twice is added once, then found by ticker or CUSIP on its
					// second pass.
					DataRow dataRow = stockTable.Rows.Cast<DataRow>()
						.Where(x => x["Ticker"].Equals(stock.xTicker) || x["CUSIP"].Equals(stock.xCUSIP))
						.FirstOrDefault();
					if (dataRow == null)
					{
						DataRow dataRow2 = stockTable.NewRow();
						// Values are assigned by position, so the stock table's first five columns
						// must be ticker, name, CUSIP, price and price date in that order.
						dataRow2.ItemArray = new object[5]
						{
							stock.xTicker,
							stock.xName,
							stock.xCUSIP,
							stock.xPrice,
							stock.xPriceDate
						};
						stockTable.Rows.Add(dataRow2);
						continue;
					}
					dataRow.BeginEdit();
					// Price is updated before PriceDate so both tests compare against the stored
					// date; swapping them would let the second test see the new date.
					dataRow["Price"] = (Information.IsDBNull(dataRow["Price"]) || (stock.xPriceDate.ToOADate() > Conversions.ToDate(dataRow["PriceDate"]).ToOADate())) ? (object)stock.xPrice : dataRow["Price"];
					dataRow["PriceDate"] = (Information.IsDBNull(dataRow["PriceDate"]) || (stock.xPriceDate.ToOADate() > Conversions.ToDate(dataRow["PriceDate"]).ToOADate())) ? (object)stock.xPriceDate : dataRow["PriceDate"];
					dataRow.EndEdit();
				}
				catch (Exception ex)
				{
					// Each failed stock is reported with its name, ticker and CUSIP, and the loop
					// continues with the next stock.
					xBox.AppendText("updStock: " + ex.Message + "\r\n" + string.Join(", ", stock.xName, stock.xTicker, stock.xCUSIP) + "\r\n\r\n");
				}
			}
		}
	}
}
