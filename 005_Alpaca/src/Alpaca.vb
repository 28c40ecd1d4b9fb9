' Imports an Alpaca JSON file that the user picks into a caller-supplied transaction DataTable,
' and adds newly seen tickers to a securities DataTable. Gettrans opens a file dialog, then tries
' three JSON shapes in turn on one rewound MemoryStream: a payload with trade and fee lists, a
' custom object with a transaction list, and a bare array of activities. It stops at the first
' shape that yields data. Each per-activity handler builds one row or logs its failure into a
' shared StringBuilder instead of throwing, and it queues unknown tickers in a shared list that
' UpdateStockTable merges into the securities table at the end. The rows, fill counts and queued
' tickers are reset only when a file is picked, and the error log is emptied after it is shown.
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Implements the IDynamic import contract. GetButton supplies the toolbar entry and Gettrans
''' performs the import. The fields below hold state shared across one import.
''' </summary>
Public Class Alpaca
    Implements IDynamic

    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Becomes True once Gettrans receives a text box with a non-null Tag, and it never goes back
    ''' to False on this instance. While True, daily-payload fee rows get the "Account Expense"
    ''' action instead of "Cash Interest Paid".
    ''' </summary>
    Public supportsNewExpense As Boolean = False

    ''' <summary>
    ''' Caller's transaction table, captured on each Gettrans call. The handlers write tDate, sDate,
    ''' Ticker, Units, Price, Total, Fees, OAction, Action, Memo, FITID and Currency into it, so
    ''' those columns must exist.
    ''' </summary>
    Private PayloadTable As DataTable
    ''' <summary>
    ''' Securities table. Handlers only read it to skip known tickers; UpdateStockTable adds and
    ''' edits its rows.
    ''' </summary>
    Private StockTable As DataTable
    ''' <summary>
    ''' Tickers seen in activities but absent from the securities table, each queued once by ticker,
    ''' and merged after all rows have loaded.
    ''' </summary>
    Private sList As New List(Of StockID)
    ''' <summary>
    ''' Error log filled by every handler, shown and then cleared at the end of Gettrans.
    ''' </summary>
    Private erStr As New StringBuilder
    ''' <summary>
    ''' Per-OrderId fill counts that ProcessTradeActivity uses to make FITIDs unique within one
    ''' file.
    ''' </summary>
    Private txids As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Matches four digits, a dash, one or two digits, a dash, and one or two digits as a whole
    ''' word. This is the same layout the "yyyy-M-d" parse expects, and it is used to pull a date
    ''' out of daily fee descriptions.
    ''' </summary>
    Private ReadOnly pattern As String = "\b\d{4}-\d{1,2}-\d{1,2}\b"

    ''' <summary>
    ''' Subtype codes that ProcessFeeActivity turns into a readable memo prefix. The lookup is
    ''' case-sensitive, and codes not listed get no prefix.
    ''' </summary>
    Private ReadOnly feeSubtypes As New Dictionary(Of String, String) From
        {
            {"REG", "Regulatory Fee"},
            {"TAF", "Trading Activity Fee"},
            {"LCT", "Local Currency Trading Fee"},
            {"ORF", "Options Regulatory Fee"},
            {"OCC", "Options Clearing Corporation Fee"},
            {"NRC", "Non-Retail Commission Fee"},
            {"NRV", "Non-Retail Venue Fee"},
            {"COM", "Commission"}
        }

    ''' <summary>
    ''' Builds a fixed 140x40 image-only button. btName goes into Text, which the Image display
    ''' style does not draw, and no tooltip is shown because AutoToolTip is off and the tooltip text
    ''' is empty.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton() With {
                .AutoSize = False,
                .Size = New Size(140, 40),
                .Name = "Alpaca",
                .Text = btName,
                .ToolTipText = String.Empty,
                .AutoToolTip = False,
                .DisplayStyle = ToolStripItemDisplayStyle.Image,
                .Image = My.Resources.alpaca,
                .ImageScaling = ToolStripItemImageScaling.None,
                .Tag = "Alpaca"
            }
    End Function

    ''' <summary>
    ''' fpath is set by the dialog rather than read on entry. On exit, tBox.Tag carries "AC:" plus
    ''' the account number padded on the left with x to ten characters, so "12345" becomes
    ''' "AC:xxxxx12345". Every path returns False; the results reach the caller through the tables.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, _stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        PayloadTable = retTable
        StockTable = _stockTable
        tBox.Clear()
        ' A non-null Tag on entry signals that the expense action is accepted. The Tag is then
        ' reset so it can carry the account number back.
        If Not tBox.Tag Is Nothing Then
            supportsNewExpense = True
        End If
        tBox.Tag = Nothing

        Dim unsupported As New List(Of String)
        ' A cancelled dialog returns before anything is cleared or parsed.
        If Not SelectFile(fpath) Then
            Return False
        End If
        Try
            Dim loadedData As Boolean = False
            ' The text is re-encoded to UTF-8 bytes so that one stream can be rewound and offered
            ' to each JSON shape. An exception from any ReadObject jumps to the outer Catch, so
            ' the later shapes are not tried.
            Using MS As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(File.ReadAllText(fpath)))
                Dim AP As AlpacaPayload = CType((New DataContractJsonSerializer(GetType(AlpacaPayload))).ReadObject(MS), AlpacaPayload)
                If AP IsNot Nothing Then
                    ' Absent lists deserialize as Nothing, which is why the null-conditional
                    ' checks are used. The data counts as loaded when either list has entries,
                    ' even if every row then fails, and the other two shapes are skipped.
                    If AP.TradeActivities?.Any OrElse AP.FeeActivities?.Any Then
                        loadedData = True
                        If AP.TradeActivities?.Any Then
                            ProcessDailyTradeActivities(AP)
                        End If
                        If AP.FeeActivities?.Any Then
                            ProcessDailyFeeActivities(AP)
                        End If
                        Try
                            ' The account number is saved to settings so that the bare-array
                            ' shape, which carries none, can reuse the last one.
                            If Not IsNothing(AP.AccountNo) AndAlso Not String.IsNullOrWhiteSpace(AP.AccountNo) Then
                                My.Settings.LastAccountNumber = AP.AccountNo.Trim()
                                My.Settings.Save()
                            End If
                            tBox.Tag = String.Format("AC:{0}", My.Settings.LastAccountNumber.PadLeft(10, "x"c))
                        Catch ex As Exception
                            ' If settings access fails, the raw number or a ten-digit placeholder
                            ' is used without padding.
                            tBox.Tag = String.Format("AC:{0}", If(IsNothing(AP.AccountNo), "0123456789", AP.AccountNo))
                        End Try

                    End If
                End If
                If Not loadedData Then
                    ' Rewinds because the first ReadObject consumed the stream.
                    MS.Position = 0
                    Dim AC As AlpacaCustom = CType((New DataContractJsonSerializer(GetType(AlpacaCustom))).ReadObject(MS), AlpacaCustom)
                    If AC IsNot Nothing Then
                        If AC.Transactions?.Any Then
                            loadedData = True
                            ' Setting the column default gives every row added afterwards this
                            ' currency, since the generic handlers never set Currency.
                            PayloadTable.Columns("Currency").DefaultValue = AC.Currency
                            Try
                                If Not IsNothing(AC.AccountNo) AndAlso Not String.IsNullOrWhiteSpace(AC.AccountNo) Then
                                    My.Settings.LastAccountNumber = AC.AccountNo.Trim()
                                    My.Settings.Save()
                                End If
                                tBox.Tag = String.Format("AC:{0}", My.Settings.LastAccountNumber.PadLeft(10, "x"c))
                            Catch ex As Exception
                                tBox.Tag = String.Format("AC:{0}", If(IsNothing(AC.AccountNo), "0123456789", AC.AccountNo))
                            End Try

                            For Each item In AC.Transactions
                                Try
                                    ' The lower-casing makes "FILL" and "fill" both match, while
                                    ' the unsupported list keeps each type's first spelling once.
                                    ' A null ActivityType throws and is logged with the item Id.
                                    Select Case item.ActivityType.ToLower
                                        Case "fee", "cfee"
                                            ProcessFeeActivity(item)
                                        Case "fill"
                                            ProcessTradeActivity(item)
                                        Case "csd", "csw"
                                            ProcessCashActivities(item)
                                        Case "div"
                                            ProcessDividends(item)
                                        Case Else
                                            If Not unsupported.Contains(item.ActivityType) Then
                                                unsupported.Add(item.ActivityType)
                                            End If
                                    End Select
                                Catch ex As Exception
                                    erStr.Append($"Custom Add row: {ex.Message} => {item.Id}{vbCrLf}")
                                End Try
                            Next
                        End If
                    End If
                    If AC?.Transactions?.Any Then
                        ' Rows were cleared when the file was chosen and each handled item adds
                        ' one row or logs a failure, so a gap means failed or unsupported items.
                        ' For example, 10 transactions with one unsupported type and one bad date
                        ' show 10 against 8.
                        If AC.Transactions.Count <> PayloadTable.Rows.Count Then
                            MessageBox.Show($"In file = {AC.Transactions.Count}{vbCrLf}Loaded: {PayloadTable.Rows.Count}", "Transaction Count Discrepancy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                End If
                If Not loadedData Then
                    MS.Position = 0
                    ' Third attempt: a bare JSON array of activities with no account or currency
                    ' data, so the Tag falls back to the saved account number.
                    Dim GA() As GenericAlpaca = CType((New DataContractJsonSerializer(GetType(GenericAlpaca()))).ReadObject(MS), GenericAlpaca())
                    If GA IsNot Nothing AndAlso GA.Any() Then
                        tBox.Tag = String.Format("AC:{0}", My.Settings.LastAccountNumber.PadLeft(10, "x"c))
                        For Each item In GA
                            Try
                                Select Case item.ActivityType.ToLower
                                    Case "fee", "cfee"
                                        ProcessFeeActivity(item)
                                    Case "fill"
                                        ProcessTradeActivity(item)
                                    Case "csd", "csw"
                                        ProcessCashActivities(item)
                                    Case "div"
                                        ProcessDividends(item)
                                    Case Else
                                        If Not unsupported.Contains(item.ActivityType) Then
                                            unsupported.Add(item.ActivityType)
                                        End If
                                End Select
                            Catch ex As Exception
                                erStr.Append($"Generic Add row: {ex.Message} => {item.Id}{vbCrLf}")
                            End Try
                        Next
                    Else
                        ' Also reached when the array deserializes as Nothing or empty.
                        erStr.Append($"No activities found in the json file{vbCrLf}")
                    End If
                    If GA?.Any AndAlso GA?.Count <> PayloadTable.Rows.Count Then
                        MessageBox.Show($"In file = {GA.Count}{vbCrLf}Loaded: {PayloadTable.Rows.Count}", "Transaction Count Discrepancy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End Using
        Catch ex As Exception
            erStr.Append($"Error parsing payload: {ex.Message}{vbCrLf}{ex.StackTrace} => {ex.Source}")
        End Try
        ' When nothing loaded, the logged errors and unsupported types go into one error box.
        ' Otherwise the logged errors and unsupported types are warnings.
        If PayloadTable.Rows.Count = 0 Then
            MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{erStr}{If(unsupported.Count > 0, $"The following activities are not supported:{vbCrLf}{String.Join(", ", unsupported)}", String.Empty)}", "Error(s) loading Alpaca json file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            erStr.Clear()
        Else
            ' When rows did load, the errors and the unsupported types appear in separate warning
            ' boxes.
            If erStr.Length > 0 Then MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{erStr}", "Error(s) loading Alpaca json file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            erStr.Clear()
            If unsupported.Count > 0 Then
                MessageBox.Show($"The following activities are not supported:{vbCrLf}{String.Join(vbCrLf, unsupported)}", "Unsupported Activities", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            'sort the rows descending per date
            retTable = PayloadTable.AsEnumerable().OrderByDescending(Function(row) CDate(row("tDate"))).CopyToDataTable
            ' The securities table is updated only after a load that produced rows, and only for
            ' tickers that were missing from it while rows were being read.
            If sList.Count > 0 Then
                UpdateStockTable(StockTable, sList.Distinct.ToList, tBox)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' ByRef writes the chosen path back into Gettrans's fpath.
    ''' </summary>
    Private Function SelectFile(ByRef fpath As String) As Boolean
        Using ofd As OpenFileDialog = New OpenFileDialog()
            ofd.FileName = Nothing
            ofd.Filter = "Alpaca json Files|*.json;*.JSON"
            ofd.Title = "Select Alpaca json File"
            If DialogResult.OK = ofd.ShowDialog() Then
                fpath = ofd.FileName
                ' Rows, and the fill counts and securities of an earlier file, are cleared only
                ' after a file is chosen, so cancelling leaves the table as it was.
                PayloadTable.Rows.Clear()
                txids.Clear()
                sList.Clear()
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Only asset type "E" maps buy or sell, case-insensitively, to stock actions. Any other pair
    ''' is joined, so side "buy" with asset "O" gives "buy_O". A null side throws and is logged by
    ''' the caller.
    ''' </summary>
    Private Function GetAction(side As String, assetType As String) As String
        Select Case assetType
            Case "E"
                If side.Equals("buy", StringComparison.OrdinalIgnoreCase) Then
                    Return "Stock - Buy"
                ElseIf side.Equals("sell", StringComparison.OrdinalIgnoreCase) Then
                    Return "Stock - Sell"
                End If
        End Select
        Return $"{side}_{assetType}".Trim
    End Function

    ''' <summary>
    ''' Matches rows by exact Ticker. A new row takes the given CUSIP or a generated one:
    ''' "iCreateOFX" plus a four-digit number one above the highest generated so far, so an existing
    ''' iCreateOFX0003 leads to iCreateOFX0004. IDX is recomputed on each pass, so rows added
    ''' earlier in this loop are counted.
    ''' </summary>
    Private Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), tBox As TextBox)
        For Each item In stockList
            Try
                Dim dRow As DataRow = stockTable.Rows.Cast(Of DataRow) _
                        .Where(Function(x) x("Ticker").Equals(item.xTicker)) _
                        .FirstOrDefault

                Dim IDX As Integer

                ' A generated CUSIP whose suffix is not numeric makes CInt throw, and numbering
                ' then restarts at 1.
                Try
                    IDX = stockTable.Rows.Cast(Of DataRow) _
                        .Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")) _
                        .Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                Catch ex As Exception
                    IDX = 1
                End Try

                If dRow Is Nothing Then
                    Dim nRow As DataRow = stockTable.NewRow
                    ' The ItemArray order must match the securities table's column order: ticker,
                    ' name, CUSIP, price, price date.
                    nRow.ItemArray = {item.xTicker,
                            item.xName,
                            If(IsNothing(item.xCUSIP), "iCreateOFX" & IDX.ToString("0000"), item.xCUSIP),
                            item.xPrice,
                            item.xPriceDate}
                    stockTable.Rows.Add(nRow)
                Else
                    dRow.BeginEdit()
                    ' An existing row keeps its CUSIP unless a new one is supplied. Price and date
                    ' change only for a nonzero price, so dividend entries, which are queued
                    ' without a price, leave them alone.
                    dRow("CUSIP") = If(IsNothing(item.xCUSIP), dRow("CUSIP"), item.xCUSIP)
                    If item.xPrice <> 0 Then
                        dRow("Price") = item.xPrice

                        dRow("PriceDate") = item.xPriceDate
                    End If
                    dRow.EndEdit()
                End If
            Catch ex As Exception
                ' Failures go to the text box rather than erStr, because by now erStr has already
                ' been shown and cleared.
                tBox.AppendText("updStock: " & ex.Message & vbCrLf & String.Join(", ", item.xName, item.xTicker, item.xCUSIP) & vbCrLf & vbCrLf)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Handles "fill" items from the custom and array shapes. Units and Total are absolute values,
    ''' so the sign of Qty does not matter: price 12.5 with qty -4 gives Units 4 and Total 50. The
    ''' trade and settle dates are both the transaction time.
    ''' </summary>
    Private Sub ProcessTradeActivity(ByVal item As GenericAlpaca)
        Try
            'Trade Activity
            Dim cnt As Integer
            ' The same OrderId can appear on several fills. The first fill keeps the bare id and
            ' later ones get a numbered suffix, so the third fill of "abc" gets "abc_002". The
            ' counts in txids last for one file.
            If txids.TryGetValue(item.OrderId.Trim, cnt) Then
                txids(item.OrderId.Trim) = cnt + 1 ' Increment count for this txid
            Else
                txids.Add(item.OrderId.Trim, 1) ' Initialize count for this txid
            End If
            Dim newRow As DataRow = PayloadTable.NewRow()
            ' TransactionTime goes through culture-aware Date.Parse because it holds a full
            ' timestamp, unlike the date-only fields elsewhere.
            newRow("tDate") = Date.Parse(item.TransactionTime)
            newRow("sDate") = Date.Parse(item.TransactionTime)
            newRow("Ticker") = item.Symbol
            newRow("Units") = Math.Abs(Decimal.Parse(CStr(item.Qty)))
            newRow("Price") = Decimal.Parse(CStr(item.Price))
            newRow("Total") = Math.Abs(Decimal.Parse(CStr(item.Price)) * Decimal.Parse(CStr(item.Qty)))
            newRow("OAction") = $"{item.ActivityType}_{item.Side}".Trim
            newRow("Action") = GetActionAPI(item.Side)
            ' Capitalizes the side's first letter, so "buy" on XYZ becomes "Buy XYZ @ price". An
            ' empty side makes Substring throw, and the row is logged instead.
            newRow("Memo") = $"{item.Side.Substring(0, 1).ToUpper()}{item.Side.Substring(1)} {item.Symbol} @ {item.Price}"

            newRow("FITID") = If(txids(item.OrderId.Trim) > 1, $"{item.OrderId.Trim}_{(txids(item.OrderId.Trim) - 1):000}", item.OrderId.Trim)

            PayloadTable.Rows.Add(newRow)
            ' The ticker is queued only if unknown, and the price and date come from this fill.
            If Not StockTable.Rows.Cast(Of DataRow) _
                        .Any(Function(x) x("Ticker").ToString.Equals(item.Symbol)) Then
                If Not sList.Any(Function(x) x.xTicker = item.Symbol) Then
                    sList.Add(New StockID With {
                                            .xTicker = item.Symbol,
                                            .xName = item.Symbol,
                                            .xPrice = Decimal.Parse(CStr(item.Price)),
                                            .xPriceDate = Date.Parse(item.TransactionTime)
                                        })
                End If
            End If
        Catch ex As Exception
            erStr.Append($"Add row: {ex.Message} => {item.Id}{vbCrLf}")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the dividend as Units equal to the absolute NetAmount at Price 1, so Units times
    ''' Price equals Total. The FITID is the last colon-separated part of Id, so "a:b:c" gives "c".
    ''' The ticker is queued without a price.
    ''' </summary>
    Private Sub ProcessDividends(ByVal item As GenericAlpaca)
        Try
            Dim newRow As DataRow = PayloadTable.NewRow()
            ' "yyyy-M-d" accepts unpadded months and days. The Nothing provider means the current
            ' culture is used.
            newRow("tDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("sDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("Ticker") = item.Symbol
            newRow("Units") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("Price") = 1D
            newRow("Total") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("OAction") = $"{item.ActivityType}_{item.Side}".Trim
            newRow("Action") = "Stock - DIV Income"
            newRow("Memo") = $"{item.Description}"
            newRow("FITID") = item.Id.Split(":"c).Last.Trim
            PayloadTable.Rows.Add(newRow)
            If Not StockTable.Rows.Cast(Of DataRow) _
                .Any(Function(x) x("Ticker").ToString.Equals(item.Symbol)) Then

                If Not sList.Any(Function(x) x.xTicker = item.Symbol) Then
                    sList.Add(New StockID With {
                              .xTicker = item.Symbol,
                              .xName = item.Symbol
                              })
                End If
            End If
        Catch ex As Exception
            erStr.Append($"Add row => ProcessDividends: {ex.Message} => {item.Id}{vbCrLf}")
        End Try
    End Sub

    ''' <summary>
    ''' Fee amounts follow the same Units-at-Price-1 convention, and this path always uses "Cash
    ''' Interest Paid". With subtype "TAF" and description "d", the memo becomes "Trading Activity
    ''' Fee - d".
    ''' </summary>
    Private Sub ProcessFeeActivity(ByVal item As GenericAlpaca)
        Try
            Dim newRow As DataRow = PayloadTable.NewRow()
            newRow("tDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("sDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("Units") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("Price") = 1D
            newRow("Total") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("OAction") = $"{item.ActivityType}_{item.ActivitySubType}".Trim
            newRow("Action") = "Cash Interest Paid"
            newRow("Memo") = $"{If(Not IsNothing(item.ActivitySubType) AndAlso feeSubtypes.ContainsKey(item.ActivitySubType), $"{feeSubtypes(item.ActivitySubType)} - ", String.Empty)}{item.Description}"
            newRow("FITID") = item.Id.Split(":"c).Last.Trim
            PayloadTable.Rows.Add(newRow)
        Catch ex As Exception
            erStr.Append($"Add row => ProcessFeeActivity: {ex.Message} => {item.Id}{vbCrLf}")
        End Try
    End Sub

    ''' <summary>
    ''' A positive NetAmount is a deposit, while zero or negative is a withdrawal. Either way the
    ''' amount is stored as an absolute value, and the label doubles as the memo when there is no
    ''' description.
    ''' </summary>
    Private Sub ProcessCashActivities(ByVal item As GenericAlpaca)
        Try
            Dim newRow As DataRow = PayloadTable.NewRow()
            newRow("tDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("sDate") = Date.ParseExact(item.DateValue, "yyyy-M-d", Nothing)
            newRow("Units") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("Price") = 1D
            newRow("Total") = Math.Abs(Decimal.Parse(CStr(item.NetAmount)))
            newRow("OAction") = $"{item.ActivityType}".Trim
            newRow("Action") = $"Cash {If(Decimal.Parse(CStr(item.NetAmount)) > Decimal.Zero, "Deposit", "Withdrawal")}"
            newRow("Memo") = $"{If(IsNothing(item.Description), $"Cash {If(Decimal.Parse(CStr(item.NetAmount)) > Decimal.Zero, "Deposit", "Withdrawal")}", item.Description)}"

            newRow("FITID") = item.Id.Split(":"c).Last.Trim
            PayloadTable.Rows.Add(newRow)
        Catch ex As Exception
            erStr.Append($"Add row => ProcessCashActivities: {ex.Message} => {item.Id}{vbCrLf}")
        End Try
    End Sub

    ''' <summary>
    ''' Only exact lowercase "buy" and "sell" map to stock actions. Any other side, such as "Buy",
    ''' passes through unchanged.
    ''' </summary>
    Private Function GetActionAPI(side As String) As Object
        Select Case side
            Case "sell"
                Return "Stock - Sell"
            Case "buy"
                Return "Stock - Buy"
        End Select
        Return side
    End Function

    ''' <summary>
    ''' Daily trades carry separate trade and settle dates. Total keeps the sign of the gross
    ''' amount, and the FITID is the bare OrderId with no fill suffix.
    ''' </summary>
    Private Sub ProcessDailyTradeActivities(root As AlpacaPayload)
        For Each item In root.TradeActivities
            Try
                Dim newRow As DataRow = PayloadTable.NewRow()
                newRow("tDate") = Date.ParseExact(item.TradeDate, "yyyy-M-d", Nothing)
                newRow("sDate") = Date.ParseExact(item.SettleDate, "yyyy-M-d", Nothing)
                newRow("Units") = Math.Abs(Decimal.Parse(item.Qty))
                newRow("Price") = Decimal.Parse(item.Price)
                ' The fee is the gap between gross and net magnitudes, so gross 1000 with net
                ' 998.5 gives 1.5. Equal amounts give 0.
                newRow("Fees") = If(Decimal.Parse(item.NetAmount) <> Decimal.Parse(item.GrossAmount), Math.Abs(Decimal.Parse(item.GrossAmount)) - Math.Abs(Decimal.Parse(item.NetAmount)), 0.0)
                newRow("Total") = Decimal.Parse(item.GrossAmount)
                newRow("Ticker") = item.Symbol
                newRow("OAction") = $"{item.Side}_{item.AssetType}".Trim
                newRow("Action") = GetAction(item.Side, item.AssetType)
                newRow("Memo") = $"{item.Side.ToUpper} {item.Symbol} @ {item.Price}"
                newRow("FITID") = item.OrderId
                If Not root.Currency Is Nothing Then
                    newRow("Currency") = root.Currency
                End If
                PayloadTable.Rows.Add(newRow)
                If Not StockTable.Rows.Cast(Of DataRow) _
                            .Any(Function(x) x("Ticker").ToString.Equals(item.Symbol)) Then
                    If Not sList.Any(Function(x) x.xTicker = item.Symbol) Then
                        sList.Add(New StockID With {
                                .xTicker = item.Symbol,
                                .xName = item.Symbol,
                                .xPrice = Decimal.Parse(item.Price),
                                .xPriceDate = Date.Parse(item.TradeDate)})
                    End If
                End If
            Catch ex As Exception
                erStr.Append($"Add row => ProcessDailyTradeActivities: {ex.Message} => {item.OrderId}{vbCrLf}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Daily fees have no date field, so the first date found in the description is used. Items
    ''' without one are logged and skipped.
    ''' </summary>
    Private Sub ProcessDailyFeeActivities(root As AlpacaPayload)
        For Each item In root.FeeActivities
            Try
                Dim m As MatchCollection = Regex.Matches(item.Description, pattern)

                If m.Count = 0 Then
                    erStr.Append($"Unable to add FEE without date: => {item.Description?.Trim}{vbCrLf}")
                    Continue For
                End If
                Dim newRow As DataRow = PayloadTable.NewRow()
                newRow("tDate") = Date.ParseExact(m(0).Value, "yyyy-M-d", Nothing)
                newRow("sDate") = Date.ParseExact(m(0).Value, "yyyy-M-d", Nothing)
                newRow("Units") = Math.Abs(Decimal.Parse(item.GrossAmount))
                newRow("Price") = 1D
                newRow("Total") = Math.Abs(Decimal.Parse(item.GrossAmount))
                newRow("OAction") = "FEE"
                ' This is the only place the expense signal from the text box Tag changes a row.
                newRow("Action") = If(supportsNewExpense, "Account Expense", "Cash Interest Paid")
                newRow("Memo") = item.Description?.Trim
                ' The FITID comes from the item's hash code rather than from any value in the
                ' file.
                newRow("FITID") = item.GetHashCode
                If Not root.Currency Is Nothing Then
                    newRow("Currency") = root.Currency
                End If
                PayloadTable.Rows.Add(newRow)
            Catch ex As Exception
                erStr.Append($"Add row => ProcessDailyFeeActivities: {ex.Message} => {item.GrossAmount} {item.Description?.Trim}{vbCrLf}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Ticker record queued for the securities table. Equals is true only when the other entry's
    ''' price date is strictly earlier and the tickers and names match. CUSIPs are compared only
    ''' when both are set.
    ''' </summary>
    Public Structure StockID
        Implements IEquatable(Of StockID)
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String

        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
                Return other.xPriceDate.ToOADate() < xPriceDate.ToOADate() AndAlso
                    xTicker.Equals(other.xTicker) AndAlso
                    xName.Equals(other.xName)
            Else
                Return other.xPriceDate.ToOADate() < xPriceDate.ToOADate() AndAlso
                    xTicker.Equals(other.xTicker) AndAlso
                    xCUSIP.Equals(other.xCUSIP) AndAlso
                    xName.Equals(other.xName)
            End If
        End Function
    End Structure

End Class
