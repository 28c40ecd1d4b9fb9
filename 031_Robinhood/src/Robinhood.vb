' Imports a CSV trade history into a caller's transactions DataTable and keeps a securities
' DataTable in step with it, behind the IDynamic interface that also supplies the toolbar button.
' Gettrans picks a layout from the header row: an activity report with nine required columns, an
' app export whose header starts with "date", or an account statement whose header starts with
' "account". It builds one transaction row per data line and records each security in a different
' way per layout: through UpdateStock, through GetStock, or by adding a row directly. GetStock
' downloads instrument and quote JSON from a URL in the statement row and reads it into Rbnhd and
' Stquote. The updater list is shared between Gettrans and GetStock so that a repeated symbol
' skips the quote refresh, and Gettrans empties it when it finishes.
Imports System.Text
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Public Class Robinhood
    Implements IDynamic
    ''' <summary>
    ''' Recreated before each read because the instrument JSON and the quote JSON are read into
    ''' different types.
    ''' </summary>
    Private cmSer As Json.DataContractJsonSerializer = Nothing
    ''' <summary>
    ''' Holds the quote JSON. Because the class is Serializable, DataContractJsonSerializer matches
    ''' JSON keys to these field names. updated_at is later read with Date.Parse, and
    ''' last_trade_price is stored as text.
    ''' </summary>
    <Serializable()>
    Private Class Stquote
        Public updated_at As String = Nothing
        Public last_trade_price As String = Nothing
    End Class
    ''' <summary>
    ''' Holds the instrument JSON. A quote is fetched only when state is "active", quote holds the
    ''' URL of that quote, and name and bloomberg_unique fill new security rows.
    ''' </summary>
    <Serializable()>
    Public Class Rbnhd
        Public name As String = Nothing
        Public symbol As String = Nothing
        Public id As String = Nothing
        Public quote As String = Nothing
        Public bloomberg_unique As String = Nothing
        Public state As String = Nothing
    End Class
    ''' <summary>
    ''' Builds a fixed 140 by 40 image-only button. btName is put into Text, but it is not drawn
    ''' because DisplayStyle is Image and the tooltip is off.
    ''' </summary>
    Public Function GetButton(btName As String) As Windows.Forms.ToolStripButton Implements IDynamic.GetButton
        Return New Windows.Forms.ToolStripButton() With {.AutoSize = False, .Size = New Drawing.Size(140, 40), .Name = "Robinhood", .Text = btName, .ToolTipText = String.Empty, .AutoToolTip = False, .DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Image, .Image = My.Resources.robinhood9032, .ImageScaling = Windows.Forms.ToolStripItemImageScaling.None, .Tag = "Robinhood"}

    End Function
    ''' <summary>
    ''' Symbols already handled in the current import. GetStock skips its quote refresh for any
    ''' symbol in this list.
    ''' </summary>
    Private ReadOnly updater As New List(Of String)
    ''' <summary>
    ''' Clears tBox, fills retTable with transactions and adds or updates rows in stockTable. It
    ''' always returns False, so the outcome shows only in the tables and in the message boxes at
    ''' the end.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        Dim thisRow As DataRow = Nothing
        Dim errCount As Integer = 0
        ' Maps each header name to its field index, and every row is read through it. A header
        ' missing from the file raises KeyNotFoundException, which is counted as a row error where
        ' a Try surrounds the lookup.
        Dim cols As New Dictionary(Of String, Integer)
        Dim trnLines As New StringBuilder

        Dim lastDate As DateTime = Nothing
        ' Highest field index in the account header. Statement rows with fewer fields than this
        ' are skipped.
        Dim maxcol As Integer = 0
        ' A header row enters the activity-report branch only when it holds all nine of these
        ' names, in any order.
        Dim reqHeader = {"Activity Date", "Process Date", "Settle Date", "Instrument", "Description", "Trans Code", "Quantity", "Price", "Amount"}
        Dim columns As String() = Nothing
        Dim errList As New List(Of String)

        ' The third argument detects the encoding from a byte order mark. Quoted fields may
        ' contain commas and line feeds, and the multi-line Description text is split on those
        ' line feeds below.
        Using MyReader As New TextFieldParser(fpath, Encoding.GetEncoding("utf-8"), True) With {.TextFieldType = FieldType.Delimited, .Delimiters = New String() {","}, .HasFieldsEnclosedInQuotes = True}
            While Not (MyReader.EndOfData)
                columns = MyReader.ReadFields()
                If columns(0).Equals("account") Then ' new account statement
                    For Each colhdr As String In columns
                        If Not String.IsNullOrEmpty(colhdr) Then
                            ' cols is shared by every header row in the file and is never cleared.
                            ' A repeated name keeps its first column.
                            cols(colhdr) = Array.IndexOf(columns, colhdr)
                        End If

                    Next
                    maxcol = cols.Values.Max
                End If
                ' An account statement's rows are read by the "date" branch's row loop below.
                If columns.Intersect(reqHeader).Count = reqHeader.Length Then
                    ' Intersect drops duplicates, so the count reaches nine only when each
                    ' required name appears.
                    Dim dateCount As New Dictionary(Of Date, Integer)
                    Dim tDate As Date = Nothing
                    Dim sDate As Date = Nothing
                    retTable.Rows.Clear() ' ensure only one set of transactions per import

                    For Each colhdr As String In columns
                        If Not String.IsNullOrEmpty(colhdr) Then
                            cols(colhdr) = Array.IndexOf(columns, colhdr)
                        End If
                    Next

                    ' Every remaining line is read as a data row and the list is reversed, so the
                    ' per-day numbering runs from the bottom of the file upward.
                    Dim dataRows As List(Of String()) = New List(Of String())

                    While Not MyReader.EndOfData

                        dataRows.Add(MyReader.ReadFields())
                    End While
                    dataRows.Reverse()
                    Dim transactions As New List(Of DataRow)(dataRows.Count)
                    For Each trow As String() In dataRows
                        ' Rows whose Activity Date does not parse are skipped without being
                        ' counted as errors. M/d also accepts two-digit months and days.
                        If Date.TryParseExact(trow(cols("Activity Date")).Trim, {"M/d/yyyy", "M/dd/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, tDate) Then
                            Try
                                If dateCount.ContainsKey(tDate) Then
                                    dateCount(tDate) += 1
                                Else
                                    dateCount.Add(tDate, 1)
                                End If
                                thisRow = retTable.NewRow
                                thisRow("tDate") = tDate
                                ' If the settle date is blank or does not parse, the activity date
                                ' is used in its place.
                                thisRow("sDate") = If(Date.TryParseExact(trow(cols("Settle Date")).Trim, {"M/d/yyyy", "M/dd/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, sDate), sDate, tDate)
                                ' Because of the reversal, when two rows share a day and row A
                                ' comes before row B in the file, B ends in 001 and A ends in 002.
                                thisRow("FITID") = $"FITID{Format(tDate, "yyyyMMdd")}{dateCount(tDate):000}"

                                thisRow("Action") = trow(cols("Trans Code")).Trim
                                thisRow("OAction") = trow(cols("Trans Code")).Trim
                                ' Price and Total are stored as absolute values, so direction
                                ' comes only from Action. With NumberStyles.Any and en-US,
                                ' "($1,234.50)" parses to 1234.5.
                                thisRow("Price") = If(String.IsNullOrEmpty(trow(cols("Price"))), 0.0, Math.Abs(Double.Parse(trow(cols("Price")), NumberStyles.Any, New CultureInfo("en-US"))))
                                ' Units keeps the raw text, and a blank value becomes 0.
                                thisRow("Units") = If(String.IsNullOrEmpty(trow(cols("Quantity"))), 0, trow(cols("Quantity")))
                                thisRow("Total") = If(String.IsNullOrEmpty(trow(cols("Amount"))), 0.0, Math.Abs(Double.Parse(trow(cols("Amount")), NumberStyles.Any, New CultureInfo("en-US"))))
                                thisRow("Ticker") = trow(cols("Instrument")).Trim
                                ' Line feeds are replaced so the memo stays on one line.
                                thisRow("Memo") = trow(cols("Description")).Trim.Replace(vbLf, " ")
                                Dim stock = If(String.IsNullOrEmpty(thisRow("Ticker")), Nothing, CStr(thisRow("Ticker")).Trim)
                                If Not IsNothing(stock) Then
                                    Dim cusip = String.Empty
                                    Dim sdesc = String.Empty
                                    ' When the description has a CUSIP line, its last
                                    ' space-separated word becomes the identifier and the first
                                    ' description line becomes the name.
                                    If trow(cols("Description")).Contains("CUSIP") Then
                                        Dim lines = trow(cols("Description")).Split(ControlChars.Lf)
                                        cusip = lines.Where(Function(x) x.Trim.StartsWith("CUSIP")).First.Split(" "c).Last.Trim
                                        sdesc = trow(cols("Description")).Split(ControlChars.Lf).First.Trim
                                    ElseIf Not String.IsNullOrEmpty(trow(cols("Quantity")).Trim) Then
                                        Dim words = trow(cols("Description")).Split(" "c)
                                        Dim expiry As Date = Date.ParseExact(words(1).Trim, "M/d/yyyy", CultureInfo.InvariantCulture)
                                        Dim strike = Math.Abs(Double.Parse(words.Last, NumberStyles.Any, New CultureInfo("en-US")))

                                        ' For example, "XYZ <expiry> Call $45.00" gives XYZ, then
                                        ' the expiry as yyMMdd, then C, then 45 × 1000 padded to
                                        ' 00045000.
                                        stock = String.Format("{0}{1:yyMMdd}{2}{3:00000000}", words(0), expiry, If(words(2).Contains("Call"), "C", "P"), strike * 1000)
                                        sdesc = trow(cols("Description")).Trim

                                        thisRow("Ticker") = stock
                                        thisRow("dtExpire") = expiry
                                        thisRow("Option2") = strike
                                        ' An assignment code gets a " - Put" or " - Call" suffix,
                                        ' taken from whether the description contains "Put".
                                        If CStr(thisRow("Action")).Equals("OASGN") Then
                                            Dim actname = $"OASGN - {If(sdesc.Contains("Put"), "Put", "Call")}"
                                            thisRow("Action") = actname
                                            thisRow("OAction") = actname
                                        End If
                                    End If

                                    ' The values are, in order, symbol, description, CUSIP, price
                                    ' and settle date. For options the price is the strike. The
                                    ' return value is ignored.
                                    UpdateStock(stockTable:=stockTable, {stock, sdesc, cusip, CDec(If(IsDBNull(thisRow("Option2")), thisRow("Price"), thisRow("Option2"))), sDate})
                                End If
                                ' Rows are collected here first, and an exception anywhere above
                                ' only counts an error and drops that row.
                                transactions.Add(thisRow)
                            Catch ex As Exception
                                errCount += 1
                            End Try
                        End If

                    Next
                    ' Reversing again restores file order before the rows are added. A row that
                    ' fails to add is counted and the rest continue.
                    transactions.Reverse()
                    For Each r As DataRow In transactions
                        Try
                            retTable.Rows.Add(r)
                        Catch ex As Exception
                            errCount += 1
                        End Try
                    Next
                ElseIf columns(0).Equals("date") OrElse columns(0).Equals("account") Then ' new App format, or an account statement
                    For Each colhdr As String In columns
                        If Not String.IsNullOrEmpty(colhdr) Then
                            cols(colhdr) = Array.IndexOf(columns, colhdr)
                        End If
                    Next
                    Dim dateCount As New Dictionary(Of Date, Integer)

                    ' This loop reads to the end of the file. A row counts as an app row when a
                    ' time column exists and date plus time parse, and otherwise it is tried as a
                    ' statement row.
                    While Not MyReader.EndOfData
                        columns = MyReader.ReadFields()

                        If cols.ContainsKey("time") AndAlso Date.TryParseExact(String.Format("{0} {1}", columns(cols("date")).Trim, columns(cols("time")).Trim).Trim,
                                              {"M/d/yyyy h:mm:ss tt"},
                                          CultureInfo.InvariantCulture, DateTimeStyles.None, lastDate) Then

                            Try
                                Dim tickerSymbol As String
                                ' The counter is kept per day, as the ID holds only the day.
                                If dateCount.ContainsKey(lastDate.Date) Then
                                    dateCount(lastDate.Date) += 1
                                Else
                                    dateCount.Add(lastDate.Date, 1)
                                End If
                                thisRow = retTable.NewRow
                                thisRow("tDate") = lastDate
                                ' App rows have no settle date, so both dates use the trade time.
                                thisRow("sDate") = lastDate
                                thisRow("FITID") = $"FITID{Format(lastDate, "yyyyMMdd")}{dateCount(lastDate.Date):000}"

                                ' Price and Units stay as text here and are converted to Decimal
                                ' only in the Total sum. Non-numeric text throws and is counted.
                                thisRow("Price") = columns(cols("price"))
                                thisRow("Fees") = columns(cols("fees")).Trim

                                thisRow("Ticker") = columns(cols("symbol")).Trim

                                thisRow("Units") = columns(cols("quantity"))
                                thisRow("Action") = columns(cols("action")).Trim
                                thisRow("OAction") = columns(cols("action")).Trim
                                thisRow("Memo") = columns(cols("details")).Trim
                                ' Price times units plus fees, less fees for a sell. For example,
                                ' a buy of 3 at 10.50 with 0.05 fees gives 31.55.
                                thisRow("Total") = (CDec(thisRow("Price")) * CDec(thisRow("Units"))) + If(CStr(thisRow("Action")).ToLower.Contains("sell"), -CDec(thisRow("Fees")), CDec(thisRow("Fees")))

                                tickerSymbol = columns(cols("symbol")).Trim

                                If Not IsNothing(tickerSymbol) Then
                                    ' An unknown symbol gets a new security row that uses the
                                    ' symbol for its first three values, plus the trade price and
                                    ' time. An existing row is left unchanged. If the add fails,
                                    ' the symbol is listed as unresolved, but the transaction is
                                    ' still kept.
                                    If IsNothing(stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").Equals(tickerSymbol)).FirstOrDefault) Then
                                        Try
                                            Dim newTicker = stockTable.NewRow
                                            newTicker.ItemArray = {tickerSymbol, tickerSymbol, tickerSymbol, columns(cols("price")), lastDate}
                                            stockTable.Rows.Add(newTicker)
                                        Catch ex As Exception
                                            If Not errList.Contains(columns(cols("symbol")).Trim) Then
                                                errList.Add(columns(cols("symbol")).Trim)
                                            End If
                                        End Try
                                    End If
                                End If
                                retTable.Rows.Add(thisRow)
                                ' The symbol is recorded so that later statement rows for it skip
                                ' the quote download in GetStock.
                                If Not IsDBNull(thisRow("Ticker")) Then
                                    If Not updater.Contains(CStr(thisRow("Ticker"))) Then
                                        updater.Add(CStr(thisRow("Ticker")))
                                    End If
                                End If

                            Catch ex As Exception
                                errCount += 1
                            End Try
                        Else
                            Dim tDate As Date = Nothing
                            ' A statement row needs enough fields, a settlement date in yyyy-M-d
                            ' or yyyy/M/d, and a created_at that parses under the current culture.
                            ' Other rows are skipped silently.
                            If columns.Count >= maxcol AndAlso Not String.IsNullOrEmpty(columns(cols("settlement_date")).Trim) AndAlso Date.TryParse(columns(cols("created_at")).Trim, tDate) AndAlso
                                    Date.TryParseExact(columns(cols("settlement_date")).Trim, {"yyyy-M-d", "yyyy/M/d"},
                                                   CultureInfo.InvariantCulture, DateTimeStyles.None, lastDate) Then
                                Try
                                    thisRow = retTable.NewRow
                                    thisRow("tDate") = tDate
                                    thisRow("sDate") = lastDate
                                    ' The FITID comes from the row's own id, so no per-day counter
                                    ' is used here.
                                    thisRow("FITID") = columns(cols("id"))
                                    thisRow("Price") = columns(cols("price"))
                                    thisRow("Fees") = columns(cols("fees")).Trim

                                    thisRow("Ticker") = columns(cols("symbol")).Trim

                                    thisRow("Units") = columns(cols("quantity"))
                                    thisRow("OAction") = columns(cols("side")).Trim
                                    ' A buy adds fees and a sell subtracts them: a sell of 2 at 20
                                    ' with a fee of 1 totals 39. Any other side adds the fees and
                                    ' keeps its own text as Action.
                                    If {"buy", "sell"}.Contains(CStr(columns(cols("side")))) Then
                                        thisRow("Total") = (CDec(thisRow("Price")) * CDec(thisRow("Units"))) + If(columns(cols("side")).Trim.Equals("buy"), CDec(thisRow("Fees")), (CDec(thisRow("Fees")) * (-1)))
                                        thisRow("Action") = If(columns(cols("side")).Trim.Equals("buy"), "Stock - Buy", "Stock - Sell")
                                    Else
                                        thisRow("Total") = (CDec(thisRow("Price")) * CDec(thisRow("Units"))) + CDec(thisRow("Fees"))
                                        thisRow("Action") = columns(cols("side")).Trim
                                    End If

                                    ' The values are symbol, settlement date, price text and
                                    ' instrument URL. When GetStock fails, the transaction is
                                    ' dropped and its symbol is listed as unresolved.
                                    If GetStock(stockTable, {columns(cols("symbol")).Trim, lastDate, columns(cols("price")).Trim, columns(cols("instrument")).Trim}) Then
                                        retTable.Rows.Add(thisRow)
                                    Else
                                        errList.Add(columns(cols("symbol")).Trim)
                                    End If

                                    If Not IsDBNull(thisRow("Ticker")) Then
                                        If Not updater.Contains(CStr(thisRow("Ticker"))) Then
                                            updater.Add(CStr(thisRow("Ticker")))
                                        End If
                                    End If

                                Catch ex As Exception
                                    errCount += 1
                                End Try
                            End If
                        End If
                    End While
                    ' The inner loop has consumed the file, so this also ends the outer loop.
                    Exit While
                End If
            End While
        End Using

        If errList.Count > 0 Then
            ' Distinct lists each symbol once.
            MessageBox.Show($"Could not resolve {errList.Count} stocks (listed below). Ensure you are connected to the internet.{vbNewLine & vbNewLine}{String.Join(", ", errList.Distinct.ToArray)}", "Error resolving stocks", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Parse errors are reported only when nothing was imported at all.
        If errCount > 0 AndAlso retTable.Rows.Count = 0 Then
            MessageBox.Show($"Error parsing {errCount} transaction rows.{vbNewLine}The file format may have changed from the expected one, please send new format to support via website.", "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Emptied so that the next import refreshes quotes again.
        updater.Clear()
        Return False
    End Function
    ''' <summary>
    ''' Looks up the security by exact ticker text. It then fills in a missing name, adds a new row,
    ''' or raises the stored price. Every exception is swallowed and the result is always True.
    ''' </summary>
    Private Shared Function UpdateStock(stockTable As DataTable, stockDes() As Object) As Boolean
        Try
            Dim currstock As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").ToString = CStr(stockDes(0))).FirstOrDefault
            If Not IsNothing(currstock) Then
                ' A name equal to the ticker is what the app-export branch writes, so that name is
                ' replaced by the description; any other name is kept.
                If (currstock("Ticker").Equals(currstock("Name"))) Then
                    currstock.BeginEdit()
                    currstock("Name") = stockDes(1)
                    currstock.EndEdit()
                End If
            End If
            If IsNothing(currstock) Then
                ' The number is one more than the highest existing generated identifier. With
                ' "iCreateOFX0007" present the next is 8, which gives iCreateOFX0008; with none
                ' present the next is 1.
                Dim tickerno As Integer = (stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max) + 1
                Dim newTicker = stockTable.NewRow
                newTicker.ItemArray = {stockDes(0), stockDes(1), If(String.IsNullOrEmpty(stockDes(2)), $"iCreateOFX{tickerno:0000}", stockDes(2)), stockDes(3), stockDes(4)}
                stockTable.Rows.Add(newTicker)
            Else
                ' AndAlso binds tighter than OrElse. The price updates when the date is newer and
                ' the price is positive, or when the stored price is zero or less and the new
                ' price is positive. So a stored 0 becomes 12.5 even when the new date is older.
                If (CDate(stockDes(4)).ToOADate > (CDate(currstock("PriceDate")).ToOADate)) AndAlso (CDbl(stockDes(3)) > 0) OrElse (CDbl(currstock("Price")) <= 0.0 AndAlso CDbl(stockDes(3)) > 0) Then
                    currstock.BeginEdit()
                    currstock("Price") = CStr(stockDes(3))
                    currstock("PriceDate") = CDate(stockDes(4))
                    currstock.EndEdit()
                End If
            End If
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns False only when a new symbol cannot be resolved online. For a known symbol it may
    ''' refresh the quote and then keeps the newer of the stored price and the transaction price.
    ''' ticker is changed in place.
    ''' </summary>
    Private Function GetStock(stocks As DataTable, ticker() As Object) As Boolean
        Try
            Dim stockrow = stocks.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").ToString = CStr(ticker(0))).FirstOrDefault
            Dim instrument As Rbnhd = Nothing
            Dim newquote As Stquote = Nothing
            Dim result As String = Nothing
            If IsNothing(stockrow) Then
                Try
                    Dim newstockrow As DataRow
                    Using webClient As New WebClient
                        ' ticker(3) is the instrument URL. The response is decoded as ASCII and
                        ' written through a StreamWriter into a MemoryStream, which is rewound so
                        ' the serializer reads from the start.
                        result = Encoding.ASCII.GetString(webClient.DownloadData(New Uri(ticker(3))))
                        Using xstream As New MemoryStream
                            Using xwriter As New StreamWriter(xstream)
                                xwriter.Write(result)
                                xwriter.Flush()
                                xstream.Position = 0
                                cmSer = New Json.DataContractJsonSerializer(GetType(Rbnhd))
                                instrument = CType(cmSer.ReadObject(xstream), Rbnhd)
                                ' For an instrument that is not active, no quote is fetched, and
                                ' the new row takes the transaction's price and date.
                                If instrument.state.Equals("active") Then
                                    result = Encoding.ASCII.GetString(webClient.DownloadData(New Uri(instrument.quote)))
                                    ' SetLength(0) also moves the position to 0, so the quote JSON
                                    ' replaces the instrument JSON in the same stream.
                                    xstream.SetLength(0)
                                    xwriter.Write(result)
                                    xwriter.Flush()
                                    xstream.Position = 0
                                    cmSer = New Json.DataContractJsonSerializer(GetType(Stquote))
                                    newquote = CType(cmSer.ReadObject(xstream), Stquote)
                                End If
                            End Using
                        End Using
                    End Using
                    newstockrow = stocks.NewRow
                    ' The values are symbol, instrument name, bloomberg_unique, price and price
                    ' date, with the quote taking priority over the transaction values.
                    newstockrow.ItemArray = {CStr(ticker(0)), instrument.name, instrument.bloomberg_unique,
                        If(IsNothing(newquote), CStr(ticker(2)), newquote.last_trade_price),
                            If(IsNothing(newquote), CDate(ticker(1)), Date.Parse(newquote.updated_at))}
                    stocks.Rows.Add(newstockrow)
                    instrument = Nothing
                Catch ex As Exception
                    ' Any network, JSON or missing-field failure returns False, and the caller
                    ' then drops the transaction.
                    Return False
                End Try
                Return True
            Else
                Try
                    ' A quote is fetched for a known symbol only once per import, and only when
                    ' its stored price date is before today.
                    If Not updater.Contains(CStr(ticker(0))) Then

                        If (CDate(stockrow("PriceDate")).ToOADate < Date.Today.ToOADate) Then
                            Try
                                Using webClient As New WebClient
                                    result = Encoding.ASCII.GetString(webClient.DownloadData(New Uri(ticker(3))))
                                    Using xstream As New MemoryStream
                                        Using xwriter As New StreamWriter(xstream)
                                            xwriter.Write(result)
                                            xwriter.Flush()
                                            xstream.Position = 0
                                            cmSer = New Json.DataContractJsonSerializer(GetType(Rbnhd))
                                            instrument = CType(cmSer.ReadObject(xstream), Rbnhd)
                                            If instrument.state.Equals("active") Then
                                                result = Encoding.ASCII.GetString(webClient.DownloadData(New Uri(instrument.quote)))
                                                xstream.SetLength(0)
                                                xwriter.Write(result)
                                                xwriter.Flush()
                                                xstream.Position = 0
                                                cmSer = New Json.DataContractJsonSerializer(GetType(Stquote))
                                                newquote = CType(cmSer.ReadObject(xstream), Stquote)
                                                ' The quote overwrites the transaction's date and
                                                ' price, so the comparison below uses the quote. A
                                                ' failed download leaves the transaction values in
                                                ' place.
                                                ticker(1) = Date.Parse(newquote.updated_at)
                                                ticker(2) = newquote.last_trade_price
                                            End If
                                        End Using
                                    End Using
                                End Using
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    ' The stored price changes only for a strictly newer date. For example, a row
                    ' already dated today is not fetched, and an older trade date leaves it
                    ' unchanged.
                    If CDate(ticker(1)).ToOADate > (CDate(stockrow("PriceDate")).ToOADate) Then
                        stockrow.BeginEdit()
                        stockrow("Price") = CStr(ticker(2))
                        stockrow("PriceDate") = CDate(ticker(1))
                        stockrow.EndEdit()
                    End If
                Catch ex As Exception
                    ' Errors on a known symbol still return True, so the transaction is imported.
                    Return True
                End Try
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
