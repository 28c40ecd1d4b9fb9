''' <summary>
''' 031 Robinhood: the activity layout, the app layout's sells and same-day rows, the account layout's
''' look-ups at the servers' stand-in, and a row that does not parse.
''' </summary>
Public Class Script031Tests
    ''' <summary>
    ''' The activity layout's header as nine quoted columns; the date, repeated-column and
    ''' parse-failure tests reuse it, and one of them appends a tenth column to it.
    ''' </summary>
    Private Const Activity As String = """Activity Date"",""Process Date"",""Settle Date"",""Instrument"",""Description"",""Trans Code"",""Quantity"",""Price"",""Amount"""

    <Fact>
    Public Sub ImportsTheActivityLayout()
        Clear()
        ' Each argument after the file name is one line, so the quoted Description runs over two
        ' lines: the name, then a "CUSIP:" line. The Buy amount is written in parentheses as a
        ' negative.
        Import(LoadScript("Robinhood"), TempFile("robinhood.csv", Activity,
                           """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Buy"",""10"",""$170.00"",""($1,700.00)""",
                           """3/6/2024"",""3/6/2024"",""3/8/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Sell"",""4"",""$175.00"",""$700.00"""))
        Assert.Equal({"Buy", "Sell"}, Column(Of String)("Action"))
        ' The expected ids are FITID plus the trade date as yyyyMMdd plus a three-digit counter.
        ' Rows on different days each start again at 001.
        Assert.Equal({"FITID20240305001", "FITID20240306001"}, Column(Of String)("FITID"))
        Assert.Equal({"AAPL", "AAPL"}, Column(Of String)("Ticker"))
        ' The parenthesised ($1,700.00) buy is expected as a positive 1700, so Total carries no
        ' sign for either side.
        Assert.Equal({1700D, 700D}, Column(Of Decimal)("Total"))
        ' Both rows share the one AAPL entry, whose Name and CUSIP are the two lines of the quoted
        ' Description.
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"AAPL", "Apple", "037833100"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
    End Sub

    <Fact>
    Public Sub AppLayoutSellNetsItsFeesAndSameDayRowsKeepTheirOwnIds()
        Clear()
        Import(LoadScript("Robinhood"), TempFile("robinhood.csv", "date,time,symbol,price,quantity,fees,action,details",
                           "3/5/2024,10:30:00 AM,AAPL,10.50,3,0.05,sell,Market sell",
                           "3/5/2024,11:30:00 AM,AAPL,10.00,3,0.05,buy,Market buy"))
        ' Both rows fall on 3/5, so the counter goes 001 and then 002 rather than repeating.
        Assert.Equal({"FITID20240305001", "FITID20240305002"}, Column(Of String)("FITID"))
        ' The sell nets its fee and the buy adds it: 3 × 10.50 − 0.05 = 31.45, and 3 × 10.00 +
        ' 0.05 = 30.05.
        Assert.Equal({31.45D, 30.05D}, Column(Of Decimal)("Total"))
    End Sub

    <Fact>
    Public Sub ImportsTheAccountLayoutLookingUpItsInstrument()
        ' StartServers' result is the base of the instrument address that each account row carries
        ' and that the import looks up.
        Dim instrument = StartServers() & "instruments/a1b2c3d4-0001-4000-8000-000000000001/"
        Clear()
        Import(LoadScript("Robinhood"), TempFile("robinhood.csv", "account,created_at,fees,id,instrument,price,quantity,side,symbol,settlement_date",
                           $"https://api.robinhood.com/accounts/5RY00000/,2024-03-05T15:30:00,0.50,ord-1,{instrument},170.00,10,buy,AAPL,2024-03-07",
                           $"https://api.robinhood.com/accounts/5RY00000/,2024-03-06T15:30:00,0.50,ord-2,{instrument},175.00,4,sell,AAPL,2024-03-08"))
        ' This layout's side column expects "Stock - Buy" and "Stock - Sell", not the bare Buy and
        ' Sell of the activity layout.
        Assert.Equal({"Stock - Buy", "Stock - Sell"}, Column(Of String)("Action"))
        ' Rows here keep their own id column as FITID rather than a date-built one.
        Assert.Equal({"ord-1", "ord-2"}, Column(Of String)("FITID"))
        Assert.Equal({"AAPL", "AAPL"}, Column(Of String)("Ticker"))
        ' The fee is added to the buy and taken from the sell: 10 × 170 + 0.50 = 1700.50, and 4 ×
        ' 175 − 0.50 = 699.50.
        Assert.Equal({1700.5D, 699.5D}, Column(Of Decimal)("Total"))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        ' Name and CUSIP come from the instrument look-up's answer, since this layout's rows carry
        ' neither.
        Assert.Equal({"AAPL", "APPLE INC", "EQ0010169500001000"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
        ' The quote (3/1) is older than the sell, whose price stays.
        Assert.Equal(175D, CDec(stock("Price")))
    End Sub

    ''' <summary>On a machine whose dates are written otherwise (de-DE: 05.03.2024, no AM/PM), the files' dates still read.</summary>
    <Fact>
    Public Sub ReadsItsDatesOnAMachineWithAnotherDateFormat()
        ' The script is loaded once, outside the culture switch, and both imports below reuse it.
        Dim bt = LoadScript("Robinhood")
        Clear()
        InCulture("de-DE", Sub() Import(bt, TempFile("robinhood.csv", Activity,
                                                  """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Buy"",""10"",""$170.00"",""($1,700.00)""")))
        ' Under de-DE, "3/5/2024" is still expected to read month-first, as 5 March, not 3 May.
        Assert.Equal({New Date(2024, 3, 5)}, Column(Of Date)("tDate"))
        Assert.Equal({New Date(2024, 3, 7)}, Column(Of Date)("sDate"))
        Clear()
        InCulture("de-DE", Sub() Import(bt, TempFile("robinhood.csv", "date,time,symbol,price,quantity,fees,action,details",
                                                  "3/5/2024,2:30:00 PM,AAPL,10.50,3,0.05,buy,Market buy")))
        ' "2:30:00 PM" is expected as 14:30 even though de-DE writes no AM/PM.
        Assert.Equal({New Date(2024, 3, 5, 14, 30, 0)}, Column(Of Date)("tDate"))
        ' The buy adds its fee: 3 × 10.50 + 0.05 = 31.55.
        Assert.Equal({31.55D}, Column(Of Decimal)("Total"))
    End Sub

    ''' <summary>A header that repeats a column name reads that column from its first place.</summary>
    <Fact>
    Public Sub AHeaderRepeatingAColumnName()
        ' Servers are started because the second import's account row needs its instrument looked
        ' up.
        Dim instrument = StartServers() & "instruments/a1b2c3d4-0001-4000-8000-000000000001/"
        Dim bt = LoadScript("Robinhood")
        Clear()
        ' The appended second "Description" holds "Market buy", which the Memo must not pick up.
        Import(bt, TempFile("robinhood.csv", Activity & ",""Description""",
                           """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Buy"",""10"",""$170.00"",""($1,700.00)"",""Market buy"""))
        ' The Memo takes the first Description, with its two lines joined by a space.
        Assert.Equal({"Apple CUSIP: 037833100"}, Column(Of String)("Memo"))
        Clear()
        Import(bt, TempFile("robinhood.csv", "account,created_at,fees,id,instrument,price,quantity,side,symbol,settlement_date,fees",
                           $"https://api.robinhood.com/accounts/5RY00000/,2024-03-05T15:30:00,0.50,ord-1,{instrument},170.00,10,buy,AAPL,2024-03-07,0.50"))
        Assert.Equal({"ord-1"}, Column(Of String)("FITID"))
        ' With "fees" repeated, only the first is used: 10 × 170 + 0.50 = 1700.50, not 1701.00.
        Assert.Equal({1700.5D}, Column(Of Decimal)("Total"))
    End Sub

    <Fact>
    Public Sub ARowThatDoesNotParseIsReported()
        Clear()
        Dim bt = LoadScript("Robinhood")
        ' Answer({}) supplies no files and clicks OK on each message box. Quantity "ten" is what
        ' fails to parse.
        Answering(Answer({}), Sub() Import(bt, TempFile("robinhood.csv", Activity,
                           """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple"",""Buy"",""ten"",""$170.00"",""($1,700.00)""")))
        ' Exactly one box is expected, and its text counts one failed row.
        Assert.StartsWith("Error loading: Error parsing 1 transaction rows.", Assert.Single(Shown))
        ' The failing row is the file's only row, so nothing is left.
        Assert.Empty(Rows)
    End Sub

    <Fact>
    Public Sub ReadsAnOptionExpiringOnAOneDigitDay()
        Clear()
        ' The data file holds two option rows followed by one stock row.
        Import(LoadScript("Robinhood"), DataFile("031", "options.csv"))
        ' The option tickers follow the OCC form: root, yyMMdd expiry, C or P, and the strike
        ' times 1000. SPY's 240405 is the expiry whose day has one digit.
        Assert.Equal({"AAPL240419C00170000", "SPY240405P00500000", "AAPL"}, Column(Of String)("Ticker"))
        ' Only the two option rows are compared, because the stock row has no expiry.
        Assert.Equal({New Date(2024, 4, 19), New Date(2024, 4, 5)}, Column(Of Date)("dtExpire").Take(2))
        Assert.Equal({310D, 500D, 1700D}, Column(Of Decimal)("Total"))
    End Sub
End Class
