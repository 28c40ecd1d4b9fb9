' Imports broker account-activity spreadsheets into a transaction DataTable and merges the
' securities they mention into a separate stock table. Gettrans asks the user for a file and first
' tries ParseNoDriverExcel, which reads the .xlsx package directly through NoDriverExcel and
' GetColumnIndex. Only when that returns False does it read the first sheet through the ACE OLE DB
' provider in GetData and map the rows itself. Both paths find the "Activity Date" header row and
' resolve the account's currency with SelectCurrency. They then turn each dated row into a
' transaction with GetAction and a per-day FITID, and pass newly seen tickers to UpdateStockTable.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Json
Imports System.Text

Public Class MorganStanley
  Implements IDynamic
  Public Function GetButton(ByVal btName As String) As System.Windows.Forms.ToolStripButton Implements IDynamic.GetButton
    ' The caption passed in is stored as Text, but only the image is drawn because DisplayStyle is
    ' Image and tooltips are off.
    Return New Windows.Forms.ToolStripButton With {
        .AutoSize = False,
        .Size = New Drawing.Size(140, 40),
        .Name = "MorganStanley",
        .Text = btName,
        .ToolTipText = String.Empty,
        .AutoToolTip = False,
        .DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Image,
        .Image = My.Resources.logo_black_90_32,
        .ImageScaling = Windows.Forms.ToolStripItemImageScaling.None,
        .Tag = "MorganStanley"
    }
  End Function
  ''' <summary>
  ''' Maps rows read straight from the .xlsx package into retTable, with the column positions of the
  ''' activity export hard-coded (0 trade date, 1 settlement date, 2 activity, 5 description, 6
  ''' symbol, 7 CUSIP, 8 memo, 10 quantity, 11 price, 12 amount).
  ''' </summary>
  Private Function ParseNoDriverExcel(filePath As String, retTable As DataTable, stockTable As DataTable,
    tBox As TextBox) As Boolean
    Dim xRet = NoDriverExcel(filePath)
    ' A read failure returns False, which makes Gettrans try the OLE DB reader instead.
    If Not xRet.Item1 Then Return False
    tBox.Clear()
    Dim stockList As New List(Of StockID)
    Dim errList As New StringBuilder
    ' Contains on a String() matches a cell exactly equal to "Activity Date"; Key is that row's
    ' list position. With no match, FirstOrDefault yields a default pair whose Value is Nothing.
    Dim header = xRet.Item2 _
    .Where(Function(r) r.Contains("Activity Date")) _
    .Select(Function(s) New KeyValuePair(Of Integer, String())(xRet.Item2.IndexOf(s), s)).FirstOrDefault
    If IsNothing(header.Value) Then
      MessageBox.Show("No Morgan Stanley header found in selected Excel file.", "Unable to load file.",
        MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If
    ' Fallback account key used when no "Account Activity for" row exists, so all such files share
    ' one saved currency entry.
    Dim acNumber As String = "0123456789"
    Dim accountInfo = xRet.Item2.Where(Function(r) r(0).StartsWith("Account Activity for")).Select(Function(y) y(0)).FirstOrDefault
    If Not String.IsNullOrWhiteSpace(accountInfo) Then
      ' The key is the first word after the first dash: "Account Activity for X - 123456 Y" gives
      ' "123456", padded to "****123456". Without a dash, IndexOf returns -1, so the first word
      ' "Account" becomes "***Account".
      accountInfo = accountInfo.Substring(accountInfo.IndexOf("-") + 1).Trim.Split(" ").First.Trim
      acNumber = If(String.IsNullOrEmpty(accountInfo), acNumber, accountInfo).PadLeft(10, "*")
    End If
    ' Setting DefaultValue gives every row created below the account's currency without assigning
    ' it per row.
    retTable.Columns("Currency").DefaultValue = SelectCurrency(acNumber)
    tBox.Tag = $"AC:{acNumber}"
    ' The dictionary is keyed by Date but is given ToShortDateString strings, which VB converts
    ' back to Date. It counts rows per trade date to build the FITID suffix.
    Dim dateCounter As New Dictionary(Of Date, Integer)
    Dim errCounter As New Dictionary(Of String, Integer)
    Dim stBond = String.Empty
    For Each rw As String() In xRet.Item2
      Dim tDate As Date
      ' IndexOf finds each row array's own position, so every row up to and including the header
      ' is skipped. Rows whose first cell is not in M/d/yyyy form, such as totals or notes, are
      ' skipped without logging an error.
      If xRet.Item2.IndexOf(rw) <= header.Key OrElse IsDBNull(rw(0)) OrElse
        Not Date.TryParseExact(rw(0), "M/d/yyyy", Nothing, Globalization.DateTimeStyles.None, tDate) Then Continue For
      Dim stRow As DataRow = retTable.NewRow
      Try
        If dateCounter.ContainsKey(tDate.ToShortDateString) Then
          dateCounter(tDate.ToShortDateString) += 1
        Else
          dateCounter.Add(tDate.ToShortDateString, 1)
        End If
        stRow("tDate") = tDate
        Dim sDate As Date
        ' A blank or unparsable settlement date falls back to the trade date.
        stRow("sDate") = If(Date.TryParseExact(rw(1), "M/d/yyyy", Nothing, Globalization.DateTimeStyles.None, sDate), sDate, stRow("tDate"))
        ' The third row dated on a given day gets "FITID", then that date as yyyyMMdd, then "003",
        ' so IDs are unique per day only in file order.
        stRow("FITID") = $"FITID{Format(CDate(stRow("tDate").ToString), "yyyyMMdd")}{dateCounter(tDate.ToShortDateString):000}"
        ' A five-character symbol ending in X gets "_X" appended to the source activity (OAction)
        ' and is mapped by GetAction as a bond.
        stBond = If(Not IsDBNull(rw(6)) AndAlso rw(6).Trim.Length = 5 AndAlso rw(6).Trim.EndsWith("X", StringComparison.OrdinalIgnoreCase), "_X", String.Empty)
        stRow("Action") = GetAction($"{rw(2)}", stBond <> String.Empty)
        stRow("OAction") = $"{rw(2)}{stBond}"
        If Not IsDBNull(rw(6)) Then stRow("Ticker") = rw(6).Trim
        ' A blank or zero quantity or price leaves the column null.
        If Not String.IsNullOrWhiteSpace(rw(10)) AndAlso Double.Parse(rw(10)) <> 0 Then stRow("Units") = Double.Parse(rw(10))
        If Not String.IsNullOrWhiteSpace(rw(11)) AndAlso Double.Parse(rw(11)) <> 0 Then stRow("Price") = Double.Parse(rw(11))
        ' Total is required: a blank or non-numeric amount, or a row too short to have column 12,
        ' throws before Rows.Add, so the row is dropped and the error is logged.
        stRow("Total") = Double.Parse(rw(12))
        ' With column 8 blank, activity "Bought", symbol "ABC" and description "Name" + LF +
        ' "Extra", the memo is "Bought ABC - - Extra". Without a line feed, the trailing space is
        ' trimmed, leaving "Bought ABC -".
        stRow("Memo") = $"{If(String.IsNullOrWhiteSpace(rw(8)), $"{rw(2).Trim} {rw(6)}", rw(8))} - {If(Not IsDBNull(rw(5)) AndAlso rw(5).ToString.Contains(Chr(10)), $"- {rw(5).ToString.Split(Chr(10)).Last.Trim}", String.Empty)}".Trim
        retTable.Rows.Add(stRow)
        If Not String.IsNullOrWhiteSpace(rw(6)) Then
          ' Only the first row seen for each ticker creates a StockID; the name comes from the
          ' first line of the description cell.
          If Not stockList.Where(Function(x) x.xTicker = rw(6).Trim).Any Then
            Dim stName As String = If(rw(5).ToString.Contains(Chr(10)), rw(5).ToString.Split(Chr(10)).First.Trim, rw(5).Trim)
            stockList.Add(New StockID With {
                .xTicker = rw(6).Trim,
                .xName = stName,
                .xCUSIP = rw(7).Trim
            })
          End If
        End If
      Catch ex As Exception
        If errCounter.ContainsKey(ex.Message) Then
          errCounter(ex.Message) += 1
        Else
          errCounter.Add(ex.Message, 1)
        End If
        ' Each distinct exception message is reported once, together with the partly filled row's
        ' values; repeats are only counted.
        If errCounter(ex.Message) = 1 Then errList.Append($"Add row: {ex.Message} => {String.Join(", ", stRow.ItemArray)}{vbCrLf}")
      End Try

    Next
    If retTable.Rows.Count = 0 Then
      If errList.Length = 0 Then
        MessageBox.Show("No transactions were loaded from the file.", "No data loaded",
           MessageBoxButtons.OK, MessageBoxIcon.Information)
      Else
        MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{errList}", "Error loading transactions",
           MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
    Else
      If errList.Length > 0 Then
        MessageBox.Show($"Issues logged while processing some rows:{vbCrLf}{vbCrLf}{errList}" & vbCrLf, "Issues encountered",
          MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
      If stockList.Count > 0 Then
        UpdateStockTable(stockTable, stockList.Distinct.ToList, tBox)
      End If
    End If
    errList.Clear()
    stockList.Clear()
    ' True is returned whenever a header was found, even if no rows loaded, so Gettrans does not
    ' fall back to OLE DB in that case.
    Return True
  End Function
  ''' <summary>
  ''' Returns (success, rows as string arrays, text after the last colon of the last row starting
  ''' with "Account", status message). Every exception, including a missing sheet, yields success
  ''' False.
  ''' </summary>
  Private Function NoDriverExcel(filePath As String) As (Boolean, List(Of String()), String, String)
    Try
      Dim rows As New List(Of String())()
      Dim accValue As String = String.Empty
      ' A file that is not a zip archive, such as a legacy .xls, throws here and ends in the
      ' Catch.
      Using archive As ZipArchive = ZipFile.OpenRead(filePath)
        Dim formatMap As New Dictionary(Of String, Integer)
        Dim dateStyles As New HashSet(Of String)
        ' Maps each xf's position in cellXfs to its numFmtId. The position is stored as a string
        ' so it can be looked up with a cell's "s" attribute directly.
        Dim stylesEntry = archive.GetEntry("xl/styles.xml")
        If stylesEntry IsNot Nothing Then
          Dim stylesDoc As New Xml.XmlDocument
          ' With no resolver, the loader does not fetch DTDs or external entities referenced by
          ' the package XML.
          stylesDoc.XmlResolver = Nothing
          stylesDoc.Load(stylesEntry.Open)
          Dim cellXfs = stylesDoc.GetElementsByTagName("cellXfs")
          If cellXfs.Count > 0 Then
            Dim xfs = CType(cellXfs(0), Xml.XmlElement).GetElementsByTagName("xf")
            For i = 0 To xfs.Count - 1
              Dim numFmtId As Integer
              If Integer.TryParse(CType(xfs(i), Xml.XmlElement).GetAttribute("numFmtId"), numFmtId) Then
                formatMap(i.ToString()) = numFmtId
              End If
            Next
          End If
        End If

        ' Load shared strings
        Dim sharedStrings As New List(Of String)()
        Dim sharedStringsEntry = archive.GetEntry("xl/sharedStrings.xml")
        If sharedStringsEntry IsNot Nothing Then
          Dim sharedDoc As New Xml.XmlDocument()
          sharedDoc.XmlResolver = Nothing
          sharedDoc.Load(sharedStringsEntry.Open())
          ' Rich-text runs inside one si are concatenated; the list position equals the
          ' shared-string index that cells refer to.
          For Each si As Xml.XmlElement In sharedDoc.GetElementsByTagName("si").Cast(Of Xml.XmlElement)()
            Dim text As String = ""
            For Each t As Xml.XmlElement In si.GetElementsByTagName("t").Cast(Of Xml.XmlElement)()
              text &= t.InnerText
            Next
            sharedStrings.Add(text)
          Next
        End If

        ' Load the worksheet
        Dim sheetEntry = archive.GetEntry("xl/worksheets/sheet1.xml")
        Dim sheetDoc As New Xml.XmlDocument()
        sheetDoc.XmlResolver = Nothing
        ' Only sheet1.xml is read; if it is absent, sheetEntry is Nothing and the Load call
        ' throws.
        sheetDoc.Load(sheetEntry.Open())
        Dim nsmgr As New Xml.XmlNamespaceManager(sheetDoc.NameTable)
        ' Worksheet elements live in the SpreadsheetML default namespace, so the XPath queries
        ' need this prefix to match anything.
        nsmgr.AddNamespace("x", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
        Dim rowNodes = sheetDoc.SelectNodes("//x:row", nsmgr)
        For Each rowNode As Xml.XmlNode In rowNodes
          Dim currentRow As New List(Of String)()
          Dim cells = rowNode.SelectNodes("x:c", nsmgr)
          Dim colIndex As Integer = 0
          For Each cell As Xml.XmlElement In cells
            Dim cellRef As String = cell.GetAttribute("r")
            Dim currentCol As Integer = GetColumnIndex(cellRef)
            ' Pads columns skipped in the sparse XML: after A1, a cell at D1 (index 3) first adds
            ' two empty strings for B and C, keeping array positions equal to column positions.
            While colIndex < currentCol
              currentRow.Add("")
              colIndex += 1
            End While

            Dim value As String = ""
            Dim cellType As String = cell.GetAttribute("t")
            Dim styleIndex As String = cell.GetAttribute("s")

            If cellType = "s" Then
              Dim vNode = cell.SelectSingleNode("x:v", nsmgr)
              If vNode IsNot Nothing Then
                Dim idx = Integer.Parse(vNode.InnerText)
                ' An out-of-range shared-string index gives an empty value instead of throwing.
                value = If(idx < sharedStrings.Count, sharedStrings(idx), "")
              End If
            ElseIf cellType = "inlineStr" Then
              For Each t As Xml.XmlElement In cell.GetElementsByTagName("t").Cast(Of Xml.XmlElement)()
                value &= t.InnerText
              Next
            Else
              ' A cell without a v element gives Nothing, which is stored as "" below.
              value = cell.SelectSingleNode("x:v", nsmgr)?.InnerText
            End If

            If formatMap.ContainsKey(styleIndex) Then
              Dim numFmt = formatMap(styleIndex)
              ' Built-in number formats 14 to 22 are date/time formats and 164 is the first custom
              ' format ID. Only cells with those formats turn their serial number into the current
              ' culture's short date string; other custom date formats stay numeric.
              If (numFmt >= 14 AndAlso numFmt <= 22) OrElse numFmt = 164 Then
                Dim d As Double
                If Double.TryParse(value, d) Then
                  value = DateTime.FromOADate(d).ToShortDateString()
                End If
              End If
            End If

            currentRow.Add(If(value, ""))
            colIndex += 1
          Next
          If currentRow.Count > 0 Then
            If currentRow(0).StartsWith("Account") Then
              accValue = currentRow(0).Split(CChar(":")).Last.Trim
            End If
            ' Rows without cells are omitted, so list positions need not match sheet row numbers.
            rows.Add(currentRow.ToArray)
          End If
        Next
      End Using
      Return (True, rows, accValue, "XLSX file read successfully.")
    Catch ex As Exception
      Return (False, Nothing, String.Empty, $"Error reading XLSX file: {ex.Message}")
    End Try
  End Function
  ''' <summary>
  ''' Converts the letters of a cell reference to a zero-based column index in base 26: "C5" gives 3
  ''' - 1 = 2, "AB12" gives 1*26 + 2 - 1 = 27, and a missing reference gives -1.
  ''' </summary>
  Private Function GetColumnIndex(cellRef As String) As Integer
    Dim index As Integer = 0
    For Each c As Char In cellRef.ToUpper().Where(AddressOf [Char].IsLetter)
      index = index * 26 + (Asc(c) - 65 + 1)
    Next
    Return index - 1
  End Function
  ''' <summary>
  ''' Entry point for the host: returns False on cancel, on an unreadable file or on a missing
  ''' header, and otherwise fills retTable and stockTable.
  ''' </summary>
  Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
    tBox.Clear()
    Dim stockList As New List(Of StockID)
    Dim errList As New StringBuilder
    Dim payload As New DataTable

    Using xDialog As New OpenFileDialog
      xDialog.FileName = Nothing
      xDialog.Filter = "Morgan Stanley Excel Files|*.xls;*.xlsx;*.xlsm"
      xDialog.Title = "Select Morgan Stanley Excel File"
      ' The fpath argument is replaced by the chosen file, and retTable is cleared only after
      ' confirmation, so cancelling keeps the previous rows.
      If xDialog.ShowDialog = DialogResult.OK Then
        fpath = xDialog.FileName
        retTable.Rows.Clear()
      Else
        Return False
      End If
    End Using
    If ParseNoDriverExcel(fpath, retTable, stockTable, tBox) Then
      Return True
    End If
    Try
      If Not GetData(fpath, payload) Then
        MessageBox.Show("Unable to load Morgan Stanley Excel file.", "Error loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      End If
    Catch ex As Exception
      MessageBox.Show($"Error loading Morgan Stanley Excel file: {ex.Message}", "Error loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End Try
    ' HDR=YES turns the first sheet row into column names, so the header is searched among the
    ' remaining rows by comparing each cell object with "Activity Date".
    Dim header = payload.Rows.Cast(Of DataRow).Where(Function(x) x.ItemArray.Contains("Activity Date")).Select(Function(s) New KeyValuePair(Of Integer, DataRow)(payload.Rows.IndexOf(s), s)).FirstOrDefault
    If IsNothing(header.Value) Then
      MessageBox.Show("No Morgan Stanley header found in selected Excel file.", "Unable to load file.",
        MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If
    Dim acNumber As String = "0123456789"
    Dim accountInfo = payload.Rows.Cast(Of DataRow).Where(Function(x) Not IsDBNull(x(0)) AndAlso x(0).ToString.StartsWith("Account Activity for")).Select(Function(y) y(0).ToString.Trim).FirstOrDefault
    If Not String.IsNullOrWhiteSpace(accountInfo) Then
      accountInfo = accountInfo.Substring(accountInfo.IndexOf("-") + 1).Trim.Split(" ").First.Trim
      acNumber = If(String.IsNullOrEmpty(accountInfo), acNumber, accountInfo).PadLeft(10, "*")
    End If
    retTable.Columns("Currency").DefaultValue = SelectCurrency(acNumber)
    tBox.Tag = $"AC:{acNumber}"
    Dim dateCounter As New Dictionary(Of Date, Integer)
    Dim errCounter As New Dictionary(Of String, Integer)
    Dim stBond = String.Empty
    ' Rows are visited bottom to top, so FITID sequence numbers within a day run opposite to the
    ' direct reader's order.
    For Each rw As DataRow In payload.Rows.Cast(Of DataRow).Reverse
      Dim tDate As Date
      ' IndexOf returns the row's position in the original table, so the header.Key comparison
      ' still holds while iterating in reverse.
      If payload.Rows.IndexOf(rw) <= header.Key OrElse IsDBNull(rw(0)) OrElse
        Not Date.TryParseExact(CStr(rw(0)), "M/d/yyyy", Nothing, Globalization.DateTimeStyles.None, tDate) Then Continue For
      Dim stRow As DataRow = retTable.NewRow
      Try
        If dateCounter.ContainsKey(tDate.ToShortDateString) Then
          dateCounter(tDate.ToShortDateString) += 1
        Else
          dateCounter.Add(tDate.ToShortDateString, 1)
        End If
        stRow("tDate") = tDate
        Dim sDate As Date
        stRow("sDate") = If(Date.TryParseExact(CStr(rw(1)), "M/d/yyyy", Nothing, Globalization.DateTimeStyles.None, sDate), sDate, stRow("tDate"))
        stRow("FITID") = $"FITID{Format(CDate(stRow("tDate").ToString), "yyyyMMdd")}{dateCounter(tDate.ToShortDateString):000}"
        stBond = If(Not IsDBNull(rw(6)) AndAlso CStr(rw(6)).Trim.Length = 5 AndAlso CStr(rw(6)).Trim.EndsWith("X", StringComparison.OrdinalIgnoreCase), "_X", String.Empty)
        stRow("Action") = GetAction($"{rw(2)}", stBond <> String.Empty)
        stRow("OAction") = $"{rw(2)}{stBond}"
        ' Trim is late-bound on the Object cell value.
        If Not IsDBNull(rw(6)) Then stRow("Ticker") = rw(6).Trim
        If Not IsDBNull(rw(10)) AndAlso Double.Parse(CStr(rw(10))) <> 0 Then stRow("Units") = Double.Parse(CStr(rw(10)))
        If Not IsDBNull(rw(11)) AndAlso Double.Parse(CStr(rw(11))) <> 0 Then stRow("Price") = Double.Parse(CStr(rw(11)))
        stRow("Total") = Double.Parse(CStr(rw(12)))
        stRow("Memo") = $"{If(IsDBNull(rw(8)), $"{rw(2).trim} {rw(6)}", rw(8))} - {If(Not IsDBNull(rw(5)) AndAlso rw(5).ToString.Contains(Chr(10)), $"- {rw(5).ToString.Split(Chr(10)).Last.Trim}", String.Empty)}".Trim
        retTable.Rows.Add(stRow)
        If Not IsDBNull(rw(6)) Then
          If Not stockList.Where(Function(x) x.xTicker = rw(6).Trim).Any Then
            Dim stName As String = If(rw(5).ToString.Contains(Chr(10)), rw(5).ToString.Split(Chr(10)).First.Trim, rw(5).Trim)
            stockList.Add(New StockID With {
                          .xTicker = rw(6).Trim,
                          .xName = stName,
                          .xCUSIP = rw(7).Trim
                          })
          End If
        End If
      Catch ex As Exception
        If errCounter.ContainsKey(ex.Message) Then
          errCounter(ex.Message) += 1
        Else
          errCounter.Add(ex.Message, 1)
        End If
        If errCounter(ex.Message) = 1 Then errList.Append($"Add row: {ex.Message} => {String.Join(", ", stRow.ItemArray)}{vbCrLf}")
      End Try

    Next
    ' Unlike the direct reader, an empty result here returns False after showing the error list,
    ' which may be empty.
    If retTable.Rows.Count = 0 Then
      MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{errList}", "Error loading transactions",
        MessageBoxButtons.OK, MessageBoxIcon.Error)
      errList.Clear()
      Return False
    End If
    If stockList.Count > 0 Then
      UpdateStockTable(stockTable, stockList.Distinct.ToList, tBox)
    End If

    Return True
  End Function

  ''' <summary>
  ''' Looks up the currency remembered for an account in a JSON dictionary under the user's
  ''' application data folder. An unknown account asks the user once and saves the answer.
  ''' </summary>
  Private Function SelectCurrency(AcNumber As String) As String
    Dim currencyList As New Dictionary(Of String, String)
    Dim selectedCurrency As String = Globalization.RegionInfo.CurrentRegion.ISOCurrencySymbol
    Try
      Dim assemblyPath As String =
        IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "morganstanley")
      If Not IO.Directory.Exists(assemblyPath) Then
        IO.Directory.CreateDirectory(assemblyPath).Refresh()
      End If
      Dim fPath As String = IO.Path.Combine(assemblyPath, "morganstanley.json")
      Dim scur As New DataContractJsonSerializer(GetType(Dictionary(Of String, String)))
      If IO.File.Exists(fPath) Then
        ' The file text is written into a MemoryStream with the StreamWriter's default UTF-8
        ' encoding, then rewound so the serializer reads it from the start.
        Using cStream As New IO.MemoryStream
          Using asw As New IO.StreamWriter(cStream)
            asw.Write(IO.File.ReadAllText(fPath))
            asw.Flush()
            cStream.Position = 0
            currencyList = DirectCast(scur.ReadObject(cStream), Dictionary(Of String, String))
          End Using
        End Using
      End If
      If currencyList.ContainsKey(AcNumber) Then
        selectedCurrency = currencyList.Item(AcNumber)
      Else
        Using currencyDlg = New CurrencyDialog
          currencyDlg.currencies = GetCurrencies()
          currencyDlg.ShowDialog()
          ' An empty choice in the dialog falls back to the current region's currency, and that
          ' fallback is saved for the account as well.
          selectedCurrency = If(String.IsNullOrEmpty(currencyDlg.SelectedCurrency),
            Globalization.RegionInfo.CurrentRegion.ISOCurrencySymbol, currencyDlg.SelectedCurrency)
        End Using
        currencyList.Add(AcNumber, selectedCurrency)
        Using fStream As IO.FileStream = IO.File.Create(fPath)
          scur.WriteObject(fStream, currencyList)
        End Using
      End If
    Catch ex As Exception

    End Try
    Return selectedCurrency
  End Function

  ''' <summary>
  ''' Builds a sorted list of ISO currency codes, each listed once, from the regions of all specific
  ''' cultures.
  ''' </summary>
  Private Function GetCurrencies() As String()
    Dim CurrencyList As New List(Of String)()
    ' Get all cultures (more complete list)
    Dim cultures As Globalization.CultureInfo() = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
    For Each culture As Globalization.CultureInfo In cultures
      Dim ri As Globalization.RegionInfo
      Try
        ' Neutral cultures and the invariant culture (empty name) have no region, and RegionInfo
        ' can throw for some other names, so all of these are skipped.
        If culture.IsNeutralCulture OrElse String.IsNullOrEmpty(culture.Name) Then Continue For
        ri = New Globalization.RegionInfo(culture.Name)
      Catch ex As Exception
        Continue For
      End Try
      If Not CurrencyList.Contains(ri.ISOCurrencySymbol) Then
        CurrencyList.Add(ri.ISOCurrencySymbol)
      End If
    Next
    Return CurrencyList.OrderBy(Function(x) x).ToArray
  End Function

  Private Function GetData(filepath As String, payload As DataTable) As Boolean
    Try
      ' Define the connection string for Excel
      Dim builder As New Data.OleDb.OleDbConnectionStringBuilder
      ' The file must be openable by the ACE OLE DB provider; any failure to open or read it
      ' returns False.
      builder.Provider = "Microsoft.ACE.OLEDB.12.0"  ' Make sure you have this provider installed
      builder.DataSource = filepath  ' Path to your Excel file
      ' HDR=YES makes the first sheet row the column names rather than data.
      builder.Add("Extended Properties", "Excel 12.0 Xml;HDR=YES;CHARSET=utf8")
      ' Create the OleDb connection
      Using connection As New Data.OleDb.OleDbConnection(builder.ConnectionString)
        connection.Open()
        ' Get the schema for the sheets (you can modify if you want to specify the sheet name)
        Dim schemaTable As DataTable = connection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        ' Queries the first table the provider lists, and fills payload with every column as the
        ' provider types it.
        Dim sheetQuery As String = "SELECT * FROM [" & schemaTable.Rows(0)("TABLE_NAME") & "]"  ' Gets data from the first sheet
        ' Create the OleDb adapter to fill data
        Using adapter As New OleDb.OleDbDataAdapter(sheetQuery, connection)
          ' Fill the DataTable from the Excel data
          adapter.Fill(payload)
        End Using
      End Using
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Maps the activity text to a transaction action: "Bought" gives "Stock - Buy" or, for bonds,
  ''' "Debt - Buy", and "Sold" likewise gives Sell. The dividend match is exact and case-sensitive;
  ''' any other text is returned unchanged.
  ''' </summary>
  Private Function GetAction(action As String, Optional isBond As Boolean = False) As String
    If action.Contains("Bought") Then
      Return $"{If(isBond, "Debt", "Stock")} - Buy"
    ElseIf action.Contains("Sold") Then
      Return $"{If(isBond, "Debt", "Stock")} - Sell"
    ElseIf action.Equals("Qualified Dividend") Then
      Return "Stock - DIV Income"
    End If
    Return action
  End Function

  Private Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox)
    For Each stock In stockList
      Try
        Dim iNum As Integer = 0
        Dim stockFound As DataRow = stockTable.Rows.Cast(Of DataRow).
              Where(Function(x) x("Ticker").Equals(stock.xTicker)).FirstOrDefault
        Try
          ' The next generated ID is one above the highest numeric suffix: existing
          ' "iCreateOFX0003" and "iCreateOFX0010" give 11. A non-numeric suffix throws and resets
          ' the number to 1.
          iNum = stockTable.Rows.Cast(Of DataRow).
            Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")).
            Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
        Catch ex As Exception
          iNum = 1
        End Try
        If stockFound Is Nothing Then
          Dim newStockRow As DataRow = stockTable.NewRow
          ' ItemArray is positional, so stockTable's columns must be Ticker, Name, CUSIP, Price,
          ' PriceDate in that order. An ID is generated only when xCUSIP is Nothing, not when it
          ' is an empty string.
          newStockRow.ItemArray = New Object() {stock.xTicker, stock.xName,
            If(IsNothing(stock.xCUSIP), "iCreateOFX" & iNum.ToString("0000"), stock.xCUSIP),
            stock.xPrice, stock.xPriceDate}
          stockTable.Rows.Add(newStockRow)
        Else
          stockFound.BeginEdit()
          stockFound("Name") = If(IsNothing(stock.xName), stockFound("Name"), stock.xName)
          stockFound("CUSIP") = If(IsNothing(stock.xCUSIP), stockFound("CUSIP"), stock.xCUSIP)
          ' A zero price leaves the existing price and price date untouched.
          If stock.xPrice <> 0 Then
            stockFound("Price") = stock.xPrice
            stockFound("PriceDate") = stock.xPriceDate
          End If
          stockFound.EndEdit()
        End If
      Catch ex As Exception
        ' A failed stock is reported in the text box and the loop continues with the next one.
        xBox.AppendText($"updStock: {ex.Message}{vbCrLf}{String.Join(", ", {stock.xName, stock.xTicker, stock.xCUSIP})}{vbCrLf}{vbCrLf}")
      End Try
    Next
  End Sub

  Public Structure StockID
    Implements IEquatable(Of StockID)
    Public xTicker As String,
      xName As String,
      xPrice As Decimal,
      xPriceDate As Date,
      xCUSIP As String
    ''' <summary>
    ''' Two values match only when ticker and name are equal, the CUSIP too when both have one, and
    ''' the other value's price date is strictly earlier than this one's.
    ''' </summary>
    Public Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
      If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
        Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xName.Equals(other.xName)
      Else
        Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xCUSIP.Equals(other.xCUSIP) AndAlso xName.Equals(other.xName)
      End If
    End Function
  End Structure
  Public ownDialog As Boolean = True
End Class
