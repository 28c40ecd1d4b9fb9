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
