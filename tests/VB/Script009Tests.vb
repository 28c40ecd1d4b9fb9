''' <summary>Charles Schwabb (CSV; here the "Transactions" title layout).</summary>
Public Class Script009Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsATransactionsFile()
        Clear()
        Import(LoadScript("CharlesSchwabb"), DataFile("009", "schwab.csv"))
        ' The Total is kept with the file's sign, -1850 for the buy and 249.35 for the option
        ' sale, rather than recomputed from units and price.
        Assert.Equal({"FITID20240105001|Buy|AAPL|10|185|-1850", "FITID20240112001|Sell to Open|AAPL 02/16/2024 200.00 C|1|2.5|249.35"}, Grid())
        Assert.Equal({"", "SELLTOOPEN"}, Column("Option"))
        Assert.Equal({"", "CALL"}, Column("Option3"))
        ' The option's expiry date, 02/16/2024, is read from its symbol into the second row's
        ' dtExpire.
        Assert.Equal(#2/16/2024#, SerializedTables.PayLoad.Rows(1)("dtExpire"))
        Assert.Equal({"AAPL|APPLE INC|iCreateOFX0001|185", "AAPL 02/16/2024 200.00 C|CALL APPLE INC $200 EXP 02/16/24|iCreateOFX0002|2.5"}, Securities())
    End Sub

    <Fact>
    Public Sub ACashRowIsBookedAsUnitsOfItsTotalAtPriceOne()
        Clear()
        Import(LoadScript("CharlesSchwabb"), DataFile("009", "cash.csv"))
        ' A cash row gets units equal to its total, 1.25, at a price of 1.
        Assert.Equal({"FITID20240110001|Bank Interest||1.25|1|1.25"}, Grid())
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        EmptyFileIsReported("CharlesSchwabb")
    End Sub
End Class
