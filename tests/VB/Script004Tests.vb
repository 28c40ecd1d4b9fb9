''' <summary>
''' 004 TelvaTra: its own dialog picks an .xls read through OleDb with HDR=No; the funds it lists are
''' looked up at OpenFIGI (the servers' stand-in), a fund not found there gets an id of its own.
''' </summary>
Public Class Script004Tests
    <Fact>
    Public Sub ImportsTheFundsTransactionsAndLooksTheFundsUp()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Dim ok As Boolean
        Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() ok = Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.True(ok)
        Assert.Equal({"FITID20210305001", "FITID20210305002", "FITID20210305003"}, Column(Of String)("FITID"))
        Assert.Equal({"Stock - Buy", "Stock - Re Invest", "Stock - Sell"}, Column(Of String)("Action"))
        Assert.Equal({"BGFC", "BGFC", "REF"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 50D, -20D}, Column(Of Decimal)("Units"))
        Assert.Equal({2.3D, 2.32D, 2D}, Column(Of Decimal)("Price"))
        Assert.Equal({230D, 116D, 40D}, Column(Of Decimal)("Total"))
        Dim stocks = SerializedTables.StockTable
        Assert.Equal({"BGFC", "REF"}, Column(Of String)("Ticker", stocks))
        Assert.Equal({"Balanced Growth Fund (Class C)", "Rare Earth Fund"}, Column(Of String)("Name", stocks))
        Assert.Equal({"EQ0000000000000002", "iCreateOFX0003"}, Column(Of String)("CUSIP", stocks))
        Assert.Equal({2.341D, 2D}, Column(Of Decimal)("Price", stocks))
        Assert.Equal(New Date(2021, 3, 31), stocks.Rows(0)("PriceDate"))
    End Sub

    <Fact>
    Public Sub AStatementListingNoFundIsRefused()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "nofunds.xls")}), Sub() Import(bt, Nothing))
        Assert.Equal({"Securities' error.: Unable to extract securities' list. Ensure you are using the XLS file downloaded from TelvaTra."}, Shown)
        Assert.Empty(Rows)
    End Sub

    ''' <summary>A fund found nowhere keeps the id it was given on the next import of it.</summary>
    <Fact>
    Public Sub AFundsOwnIdStaysOnTheNextImport()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        For i = 1 To 2
            Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() Import(bt, Nothing))
        Next
        Assert.Equal({"EQ0000000000000002", "iCreateOFX0003"}, Column(Of String)("CUSIP", SerializedTables.StockTable))
    End Sub

    ''' <summary>A fund's name that is not ASCII is looked up too (its request's length counts bytes).</summary>
    <Fact>
    Public Sub AFundNamedWithAccentsIsLookedUp()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "accented.xls")}), Sub() Import(bt, Nothing))
        Assert.Empty(Shown)
        Assert.Equal({"FE"}, Column(Of String)("Ticker"))
        Assert.Equal({"Fonds Européen"}, Column(Of String)("Name", SerializedTables.StockTable))
        Assert.Equal({"iCreateOFX0003"}, Column(Of String)("CUSIP", SerializedTables.StockTable))
    End Sub

    ''' <summary>Look-ups that fail leave the funds unknown; their transactions are still read.</summary>
    <Fact>
    Public Sub FailedLookUpsStillGiveTheTransactions()
        Dim servers = StartServers(), search = Environment.GetEnvironmentVariable("OPENFIGI_URL")
        Environment.SetEnvironmentVariable("OPENFIGI_URL", servers & "v2/nowhere")
        Try
            Clear()
            Dim bt = LoadScript("TelvaTra")
            Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() Import(bt, Nothing))
        Finally
            Environment.SetEnvironmentVariable("OPENFIGI_URL", search)
        End Try
        Assert.Empty(Shown)
        Assert.Equal({"FITID20210305001", "FITID20210305002", "FITID20210305003"}, Column(Of String)("FITID"))
        Assert.Empty(SerializedTables.StockTable.Rows)
    End Sub

    ''' <summary>A statement the script cannot read says so; one whose fund it cannot read logs why.</summary>
    <Fact>
    Public Sub FailuresAreShown()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Dim ok = True
        Answering(Answer({DataFile("004", "nomarkers.xls")}), Sub() ok = Import(bt, Nothing))
        Assert.False(ok)
        Assert.StartsWith("TelvaTra Error.: Error reading TelvaTra file.", Assert.Single(Shown))
        OnUI(Sub() Program.TextBox1.Clear())
        Answering(Answer({DataFile("004", "twovalues.xls")}), Sub() Import(bt, Nothing))
        Assert.Contains("Error logging txs", OnUI(Function() Program.TextBox1.Text))
    End Sub

    ''' <summary>The button opens only the script's own dialog: the program asks for no file before it.</summary>
    <Fact>
    Public Sub TheButtonAsksForTheFileOnce()
        StartServers()
        Clear()
        Dim bt = LoadScript("TelvaTra")
        Answering(Answer({DataFile("004", "telvatra.xls")}), Sub() bt.PerformClick())
        Assert.Equal({"FITID20210305001", "FITID20210305002", "FITID20210305003"}, Column(Of String)("FITID"))
    End Sub
End Class
