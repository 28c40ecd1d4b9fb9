''' <summary>Fidelity US (CSV from the "Run Date" header on).</summary>
Public Class Script020Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFile()
        Clear()
        Import(LoadScript("FidelityUS"), DataFile("020", "fidelity.csv"))
        ' Each entry is one payload row's fields joined by "|": the deposit has an empty ticker
        ' with zero units and price, and the buy's total is 100 × 49.5 = 4950, negative as cash
        ' paid out.
        Assert.Equal({"ID20240102001|Cash Deposit||0|0|5000", "ID20240105002|Stock - Buy|CSCO|100|49.5|-4950"}, Grid())
        ' The dates are formatted with a fixed yyyy-MM-dd pattern so the comparison holds under
        ' any culture; the buy's sDate matches its Settlement Date field, not its Run Date.
        Assert.Equal({"2024-01-02", "2024-01-08"}, SerializedTables.PayLoad.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sDate")).ToString("yyyy-MM-dd")))
        ' The file carries no identifier, so the security gets a generated CUSIP, iCreateOFX0001.
        Assert.Equal({"CSCO|CISCO SYSTEMS INC|iCreateOFX0001|49.5"}, Securities())
    End Sub

    <Fact>
    Public Sub ReadsAFileOnAMachineOfAnotherCulture()
        Clear()
        ' The same file read under de-DE must give exactly the expectations of the en-US test.
        InCulture("de-DE", Sub() Import(LoadScript("FidelityUS"), DataFile("020", "fidelity.csv")))
        Assert.Equal({"ID20240102001|Cash Deposit||0|0|5000", "ID20240105002|Stock - Buy|CSCO|100|49.5|-4950"}, Grid())
        Assert.Equal({"2024-01-02", "2024-01-08"}, SerializedTables.PayLoad.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sDate")).ToString("yyyy-MM-dd")))
        ' The payload is cleared between the two imports so the options rows are not mixed with
        ' the earlier ones.
        Clear()
        InCulture("de-DE", Sub() Import(LoadScript("FidelityUS"), DataFile("020", "options.csv")))
        Assert.Equal({"150.00000", "50.00000"}, Column("Option2"))
        ' Strikes and totals keep a dot separator under de-DE, so they are neither read nor
        ' written through the machine's culture.
        Assert.Equal({"-80.67", "124.33"}, Column("Total"))
    End Sub

    <Fact>
    Public Sub AnOptionsExpiryIsReadBeforeTheLastCallOrPutLetter()
        Clear()
        Import(LoadScript("FidelityUS"), DataFile("020", "options.csv"))
        ' In a ticker such as PEP240119P150, the six digits before the last P or C give dtExpire,
        ' the letter gives Option3, and the digits after it give the strike, here 150 and 50.
        Assert.Equal({"PEP240119P150", "CSCO240119C50"}, Column("Ticker"))
        Assert.Equal({"PUT", "CALL"}, Column("Option3"))
        Assert.Equal({"150.00000", "50.00000"}, Column("Option2"))
        Assert.Equal({#1/19/2024#, #1/19/2024#}, SerializedTables.PayLoad.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("dtExpire"))))
    End Sub

    <Fact>
    Public Sub ARowThatFailsIsReportedBesideTheRowsRead()
        Clear()
        ' The deposit row lacks its last field (Settlement Date).
        Dim fpath = TempFile("fidelity.csv", "Run Date,Action,Symbol,Security Description,Security Type,Quantity,Price ($),Commission ($),Fees ($),Accrued Interest ($),Amount ($),Settlement Date",
                             "01/05/2024,YOU BOUGHT CISCO SYSTEMS INC (CSCO) (Cash),CSCO,CISCO SYSTEMS INC,Cash,100,49.50,,,,-4950.00,01/08/2024",
                             "01/02/2024,Electronic Funds Transfer Received (Cash),,No Description,Cash,0,,,,,5000.00")
        ' The short deposit row produces the error, while the buy row read before it still loads.
        Assert.Equal({"Error loading"}, ImportAnswering(LoadScript("FidelityUS"), fpath))
        Assert.Equal({"CSCO"}, Column("Ticker"))
    End Sub

    <Fact>
    Public Sub RowsItCannotReadAreReported()
        Clear()
        ' No "Amount ($)" column.
        Assert.Equal({"Error loading"}, ImportAnswering(LoadScript("FidelityUS"), DataFile("020", "no_amount.csv")))
        ' With no amount column no row can be read, so the grid stays empty beside the reported
        ' error.
        Assert.Empty(Grid())
    End Sub
End Class
