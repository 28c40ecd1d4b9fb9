''' <summary>
''' Script 031 Robinhood: the activity layout, the app layout's sells and same-day rows, the account
''' layout's look-ups at the servers' stand-in, and rows that do not parse.
''' </summary>
Public Class Script031Tests
    <Fact>
    Public Sub ImportsTheActivityLayout()
        Clear()
        Dim csv = TempFile("robinhood.csv",
                           """Activity Date"",""Process Date"",""Settle Date"",""Instrument"",""Description"",""Trans Code"",""Quantity"",""Price"",""Amount""",
                           """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Buy"",""10"",""$170.00"",""($1,700.00)""",
                           """3/6/2024"",""3/6/2024"",""3/8/2024"",""AAPL"",""Apple", "CUSIP: 037833100"",""Sell"",""4"",""$175.00"",""$700.00""")
        Import(LoadScript("Robinhood"), csv)
        Dim rows = SerializedTables.PayLoad.Rows.Cast(Of DataRow).ToList
        Assert.Equal({"Buy", "Sell"}, rows.Select(Function(r) CStr(r("Action"))))
        Assert.Equal({"FITID20240305001", "FITID20240306001"}, rows.Select(Function(r) CStr(r("FITID"))))
        Assert.Equal({1700D, 700D}, rows.Select(Function(r) CDec(r("Total"))))
        Assert.All(rows, Sub(r) Assert.Equal("AAPL", r("Ticker")))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"AAPL", "Apple", "037833100"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
    End Sub

    <Fact>
    Public Sub AppLayoutSellNetsItsFeesAndSameDayRowsKeepTheirOwnIds()
        Clear()
        Dim csv = TempFile("robinhood.csv",
                           "date,time,symbol,price,quantity,fees,action,details",
                           "3/5/2024,10:30:00 AM,AAPL,10.50,3,0.05,sell,Market sell",
                           "3/5/2024,11:30:00 AM,AAPL,10.00,3,0.05,buy,Market buy")
        Import(LoadScript("Robinhood"), csv)
        Dim rows = SerializedTables.PayLoad.Rows.Cast(Of DataRow).ToList
        Assert.Equal({"FITID20240305001", "FITID20240305002"}, rows.Select(Function(r) CStr(r("FITID"))))
        Assert.Equal({31.45D, 30.05D}, rows.Select(Function(r) CDec(r("Total"))))
    End Sub

    <Fact>
    Public Sub RowsThatDoNotParseAreReported()
        Clear()
        Dim csv = TempFile("robinhood.csv",
                           """Activity Date"",""Process Date"",""Settle Date"",""Instrument"",""Description"",""Trans Code"",""Quantity"",""Price"",""Amount""",
                           """3/5/2024"",""3/5/2024"",""3/7/2024"",""AAPL"",""Apple"",""Buy"",""ten"",""$170.00"",""($1,700.00)""")
        Dim boxes = Captions(Sub() Import(LoadScript("Robinhood"), csv))
        Assert.Equal({"Error loading"}, boxes)
        Assert.Empty(SerializedTables.PayLoad.Rows)
    End Sub
End Class
