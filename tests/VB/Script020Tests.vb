''' <summary>Fidelity US (CSV from the "Run Date" header on).</summary>
Public Class Script020Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsAFile()
        Clear()
        Import(LoadScript("FidelityUS"), DataFile("020", "fidelity.csv"))
        Assert.Equal({"ID20240102001|Cash Deposit||0|0|5000", "ID20240105002|Stock - Buy|CSCO|100|49.5|-4950"}, Grid())
        Assert.Equal({"2024-01-02", "2024-01-08"}, SerializedTables.PayLoad.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sDate")).ToString("yyyy-MM-dd")))
        Assert.Equal({"CSCO|CISCO SYSTEMS INC|iCreateOFX0001|49.5"}, Securities())
    End Sub

    <Fact>
    Public Sub AnOptionsExpiryIsReadBeforeTheLastCallOrPutLetter()
        Clear()
        Import(LoadScript("FidelityUS"), DataFile("020", "options.csv"))
        Assert.Equal({"PEP240119P150", "CSCO240119C50"}, Column("Ticker"))
        Assert.Equal({"PUT", "CALL"}, Column("Option3"))
        Assert.Equal({"150.00000", "50.00000"}, Column("Option2"))
        Assert.Equal({#1/19/2024#, #1/19/2024#}, SerializedTables.PayLoad.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("dtExpire"))))
    End Sub

    <Fact>
    Public Sub RowsItCannotReadAreReported()
        Clear()
        ' No "Amount ($)" column.
        Assert.Equal({"Error loading"}, ImportAnswering(LoadScript("FidelityUS"), DataFile("020", "no_amount.csv")))
        Assert.Empty(Grid())
    End Sub
End Class
