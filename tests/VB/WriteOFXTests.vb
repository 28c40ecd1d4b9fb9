Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' The Save Menu's Write OFX and the File Settings.
''' </summary>
Public Class WriteOFXTests
    ''' <summary>
    ''' Builds a CSV from a fixed nine-column header followed by the given lines, then imports it
    ''' with the Generic script after Clear; called with no lines, it imports the header alone.
    ''' </summary>
    Private Shared Sub ImportRows(ParamArray lines As String())
        Clear()
        Import(LoadScript("Generic"), TempFile("rows.csv", {"Trade Date,Settle Date,Action,Ticker,Units,Price,Fees,Total,Memo"}.Concat(lines).ToArray))
        ' The drop-downs (and their Option values) are set when comboWorker completes.
        SpinWait.SpinUntil(Function() OnUI(Function() Not Program.comboWorker.IsBusy), 10000)
    End Sub

    ''' <summary>
    ''' Fills the account, broker and currency boxes, calls WriteOFX on a new temp path, and returns
    ''' the parsed file; leftOut receives the count WriteOFX sets through its ByRef argument.
    ''' </summary>
    Private Shared Function Write(ByRef leftOut As Integer, Optional account As String = "ACC-1", Optional currency As String = "USD") As XDocument
        ' GetRandomFileName gives each call its own file, so one write never reads back another's
        ' output.
        Dim fpath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".ofx")
        ' A ByRef parameter cannot be used inside a lambda in VB, so WriteOFX fills this local and
        ' it is copied out afterwards.
        Dim left As Integer = 0
        Dim written = OnUI(Function()
                               Program.AccountIDBox.Text = account
                               Program.BrokerIDBox.Text = "broker.example"
                               Program.CurrencyBox.Text = currency
                               Return Program.WriteOFX(fpath, left)
                           End Function)
        ' Copied only after OnUI returns, when left holds what WriteOFX set.
        leftOut = left
        ' The file must open with an XML declaration before it is parsed as XML.
        Assert.StartsWith("<?xml", IO.File.ReadAllText(fpath))
        Return XDocument.Load(fpath)
    End Function

    <Fact>
    Public Sub TheGridBecomesAnOFX2Statement()
        ImportRows("01/02/2024,01/04/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,buy",
                   "01/05/2024,01/07/2024,Stock - Sell,ABC,4,6.00,1.00,23.00,sell",
                   "01/06/2024,01/06/2024,Stock - DIV Income,ABC,0,0,0,3.50,dividend",
                   "01/08/2024,01/08/2024,Mutual Fund - Re Invest,FUND,2,10.00,0.00,20.00,reinvest",
                   "01/09/2024,01/09/2024,Cash Deposit,,0,0,0,100.00,deposit",
                   "01/10/2024,01/10/2024,Stock - Position,ABC,6,7.00,0,42.00,position",
                   "01/11/2024,01/11/2024,Not Applicable,ABC,1,1.00,0,1.00,left out")
        Dim leftOut As Integer
        Dim doc = Write(leftOut)
        ' Of the seven rows, only the Not Applicable row is counted as left out.
        Assert.Equal(1, leftOut)
        Assert.Contains("OFXHEADER=""200"" VERSION=""211""", doc.Nodes.OfType(Of XProcessingInstruction).Single.Data)
        Dim rs = doc.Descendants("INVSTMTRS").Single
        Assert.Equal("USD", rs.Element("CURDEF").Value)
        Assert.Equal("broker.example", rs.Element("INVACCTFROM").Element("BROKERID").Value)
        Assert.Equal("ACC-1", rs.Element("INVACCTFROM").Element("ACCTID").Value)
        Dim list = rs.Element("INVTRANLIST")
        ' Order is checked: the date range comes first, then one element per row in grid order;
        ' the Stock - Position row goes to INVPOSLIST instead, and the left-out row appears
        ' nowhere.
        Assert.Equal({"DTSTART", "DTEND", "BUYSTOCK", "SELLSTOCK", "INCOME", "REINVEST", "INVBANKTRAN"}, list.Elements.Select(Function(e) e.Name.LocalName))
        ' OFX times are on the 24-hour clock: a date's midnight is 000000.
        Assert.Equal("20240102000000", list.Element("DTSTART").Value)
        ' The trade date, not the settle date, becomes DTTRADE.
        Assert.Equal("20240102000000", list.Element("BUYSTOCK").Descendants("DTTRADE").Single.Value)
        Assert.Equal("20240109000000", list.Element("INVBANKTRAN").Descendants("DTPOSTED").Single.Value)
        Assert.Equal("20240110000000", rs.Element("INVPOSLIST").Descendants("DTPRICEASOF").Single.Value)
        ' Only the date part of DTEND is checked.
        Assert.StartsWith("20240110", list.Element("DTEND").Value)
        ' The buy's 51.00 (10 × 5.00 plus a 1.00 fee) is written as negative, cash leaving the
        ' account.
        Assert.Equal("-51.00", list.Element("BUYSTOCK").Descendants("TOTAL").Single.Value)
        Assert.Equal("BUY", list.Element("BUYSTOCK").Element("BUYTYPE").Value)
        Assert.Equal("DIV", list.Element("INCOME").Element("INCOMETYPE").Value)
        ' Only the Cash Deposit row becomes a bank transaction, so exactly one TRNTYPE exists.
        Assert.Equal("CREDIT", list.Descendants("TRNTYPE").Single.Value)
        ' The position's value is 6 × 7.00 = 42.00, the row's Total.
        Assert.Equal("42.00", rs.Element("INVPOSLIST").Element("POSSTOCK").Descendants("MKTVAL").Single.Value)
        Dim secs = doc.Descendants("SECLIST").Single.Elements
        ' There is one entry per ticker in first-seen order; ABC, used by five rows, appears once,
        ' and FUND appears as a mutual fund.
        Assert.Equal({"STOCKINFO", "MFINFO"}, secs.Select(Function(e) e.Name.LocalName))
        Assert.Equal({"ABC", "FUND"}, secs.Select(Function(e) e.Descendants("TICKER").Single.Value))
        ' The securities carry the SECID the transactions carry.
        Assert.Equal(list.Element("BUYSTOCK").Descendants("SECID").Single.ToString, secs.First.Descendants("SECID").Single.ToString)
    End Sub

    <Fact>
    Public Sub ARowWhoseSecurityIsUnknownIsLoggedAndLeftOut()
        ImportRows("01/02/2024,01/04/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,known",
                   "01/03/2024,01/04/2024,Stock - Buy,GONE,1,5.00,0.00,5.00,unknown")
        ' Removing the ticker after import leaves the grid row with no security to look up.
        OnUI(Sub() SerializedTables.StockTable.Rows.Remove(SerializedTables.StockTable.Select("Ticker = 'GONE'")(0)))
        Dim leftOut As Integer
        Dim doc = Write(leftOut)
        Assert.Equal(1, leftOut)
        Assert.Single(doc.Descendants("BUYSTOCK"))
        Assert.Contains("Error adding SECID for: GONE", OnUI(Function() Program.TextBox1.Text))
    End Sub

    <Fact>
    Public Sub AnAccountsSettingsComeBackAfterARestart()
        ' A fresh GUID keeps this account's saved settings apart from any earlier run.
        Dim account = Guid.NewGuid.ToString
        ImportRows()
        ' Passing 0 discards the left-out count; only the write, which keeps EUR for this account,
        ' matters here.
        Write(0, account, "EUR")
        Restart()
        ' Broker and currency are first set to other values, so the asserted ones can only come
        ' back when the account ID is typed in.
        OnUI(Sub()
                 Program.BrokerIDBox.Text = ""
                 Program.CurrencyBox.Text = "USD"
                 Program.AccountIDBox.Text = account
                 Assert.Equal("broker.example", Program.BrokerIDBox.Text)
                 Assert.Equal("EUR", Program.CurrencyBox.Text)
             End Sub)
    End Sub
End Class
