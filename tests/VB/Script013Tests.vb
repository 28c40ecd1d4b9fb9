''' <summary>Custom1 (CSV: Date, Action code, Ticker, Units, Price, Total).</summary>
Public Class Script013Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFile()
        Clear()
        Import(LoadScript("Custom1"), DataFile("013", "custom1.csv"))
        ' The count in each FITID restarts for each date: 001 to 003 on 1/3 and 001 to 002 on 1/4.
        Assert.Equal({"FITID20240103001|Cash Deposit||800|1|800",
                      "FITID20240103002|Mutual Fund - Buy|VFIAX|2|400|800",
                      "FITID20240103003|Mutual Fund - DIV Income|VFIAX|12.34|1|12.34",
                      "FITID20240104001|Mutual Fund - Sell|VFIAX|1|410|410",
                      "FITID20240104002|Cash Withdrawal||410|1|410"}, Grid())
        ' OAction pairs the rows by suffix: BYDa is the 800 deposit and BYDb the 800 buy; SLWa is
        ' the 410 sell and SLWb the 410 withdrawal.
        Assert.Equal({"BYDa", "BYDb", "DV+", "SLWa", "SLWb"}, Column("OAction"))
        ' The security's price is 410, from the later sell.
        Assert.Equal({"VFIAX|VFIAX|iCreateOFX0001|410"}, Securities())
    End Sub

    <Fact>
    Public Sub ACashDividendKeepsTheFundsPrice()
        Clear()
        ' The DV+ row has empty units and price, so it adds a dividend without repricing the fund,
        ' which stays at 400.
        Import(LoadScript("Custom1"), TempFile("c1.csv", "1/3/2024,BUY,VFIAX,2,400.00,800.00", "1/5/2024,DV+,VFIAX,,,12.34"))
        Assert.Equal({"VFIAX|VFIAX|iCreateOFX0001|400"}, Securities())
    End Sub

    <Fact>
    Public Sub ReadsAFileOnAMachineOfAnotherCulture()
        Clear()
        ' Under de-DE, "400.00" would read as 40000 and 1/3/2024 as the 1st of March, so an
        ' identical grid shows that the file is parsed independently of the machine's culture.
        InCulture("de-DE", Sub() Import(LoadScript("Custom1"), DataFile("013", "custom1.csv")))
        Assert.Equal({"FITID20240103001|Cash Deposit||800|1|800",
                      "FITID20240103002|Mutual Fund - Buy|VFIAX|2|400|800",
                      "FITID20240103003|Mutual Fund - DIV Income|VFIAX|12.34|1|12.34",
                      "FITID20240104001|Mutual Fund - Sell|VFIAX|1|410|410",
                      "FITID20240104002|Cash Withdrawal||410|1|410"}, Grid())
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("Custom1")
    End Sub
End Class
