''' <summary>TD Ameritrade (CSV).</summary>
Public Class Script034Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFile()
        Clear()
        Import(LoadScript("TDAmeritrade"), DataFile("034", "tdameritrade.csv"))
        Assert.Equal({"1001|Cash Deposit||0|0|5000", "1002|Stock - Buy|AAPL|10|185|-1850", "1003|Stock - DIV Income|AAPL|0|0|2.4"}, Grid())
        Assert.Equal({"AAPL|AAPL|iCreateOFX0001|185"}, Securities())
    End Sub

    <Fact>
    Public Sub TheActionMapMatchesTheFilesDescription()
        Clear()
        Dim bt = LoadScript("TDAmeritrade")
        Import(bt, DataFile("034", "tdameritrade.csv"))
        Assert.Equal({"CLIENT REQUESTED ELECTRONIC FUNDING RECEIPT (FUNDS NOW)", "Bought 10 AAPL @ 185.00", "QUALIFIED DIVIDEND (AAPL)"}, Column("OAction"))
        Dim map = OnUI(Function() Program.MapsTables("TD Ameritrade"))
        ' The user maps a description; the next import of it takes that action.
        OnUI(Sub()
                 map.Select("OAction = 'QUALIFIED DIVIDEND (AAPL)'")(0)(1) = "Stock - Re Invest"
                 SerializedTables.PayLoad.Clear()
             End Sub)
        Import(bt, DataFile("034", "tdameritrade.csv"))
        Assert.Equal("Stock - Re Invest", SerializedTables.PayLoad.Rows(2)("Action"))
    End Sub

    <Fact>
    Public Sub AZeroTotalRowIsLeftOut()
        Clear()
        Import(LoadScript("TDAmeritrade"), DataFile("034", "zero_total.csv"))
        Assert.Equal({"1005|Cash Deposit|MMDA1|100|1|100"}, Grid())
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("TDAmeritrade")
    End Sub
End Class
