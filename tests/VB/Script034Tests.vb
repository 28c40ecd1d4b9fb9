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
        ' A description the script does not know stays the row's action; once the user maps it, the
        ' next import of it takes that action.
        Dim fee = TempFile("fee.csv", IO.File.ReadLines(DataFile("034", "tdameritrade.csv")).First, "01/20/2024,1004,ADR FEE (AAPL),,AAPL,,,-0.10,,,,")
        Import(bt, fee)
        Assert.Equal("ADR FEE (AAPL)", Rows.Last()("Action"))
        OnUI(Sub()
                 Program.MapsTables("TD Ameritrade").Select("OAction = 'ADR FEE (AAPL)'")(0)(1) = "Stock - Expense"
                 SerializedTables.PayLoad.Clear()
             End Sub)
        Import(bt, fee)
        Assert.Equal("Stock - Expense", Rows.Last()("Action"))
    End Sub

    <Fact>
    Public Sub AZeroTotalRowIsLeftOut()
        Clear()
        Import(LoadScript("TDAmeritrade"), DataFile("034", "zero_total.csv"))
        Assert.Equal({"1005|Cash Deposit|MMDA1|100|1|100"}, Grid())
    End Sub

    ''' <summary>On a machine set to Thai (its own calendar) the file's dates are read as written.</summary>
    <Fact>
    Public Sub TheDatesAreReadAsWrittenInAnotherCulture()
        Clear()
        InCulture("th-TH", Sub() Import(LoadScript("TDAmeritrade"), DataFile("034", "tdameritrade.csv")))
        Assert.Equal({#1/2/2024#, #1/3/2024#, #1/15/2024#}, Rows.Select(Function(r) CDate(r("tDate"))))
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("TDAmeritrade")
    End Sub
End Class
