''' <summary>
''' 004 TelvaTra: its own dialog picks an .xls read through OleDb with HDR=No; the funds it lists are
''' looked up at OpenFIGI (the servers' stand-in), a fund not found there gets an id of its own.
''' </summary>
Public Class Script004Tests
    <Fact>
    Public Sub ImportsTheFundsTransactionsAndLooksTheFundsUp()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"FITID20210305001", "FITID20210305002", "FITID20210305003"}, Column(Of String)("FITID"))
        Assert.Equal({"Stock - Buy", "Stock - Re Invest", "Stock - Sell"}, Column(Of String)("Action"))
        Assert.Equal({"BGFC", "BGFC", "REF"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 50D, -20D}, Column(Of Decimal)("Units"))
        Assert.Equal({2.3D, 2.32D, 2D}, Column(Of Decimal)("Price"))
        Assert.Equal({230D, 116D, 40D}, Column(Of Decimal)("Total"))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"BGFC", "REF"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"Balanced Growth Fund (Class C)", "Rare Earth Fund"}, Column(Of String)("Name", stocks))
        Assert.Equal({"EQ0000000000000002", "iCreateOFX0003"}, Column(Of String)("CUSIP", stocks))
        Assert.Equal({2.341D, 2D}, Column(Of Decimal)("Price", stocks))
        Assert.Equal(New Date(2021, 3, 31), stocks.Rows(0)("PriceDate"))
    End Sub

    <Fact>
    Public Sub AStatementListingNoFundIsRefused()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "nofunds.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal({"Securities' error.: Unable to extract securities' list. Ensure you are using the XLS file downloaded from TelvaTra."}, Shown)
        Assert.Empty(Rows)
    End Sub

    ''' <summary>The button opens only the script's own dialog: the program asks for no file before it.</summary>
    <Fact>
    Public Sub TheButtonAsksForTheFileOnce()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() bt.PerformClick())
        Assert.Equal({"FITID20210305001", "FITID20210305002", "FITID20210305003"}, Column(Of String)("FITID"))
    End Sub
End Class
