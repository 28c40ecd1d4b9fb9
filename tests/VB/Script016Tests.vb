''' <summary>016 LandaVik: its own dialog picks an .xls read through OleDb with HDR=No (the header is row 0).</summary>
Public Class Script016Tests
    <Fact>
    Public Sub ImportsTradesAndAccruedIncome()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "landavik.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal(New String() {}, Shown)
        Assert.Equal({"FITID20230301001", "FITID20230301002", "FITID20230301003"}, Column(Of String)("FITID"))
        Assert.Equal({"Buy", "Sell", "Accrued Income"}, Column(Of String)("Action"))
        Assert.Equal({"Buy", "Sell", "Sell_AccruedIncome"}, Column(Of String)("OAction"))
        Assert.Equal({"EXF", "GLT", "GLT"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 50D, 12.5D}, Column(Of Decimal)("Units"))
        Assert.Equal({12.5D, 101D, 1D}, Column(Of Decimal)("Price"))
        Assert.Equal({-1255D, 5050D, 12.5D}, Column(Of Decimal)("Total"))
        Assert.Equal(5D, CDec(Rows(0)("Fees")))
        Assert.Equal(New Date(2023, 3, 1), Rows(0)("tDate"))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"EXF", "GLT"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"Example Fund (EXF)", "Gilt 2030 (GLT)"}, Column(Of String)("Name", stocks))
        Assert.Equal({"EXF", "GLT"}, Column(Of String)("CUSIP", stocks))
        Assert.Equal({12.5D, 101D}, Column(Of Decimal)("Price", stocks))
    End Sub

    <Fact>
    Public Sub ASheetWithoutTheHeaderRowIsRefused()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "noheader.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal({"LandaVik Excel Error: The Selected file does not contain the required columns for processing."}, Shown)
        Assert.Empty(Rows)
    End Sub
End Class
