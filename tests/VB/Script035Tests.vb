''' <summary>
''' 035 TDTrustCanada: a transactions file in the currency chosen in its CurrencyDialog, and a holdings
''' file into the securities table.
''' </summary>
Public Class Script035Tests
    <Fact>
    Public Sub ImportsTransactionsInTheChosenCurrency()
        Clear()
        Dim bt = LoadScript("TDTrustCanada")
        ' Only the currency is answered: the CurrencyDialog gets USD, and there are no files to
        ' pick.
        Answering(Answer({}, "USD"), Sub() Import(bt, TempFile("td.csv",
                           "Trade Date,Settle Date,Description,Action,Quantity,Price,Commission,Net Amount",
                           "5 Mar 2024,7 Mar 2024,ROYAL BANK OF CANADA,Buy,10,130.50,9.99,-1314.99",
                           "6 Mar 2024,8 Mar 2024,ROYAL BANK OF CANADA,Sell,-4,135.00,9.99,530.01")))
        Assert.Equal({"Buy", "Sell"}, Column(Of String)("Action"))
        Assert.Equal({"FITID20240305001", "FITID20240306001"}, Column(Of String)("FITID"))
        ' The ticker is expected to be the initials of the description's words: ROYAL BANK OF
        ' CANADA becomes RBOC.
        Assert.Equal({"RBOC", "RBOC"}, Column(Of String)("Ticker"))
        ' The file's −1314.99 is expected as 1314.99, so Total carries no sign.
        Assert.Equal({1314.99D, 530.01D}, Column(Of Decimal)("Total"))
        Assert.Equal({"USD", "USD"}, Column(Of String)("Currency"))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        ' With no CUSIP in the file, the new stock gets the numbered iCreateOFX id.
        Assert.Equal({"RBOC", "ROYAL BANK OF CANADA", "iCreateOFX0001"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
    End Sub

    <Fact>
    Public Sub HoldingsAddSecuritiesAndReportARowWithoutSymbol()
        Clear()
        Dim bt = LoadScript("TDTrustCanada")
        ' A holdings file is recognised by its header. The second row has no Symbol.
        Answering(Answer({}), Sub() Import(bt, TempFile("holdings.csv",
                           "Symbol,Market,Description,Quantity,Average Cost,Price,Book Cost,Market Value",
                           "RY,TSX,ROYAL BANK OF CANADA,10,120.00,135.00,1200.00,1350.00",
                           ",TSX,NO SYMBOL LTD,5,10.00,11.00,50.00,55.00")))
        ' Two boxes are expected: one counting the added security, and one naming the row without
        ' a ticker by its description.
        Assert.Equal({"Add Securties: Adding 1 securities to database.",
                      "Add Securties: Error adding securities to database." & vbCrLf & vbCrLf & "Ticker = Ticker not set, Name = NO SYMBOL LTD" & vbCrLf}, Shown)
        ' Holdings only add securities; they produce no transaction rows.
        Assert.Empty(Rows)
        ' The row without a symbol is not added, so RY is the only entry.
        Assert.Equal({"RY"}, Column(Of String)("Ticker", SerializedTables.StockTable))
    End Sub

    <Fact>
    Public Sub ReadsAnInterestRowWithoutQuantity()
        Clear()
        Dim bt = LoadScript("TDTrustCanada")
        Answering(Answer({}, "CAD"), Sub() Import(bt, DataFile("035", "interest.csv")))
        Assert.Equal({"Buy", "Interest"}, Column(Of String)("Action"))
        ' The interest row has no security, so its DBNull ticker reads as Nothing.
        Assert.Equal({"RBOC", Nothing}, Column(Of String)("Ticker"))
        Assert.Equal({1314.99D, 2.15D}, Column(Of Decimal)("Total"))
    End Sub

    <Fact>
    Public Sub HoldingsKeepAKnownSecuritysPrice()
        Clear()
        ' RY is already known, with price 130 dated 3/1, before the holdings file brings 135.
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("RY", "ROYAL BANK OF CANADA", "780087102", 130D, #3/1/2024#))
        Dim bt = LoadScript("TDTrustCanada")
        Answering(Answer({}), Sub() Import(bt, TempFile("holdings.csv",
                           "Symbol,Market,Description,Quantity,Average Cost,Price,Book Cost,Market Value",
                           "RY,TSX,ROYAL BANK OF CANADA,10,120.00,135.00,1200.00,1350.00")))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        ' The known security keeps its CUSIP, price and price date; the file's 135 is not applied.
        Assert.Equal({"780087102", 130D, #3/1/2024#}, {stock("CUSIP"), stock("Price"), stock("PriceDate")})
    End Sub

    <Fact>
    Public Sub ARowThatFailsIsReported()
        Clear()
        ' The log box is emptied first, so the Contains check below sees only this import's
        ' output.
        OnUI(Sub() Program.TextBox1.Clear())
        Dim bt = LoadScript("TDTrustCanada")
        Answering(Answer({}, "CAD"), Sub() Import(bt, TempFile("td.csv",
                           "Trade Date,Settle Date,Description,Action,Quantity,Price,Commission,Net Amount",
                           "5 Mar 2024,7 Mar 2024,ROYAL BANK OF CANADA,Buy,10,130.50,9.99,-1314.99",
                           "6 Mar 2024,8 Mar 2024,ROYAL BANK OF CANADA,Sell,four,135.00,9.99,530.01")))
        ' The good row stays in, so one bad row does not drop the whole file.
        Assert.Equal({"FITID20240305001"}, Column(Of String)("FITID"))
        ' The failing row is named in the log by the FITID it would have had.
        Assert.Contains("FITID20240306001", OnUI(Function() Program.TextBox1.Text))
    End Sub

    <Fact>
    Public Sub ReadsTransactionsOnAFrenchCanadianMachine()
        Clear()
        Dim bt = LoadScript("TDTrustCanada")
        ' fr-CA writes decimals with a comma; the file's dotted amounts must still read.
        InCulture("fr-CA", Sub() Answering(Answer({}, "CAD"), Sub() Import(bt, DataFile("035", "interest.csv"))))
        Assert.Equal({"FITID20240305001", "FITID20240329001"}, Column(Of String)("FITID"))
        ' The interest row has no price, so it reads as 0 rather than failing.
        Assert.Equal({130.5D, 0D}, Column(Of Decimal)("Price"))
        Assert.Equal({1314.99D, 2.15D}, Column(Of Decimal)("Total"))
    End Sub
End Class
