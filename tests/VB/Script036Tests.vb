''' <summary>
''' 036 Albevio, which picks its file in its own dialog: contributions to a fund looked up at the
''' OpenFIGI stand-in, known and unknown funds in one file, and a row that does not parse.
''' </summary>
Public Class Script036Tests
    ''' <summary>
    ''' The header shared by every inline Albevio file in these tests.
    ''' </summary>
    Private Const Header As String = "Transaction Type,Date,Source,Fund Name,Unit Count,Unit Value,Transaction Amount"

    <Fact>
    Public Sub ImportsContributionsToAFundFoundAtOpenFIGI()
        ' Servers are started so the unknown fund can be looked up at OpenFIGI.
        StartServers()
        Clear()
        Dim bt = LoadScript("Albevio")
        ' The script asks for its file in its own dialog, so the file is the one dialog answer and
        ' Import gets Nothing.
        Answering(Answer({TempFile("albevio.csv", Header,
                                   "Contribution,3/5/24,EE,Balanced Growth Fund C,10.5,12.00,126.00",
                                   "Contribution,3/19/24,ER,Balanced Growth Fund C,5,12.50,62.50")}), Sub() Import(bt, Nothing))
        Assert.Equal({"Contribution", "Contribution"}, Column(Of String)("Action"))
        ' Two-digit years are read as 2024: "3/5/24" gives 20240305.
        Assert.Equal({"FITID20240305001", "FITID20240319001"}, Column(Of String)("FITID"))
        Assert.Equal({"BGFC", "BGFC"}, Column(Of String)("Ticker"))
        Assert.Equal({126D, 62.5D}, Column(Of Decimal)("Total"))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        ' The CUSIP comes from the OpenFIGI answer, while the name is the file's.
        Assert.Equal({"BGFC", "Balanced Growth Fund C", "EQ0000000000000002"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
        ' The price is the later row's unit value, 12.50 on 3/19, not 12.00.
        Assert.Equal(12.5D, CDec(stock("Price")))
    End Sub

    <Fact>
    Public Sub ARowThatDoesNotParseIsReportedAndLeftOut()
        Clear()
        OnUI(Sub() Program.TextBox1.Clear())
        ' SVF is already known, so no look-up is needed and no servers are started.
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("SVF", "Stable Value Fund", "iCreateOFX0001", 11D, #1/1/2024#))
        Dim bt = LoadScript("Albevio")
        Answering(Answer({TempFile("albevio.csv", Header,
                                   "Contribution,3/5/24,EE,Stable Value Fund,10.5,12.00,126.00",
                                   "Contribution,3/19/24,ER,Stable Value Fund,ten,12.50,62.50")}), Sub() Import(bt, Nothing))
        Dim row = Assert.Single(Rows)
        ' The Memo joins Source and Fund Name: "EE" and "Stable Value Fund" give "EE - Stable
        ' Value Fund".
        Assert.Equal({"SVF", "FITID20240305001", "EE - Stable Value Fund"}, {row("Ticker"), row("FITID"), row("Memo")})
        ' The row with Unit Count "ten" is reported in the log by its would-be FITID.
        Assert.Contains("FITID20240319001", OnUI(Function() Program.TextBox1.Text))
    End Sub

    ''' <summary>A known fund's name, and an unknown fund's with a double space, both become tickers.</summary>
    <Fact>
    Public Sub KnownAndUnknownFundsAllGetTheirTickers()
        StartServers()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("SVF", "Stable Value Fund", "iCreateOFX0001", 11D, #1/1/2024#))
        Dim bt = LoadScript("Albevio")
        Answering(Answer({TempFile("albevio.csv", Header,
                                   "Contribution,3/5/24,EE,Stable Value Fund,10.5,12.00,126.00",
                                   "Contribution,3/5/24,EE,Balanced Growth Fund C,10,12.00,120.00",
                                   "Contribution,3/5/24,EE,Fixed  Income Fund,4,10.00,40.00")}), Sub() Import(bt, Nothing))
        ' The new funds' tickers are the initials of their names. The double space in "Fixed
        ' Income Fund" still gives FIF, not an extra letter.
        Assert.Equal({"SVF", "BGFC", "FIF"}, Column(Of String)("Ticker"))
        ' The two new funds are added after the known SVF, in file order.
        Assert.Equal({"SVF", "BGFC", "FIF"}, Column(Of String)("Ticker", SerializedTables.StockTable))
    End Sub

    ''' <summary>The Transaction Type is the row's source code (OAction), which the script's Action Map learns.</summary>
    <Fact>
    Public Sub TheTransactionTypesReachTheActionMap()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("SVF", "Stable Value Fund", "iCreateOFX0001", 11D, #1/1/2024#))
        Dim bt = LoadScript("Albevio")
        Answering(Answer({DataFile("036", "albevio.csv")}), Sub() Import(bt, Nothing))
        ' OAction keeps the Transaction Type as the file wrote it.
        Assert.Equal({"Contribution", "Fee"}, Column(Of String)("OAction"))
        ' Each Transaction Type seen also becomes a row in the script's map table.
        Assert.Equal({"Contribution", "Fee"}, Column(Of String)("OAction", OnUI(Function() Program.MapsTables("Albevio"))))
    End Sub
End Class
