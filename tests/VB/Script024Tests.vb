''' <summary>
''' 024 Hargreaves And Lansdown: a buy and a sell of a fund looked up at the OpenFIGI stand-in, a sell
''' of a fund the securities table has, and an empty file.
''' </summary>
Public Class Script024Tests
    ''' <summary>
    ''' Unit cost is in pence and Value in pounds, so a price taken from the unit cost is divided by
    ''' 100 before it reaches the stock table.
    ''' </summary>
    Private Const Header As String = "Trade date,Settle date,Reference,Description,Unit cost (p),Quantity,Value (£)"

    <Fact>
    Public Sub ImportsABuyAndASellOfAFundFoundAtOpenFIGI()
        ' The servers start before the import because neither fund is in the stock table, so both
        ' trades need a lookup.
        StartServers()
        Clear()
        ' Each Description holds the fund's name followed by "units @ pence"; the ticker is found
        ' from the name alone.
        Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header,
                           "01/03/2024,05/03/2024,B123,Global Bond Index Fund Acc 40 @ 250,250,40,-100.00",
                           "02/03/2024,06/03/2024,S456,Global Bond Index Fund Acc 40 @ 260,260,40,104.00"))
        Assert.Equal({"Mutual Fund - Buy", "Mutual Fund - Sell"}, Column(Of String)("Action"))
        Assert.Equal({"B123", "S456"}, Column(Of String)("FITID"))
        Assert.Equal({"GBIF", "GBIF"}, Column(Of String)("Ticker"))
        Assert.Equal({100D, 104D}, Column(Of Decimal)("Total"))
        ' Single requires the buy and the sell of the same fund to produce only one security.
        Dim stock = SerializedTables.StockTable.Rows.Cast(Of DataRow).Single
        Assert.Equal({"GBIF", "Global Bond Index Fund Acc", "iCreateOFX0001"}, {stock("Ticker"), stock("Name"), stock("CUSIP")})
        ' 2.6 is the sell's 260 pence ÷ 100; the buy's 250 would give 2.5, so the later trade's
        ' price is the one kept.
        Assert.Equal(2.6D, CDec(stock("Price")))
    End Sub

    ''' <summary>The sell's ticker is the fund without its units, and the price goes in in pounds.</summary>
    <Fact>
    Public Sub ASellNamesTheFundsSecurityAndPricesItInPounds()
        Clear()
        ' A seeded AGF row is added on the UI thread with price 2; the sell's fund name matches
        ' its Name, so no lookup is needed.
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header, "02/03/2024,06/03/2024,S456,Alpha Global Fund Acc 40 @ 260,260,40,104.00"))
        Assert.Equal({"AGF"}, Column(Of String)("Ticker"))
        ' The seeded price of 2 is replaced by 260 pence ÷ 100 = 2.6.
        Assert.Equal(2.6D, CDec(SerializedTables.StockTable.Rows(0)("Price")))
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsReported()
        Clear()
        Dim bt = LoadScript("HargreavesAndLansdown")
        Answering(Answer({}), Sub() Import(bt, TempFile("hl.csv", Header)))
        ' A file with only the header row raises the empty-file message naming the expected CSV.
        Assert.Equal({"File empty error.: No transactions found." & vbCrLf & "Make sure you have selected a Hargreaves and Lansdown CSV file."}, Shown)
    End Sub

    ''' <summary>A transaction list ending in a totals line: the line is noted, and the list comes in.</summary>
    <Fact>
    Public Sub ATotalsLineIsNotedAndTheListComesIn()
        StartServers()
        Clear()
        Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header,
                           "01/03/2024,05/03/2024,B123,Global Bond Index Fund Acc 40 @ 250,250,40,-100.00",
                           "Totals,,,,,,-100.00"))
        Assert.Equal({"GBIF"}, Column(Of String)("Ticker"))
        ' The totals line fails as a date but does not stop the import; the failed line's text is
        ' written to TextBox1, read here on the UI thread.
        Assert.StartsWith("Date Parse fail:" & vbCrLf & "Totals, ", OnUI(Function() Program.TextBox1.Text))
    End Sub

    ''' <summary>A holdings file whose creation stamp is in another form: its positions are dated at its valuation.</summary>
    <Fact>
    Public Sub HoldingsAreDatedAtTheValuationWhenTheStampIsInAnotherForm()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Dim bt = LoadScript("HargreavesAndLansdown")
        ' The holdings file puts its account, valuation and creation lines before its header; the
        ' valuation is in year-month-day form and the stamp in day/month/year with a time, and the
        ' message box is answered "No".
        Answering(Answer({}, messageButton:="No"), Sub() Import(bt, TempFile("hl.csv", "Account: ISA", "Valuation at,2024-03-15", "Spreadsheet created at,15/03/2024 14:30", "",
                                                                              "Code,Stock,Units held,Price (pence),Value (£),Cost (£),Gain/loss (£),Gain/loss (%)",
                                                                              "AGF1,Alpha Global Fund Acc,400,260.00,1040.00,1000.00,40.00,4.00")))
        ' The position's tDate is the valuation day with no time part, not the creation stamp.
        Assert.Equal({#3/15/2024#}, Column(Of Date)("tDate"))
    End Sub

    ''' <summary>An OpenFIGI reply with an error and no data: the fund gets a security of its own.</summary>
    <Fact>
    Public Sub AFundTheSearchAnswersWithAnErrorGetsASecurityOfItsOwn()
        Dim http As New Net.HttpListener
        ' Port 0 lets the system pick a free loopback port; the probe is stopped at once so the
        ' HttpListener can take that port for its prefix.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, Net.IPEndPoint).Port}/v2/search/"
        probe.Stop()
        http.Prefixes.Add(url)
        http.Start()
        ' The task serves a single request: it drains the body, then replies with a JSON error and
        ' no data.
        Dim serving = Threading.Tasks.Task.Run(Sub()
                                                   Dim ctx = http.GetContext()
                                                   ctx.Request.InputStream.CopyTo(IO.Stream.Null)
                                                   Dim reply = Text.Encoding.UTF8.GetBytes("{""error"":""Invalid query.""}")
                                                   ctx.Response.ContentType = "application/json"
                                                   ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                                   ctx.Response.Close()
                                               End Sub)
        ' The current OPENFIGI_URL and default proxy are saved so the Finally block can restore
        ' them.
        Dim figi = Environment.GetEnvironmentVariable("OPENFIGI_URL"), proxy = Net.WebRequest.DefaultWebProxy
        ' The trailing slash is trimmed from the base URL, and an empty WebProxy keeps the
        ' loopback request off any system proxy.
        Environment.SetEnvironmentVariable("OPENFIGI_URL", url.TrimEnd("/"c))
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy
        Try
            Clear()
            Import(LoadScript("HargreavesAndLansdown"), TempFile("hl.csv", Header, "01/03/2024,05/03/2024,B123,Alpha Fund Acc 40 @ 250,250,40,-100.00"))
            ' The ten-second wait proves the request reached the listener before the results are
            ' checked.
            Assert.True(serving.Wait(10000))
            ' With no data in the reply, the fund gets the ticker AFA, which matches the first
            ' letters of the words in "Alpha Fund Acc".
            Assert.Equal({"AFA"}, Column(Of String)("Ticker"))
            Assert.Equal({"AFA"}, Column(Of String)("Ticker", SerializedTables.StockTable))
        Finally
            ' The restores run even when an assertion fails, so later tests see the original
            ' environment and proxy.
            Environment.SetEnvironmentVariable("OPENFIGI_URL", figi)
            Net.WebRequest.DefaultWebProxy = proxy
            http.Close()
        End Try
    End Sub

    ''' <summary>A holdings file made in the afternoon: its positions are dated at its creation.</summary>
    <Fact>
    Public Sub HoldingsAreDatedAtTheFilesAfternoonCreation()
        StartServers()
        Clear()
        OnUI(Sub() SerializedTables.StockTable.Rows.Add("AGF", "Alpha Global Fund Acc", "GB00AGF00001", 2D, #1/1/2024#))
        Dim bt = LoadScript("HargreavesAndLansdown")
        Answering(Answer({}, messageButton:="No"), Sub() Import(bt, DataFile("024", "holdings.csv")))
        ' AGF is matched against the seeded row, while GBIF is not in the table and is found
        ' through the started servers.
        Assert.Equal({"AGF", "GBIF"}, Column(Of String)("Ticker"))
        Assert.Equal({1040D, 217.5D}, Column(Of Decimal)("Total"))
        ' Both positions carry the file's creation time in the afternoon rather than the valuation
        ' day, unlike the earlier test with its other stamp form.
        Assert.Equal({#3/15/2024 2:30:00 PM#, #3/15/2024 2:30:00 PM#}, Column(Of Date)("tDate"))
    End Sub
End Class
