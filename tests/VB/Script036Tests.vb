''' <summary>
''' Script 036 Albevio, which picks its file in its own dialog: contributions to a fund looked up at
''' the OpenFIGI stand-in, and a row that does not parse.
''' </summary>
Public Class Script036Tests
    Private Const Header As String = "Transaction Type,Date,Source,Fund Name,Unit Count,Unit Value,Transaction Amount"

    ''' <summary>Imports with the script's own file dialog answered with fpath.</summary>
    Private Shared Sub ImportChoosing(fpath As String)
        Dim bt = LoadScript("Albevio")
        Answering(Sub(f)
                      Dim fileName = f.Controls.Cast(Of Control).OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                      fileName.Text = fpath
                      Click(f, "Open")
                  End Sub, Sub() Import(bt, Nothing))
    End Sub

    <Fact>
    Public Sub ARowThatDoesNotParseIsLeftOut()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("SVF", "Stable Value Fund", "iCreateOFX0001", 11D, #1/1/2024#))
        ImportChoosing(TempFile("albevio.csv", Header,
                                "Contribution,3/5/24,EE,Stable Value Fund,10.5,12.00,126.00",
                                "Contribution,3/19/24,ER,Stable Value Fund,ten,12.50,62.50"))
        Dim row = SerializedTables.PayLoad.Rows.Cast(Of DataRow).Single
        Assert.Equal({"Contribution", "SVF", "FITID20240305001", "EE - Stable Value Fund"}, {row("Action"), row("Ticker"), row("FITID"), row("Memo")})
        Assert.Equal(126D, CDec(row("Total")))
    End Sub
End Class
