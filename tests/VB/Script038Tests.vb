''' <summary>
''' 038 Vanguard: a holdings-and-transactions file whose new fund's ticker is typed in its Ticker
''' dialog, a withdrawal of shares, a later price of a new security, and a file without transactions.
''' </summary>
Public Class Script038Tests
    <Fact>
    Public Sub ImportsTransactionsWithTheTickerTypedForANewFund()
        Clear()
        Dim bt = LoadScript("Vanguard")
        ' The Ticker dialog is neither a file, currency nor message form, so it falls to other.
        ' VFIFX is typed into its first grid row before OK.
        Answering(Answer({}, other:=Sub(f)
                                        f.Controls.OfType(Of DataGridView).Single.Rows(0).Cells("Ticker").Value = "VFIFX"
                                        Click(f, "OK")
                                    End Sub),
                  Sub() Import(bt, TempFile("vanguard.csv",
                           "Fund Account Number,Fund Name,Price,Shares,Total Value",
                           "0123456,Target Retirement 2050 Fund,$52.00,10.5,$546.00",
                           "Account Number,Trade Date,Process Date,Transaction Type,Transaction Description,Investment Name,Share Price,Shares,Gross Amount,Net Amount",
                           "0123456,3/04/2024,3/04/2024,Contribution,Contribution,Target Retirement 2050 Fund,$50.00,10,$500.00,$500.00",
                           "0123456,3/25/2024,3/25/2024,Dividend,Dividend,Target Retirement 2050 Fund,$52.00,0.5,$26.00,$26.00")))
        ' Contribution is expected as "Cash Deposit" and Dividend as "Mutual Fund - DIV Income".
        Assert.Equal({"Cash Deposit", "Mutual Fund - DIV Income"}, Column(Of String)("Action"))
        ' "3/04/2024", with its zero-padded day, gives 20240304.
        Assert.Equal({"FITID20240304001", "FITID20240325001"}, Column(Of String)("FITID"))
        Assert.Equal({"VFIFX", "VFIFX"}, Column(Of String)("Ticker"))
        Assert.Equal({500D, 26D}, Column(Of Decimal)("Total"))
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"VFIFX", "Target Retirement 2050 Fund", "iCreateOFX0001"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
        ' The stock's price is the holdings section's 52.00, not the 50.00 of the contribution.
        Assert.Equal(52D, CDec(stock("Price")))
    End Sub

    <Fact>
    Public Sub AWithdrawalOfSharesIsImported()
        Clear()
        Dim bt = LoadScript("Vanguard")
        ' OK is clicked without typing a ticker, so the fund keeps whatever ticker the dialog
        ' proposes.
        Answering(Answer({}, other:=Sub(f) Click(f, "OK")),
                  Sub() Import(bt, TempFile("vanguard.csv",
                           "Fund Account Number,Fund Name,Price,Shares,Total Value",
                           "0123456,Target Retirement 2050 Fund,$52.00,10.5,$546.00",
                           "Account Number,Trade Date,Process Date,Transaction Type,Transaction Description,Investment Name,Share Price,Shares,Gross Amount,Net Amount",
                           "0123456,3/04/2024,3/04/2024,Contribution,Contribution,Target Retirement 2050 Fund,$50.00,12,$600.00,$600.00",
                           "0123456,3/25/2024,3/25/2024,Withdrawal,Withdrawal,Target Retirement 2050 Fund,$52.00,-1.5,-$78.00,-$78.00")))
        ' A withdrawal keeps its negative shares and amount: −1.5 units and −78.
        Assert.Equal({12D, -1.5D}, Column(Of Decimal)("Units"))
        Assert.Equal({600D, -78D}, Column(Of Decimal)("Total"))
        ' An empty log shows the withdrawal went through without any reported error.
        Assert.Equal("", OnUI(Function() Program.TextBox1.Text))
    End Sub

    <Fact>
    Public Sub ANewSecurityKeepsItsLaterPrice()
        Clear()
        ' This layout carries its own Ticker column, so no Ticker dialog opens and no Answering is
        ' needed.
        Import(LoadScript("Vanguard"), TempFile("vanguard.csv", "Date,Transaction,InvestmentName,Ticker,Amount,Price,Shares,Memo",
                           "3/04/2024,Buy,Target Retirement 2050,VFIFX,$500.00,50.00,10,Contribution",
                           "3/25/2024,Buy,Target Retirement 2050,VFIFX,$520.00,52.00,10,Contribution"))
        Assert.Equal(2, Rows.Count)
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        ' The new security takes the later row's price, 52 on 3/25, not the first row's 50.
        Assert.Equal(52D, CDec(stock("Price")))
        Assert.Equal(#3/25/2024#, CDate(stock("PriceDate")))
    End Sub

    <Fact>
    Public Sub AFileWithoutTransactionsIsReported()
        Clear()
        Dim bt = LoadScript("Vanguard")
        ' A year-first date such as "2024-03-04" is expected to yield no transaction, so the file
        ' counts as empty.
        Answering(Answer({}), Sub() Import(bt, TempFile("vanguard.csv", "Date,Transaction,InvestmentName,Ticker,Amount,Price,Shares,Memo",
                           "2024-03-04,Buy,Target Retirement 2050,VFIFX,$500.00,50.00,10,Contribution")))
        Assert.StartsWith("File empty error.: No transactions found.", Assert.Single(Shown))
        Assert.Empty(Rows)
    End Sub
End Class
