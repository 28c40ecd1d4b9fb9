' Imports a comma-separated transaction file into the caller's transaction table and collects
' securities it has not seen before for a stock table; it also supplies the toolbar button for
' this import. Gettrans first finds a header row, or infers a fixed layout from a date in the
' second column, and maps logical column names to field indexes in one dictionary. It then turns
' every following row into a retTable row with dates, a FITID and amounts parsed by ParseDecimal.
' First-seen tickers become StockID values, which UpdateStockTable merges into the stock table
' after reading ends. Row problems are gathered as text and shown in one warning dialog, and a
' numeric account number in the file name is stored on the text box's Tag.
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Public Class Generic
    Implements IDynamic
    ''' <summary>
    ''' Fallback cultures used only by ParseDecimal after the UI culture fails: US with sign and
    ''' decimal point only, German with the full style set.
    ''' </summary>
    Private ReadOnly providerUS As IFormatProvider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
    Private ReadOnly providerDE As IFormatProvider = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")
    ''' <summary>
    ''' A security found while reading a file, held until UpdateStockTable merges it into the stock
    ''' table.
    ''' </summary>
    Public Structure StockID
        Implements IEquatable(Of StockID)
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String
        ''' <summary>
        ''' Two values match only when the other value's price date is strictly earlier than this
        ''' one's and ticker and name are equal; CUSIP is compared too, but only when both sides
        ''' have one. Values with equal price dates therefore never match.
        ''' </summary>
        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
                Return ((other.xPriceDate.ToOADate < xPriceDate.ToOADate) AndAlso
                        xTicker.Equals(other.xTicker) AndAlso
                        xName.Equals(other.xName))
            Else
                Return ((other.xPriceDate.ToOADate < xPriceDate.ToOADate) AndAlso
                        xTicker.Equals(other.xTicker) AndAlso
                        xCUSIP.Equals(other.xCUSIP) AndAlso
                        xName.Equals(other.xName))
            End If
        End Function
    End Structure


    ''' <summary>
    ''' Builds a fixed 140 by 40 toolbar button that shows only the Generic image resource; btName
    ''' goes into Text, which is not displayed, and Name and Tag are both "Generic".
    ''' </summary>
    Public Function GetButton(btName As String) As System.Windows.Forms.ToolStripButton Implements IDynamic.GetButton
        Return New System.Windows.Forms.ToolStripButton() With {
            .AutoSize = False,
            .Size = New Size(140, 40),
            .Name = "Generic",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.Generic,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Generic"
          }
    End Function
    ''' <summary>
    ''' Reads the file at fpath into retTable, queues new tickers for stockTable and reports
    ''' problems in dialogs or on tBox. retTable needs the columns tDate, sDate, FITID, OAction,
    ''' Action, Memo, Currency and Total, plus a column for every mapped header name; a missing
    ''' column makes the row assignment throw.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        ' stLst gathers new securities, errLst counts exception messages, hLst is joined into the
        ' error dialog, and uStr collects per-row diagnostics.
        Dim stLst As New List(Of StockID)
        Dim errLst As New Dictionary(Of String, Integer)
        Dim hLst As New List(Of String)
        Dim uStr As New Text.StringBuilder
        Using tfp As New TextFieldParser(fpath)
            Try
                tfp.TextFieldType = FieldType.Delimited
                tfp.Delimiters = New String() {","}
                tfp.HasFieldsEnclosedInQuotes = True
                Dim outRow As DataRow = Nothing
                ' A date is accepted when it matches any short, general-short or general-long
                ' pattern of the UI culture, the current culture or en-US; each parse removes
                ' duplicates with Distinct and then also tries "M/d/yyyy".
                Dim datePatterns As New List(Of String)
                datePatterns.AddRange(Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns("d"c))
                datePatterns.AddRange(Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns("g"c))
                datePatterns.AddRange(Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns("G"c))
                datePatterns.AddRange(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns("d"c))
                datePatterns.AddRange(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns("g"c))
                datePatterns.AddRange(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns("G"c))
                datePatterns.AddRange(Globalization.CultureInfo.GetCultureInfo("en-US").DateTimeFormat.GetAllDateTimePatterns("d"c))
                datePatterns.AddRange(Globalization.CultureInfo.GetCultureInfo("en-US").DateTimeFormat.GetAllDateTimePatterns("g"c))
                datePatterns.AddRange(Globalization.CultureInfo.GetCultureInfo("en-US").DateTimeFormat.GetAllDateTimePatterns("G"c))
                ' Maps logical column names to field indexes. This starting map has no tDate
                ' entry; it is replaced either by a header mapping or by the fixed layout that is
                ' built when the second field holds a date.
                Dim Err As New Dictionary(Of String, Integer) From {
                    {"Action", 1},
                    {"Ticker", 2},
                    {"Units", 3},
                    {"Price", 4},
                    {"Fees", 5},
                    {"Total", 6},
                    {"Memo", 7},
                    {"ID", 8},
                    {"Currency", 9},
                    {"Rate", 10}
                }
                ' Counts the rows seen so far for each trade date; the count numbers the generated
                ' FITIDs.
                Dim hDate As New Dictionary(Of Date, Integer)
                Dim tradeDate As Date = Nothing
                Dim settleDate As Date = Nothing
                Dim hasHdr As Boolean = False
                Dim dataRow As Boolean = False ' the row just read is data, not a header
                Dim Headers() As String = {"Date", "Trade Date", "Settle Date", "Action", "Ticker", "Units", "Price", "Fees", "Total", "Memo", "ID", "Currency", "Rate"}
                ' ISO currency code of the UI culture's region, for example "USD" for en-US; it
                ' fills the Currency column when a row leaves it empty.
                Dim curCurr As String = New Globalization.RegionInfo(System.Threading.Thread.CurrentThread.CurrentUICulture.LCID).ISOCurrencySymbol
                ' This loop only finds where data starts. Once a header or the first data row is
                ' reached, the inner Do loop reads the rest of the file, and control comes back
                ' here only after an exception escapes that loop.
                While Not tfp.EndOfData ' For each row
                    Try
                        Dim curFields() As String
                        curFields = tfp.ReadFields '   get the each field in row
                        ' Rows with fewer than six fields or a blank first field, such as title
                        ' lines or blank lines, are skipped before header detection.
                        If curFields.Count < 6 OrElse String.IsNullOrEmpty(curFields(0).Trim) Then Continue While

                        ' A row counts as a header when at least six of its fields exactly equal a
                        ' Headers entry, compared without trimming. Otherwise it is handed to the
                        ' inner loop as data.
                        If curFields.Intersect(Headers).Count < 6 Then dataRow = True : GoTo skip
                        hasHdr = True
                        ' find column indexes 
                        Err.Clear()
                        Dim prevField As String = Nothing
                        For Each x In curFields
                            ' "Activity Date" and "Trade Date" map to tDate and the other date
                            ' names map to sDate, and the first matching column wins for each key.
                            ' Array.IndexOf returns the first field equal to the untrimmed text,
                            ' so a repeated header name maps to its first position.
                            If {"Trade Date", "Settle Date", "Activity Date", "Transaction Date", "Date"}.Contains(x.Trim) Then
                                prevField = If({"Activity Date", "Trade Date"}.Contains(x.Trim), "tDate", "sDate")
                                If Not Err.ContainsKey(prevField) Then
                                    Err.Add(prevField, Array.IndexOf(curFields, x))
                                End If
                            ElseIf Headers.Contains(x.Trim) AndAlso Not Err.ContainsKey(x.Trim) Then
                                Err.Add(x.Trim, Array.IndexOf(curFields, x))
                            End If
                        Next
                        ' When only one date column exists, both keys point at it, so the settle
                        ' date equals the trade date.
                        If Not Err.ContainsKey("sDate") AndAlso Err.ContainsKey("tDate") Then
                            Err("sDate") = Err("tDate")
                        End If
                        If Not Err.ContainsKey("tDate") AndAlso Err.ContainsKey("sDate") Then
                            Err("tDate") = Err("sDate")
                        End If
skip:
                        ' dataRow makes the row the outer loop already read get processed first;
                        ' every later pass reads a new row.
                        Do While dataRow OrElse Not tfp.EndOfData
                            If dataRow Then dataRow = False Else curFields = tfp.ReadFields
                            Try
                                ' With no header yet, a date in the second field is taken to mean
                                ' the fixed layout: trade date, settle date, Action, Ticker,
                                ' Units, Price, Fees, Total, Memo, ID, Currency, Rate. A row with
                                ' fewer than two fields throws here, and the empty Catch ignores
                                ' it.
                                If Not hasHdr AndAlso Not String.IsNullOrEmpty(curFields(1).Trim) Then
                                    If Date.TryParseExact(curFields(1).Trim, datePatterns.Distinct.ToArray, Nothing, Globalization.DateTimeStyles.None, settleDate) OrElse
                                       Date.TryParseExact(curFields(1).Trim, {"M/d/yyyy"}, Nothing, Globalization.DateTimeStyles.None, settleDate) Then
                                        Err = New Dictionary(Of String, Integer) From {
                                            {"tDate", 0},
                                            {"sDate", 1},
                                            {"Action", 2},
                                            {"Ticker", 3},
                                            {"Units", 4},
                                            {"Price", 5},
                                            {"Fees", 6},
                                            {"Total", 7},
                                            {"Memo", 8},
                                            {"ID", 9},
                                            {"Currency", 10},
                                            {"Rate", 11}
                                        }
                                        hasHdr = True
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            ' The trade date comes from the mapped column without trimming. If Err
                            ' has no tDate key, the lookup throws, and the exception is counted in
                            ' errLst, ending the inner loop.
                            If Date.TryParseExact(curFields(Err("tDate")), datePatterns.Distinct.ToArray, Nothing, Globalization.DateTimeStyles.None, tradeDate) OrElse
                                   Date.TryParseExact(curFields(Err("tDate")), {"M/d/yyyy"}, Nothing, Globalization.DateTimeStyles.None, tradeDate) Then

                                outRow = retTable.NewRow()
                                outRow("tDate") = tradeDate.ToShortDateString
                                ' The settle column is used when it parses; GoTo gT then skips the
                                ' line that falls back to the trade date.
                                If Err.ContainsKey("sDate") Then
                                    If Date.TryParseExact(curFields(Err("sDate")), datePatterns.Distinct.ToArray, Nothing, Globalization.DateTimeStyles.None, settleDate) OrElse
                                       Date.TryParseExact(curFields(Err("sDate")), {"M/d/yyyy"}, Nothing, Globalization.DateTimeStyles.None, settleDate) Then
                                        outRow("sDate") = settleDate.ToShortDateString
                                        GoTo gT
                                    End If
                                End If
                                outRow("sDate") = tradeDate.ToShortDateString
gT:
                                If hDate.ContainsKey(tradeDate) Then
                                    hDate(tradeDate) += 1
                                Else
                                    hDate.Add(tradeDate, 1)
                                End If
                                ' A generated FITID is "FITID", then the trade date as yyyyMMdd,
                                ' then the three-digit count for that date, so the third row on a
                                ' date ends in "003". When the row has an ID value, the trimmed
                                ' value is used instead; if it is missing or blank, the ID is
                                ' generated the same way.
                                If hasHdr AndAlso Not Err.ContainsKey("ID") Then
                                    outRow("FITID") = $"FITID{CDate(outRow("tDate")):yyyyMMdd}{hDate(tradeDate):000}"
                                Else
                                    outRow("FITID") = If(curFields.Count <= Err("ID") OrElse String.IsNullOrEmpty(curFields(Err("ID")).Trim),
                                                         "FITID" & Format(CDate(outRow("tDate").ToString), "yyyyMMdd") & hDate(tradeDate).ToString("000"),
                                                         curFields(Err("ID")).Trim)
                                End If
                                ' Copies the remaining mapped columns. Fields that are out of
                                ' range or blank leave the column DBNull, and that decides the
                                ' Total check and the Memo and Currency defaults further down.
                                For Each s As KeyValuePair(Of String, Integer) In Err
                                    If curFields.Count = 0 OrElse s.Value > curFields.Count - 1 OrElse
                                       {"tDate", "sDate", "ID"}.Contains(s.Key) OrElse
                                       String.IsNullOrEmpty(curFields(s.Value).Trim) Then Continue For
                                    Try
                                        ' Amounts are parsed by ParseDecimal and stored as
                                        ' formatted text, with five decimals for Rate and two for
                                        ' the rest; for example "(12.5)" parses to -12.5 under an
                                        ' en-US UI culture.
                                        If {"Total", "Rate", "Fees", "Price"}.Contains(s.Key) Then
                                            outRow.Item(s.Key) = FormatNumber(ParseDecimal(If(String.IsNullOrEmpty(curFields(s.Value).Trim), "0", curFields(s.Value).Trim)),
                                                                              If(s.Key.Equals("Rate"), 5, 2), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                                        Else
                                            ' Units keeps its text only when IsNumeric accepts it
                                            ' and is otherwise "0"; all other columns are copied
                                            ' as trimmed text.
                                            outRow(s.Key) = If(s.Key.Equals("Units"),
                                                              If(IsNumeric(curFields(s.Value).Trim), curFields(s.Value).Trim, "0"),
                                                                 curFields(s.Value).Trim)
                                        End If
                                    Catch ex As Exception
                                        ' Any failure while filling one column is logged with the
                                        ' parser's line number and the raw row, and the remaining
                                        ' columns are still filled.
                                        uStr.Append($"Pop datarow, Line:{tfp.LineNumber}, Item: {s.Key}, Index: {s.Value}{vbNewLine}{String.Join(", ", curFields)}{vbNewLine}{vbNewLine}")
                                    End Try
                                Next
                                ' Err keys only ever come from Headers or are tDate and sDate, so
                                ' neither lookup finds a key. The stock name then falls back to
                                ' the ticker column, and xCUSIP stays Nothing.
                                Dim cusipKey As String = Err.Keys.Where(Function(x) {"CUSIP", "SEDOL", "ISIN"}.Contains(x) AndAlso Err(x) > (curFields.Count - 1) AndAlso Not String.IsNullOrEmpty(curFields(Err(x)))).DefaultIfEmpty(Nothing).FirstOrDefault
                                Dim tickerKey As String = Err.Keys.Where(Function(x) {"Security Name", "Name"}.Contains(x) AndAlso
                                                          Err(x) > (curFields.Count - 1) AndAlso Not String.IsNullOrEmpty(curFields(Err(x)))).DefaultIfEmpty(Nothing).FirstOrDefault
                                Try
                                    ' A StockID is added only for a non-blank ticker that is not
                                    ' already in stLst and not in stockTable's Ticker column, so
                                    ' the first row for a ticker supplies its price and price
                                    ' date. A zero or negative price becomes 0; a DBNull price
                                    ' makes CDec throw, and the ticker is logged instead of added.
                                    If Not String.IsNullOrEmpty(curFields(Err("Ticker")).Trim) AndAlso
                                       Not stLst.Where(Function(x) x.xTicker = curFields(Err("Ticker")).Trim).Any AndAlso
                                       Not stockTable.Rows.Cast(Of DataRow).Any(Function(x) x.Item("Ticker").ToString.Equals(curFields(Err("Ticker")).Trim)) AndAlso
                                       Not stLst.Any(Function(x) x.xTicker = curFields(Err("Ticker")).Trim) Then

                                        stLst.Add(New StockID With {
                                                    .xTicker = curFields(Err("Ticker")).Trim,
                                                    .xName = curFields(Err(If(IsNothing(tickerKey), "Ticker", tickerKey))).Trim,
                                                    .xCUSIP = If(IsNothing(cusipKey), Nothing, curFields(Err(cusipKey)).Trim),
                                                    .xPriceDate = tradeDate,
                                                    .xPrice = If(CDec(outRow.Item("Price")) > 0D, Math.Abs(CDec(outRow.Item("Price"))), 0D)})

                                    End If
                                Catch ex As Exception
                                    uStr.Append($"Add stList, Line:{tfp.LineNumber}, Err: {ex.Message}{vbNewLine}{String.Join(", ", curFields)}{vbNewLine}{vbNewLine}")
                                End Try
                                ' Rows without a Total are not imported. OAction keeps the
                                ' original action text, Memo defaults to Action and Currency
                                ' defaults to curCurr.
                                If Not IsDBNull(outRow.Item("Total")) Then
                                    Try
                                        outRow("OAction") = If(IsDBNull(outRow.Item("Action")), String.Empty, CStr(outRow.Item("Action")))
                                        If IsDBNull(outRow("Memo")) Then
                                            outRow("Memo") = outRow.Item("Action")
                                        End If
                                        If IsDBNull(outRow.Item("Currency")) Then
                                            outRow("Currency") = curCurr
                                        End If
                                        retTable.Rows.Add(outRow)
                                        Continue Do
                                    Catch ex As Exception
                                        uStr.Append($"Add row:{ex.Message}{vbNewLine}{String.Join(", ", outRow.ItemArray)}{vbNewLine}{vbNewLine}")
                                        Continue Do
                                    End Try
                                Else
                                    outRow.Delete()
                                End If
                            Else
                                ' A date that fails to parse is reported only once the parser's
                                ' LineNumber is past 2, so an unrecognised line at the very top
                                ' produces no message.
                                If tfp.LineNumber > 2 Then
                                    uStr.Append($"Date Parse fail:{vbNewLine}{String.Join(", ", curFields)}{vbNewLine}{vbNewLine}")
                                End If
                            End If
                        Loop
                    Catch ex As Exception
                        ' The exception is counted by its message. The outer loop then resumes at
                        ' the next row, where header detection runs again.
                        If errLst.ContainsKey(ex.Message) Then
                            errLst(ex.Message) += 1
                        Else
                            errLst.Add(ex.Message, 1)
                        End If
                    End Try
                End While
            Catch ex As Exception
                If errLst.ContainsKey(ex.Message) Then
                    errLst(ex.Message) += 1
                Else
                    errLst.Add(ex.Message, 1)
                End If
            End Try
            ' Distinct uses StockID.Equals to drop duplicates before the stock table is updated.
            If stLst.Count > 0 Then
                UpdateStockTable(stockTable, stLst.Distinct.ToList, tBox)
            End If
            ' An empty result always produces a warning, with the diagnostics attached when there
            ' are more than five characters of them. Otherwise a warning appears only when
            ' diagnostics or counted exceptions exist.
            If retTable.Rows.Count = 0 Then
                MessageBox.Show("No transactions found." & vbNewLine & "See help file for Generic CSV file layout." & vbCr & vbCr & If(uStr.Length > 5, uStr.ToString, Nothing), "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ElseIf uStr.Length > 5 OrElse errLst.Count > 0 Then
                MessageBox.Show(String.Join(vbNewLine, hLst.Distinct.ToArray) & vbCr & vbCr & uStr.ToString, "Errors loading file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            If retTable.Rows.Count > 0 Then
                Try
                    Dim fileName As String = New IO.FileInfo(fpath).Name
                    If fileName.Contains("_") Then
                        Dim pattern As String = "_([^_]+)_"
                        ' The account number is the first text between two underscores; for
                        ' example "acct_12345_x.csv" gives "12345" and a Tag of "AC:xxxxx12345". A
                        ' name with only one underscore has no match, so indexing throws, and the
                        ' empty Catch absorbs it.
                        Dim accnum As String = Regex.Matches(fileName, pattern, RegexOptions.IgnoreCase)(0).Groups(1).Value.Trim
                        If Not String.IsNullOrEmpty(accnum) AndAlso IsNumeric(accnum) Then
                            tBox.Tag = $"AC:{accnum.PadLeft(10, "x"c)}"
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End Using
        stLst.Clear()
        ' Returns True on every path that gets here; problems are reported through the dialogs,
        ' not through the return value.
        Return True
    End Function
    ''' <summary>
    ''' Tries the UI culture first with NumberStyles.Any and then with the narrower set, next US and
    ''' then German formats, and then the invariant culture. The last fallback is CDec of the text
    ''' if IsNumeric accepts it, else 0.
    ''' </summary>
    Public Function ParseDecimal(value As String) As Decimal
        Dim result As Decimal = 0
        Dim nStyles As Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingWhite Or
                                                    Globalization.NumberStyles.AllowTrailingWhite Or
                                                    Globalization.NumberStyles.AllowLeadingSign Or
                                                    Globalization.NumberStyles.AllowTrailingSign Or
                                                    Globalization.NumberStyles.AllowParentheses Or
                                                    Globalization.NumberStyles.AllowDecimalPoint Or
                                                    Globalization.NumberStyles.AllowThousands Or
                                                    Globalization.NumberStyles.AllowExponent
        ' NumberStyles.Any allows parentheses and currency symbols, so "(12.50)" under an en-US UI
        ' culture returns -12.50 at this step.
        If Decimal.TryParse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentUICulture, result) OrElse
            Decimal.TryParse(value, nStyles, Globalization.CultureInfo.CurrentUICulture, result) Then
            Return result
        ElseIf Decimal.TryParse(value, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, providerUS, result) OrElse
               Decimal.TryParse(value, nStyles, providerDE, result) Then
            Return result
        Else
            Try
                ' Throws on anything the invariant culture rejects; the Catch then decides between
                ' CDec of the text and zero.
                Return Decimal.Parse(value, nStyles, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return CDec(If(IsNumeric(value), value, "0.0"))
            End Try
        End If
    End Function
    ''' <summary>
    ''' For each collected stock, either updates the row with the same Ticker or appends a new row;
    ''' a failure for one stock is written to xBox and the loop continues with the next.
    ''' </summary>
    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox)
        For Each stk As StockID In stockList
            Dim xKey As Integer = 0
            Try
                Dim row As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x.Item("Ticker").Equals(stk.xTicker)).FirstOrDefault
                Try
                    ' The next generated CUSIP number is one more than the largest numeric suffix
                    ' after "iCreateOFX"; for example, existing suffixes 0007 and 0012 give 13,
                    ' written as "iCreateOFX0013". Rows added earlier in this loop count too, so
                    ' each new stock gets a fresh number. A suffix that is not a number throws,
                    ' which sets xKey to 1.
                    xKey = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x.Item("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                Catch ex As Exception
                    xKey = 1
                End Try
                If row Is Nothing Then
                    Dim newRow As DataRow = stockTable.NewRow()
                    ' The ItemArray assumes the table's columns are in the order Ticker, Name,
                    ' CUSIP, Price, PriceDate.
                    newRow.ItemArray = New Object() {stk.xTicker, stk.xName, If(IsNothing(stk.xCUSIP), "iCreateOFX" & xKey.ToString("0000"), stk.xCUSIP), stk.xPrice, stk.xPriceDate}
                    stockTable.Rows.Add(newRow)
                Else
                    ' An existing row keeps its Name and CUSIP when the stock has none, while
                    ' Price and PriceDate are always overwritten.
                    row.BeginEdit()
                    row.Item("Name") = If(IsNothing(stk.xName), row.Item("Name"), stk.xName)
                    row.Item("CUSIP") = If(IsNothing(stk.xCUSIP), row.Item("CUSIP"), stk.xCUSIP)
                    row.Item("Price") = stk.xPrice
                    row.Item("PriceDate") = stk.xPriceDate
                    row.EndEdit()
                End If
            Catch ex As Exception
                xBox.AppendText("updStock: " & ex.Message & vbNewLine & String.Join(", ", New String() {stk.xName, stk.xTicker, stk.xCUSIP}) & vbNewLine & vbNewLine)
            End Try
        Next
    End Sub

End Class
