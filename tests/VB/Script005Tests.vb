''' <summary>
''' What the script tests of parts 005, 006, 007, 009, 012, 013, 020 and 034 read back: the grid and
''' the securities as text, and the answers to the boxes and file dialogs an import opens.
''' </summary>
Public MustInherit Class ScriptRows
    Private Shared Function Num(value As Object) As String
        Return CDec(value).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The grid's rows as "FITID|Action|Ticker|Units|Price|Total".</summary>
    Protected Shared Function Grid() As String()
        Return Rows().Select(Function(r) String.Join("|", r("FITID"), r("Action"), r("Ticker"), Num(r("Units")), Num(r("Price")), Num(r("Total")))).ToArray
    End Function

    ''' <summary>One column of the grid's rows, as text.</summary>
    Protected Shared Function Column(name As String) As String()
        Return Rows().Select(Function(r) Convert.ToString(r(name), Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

    ''' <summary>The securities as "Ticker|Name|CUSIP|Price".</summary>
    Protected Shared Function Securities() As String()
        Return SerializedTables.StockTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("Ticker"), r("Name"), r("CUSIP"), Num(r("Price")))).ToArray
    End Function

    ''' <summary>
    ''' Imports as the button's click does once a file is known (fpath Nothing for a script with its
    ''' own dialog, which is then answered with chosen), and returns the titles of the forms that
    ''' opened: a file dialog that opens a file is answered, every other box closed.
    ''' </summary>
    Protected Shared Function ImportAnswering(bt As ToolStripButton, fpath As String, Optional chosen As String = Nothing) As List(Of String)
        Dim titles As New List(Of String)
        Answering(Sub(f)
                      titles.Add(f.Text)
                      If chosen IsNot Nothing AndAlso TypeOf FileDialogOf(f) Is OpenFileDialog Then
                          ChooseFile(f, chosen)
                      Else
                          f.Close()
                      End If
                  End Sub, Sub() Program.ImportFile(bt, fpath))
        Return titles
    End Function

    ''' <summary>An empty file: the script's "File empty error." box, and no rows.</summary>
    Protected Shared Sub EmptyFileIsReported(script As String)
        Clear()
        Assert.Equal({"File empty error."}, ImportAnswering(LoadScript(script), TempFile("empty.csv")))
        Assert.Empty(Grid())
    End Sub
End Class

''' <summary>Alpaca (JSON, its own file dialog; the account number kept in its settings).</summary>
Public Class Script005Tests
    Inherits ScriptRows

    <Fact>
    Public Sub ImportsTheJsonFileChosenInItsOwnDialog()
        Clear()
        Dim titles = ImportAnswering(LoadScript("Alpaca"), Nothing, DataFile("005", "alpaca.json"))
        Assert.Equal({"Select Alpaca json File"}, titles)
        Assert.Equal({"ord-1|Stock - Buy|AAPL|10|185.5|1855", "d1|Stock - DIV Income|AAPL|2.4|1|2.4", "c1|Cash Deposit||500|1|500"}, Grid())
        Assert.Equal({"FILL_buy", "DIV_", "CSD"}, Column("OAction"))
        Assert.Equal({"AAPL|AAPL|iCreateOFX0001|185.5"}, Securities())
        ' The file's account number, saved in the script's settings and read back padded, fills the File Settings.
        Assert.Equal("xxxxx12345", OnUI(Function() Program.AccountIDBox.Text))
    End Sub

    <Fact>
    Public Sub AnEmptyFileShowsTheErrorsLogged()
        Clear()
        Dim titles = ImportAnswering(LoadScript("Alpaca"), Nothing, TempFile("empty.json"))
        Assert.Equal({"Select Alpaca json File", "Error(s) loading Alpaca json file"}, titles)
        Assert.Empty(Grid())
    End Sub

    ''' <summary>A JSON null is read as a file of no activities, and said so.</summary>
    <Fact>
    Public Sub ANullFileHasNoActivities()
        Clear()
        Answering(Answer({TempFile("null.json", "null")}), Sub() Program.ImportFile(LoadScript("Alpaca"), Nothing))
        Assert.Equal({$"Error(s) loading Alpaca json file: The following errors were logged:{vbCrLf}{vbCrLf}No activities found in the json file{vbCrLf}"}, Shown)
    End Sub

    ''' <summary>A daily report's row that fails is shown beside the rows read, and not again with the next file.</summary>
    <Fact>
    Public Sub ARowThatFailsIsShownOnceBesideTheRowsRead()
        Clear()
        Dim bt = LoadScript("Alpaca")
        Dim trade = "{{""symbol"":""{0}"",""side"":""buy"",""qty"":""{1}"",""price"":""185.50"",""gross_amount"":""-1855.00"",""net_amount"":""-1855.00"",""trade_date"":""2024-01-03"",""settle_date"":""2024-01-05"",""asset_type"":""E"",""order_id"":""{2}""}}"
        Dim daily = TempFile("daily.json", $"{{""account_no"":""12345"",""trade_activities"":[{String.Format(trade, "AAPL", "10", "o1")},{String.Format(trade, "MSFT", "x", "o2")}]}}")
        Assert.Equal({"Select Alpaca json File", "Error(s) loading Alpaca json file"}, ImportAnswering(bt, Nothing, daily))
        Assert.Equal({"o1"}, Column("FITID"))
        Assert.Equal({"Select Alpaca json File"}, ImportAnswering(bt, Nothing, DataFile("005", "alpaca.json")))
    End Sub

    ''' <summary>The same file read again gives the same FITIDs, and no security of an earlier file comes back.</summary>
    <Fact>
    Public Sub AFileReadAgainKeepsItsIds()
        Clear()
        Dim bt = LoadScript("Alpaca")
        ImportAnswering(bt, Nothing, DataFile("005", "alpaca.json"))
        OnUI(Sub() SerializedTables.StockTable.Clear())
        ImportAnswering(bt, Nothing, DataFile("005", "generic.json"))
        Assert.Equal({"ord-2", "c2"}, Column("FITID"))
        Assert.Equal({"AAPL|AAPL|iCreateOFX0001|190"}, Securities())
        ImportAnswering(bt, Nothing, DataFile("005", "alpaca.json"))
        Assert.Equal({"ord-1", "d1", "c1"}, Column("FITID"))
    End Sub

    ''' <summary>An activity's hash, of all its values, as a dictionary key takes it.</summary>
    <Fact>
    Public Sub AnActivityHashesItsValues()
        Dim kind = Reflection.Assembly.LoadFrom(IO.Path.Combine(Downloads, "Alpaca.dll")).GetType("Alpaca.GenericAlpaca")
        Dim hashes = {"t1", "t2", "t1"}.Select(Function(id)
                                                   Dim a As Object = Activator.CreateInstance(kind)
                                                   a.Id = id
                                                   a.Symbol = "AAPL"
                                                   a.Side = "buy"
                                                   Return CInt(a.GetHashCode())
                                               End Function).ToArray
        Assert.NotEqual(hashes(0), hashes(1))
        Assert.Equal(hashes(0), hashes(2))
    End Sub

    ''' <summary>The generic layout, a bare array of activities, with a fractional fill beside a deposit.</summary>
    <Fact>
    Public Sub ImportsTheGenericArrayWithAFractionalFill()
        Clear()
        Dim titles = ImportAnswering(LoadScript("Alpaca"), Nothing, DataFile("005", "generic.json"))
        Assert.Equal({"Select Alpaca json File"}, titles)
        Assert.Equal({"ord-2|Stock - Buy|AAPL|0.5|190|95", "c2|Cash Deposit||100|1|100"}, Grid())
    End Sub
End Class
