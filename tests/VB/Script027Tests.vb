Imports System.IO

''' <summary>
''' 027 Morgan Stanley: its own dialog picks the file; an .xlsx is read from its zip, anything else
''' through OleDb (HDR=Yes, the header row found among the data); the account's currency is asked once.
''' </summary>
Public Class Script027Tests
    <Fact>
    Public Sub ImportsAnXlsxActivityFile()
        Clear()
        Dim bt = LoadScript("MorganStanley")
        Answering(Answer({DataFile("027", "morganstanley.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"FITID20240115001", "FITID20240120001", "FITID20240131001"}, Column(Of String)("FITID"))
        Assert.Equal({"AAPL", "VFIAX", "AAPL"}, Column(Of String)("Ticker"))
        Assert.Equal({10D, -2D, 0D}, Column(Of Decimal)("Units"))
        Assert.Equal({185.5D, 450D, 0D}, Column(Of Decimal)("Price"))
        Assert.Equal({-1855D, 900D, 12.5D}, Column(Of Decimal)("Total"))
        Assert.Equal(New Date(2024, 1, 17), Rows(0)("sDate"))
        Assert.Equal("****987654", OnUI(Function() Program.AccountIDBox.Text))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"AAPL", "VFIAX"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"APPLE INC", "VANGUARD 500 INDEX ADMIRAL"}, Column(Of String)("Name", stocks))
        Assert.Equal({"037833100", "922908710"}, Column(Of String)("CUSIP", stocks))
    End Sub

    ''' <summary>GetAction now sets the row's Action; the source text (with "_X" for a fund) stays the OAction.</summary>
    <Fact>
    Public Sub ActivitiesAreMappedToTheProgramsActions()
        Clear()
        Dim bt = LoadScript("MorganStanley")
        Dim loaded As Boolean
        Answering(Answer({DataFile("027", "morganstanley.xls")}), Sub() loaded = Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.True(loaded)
        ' The OleDb path walks the sheet from the bottom.
        Assert.Equal({"FITID20240131001", "FITID20240120001", "FITID20240115001"}, Column(Of String)("FITID"))
        Assert.Equal({"Stock - DIV Income", "Debt - Sell", "Stock - Buy"}, Column(Of String)("Action"))
        Assert.Equal({"Qualified Dividend", "Sold_X", "Bought"}, Column(Of String)("OAction"))
        Assert.Equal({12.5D, 900D, -1855D}, Column(Of Decimal)("Total"))
        Assert.Equal({"AAPL", "VFIAX"}, Column(Of String)("Ticker", SerializedTables.StockTable).OrderBy(Function(t) t))
    End Sub

    ''' <summary>Cash rows leave Symbol, Quantity and Price blank: they come in, and no security is made for them.</summary>
    <Fact>
    Public Sub CashRowsWithBlankCellsComeIn()
        Clear()
        Dim bt = LoadScript("MorganStanley")
        Answering(Answer({DataFile("027", "cash.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"Bought", "Interest Income", "Funds Received"}, Column(Of String)("OAction"))
        Assert.Equal({-1855D, 1.23D, 500D}, Column(Of Decimal)("Total"))
        Assert.Equal({"AAPL"}, Column(Of String)("Ticker", SerializedTables.StockTable))
    End Sub

    ''' <summary>
    ''' Through the button: a blank Memo cell gives "Activity Symbol -" and the description's last line,
    ''' from an .xlsx as from the same rows' .xls; a Memo is kept.
    ''' </summary>
    <Fact>
    Public Sub ABlankMemoIsBuiltTheSameFromXlsxAsFromXls()
        Clear()
        Dim bt = LoadScript("MorganStanley")
        Dim memos = {"Service Fee  -", "Bought MSFT - - COMMON STOCK", "Q1 DIVIDEND - - COMMON STOCK"}
        Answering(Answer({DataFile("027", "memo.xlsx")}), Sub() bt.PerformClick())
        Assert.Equal(memos, Column(Of String)("Memo"))
        Clear()
        Answering(Answer({DataFile("027", "memo.xls")}), Sub() bt.PerformClick())
        Assert.Equal(memos.Reverse, Column(Of String)("Memo"))
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsReported()
        Clear()
        Dim bt = LoadScript("MorganStanley")
        Answering(Answer({TempFile("empty.xlsx")}), Sub() Import(bt, Nothing))
        Assert.Equal({"Error loading file.: Unable to load Morgan Stanley Excel file."}, Shown)
        Assert.Empty(Rows)
    End Sub
End Class
