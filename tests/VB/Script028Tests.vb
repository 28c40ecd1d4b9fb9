Imports System.IO
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' 028 Pershing: its own dialog picks the file; an .xlsx is read from its zip, an .xls through OleDb
''' (HDR=Yes); a new account's currency is asked once and remembered.
''' </summary>
Public Class Script028Tests
    <Fact>
    Public Sub ImportsAnXlsxActivityFile()
        Clear()
        Dim bt = LoadScript("Pershing")
        Answering(Answer({DataFile("028", "pershing.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"FITID20240115001", "FITID20240120001", "FITID20240131001"}, Column(Of String)("FITID"))
        Assert.Equal({"Buy", "Sell_X", "Cash Dividend Received"}, Column(Of String)("Action"))
        Assert.Equal({"AAPL", "VFIAX", "AAPL"}, Column(Of String)("Ticker"))
        Assert.Equal({10D, 2D, 0D}, Column(Of Decimal)("Units"))
        Assert.Equal({185.5D, 450D, 0D}, Column(Of Decimal)("Price"))
        Assert.Equal({1859.95D, 900D, 12.5D}, Column(Of Decimal)("Total"))
        Assert.Equal({New Date(2024, 1, 17), New Date(2024, 1, 22), New Date(2024, 1, 31)}, Column(Of Date)("sDate"))
        Assert.Equal("87654321", OnUI(Function() Program.AccountIDBox.Text))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"AAPL", "VFIAX"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"037833100", "922908710"}, Column(Of String)("CUSIP", stocks))
    End Sub

    ''' <summary>A new account's first import (the currency asked) and the next read numbers alike, en-US.</summary>
    <Fact>
    Public Sub NumbersReadTheSameOnTheFirstAndLaterImportsOfAnAccount()
        File.Delete(Path.Combine(SpecialDirectories.CurrentUserApplicationData, "Pershing", "pershing.json"))
        Dim bt = LoadScript("Pershing")
        For Each asked In {True, False}
            Clear()
            Dim currencyAsked = False
            Dim answers = Answer({DataFile("028", "pershing.xlsx")}, "EUR")
            Answering(Sub(f)
                          currencyAsked = currencyAsked OrElse f.GetType.Name = "CurrencyDialog"
                          answers(f)
                      End Sub, Sub() Import(bt, Nothing))
            Assert.Equal(asked, currencyAsked)
            Assert.Equal({1859.95D, 900D, 12.5D}, Column(Of Decimal)("Total"))
            Assert.Equal(4.95D, CDec(Rows(0)("Fees")))
            Assert.Equal({"EUR", "EUR", "EUR"}, Column(Of String)("Currency"))
        Next
    End Sub

    ''' <summary>Through OleDb an empty settlement date is DBNull: the row takes its trade date.</summary>
    <Fact>
    Public Sub ARowWithoutASettlementDateIsKept()
        Clear()
        Dim bt = LoadScript("Pershing")
        Answering(Answer({DataFile("028", "pershing.xls")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"FITID20240115001", "FITID20240120001", "FITID20240131001"}, Column(Of String)("FITID"))
        Assert.Equal({New Date(2024, 1, 17), New Date(2024, 1, 22), New Date(2024, 1, 31)}, Column(Of Date)("sDate"))
        Assert.Equal({1859.95D, 900D, 12.5D}, Column(Of Decimal)("Total"))
    End Sub

    ''' <summary>Cash rows have a blank Security ID: no security is made for them, and a cash asset transfer is marked -CASH.</summary>
    <Fact>
    Public Sub CashRowsWithoutASecurityID()
        Clear()
        Dim bt = LoadScript("Pershing")
        Answering(Answer({DataFile("028", "cash.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"Buy", "YOUR ASSET TRANSFERRED-CASH", "Cash Interest Received"}, Column(Of String)("Action"))
        Assert.Equal({"AAPL"}, Column(Of String)("Ticker", SerializedTables.StockTable))
    End Sub

    ''' <summary>
    ''' Through OleDb blank cells are DBNull: a first row without a Date (unsettled) is passed over,
    ''' a row without Details comes in without a memo, a security without a Cusip gets its own id,
    ''' and the import tells its caller that rows loaded.
    ''' </summary>
    <Fact>
    Public Sub AnXlsWithBlankCellsLoads()
        Clear()
        Dim bt = LoadScript("Pershing")
        Dim loaded As Boolean
        Answering(Answer({DataFile("028", "blanks.xls")}), Sub() loaded = Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.True(loaded)
        Assert.Equal({"FITID20240115001", "FITID20240320001"}, Column(Of String)("FITID"))
        Assert.Equal({"", "Sold 2 XYZ"}, Column(Of String)("Memo"))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"AAPL", "XYZ"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"037833100", "iCreateOFX0001"}, Column(Of String)("CUSIP", stocks))
    End Sub

    ''' <summary>
    ''' A row with a cell only in column A is passed over; securities without a Cusip (a blank cell,
    ''' or none at the row's end) get their own ids.
    ''' </summary>
    <Fact>
    Public Sub AnXlsxWithBlankCellsLoads()
        Clear()
        Dim bt = LoadScript("Pershing")
        Answering(Answer({DataFile("028", "blanks.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"Buy", "Sell", "Sell"}, Column(Of String)("Action"))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"AAPL", "XYZ", "QQQ"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"037833100", "iCreateOFX0001", "iCreateOFX0002"}, Column(Of String)("CUSIP", stocks))
    End Sub

    ''' <summary>On a machine with other month names (es-US: mar., dic.), the files' en-US dates still read.</summary>
    <Fact>
    Public Sub ReadsItsDatesOnAMachineWithOtherMonthNames()
        Clear()
        Dim bt = LoadScript("Pershing")
        InCulture("es-US", Sub() Answering(Answer({DataFile("028", "blanks.xls")}), Sub() Import(bt, Nothing)))
        Assert.Equal({New Date(2024, 1, 15), New Date(2024, 3, 20)}, Column(Of Date)("tDate"))
        Assert.Equal({New Date(2024, 1, 17), New Date(2024, 3, 22)}, Column(Of Date)("sDate"))
        Clear()
        InCulture("es-US", Sub() Answering(Answer({DataFile("028", "blanks.xlsx")}), Sub() Import(bt, Nothing)))
        Assert.Equal({New Date(2024, 1, 17), New Date(2024, 3, 22), New Date(2024, 12, 4)}, Column(Of Date)("sDate"))
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsReported()
        Clear()
        Dim bt = LoadScript("Pershing")
        Answering(Answer({TempFile("empty.xls")}), Sub() Import(bt, Nothing))
        Assert.Single(Shown)
        Assert.StartsWith("Error loading: ", Shown(0))
        Assert.Empty(Rows)
    End Sub
End Class
