''' <summary>BMO Investorline (CSV).</summary>
Public Class Script007Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFile()
        Clear()
        ' The cash row carries 0 units and a price of 0, with the file's amount of 1.5 as its
        ' Total.
        Assert.True(Import(LoadScript("BMOInvestorline"), DataFile("007", "bmo.csv")))
        Assert.Equal({"FITID20240103001|Mutual Fund - Buy|ACM100|10|12.5|125", "FITID20240131001|Cash Deposit||0|0|1.5"}, Grid())
        ' A new fund is given the generated id iCreateOFX0001 and the price from its buy, 12.5.
        Assert.Equal({"ACM100|ACME FUND|iCreateOFX0001|12.5"}, Securities())
    End Sub

    <Fact>
    Public Sub AnExchangeLegWithoutTickerTakesTheOtherLegsOfItsDate()
        Clear()
        Import(LoadScript("BMOInvestorline"), DataFile("007", "exchange.csv"))
        ' Both exchange legs lack a ticker in the file and take ACM100 from the other rows of
        ' their date, while the plain buy keeps OTH200.
        Assert.Equal({"Mutual Fund - Buy", "Mutual Fund - Exchange (Sell)", "Mutual Fund - Exchange (Buy)"}, Column("Action"))
        Assert.Equal({"OTH200", "ACM100", "ACM100"}, Column("Ticker"))
    End Sub

    <Fact>
    Public Sub ATickerKeepsItsLaterPrice()
        Clear()
        Import(LoadScript("BMOInvestorline"), TempFile("bmo.csv", "Transaction Date,Settlement Date,Activity,Description,Symbol,Quantity,Price,Commission,Amount,Currency",
                           "2024-01-03,2024-01-05,Buy,ACME FUND,ACM100,10,12.50,0,-125.00,CAD",
                           "2024-02-05,2024-02-07,Buy,ACME FUND,ACM100,10,13.00,0,-130.00,CAD",
                           "2024-02-10,2024-02-12,Transfer in,ACME FUND,ACM100,5,,0,,CAD",
                           "2024-02-15,2024-02-15,Dividend,ACME FUND CASH DIV,ACM100,25,,,5.00,CAD"))
        ' All four rows load, including the transfer and the dividend, which have no price.
        Assert.Equal(4, Rows.Count)
        ' The price is 13 from the 2024-02-05 buy; the later transfer and dividend have no price
        ' and do not overwrite it.
        Assert.Equal({"ACM100|ACME FUND|iCreateOFX0001|13"}, Securities())
        Assert.Equal(#2/5/2024#, CDate(SerializedTables.StockTable.Rows(0)("PriceDate")))
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("BMOInvestorline")
    End Sub
End Class
