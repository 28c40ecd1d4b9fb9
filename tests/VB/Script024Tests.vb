''' <summary>
''' 024 Hargreaves And Lansdown: a buy and a sell of a fund looked up at the OpenFIGI stand-in, a sell
''' of a fund the securities table has, and an empty file.
''' </summary>
Public Class Script024Tests
    Private Const Header As String = "Trade date,Settle date,Reference,Description,Unit cost (p),Quantity,Value (£)"

    <Fact>
    Public Sub ImportsABuyAndASellOfAFundFoundAtOpenFIGI()
        StartServers()
        Clear()
        Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header,
                           "01/03/2024,05/03/2024,B123,Global Bond Index Fund Acc 40 @ 250,250,40,-100.00",
                           "02/03/2024,06/03/2024,S456,Global Bond Index Fund Acc 40 @ 260,260,40,104.00"))
        Assert.Equal({"Mutual Fund - Buy", "Mutual Fund - Sell"}, Column(Of String)("Action"))
        Assert.Equal({"B123", "S456"}, Column(Of String)("FITID"))
        Assert.Equal({"GBIF", "GBIF"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 104D}, Column(Of Decimal)("Total"))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"GBIF", "Global Bond Index Fund Acc", "iCreateOFX0001"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
        Assert.Equal(2.6D, CDec(stock("Price")))
    End Sub

    ''' <summary>The sell's ticker is the fund without its units, and the price goes in in pounds.</summary>
    <Fact>
    Public Sub ASellNamesTheFundsSecurityAndPricesItInPounds()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header, "02/03/2024,06/03/2024,S456,Alpha Global Fund Acc 40 @ 260,260,40,104.00"))
        Assert.Equal({"AGF"}, Column(Of String)("Ticker"))
        Assert.Equal(2.6D, CDec(SerializedTables.StockTable.Rows(0)("Price")))
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        Clear()
        Dim bt = LoadScript("HargreavesAndLansdown")
        Answering(Answer({}), Sub() Import(bt, TempFile("hl.csv", Header)))
        Assert.Equal({"File empty error.: No transactions found." & vbCrLf & "Make sure you have selected a Hargreaves and Lansdown CSV file."}, Shown)
    End Sub

    ''' <summary>A holdings file made in the afternoon: its positions are dated at its creation.</summary>
    <Fact>
    Public Sub HoldingsAreDatedAtTheFilesAfternoonCreation()
        StartServers()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Dim bt = LoadScript("HargreavesAndLansdown")
        Answering(Answer({}, messageButton:="No"), Sub() Import(bt, DataFile("024", "holdings.csv")))
        Assert.Equal({"AGF", "GBIF"}, Column(Of String)("Ticker"))
        Assert.Equal({1040D, 217.5D}, Column(Of Decimal)("Total"))
        Assert.Equal({#3/15/2024 2:30:00 PM#, #3/15/2024 2:30:00 PM#}, Column(Of Date)("tDate"))
    End Sub
End Class
