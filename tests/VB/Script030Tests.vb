''' <summary>
''' 030 Rabobank Direct: the CSV from the program's file dialog; its trades without units and price
''' are completed from the securities movements sheet (OleDb, HDR=Yes) or, failing that, by the user
''' in the transfers form.
''' </summary>
Public Class Script030Tests
    <Fact>
    Public Sub ImportsTheCsvCompletingTradesFromTheMovementsSheetAndTheTransfersForm()
        Clear()
        Dim bt = LoadScript("RabobankDirect")
        Dim listed As Integer
        ' The movements workbook answers the file dialog, and the other handler takes the
        ' transfers form.
        Answering(Answer({DataFile("030", "movements.xlsx")},
                         other:=Sub(f)
                                    ' transfers: the sale no movement matches, for the user to complete.
                                    Dim grid = f.Controls.OfType(Of DataGridView).Single
                                    ' The grid lists only the trades that neither their text nor
                                    ' the movements sheet completed.
                                    listed = grid.Rows.Count
                                    ' Cell 3 takes the units and cell 4 the price, which become
                                    ' R004's 100 and 3.
                                    grid.Rows(0).Cells(3).Value = 100D
                                    grid.Rows(0).Cells(4).Value = 3D
                                    Click(f, "OK")
                                End Sub),
                  Sub() Import(bt, DataFile("030", "rabobank.csv")))
        ' The notice about trades lacking units and price is the only message shown.
        Assert.StartsWith("Load Securities Account Movement XLS file.: The file contains transactions without price and units' details.", Shown.Single)
        Assert.Equal(1, listed)
        ' Rows are keyed by FITID because the checks do not depend on the order of the rows.
        Dim byId = Rows.ToDictionary(Function(r) CStr(r("FITID")))
        ' R003 comes back as R003001 once it is completed from the movements sheet.
        Assert.Equal({"R001", "R002", "R003001", "R004"}, byId.Keys.OrderBy(Function(x) x))
        Assert.Equal({"Cash Deposit", "Mutual Fund - Buy", "Mutual Fund - Buy", "Mutual Fund - Sell"}, {"R001", "R002", "R003001", "R004"}.Select(Function(k) CStr(byId(k)("Action"))))
        ' Worked: 100 × 2.5 + 5 = 255, 200 × 2.5 + 10 = 510, and 100 × 3 = 300; buys are negative.
        Assert.Equal({1000D, -255D, -510D, 300D}, {"R001", "R002", "R003001", "R004"}.Select(Function(k) CDec(byId(k)("Total"))))
        ' Units and price: R002 from its text, R003 from the movements sheet, R004 from the transfers form.
        Assert.Equal({100D, 200D, 100D}, {"R002", "R003001", "R004"}.Select(Function(k) CDec(byId(k)("Units"))))
        Assert.Equal({2.5D, 2.5D, 3D}, {"R002", "R003001", "R004"}.Select(Function(k) CDec(byId(k)("Price"))))
        Assert.Equal({5D, 10D}, {"R002", "R003001"}.Select(Function(k) CDec(byId(k)("Fees"))))
        Assert.Equal({"ABF", "ABF", "GIF"}, {"R002", "R003001", "R004"}.Select(Function(k) CStr(byId(k)("Ticker"))))
        ' Every row shares the single currency NZD.
        Assert.Equal({"NZD"}, Column(Of String)("Currency").Distinct)
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"ABF", "GIF"}, Column(Of String)("Ticker", stocks).OrderBy(Function(x) x))
        Assert.Equal({"Alpha Beta Fund", "Gamma Income Fund"}, Column(Of String)("Name", stocks).OrderBy(Function(x) x))
    End Sub

    ''' <summary>A trade completed in the transfers form that is older than the fund's price from the file leaves that price.</summary>
    <Fact>
    Public Sub AnOlderTradeCompletedByTheUserKeepsTheNewerPrice()
        Clear()
        Dim bt = LoadScript("RabobankDirect")
        ' No movements file is given and the message is cancelled, so every trade reaches the
        ' transfers form; ABF is given price 2 and every other trade 3.
        Answering(Answer({}, messageButton:="Cancel",
                         other:=Sub(f)
                                    For Each row As DataGridViewRow In f.Controls.OfType(Of DataGridView).Single.Rows
                                        row.Cells(3).Value = 100D
                                        row.Cells(4).Value = If(CStr(row.Cells(1).Value) = "ABF", 2D, 3D)
                                    Next
                                    Click(f, "OK")
                                End Sub),
                  Sub() Import(bt, DataFile("030", "manual.csv")))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"ABF", "GIF"}, Column(Of String)("Ticker", stocks).OrderBy(Function(x) x))
        Dim abf = stocks.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Ticker")) = "ABF")
        ' The older trade's price of 2 does not replace the file's newer 2.5, and its PriceDate is
        ' kept with it.
        Assert.Equal(2.5D, CDec(abf("Price")))
        Assert.Equal(New Date(2024, 3, 7), CDate(abf("PriceDate")))
    End Sub

    <Fact>
    Public Sub AnUnreadableMovementsFileLeavesTheTradesToTheUser()
        Clear()
        Dim bt = LoadScript("RabobankDirect")
        Dim listed As Integer
        ' The CSV is offered as the movements file, so the sheet cannot be read and both trades go
        ' to the user, who cancels.
        Answering(Answer({DataFile("030", "rabobank.csv")},
                         other:=Sub(f)
                                    listed = f.Controls.OfType(Of DataGridView).Single.Rows.Count
                                    Click(f, "Cancel")
                                End Sub),
                  Sub() Import(bt, DataFile("030", "rabobank.csv")))
        Assert.Equal(2, Shown.Count)
        ' The second message is the read error, following the notice about incomplete trades.
        Assert.StartsWith("Error loading Security Movements file: Unable to read file", Shown(1))
        Assert.Equal(2, listed)
        ' Even after Cancel, both transactions stay in the payload.
        Assert.Equal({"R001", "R002"}, Column(Of String)("FITID").OrderBy(Function(x) x))
    End Sub
End Class
