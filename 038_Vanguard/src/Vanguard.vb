' Reads a comma-separated account export into a caller-supplied transaction table and keeps a
' securities table up to date. Gettrans skips rows until it meets a recognised header row, then
' hands the rest of the file to the parser for that header. Each parser fills retTable rows with
' dates, FITID, memo, ticker, units, price, total and action, and gathers StockID values that
' UpdateStock adds to or refreshes in stockTable. Abbr and the Ticker dialog supply tickers for
' funds that stockTable does not know by name. The tBox control serves as an error log, and its
' Tag holds the first account number seen.
Imports System.Globalization
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
''' <summary>
''' Implements IDynamic through GetButton and Gettrans. UpdateStock is public and is also what
''' Gettrans uses to write collected securities back into stockTable.
''' </summary>
Public Class Vanguard
    Implements IDynamic
    ''' <summary>
    ''' Carries one security between parsing and UpdateStock. Because it is a structure, a copy
    ''' taken from a List changes only itself, so the code writes each edited copy back by index or
    ''' into a new list before the change counts.
    ''' </summary>
    Public Structure StockID
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As DateTime
        Public xCUSIP As String
    End Structure

    ''' <summary>
    ''' Builds a fixed 140×40 toolbar button that shows only the embedded image. btName becomes the
    ''' Text, which the image-only display style keeps off screen. Name and Tag are fixed strings.
    ''' </summary>
    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {.AutoSize = False, .Size = New System.Drawing.Size(140, 40), .Name = "Vanguard", .Text = btName, .ToolTipText = String.Empty, .AutoToolTip = False, .DisplayStyle = ToolStripItemDisplayStyle.Image, .Image = My.Resources.vanguard90, .ImageScaling = ToolStripItemImageScaling.None, .Tag = "Vanguard"}
    End Function
    ''' <summary>
    ''' Returns the upper-cased first character of each delimiter-separated piece, so "Total Bond
    ''' Market" gives "TBM". An empty piece, such as one produced by two delimiters in a row, makes
    ''' Substring throw.
    ''' </summary>
    Private Function Abbr(ByVal input As String, Optional delimiter As String = " ")

        Dim Result As New StringBuilder
        Dim words = input.Split(delimiter).ToList()
        words.ForEach(Sub(word As String)
                          Result.Append(word.Substring(0, 1).ToUpper)
                      End Sub)

        Return Result.ToString
    End Function
    ''' <summary>
    ''' Clears tBox, then reads fpath row by row. Every branch that handles a header reads on to the
    ''' end of the file, so at most one branch runs per call. retTable keeps its schema but loses
    ''' its earlier rows, and stockTable rows are added or updated in place. Failures inside the
    ''' per-row Try blocks are collected in errors and reported at the end. Every path that
    ''' completes returns False.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        Dim errors As New Text.StringBuilder

        ' Using disposes the parser and closes the file even when a parse exception escapes
        ' Gettrans.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(fpath)
            Dim CurrentFields As String()
            Dim drow As DataRow = Nothing
            Dim amnt As Decimal = 0.0
            MyReader.TextFieldType = FieldType.Delimited
            MyReader.Delimiters = New String() {","}
            MyReader.HasFieldsEnclosedInQuotes = True
            Dim ColumnMap As New Dictionary(Of String, Integer) From {{"Total", 7}, {"Price", 5}, {"Action", 1}, {"Units", 4}, {"Memo", 2}, {"Ticker", 2}}
            Dim stockName As String()
            ' Counts rows per trade date across the file. The running count becomes the
            ' three-digit FITID suffix, so the first row on a day ends in 001 and the second in
            ' 002.
            Dim dupDict As New Dictionary(Of Date, Integer)
            ' Names of all securities already in stockTable, taken once before parsing. The
            ' investment-table branch compares tickers against this list.
            stockName = stockTable.Rows.Cast(Of DataRow)().Select(Function(x) CType(x("Name"), String)).ToArray()
            Dim dDate As Date
            ' Tickers first met in this file by the investment-table branch. Later rows for the
            ' same ticker then update the pending StockID instead of adding another.
            Dim symArray As New List(Of String)
            ' Each array is a header signature. A row is treated as that header when it contains
            ' every listed name, in any order and possibly alongside other columns.
            Dim invstTable As String() = {"Date", "Transaction", "InvestmentName", "Ticker", "Amount", "Price", "Shares", "Memo"}
            Dim mTable1 As String() = {"Fund Account Number", "Fund Name", "Price", "Shares", "Total Value"}
            Dim mTable2 As String() = {"Fund Account Number", "Fund Name", "Price", "Shares", "Total Value"}
            Dim mTable3 As String() = {"Account Number", "Trade Date", "Settlement Date", "Transaction Type", "Transaction Description", "Investment Name", "Symbol", "Shares", "Share Price", "Principal Amount", "Commissions and Fees", "Net Amount", "Accrued Interest", "Account Type"}
            ' New or repriced securities gathered by the holdings-based branches and the
            ' investment-table branch, and passed to UpdateStock at the end of each.
            Dim tickers As New List(Of StockID)
            CurrentFields = New String() {}
            Dim CountID As Integer
            Dim sec As StockID
            ' A fixed en-US culture, so currency symbols, thousands separators and the decimal
            ' point are read the same way on any machine.
            Dim ci As New CultureInfo("en-US")
            ' Pre-header loop: rows are read until one matches a known header, and the branch that
            ' handles it then reads to the end of the file.
            While Not MyReader.EndOfData
                CurrentFields = MyReader.ReadFields()
                ' A blank leading field marks a title or spacer row, and such rows are skipped
                ' before any header matching.
                If String.IsNullOrEmpty(CurrentFields.First) Then
                    Continue While
                End If

                ' A row starts the first layout if it holds all fourteen mTable3 names, or all six
                ' names of the shorter list among its non-empty fields. Intersect removes
                ' duplicates, so a repeated name counts once. Any other row is tried against the
                ' remaining headers at othertable.
                If mTable3.Intersect(CurrentFields).Count <> mTable3.Count Then
                    If CurrentFields.Where(Function(x) Not String.IsNullOrEmpty(x)).Intersect("Account Number,Investment Name,Symbol,Shares,Share Price,Total Value".Split(",")).Count <> 6 Then
                        GoTo othertable
                    End If
                End If

                ' Rows are built in a clone of retTable's schema and merged only after the whole
                ' file is read, so retTable is untouched if reading throws midway.
                Dim ftable As DataTable = retTable.Clone
                ' Holds one StockID per ticker seen in this layout, with the price taken from the
                ' row that has the latest trade date.
                Dim tickerList As New List(Of StockID)()
                ' BeginLoadData suspends constraint and index upkeep while rows are added. The
                ' Finally block restores it even if a row throws.
                ftable.BeginLoadData()
                Try
                    ' Reads every remaining row. Only rows whose second field is a date in one of
                    ' the accepted formats become transactions, so any other row, including a
                    ' later header line, is skipped.
                    While Not MyReader.EndOfData
                        CurrentFields = MyReader.ReadFields()

                        ' The length check comes first, so a one-field row cannot make
                        ' CurrentFields(1) throw. The accepted formats are month-first with
                        ' slashes and year-first with dashes, each allowing one- or two-digit
                        ' month and day.
                        If CurrentFields IsNot Nothing AndAlso
                            CurrentFields.Length >= 2 AndAlso
                            Date.TryParseExact(CurrentFields(1).Trim, {"M/d/yyyy", "yyyy-M-d", "yyyy-M-dd"}, Nothing, DateTimeStyles.None, dDate) Then
                            ' tBox.Clear does not reset Tag, so the account number is recorded
                            ' only when no earlier row or earlier call has set it.
                            If tBox.Tag Is Nothing Then
                                tBox.Tag = $"AC:{CurrentFields(0).Trim}"
                            End If
                            ' Rows whose investment name is CASH are left out of the security
                            ' list, but they still become transactions below.
                            If CurrentFields.Length > 6 AndAlso
                                Not CurrentFields(5).Trim.Equals("CASH") Then
                                Dim FilterTicker As String = CurrentFields(6).Trim
                                Dim xLastPrice As Double
                                xLastPrice = 0.0
                                ' A missing or unreadable price leaves xLastPrice at 0, because
                                ' TryParse sets its output to zero on failure.
                                Double.TryParse(If(CurrentFields.Length > 8, CurrentFields(8).Trim, String.Empty), NumberStyles.Currency, ci, xLastPrice)
                                ' FirstOrDefault on a structure yields a StockID whose xTicker is
                                ' Nothing when there is no match, and the next test uses that to
                                ' detect a new ticker. Matching ignores case.
                                Dim foundID As StockID = tickerList.Where(Function(x) x.xTicker.Equals(FilterTicker, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                                If foundID.xTicker Is Nothing OrElse foundID.xTicker = String.Empty Then

                                    tickerList.Add(New StockID With {.xTicker = FilterTicker, .xName = CurrentFields(5).Trim, .xPriceDate = dDate, .xPrice = xLastPrice})
                                Else
                                    ' Only a strictly later trade date replaces the stored price.
                                    ' Among several rows for one ticker the latest date wins, and
                                    ' on a tie the first row read keeps its price.
                                    If foundID.xPriceDate.ToOADate < dDate.ToOADate Then
                                        ' IndexOf compares structures by value, so it finds the
                                        ' still-unchanged element equal to foundID. The edited
                                        ' copy is then written back at that index, because
                                        ' changing foundID alone would not alter the list.
                                        Dim foundIndex As Integer = tickerList.IndexOf(foundID)
                                        foundID.xPriceDate = dDate
                                        foundID.xPrice = xLastPrice
                                        tickerList(foundIndex) = foundID
                                    End If
                                End If
                            End If

                            If dupDict.ContainsKey(dDate) Then
                                dupDict(dDate) += 1
                            Else
                                dupDict.Add(dDate, 1)
                            End If

                            Dim nRow As DataRow = ftable.NewRow
                            nRow("tDate") = dDate.ToShortDateString

                            Dim settleDate As Date
                            ' The settlement date falls back to the trade date when field 2 is
                            ' missing or not in an accepted format.
                            If Date.TryParseExact(If(CurrentFields.Length > 2, CurrentFields(2).Trim, String.Empty), {"M/d/yyyy", "yyyy-M-d", "yyyy-M-dd"}, Nothing, DateTimeStyles.None, settleDate) Then

                                nRow("sDate") = (settleDate.ToShortDateString)
                            Else
                                nRow("sDate") = (dDate.ToShortDateString)
                            End If
                            ' For example, the third row on a given day gets FITID, then the date
                            ' as yyyyMMdd, then 003.
                            nRow("FITID") = $"FITID{dDate:yyyyMMdd}{dupDict(dDate):D3}"

                            Dim fundName As String = If(CurrentFields.Length > 5, CurrentFields(5).Trim, String.Empty)
                            Dim description As String = If(CurrentFields.Length > 4, CurrentFields(4).Trim, String.Empty)
                            ' Joins fund and description, then strips spaces and stray dashes.
                            ' With an empty fund, " - Buy" becomes "Buy"; with both parts empty,
                            ' the memo is an empty string.
                            nRow("Memo") = $"{fundName} - {description}".Trim.Trim("-"c).Trim
                            nRow("Ticker") = If(CurrentFields.Length > 6, CurrentFields(6).Trim, String.Empty) 'ticker
                            Dim xUnits As Decimal = 0.0
                            ' Units accept only a sign and a decimal point. A value written with a
                            ' thousands separator or in parentheses fails to parse and becomes 0.
                            Decimal.TryParse(If(CurrentFields.Length > 7, CurrentFields(7).Trim, String.Empty), NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, ci, xUnits)
                            nRow("Units") = xUnits

                            Dim xPrice As Decimal = 0.0
                            ' Price, fees and total use the Currency style, which also accepts a
                            ' currency symbol, thousands separators and parentheses for negative
                            ' values.
                            Decimal.TryParse(If(CurrentFields.Length > 8, CurrentFields(8).Trim, String.Empty), NumberStyles.Currency, ci, xPrice)
                            nRow("Price") = xPrice

                            Dim xFees As Double
                            xFees = 0.0
                            Double.TryParse(If(CurrentFields.Length > 10, CurrentFields(10).Trim, String.Empty), NumberStyles.Currency, ci, xFees)
                            nRow("Fees") = xFees

                            Dim xTotal As Double = 0.0
                            Double.TryParse(If(CurrentFields.Length > 9, CurrentFields(9).Trim, String.Empty), NumberStyles.Currency, ci, xTotal)
                            nRow("Total") = xTotal

                            ' For descriptions starting with "sweep" the unit count is replaced by
                            ' the total, so a total of 25.00 gives 25.00 units.
                            If CurrentFields.Length > 4 AndAlso CurrentFields(4).StartsWith("sweep", StringComparison.CurrentCultureIgnoreCase) Then
                                nRow("Units") = nRow("Total")
                            End If
                            ' Five-character tickers ending in X get their action prefixed with
                            ' MF_: a description of Buy on such a ticker becomes MF_Buy. Other
                            ' rows keep the description as it is.
                            Dim addendum As Boolean = False
                            If CurrentFields.Length > 6 Then
                                Dim addTicker As String = CurrentFields(6).Trim
                                addendum = addTicker.Length = 5 AndAlso addTicker.EndsWith("X")
                            End If
                            Dim act As String = If(CurrentFields.Length > 4, CurrentFields(4).Trim, String.Empty)
                            nRow("OAction") = $"{If(addendum, "MF_", String.Empty)}{act}"
                            ' Action starts as a copy of OAction, since this layout does no
                            ' mapping of its own.
                            nRow("Action") = nRow("OAction")

                            ftable.Rows.Add(nRow)
                        End If
                    End While
                Finally
                    ftable.EndLoadData()
                End Try
                ' retTable is emptied only now, after the whole file has parsed, and Merge then
                ' copies the new rows in.
                retTable.BeginLoadData()
                Try

                    retTable.Rows.Clear()

                    retTable.Merge(ftable)
                Finally
                    retTable.EndLoadData()
                End Try
                ' Skipped when the file had no non-cash security rows, which leaves stockTable as
                ' it was.
                If tickerList.Count > 0 Then
                    UpdateStock(stockTable, tickerList)
                End If
                ' Jumps past the other layouts. The inner loop has already reached the end of the
                ' file, so the outer loop ends as well.
                GoTo cont
othertable:
                ' Holdings-first layout: a block of fund rows under this header is followed by
                ' transaction rows, and the two are read in separate passes below.
                If mTable2.Intersect(CurrentFields).Count = mTable2.Count Then
                    retTable.Rows.Clear()
                    Dim symList As New List(Of String)()
                    Dim DatesByFund As New Dictionary(Of String, DateTime)
                    ' The first pass reads fund rows until a blank account field or the next
                    ' Account Number header. Known funds get their price updated in stockTable
                    ' directly, while unknown ones are queued for the ticker dialog with an Abbr
                    ' ticker as fallback. This loop has no Try, so an unreadable price throws out
                    ' of Gettrans.
                    While Not MyReader.EndOfData
                        CurrentFields = MyReader.ReadFields()
                        If String.IsNullOrEmpty(CurrentFields(0).Trim) OrElse
                            CurrentFields(0).Trim.Equals("Account Number") Then
                            Exit While
                        End If
                        If IsNothing(tBox.Tag) Then
                            tBox.Tag = $"AC:{CurrentFields(0).Trim}"
                        End If

                        Dim ddrv As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Name").Equals(CurrentFields(1).Trim)).FirstOrDefault

                        If IsNothing(ddrv) Then
                            symList.Add(CurrentFields(1).Trim)
                            tickers.Add(New StockID With {.xTicker = Abbr(CurrentFields(1).Trim), .xName = CurrentFields(1).Trim, .xPrice = Double.Parse(CurrentFields(2).Trim, NumberStyles.Currency, ci)})
                        Else
                            ddrv.Item("Price") = Double.Parse(CurrentFields(2).Trim, NumberStyles.Currency, ci)
                        End If
                    End While
                    ' Second pass: rows whose trade date matches M/dd/yyyy exactly become
                    ' transactions, which requires a two-digit day. Any other row, including the
                    ' header, is passed over.
                    While Not MyReader.EndOfData
                        CurrentFields = MyReader.ReadFields()
                        If Date.TryParseExact(CurrentFields(1).Trim, "M/dd/yyyy", Nothing, DateTimeStyles.None, dDate) Then
                            Try
                                If dupDict.ContainsKey(dDate) Then
                                    dupDict(dDate) += 1
                                Else
                                    dupDict.Add(dDate, 1)
                                End If
                                ' Keeps the first trade date met for each investment name, which
                                ' later becomes the price date of a newly added fund.
                                If Not DatesByFund.ContainsKey(CurrentFields(5).Trim) Then
                                    DatesByFund.Add(CurrentFields(5).Trim, dDate)
                                End If
                                drow = retTable.NewRow
                                drow("tDate") = dDate.ToShortDateString
                                drow("sDate") = (Date.ParseExact(CurrentFields(2).Trim, "M/dd/yyyy", Nothing, DateTimeStyles.None)).ToShortDateString
                                drow("FITID") = $"FITID{dDate:yyyyMMdd}{dupDict(dDate):D3}"
                                drow("Memo") = $"{CurrentFields(5).Trim} - {CurrentFields(4).Trim}".Trim.Trim("-"c).Trim
                                drow("Ticker") = Abbr(CurrentFields(5).Trim)
                                drow("Units") = Decimal.Parse(CurrentFields(7).Trim, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, ci)
                                drow("Price") = Decimal.Parse(CurrentFields(6).Trim, NumberStyles.Currency, ci)
                                ' Fees are field 8 minus field 9, so 100.00 and 98.50 give 1.50.
                                ' Total is field 8.
                                drow("Fees") = Double.Parse(CurrentFields(8).Trim, NumberStyles.Currency, ci) - Double.Parse(CurrentFields(9).Trim, NumberStyles.Currency, ci)
                                drow("Total") = Double.Parse(CurrentFields(8).Trim, NumberStyles.Currency, ci)
                                ' Maps the transaction type to fixed action names, and capital
                                ' gains also set Option. A reinvestment is a Sell when its total
                                ' is positive and a Buy otherwise, so -50.00 gives Buy. Unlisted
                                ' types pass through unchanged.
                                Select Case CurrentFields(3).Trim
                                    Case "Capital gain (LT)"
                                        drow("Action") = "Mutual Fund - CG Long"
                                        drow("Option") = "CGLONG"
                                    Case "Capital gain (ST)"
                                        drow("Action") = "Mutual Fund - CG Short"
                                        drow("Option") = "CGSHORT"
                                    Case "Reinvestment", "Reinvestment (LT gain)", "Reinvestment (ST gain)"
                                        drow("Action") = $"Mutual Fund - {If(drow("Total") > 0, "Sell", "Buy")}"
                                    Case "Dividend"
                                        drow("Action") = "Mutual Fund - DIV Income"
                                    Case "Contribution", "Rollover (incoming)"
                                        drow("Action") = "Cash Deposit"
                                    Case Else
                                        drow("Action") = CurrentFields(3).Trim
                                End Select
                                drow("OAction") = CurrentFields(3).Trim
                                retTable.Rows.Add(drow)

                            Catch ex As Exception
                                ' A row that fails is logged with the message and its fields, then
                                ' skipped. Its dupDict count was already taken, so the next row on
                                ' that date still gets a higher suffix.
                                errors.Append(ex.Message + vbNewLine + String.Join(", ", CurrentFields) + vbNewLine + vbNewLine)
                            End Try

                        End If
                    End While
                    ' Runs only when unknown funds were found, and each entry handed to the dialog
                    ' starts as the name followed by a comma. Afterwards each entry is split at
                    ' the comma. The part after it becomes the ticker, or Abbr of the name when
                    ' that part is blank.
                    If symList.Count > 0 Then
                        Dim symValues As String() = symList.Select(Function(s) $"{s},").ToArray
                        Using ifrm As New Ticker With {.ShowIcon = False, .dsource = symValues, .StartPosition = FormStartPosition.CenterParent}
                            ifrm.ShowDialog()
                            Dim MemoParts() As String
                            Dim tList As New List(Of StockID)
                            ' The loop works on copies of the structures. tList collects the
                            ' edited copies and then replaces tickers, so a fund whose name
                            ' matches no entry is left out of the update.
                            For Each CurrentStock As StockID In tickers
                                For Each item As String In symValues
                                    MemoParts = item.Split(","c)
                                    If CurrentStock.xName.Equals(MemoParts.First.Trim) Then
                                        CurrentStock.xTicker = If(String.IsNullOrEmpty(MemoParts.Last.Trim), Abbr(MemoParts.First.Trim, " "), MemoParts.Last.Trim)
                                        ' The price date is the fund's first trade date from
                                        ' DatesByFund, or the current time when the fund had no
                                        ' transactions.
                                        CurrentStock.xPriceDate = DatesByFund.Keys.Where(Function(x) CurrentStock.xName = x).Select(Function(x) DatesByFund(x)).DefaultIfEmpty(DateTime.Now).FirstOrDefault
                                        tList.Add(CurrentStock)
                                        Try
                                            ' Rows whose memo text before the first dash equals
                                            ' the fund name get the chosen ticker in place of the
                                            ' Abbr value set earlier. ToArray takes a snapshot
                                            ' before the rows are edited.
                                            For Each dr As DataRow In retTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Memo")).Split("-"c).First.Trim.Equals(MemoParts.First.Trim)).ToArray
                                                dr("Ticker") = CurrentStock.xTicker
                                            Next
                                        Catch ex As Exception
                                            errors.Append(ex.Message + vbNewLine + String.Join(", ", CurrentFields) + vbNewLine + vbNewLine)
                                        End Try
                                        Exit For

                                    End If
                                Next
                            Next
                            tickers = tList
                        End Using
                    End If

                    ' Runs even with an empty list, in which case UpdateStock changes nothing.
                    UpdateStock(stockTable, tickers)

                ElseIf mTable1.Intersect(CurrentFields).Count = mTable1.Count Then
                    retTable.Rows.Clear()
                    Dim stkRow As DataRow
                    Dim newFunds As New List(Of String)
                    Dim knownFunds As New List(Of String)
                    ' Fund rows directly follow the header, and reading stops at the first row
                    ' with a blank account field. Unknown funds are queued with their price and no
                    ' ticker yet. Known funds are repriced in stockTable and kept for the name
                    ' matching below.
                    While True
                        CurrentFields = MyReader.ReadFields()
                        If String.IsNullOrEmpty(CurrentFields(0).Trim) Then
                            Exit While
                        End If
                        stkRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Name").Equals(CurrentFields(1).Trim)).FirstOrDefault
                        If IsNothing(stkRow) Then
                            newFunds.Add(CurrentFields(1).Trim)
                            ' Parsed with the default number style, so a currency symbol in the
                            ' price makes it throw.
                            tickers.Add(New StockID With {.xName = CurrentFields(1).Trim, .xPrice = Double.Parse(CurrentFields(2).Trim, ci)})
                        Else
                            stkRow("Price") = Double.Parse(CurrentFields(2).Trim, ci)
                            knownFunds.Add(CurrentFields(1).Trim)
                        End If
                    End While
                    ' Header signature for the transaction block that follows the fund rows.
                    ' ColumnMap is reassigned to that layout's field positions.
                    Dim table2() As String = {"Account Number", "Trade Date", "Process Date", "Transaction Type", "Transaction Description", "Investment Name", "Share Price", "Shares", "Gross Amount", "Net Amount"}
                    ColumnMap = New Dictionary(Of String, Integer) From {{"tDate", 1}, {"sDate", 2}, {"Action", 4}, {"Memo", 5}, {"Price", 6}, {"Units", 7}, {"Total", 8}}
                    Dim fundText As String
                    Dim DatesByName As New Dictionary(Of String, DateTime)
                    Dim heldRows As New List(Of String())
                    ' The outer loop skips rows until the transaction header, and the inner loop
                    ' then reads the rest of the file. Continue While applies to the inner loop,
                    ' so blank rows do not end the block.
                    While Not MyReader.EndOfData
                        CurrentFields = MyReader.ReadFields()
                        If String.IsNullOrEmpty(CurrentFields.First) OrElse table2.Intersect(CurrentFields).Count <> table2.Count Then
                            Continue While
                        End If
                        While Not MyReader.EndOfData

                            CurrentFields = MyReader.ReadFields()
                            If String.IsNullOrEmpty(CurrentFields.First) Then
                                Continue While
                            ElseIf Date.TryParseExact(CurrentFields(1).Trim, "M/d/yyyy", Nothing, DateTimeStyles.None, dDate) Then
                                If Not DatesByName.ContainsKey(CurrentFields(5).Trim) Then
                                    DatesByName.Add(CurrentFields(5).Trim, dDate)
                                End If
                                ' Drops the last word of the description, so "A B C" becomes "A B"
                                ' and a one-word description becomes empty.
                                CurrentFields(4) = String.Join(" ", CurrentFields(4).Trim.Split(" "c).Take(CurrentFields(4).Trim.Split(" "c).Length - 1)).Trim
                                ' Expands shortened words so the transaction's fund name can be
                                ' found inside a full fund name: "Emerging Mkts Stk Idx" becomes
                                ' "Emerging Markets Stock Index Fund".
                                fundText = CurrentFields(5).Replace("Mkts", "Markets").Replace("Stk", "Stock").Replace("Idx", "Index Fund").Replace("Val", "Value").Trim
                                ' Matching tries new funds first, then known funds, each first
                                ' with the whole expanded text and then without its last word. The
                                ' first full name that contains it replaces field 3, which
                                ' otherwise keeps the transaction type.
                                Dim xEx As String = newFunds.ToArray.Where(Function(x) x.Contains(fundText)).FirstOrDefault
                                If IsNothing(xEx) Then
                                    xEx = newFunds.ToArray.Where(Function(x) x.Contains(String.Join(" ", fundText.Split(" "c).Take(fundText.Split(" "c).Length - 1)))).FirstOrDefault
                                End If
                                If IsNothing(xEx) Then
                                    xEx = knownFunds.ToArray.Where(Function(x) x.Contains(fundText)).FirstOrDefault
                                    If IsNothing(xEx) Then
                                        xEx = knownFunds.ToArray.Where(Function(x) x.Contains(String.Join(" ", fundText.Split(" "c).Take(fundText.Split(" "c).Length - 1)))).FirstOrDefault
                                    End If
                                    If Not IsNothing(xEx) Then
                                        CurrentFields(3) = xEx
                                    End If
                                Else
                                    CurrentFields(3) = xEx
                                End If
                                ' Rows are held rather than added now, because their tickers
                                ' become final only after the dialog and UpdateStock below.
                                heldRows.Add(CurrentFields)

                            End If
                        End While
                    End While
                    Dim foundID As String
                    ' Same dialog round trip as in the other holdings layout. Funds whose name
                    ' matches no entry are dropped from tickers.
                    If newFunds.Count > 0 Then

                        Dim eValues As String() = newFunds.Select(Function(s) $"{s},").ToArray
                        Using ifrm As New Ticker With {.ShowIcon = False, .dsource = eValues, .StartPosition = FormStartPosition.CenterParent}
                            ifrm.ShowDialog()
                            Dim esplit() As String
                            Dim tList As New List(Of StockID)
                            For Each s As StockID In tickers

                                For Each eitem As String In eValues
                                    esplit = eitem.Split(","c)
                                    If s.xName.Equals(esplit.First.Trim) Then
                                        s.xTicker = If(String.IsNullOrEmpty(esplit.Last.Trim), Abbr(esplit.First.Trim, " "), esplit.Last.Trim)
                                        tList.Add(s)
                                        Exit For
                                    End If
                                Next
                            Next
                            tickers = tList
                        End Using

                    End If
                    ' Sets each fund's price date to its first trade date. A fund with no
                    ' transactions gets the default DateTime value, because FirstOrDefault has no
                    ' other fallback here. Each edited copy is written back by index.
                    For i As Integer = 0 To tickers.Count - 1
                        Dim TargetStock As StockID = tickers(i)
                        TargetStock.xPriceDate = DatesByName.Keys.Where(Function(x) TargetStock.xName = x).Select(Function(x) DatesByName(x)).FirstOrDefault
                        tickers(i) = TargetStock
                    Next

                    UpdateStock(stockTable, tickers)

                    ' Builds the held rows now that stockTable holds tickers for the new funds.
                    ' The ticker is looked up by the row's own investment name in field 5. When
                    ' that name is not in stockTable, Abbr of field 3 is used instead.
                    For Each RowValues As String() In heldRows
                        Try
                            If Date.TryParseExact(RowValues(ColumnMap("tDate")).Trim, "M/d/yyyy", Nothing, DateTimeStyles.None, dDate) Then
                                If dupDict.ContainsKey(dDate) Then
                                    dupDict(dDate) += 1
                                Else
                                    dupDict.Add(dDate, 1)
                                End If
                                foundID = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Name").Equals(RowValues(5).Trim)).Select(Function(x) x("Ticker")).FirstOrDefault
                                drow = retTable.NewRow
                                drow("tDate") = dDate.ToShortDateString
                                drow("sDate") = (Date.ParseExact(RowValues(ColumnMap("sDate")), "M/d/yyyy", Nothing, DateTimeStyles.None)).ToShortDateString
                                drow("FITID") = $"FITID{dDate:yyyyMMdd}{dupDict(dDate):D3}"

                                drow("Total") = Double.Parse(RowValues(ColumnMap("Total")).Trim, ci)
                                ' IsNumeric guards the units column, so a non-numeric value there
                                ' gives 0 rather than an error.
                                drow("Units") = If(IsNumeric(RowValues(ColumnMap("Units"))), Double.Parse(RowValues(ColumnMap("Units")).Trim, ci), 0)
                                drow("Price") = Double.Parse(RowValues(ColumnMap("Price")).Trim, ci)
                                drow("Ticker") = If(IsNothing(foundID), Abbr(RowValues(3).Trim, " "), foundID)
                                ' The memo is the shortened description followed by field 3 in
                                ' parentheses, such as "Dividend (Total Bond Market Index Fund)".
                                drow("Memo") = $"{RowValues(ColumnMap("Memo")).Trim} ({RowValues(3).Trim})"
                                drow("OAction") = RowValues(ColumnMap("Action")).Trim
                                ' Capital gains and income dividends map to reinvestment, but only
                                ' capital gains set Option: ST gives CGSHORT and LT gives CGLONG.
                                ' Other actions keep the shortened description.
                                Select Case RowValues(ColumnMap("Action")).Trim
                                    Case "LT CAP GAIN", "ST CAP GAIN"
                                        drow("Action") = "Mutual Fund - Re Invest"
                                        drow("Option") = If(RowValues(ColumnMap("Action")).Trim.Equals("ST CAP GAIN"), "CGSHORT", "CGLONG")
                                    Case "INCOME DIVIDEND"
                                        drow("Action") = "Mutual Fund - Re Invest"
                                    Case Else
                                        drow("Action") = RowValues(ColumnMap("Action")).Trim
                                End Select
                                retTable.Rows.Add(drow)
                            End If
                        Catch ex As Exception
                            errors.Append(ex.Message + vbNewLine + String.Join(", ", CurrentFields) + vbNewLine + vbNewLine)
                        End Try
                    Next

                ElseIf invstTable.Intersect(CurrentFields).Count = invstTable.Count Then

                    ' Investment-table layout: one transaction per row, with field positions taken
                    ' from ColumnMap.
                    retTable.Rows.Clear()
                    ColumnMap = New Dictionary(Of String, Integer) From {{"Date", 0}, {"Total", 4}, {"Price", 5}, {"Action", 1},
                                                    {"Units", 6}, {"Memo", 7}, {"Ticker", 3}}
                    While Not MyReader.EndOfData
                        CurrentFields = MyReader.ReadFields()

                        ' Rows are dropped silently when they are short, have a date not in
                        ' M/dd/yyyy form, an unreadable total, or a total of zero. Only rows that
                        ' pass these checks count toward FITID suffixes.
                        If CurrentFields.Count < 7 Then Continue While
                        If Not Date.TryParseExact(CurrentFields(ColumnMap("Date")).Trim, "M/dd/yyyy", Nothing, DateTimeStyles.None, dDate) Then Continue While
                        If Not Decimal.TryParse(CurrentFields(ColumnMap("Total")), NumberStyles.Currency, ci, amnt) Then
                            Continue While
                        End If

                        If Convert.ToDouble(amnt) = 0 Then Continue While
                        Try
                            If dupDict.ContainsKey(dDate) Then
                                dupDict(dDate) += 1
                            Else
                                dupDict.Add(dDate, 1)
                            End If
                            drow = retTable.NewRow
                            drow("tDate") = dDate.ToShortDateString
                            drow("sDate") = dDate.ToShortDateString
                            drow("FITID") = $"FITID{dDate:yyyyMMdd}{dupDict(dDate):D3}"
                            drow("Total") = amnt
                            drow("Units") = If(IsNumeric(CurrentFields(ColumnMap("Units"))), Decimal.Parse(CurrentFields(ColumnMap("Units")).Trim, ci), 0)
                            drow("Price") = Decimal.Parse(CurrentFields(ColumnMap("Price")).Trim, ci)
                            drow("Ticker") = CurrentFields(ColumnMap("Ticker")).Trim
                            drow("Memo") = CurrentFields(ColumnMap("Memo")).Trim
                            drow("OAction") = CurrentFields(ColumnMap("Action"))
                            Select Case CurrentFields(ColumnMap("Action")).Trim
                                Case "Buy"
                                    drow("Action") = "Mutual Fund - Buy"
                                Case "Sell"
                                    ' Sells are negated, so a total of 250.00 becomes -250.00. The
                                    ' exception is Plan Administration Fee rows, which become
                                    ' expenses and keep the sign from the file.
                                    drow("Action") = If(CurrentFields(ColumnMap("Memo")).Trim.Equals("Plan Administration Fee"), "Mutual Fund - Expense", "Mutual Fund - Sell")
                                    If Not CurrentFields(ColumnMap("Memo")).Trim.Equals("Plan Administration Fee") Then
                                        drow("Total") = CDbl(drow("Total")) * -1
                                    End If
                                Case "Reinvest LT-CG"
                                    drow("Action") = "Mutual Fund - Re Invest"
                                    drow("Option") = "CGLONG"
                                Case "Reinvest ST-CG"
                                    drow("Action") = "Mutual Fund - Re Invest"
                                    drow("Option") = "CGSHORT"

                                Case "Reinvest Dividend"
                                    drow("Action") = "Mutual Fund - Re Invest"
                                    drow("Option") = "DIV"
                                Case "Transfer Out", "Transfer In"
                                    drow("Action") = "Mutual Fund - Journal"
                                    ' A positive total sets FundAcc to OTHER and SecAcc to CASH,
                                    ' and a negative total swaps them. A zero total never reaches
                                    ' this point.
                                    drow("FundAcc") = If(CDbl(drow("Total")) > 0, "OTHER", "CASH")
                                    drow("SecAcc") = If(CDbl(drow("Total")) > 0, "CASH", "OTHER")
                                Case Else
                                    drow("Action") = CurrentFields(ColumnMap("Action"))
                            End Select

                            retTable.Rows.Add(drow)
                            ' A ticker already queued in this file, or equal to a name in
                            ' stockName, counts as known. Known tickers still queued get this
                            ' row's price and date; others are repriced directly in the stockTable
                            ' row found by ticker. Rows are applied in file order, so the last row
                            ' for a ticker wins.
                            If symArray.Contains(CurrentFields(ColumnMap("Ticker")).Trim) OrElse
                                stockName.Contains(CurrentFields(ColumnMap("Ticker")).Trim) Then
                                sec = tickers.Where(Function(x) x.xTicker = CurrentFields(ColumnMap("Ticker")).Trim).FirstOrDefault
                                If IsNothing(sec.xTicker) Then
                                    Dim stkRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").Equals(CurrentFields(ColumnMap("Ticker")).Trim)).FirstOrDefault
                                    stkRow("Price") = Decimal.Parse(CurrentFields(ColumnMap("Price")).Trim, ci)
                                    stkRow("PriceDate") = dDate.ToShortDateString

                                Else
                                    sec.xPrice = Decimal.Parse(CurrentFields(ColumnMap("Price")).Trim, ci)
                                    sec.xPriceDate = CDate(dDate.ToShortDateString)
                                    tickers(tickers.FindIndex(Function(x) x.xTicker = sec.xTicker)) = sec
                                End If
                            Else
                                ' For a new ticker, the CUSIP is numbered one past the highest
                                ' numeric suffix among stockTable CUSIPs with the iCreateOFX
                                ' prefix. A highest value of 0007 gives iCreateOFX0008, and with
                                ' none present it is 0001.
                                CountID = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(y) CInt(y("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                                tickers.Add(New StockID With {.xName = CurrentFields(2).Trim, .xTicker = CurrentFields(ColumnMap("Ticker")).Trim,
                                                    .xPrice = CDec(CurrentFields(ColumnMap("Price")).Trim), .xPriceDate = CDate(dDate.ToShortDateString),
                                                    .xCUSIP = $"iCreateOFX{CountID:0000}"})
                                symArray.Add(CurrentFields(ColumnMap("Ticker")).Trim)
                            End If

                        Catch ex As Exception
                            errors.Append(ex.Message + vbNewLine + String.Join(", ", CurrentFields) + vbNewLine + vbNewLine)
                        End Try

                    End While

                    ' stockTable is updated only when the file produced both transaction rows and
                    ' securities to record.
                    If retTable.Rows.Count > 0 AndAlso tickers.Count > 0 Then
                        UpdateStock(stockTable, tickers)
                    End If
                End If
cont:
            End While
        End Using
        ' With no rows, the errors go into a warning dialog; otherwise they are appended to tBox,
        ' which was cleared at the start.
        If retTable.Rows.Count = 0 Then
            MessageBox.Show($"No transactions found.{vbNewLine}Make sure you have selected a Vanguard CSV file.{If(errors.Length > 0, $"{vbNewLine}Errors encountered:{vbNewLine & vbNewLine}{errors}", "")}", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            If errors.Length > 0 Then
                tBox.AppendText(errors.ToString)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the stockTable ticker for an exact name match. Otherwise it builds one from the
    ''' first letters of the capitalised words before the last word, plus the last word's first
    ''' three characters (the whole word if exactly three, nothing if shorter). "Total Bond Market
    ''' Index" gives "TBMInd".
    ''' </summary>
    Public Function GetTicker(ByVal stockTable As DataTable, ByVal security As String) As String
        Dim foundRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Name").ToString.Equals(security)).FirstOrDefault
        If IsNothing(foundRow) Then
            Dim Words As String() = security.Split(" ")
            Dim appWords() As String = {New String(Words.Where(Function(x) Array.IndexOf(Words, x) <> Words.Length - 1 AndAlso Char.IsUpper(x(0))).Select(Function(z) z(0)).ToArray())}
            Dim lastWord As String = Words.Last.Trim
            Return String.Join(Nothing, appWords) & If(lastWord.Length = 3, lastWord.Trim, If(lastWord.Length > 3, lastWord.Trim.Substring(0, 3), Nothing))

        Else
            Return foundRow("Ticker").ToString
        End If
    End Function
    ''' <summary>
    ''' Matches each StockID to a stockTable row by exact ticker. Unmatched ones are added with a
    ''' generated CUSIP. Matched ones take the new price and date only when the date is strictly
    ''' later than the stored PriceDate. Always returns True.
    ''' </summary>
    Public Function UpdateStock(ByVal stockTable As DataTable, ByVal stockDes As List(Of StockID)) As Boolean

        For Each CurrentStock As StockID In stockDes
            Dim stockRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").ToString = CurrentStock.xTicker).FirstOrDefault
            If IsNothing(stockRow) Then
                ' Recomputed for each stock from the table itself, so several new stocks in one
                ' call get consecutive numbers: with 0003 as the highest, two additions get 0004
                ' and 0005. A prefixed CUSIP whose remainder is not numeric makes CInt throw.
                Dim nextId As Integer = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(y) CInt(y("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                Dim stk As DataRow = stockTable.NewRow
                ' ItemArray fills columns by position, so stockTable's first five columns must be
                ' ticker, name, CUSIP, price and price date, in that order.
                stk.ItemArray = {CurrentStock.xTicker, CurrentStock.xName, "iCreateOFX" & nextId.ToString("0000"), CurrentStock.xPrice,
                                 CurrentStock.xPriceDate}
                stockTable.Rows.Add(stk)
            Else
                ' CDate needs a stored PriceDate that converts to a date. An equal or older
                ' incoming date leaves the row unchanged.
                If CurrentStock.xPriceDate.ToOADate > CDate(stockRow.Item("PriceDate")).ToOADate Then
                    ' BeginEdit and EndEdit group the price and date changes into a single row
                    ' edit.
                    stockRow.BeginEdit()
                    stockRow.Item("Price") = CurrentStock.xPrice
                    stockRow.Item("PriceDate") = CurrentStock.xPriceDate
                    stockRow.EndEdit()
                End If

            End If
        Next
        Return True
    End Function

End Class
