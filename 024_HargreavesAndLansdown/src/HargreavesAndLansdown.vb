' Imports a broker CSV export into two caller-owned DataTables. Transaction or position rows go
' into retTable, and the securities they name are added to or repriced in stockTable. Gettrans
' reads the file with TextFieldParser and picks up the owner, valuation and creation stamps from
' the preamble rows. It then switches on the first header row it meets: a "trade date" header
' starts transaction parsing and a header containing "code" starts position parsing, and either
' branch reads the rest of the file. Names that match no stock-table Name are searched one by one
' on OpenFIGI by GetSecurities, which falls back to GenerateSec when nothing is found, and the
' returned tickers replace the names in retTable. Every priced security is gathered as a StockID
' and merged into stockTable by UpdateStockTable at the end, and row errors are collected and
' shown in the supplied TextBox.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports Microsoft.VisualBasic.FileIO

Public Class HargreavesAndLansdown
    Implements IDynamic
#Region "Structures"
    ''' <summary>
    ''' Holds one match from an OpenFIGI search reply, and each DataMember name must equal the JSON
    ''' key it binds to. The code reads only ticker and uniqueID from a real reply, while
    ''' GenerateSec fills name, ticker and uniqueID for an entry it builds itself.
    ''' </summary>
    <DataContract(Name:="SecurityDatum")> _
    Private Class SecurityDatum
        <DataMember(Name:="figi")> Public Property figi As String
        <DataMember(Name:="name")> Public Property name As String
        <DataMember(Name:="ticker")> Public Property ticker As String
        <DataMember(Name:="exchCode")> Public Property exchCode As String
        <DataMember(Name:="compositeFIGI")> Public Property compositeFIGI As String
        <DataMember(Name:="uniqueID")> Public Property uniqueID As String
        <DataMember(Name:="securityType")> Public Property securityType As String
        <DataMember(Name:="marketSector")> Public Property marketSector As String
        <DataMember(Name:="shareClassFIGI")> Public Property shareClassFIGI As String
        <DataMember(Name:="uniqueIDFutOpt")> Public Property uniqueIDFutOpt As Object
        <DataMember(Name:="securityType2")> Public Property securityType2 As String
        <DataMember(Name:="securityDescription")> Public Property securityDescription As String
    End Class

    ''' <summary>
    ''' Top-level reply to one search: data holds the matches and error holds the message sent in
    ''' their place. GetSecurities replaces a missing or empty data list with a generated one so the
    ''' caller can take data.First.
    ''' </summary>
    <DataContract(Name:="OpenFIGIResponse")> _
    Private Class OpenFIGIResponse
#Region "Privates"
        Private _data As List(Of SecurityDatum)
        Private _Error As String
#End Region
        <DataMember(Name:="data")> Public Property data() As List(Of SecurityDatum)
            Get
                Return _data
            End Get
            Set(ByVal value As List(Of SecurityDatum))
                _data = value
            End Set
        End Property
        <DataMember(Name:="error")> Public Property [Error]() As String
            Get
                Return _Error
            End Get
            Set(ByVal value As String)
                _Error = value
            End Set
        End Property
    End Class
#End Region

#Region "Objects"
    ''' <summary>
    ''' Carries one price observation from the parser to UpdateStockTable. xPrice already has the
    ''' pence-to-pounds division applied and xPriceDate is the settle or valuation date the price
    ''' belongs to. xCUSIP is set only for names resolved through GetSecurities.
    ''' </summary>
    Public Structure StockID
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String
    End Structure
#End Region

#Region "Interface"
    ''' <summary>
    ''' Builds a fixed 140x40 image-only toolbar button. btName goes into Text, which the Image
    ''' display style does not draw, and the tooltip is turned off.
    ''' </summary>
    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton() With {.AutoSize = False, .Size = New Drawing.Size(140, 40), .Name = "HargreavesAndLansdown", .Text = btName, .ToolTipText = String.Empty, .AutoToolTip = False, .DisplayStyle = ToolStripItemDisplayStyle.Image, .Image = My.Resources.HLInvest, .ImageScaling = ToolStripItemImageScaling.None, .Tag = "Hargreaves And Lansdown"}
    End Function

    ''' <summary>
    ''' Returns False on every path; the real output is the rows added to retTable, the rows added
    ''' to or updated in stockTable, and the error log in tBox. retTable needs the columns tDate,
    ''' sDate, OAction, Action, Option, Ticker, Fees, FITID, Total, Price, Units and Memo, and
    ''' stockTable needs Name, Ticker, CUSIP, Price and PriceDate.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        ' Cleared first so the box holds only this import's errors.
        tBox.Clear()
        Using csvReader As TextFieldParser = New TextFieldParser(fpath)
            csvReader.TextFieldType = FieldType.Delimited
            csvReader.Delimiters = New String() {","}
            ' Quoted fields let a description contain commas without shifting the column indexes.
            csvReader.HasFieldsEnclosedInQuotes = True
            Dim stockList As New List(Of StockID)
            Dim CurrentRow As DataRow = Nothing
            Dim feeDiff As Decimal = New Decimal
            ' Default column positions for transactions, used when the header lacks any of the
            ' seven expected names. Each key is also the retTable column its value is written to.
            Dim ColumnIndexes As New Dictionary(Of String, Integer) From {
                {"Total", 6},
                {"Price", 4},
                {"Action", 2},
                {"Units", 5},
                {"Memo", 3}
            }
            ' Per-trade-date counter for generated FITIDs. It is declared outside the row loop, so
            ' numbering continues over every transaction row in the file.
            Dim fTime As New Dictionary(Of Date, Integer)
            ' Collects every row-level failure so a bad line is logged and skipped instead of
            ' ending the import.
            Dim errStr As New System.Text.StringBuilder
            Dim tOwner As String = Nothing
            ' Keeps the default Date unless a "valuation" row supplies one; the positions branch
            ' tests for that default.
            Dim sTime As Date = Nothing
            Dim createdStamp As String = Nothing

            While Not (csvReader.EndOfData)
                Dim Fields() As String = csvReader.ReadFields()
                ' VB treats a Nothing string as equal to an empty one, so this keeps taking column
                ' 0 until some row gives a non-empty value. The owner is used only in the
                ' positions prompt.
                If tOwner = Nothing Then tOwner = Fields(0)
                ' Date.Parse uses the current culture, and this part has no Try, so a valuation
                ' value it cannot read throws out of Gettrans.
                If Fields(0).ToLower.StartsWith("valuation") Then
                    sTime = Date.Parse(Fields(1).Trim)
                End If
                If Fields(0).ToLower.Contains("spreadsheet created at") Then
                    createdStamp = Fields(1).Trim
                End If
                ' Only rows with at least seven fields and non-empty first two cells can be
                ' headers. Preamble rows fall through here once their stamps are read.
                If Fields.Count >= 7 AndAlso
                    Not String.IsNullOrEmpty(Fields(0)) AndAlso
                    Not String.IsNullOrEmpty(Fields(1)) Then
                    ' The inner loop below reads to the end of the file, so once the transaction
                    ' list starts the outer loop sees no further rows.
                    If Fields(0).ToLower.Contains("trade date") Then
                        'Start of an investment/cash transaction list
                        Dim FundAmounts As New Dictionary(Of String, Double)
                        Dim ReinvestName As String = Nothing
                        Dim FundName As String = Nothing

                        'Realign columns if not matched.
                        If Fields.Intersect({"Trade date", "Settle date", "Reference", "Description", "Unit cost (p)", "Quantity", "Value (£)"}).Count > 6 Then
                            ColumnIndexes.Clear()
                            ColumnIndexes = New Dictionary(Of String, Integer) From {
                                {"Total", Array.IndexOf(Fields, "Value (£)")},
                                {"Price", Array.IndexOf(Fields, "Unit cost (p)")},
                                {"Action", Array.IndexOf(Fields, "Reference")},
                                {"Units", Array.IndexOf(Fields, "Quantity")},
                                {"Memo", Array.IndexOf(Fields, "Description")}
                            }
                        End If

                        ' Names that match no stock-table Name are gathered here, once each, and
                        ' resolved in one pass through GetSecurities after the list is read.
                        Dim floating As New List(Of String)
                        ' Snapshot of the Name column taken before any row is added, so stock rows
                        ' created later in this import are not in it.
                        Dim stockAry As String() = stockTable.Rows.Cast(Of DataRow).Select(Function(o) CStr(o("Name"))).ToArray
                        'Investments start here...
                        Dim fitidCounts As New Dictionary(Of String, Integer)
                        While Not (csvReader.EndOfData)
                            Fields = csvReader.ReadFields()
                            'New Company/Fund
                            If Not String.IsNullOrEmpty(Fields(0)) Then
                                Dim tDate As Date
                                ' For example, 5/3/2021 parses as 5 March 2021.
                                If Date.TryParseExact(Fields(0), "d/M/yyyy", Nothing, Globalization.DateTimeStyles.None, tDate) Then
                                    CurrentRow = retTable.NewRow()
                                    CurrentRow("tDate") = tDate.ToShortDateString
                                    ' The settle date must match the same pattern; ParseExact
                                    ' throws otherwise, and nothing here catches it, so it leaves
                                    ' Gettrans.
                                    CurrentRow("sDate") = Date.ParseExact(Fields(1).Trim, "d/M/yyyy", Nothing).ToShortDateString
                                    ' Each mapped cell is copied into the retTable column named by
                                    ' its key. Empty or blank cells leave that column unset.
                                    For Each tItem As KeyValuePair(Of String, Integer) In ColumnIndexes
                                        If Not String.IsNullOrEmpty(Fields(tItem.Value)) AndAlso
                                            Not String.IsNullOrEmpty(Fields(tItem.Value).Trim) Then
                                            ' The reference column decides the Action and, for
                                            ' fund lines, the ticker; its raw value is kept in
                                            ' OAction.
                                            If tItem.Key = "Action" Then
                                                CurrentRow("OAction") = Fields(tItem.Value).Trim
                                                Try
                                                    ' An exception in any case below, such as a failed
                                                    ' CDec or a missing "-" or "@", is logged, and the
                                                    ' row's other columns are still processed.
                                                    Select Case Fields(tItem.Value).Trim
                                                        Case "Card Web", "INTEREST" 'No TRansfer
                                                            CurrentRow("Option") = If(Fields(tItem.Value).Trim.Equals("INTEREST"), "INTEREST", Nothing)
                                                            ' Card Web is always a deposit. INTEREST takes its
                                                            ' direction from the sign of the Total cell, so
                                                            ' -1.20 gives Cash Withdrawal.
                                                            CurrentRow(tItem.Key) = If(Fields(tItem.Value).Trim.Equals("Card Web"), "Cash Deposit", If(CDec(Fields(ColumnIndexes("Total"))) > 0, "Cash Deposit", "Cash Withdrawal"))
                                                        Case "MANAGE FEE" 'No Transfer
                                                            CurrentRow(tItem.Key) = "Cash Withdrawal"
                                                        Case "TRANSFER", "Transfer", "Payment OUT", "Payment IN"
                                                            ' Classified by sign only: values above zero are
                                                            ' deposits, so a Total of 0 counts as a withdrawal.
                                                            CurrentRow(tItem.Key) = If(CDec(Fields(ColumnIndexes("Total"))) > 0, "Cash Deposit", "Cash Withdrawal")
                                                        Case "UTI CR", "UAG CR", "UTG CR", "UTA CR", "UTC CR", "INT CR", "TAX CR"
                                                            ' Fund interest and tax credits: TAX CR becomes MISC
                                                            ' income and the other codes become INT income.
                                                            CurrentRow("Option") = If(Fields(tItem.Value).Trim.Equals("TAX CR"), "MISC", "INTEREST")
                                                            CurrentRow(tItem.Key) = $"Mutual Fund - {If(Fields(tItem.Value).Trim.Equals("TAX CR"), "MISC", "INT")} Income"
                                                            ' The name is column 3 up to its last "-", for
                                                            ' example "Alpha Fund Acc - Interest" gives "Alpha
                                                            ' Fund Acc". Column 3 is read at this fixed position
                                                            ' even after realignment, and a description without
                                                            ' "-" makes Substring throw, which is logged.
                                                            CurrentRow("Ticker") = Fields(3).Substring(0, Fields(3).LastIndexOf("-"c)).Trim
                                                            ' A known name is swapped for the stock table's
                                                            ' ticker and queued with price 0. When the cost is
                                                            ' "n/a", the default date is queued instead of the
                                                            ' settle date.
                                                            If stockAry.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                CurrentRow("Ticker") = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(CStr(CurrentRow("Ticker")))).Select(Function(x) CStr(x("Ticker"))).FirstOrDefault
                                                                stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = CStr(CurrentRow("Ticker")), .xTicker = CStr(CurrentRow("Ticker")), .xPriceDate = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), Nothing, CDate(CurrentRow("sDate"))), .xPrice = 0})
                                                                Continue For
                                                            ElseIf floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                Continue For
                                                            Else
                                                                floating.Add(CStr(CurrentRow("Ticker")))
                                                            End If
                                                        ' Stock dividends use the whole trimmed description
                                                        ' as the name and the reference as FITID, so
                                                        ' repeated references get a suffix later.
                                                        Case "ST DIV", "OVR C"
                                                            CurrentRow(tItem.Key) = "Mutual Fund - DIV Income"
                                                            CurrentRow("Ticker") = Fields(3).Trim
                                                            CurrentRow("Option") = "DIV"
                                                            CurrentRow("FITID") = Fields(ColumnIndexes("Action"))
                                                            If stockAry.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                CurrentRow("Ticker") = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(CStr(CurrentRow("Ticker")))).Select(Function(x) CStr(x("Ticker"))).FirstOrDefault
                                                                stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = CStr(CurrentRow("Ticker")), .xTicker = CStr(CurrentRow("Ticker")), .xPriceDate = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), Nothing, CDate(CurrentRow("sDate"))), .xPrice = 0})
                                                                Continue For
                                                            ElseIf floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                Continue For
                                                            Else
                                                                floating.Add(CStr(CurrentRow("Ticker")))
                                                            End If
                                                        Case "LOYALTYU", "LOYALTYC", "LSJ CR-23"
                                                            FundName = If(Fields(tItem.Value).Equals("LSJ CR-23"), Fields(ColumnIndexes("Memo")).Split("-"c).First.Trim, Fields(ColumnIndexes("Memo")).Replace("Gross Loyalty", String.Empty).Trim)
                                                            ' The fund name is the description's words minus the
                                                            ' last four: with seven words, Count - 5 = 2 keeps
                                                            ' indexes 0 to 2. IndexOf returns a word's first
                                                            ' position, so a repeated word is kept everywhere if
                                                            ' its first occurrence is kept.
                                                            FundName = String.Join(" ", Fields(ColumnIndexes("Memo")).Trim.Split(" "c).Where(Function(x) Array.IndexOf(Fields(ColumnIndexes("Memo")).Trim.Split(" "c), x) <= Fields(ColumnIndexes("Memo")).Trim.Split(" "c).Count - 5).ToArray)
                                                            CurrentRow(tItem.Key) = "Mutual Fund - DIV Income"
                                                            CurrentRow("Option") = "DIV"
                                                            'Is the memo in the stock list?
                                                            If stockAry.Contains(FundName) OrElse
                                                               stockAry.Where(Function(x) x.StartsWith(FundName)).ToArray.Count > 0 Then
                                                                Dim stockDataRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(FundName) OrElse CStr(x("Name")).StartsWith(FundName)).FirstOrDefault
                                                                CurrentRow("Ticker") = CStr(stockDataRow("Ticker"))
                                                                ' The price is the unit cost divided by 100 (pence
                                                                ' to pounds) on the settle date, or 0 when the cost
                                                                ' is "n/a".
                                                                stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = FundName, .xTicker = CStr(stockDataRow("Ticker")), .xPriceDate = CDate(CurrentRow("sDate")), .xPrice = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), 0, CDec(Fields(ColumnIndexes("Price")).Trim) / 100)})
                                                            Else
                                                                CurrentRow("Ticker") = FundName
                                                                If floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                    Continue For
                                                                Else
                                                                    floating.Add(CStr(CurrentRow("Ticker")))
                                                                End If
                                                            End If
                                                        ' Other references are told apart by their first
                                                        ' letter: B for buys, S for sells, D for dividends
                                                        ' or reinvestments. Anything else is copied as the
                                                        ' Action.
                                                        Case Else
                                                            CurrentRow("Ticker") = Fields(3).Trim
                                                            If Fields(tItem.Value).Trim.StartsWith("B") Then
                                                                ' A buy without units or cost is kept, with its raw
                                                                ' reference as the Action.
                                                                If String.IsNullOrEmpty(Fields(ColumnIndexes("Units"))) OrElse String.IsNullOrEmpty(Fields(ColumnIndexes("Price"))) Then
                                                                    CurrentRow(tItem.Key) = Fields(tItem.Value).Trim
                                                                Else
                                                                    ' The name is the description before "@" with the
                                                                    ' unit count removed, for example "Alpha Fund 150 @
                                                                    ' 210.5" with 150 units gives "Alpha Fund". The
                                                                    ' count goes through CDbl and CStr, so "150.00" is
                                                                    ' removed as "150". Replace removes every
                                                                    ' occurrence, and a description without "@" throws
                                                                    ' and is logged.
                                                                    FundName = Fields(ColumnIndexes("Memo")).Substring(0, Fields(ColumnIndexes("Memo")).IndexOf("@"c)).Trim.Replace(CStr(CDbl(Fields(ColumnIndexes("Units")))), String.Empty).Trim
                                                                    CurrentRow(tItem.Key) = "Mutual Fund - Buy"
                                                                    'Trim off extra fees like (buy)(sell) fee
                                                                    feeDiff = ((CDec(Fields(ColumnIndexes("Units"))) * CDec(Fields(ColumnIndexes("Price")))) - (Math.Abs(CDec(Fields(ColumnIndexes("Total")))) * 100)) / 100
                                                                    ' Differences of 0.05 or less count as rounding and
                                                                    ' leave Fees unchanged. Larger ones are stored as a
                                                                    ' positive two-decimal string, 4.25 in the example.
                                                                    CurrentRow("Fees") = If(CDbl(Math.Abs(feeDiff)) > 0.05, FormatNumber(Math.Abs(feeDiff), 2), CurrentRow("Fees"))
                                                                    CurrentRow("FITID") = Fields(ColumnIndexes("Action"))
                                                                    ' A later buy of the same fund overwrites the
                                                                    ' earlier amount.
                                                                    If FundAmounts.ContainsKey(FundName) Then
                                                                        FundAmounts(FundName) = Math.Abs(CDbl(Fields(ColumnIndexes("Total"))))
                                                                    Else
                                                                        FundAmounts.Add(FundName, Math.Abs(CDbl(Fields(ColumnIndexes("Total")))))
                                                                    End If
                                                                    ' Buys accept an exact or a prefix name match, as
                                                                    ' loyalty rows do; sells below accept only exact
                                                                    ' matches.
                                                                    If stockAry.Contains(FundName) OrElse
                                                                        stockAry.Where(Function(x) x.StartsWith(FundName)).ToArray.Count > 0 Then
                                                                        Dim stockDataRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(FundName) OrElse CStr(x("Name")).StartsWith(FundName)).FirstOrDefault
                                                                        CurrentRow("Ticker") = stockDataRow("Ticker")
                                                                        ' xName is given the ticker here, not the fund name.
                                                                        stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = CStr(CurrentRow("Ticker")), .xTicker = CStr(stockDataRow("Ticker")), .xPriceDate = CDate(CurrentRow("sDate")), .xPrice = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), 0, CDec(Fields(ColumnIndexes("Price")).Trim) / 100)})
                                                                    Else
                                                                        CurrentRow("Ticker") = FundName
                                                                        If Not floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                            floating.Add(CStr(CurrentRow("Ticker")))
                                                                        End If
                                                                    End If
                                                                End If
                                                            ElseIf Fields(tItem.Value).Trim.StartsWith("S") Then
                                                                ' A sell without units or cost is a cash line.
                                                                If String.IsNullOrEmpty(Fields(ColumnIndexes("Units"))) OrElse String.IsNullOrEmpty(Fields(ColumnIndexes("Price"))) Then
                                                                    'Cash Deposit (Ltd) informal name option.
                                                                    CurrentRow(tItem.Key) = If(Fields(tItem.Value).Trim.StartsWith("SP"), "Cash Deposit", Fields(tItem.Value).Trim)
                                                                Else
                                                                    CurrentRow(tItem.Key) = "Mutual Fund - Sell"
                                                                    ' Sells take the ticker from the description before
                                                                    ' "@" with the units removed, as buys do. A
                                                                    ' description without "@" throws and is logged.
                                                                    CurrentRow("Ticker") = Fields(3).Substring(0, Fields(3).IndexOf("@"c)).Trim.Replace(CStr(CDbl(Fields(ColumnIndexes("Units")))), String.Empty).Trim
                                                                    'Trim off extra fees like (buy)(sell) fee
                                                                    feeDiff = ((CDec(Fields(ColumnIndexes("Units"))) * CDec(Fields(ColumnIndexes("Price")))) - (Math.Abs(CDec(Fields(ColumnIndexes("Total")))) * 100)) / 100
                                                                    CurrentRow("Fees") = If(CDbl(Math.Abs(feeDiff)) > 0.05, FormatNumber(Math.Abs(feeDiff), 2), CurrentRow("Fees"))
                                                                    CurrentRow("FITID") = Fields(ColumnIndexes("Action"))
                                                                    ' Only an exact Name match replaces the ticker here.
                                                                    If stockAry.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                        CurrentRow("Ticker") = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(CStr(CurrentRow("Ticker")))).Select(Function(x) CStr(x("Ticker"))).FirstOrDefault
                                                                        stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = CStr(CurrentRow("Ticker")), .xTicker = CStr(CurrentRow("Ticker")), .xPriceDate = CDate(CurrentRow("sDate")), .xPrice = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), 0, CDec(Fields(ColumnIndexes("Price")).Trim) / 100)})
                                                                    ElseIf Not floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                                                        floating.Add(CStr(CurrentRow("Ticker")))
                                                                    End If
                                                                End If
                                                            ElseIf Fields(tItem.Value).Trim.StartsWith("D") Then
                                                                ' The reinvested fund's name is the description with
                                                                ' "Income Re-Investment" removed.
                                                                ReinvestName = Fields(ColumnIndexes("Memo")).Replace("Income Re-Investment", String.Empty).Trim
                                                                ' DRI references are DIV Income; every other D
                                                                ' reference is Re Invest.
                                                                CurrentRow(tItem.Key) = $"Mutual Fund - {If(Fields(tItem.Value).Trim.StartsWith("DRI"), "DIV Income", "Re Invest")}"
                                                                CurrentRow("Option") = "DIV"
                                                                CurrentRow("FITID") = Fields(ColumnIndexes("Action"))
                                                                If stockAry.Contains(ReinvestName) OrElse
                                                                   stockAry.Where(Function(x) x.StartsWith(ReinvestName)).ToArray.Count > 0 Then
                                                                    CurrentRow("Ticker") = stockTable.Rows.Cast(Of DataRow).Where(Function(x) CStr(x("Name")).Equals(ReinvestName) OrElse CStr(x("Name")).StartsWith(ReinvestName)).Select(Function(x) CStr(x("Ticker"))).FirstOrDefault
                                                                    'This is a cash in investment so a Last Refinance date must be created.
                                                                    stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = CStr(CurrentRow("Ticker")), .xTicker = CStr(CurrentRow("Ticker")), .xPriceDate = If(Fields(ColumnIndexes("Price")).Trim.Equals("n/a"), Nothing, CDate(CurrentRow("sDate"))), .xPrice = Nothing})
                                                                    Continue For
                                                                Else
                                                                    ' With no stock match, the name comes from the first
                                                                    ' buy in this list whose name starts with the
                                                                    ' reinvestment name and whose amount equals this
                                                                    ' row's absolute Total. A reinvestment of 12.34
                                                                    ' picks the fund bought for 12.34, provided that buy
                                                                    ' appeared earlier in the file.
                                                                    CurrentRow("Ticker") = FundAmounts.Keys.Where(Function(x) x.StartsWith(ReinvestName) AndAlso FundAmounts(x).Equals(Math.Abs(CDbl(Fields(ColumnIndexes("Total")))))).FirstOrDefault
                                                                    ' When no buy matches, FirstOrDefault gives Nothing,
                                                                    ' the cell stays null, and the reinvestment name is
                                                                    ' used instead.
                                                                    If IsDBNull(CurrentRow("Ticker")) Then CurrentRow("Ticker") = ReinvestName
                                                                    If Not floating.Contains(CStr(CurrentRow("Ticker"))) Then floating.Add(CStr(CurrentRow("Ticker")))
                                                                End If
                                                            Else
                                                                CurrentRow(tItem.Key) = Fields(tItem.Value).Trim
                                                            End If
                                                    End Select
                                                Catch ex As Exception
                                                    ' The whole CSV line is logged so the user can find
                                                    ' it in the file.
                                                    errStr.Append($"Adding tx row in select to table: {ex.Message} => txline: {String.Join(", ", Fields)}{vbCrLf}{vbCrLf}")
                                                End Try
                                            Else
                                                ' Price and Units cells holding "n/a" are skipped;
                                                ' any other value in these columns is converted.
                                                If Not {"Price", "Units"}.Contains(tItem.Key) OrElse Not Fields(tItem.Value).Equals("n/a") Then
                                                    'There are no transactions with the un-working 'n/a' entry.
                                                    Try
                                                        Select Case tItem.Key
                                                            Case "Total"
                                                                ' Stored as an absolute value, because the direction
                                                                ' is carried by the Action.
                                                                CurrentRow(tItem.Key) = Math.Abs(CDec(Fields(tItem.Value)))
                                                            Case "Price"
                                                                ' The cost is read in pence and stored in pounds, so
                                                                ' 210.5 becomes 2.105.
                                                                CurrentRow(tItem.Key) = CDec(Fields(tItem.Value)) / 100
                                                            Case "Units"
                                                                CurrentRow(tItem.Key) = CDec(Fields(tItem.Value))
                                                            Case Else
                                                                CurrentRow(tItem.Key) = Fields(tItem.Value)
                                                        End Select
                                                    Catch ex As Exception
                                                        errStr.Append($"Parsing items to tx row: {ex.Message} => txline: {String.Join(", ", Fields)}{vbCrLf}{vbCrLf}")
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    Next
                                    Try
                                        ' A row without a FITID gets "ID", its trade date and a
                                        ' three-digit count for that date. For example, the second
                                        ' such row dated 5/3/2021 becomes ID20210305002.
                                        If IsDBNull(CurrentRow("FITID")) Then
                                            If fTime.ContainsKey(tDate) Then
                                                fTime(tDate) += 1
                                            Else
                                                fTime.Add(tDate, 1)
                                            End If

                                            CurrentRow("FITID") = "ID" & Format(CDate(CurrentRow("tDate").ToString()), "yyyyMMdd") & fTime(tDate).ToString(("000"))
                                        End If
                                        ' Rows without a Total are not added. The rest have their
                                        ' FITID made unique within the list before being added.
                                        If Not String.IsNullOrEmpty(CurrentRow("Total").ToString) Then
                                            ' The first use of a FITID keeps it unchanged, the
                                            ' second gets _001, the third _002, and so on, all
                                            ' counted on the unsuffixed value.
                                            If fitidCounts.ContainsKey(CStr(CurrentRow("FITID"))) Then
                                                fitidCounts(CStr(CurrentRow("FITID"))) += 1
                                                CurrentRow("FITID") = $"{CStr(CurrentRow("FITID"))}_{fitidCounts(CStr(CurrentRow("FITID"))):D3}"
                                            Else
                                                fitidCounts.Add(CStr(CurrentRow("FITID")), 0)
                                            End If
                                            retTable.Rows.Add(CurrentRow)
                                        Else
                                            CurrentRow.Delete()
                                        End If
                                    Catch ex As Exception
                                        errStr.Append($"Adding tx row to table: {ex.Message} => txline: {String.Join(", ", Fields)}{vbCrLf}{vbCrLf}")
                                    End Try
                                Else
                                    ' Also reached by any non-date text in column 0, such as
                                    ' footer lines.
                                    errStr.Append("Date Parse fail:" & vbCrLf & String.Join(", ", Fields) & vbCrLf & vbCrLf)
                                End If
                            End If
                        End While

                        If floating.Count > 0 Then
                            ' GetSecurities gives Nothing on any failure. The names then stay in
                            ' retTable as read, and no StockID is added for them.
                            Dim tmpDic As Dictionary(Of String, OpenFIGIResponse) = GetSecurities(floating.ToArray, stockTable)
                            If tmpDic IsNot Nothing Then
                                For Each tItem As String In tmpDic.Keys
                                    ' Only the first match of each search is used.
                                    Dim sData As SecurityDatum = tmpDic(tItem).data.First
                                    ' xName is the name as read from the file; xCUSIP is the FIGI
                                    ' unique ID or a generated iCreateOFX value.
                                    Dim NewID As New StockID With {.xCUSIP = sData.uniqueID, .xName = tItem, .xTicker = sData.ticker, .xPriceDate = Nothing}
                                    For Each dRow As DataRow In retTable.Rows
                                        Try
                                            ' Checks every row in retTable, including rows it held
                                            ' before this call, for the unresolved name.
                                            If Not IsDBNull(dRow("Ticker")) AndAlso CStr(dRow("Ticker")).Equals(tItem) Then
                                                dRow("Ticker") = sData.ticker
                                                ' NewID keeps the Price of the latest-settled row
                                                ' seen so far. The default Date it starts with is
                                                ' earlier than any real settle date.
                                                If IsNothing(NewID.xPriceDate) OrElse NewID.xPriceDate.ToOADate < CDate(dRow("sDate")).ToOADate Then
                                                    NewID.xPrice = CDec(dRow("Price"))
                                                    NewID.xPriceDate = CDate(dRow("sDate"))
                                                End If
                                                ' StockID is a structure, so each Add stores a copy
                                                ' as it stands at this row, and later copies carry
                                                ' later or equal dates.
                                                stockList.Add(NewID)
                                            End If
                                        Catch ex As Exception
                                            ' Fields here is the last line read from the file, not
                                            ' the row that failed.
                                            errStr.Append($"{ex.Message}{vbCrLf}{String.Join(", ", Fields)}{vbCrLf}{vbCrLf}")
                                        End Try
                                    Next
                                Next
                            End If
                        End If

                    ElseIf Fields(0).ToLower.Contains("code") Then
                        ' Yes reads the cost column (index 5) and No reads the value column (index
                        ' 4). The chosen total is divided by the units below to give a price.
                        Dim costWith As Integer = If(MessageBox.Show($"Hargreaves and Lansdown {tOwner} file.{vbCrLf}{vbCrLf}1. To import positions valued at cost select Yes.{vbCrLf}2. To import positions at current value select No.", "Select Valuation basis", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes, 5, 4)
                        Dim noDate As Date = Nothing
                        ' The text "24/12/2013" does not fit M/d/yyyy, so noDate keeps the default
                        ' Date, and the next line replaces sTime with now only when no valuation
                        ' row set it.
                        Date.TryParseExact("24/12/2013", "M/d/yyyy", Nothing, Globalization.DateTimeStyles.None, noDate)
                        If sTime = noDate Then sTime = Date.Now
                        Dim created As Date
                        ' A creation stamp in dd-M-yyyy HH:mm form overrides both the valuation
                        ' date and the fallback.
                        If createdStamp IsNot Nothing AndAlso Date.TryParseExact(createdStamp, "dd-M-yyyy HH:mm", Nothing, Globalization.DateTimeStyles.None, created) Then sTime = created
                        Dim floating As New List(Of String)
                        Dim stockAry As String() = stockTable.Rows.Cast(Of DataRow).Select(Function(o) CStr(o("Name"))).ToArray
                        While Not (csvReader.EndOfData)
                            Try
                                Fields = csvReader.ReadFields()
                                ' Position rows need at least eight fields and non-empty first two
                                ' cells; the header row itself was already read by the outer loop.
                                If Fields.Count >= 8 AndAlso
                                    Not String.IsNullOrEmpty(Fields(0)) AndAlso
                                    Not String.IsNullOrEmpty(Fields(1)) Then
                                    CurrentRow = retTable.NewRow()
                                    CurrentRow("tDate") = sTime
                                    CurrentRow("sDate") = sTime
                                    ' Column 0 becomes the FITID and column 1 the security name.
                                    CurrentRow("FITID") = Fields(0).Trim
                                    CurrentRow("Ticker") = Fields(1).Trim
                                    CurrentRow("Action") = "Stock - Position"
                                    CurrentRow("Memo") = "Position " & Fields(1).Trim
                                    CurrentRow("Units") = Fields(2).Trim
                                    ' Price is the chosen total over the units, to at most five
                                    ' decimals: 250.50 for 100 units gives 2.505. Total is then
                                    ' price times units at two decimals, 250.50.
                                    CurrentRow("Price") = (CDbl(Fields(costWith)) / CDbl(Fields(2))).ToString("0.#####")
                                    CurrentRow("Total") = FormatNumber(CDbl(CurrentRow("Price")) * CDbl(CurrentRow("Units")), 2)
                                    If Not String.IsNullOrEmpty(CurrentRow("Total").ToString) Then
                                        If stockAry.Contains(CStr(CurrentRow("Ticker"))) Then
                                            CurrentRow("Ticker") = stockTable.Rows.Cast(Of DataRow) _
                                                                     .Where(Function(x) CStr(x("Name")).Equals(CStr(CurrentRow("Ticker")))) _
                                                                     .Select(Function(x) CStr(x("Ticker"))) _
                                                                     .FirstOrDefault
                                            ' The queued price is column 3 divided by 100, not the
                                            ' Price computed above.
                                            stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = Nothing, .xTicker = CStr(CurrentRow("Ticker")), .xPriceDate = sTime, .xPrice = CDec(Fields(3)) / 100})
                                        ElseIf Not floating.Contains(CStr(CurrentRow("Ticker"))) Then
                                            floating.Add(CStr(CurrentRow("Ticker")))
                                        End If
                                        retTable.Rows.Add(CurrentRow)
                                    Else
                                        CurrentRow.Delete()
                                    End If
                                End If
                            Catch ex As Exception
                                ' Any failure, such as a non-numeric amount, logs the line and
                                ' moves on to the next.
                                errStr.Append($"{ex.Message}{vbCrLf}{String.Join(", ", Fields)}{vbCrLf}{vbCrLf}")
                            End Try
                        End While

                        ' Resolves unknown position names in the same way as the transaction list
                        ' does.
                        If floating.Count > 0 Then
                            Dim tmpDic As Dictionary(Of String, OpenFIGIResponse) = GetSecurities(floating.ToArray, stockTable)
                            If tmpDic IsNot Nothing Then
                                For Each tItem As String In tmpDic.Keys
                                    Dim sData As SecurityDatum = tmpDic(tItem).data.First
                                    Dim NewID As New StockID With {.xCUSIP = sData.uniqueID, .xName = tItem, .xTicker = sData.ticker, .xPriceDate = Nothing}
                                    For Each dRow As DataRow In retTable.Rows
                                        If Not IsDBNull(dRow("Ticker")) AndAlso CStr(dRow("Ticker")).Equals(tItem) Then
                                            dRow("Ticker") = sData.ticker
                                            If IsNothing(NewID.xPriceDate) OrElse NewID.xPriceDate.ToOADate < CDate(dRow("sDate")).ToOADate Then
                                                NewID.xPrice = CDec(dRow("Price"))
                                                NewID.xPriceDate = CDate(dRow("sDate"))
                                            End If
                                            stockList.Add(NewID)
                                        End If
                                    Next
                                Next
                            End If
                        End If

                    End If
                End If
            End While
            ' The errors are shown once, after the whole file has been read.
            If errStr.Length > 0 Then
                tBox.AppendText(errStr.ToString)
            End If

            ' stockTable changes only here, after every row has been matched against it.
            If stockList.Count > 0 Then UpdateStockTable(stockTable, stockList)

            ' The count covers all rows of retTable, including any it held before the call.
            If retTable.Rows.Count = 0 Then
                MessageBox.Show("No transactions found." & vbCrLf & "Make sure you have selected a Hargreaves and Lansdown CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        End Using

        Return False
    End Function

#End Region

#Region "Support Functions"
    ''' <summary>
    ''' Finds a ticker by exact Name. When there is none, or the stored ticker exceeds 32
    ''' characters, one is built from the text before the last "-": the initials of the capitalised
    ''' words before the last word, then the last word cut to 3 characters, or nothing if it is
    ''' shorter. For example, "Alpha Beta Fund Income - Class A" gives "ABF" plus "Inc", which is
    ''' "ABFInc".
    ''' </summary>
    Public Shared Function OldGetTicker(ByVal stockTable As DataTable, ByVal SecurityName As String) As String
        Dim retTicker As String
        Dim stock As DataRow = stockTable.Rows.Cast(Of DataRow) _
                                          .Where(Function(o) o("Name").ToString.Equals(SecurityName)) _
                                          .FirstOrDefault()
        If IsNothing(stock) OrElse (stock("Ticker").ToString.Trim.Length > 32) Then
            Dim Words As String() = If(SecurityName.Contains("-"),
                                       SecurityName.Substring(0, Array.LastIndexOf(SecurityName.ToCharArray, "-"c)).Trim,
                                       SecurityName).Split(" "c)
            retTicker = String.Join(Nothing,
                                    {New String(Words.Where(Function(x) Array.IndexOf(Words, x) <> Words.Length - 1 AndAlso Char.IsUpper(x(0))).Select(Function(x) x(0)).ToArray)}) & If(Words.Last.Trim.Length = 3,
                                                                                                                                                                                              Words.Last.Trim,
                                                                                                                                                                                              If(Words.Last.Trim.Length > 3,
                                                                                                                                                                                                 Words.Last.Trim.Substring(0, 3),
                                                                                                                                                                                                 Nothing))
        Else
            retTicker = stock("Ticker").ToString
        End If
        Return retTicker
    End Function

    ''' <summary>
    ''' Merges each StockID in list order: an unknown ticker becomes a new row, and a known one gets
    ''' a new price and date only when the date is later. New rows are visible to later entries, so
    ''' duplicates collapse into one row that holds the latest-dated price.
    ''' </summary>
    Private Sub UpdateStockTable(ByVal stockTable As DataTable, ByVal stockList As List(Of StockID))
        For Each Security As StockID In stockList
            Try
                ' The match is on the Ticker column, not on Name.
                Dim stockRow As DataRow = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x("Ticker").Equals(Security.xTicker)).FirstOrDefault()

                If stockRow Is Nothing Then
                    Dim iSeed As Integer
                    Try
                        ' The new CUSIP number is one above the highest numeric iCreateOFX suffix,
                        ' or 1 when there is none. A suffix that is not a number makes CInt throw,
                        ' and the seed falls back to 1.
                        iSeed = stockTable.Rows.Cast(Of DataRow) _
                                   .Where(Function(x) x("CUSIP").ToString.StartsWith("iCreateOFX")) _
                                   .Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))) _
                                   .DefaultIfEmpty(0) _
                                   .Max + 1

                    Catch ex As Exception
                        iSeed = 1
                    End Try

                    Dim newRow As DataRow = stockTable.NewRow
                    ' Values are placed by position, so the table's first five columns must be
                    ' Ticker, Name, CUSIP, Price and PriceDate in that order. xCUSIP is not used;
                    ' each new row gets a generated code such as iCreateOFX0007.
                    newRow.ItemArray = {Security.xTicker,
                                        Security.xName,
                                        "iCreateOFX" & iSeed.ToString("0000"),
                                        If(IsNothing(Security.xPriceDate), 0, Security.xPrice),
                                        Security.xPriceDate}
                    stockTable.Rows.Add(newRow)
                    Continue For
                End If

                stockRow.BeginEdit()
                ' Price is replaced when the stored price is null or the new date is later than
                ' the stored PriceDate. It is written before PriceDate because both tests compare
                ' against the old date; updating the date first would keep the price from
                ' changing.
                stockRow("Price") = If(IsDBNull(stockRow("Price")), Security.xPrice, If(Security.xPriceDate.ToOADate > CDate(stockRow("PriceDate")).ToOADate, Security.xPrice, stockRow("Price")))
                stockRow("PriceDate") = If(IsDBNull(stockRow("PriceDate")), Security.xPriceDate, If(Security.xPriceDate.ToOADate > CDate(stockRow("PriceDate")).ToOADate, Security.xPriceDate, stockRow("PriceDate")))
                stockRow.EndEdit()
            Catch ex As Exception
                ' A failure for one security shows a message box, and the loop goes on with the
                ' next.
                MessageBox.Show(ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Runs one OpenFIGI search per name and returns the replies keyed by the name as given, so the
    ''' caller can match them against retTable tickers. It returns Nothing when args is empty or
    ''' anything throws, which discards replies already received.
    ''' </summary>
    Private Function GetSecurities(args As String(), stocks As DataTable) As Dictionary(Of String, OpenFIGIResponse)
        Try
            ' Starts one above the highest iCreateOFX suffix in the stock table, or at 2 when
            ' there is none, and is raised again before each generated entry.
            Dim iSeed As Integer = stocks.Rows.Cast(Of DataRow) _
                            .Where(Function(x) x("CUSIP").startswith("iCreateOFX")) _
                            .Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", String.Empty))) _
                            .DefaultIfEmpty(1) _
                            .Max + 1

            Dim retDic As New Dictionary(Of String, OpenFIGIResponse)
            Dim jser As New DataContractJsonSerializer(GetType(OpenFIGIResponse))
            Dim jsonStr As String = Nothing
            ' These are process-wide settings, so TLS 1.2 and the raised connection limit also
            ' apply to every later request in the application.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.DefaultConnectionLimit = 9999
            Dim secStr As String = Nothing
            For Each request As String In args
                ' A name containing "(Class" is shortened to the text before "(" plus the last
                ' word inside the brackets, so "Alpha Fund (Class B Acc)" is searched as "Alpha
                ' Fund Acc".
                secStr = If(request.Contains("(Class"), String.Concat(request.Split("("c)(0), request.Split("("c, ")"c)(1).Split(" "c).Last), request)
                ' The body is a single query property, for example {"query": "Alpha Fund Acc"}.
                jsonStr = "{" & String.Format("""{0}"": ""{1}""", "query", secStr) & "}"

                ' The environment variable OPENFIGI_URL, when set, names another search address.
                Dim figiRequest As WebRequest = WebRequest.Create(If(Environment.GetEnvironmentVariable("OPENFIGI_URL"), "https://api.openfigi.com/v2/search"))
                figiRequest.Method = "POST"
                figiRequest.ContentType = "text/json"
                figiRequest.Headers.Add("X-OPENFIGI-APIKEY", "YOUR_OPENFIGI_API_KEY")
                ' ContentLength has to be set before GetRequestStream is called, which is why the
                ' body is built first.
                figiRequest.ContentLength = jsonStr.Length

                Using requestWriter As StreamWriter = New StreamWriter(figiRequest.GetRequestStream())
                    requestWriter.Write(jsonStr)
                    requestWriter.Flush()
                    requestWriter.Close()
                End Using

                Using responseReader As New StreamReader(figiRequest.GetResponse().GetResponseStream())
                    ' The reply text is re-encoded as UTF-16 for the JSON serializer. It is stored
                    ' under the original name, so a repeated name in args would throw and end the
                    ' whole search.
                    retDic.Add(request, CType(jser.ReadObject(New MemoryStream(Encoding.Unicode.GetBytes(responseReader.ReadToEnd))), OpenFIGIResponse))
                End Using

                ' A search with no results (or an error in their place) gets a generated security,
                ' so the caller's data.First finds an element.
                If retDic(retDic.Keys.Last).data Is Nothing OrElse retDic(retDic.Keys.Last).data.Count = 0 Then
                    ' Raised before use: with no existing codes the seed is 2, so the first
                    ' generated ID is iCreateOFX0003.
                    iSeed += 1
                    retDic(retDic.Keys.Last).data = GenerateSec(request, iSeed)
                Else
                    ' Replies that contain matches write their error field to the console.
                    Console.WriteLine($"Error getting stock ID's: {retDic(retDic.Keys.Last).Error}")
                End If
            Next
            ' An empty args array gives Nothing rather than an empty dictionary.
            Return If(retDic.Keys.Count > 0, retDic, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one SecurityDatum for a name the search did not find. Its ticker is the first letter
    ''' of each word of the shortened name, and its unique ID is iCreateOFX followed by the seed in
    ''' four digits.
    ''' </summary>
    Private Function GenerateSec(name As String, seed As Integer) As List(Of SecurityDatum)
        Try
            ' "(Class" names are shortened as in GetSecurities; otherwise the text before the
            ' first "-" is used. For example, "Alpha Beta Fund - Acc" gives the ticker "ABF".
            Dim tName As String = If(name.Contains("(Class"),
                                     $"{name.Split("("c).First}{name.Split("("c, ")"c)(1).Split(" "c).Last}",
                                     If(name.Contains("-"),
                                        name.Substring(0, name.IndexOf("-"c)).Trim,
                                        name))
            Dim list As New List(Of SecurityDatum)
            list.Add(New SecurityDatum() With {.name = name,
                                               .ticker = String.Join(String.Empty, tName.Split(" "c).Select(Function(s) s(0))),
                                               .uniqueID = $"iCreateOFX{seed:0000}"})
            Return list
        Catch ex As Exception
            ' Any failure, such as an empty word from two adjacent spaces, gives an empty list.
            Return New List(Of SecurityDatum)
        End Try
    End Function
#End Region
End Class
