''' <summary>016 LandaVik: its own dialog picks an .xls read through OleDb with HDR=No (the header is row 0).</summary>
Public Class Script016Tests
    <Fact>
    Public Sub ImportsTradesAndAccruedIncome()
        Clear()
        Dim bt = LoadScript("LandaVik")
        ' The path argument is Nothing, so the workbook reaches the script only through the
        ' answered dialog; the assertions that follow read what the import left in Shown and in
        ' the payload rows.
        Answering(Answer({DataFile("016", "landavik.xls")}), Sub() Import(bt, Nothing))
        ' An empty Shown means the import produced no message text at all.
        Assert.Equal(New String() {}, Shown)
        Assert.Equal({"FITID20230301001", "FITID20230301002", "FITID20230301003"}, Column(Of String)("FITID"))
        Assert.Equal({"Buy", "Sell", "Accrued Income"}, Column(Of String)("Action"))
        ' Action holds the mapped name while OAction keeps the source wording, so the
        ' accrued-income row, which shares the sell's ticker GLT, is told apart only as
        ' "Sell_AccruedIncome".
        Assert.Equal({"Buy", "Sell", "Sell_AccruedIncome"}, Column(Of String)("OAction"))
        Assert.Equal({"EXF", "GLT", "GLT"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 50D, 12.5D}, Column(Of Decimal)("Units"))
        Assert.Equal({12.5D, 101D, 1D}, Column(Of Decimal)("Price"))
        ' Worked: the buy is 100 × 12.5 = 1250 plus the fee of 5 read at row 0, giving -1255 as
        ' cash out; the sell is 50 × 101 = 5050; the accrued row carries 12.5 units at price 1, so
        ' 12.5.
        Assert.Equal({-1255D, 5050D, 12.5D}, Column(Of Decimal)("Total"))
        Assert.Equal(5D, CDec(Rows(0)("Fees")))
        Assert.Equal(New Date(2023, 3, 1), Rows(0)("tDate"))
        Dim stocks = SerializedTables.StockTable
        ' GLT appears in two payload rows but only once here, so the stock table holds one row per
        ' ticker.
        Assert.Equal({"EXF", "GLT"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"Example Fund (EXF)", "Gilt 2030 (GLT)"}, Column(Of String)("Name", stocks))
        Assert.Equal({"EXF", "GLT"}, Column(Of String)("CUSIP", stocks))
        ' Each security's price is the dealing price of its trade row (12.5 and 101), not the
        ' accrued row's price of 1.
        Assert.Equal({12.5D, 101D}, Column(Of Decimal)("Price", stocks))
    End Sub

    <Fact>
    Public Sub ASheetWithoutTheHeaderRowIsRefused()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "noheader.xls")}), Sub() Import(bt, Nothing))
        ' The missing header row yields the same column error as the narrow workbook in the next
        ' test, and Rows stays empty, so nothing is half-loaded.
        Assert.Equal({"LandaVik Excel Error: The Selected file does not contain the required columns for processing."}, Shown)
        Assert.Empty(Rows)
    End Sub

    <Fact>
    Public Sub AWorkbookWhoseSheetsAreAllNarrowIsRefused()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "narrow.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal({"LandaVik Excel Error: The Selected file does not contain the required columns for processing."}, Shown)
        Assert.Empty(Rows)
    End Sub

    <Fact>
    Public Sub ATradeWithoutADealingPriceIsKept()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "noprice.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal(New String() {}, Shown)
        Assert.Equal({"Buy"}, Column(Of String)("Action"))
        Assert.Equal({100D}, Column(Of Decimal)("Units"))
        ' With no dealing price the row is still kept with price 0; its total of -1250 cannot be
        ' 100 × 0, so it comes from the sheet's own amount.
        Assert.Equal({0D}, Column(Of Decimal)("Price"))
        Assert.Equal({-1250D}, Column(Of Decimal)("Total"))
    End Sub

    <Fact>
    Public Sub AccruedIncomeTextWithThePoundSignGetsItsRow()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "accrued.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal(New String() {}, Shown)
        Assert.Equal({"Sell", "Accrued Income"}, Column(Of String)("Action"))
        Assert.Equal({50D, 12.5D}, Column(Of Decimal)("Units"))
        Assert.Equal({5050D, 12.5D}, Column(Of Decimal)("Total"))
    End Sub

    <Fact>
    Public Sub ARowThatFailsIsShownBesideTheRowsRead()
        Clear()
        Dim bt = LoadScript("LandaVik")
        Answering(Answer({DataFile("016", "partial.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal({"EXF"}, Column(Of String)("Ticker"))
        ' Assert.Single requires exactly one message; only its first line, split on CRLF, is
        ' compared, since the logged row errors follow that line.
        Assert.Equal("Error(s) loading Lightspeed CSV file: The following errors were logged (max 5 items):", Assert.Single(Shown).Split({vbCrLf}, StringSplitOptions.None).First)
    End Sub

    <Fact>
    Public Sub ReadsNumbersAndTextOnAMachineOfAnotherCulture()
        Clear()
        Dim bt = LoadScript("LandaVik")
        ' As on such a machine, whose tables are made in its culture.
        Dim tables = {SerializedTables.PayLoad, SerializedTables.StockTable}
        ' The tables' current locales are saved first so the Finally block can put them back even
        ' when the import throws, keeping later tests on their own cultures.
        Dim locales = tables.Select(Function(t) t.Locale).ToList
        InCulture("de-DE", Sub()
                               ' On the UI thread each table takes the de-DE culture, as tables
                               ' created on such a machine would, so values parsed through their
                               ' locale use a decimal comma.
                               OnUI(Sub() Array.ForEach(tables, Sub(t) t.Locale = Globalization.CultureInfo.CurrentCulture))
                               Try
                                   Answering(Answer({DataFile("016", "culture.xls")}), Sub() Import(bt, Nothing))
                               Finally
                                   ' The locales go back by index, pairing each table with the
                                   ' value saved for it.
                                   OnUI(Sub()
                                            For i = 0 To tables.Length - 1
                                                tables(i).Locale = locales(i)
                                            Next
                                        End Sub)
                               End Try
                           End Sub)
        Assert.Equal(New String() {}, Shown)
        Assert.Equal({"Sell", "Accrued Income", "Buy"}, Column(Of String)("Action"))
        Assert.Equal({50D, 12.5D, 12.5D}, Column(Of Decimal)("Units"))
        Assert.Equal({101D, 1D, 100D}, Column(Of Decimal)("Price"))
        ' Under de-DE a "2.5" parsed with the current culture would become 25, so the sell's fee
        ' of 2.5 checks that numbers are read independently of the machine's culture.
        Assert.Equal({2.5D, 0D, 5D}, Column(Of Decimal)("Fees"))
        Assert.Equal({5050D, 12.5D, -1255D}, Column(Of Decimal)("Total"))
        ' The stock table also keeps whole prices: 101 for the gilt and 100 for the fund, the
        ' latter taken from the buy that comes last in this file.
        Assert.Equal({101D, 100D}, Column(Of Decimal)("Price", SerializedTables.StockTable))
    End Sub
End Class
