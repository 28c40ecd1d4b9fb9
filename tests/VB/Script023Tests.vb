''' <summary>023 Generic: its CSV of transactions, read from the header it finds.</summary>
Public Class Script023Tests
    ''' <summary>A line too short to be read ends the reading of the rows: the row after it still comes in.</summary>
    <Fact>
    Public Sub TheRowAfterALineThatCannotBeReadComesIn()
        Clear()
        Dim bt = LoadScript("Generic")
        Answering(Answer({}), Sub() Import(bt, TempFile("generic.csv", "Action,Ticker,Units,Price,Fees,Total,Memo,Trade Date",
                                                         "Stock - Buy,ABC,10,5.00,1.00,51.00,First,01/02/2024",
                                                         "Note",
                                                         "Stock - Buy,ABC,4,6.00,1.00,25.00,After the note,01/03/2024")))
        Assert.Equal({"First", "After the note"}, Column(Of String)("Memo"))
    End Sub
End Class
