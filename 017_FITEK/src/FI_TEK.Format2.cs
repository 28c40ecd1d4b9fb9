using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.FileIO;

namespace FI_TEK
{
	public partial class FI_TEK
	{
		/// <summary>
		/// The 8-column layout is the 6-column one with Account No. and Account Name after Type:
		/// those two columns are left out and the rows are read by ParseFormat1.
		/// </summary>
		public void ParseFormat2(TextFieldParser sr, DataTable dTable, Dictionary<DateTime, int> fiDict)
		{
			StringBuilder rows = new StringBuilder();
			while (!sr.EndOfData)
			{
				rows.AppendLine(string.Join(",", sr.ReadFields().Where((x, i) => i != 3 && i != 4).Select(x => "\"" + x.Replace("\"", "\"\"") + "\"")));
			}
			using (TextFieldParser textFieldParser = new TextFieldParser(new StringReader(rows.ToString()))
			{
				TextFieldType = FieldType.Delimited,
				Delimiters = new string[1] { "," },
				HasFieldsEnclosedInQuotes = true
			})
			{
				ParseFormat1(textFieldParser, dTable, fiDict);
			}
		}
	}
}
