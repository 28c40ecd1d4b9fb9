''' <summary>Veldania (CSV, its own file dialog; funds matched by name to the securities).</summary>
Public Class Script006Tests
    Inherits ScriptRows

    ''' <summary>The fund's symbol, as a user puts it in through Security Details.</summary>
    Private Shared Sub AddGrowthFund()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("GRO", "Growth Fund", "CUSIPGRO"))
    End Sub

    <Fact>
    Public Sub ImportsTheFileChosenInItsOwnDialog()
        AddGrowthFund()
        Dim titles = ImportAnswering(LoadScript("Veldania"), Nothing, DataFile("006", "veldania.csv"))
        Assert.Equal({"Select Veldania CSV File"}, titles)
        Assert.Equal({"FITID20240102001|Mutual Fund - Transfer|GRO|100|10|1000",
                      "FITID20240105001|Mutual Fund - Buy|GRO|25|10|250",
                      "FITID20240110001|Mutual Fund - Sell|GRO|2|10|20",
                      "FITID20240110002|Mutual Fund - Expense|GRO|20|1|20"}, Grid())
        ' The Ending Balance prices the fund.
        Assert.Equal({"GRO|Growth Fund|CUSIPGRO|10.5"}, Securities())
    End Sub

    <Fact>
    Public Sub AFundWithoutASymbolStopsTheImport()
        AddGrowthFund()
        Dim titles = ImportAnswering(LoadScript("Veldania"), Nothing, DataFile("006", "unknown_fund.csv"))
        Assert.Equal({"Select Veldania CSV File", "Securities lacking symbols", "iCreateOFX - Export Stocks' CSV File"}, titles)
        Assert.Empty(Grid())
    End Sub
End Class
