''' <summary>
''' Script 035 TDTrustCanada: a transactions file in the currency chosen in its CurrencyDialog, and a
''' holdings file into the securities table.
''' </summary>
Public Class Script035Tests
    <Fact>
    Public Sub ImportsTransactionsInTheChosenCurrency()
        Clear()
        Dim csv = TempFile("td.csv",
                           "Trade Date,Settle Date,Description,Action,Quantity,Price,Commission,Net Amount",
                           "5 Mar 2024,7 Mar 2024,ROYAL BANK OF CANADA,Buy,10,130.50,9.99,-1314.99",
                           "6 Mar 2024,8 Mar 2024,ROYAL BANK OF CANADA,Sell,-4,135.00,9.99,530.01")
        Dim bt = LoadScript("TDTrustCanada")
        Answering(Sub(f)
                      CType(f.Controls("cbCurrency"), ComboBox).SelectedItem = "USD"
                      Click(f, "OK")
                  End Sub, Sub() Import(bt, csv))
        Dim rows = SerializedTables.PayLoad.Rows.Cast(Of DataRow).ToList
        Assert.Equal({"Buy", "Sell"}, rows.Select(Function(r) CStr(r("Action"))))
        Assert.Equal({"FITID20240305001", "FITID20240306001"}, rows.Select(Function(r) CStr(r("FITID"))))
        Assert.Equal({1314.99D, 530.01D}, rows.Select(Function(r) CDec(r("Total"))))
        Assert.All(rows, Sub(r)
                             Assert.Equal("RBOC", r("Ticker"))
                             Assert.Equal("USD", r("Currency"))
                         End Sub)
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"RBOC", "ROYAL BANK OF CANADA", "iCreateOFX0001"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
    End Sub

    <Fact>
    Public Sub HoldingsAddSecuritiesAndReportARowWithoutSymbol()
        Clear()
        Dim csv = TempFile("holdings.csv",
                           "Symbol,Market,Description,Quantity,Average Cost,Price,Book Cost,Market Value",
                           "RY,TSX,ROYAL BANK OF CANADA,10,120.00,135.00,1200.00,1350.00",
                           ",TSX,NO SYMBOL LTD,5,10.00,11.00,50.00,55.00")
        Dim bt = LoadScript("TDTrustCanada")
        Dim boxes = Captions(Sub() Import(bt, csv))
        Assert.Equal({"Add Securties", "Add Securties"}, boxes)
        Assert.Empty(SerializedTables.PayLoad.Rows)
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"RY", "ROYAL BANK OF CANADA"}, {stock("Ticker"), stock("Name")})
    End Sub
End Class
