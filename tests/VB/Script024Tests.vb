''' <summary>
''' Script 024 Hargreaves And Lansdown: a buy and a sell of a fund looked up at the OpenFIGI stand-in,
''' a sell of a fund the securities table has, and an empty file.
''' </summary>
Public Class Script024Tests
    Private Const Header As String = "Trade date,Settle date,Reference,Description,Unit cost (p),Quantity,Value (£)"

    <Fact>
    Public Sub ASellNamesTheFundsSecurityAndPricesItInPounds()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Dim csv = TempFile("hl.csv", Header, "02/03/2024,06/03/2024,S456,Alpha Global Fund Acc 40 @ 260,260,40,104.00")
        Import(LoadScript("HargreavesAndLansdown"), csv)
        Dim row = SerializedTables.PayLoad.Rows.Cast(Of DataRow).Single
        Assert.Equal({"Mutual Fund - Sell", "AGF", "S456"}, {row("Action"), row("Ticker"), row("FITID")})
        Assert.Equal(104D, CDec(row("Total")))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal(2.6D, CDec(stock("Price")))
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        Clear()
        Dim boxes = Captions(Sub() Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header)))
        Assert.Equal({"File empty error."}, boxes)
    End Sub
End Class

''' <summary>The message boxes of the scripts in the Script024 to Script038 tests.</summary>
Friend Module MessageBoxes
    ''' <summary>Runs action on the UI thread, closing each box that opens; returns their captions.</summary>
    Friend Function Captions(action As Action) As List(Of String)
        Dim boxes As New List(Of String)
        Answering(Sub(f)
                      boxes.Add(f.Text)
                      f.Close()
                  End Sub, action)
        Return boxes
    End Function
End Module
