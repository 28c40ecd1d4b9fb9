' Reads a brokerage CSV export and turns it into transaction rows plus a list of securities for a
' stock table. Gettrans detects one of three layouts: a checking-account file recognised by its
' full header, a file whose short title line begins with "Transactions" followed by a column
' header, or a file whose header starts with Date. It then maps columns by header name into
' retTable. Each row gets a FITID built from its date and a per-date counter kept in one
' dictionary shared by all layouts. Tickers seen along the way are collected as StockID values,
' deduplicated with StockIDComparator and merged into the stock table by UpdateStockTable, while
' parse problems are written to the supplied text box.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms

''' <summary>
''' Implements IDynamic by providing a toolbar button and a CSV parser that fills caller-supplied
''' transaction and stock tables.
''' </summary>
Public Class CharlesSchwabb
    Implements IDynamic

    ''' <summary>
    ''' A security seen in the file, queued for UpdateStockTable; a zero price means the row gave no
    ''' price, and UpdateStockTable treats zero the same way.
    ''' </summary>
    Public Structure StockID
        Dim xTicker As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As Date
    End Structure

    ''' <summary>
    ''' Builds a fixed 140x40 image-only button; btName becomes its Text while Name and Tag are
    ''' fixed strings, and tooltips are turned off.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {
            .AutoSize = False,
              .Size = New Drawing.Size(140, 40),
            .Name = "CharlesSchwabb",
            .Text = btName, .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.CharlesSchwab,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Charles Schwabb"
        }
    End Function

    Private Class StockIDComparator
        Implements IEqualityComparer(Of StockID)

        ''' <summary>
        ''' Two entries count as equal only when their prices match. Distinct groups entries by
        ''' GetHashCode first, so entries are only compared here when their combined ticker and
        ''' price hashes agree.
        ''' </summary>
        Public Overloads Function Equals(stock As StockID, stockb As StockID) As Boolean Implements IEqualityComparer(Of StockID).Equals
            If stock.xPrice = stockb.xPrice Then
                Return True
            ElseIf stock.xPrice = 0 OrElse stockb.xPrice = 0 Then
                Return False
            Else
                Return stock.xPrice = stockb.xPrice AndAlso stock.xPriceDate.ToOADate > stockb.xPriceDate.ToOADate
            End If
        End Function

        ''' <summary>
        ''' Hashes the ticker together with the price, using 0 for a zero price, so duplicates
        ''' collapse per ticker and price.
        ''' </summary>
        Public Overloads Function GetHashCode(stock As StockID) As Integer Implements IEqualityComparer(Of StockID).GetHashCode
            Dim q As Integer = If(stock.xPrice = 0, 0, stock.xPrice.GetHashCode())
            Dim w As Integer = stock.xTicker.GetHashCode()

            Return q Xor w
        End Function
    End Class

    ''' <summary>
    ''' Parses the CSV at fpath into retTable, clearing tBox and retTable first, and merges any
    ''' securities found into stockTable. The return value is always False; success shows only as
    ''' rows in retTable, and an empty result raises a warning dialog.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        ' Comma-delimited reader that honours quoted fields, so descriptions containing commas
        ' stay in one field.
        Dim fileReader As TextFieldParser = New TextFieldParser(fpath) With {
            .TextFieldType = FieldType.Delimited,
            .Delimiters = New String() {","},
            .HasFieldsEnclosedInQuotes = True
        }
        Dim lstStocks As List(Of StockID) = New List(Of StockID)
        Dim dateCur As Date = Nothing
        Dim sberror As Text.StringBuilder = New Text.StringBuilder
        ' Counts rows per transaction date across all layouts; the running count forms the last
        ' three digits of each FITID, which keeps IDs distinct within a day.
        Dim dtDist As Generic.Dictionary(Of DateTime, Integer) = New Generic.Dictionary(Of DateTime, Integer)

        retTable.Rows.Clear()
        ' Dates are tried against the UI culture's short date pattern, then the current culture's,
        ' then M/d/yyyy.
        Dim dateformats() As String = New String() {CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern,
                                                  CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern,
                                                  "M/d/yyyy", "M/d/yyyy"}
        ' Default column positions, used when no Date header row is found; a Date header row
        ' replaces them with positions read from the header itself.
        Dim dictOrderDailyHoldings As Generic.Dictionary(Of String, Integer) = New Generic.Dictionary(Of String, Integer) From {
            {"Action", 1},
            {"Units", 2},
            {"Ticker", 3},
            {"Price", 4},
            {"Fees", 6},
            {"Total", 5}
        }
        Dim ci As CultureInfo = CultureInfo.CurrentUICulture
        Dim checkingHeader() As String = New String() {"Date", "Status", "Type", "CheckNumber", "Description", "Withdrawal", "Deposit", "RunningBalance"}
        Do While Not fileReader.EndOfData
            Dim line As String() = fileReader.ReadFields()
            ' A row carrying all eight checking headers switches to the checking layout, which
            ' reads the rest of the file and then leaves the outer loop.
            If line.Intersect(checkingHeader).Count = checkingHeader.Count Then
                Do While Not fileReader.EndOfData
                    line = fileReader.ReadFields()
                    Dim rowDate As DateTime
                    ' Rows whose first field is not a date, such as totals or blank lines, are
                    ' skipped.
                    If DateTime.TryParseExact(line(0).Trim(), dateformats, Nothing, DateTimeStyles.None, rowDate) Then
                        Dim newrow As DataRow = retTable.NewRow()
                        newrow("tDate") = rowDate
                        newrow("sDate") = rowDate
                        newrow("Action") = line(2).Trim()
                        newrow("OAction") = line(2).Trim()
                        newrow("Memo") = line(4).Trim()
                        Try
                            ' The amount comes from Withdrawal, else Deposit, parsed as en-US so
                            ' currency symbols and thousands separators are accepted; a row with
                            ' neither is flagged in cb. A parse failure is logged, but the row is
                            ' still added.
                            If Not String.IsNullOrEmpty(line(5).Trim()) OrElse Not String.IsNullOrEmpty(line(6).Trim()) Then
                                newrow("Total") = Decimal.Parse(line(If(String.IsNullOrEmpty(line(5).Trim()), 6, 5)).Trim(), NumberStyles.Any, New CultureInfo("en-US"))
                            Else
                                newrow("cb") = True
                            End If
                        Catch ex As Exception
                            tBox.AppendText($"Line:{fileReader.LineNumber}, Error src: {ex.Source}, msg: {ex.Message}{vbCrLf}{String.Join(", ", line)}{vbCrLf}")
                        End Try

                        If dtDist.ContainsKey(rowDate) Then
                            dtDist(rowDate) += 1
                        Else
                            dtDist.Add(rowDate, 1)
                        End If

                        ' Checking IDs use the FITIDCK prefix, then yyyyMMdd, then the zero-padded
                        ' per-date count, so the third row on a given date ends in 003.
                        newrow("FITID") = "FITIDCK" & Format(CDate(newrow("tDate").ToString), "yyyyMMdd") & dtDist(rowDate).ToString("000")

                        retTable.Rows.Add(newrow)

                    End If
                Loop

                ' The inner loop has already consumed the file, so there is nothing left for the
                ' outer loop to read.
                Exit Do
            End If

            ' A row of at most two fields is treated as a title line; only one starting with
            ' Transactions begins the second layout, and others are passed over.
            If line.Count <= 2 Then
                Dim Nstyle As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or
                NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or
                NumberStyles.AllowCurrencySymbol
                ' Amounts in this layout are parsed as en-US with Nstyle, which allows currency
                ' symbols, thousands separators and leading or trailing signs.
                Dim ci1 As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
                If line(0).StartsWith("Transactions") Then
                    Dim dates As String = line(0).Split(" ")(4)

                    line = fileReader.ReadFields
                    ' The header row after the title remaps columns by name. Symbol, Quantity,
                    ' Fees & Comm, Amount and Description become Ticker, Units, Fees, Total and
                    ' Memo, and other names keep their own text. Date stays a key so the row loop
                    ' fills tDate from it.
                    If line(0) = "Date" Then
                        dictOrderDailyHoldings.Clear()
                        For Each hdr As String In line
                            If Not String.IsNullOrEmpty(hdr.Trim) Then
                                If (New String() {"Symbol", "Quantity", "Fees & Comm", "Amount", "Description"}).Contains(hdr) Then
                                    dictOrderDailyHoldings.Add(If(hdr = "Quantity", "Units", If(hdr = "Fees & Comm", "Fees", If(hdr = "Amount", "Total",
                                                                              If(hdr = "Symbol", "Ticker", "Memo")))), Array.IndexOf(line, hdr))
                                Else
                                    dictOrderDailyHoldings.Add(hdr, Array.IndexOf(line, hdr))
                                End If
                            End If
                        Next
                    End If

                    Dim optionParts As String() = {}
                    Dim newrow As DataRow
                    Do
                        line = fileReader.ReadFields
                        Dim rowDate As DateTime

                        ' A date followed by more text is accepted by retrying with the first
                        ' space-separated token.
                        If DateTime.TryParseExact(line(0).Trim(), dateformats, Nothing, DateTimeStyles.None, rowDate) OrElse
                             DateTime.TryParseExact(line(0).Split(" ").First, dateformats, Nothing, DateTimeStyles.None, rowDate) Then
                            newrow = retTable.NewRow
                            For Each ord As String In dictOrderDailyHoldings.Keys
                                If ord = "Date" Then
                                    newrow("tDate") = rowDate
                                    newrow("sDate") = rowDate
                                Else
                                    ' Money columns that fail to parse are left null without a log
                                    ' entry; other columns are copied as trimmed text when
                                    ' non-empty.
                                    If (New String() {"Price", "Fees", "Total"}).Contains(ord) Then
                                        Try
                                            If Not String.IsNullOrEmpty(line(dictOrderDailyHoldings(ord)).Trim) Then
                                                newrow(ord) = Decimal.Parse(line(dictOrderDailyHoldings(ord)).Trim, Nstyle, ci1)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        If Not String.IsNullOrEmpty(line(dictOrderDailyHoldings(ord)).Trim) Then
                                            newrow(ord) = line(dictOrderDailyHoldings(ord)).Trim()
                                        End If
                                    End If
                                End If
                            Next

                            newrow("OAction") = newrow("Action")

                            ' AndAlso binds tighter than OrElse here. When Units and Price are
                            ' both missing, or both zero with a Total present, Units takes the
                            ' Total and Price becomes 1, so Units times Price still equals the
                            ' cash amount.
                            If IsDBNull(newrow("Units")) AndAlso IsDBNull(newrow("Price")) OrElse (newrow("Units").Equals(0D) _
                                   AndAlso newrow("Price").Equals(0D)) AndAlso
                                   Not IsDBNull(newrow("Total")) Then
                                newrow("Units") = newrow("Total")
                                newrow("Price") = 1
                            End If

                            ' Option trades carry a space-separated symbol: underlying, expiry in
                            ' M/d/yyyy, strike and an optional C or P. With four parts, C gives
                            ' CALL and anything else gives PUT; with three, the type comes from
                            ' the memo's first word when that word is PUT or CALL.
                            If (New String() {"Sell to Open", "Sell to Close", "Buy to Open", "Buy to Close"}).Contains(CStr(newrow("Action"))) Then
                                optionParts = CStr(newrow("Ticker")).Split(" ")

                                newrow("Option") = CStr(newrow("Action")).Replace(" ", String.Empty).Trim().ToUpper
                                newrow("Option1") = 100
                                newrow("Option2") = optionParts(2).Trim()
                                newrow("Option3") = If(optionParts.Count() = 4, If(optionParts(3) = "C", "CALL", "PUT"),
                                    If(Not IsDBNull(newrow("Memo")) AndAlso {"PUT", "CALL"}.Contains(CStr(newrow("Memo")).Split(" ").First.Trim),
                                    CStr(newrow("Memo")).Split(" ").First.Trim, String.Empty))
                                newrow("dtExpire") = DateTime.ParseExact(optionParts(1).Trim(), "M/d/yyyy", ci)

                                ' The underlying's name is the memo text from index 4 up to the
                                ' first '$', trimmed. A memo without '$' makes the length
                                ' negative, Substring throws, and the whole memo is used instead.
                                Dim StckName As String
                                Try
                                    StckName = newrow("Memo").ToString.Substring(4, newrow("Memo").ToString.IndexOf("$"c) - 4).Trim
                                Catch ex As Exception
                                    StckName = newrow("Memo").ToString
                                End Try

                                ' Both the underlying, with no price, and the option symbol, with
                                ' the row price, are queued for the stock table.
                                lstStocks.Add(New StockID() With {.xTicker = optionParts(0).Trim, .xName = StckName, .xPriceDate = CDate(newrow("tDate"))})

                                lstStocks.Add(New StockID() With {.xTicker = CStr(newrow("Ticker")).Trim, .xName = CStr(newrow("Memo")),
                                                                  .xPrice = CDec(newrow("Price")), .xPriceDate = CDate(newrow("tDate"))})
                            Else
                                ' Non-option rows add a stock only when both Ticker and Total are
                                ' present; a missing Price becomes zero.
                                If Not IsDBNull(newrow("Ticker")) AndAlso Not IsDBNull(newrow("Total")) Then
                                    lstStocks.Add(New StockID() With {.xTicker = newrow("Ticker").ToString, .xName = newrow("Memo").ToString,
                                                  .xPriceDate = rowDate, .xPrice = CDec(If(IsDBNull(newrow("Price")), Nothing, newrow("Price")))})
                                End If
                            End If

                            If dtDist.ContainsKey(rowDate) Then
                                dtDist(rowDate) += 1
                            Else
                                dtDist.Add(rowDate, 1)
                            End If

                            ' These rows use the plain FITID prefix and the same per-date counter
                            ' as checking rows, so the two kinds never reuse a suffix on one date.
                            newrow("FITID") = "FITID" & Format(CDate(newrow("tDate").ToString), "yyyyMMdd") & dtDist(rowDate).ToString("000")
                            retTable.Rows.Add(newrow)
                        End If
                    Loop Until fileReader.EndOfData
                End If
            Else
                ' Third layout: a header row starting with Date remaps columns as above. Date
                ' itself is left out because this loop sets tDate from the first field directly;
                ' without such a header the default positions apply.
                If line(0).Trim().Equals("Date") Then

                    dictOrderDailyHoldings.Clear()
                    For Each hdr As String In line
                        If Not String.IsNullOrEmpty(hdr.Trim) AndAlso Not hdr.Equals("Date") Then
                            If (New String() {"Symbol", "Quantity", "Fees & Comm", "Amount", "Description"}).Contains(hdr) Then
                                dictOrderDailyHoldings.Add(If(hdr = "Quantity", "Units", If(hdr = "Fees & Comm", "Fees", If(hdr = "Amount", "Total",
                                                                          If(hdr = "Symbol", "Ticker", "Memo")))), Array.IndexOf(line, hdr))
                            Else
                                dictOrderDailyHoldings.Add(hdr, Array.IndexOf(line, hdr))
                            End If
                        End If
                    Next
                End If

                Do
                    line = fileReader.ReadFields()
                    Try
                        ' Rows shorter than seven fields or with a blank first field are skipped;
                        ' Continue Do still reaches the EndOfData check.
                        If line.Count < 7 OrElse String.IsNullOrEmpty(line(0)) Then
                            Continue Do
                        End If
                        Dim rowType As DateTime
                        ' A first field containing "as of" is parsed from its first token only.
                        If DateTime.TryParseExact(If(line(0).Trim.Contains("as of"), line(0).Split(" ").First.Trim, line(0).Trim),
                                                  dateformats, Nothing, DateTimeStyles.None, rowType) Then

                            Dim newrow As DataRow = retTable.NewRow()
                            newrow("tDate") = rowType
                            newrow("sDate") = rowType

                            Dim resDecimal As Decimal
                            For Each ord As KeyValuePair(Of String, Integer) In dictOrderDailyHoldings
                                If Not String.IsNullOrEmpty(line(ord.Value)) Then
                                    Try
                                        ' Total, Fees and Price are stored as decimals when they
                                        ' parse as en-US. Any other value, or a money value that
                                        ' fails to parse, is stored as trimmed text; if the column
                                        ' rejects it, the key and value are logged.
                                        If (New String() {"Total", "Fees", "Price"}).Contains(ord.Key) AndAlso
                                           Decimal.TryParse(line(ord.Value), NumberStyles.Any, New CultureInfo("en-US"), resDecimal) Then
                                            newrow(ord.Key) = resDecimal
                                        Else
                                            newrow(ord.Key) = If(line(0).Trim.Contains("as of") AndAlso ord.Key.Equals("Description"), line(0).Trim, line(ord.Value).Trim)
                                        End If
                                    Catch ex As Exception
                                        tBox.AppendText($"Line:{fileReader.LineNumber}, Key: {ord.Key}, value: {line(ord.Value)}{vbCrLf}")
                                    End Try

                                End If
                            Next

                            If dtDist.ContainsKey(rowType) Then
                                dtDist(rowType) += 1
                            Else
                                dtDist.Add(rowType, 1)
                            End If

                            newrow("FITID") = "FITID" & Format(CDate(newrow("tDate").ToString), "yyyyMMdd") & dtDist(rowType).ToString("000")

                            If Not IsDBNull(newrow("Ticker")) Then
                                lstStocks.Add(New StockID() With {.xTicker = CStr(newrow("Ticker")), .xName = line(dictOrderDailyHoldings("Memo")),
                                          .xPriceDate = rowType, .xPrice = CDec(If(IsDBNull(newrow("Price")), Nothing, newrow("Price")))})
                            End If

                            ' A missing or zero Total falls back to Units when that is positive,
                            ' otherwise to zero. If Units is missing, the conversion throws and
                            ' the row is reported in sberror.
                            If IsDBNull(newrow("Total")) OrElse CDec(newrow("Total")) = 0 Then
                                Try

                                    newrow("Total") = If(CDec(newrow("Units")) > 0, newrow("Units"), FormatNumber(0, 2))
                                Catch ex As Exception
                                    sberror.Append("Err fixing Total: " & ex.Message & vbCrLf &
                                              String.Join(fileReader.Delimiters(0), newrow.ItemArray) & vbCrLf & vbCrLf)
                                End Try
                            End If

                            ' Rows that still have a zero Total and zero Units carry no amount and
                            ' are dropped before being added.
                            If String.IsNullOrEmpty(newrow("Total").ToString) OrElse CDec(newrow("Total")) = CDec(FormatNumber(0, 2)) Then
                                If CDec(newrow("Units")) = 0 Then
                                    newrow.Delete()
                                    Continue Do
                                End If
                            End If

                            Try
                                newrow("OAction") = newrow("Action")
                                ' Total is stored unsigned, which leaves direction to Action. A
                                ' failure while adding the row is collected in sberror rather than
                                ' stopping the parse.
                                newrow("Total") = Math.Abs(CDec(newrow("Total")))
                                retTable.Rows.Add(newrow)
                            Catch ex As Exception
                                sberror.Append(ex.Message & vbCrLf & String.Join(", ", newrow.ItemArray) & vbCrLf & vbCrLf)
                            End Try
                        Else
                            ' Rows whose first field is not a date are reported with their line
                            ' number and raw fields.
                            sberror.Append("Date Parse fail, Line number: " & fileReader.LineNumber.ToString & vbCrLf &
                                           String.Join(fileReader.Delimiters(0), line) & vbCrLf & vbCrLf)
                        End If
                    Catch ex As Exception
                        ' Any other failure on a row, such as a mapped column index beyond the
                        ' row, is logged to tBox and reading continues.
                        tBox.AppendText($"Line:{fileReader.LineNumber}, Error src: {ex.Source}, msg: {ex.Message}{vbCrLf}{String.Join(", ", line)}{vbCrLf}")
                    End Try
                Loop Until fileReader.EndOfData
            End If
        Loop

        ' Collected errors are written after parsing, so they follow any per-line messages already
        ' in tBox.
        If sberror.Length > 0 Then
            tBox.AppendText(sberror.ToString)
        End If

        If lstStocks.Count > 0 Then
            ' Entries sharing a ticker and price collapse to the first one seen, so repeated
            ' trades at one price update the stock table once.
            lstStocks = lstStocks.Distinct(New StockIDComparator).ToList
            UpdateStockTable(stockTable, lstStocks)
        End If

        If retTable.Rows.Count = 0 Then
            MessageBox.Show("No transactions found." & vbCrLf & "Make sure you have selected a Charles Schwabb CSV file.", "File empty error.",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Merges securities into stockTable by ticker: unknown tickers get a new row, and known ones
    ''' have price and date refreshed. New rows assume the column order Ticker, Name, CUSIP, Price,
    ''' PriceDate.
    ''' </summary>
    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID))
        For Each stock As StockID In stockList
            Dim existingRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").ToString = stock.xTicker).FirstOrDefault
            If existingRow Is Nothing Then
                Dim newSection As Integer
                Dim existingSections As String()
                Try
                    ' Generated CUSIPs are a fixed prefix plus a four-digit section number, and
                    ' the next number is one above the highest in use, so sections 0001 and 0003
                    ' yield 0004. Any failure reading existing suffixes restarts numbering at 1.
                    existingSections = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CStr(x("CUSIP"))).ToArray()
                    newSection = If(existingSections.Count() = 0, 1, existingSections.Select(Function(x) CInt(x.Replace("iCreateOFX", String.Empty))).Max + 1)
                Catch ex As Exception
                    newSection = 1
                End Try
                Dim newrow As DataRow = stockTable.NewRow
                newrow.ItemArray = {stock.xTicker, stock.xName, "iCreateOFX" & newSection.ToString("0000"), stock.xPrice, stock.xPriceDate}
                stockTable.Rows.Add(newrow)
            Else
                existingRow.BeginEdit()
                ' A stored price that is null or zero is replaced outright; otherwise the new
                ' price wins only when it is dated later and is not zero. Price is set before
                ' PriceDate because both tests compare against the old PriceDate.
                existingRow("Price") = If(IsDBNull(existingRow("Price")) OrElse existingRow("Price") = 0, stock.xPrice,
                                          If(stock.xPriceDate.ToOADate > CDate(existingRow("PriceDate")).ToOADate AndAlso
                                             Not stock.xPrice.Equals(CDec(FormatNumber(0, 2))) AndAlso
                                         Not IsNothing(stock.xPrice), stock.xPrice, existingRow("Price")))
                ' The date follows the same rule, so a later, nonzero quote moves price and date
                ' together.
                existingRow("PriceDate") = If(IsDBNull(existingRow("PriceDate")), stock.xPriceDate,
                                              If(stock.xPriceDate.ToOADate > CDate(existingRow("PriceDate")).ToOADate AndAlso
                                             Not stock.xPrice.Equals(CDec(FormatNumber(0, 2))) AndAlso
                                             Not IsNothing(stock.xPrice), stock.xPriceDate, existingRow("PriceDate")))
                existingRow.EndEdit()
            End If
        Next

    End Sub
End Class
