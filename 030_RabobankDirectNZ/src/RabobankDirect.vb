' Imports a Rabobank direct trading CSV export into the caller's transaction table and keeps a
' stock table's latest prices in step. Gettrans reads each dated line, maps its action word to an
' action, units, price, fees and memo, and collects the latest price per ticker in a StockID list.
' Purchase or sale lines whose description yields no units and price are held back. Their details
' come from a securities movement file read by ReadXLS (Excel through OLE DB, or a CSV fallback)
' when that file has exactly one entry on the trade date; otherwise the user fills them in on a
' grid. Only after all rows are added does UpdateStockTable merge the collected prices into the
' stock table, adding rows with generated CUSIPs for new tickers.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Supplies the toolbar button and the import routine through IDynamic; the class has no fields, so
''' every list used during an import lives inside Gettrans.
''' </summary>
Public Class RabobankDirect
    Implements IDynamic
    ''' <summary>
    ''' Latest known price for one ticker, gathered while importing and later merged by
    ''' UpdateStockTable. Being a structure, a copy taken from the list must be removed and re-added
    ''' to change the stored entry; a default instance has xName Nothing, which is how a missed
    ''' lookup is detected.
    ''' </summary>
    Structure StockID
        Dim xTicker As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As Date
    End Structure
    ''' <summary>
    ''' Builds a fixed 140 by 40 image-only button; btName becomes its text, but only the resource
    ''' image is displayed.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {
            .AutoSize = False,
            .Size = New System.Drawing.Size(140, 40),
            .Name = "RabobankDirectNZ",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.RabobankDirectRS,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Rabobank Direct"}
    End Function

    ''' <summary>
    ''' Fills retTable from the file at fpath and passes collected prices to stockTable; retTable
    ''' must have the columns named below. Parse failures from Decimal.Parse are not caught and end
    ''' the import, while row-add failures are gathered and reported. Returns True whenever it
    ''' finishes.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        ' tBox is only cleared; nothing else is written to it here.
        tBox.Clear()
        'File is a csv export from the Rabobank direct share trading app
        'The file does not differentiate between local and international stocks
        ' The international ones include the market/country code in the ticker - Not all stocks listed on the ASX are shown as international stocks even if they are foreign
        Dim qParse As New TextFieldParser(fpath)
        qParse.TextFieldType = FieldType.Delimited
        qParse.Delimiters = New String() {","}
        ' Quoted fields let descriptions contain commas without shifting the column indexes used
        ' below.
        qParse.HasFieldsEnclosedInQuotes = True
        Dim qline() As String
        Dim qrow As DataRow
        ' stockList keeps one entry per ticker, holding the most recent price seen in this file.
        Dim stockList As New List(Of StockID)
        Dim errString As New StringBuilder
        Dim rDate As Date = Nothing
        Dim qMemo As String = Nothing
        ' qedList holds the raw fields of trades whose units and price could not be read, for the
        ' second pass after the main loop.
        Dim qedList As New List(Of String())
        ' qCount counts how many lines share each column-4 reference; the count is appended to
        ' build distinct FITIDs for cash rows and for trades resolved later.
        Dim qCount As New Dictionary(Of String, Integer)
        ' Rows get NZD unless a value is set, and nothing below sets Currency.
        retTable.Columns("Currency").DefaultValue = "NZD"
        ' Set the date/number format to NZ
        Dim NZculture As New CultureInfo("en-NZ")
        While Not qParse.EndOfData
            qline = qParse.ReadFields
            ' Only lines whose column 6 parses as a d/M/yyyy date are imported; headers and other
            ' lines are skipped.
            If DateTime.TryParseExact(qline(6).Trim, "d/M/yyyy", NZculture, DateTimeStyles.None, rDate) Then
                ' Both dates start as the trade date from column 6; sDate changes only when a
                ' newer export carries a parseable settlement date in column 7.
                qrow = retTable.NewRow
                qrow.Item("tDate") = rDate.ToShortDateString
                qrow.Item("sDate") = rDate.ToShortDateString
                If qline.Count >= 8 Then
                    ' This is an updated csv file from Rabo Investment Direct
                    If DateTime.TryParseExact(qline(7).Trim, "d/M/yyyy", NZculture, DateTimeStyles.None, rDate) Then
                        qrow.Item("sDate") = rDate.ToShortDateString
                    End If
                End If
                ' NumberStyles.Any with en-NZ accepts thousands separators, the currency sign,
                ' parentheses or a sign; text that still cannot be parsed throws out of Gettrans.
                qrow.Item("Total") = Decimal.Parse(qline(5).Trim, NumberStyles.Any, NZculture)
                qrow.Item("FITID") = qline(4).Trim
                ' Incremented before any FITID suffix is built in this loop, so a cash row's
                ' suffix equals how many lines with this reference have been read so far, itself
                ' included, e.g. the second line with reference R gives R002.
                If qCount.ContainsKey(qline(4).Trim) Then
                    qCount(qline(4).Trim) += 1
                Else
                    qCount.Add(qline(4).Trim, 1)
                End If
                ' Which tran type
                qMemo = If(qline(2).Split(" ").Count > 1, qline(2).Split(" ").First().Trim,
                    qline(2).Trim)
                ' qMemo now holds the first word of the column-2 action text, which selects the
                ' branch below; OAction keeps the full text.
                qrow.Item("OAction") = qline(2).Trim
                Select Case qMemo
                    Case "Purchase", "Sale"
                        ' Units and price come from numbers preceded by whitespace in column 1:
                        ' the first match is units and the next is price, e.g. text ending ' 100 @
                        ' 2.50' gives 100 and 2.50. Without that capture the line is queued and no
                        ' row is added now.
                        If Regex.Match(qline(1).Trim, "\s+([0-9]*[,.]?[0-9]+)").Groups.Count = 2 Then
                            qrow.Item("Units") = Decimal.Parse(Regex.Match(qline(1).Trim, "\s+([0-9]*[,.]?[0-9]+)").Value.Trim, NumberStyles.Any, NZculture)
                            qrow.Item("Price") = Decimal.Parse(Regex.Match(qline(1).Trim, "\s+([0-9]*[,.]?[0-9]+)").NextMatch.ToString.Trim, NumberStyles.Any, NZculture)
                        Else
                            ' The date test already passed, so this line is handled again after
                            ' the loop from its raw fields.
                            qedList.Add(qline)
                            qrow = Nothing
                            Continue While
                        End If
                        qrow.Item("Action") = If(qMemo = "Purchase", "Mutual Fund - Buy", "Mutual Fund - Sell")
                        ' Investor direct app has included fees but only at a transaction level ...
                        If CDec(qrow.Item("Units")) * CDec(qrow.Item("Price")) <> CDec(qrow.Item("Total")) Then
                            qrow.Item("Fees") = Math.Abs(Math.Abs(CDec(qrow.Item("Total"))) - (CDec(qrow.Item("Units")) * Math.Abs(CDec(qrow.Item("Price"))))).ToString("N2")
                        End If
                        ' Column 3 text after the first double space is taken as the security
                        ' name; without a double space the whole column is used.
                        qMemo = If(qline(3).Contains("  "), qline(3).Substring(qline(3).IndexOf("  ")), qline(3)).Trim
                        ' The ticker is the first letter of each non-empty word, e.g. 'Global
                        ' Growth Fund' gives 'GGF', so names with the same initials share one
                        ' ticker and one stock entry.
                        qrow.Item("Ticker") = String.Join("",
                            {
                                New String(qMemo.Split(CChar(" ")).Where(Function(x) Not String.IsNullOrEmpty(x.Trim())).Select(Function(x) x.Trim()(0)).ToArray())})
                        ' FirstOrDefault on a structure returns a default value rather than
                        ' Nothing, so a missing ticker shows up as xName being Nothing.
                        Dim qStock = stockList.Where(Function(x) x.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                        If IsNothing(qStock.xName) Then
                            stockList.Add(New StockID With {.xTicker = qrow.Item("Ticker"), .xName = qMemo, .xPriceDate = rDate, .xPrice = qrow.Item("Price")})
                        Else
                            ' Only a later date replaces the stored price; the copy is removed and
                            ' an edited copy added because changing the structure returned by the
                            ' query would not change the list.
                            If qStock.xPriceDate.ToOADate < rDate.ToOADate Then
                                Dim tStock = stockList.Where(Function(x) x.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                                If stockList.Count > 0 Then
                                    stockList.Remove(tStock)
                                End If
                                tStock.xPriceDate = rDate
                                tStock.xPrice = qrow.Item("Price")
                                stockList.Add(tStock)
                            End If
                        End If
                        qrow.Item("Memo") = qMemo

                    ' Distributions get only a ticker and action; Memo stays empty here and
                    ' becomes the column-2 text in the shared step after the Select.
                    Case "Distribution"
                        qMemo = If(qline(3).Contains("  "), qline(3).Substring(qline(3).IndexOf("  ")), qline(3)).Trim
                        qrow.Item("Ticker") = String.Join("",
                            {
                                New String(qMemo.Split(CChar(" ")).Where(Function(x) Not String.IsNullOrEmpty(x.Trim())).Select(Function(x) x.Trim()(0)).ToArray())})
                        qrow.Item("Action") = "Mutual Fund - DIV Income"
                    Case "Deposit", "Transfer"
                        ' The sign of Total decides the direction: positive is a deposit, zero or
                        ' negative a withdrawal.
                        qrow.Item("Action") = If(CDec(qrow.Item("Total")) > 0, "Cash Deposit", "Cash Withdrawal")

                        ' Column 3 pieces separated by '/' are trimmed and joined with spaces,
                        ' e.g. 'A / B /' gives 'A B'; the memo is column 1, plus ' - ' and that
                        ' text when any remains.
                        Dim qStr = String.Join(" ",
                        (qline(3).Split("/").Where(Function(j) Not String.IsNullOrEmpty(j.Trim())).Select(Function(j) j.Trim())).ToArray()).Trim
                        qrow.Item("Memo") = If(String.IsNullOrEmpty(qStr), qline(1).Trim, String.Join(" - ", {qline(1).Trim, qStr}))
                    ' Cash-style lines are recorded as one unit priced at the absolute total with
                    ' no fee, so units times price matches the amount.
                    Case "Interest", "Bonus", "Withholding", "Term", "New"
                        qrow.Item("Memo") = qline(2).Trim + If(String.IsNullOrEmpty(qline(3).Trim), Nothing, " + " + qline(3).Trim)
                        qrow.Item("FITID") = qline(4).Trim + qCount.Item(qline(4).Trim).ToString("000")
                        qrow.Item("Fees") = 0.ToString("N2")
                        qrow.Item("Units") = 1.ToString("N2")
                        qrow.Item("Price") = Math.Abs(CDec(qrow.Item("Total")))
                        ' Withholding, Term and New follow the sign of Total; Interest and Bonus
                        ' always map to interest received.
                        qrow.Item("Action") = If({"Withholding", "Term", "New"}.Contains(qMemo), If(CDec(qrow.Item("Total")) > 0, "Cash Deposit", "Cash Withdrawal"), "Cash Interest Received")
                    Case Else
                        ' Lines with any other action word keep their column-2 text as the Action
                        ' unless it is the annual PIE tax line.
                        If qline(2).Trim.Equals("Annual PIE tax") Then
                            ' Setup as Cash due to stock price does not have sufficient decimals, otherwise transaction will be out of balance by few cents.
                            qrow.Item("Memo") = qline(2).Trim
                            qrow.Item("Fees") = 0
                            qrow.Item("Units") = 1
                            qrow.Item("Price") = Math.Abs(CDec(qrow.Item("Total")))
                            qrow.Item("Action") = If(CDec(qrow.Item("Total")) > 0, "Cash Interest Received", "Cash Withdrawal")
                        Else
                            qrow.Item("Action") = qline(2).Trim
                        End If
                End Select
                ' Add to the Datatable
                If IsDBNull(qrow.Item("Memo")) OrElse String.IsNullOrEmpty(qrow.Item("Memo").ToString) Then
                    qrow.Item("Memo") = qline(2).Trim
                Else
                    qrow.Item("Memo") = If(qline(2).Trim.Equals(qrow.Item("Memo")), qline(2).Trim, String.Join(" + ", {qline(2).Trim, CStr(qrow.Item("Memo"))}))
                End If
                If Not IsDBNull(qrow.Item("Memo")) Then
                    qrow.Item("Memo") = CStr(qrow.Item("Memo")).Replace("/", " ").Trim
                End If
                ' A failed add is recorded and the loop continues, so one bad row does not stop
                ' the rest; all messages are shown together at the end.
                Try
                    retTable.Rows.Add(qrow)
                Catch ex As Exception
                    errString.Append(String.Concat(ex.Message, vbCr))
                End Try
            End If
        End While
        If qedList.Count > 0 Then
            ' Check if the user can enter the units and price for each transaction listed
            ' Otherwise will request the Securities Account Movement XLS file be loaded to update this data
            Dim rtnList As New List(Of String())
            Dim rPrice As Decimal = 0
            Dim rMemo As String = Nothing
            ' OK reads the movement file into rtnList; Cancel or no file chosen leaves rtnList
            ' empty, so every queued trade goes to the manual grid.
            If MessageBox.Show("The file contains transactions without price and units' details." + vbCr + vbCr +
                               "1. If you downloaded the Securities Account Movement XLS file please select OK" + vbCr +
                               "2. To enter the details manually, select Cancel",
                               "Load Securities Account Movement XLS file.",
                               MessageBoxButtons.OKCancel,
                               MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                ' Securities Movements file - XLS format for load
                Using OFD As New OpenFileDialog With {
                                .Filter = "Rabo files (*.xls)|*.xls|All files (*.*)|*.*",
                                .Multiselect = False,
                                .Tag = "Select Rabo Direct Securities Movement file"}
                    If OFD.ShowDialog() = DialogResult.OK Then
                        ' Each entry is a date string, a text field and three decimal strings used
                        ' below as units, price and the amount the fee is measured against.
                        rtnList = ReadXLS(OFD.FileName, NZculture)
                    End If
                End Using
            End If
            Using ovForm As New transfers With {.StartPosition = FormStartPosition.CenterParent}
                For Each qList As String() In qedList
                    If DateTime.TryParseExact(qList(6).Trim, "d/M/yyyy", NZculture, DateTimeStyles.None, rDate) Then
                        ' Movements are matched by date alone, compared as short date strings;
                        ' only a single movement on that date is used, so two trades on one day
                        ' both go to the grid.
                        Dim findTran = rtnList.Where(Function(move) move(0).Trim.Equals(
                            rDate.ToShortDateString)).ToList
                        If findTran.Count = 1 Then
                            qrow = retTable.NewRow
                            qMemo = If(qList(3).Contains("  "), qList(3).Substring(qList(3).IndexOf("  ")), qList(3)).Trim
                            qrow.Item("tDate") = rDate.ToShortDateString
                            ' sDate uses column 7 when present and parseable, else the trade date.
                            qrow.Item("sDate") = If(qList.Count >= 8 AndAlso Date.TryParseExact(qList(7).Trim, "d/M/yyyy", NZculture, DateTimeStyles.None, rDate), CDate(rDate.ToShortDateString), CDate(qrow.Item("tDate")))
                            qrow.Item("Ticker") = String.Join("",
                                {
                                    New String(qMemo.Split(CChar(" ")).Where(Function(j) Not String.IsNullOrEmpty(j.Trim())).Select(Function(j) j.Trim()(0)).ToArray())})
                            ' qCount holds final counts by now, so the suffix is the total number
                            ' of lines with this reference, e.g. a reference seen once gives R001.
                            qrow.Item("FITID") = qList(4).Trim + qCount.Item(qList(4).Trim).ToString("000")
                            ' Load the price and units from the securities account transactions
                            qrow.Item("Units") = findTran(0)(2).Trim()
                            qrow.Item("Price") = findTran(0)(3).Trim()
                            qrow.Item("Total") = qList(5).Trim
                            ' The fee is the gap between the absolute total and the movement
                            ' amount, e.g. total -255.00 against 250.00 gives 5.00.
                            qrow.Item("Fees") = Math.Abs(Math.Abs(CDec(qrow.Item("Total"))) - CDec(findTran(0)(4).Trim)).ToString("N2")
                            qrow.Item("Memo") = qList(2).Trim() + If(String.IsNullOrEmpty(qList(3).Trim), Nothing, " + " + qList(3).Replace("/", " ").Trim)
                            qrow.Item("Action") = If(qList(2).Trim.Split(" ").First.Trim.Equals("Sale"), "Mutual Fund - Sell", "Mutual Fund - Buy")
                            ' Finds the index of the first existing row with a later trade date
                            ' and inserts before it; when none is later, FirstOrDefault gives 0
                            ' and the row goes to the start.
                            Dim targetRowId = retTable.Rows().Cast(Of DataRow).Where(
                                Function(qrow1)
                                    Return CDate(qrow1.Item("tDate")).ToOADate > DateTime.Parse(qrow.Item("tDate").ToString).ToOADate
                                End Function).Select(Function(qrow1)
                                                         Return retTable.Rows.IndexOf(qrow1)
                                                     End Function).FirstOrDefault
                            If IsNothing(targetRowId) Then
                                retTable.Rows.InsertAt(qrow, 0)
                            Else
                                retTable.Rows.InsertAt(qrow, CInt(targetRowId))
                            End If
                            ' Same latest-price update as the main loop, keyed by the rebuilt
                            ' ticker.
                            Dim qStock = stockList.Where(Function(qx) qx.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                            If IsNothing(qStock.xName) Then
                                stockList.Add(New StockID With {.xTicker = qrow.Item("Ticker"), .xName = qMemo, .xPriceDate = rDate, .xPrice = qrow.Item("Price")})
                            Else
                                If qStock.xPriceDate.ToOADate < rDate.ToOADate Then
                                    Dim tStock = stockList.Where(Function(qx) qx.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                                    If stockList.Count > 0 Then
                                        stockList.Remove(tStock)
                                    End If
                                    tStock.xPriceDate = rDate
                                    tStock.xPrice = qrow.Item("Price")
                                    stockList.Add(tStock)
                                End If
                            End If
                        Else
                            ' Add an entry to update the details in the datagridview
                            rPrice = Math.Abs(Decimal.Parse(qList(5).Trim, NumberStyles.Any, NZculture))
                            qMemo = If(qList(3).Contains("  "), qList(3).Substring(qList(3).IndexOf("  ")), qList(3)).Trim
                            ' rMemo is the initials ticker, built as in the main loop.
                            rMemo = String.Join("",
                                                                    {
                                                                        New String(
                                                                            qMemo.Split(
                                                                                CChar(" ")).Where(
                                                                                    Function(j) Not String.IsNullOrEmpty(j.Trim())).Select(
                                                                                        Function(j) j.Trim()(0)).ToArray())})

                            ' Grid columns are date, ticker, FITID, units, price, fees, total and
                            ' memo. Units start as the absolute amount and price as 1, so the row
                            ' balances until the user enters real figures; this FITID carries no
                            ' count suffix.
                            ovForm.DataGridView1.Rows.Add(rDate.ToShortDateString, rMemo,
                                                          qList(4).Trim, rPrice, 1, CDec("0.00"), rPrice.ToString("N2"),
                                                          String.Join(" + ", {qList(2).Trim, qMemo}))
                        End If
                    End If
                Next
                ' The dialog is shown only when at least one trade could not be matched.
                If ovForm.DataGridView1.Rows.Count > 0 Then
                    If ovForm.ShowDialog = DialogResult.OK Then
                        Dim runTotal As Decimal = 0
                        ' Edited grid rows become transactions; cells are read by position in the
                        ' column order above.
                        For Each ovRow As DataGridViewRow In ovForm.DataGridView1.Rows
                            qrow = retTable.NewRow
                            qrow.Item("tDate") = DateTime.Parse(ovRow.Cells(0).Value.ToString)
                            qrow.Item("sDate") = DateTime.Parse(ovRow.Cells(0).Value.ToString)
                            qrow.Item("Ticker") = ovRow.Cells(1).Value
                            qrow.Item("FITID") = ovRow.Cells(2).Value
                            qrow.Item("Units") = ovRow.Cells(3).Value
                            qrow.Item("Price") = ovRow.Cells(4).Value
                            qrow.Item("Fees") = ovRow.Cells(5).Value
                            qrow.Item("Total") = ovRow.Cells(6).Value
                            qrow.Item("Memo") = ovRow.Cells(7).Value
                            ' runTotal checks whether the entered figures balance: e.g. 100 units
                            ' at 2.50 plus a 5.00 fee against a total of 255.00 gives 0, so the
                            ' row is a buy. Any nonzero result at two decimals marks a transfer,
                            ' and memos starting with 'Sale' are sells regardless.
                            runTotal = CDec(qrow.Item("Units")) * CDec(qrow.Item("Price")) + Math.Abs(CDec(qrow.Item("Fees"))) - CDec(qrow.Item("Total"))
                            qrow.Item("Action") = If(CStr(ovRow.Cells(7).Value).Split(CChar(" ")).First.Trim.Equals("Sale"), "Mutual Fund - Sell",
                                If(runTotal.ToString("N2").Equals(0.ToString("N2")), "Mutual Fund - Buy", "Mutual Fund - Transfer"))
                            Dim targetRowId = retTable.Rows().Cast(Of DataRow).Where(
                                Function(qrow1)
                                    Return CDate(qrow1.Item("tDate")).ToOADate > DateTime.Parse(qrow.Item("tDate").ToString).ToOADate
                                End Function).Select(Function(qrow1)
                                                         Return retTable.Rows.IndexOf(qrow1)
                                                     End Function).FirstOrDefault
                            If IsNothing(targetRowId) Then
                                retTable.Rows.InsertAt(qrow, 0)
                            Else
                                retTable.Rows.InsertAt(qrow, CInt(targetRowId))
                            End If
                            Dim qStock = stockList.Where(Function(xs) xs.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                            If IsNothing(qStock.xName) Then
                                ' For a new ticker the name is the memo text after its last '+',
                                ' which is the security name the grid row was seeded with.
                                stockList.Add(New StockID With {.xTicker = qrow.Item("Ticker"), .xName = CStr(qrow.Item("Memo")).Split(CChar("+")).Last.Trim, .xPriceDate = qrow.Item("tDate"), .xPrice = qrow.Item("Price")})
                            Else
                                If qStock.xPriceDate.ToOADate < CDate(qrow.Item("tDate")).ToOADate Then
                                    Dim tStock = stockList.Where(Function(xd) xd.xTicker.Equals(CStr(qrow.Item("Ticker")))).FirstOrDefault
                                    If stockList.Count > 0 Then
                                        stockList.Remove(tStock)
                                    End If
                                    tStock.xPriceDate = qrow.Item("tDate")
                                    tStock.xPrice = qrow.Item("Price")
                                    stockList.Add(tStock)
                                End If
                            End If
                        Next
                    End If
                    ' Rows are cleared before the form is disposed; Cancel on the dialog discards
                    ' all grid entries.
                    ovForm.DataGridView1.Rows.Clear()
                End If
            End Using
            ' Sorting the default view orders rows for display by trade date, then settlement
            ' date, without moving rows in the table.
            retTable.DefaultView.Sort = "tDate, sDate ASC"
        End If
        ' Prices are merged once, after every row, including second-pass ones, has been processed.
        If stockList.Count > 0 Then
            UpdateStockTable(stockTable, stockList)
        End If
        If errString.Length > 0 Then
            MessageBox.Show(errString.ToString, "Errors adding rows")
        End If
        Return True

    End Function

    ''' <summary>
    ''' Merges each collected StockID into stockTable by ticker text. New tickers get a row built by
    ''' position, so stockTable's columns must be ticker, name, CUSIP, price and price date in that
    ''' order.
    ''' </summary>
    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID))
        For Each stock As StockID In stockList
            Dim foundRow = (From qStock As DataRow In stockTable.Rows Where qStock.Item("Ticker").ToString = stock.xTicker Select qStock).FirstOrDefault
            If foundRow Is Nothing Then
                Dim tCount As Integer = 0
                Try
                    ' Generated CUSIPs are 'iCreateOFX' plus a four-digit number one above the
                    ' highest existing, e.g. iCreateOFX0002 leads to iCreateOFX0003. Max over no
                    ' matching rows throws, as does a non-numeric suffix, and both fall back to 1.
                    tCount = (From qStock As DataRow In stockTable.Rows Where qStock.Item("CUSIP").ToString.StartsWith("iCreateOFX") Select CInt(qStock.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing))).Max + 1
                Catch ex As Exception
                    tCount = 1
                End Try
                ' Add a row to the stock table
                Dim newStockRow = stockTable.NewRow
                newStockRow.ItemArray = {stock.xTicker, stock.xName, "iCreateOFX" + tCount.ToString("0000"), stock.xPrice, stock.xPriceDate}
                stockTable.Rows.Add(newStockRow)
            Else
                foundRow.BeginEdit()
                ' Price is replaced only when empty or when the new date is later than the stored
                ' PriceDate. Price is set before PriceDate so both comparisons see the old date;
                ' swapping the lines would keep the old price after the date moved forward.
                foundRow.Item("Price") = If(IsDBNull(foundRow.Item("Price")), stock.xPrice, If(stock.xPriceDate.ToOADate > CDate(foundRow.Item("PriceDate")).ToOADate, stock.xPrice, foundRow.Item("Price")))
                foundRow.Item("PriceDate") = If(IsDBNull(foundRow.Item("PriceDate")), stock.xPriceDate, If(stock.xPriceDate.ToOADate > CDate(foundRow.Item("PriceDate")).ToOADate, stock.xPriceDate, foundRow.Item("PriceDate")))
                foundRow.EndEdit()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the first worksheet of a securities movement file and returns, for each row whose
    ''' second column is a date, a date string, the third column's text and the next three columns
    ''' as decimal strings. Any failure returns an empty list after a message, except that a missing
    ''' ACE provider offers a CSV copy with the same column layout.
    ''' </summary>
    Public Function ReadXLS(fName As String, NZCulture As CultureInfo) As List(Of String())
        Dim qtbl As New DataTable
        Dim qList As New List(Of String())
        ' Connect to the XLS sheet
        Try
            ' Read the XLS file ...
            Dim XLS_ConnectionString As New OleDb.OleDbConnectionStringBuilder With {.Provider = "Microsoft.ACE.OLEDB.12.0", .DataSource = fName}

            Dim rDate As Date = Nothing

            ' HDR=YES makes the first sheet row the column names, so data starts on the next row
            ' and columns are read by index.
            XLS_ConnectionString.Add("Extended Properties", "Excel 12.0 Xml;HDR=YES;CHARSET=utf8")
            Dim XLS_Conn As New OleDb.OleDbConnection(XLS_ConnectionString.ConnectionString)
            XLS_Conn.Open()

            ' Get the first XLS worksheet ...
            Dim XLS_Table = (XLS_Conn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"}))
            ' The first row of the schema result names the sheet to read.
            Dim XLS_Query = "SELECT * FROM [" & XLS_Table.Rows(0).Item("TABLE_NAME") & "]"
            Using XLS_da As New OleDb.OleDbDataAdapter(XLS_Query, XLS_Conn)
                XLS_da.Fill(qtbl)
            End Using
            XLS_Conn.Close()
            For Each qRow As DataRow In qtbl.Rows
                ' Cells read as dates are used directly; text cells must match d/M/yyyy in en-NZ,
                ' and all other rows are skipped.
                If IsDate(qRow(1)) OrElse Date.TryParseExact(qRow(1).ToString, "d/M/yyyy", NZCulture, DateTimeStyles.None, rDate) Then
                    If IsDate(qRow(1)) Then
                        rDate = qRow(1)
                    End If
                    ' A Decimal.Parse failure here falls into the catch, and rows read so far are
                    ' not returned.
                    qList.Add({rDate.ToShortDateString, qRow(2).ToString, Decimal.Parse(qRow(3).ToString, NumberStyles.Any, NZCulture).ToString, (Decimal.Parse(qRow(4).ToString, NumberStyles.Any, NZCulture)).ToString, (Decimal.Parse(qRow(5).ToString, NumberStyles.Any, NZCulture)).ToString})
                End If
            Next
            Return qList
        Catch ex As Exception
            ' Only an error naming the ACE OLE DB provider triggers the CSV fallback; other errors
            ' show their message and end with an empty list.
            If ex.Message.Contains("'Microsoft.ACE.OLEDB.12.0") Then
                Try
                    If MessageBox.Show("Unable to load XLS file." + vbCr +
                                       "Please open the file in Excel and Save As a CSV file then selecy OK, else Cancel. ",
                                       "Error loading XLS file.", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = DialogResult.OK Then
                        Dim fields As String() = Nothing
                        Dim rDate As Date = Nothing
                        ' Read the stocks detail from the csv document
                        Using OFD As New OpenFileDialog With {
                            .Filter = "Rabo files (*.csv)|*.csv",
                            .Multiselect = False,
                            .Tag = "Select Rabo Direct Securities Movement CSV file"}
                            If OFD.ShowDialog() = DialogResult.OK Then
                                ' Read from the users stock csv file
                                Using StockParser As New TextFieldParser(OFD.FileName) With {.HasFieldsEnclosedInQuotes = True, .Delimiters = New String() {",", ";"}}
                                    While Not StockParser.EndOfData
                                        fields = StockParser.ReadFields()
                                        ' Rows are kept only when field 1 is a d/M/yyyy date,
                                        ' which also skips the header line.
                                        If Date.TryParseExact(fields(1).Trim, "d/M/yyyy", NZCulture, System.Globalization.DateTimeStyles.None, rDate) Then
                                            qList.Add({rDate.ToShortDateString, fields(2).Trim, Decimal.Parse(fields(3).Trim, NumberStyles.Any, NZCulture).ToString, (Decimal.Parse(fields(4).Trim, NumberStyles.Any, NZCulture)).ToString, (Decimal.Parse(fields(5).Trim, NumberStyles.Any, NZCulture)).ToString})
                                        End If
                                    End While
                                End Using
                            End If
                        End Using
                    End If
                    ' Returns whatever was read; if the user cancels either prompt, the list is
                    ' empty.
                    Return qList
                Catch exc1 As Exception
                    MessageBox.Show("Error reading CSV file, please take note of error below for support." + vbCr + vbCr +
                                    exc1.Message, "Error loading Security Movements CSV file",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                MessageBox.Show("Unable to read file, please take note of error below for support." + vbCr + vbCr +
                                ex.Message, "Error loading Security Movements file",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
        ' Reached after any reported error, giving the caller an empty list so every queued trade
        ' goes to the manual grid.
        Return New List(Of String())
    End Function

End Class
