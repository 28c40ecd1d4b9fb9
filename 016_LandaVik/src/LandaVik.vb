' Loads a user-chosen XLS export through OLE DB and turns its trade rows into transaction rows in
' retTable, adding any security not yet in stockTable. GetConnection picks an installed ACE or Jet
' provider and opens the sheet with HDR=No, so the header text arrives as data row 0. Gettrans
' reads that row into a name-to-column map, then walks every row, using GetAction for the action
' text and a per-day counter to build FITIDs. Rows with positive accrued income produce a second
' transaction row. GetButton supplies the fixed-size, image-only toolbar button for this importer.
Imports System.Math

Public Class LandaVik
    Implements IDynamic
    Public ownDialog As Boolean = True
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        ' The button is 140 by 40 and shows only the logo image, because DisplayStyle is Image, so
        ' btName is stored as Text but not drawn. Name and Tag are both "LandaVik".
        Dim retButt As New ToolStripButton With {
            .AutoSize = False, .Size = New Size(140, 40),
            .Name = "LandaVik",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.evelyn_logo,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "LandaVik"
        }
        Return retButt
    End Function

    Public Structure StockID
        Implements IEquatable(Of StockID)

        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String
        ''' <summary>
        ''' Takes the first branch when either side has no CUSIP, and the second branch, which also
        ''' compares CUSIPs, when both have one. Both branches also need matching ticker and name
        ''' and need other's price date to be earlier than this one's.
        ''' </summary>
        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
                Return (other.xPriceDate.ToOADate < xPriceDate.ToOADate) AndAlso
                    (xTicker.Equals(other.xTicker)) AndAlso
                    xName.Equals(other.xName)
            Else
                Return (other.xPriceDate.ToOADate < xPriceDate.ToOADate) AndAlso
                    (xTicker.Equals(other.xTicker)) AndAlso
                    (xCUSIP.Equals(other.xCUSIP)) AndAlso
                    xName.Equals(other.xName)
            End If
        End Function
    End Structure

    ''' <summary>
    ''' Clears and shows the text box, asks for a file, picks the first sheet with at least four
    ''' columns, maps headers to positions, then converts each dated row. Rows that throw are
    ''' skipped, and their messages are collected into errorList with no duplicates.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        With tBox
            .Visible = True
            .SelectionStart = 0
            .ReadOnly = True
            .ScrollBars = ScrollBars.Both
            .BringToFront()
        End With
        Dim errorList = New List(Of String)
        Dim tDate As Date = Date.MinValue
        Dim sDate As Date = Date.MinValue
        Dim r As Integer
        ' If the dialog is cancelled, the method returns before retTable is touched. fpath is
        ' passed ByVal, so the chosen path only replaces the local copy.
        Using ofdFile = New OpenFileDialog With {.FileName = Nothing, .Filter = "LandaVik XLS Files|*.xls;*.XLS", .Title = "Select LandaVik XLS File"}
            If ofdFile.ShowDialog() = DialogResult.OK Then
                fpath = ofdFile.FileName
                retTable.Rows.Clear()
            Else
                Return False
            End If
        End Using
        ' A Nothing connection means GetConnection found no usable ACE or Jet provider, or that
        ' enumerating providers threw.
        Dim cnSheet As OleDb.OleDbConnection = GetConnection(fpath)
        Dim xTable As New DataTable
        If IsNothing(cnSheet) Then
            MessageBox.Show("Cannot load Excel file without either:" & vbCrLf &
                            "1. Excel being installed." & vbCrLf &
                            "OR:" & vbCrLf &
                            "2. Access DB Engine driver installed." & vbCrLf &
                            vbCrLf &
                            "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.",
                            "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0,
                            "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                            "Access DB Engine Redistributables")
            Return False
        Else
            Try
                cnSheet.Open()
                Dim schemaTable As DataTable =
                cnSheet.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                For r = 0 To schemaTable.Rows.Count - 1
                    'Get incoming data table
                    Using sdepAdapter As New OleDb.OleDbDataAdapter("SELECT * FROM [" & CStr(schemaTable.Rows(r)("TABLE_NAME")).Replace("]", "]]") & "]", cnSheet)
                        sdepAdapter.Fill(xTable)
                        ' If the sheet gives fewer than four columns, its rows are cleared and the
                        ' next sheet is tried. Exit For keeps xTable filled from the first sheet
                        ' that has enough columns.
                        If (From xColumn As DataColumn In xTable.Columns
                            Select xColumn.ColumnName).Count < 4 Then '# of columns
                            xTable.Clear()
                        Else
                            Exit For
                        End If
                    End Using
                Next
                cnSheet.Close()
            Catch ex As Exception
                MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message,
                                "Excel Error.",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

            ' Parentheses are allowed here, so a string such as "(1,250.50)" parses as -1250.50,
            ' and currency symbols and thousands separators are accepted too.
            Dim noStyle As Globalization.NumberStyles = Globalization.NumberStyles.AllowLeadingSign Or
                                                        Globalization.NumberStyles.AllowParentheses Or
                                                        Globalization.NumberStyles.AllowDecimalPoint Or
                                                        Globalization.NumberStyles.AllowThousands Or
                                                        Globalization.NumberStyles.AllowCurrencySymbol
            ' en-GB fixes the decimal point as "." and the thousands separator as ",", whatever
            ' the machine's culture is.
            Dim culInfo As New Globalization.CultureInfo("en-GB")
            'hdict = header columns dictionary
            Dim hdict As Dictionary(Of String, Integer) = (From x In If(xTable.Rows.Count > 0, xTable.Rows(0).ItemArray, {})
                                                           Where Not IsDBNull(x)
                                                           ).
                ToDictionary(Of String, Integer)(Function(p) CStr(p).Replace(ChrW(10), String.Empty), Function(p) Array.IndexOf(xTable.Rows(0).ItemArray, CObj(p)))
            ' An empty sheet gives an empty map, so it falls into this error branch as well.
            If hdict.Count < 4 Then
                MessageBox.Show("The Selected file does not contain the required columns for processing.",
                                "LandaVik Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                ' When these headers are absent, they fall back to fixed column positions. For
                ' example, Quantity becomes column 4 and TransactionReference becomes column 11.
                If Not hdict.ContainsKey("Quantity") Then
                    hdict.Add("Quantity", 4)
                End If
                If Not hdict.ContainsKey("Charges") Then
                    hdict.Add("Charges", 6)
                End If
                If Not hdict.ContainsKey("AccruedIncome") Then
                    hdict.Add("AccruedIncome", 7)
                End If
                If Not hdict.ContainsKey("Consideration") Then
                    hdict.Add("Consideration", 8)
                End If
                If Not hdict.ContainsKey("ExchangeRates") Then
                    hdict.Add("ExchangeRates", 10)
                End If
                If Not hdict.ContainsKey("TransactionReference") Then
                    hdict.Add("TransactionReference", 11)
                End If
                Dim tAction As String = String.Empty
                ' Counts rows per calendar day. The key comes from CDate(ToShortDateString), which
                ' drops the time part, so the count runs per day and not per timestamp.
                Dim tDictP As New Dictionary(Of Date, Integer)
                Dim sTicker As String = String.Empty
                For Each iRow As DataRow In xTable.Rows
                    Try
                        ' The header row itself fails here because its cell holds the text "Trade
                        ' Date", so it is skipped. If IsDate succeeds, AndAlso short-circuits and
                        ' TryParseExact never runs. Otherwise TryParseExact fills tDate with
                        ' "yyyy-M-d" style text. Missing "Trade Date", "Security Name",
                        ' "DealingPrice" or "TradeType" headers raise KeyNotFoundException, which
                        ' the Catch below records.
                        If (Not IsDate(iRow(hdict("Trade Date"))) AndAlso Not Date.TryParseExact(CStr(iRow(hdict("Trade Date"))),
                                                    {"yyyy-M-d",
                                                    "yyyy-M-dd"},
                                                    Nothing, Globalization.DateTimeStyles.None,
                                                    tDate)) Then
                            Continue For
                        Else
                            tAction = Me.GetAction(iRow, hdict)
                            ' If IsDate accepted the cell, the date comes from CDate here. If not,
                            ' tDate keeps the value TryParseExact just wrote into it.
                            tDate = If(IsDate(iRow(hdict("Trade Date"))), CDate(iRow(hdict("Trade Date"))), tDate)
                            'find StockID to add to DB
                            Dim testRow = (From xRow As DataRow In stockTable.Rows
                                           Where xRow("Name").Equals(iRow(hdict("Security Name")))
                                           Select xRow).FirstOrDefault
                            If IsNothing(testRow) Then
                                Dim securityName As String = iRow(hdict("Security Name")).ToString
                                Dim nRow As DataRow = stockTable.NewRow
                                ' The ticker is the text after the last "(", trimmed of spaces and
                                ' ")". For example, "Some Fund Acc (XYZ)" gives "XYZ". With no
                                ' "(", LastIndexOf returns -1, so the whole name is used. The same
                                ' value is stored as CUSIP.
                                sTicker = securityName.Substring(securityName.LastIndexOf("("c) + 1).Trim.Trim(")"c)
                                nRow("Ticker") = sTicker
                                nRow("Name") = iRow(hdict("Security Name"))
                                nRow("CUSIP") = sTicker
                                ' A starting price is recorded only when DealingPrice mentions
                                ' GBP. For example, "GBP 12.5" gives 12.50000 after formatting.
                                ' Any other currency, or an empty cell, gives a starting price of
                                ' 0.
                                If Not IsDBNull(iRow(hdict("DealingPrice"))) AndAlso
                                        iRow(hdict("DealingPrice")).ToString.IndexOf("GBP") > -1 Then
                                    nRow("Price") = Decimal.Parse(iRow(hdict("DealingPrice")).ToString.Replace("GBP", String.Empty), culInfo).ToString("N5")
                                Else
                                    nRow("Price") = 0.0
                                End If
                                nRow("PriceDate") = tDate
                                stockTable.Rows.Add(nRow)
                            End If
                            'Add to tDict for FITID
                            If tDictP.ContainsKey(CDate(tDate.ToShortDateString)) Then
                                tDictP(CDate(tDate.ToShortDateString)) += 1
                            Else
                                tDictP.Add(CDate(tDate.ToShortDateString), 1)
                            End If

                            Dim newTRow As DataRow = retTable.NewRow
                            newTRow("tDate") = tDate
                            newTRow("sDate") = tDate
                            ' The FITID joins the trade day and a three-digit count within that
                            ' day. The second row dated on a given day ends in its yyyyMMdd digits
                            ' followed by 002.
                            newTRow("FITID") = String.Format("FITID{0}{1:000}", Format(tDate, "yyyyMMdd"), tDictP(CDate(tDate.ToShortDateString)))
                            newTRow("Ticker") = (From nRow As DataRow In stockTable.Rows
                                                 Where nRow("Name").Equals(iRow(hdict("Security Name")))
                                                 Select nRow("Ticker")).FirstOrDefault
                            newTRow("OAction") = tAction
                            newTRow("Action") = tAction
                            ' Numeric cells pass through unchanged, and string cells are parsed
                            ' with noStyle and en-GB. Abs removes the sign, so buys and sells both
                            ' store positive units, and the direction lives in Action.
                            newTRow("Units") = Abs(If(Not TypeOf iRow(hdict("Quantity")) Is String, iRow(hdict("Quantity")), Decimal.Parse(CStr(iRow(hdict("Quantity"))), noStyle, culInfo)))

                            If IsDBNull(iRow(hdict("Consideration"))) Then
                                'less likely as shares being moved to a new Evelyn account. 
                                'I guess cash being transferred between two Evelylyn accounts would also work this way...maybe.
                                newTRow("Price") = Decimal.One
                                ' When TradeType has a value, the row is treated as a movement of
                                ' holdings. The price becomes 0, the units keep their sign, and
                                ' FundAcc is "IN" for a positive quantity and "OUT" otherwise.
                                If Not IsDBNull(iRow(hdict("TradeType"))) AndAlso
                                        CStr(iRow(hdict("TradeType"))).IndexOf("") > -1 Then
                                    newTRow("Price") = 0.0
                                    newTRow("Units") = If(Not TypeOf iRow(hdict("Quantity")) Is String, iRow(hdict("Quantity")), Decimal.Parse(CStr(iRow(hdict("Quantity"))), noStyle, culInfo))
                                    newTRow("FundAcc") = If(CDec(iRow(hdict("Quantity"))) > 0, "IN", "OUT")
                                End If
                            Else
                                'handle other currencies! 
                                Dim xRate As Decimal = If(IsDBNull(iRow(hdict("ExchangeRates"))), Decimal.One, Decimal.Parse(Convert.ToString(iRow(hdict("ExchangeRates")), culInfo), noStyle, culInfo))
                                'Is the exchange rate correct? 
                                Dim secCurr As String = If(IsDBNull(iRow(hdict("DealingPrice"))), "GBP", CStr(iRow(hdict("DealingPrice"))).Substring(0, 3))
                                newTRow("Price") = (If(IsDBNull(iRow(hdict("DealingPrice"))), Decimal.Zero, Decimal.Parse(iRow(hdict("DealingPrice")).ToString.Replace(secCurr, String.Empty).Trim, culInfo)) * xRate).ToString("N5")
                                ' String considerations are parsed with noStyle, so a bracketed
                                ' amount becomes negative. Numeric cells are kept as they are.
                                Dim TotalIS As Object = If(Not TypeOf iRow(hdict("Consideration")) Is String,
                                                           iRow(hdict("Consideration")),
                                                           Decimal.Parse(iRow(hdict("Consideration")).ToString.Trim, noStyle, culInfo))
                                If Not IsDBNull(iRow(hdict("AccruedIncome"))) Then
                                    Dim accrued As Decimal = Decimal.Parse(Convert.ToString(iRow(hdict("AccruedIncome")), culInfo), noStyle, culInfo)
                                    ' Negative accrued income is booked as Fees, and the total is
                                    ' the absolute consideration. Positive accrued income is
                                    ' subtracted instead: a consideration of 1,000 with 25 accrued
                                    ' gives a Total of 975, and the 25 is written as its own row
                                    ' further down.
                                    If accrued < 0 Then
                                        newTRow("Fees") = Abs(accrued)
                                        newTRow("Total") = Abs(CDec(TotalIS))
                                    Else
                                        newTRow("Total") = Abs(CDec(TotalIS)) - accrued
                                    End If
                                Else
                                    ' Without accrued income, the consideration is stored with its
                                    ' sign and without Abs.
                                    newTRow("Total") = TotalIS
                                End If
                                If Not IsDBNull(iRow(hdict("Charges"))) Then 'Need to check in sample files if it can overwrite the accrued figure.
                                    ' This runs after the accrued-income step. So when Charges has
                                    ' a value, its absolute amount replaces any Fees set from
                                    ' negative accrued income.
                                    newTRow("Fees") = Abs(Decimal.Parse(Convert.ToString(iRow(hdict("Charges")), culInfo), noStyle, culInfo))
                                End If

                            End If

                            newTRow("Memo") = String.Format("{0} {1} {2}",
                                                            iRow(hdict("TradeType")),
                                                            iRow(hdict("Security Name")),
                                                            (If(iRow(hdict("TransactionReference")),
                                                               iRow(hdict("TransactionReference"))
                                                               ))
                                                            )


                            ' The main row is added before the accrued-income row, so the two rows
                            ' from one line get consecutive FITID numbers.
                            retTable.Rows.Add(newTRow)
                            'do we have accrued income? Write a record to capture it.
                            If (Not IsDBNull(iRow(hdict("AccruedIncome"))) AndAlso
                                        Decimal.Parse(Convert.ToString(iRow(hdict("AccruedIncome")), culInfo), noStyle, culInfo) > 0) Then
                                ' The day counter is bumped again so the extra row gets its own
                                ' FITID, for example 003 after the main row's 002.
                                tDictP(CDate(tDate.ToShortDateString)) += 1
                                newTRow = retTable.NewRow
                                newTRow("tDate") = tDate
                                newTRow("sDate") = tDate
                                newTRow("Ticker") = (From nRow As DataRow In stockTable.Rows
                                                     Where nRow("Name").Equals(iRow(hdict("Security Name")))
                                                     Select nRow("Ticker")).FirstOrDefault
                                newTRow("FITID") = String.Format("FITID{0}{1:000}", Format(tDate, "yyyyMMdd"), tDictP(CDate(tDate.ToShortDateString)))
                                newTRow("OAction") = String.Format("{0}_AccruedIncome", tAction)
                                newTRow("Action") = "Accrued Income"
                                ' Units times a Price of 1 equals Total.
                                newTRow("Units") = Decimal.Parse(Convert.ToString(iRow(hdict("AccruedIncome")), culInfo), noStyle, culInfo)
                                newTRow("Price") = 1
                                newTRow("Option") = "INTEREST"
                                newTRow("Total") = Decimal.Parse(Convert.ToString(iRow(hdict("AccruedIncome")), culInfo), noStyle, culInfo)
                                newTRow("Memo") = String.Format("{0} Accrued Income {1} {2}",
                                                                iRow(hdict("TradeType")),
                                                                iRow(hdict("Security Name")),
                                                                (If(iRow(hdict("TransactionReference")),
                                                                   iRow(hdict("TransactionReference"))
                                                                   ))
                                                                )
                                retTable.Rows.Add(newTRow)
                            End If
                        End If
                    Catch ex As Exception
                        ' The same message is stored only once, so a fault repeated on every row
                        ' appears as a single entry.
                        If errorList.IndexOf(String.Format("Error: {0}", ex.Message)) = -1 Then
                            errorList.Add(String.Format("Error: {0}", ex.Message))
                        End If
                    End Try
                Next iRow
                ' Errors are shown when any row failed or no row was produced, at most five of them.
                If retTable.Rows.Count = 0 OrElse errorList.Count > 0 Then
                    ' The text box set up at the start gets no text in this method. Errors reach
                    ' the user only through this message box.
                    MessageBox.Show(String.Format("The following errors were logged (max 5 items):{0}{1}{2}", vbCrLf, vbCrLf, String.Join(vbCrLf, errorList.Take(5))),
                                    "Error(s) loading Lightspeed CSV file",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    errorList.Clear()

                End If
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Buy, Sell, Subscription and Redemption are returned unchanged. Any other trade type gets the
    ''' sign of its quantity appended: "Dividend" with quantity -3 gives "Dividend-", and a quantity
    ''' of 0 also gives "-".
    ''' </summary>
    Private Function GetAction(dataRow As DataRow, hdict As Dictionary(Of String, Integer)) As String
        If dataRow(hdict("TradeType")).ToString() = "Buy" OrElse
            dataRow(hdict("TradeType")).ToString() = "Sell" OrElse
            dataRow(hdict("TradeType")).ToString() = "Subscription" OrElse
            dataRow(hdict("TradeType")).ToString() = "Redemption" Then
            Return CStr(dataRow(hdict("TradeType")))
        Else
            Return String.Format("{0}{1}", dataRow(hdict("TradeType")), If(CDec(dataRow(hdict("Quantity"))) > 0, "+", "-"))
        End If

    End Function

    ''' <summary>
    ''' Tries providers in a fixed order: ACE 12.0, then any other ACE version, then Jet 4.0, then
    ''' any other Jet entry, and returns Nothing if none is installed. Every connection uses HDR=No,
    ''' which is why Gettrans reads headers from row 0.
    ''' </summary>
    Private Function GetConnection(ByVal filePath As String) As OleDb.OleDbConnection
        'Determine file type & more specific providers.
        Dim ishtml As Boolean = False
        Try
            ' An .xls file that is really an HTML page is detected by its text containing "<html".
            ' It is then opened with the HTML Import property instead of an Excel one. If reading
            ' fails, ishtml stays False.
            ishtml = IO.File.ReadAllText(filePath).Contains("<html")
        Catch ex As Exception
        Finally
        End Try

        Try
            Dim fInfo As New IO.FileInfo(filePath)
            ' The enumerator returns one row per installed OLE DB provider, and column 0 holds the
            ' provider's name.
            Dim dt As DataTable = New OleDb.OleDbEnumerator().GetElements()
            Dim sProviders As List(Of String) = (From x As DataRow In dt.Rows Select CStr(x(0))).ToList
            If sProviders.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};",
                                                               filePath, Chr(34), If(ishtml, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), Chr(34)))
            ElseIf Not IsNothing((From x In sProviders
                                  Let sProvider = x
                                  Where x.StartsWith("Microsoft.ACE.OLEDB")
                                  Select sProvider).FirstOrDefault) Then
                ' The version is whatever follows the provider prefix. "Microsoft.ACE.OLEDB.16.0"
                ' gives "16.0", so the Extended Properties read "Excel 16.0;HDR=No".
                Dim sVer As String = (From x In sProviders
                                      Let sProvider = x
                                      Where x.StartsWith("Microsoft.ACE.OLEDB")
                                      Select sProvider).FirstOrDefault.Replace("Microsoft.ACE.OLEDB.", String.Empty).Trim
                Return New OleDb.OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};",
                                                                (From x In sProviders
                                                                 Let sProvider = x
                                                                 Where x.StartsWith("Microsoft.ACE.OLEDB")
                                                                 Select sProvider).FirstOrDefault.Trim,
                                                                filePath, Chr(34), If(ishtml, "HTML Import;HDR=No;IMEX=1", String.Format("Excel {0};HDR=No", sVer)), Chr(34)))
            ElseIf sProviders.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' Jet connections add IMEX=1 and always use "Excel 8.0", whichever Jet entry was
                ' found.
                Return New OleDb.OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=No;IMEX=1{2}",
                                                               filePath, Chr(34), Chr(34)))
            ElseIf Not IsNothing((From x In sProviders
                                  Let sProvider = x
                                  Where x.StartsWith("Microsoft.Jet.OLEDB")
                                  Select sProvider).FirstOrDefault) Then
                Dim sVer As String = (From x In sProviders
                                      Let sProvider = x
                                      Where x.StartsWith("Microsoft.Jet.OLEDB")
                                      Select sProvider).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim
                Return New OleDb.OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=No;IMEX=1{3}",
                                                                (From x In sProviders
                                                                 Let sProvider = x
                                                                 Where x.StartsWith("Microsoft.Jet.OLEDB")
                                                                 Select sProvider).FirstOrDefault.Trim,
                                                                 filePath, Chr(34), Chr(34)))
            Else
                ' Reaching this branch, or any exception while building the connection, gives
                ' Nothing, which Gettrans reports as a missing Excel driver.
                Return Nothing
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
