Imports System.Xml.Linq

''' <summary>
''' Script 029 "QIF File": an investment QIF file through the program's import, then its OFX.
''' </summary>
Public Class Script029Tests
    <Fact>
    Public Sub ImportsSecuritiesAndInvestmentRecordsAndWritesThemAsOFX()
        Clear()
        Dim qif = TempFile("invest.qif",
                           "!Type:Security", "NApple Inc", "SAAPL", "TStock", "^",
                           "!Type:Invst",
                           "D1/ 2'24", "NXIn", "T1,500.00", "MDeposit", "L[Checking]", "$1,500.00", "^",
                           "D1/3/2024", "NBuyX", "YApple Inc", "I150.00", "Q5", "O10.00", "T760.00", "L[Checking]", "^",
                           "D2/15/2024", "NDiv", "YApple Inc", "T12.50", "^",
                           "D3/1/2024", "NReinvDiv", "YVanguard 500", "I400.00", "Q0.5", "T200.00", "^",
                           "D3/1/2024", "NSell", "YApple Inc", "I170.00", "Q2", "O10.00", "T330.00", "^",
                           "D3/ 5'24", "NXOut", "T300.00", "^",
                           "!Type:Security", "NVanguard 500", "SVFIAX", "TMutual Fund", "^")
        Dim bt = LoadScript("QIFFile")
        ' Tag holds the script's display name, "QIF File".
        Assert.Equal("QIF File", bt.Tag)
        ' As a user: the QIF File button, the .qif chosen in its file dialog.
        ClickScript(bt, qif)
        Dim rows = Harness.Rows()
        ' Both transfers map to cash actions, and the reinvestment of the mutual fund maps to
        ' "Mutual Fund - Re Invest".
        Assert.Equal({"Cash Deposit", "Stock - Buy", "Stock - DIV Income", "Mutual Fund - Re Invest", "Stock - Sell", "Cash Withdrawal"},
                     rows.Select(Function(r) CStr(r("Action"))))
        Assert.Equal({"XIn", "BuyX", "Div", "ReinvDiv", "Sell", "XOut"}, rows.Select(Function(r) CStr(r("OAction"))))
        Assert.Equal({"", "AAPL", "AAPL", "VFIAX", "AAPL", ""}, rows.Select(Function(r) Convert.ToString(r("Ticker"))))
        ' Totals are kept positive whatever their direction, as the file gives them.
        Assert.Equal({1500D, 760D, 12.5D, 200D, 330D, 300D}, rows.Select(Function(r) CDec(r("Total"))))
        ' A FITID is the record's date digits followed by a per-day counter, so the two records on
        ' the same day get 001 and 002.
        Assert.Equal({"FITID20240102001", "FITID20240103001", "FITID20240215001", "FITID20240301001", "FITID20240301002", "FITID20240305001"},
                     rows.Select(Function(r) CStr(r("FITID"))))
        ' Both the dividend and the reinvested dividend are marked DIV in Option.
        Assert.Equal({"DIV", "DIV"}, {CStr(rows(2)("Option")), CStr(rows(3)("Option"))})
        Assert.Equal(New Date(2024, 1, 2), rows(0)("tDate"))
        ' Worked: Q5 × I150 + O10 = 750 + 10 = 760, which equals the record's T total.
        Assert.Equal({5D, 150D, 10D}, {CDec(rows(1)("Units")), CDec(rows(1)("Price")), CDec(rows(1)("Fees"))})
        ' The generated CUSIPs are numbered in sequence, AAPL first, even though VFIAX's security
        ' record comes later in the file.
        Assert.Equal({"AAPL|Apple Inc|iCreateOFX0001", "VFIAX|Vanguard 500|iCreateOFX0002"},
                     SerializedTables.StockTable.Rows.Cast(Of DataRow).Select(Function(r) $"{r("Ticker")}|{r("Name")}|{r("CUSIP")}"))

        Dim ofx = TempFile("invest.ofx")
        Dim leftOut As Integer
        ' WriteOFX returns the number of transactions written and reports through leftOut the
        ' number it skipped; it runs on the UI thread.
        Assert.Equal(6, OnUI(Function() Program.WriteOFX(ofx, leftOut)))
        Assert.Equal(0, leftOut)
        Dim names = XDocument.Load(ofx).Descendants("INVTRANLIST").Elements.Select(Function(x) x.Name.LocalName)
        ' After DTSTART and DTEND the elements follow the records in order, and both transfers
        ' become INVBANKTRAN.
        Assert.Equal({"DTSTART", "DTEND", "INVBANKTRAN", "BUYSTOCK", "INCOME", "REINVEST", "SELLSTOCK", "INVBANKTRAN"}, names)
    End Sub

    <Fact>
    Public Sub ABadDateShowsTheNoTransactionsBoxAndImportsNoRow()
        Clear()
        ' Month 13 cannot parse, so the only record is dropped.
        Dim qif = TempFile("bad.qif", "!Type:Invst", "D13/45/2024", "NBuy", "YApple Inc", "T760.00", "^")
        Dim bt = LoadScript("QIFFile")
        Dim captions As New List(Of String)
        ' Every form that opens has its caption recorded and is then closed.
        Answering(Sub(f)
                      captions.Add(f.Text)
                      f.Close()
                  End Sub,
                  Sub() Program.ImportFile(bt, qif))
        ' The only form shown is the empty-file box, so the bad date raises no separate message.
        Assert.Equal({"File empty error."}, captions)
        Assert.Equal(0, SerializedTables.PayLoad.Rows.Count)
    End Sub

    <Fact>
    Public Sub InterestWithoutASecurityIsCashAndWritten()
        Clear()
        Dim bt = LoadScript("QIFFile")
        ClickScript(bt, DataFile("029", "interest.qif"))
        ' Interest with no security becomes a cash action with no ticker, while the one naming a
        ' security stays a dividend.
        Assert.Equal({"Cash Interest Received", "Stock - DIV Income"}, Column(Of String)("Action"))
        Assert.Equal({Nothing, "AAPL"}, Column(Of String)("Ticker"))
        Dim leftOut As Integer
        ' Both rows, the cash one included, are written, and none is left out.
        Assert.Equal(2, OnUI(Function() Program.WriteOFX(TempFile("interest.ofx"), leftOut)))
        Assert.Equal(0, leftOut)
    End Sub
End Class
