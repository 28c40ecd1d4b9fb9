' Reads a brokerage CSV export into transaction rows of a caller-supplied DataTable and keeps a
' per-ticker list of the most recent price seen. Gettrans walks the file line by line, builds one
' row per dated line, maps the raw action text to account action names, and records problems as
' text instead of stopping. After the loop it writes those problems to the TextBox and hands the
' collected prices to UpdateStockTable. It then fills in missing tickers on exchange rows.
' UpdateStockTable adds or refreshes rows in the stock table, giving new tickers a generated
' CUSIP.
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Contract used to load this importer: one call builds its toolbar button, the other fills the
''' transaction and stock tables from a file and reports problems in the TextBox.
''' </summary>
Public Interface IDynamic
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
    Function GetButton(btName As String) As ToolStripButton
End Interface
Public Class BMOInvestorline
    Implements IDynamic

    ''' <summary>
    ''' Builds a fixed 140x40 image-only button showing the logo resource, so btName is held in Text
    ''' but is not displayed.
    ''' </summary>
    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {
            .AutoSize = False,
            .Size = New Size(140, 40),
            .Name = "BMOInvestorline",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.BMO_Logo,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "BMO Investorline"}
    End Function

    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()

        Dim csvParser As TextFieldParser = New TextFieldParser(fpath) With {
            .TextFieldType = FieldType.Delimited,
            .Delimiters = {","},
            .HasFieldsEnclosedInQuotes = True
        }
        ' Latest known price per ticker, built during the read and merged into stockTable after
        ' the loop.
        Dim stockList As New List(Of StockID)

        Dim row As DataRow = Nothing
        Dim bld As New StringBuilder
        ' Per-trade-date counters used to number rows that share a date; they make the FITID
        ' unique within one file.
        Dim dateSeq As Dictionary(Of Date, Integer) = New Dictionary(Of Date, Integer)
        Dim datefrmts() As String = {"yyyy MM dd", "yyyy M d", "yyyy-MM-dd", "yyyy-M-d"}
        Dim setDate As Date = Nothing

        ' Zero-based CSV field index for each DataTable column copied straight from a line; Date
        ' is field 0 and settlement date is field 1.
        Dim colPosition As New Dictionary(Of String, Integer) From {{"Action", 2}, {"Units", 5}, {"Ticker", 4}, {"Price", 6}, {"Memo", 3}, {"Total", 8}, {"Currency", 9}}
        Do While csvParser.EndOfData = False
            Dim bmoline As String() = csvParser.ReadFields()

            ' Lines with fewer than nine fields or an empty first field are skipped silently; only
            ' a non-empty first field that fails to parse as a date is reported.
            If bmoline.Count >= 9 AndAlso Not String.IsNullOrEmpty(bmoline(0)) Then
                Dim tDate As Date = Nothing
                If Date.TryParseExact(bmoline(0).Trim, datefrmts, Nothing, DateTimeStyles.None, tDate) Then
                    Try
                        row = retTable.NewRow
                        ' A settlement date that fails to parse is not reported.
                        Date.TryParseExact(bmoline(1).Trim, datefrmts, Nothing, DateTimeStyles.None, setDate)
                        row("tDate") = tDate.ToShortDateString
                        row("sDate") = setDate.ToShortDateString

                        If dateSeq.ContainsKey(tDate) Then
                            dateSeq(tDate) += 1
                        Else
                            dateSeq.Add(tDate, 1)
                        End If
                        ' Example: the third line dated 2021-03-05 gets FITID20210305003.
                        row("FITID") = "FITID" & Format(CDate(row("tDate").ToString), "yyyyMMdd") & dateSeq(tDate).ToString("000")
                        For Each col In colPosition
                            If Not String.IsNullOrEmpty(bmoline(col.Value)) Then
                                ' Total is reformatted to two decimals; other fields are copied
                                ' trimmed, and empty fields leave the column unset.
                                row(col.Key) = If(col.Key.Equals("Total"), FormatNumber(bmoline(col.Value).Trim, 2), bmoline(col.Value).Trim)
                            End If
                        Next
                        ' Keeps the raw action text before the Select Case below replaces Action.
                        row("OAction") = row("Action")

                        Select Case row("Action").ToString
                            Case "Exchange"
                                row("Price") = 0
                                row("Action") = If(CDec(row("Units")) > 0, "Mutual Fund - Exchange (Buy)", "Mutual Fund - Exchange (Sell)")
                            ' Without a ticker the sign of Total picks deposit or withdrawal. With
                            ' a ticker, a positive Total is income; otherwise a memo starting with
                            ' "INT" marks margin interest and anything else is an expense.
                            Case "Interest"
                                row("Action") = If(String.IsNullOrEmpty(bmoline(colPosition("Ticker"))), If(CDec(row("Total")) > 0, "Cash Deposit", "Cash Withdrawal"),
                                                                                                    If(CDec(row("Total")) > 0, "Mutual Fund - MISC Income", If(CStr(row("Memo")).StartsWith("INT"), "Margin Interest", "Mutual Fund - Expense")))
                                row("Total") = Math.Abs(CDec(row("Total")))
                            Case "Dividend"
                                ' An empty price field means a cash dividend; a priced dividend is
                                ' treated as a reinvestment.
                                row("Action") = If(String.IsNullOrEmpty(bmoline(colPosition("Price"))), "Mutual Fund - DIV Income", "Mutual Fund - Re Invest")
                                row("Option") = "DIV"
                            Case "Non resident tax"
                                row("Action") = If(String.IsNullOrEmpty(bmoline(colPosition("Ticker"))), "Cash Withdrawal", "Mutual Fund - Expense")
                            Case "Buy"
                                row("Action") = "Mutual Fund - Buy"
                            Case "Transfer out", "Transfer in"
                                ' The sign of Units, not the action text, decides the direction.
                                row("FundAcc") = If(CDec(row("Units")) > 0, "IN", "OUT")
                                row("Action") = "Mutual Fund - Transfer"
                            Case "Reinvestment"
                                row("Action") = "Mutual Fund - Re Invest"
                        End Select

                        ' Total is stored as a magnitude; direction is carried by the Action name.
                        row("Total") = If(IsDBNull(row("Total")), 0, Math.Abs(CDec(row("Total"))))
                        If {"Reinvestment", "Dividend", "Non resident tax"}.Contains(bmoline(colPosition("Action"))) Then
                            ' Derives a price when the file gives none, e.g. Total 12.50 and Units
                            ' 5 give 2.5000. A zero or missing unit count throws here, and the
                            ' outer Catch logs the error and skips the line.
                            row("Price") = If(String.IsNullOrEmpty(bmoline(colPosition("Price"))), FormatNumber(CDec(row("Total")) / CDec(row("Units")), 4), row("Price"))
                        End If


                        ' Yields Date's default value when the ticker is empty or not yet in
                        ' stockList; the checks below use that value to mean "unknown".
                        Dim knownDate As Date = (From x In stockList Where Not String.IsNullOrEmpty(bmoline(colPosition("Ticker"))) AndAlso x.xTicker.Equals(bmoline(colPosition("Ticker")))).Select(Function(x) x.xPriceDate).FirstOrDefault
                        If knownDate = #12:00:00 AM# AndAlso Not String.IsNullOrEmpty(bmoline(colPosition("Ticker"))) Then
                            ' The first line for a ticker takes its Memo as the name and its
                            ' price, even if that price is zero.
                            stockList.Add(New StockID With {.xTicker = bmoline(colPosition("Ticker")), .xName = bmoline(colPosition("Memo")), .xPriceDate = tDate, .xPrice = CDec(row("Price"))})
                        ElseIf knownDate <> #12:00:00 AM# AndAlso knownDate.ToOADate < tDate.ToOADate AndAlso Not String.IsNullOrEmpty(bmoline(colPosition("Price"))) AndAlso CDec(row("Price")) <> 0 Then
                            ' StockID is a structure, so this is a copy; the changed copy must be
                            ' written back into the list by index or the update is lost.
                            Dim stock As StockID = (From x In stockList Where x.xTicker.Equals(bmoline(colPosition("Ticker")))).FirstOrDefault
                            stock.xPrice = CDec(row("Price"))
                            stock.xPriceDate = tDate
                            stockList(stockList.FindIndex(Function(x) x.xTicker.Equals(bmoline(colPosition("Ticker"))))) = stock
                        End If
                        If Not String.IsNullOrEmpty(row("Total").ToString) Then
                            Try
                                retTable.Rows.Add(row)
                            Catch ex As Exception
                                ' A rejected row, for example one that breaks a table constraint,
                                ' is reported with its values.
                                bld.Append(ex.Message + vbCrLf + String.Join(", ", row.ItemArray) + vbCrLf + vbCrLf)
                            End Try
                        Else
                            row.Delete()
                        End If

                    Catch ex As Exception
                        bld.Append(ex.Message + vbCrLf + vbCrLf)
                    End Try
                Else
                    bld.Append("Date Parse fail:" + vbCrLf + String.Join(", ", bmoline) + vbCrLf + vbCrLf)
                End If
            End If
        Loop

        If bld.Length > 0 Then
            tBox.AppendText(bld.ToString)
        End If

        If stockList.Count > 0 Then
            UpdateStockTable(stockTable, stockList)
        End If

        If retTable.Rows.Count = 0 Then
            MessageBox.Show("No transactions found." + vbCrLf + "Make sure you have selected a BMO Investorline CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Exchange lines may lack a ticker. Each one takes the ticker of the first row on the
            ' same trade date whose Action differs, which may be the other half of the exchange.
            Dim exchangeRows = (From x In retTable.Rows
                                Where {"Mutual Fund - Exchange (Buy)", "Mutual Fund - Exchange (Sell)"}.Contains(x("Action").ToString) AndAlso IsDBNull(x("Ticker"))).ToList
            For Each exchangeRow As DataRow In exchangeRows
                Try
                    exchangeRow("Ticker") = (From q In retTable.Rows Where exchangeRow("tDate").Equals(q("tDate")) AndAlso Not exchangeRow("Action").Equals(q("Action"))).Select(Function(q) q("Ticker")).FirstOrDefault
                Catch ex As Exception

                End Try
            Next
        End If

        ' Problems are reported through the TextBox and message box, so the result is True
        ' whenever the method returns.
        Return True
    End Function

    ''' <summary>
    ''' Value type, so copies read from stockList must be written back to take effect.
    ''' </summary>
    Public Structure StockID
        Dim xTicker As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As Date
    End Structure

    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID))
        For Each x In stockList
            ' Matches the stock table row by ticker text; a row with no match gets a new entry.
            Dim currStockRow As DataRow = (From y In stockTable.Rows
                                           Where y("Ticker").ToString = x.xTicker).Select(Function(y) CType(y, DataRow)).FirstOrDefault
            If currStockRow Is Nothing Then
                Dim iLast As Integer = 0
                Try
                    ' The next id is one past the largest numeric suffix among CUSIPs starting
                    ' with "iCreateOFX", e.g. iCreateOFX0007 leads to iCreateOFX0008. With none,
                    ' Max throws, and the Catch starts numbering at 1.
                    iLast = (From y In stockTable.Rows Where y("CUSIP").ToString.StartsWith("iCreateOFX") Select CInt(y("CUSIP").ToString.Replace("iCreateOFX", Nothing))).Max + 1
                Catch ex As Exception
                    iLast = 1
                End Try
                Dim row As DataRow = stockTable.NewRow
                ' Values are placed by position, so this depends on stockTable's column order
                ' being Ticker, name, CUSIP, Price, PriceDate.
                row.ItemArray = New Object() {x.xTicker, x.xName, "iCreateOFX" & iLast.ToString("0000"), x.xPrice, x.xPriceDate}
                stockTable.Rows.Add(row)
            Else
                currStockRow.BeginEdit()
                ' A stored price is replaced only by a strictly newer price date; an empty stored
                ' price is always filled.
                currStockRow("Price") = If(IsDBNull(currStockRow("Price")), x.xPrice, If(x.xPriceDate.ToOADate > CDate(currStockRow("PriceDate")).ToOADate, x.xPrice, currStockRow("Price")))
                ' Follows the same rule as Price, so the stored date stays paired with the stored
                ' price.
                currStockRow("PriceDate") = If(IsDBNull(currStockRow("PriceDate")), x.xPriceDate, If(x.xPriceDate.ToOADate > CDate(currStockRow("PriceDate")).ToOADate, x.xPriceDate, currStockRow("PriceDate")))
                currStockRow.EndEdit()
            End If
        Next
    End Sub
End Class
