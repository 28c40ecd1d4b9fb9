Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Importing through the script stack into the transactions' grid, and the grid's own jobs.
''' </summary>
Public Class GridTests
    ''' <summary>
    ''' Puts the Generic script's header in front of the given data lines, so each test lists only
    ''' its rows.
    ''' </summary>
    Private Shared Function GenericFile(ParamArray lines As String()) As String
        Return TempFile("generic.csv", {"Trade Date,Settle Date,Action,Ticker,Units,Price,Fees,Total,Memo"}.Concat(lines).ToArray)
    End Function

    <Fact>
    Public Sub ImportMapsActionsAndAddsSecuritiesAndCodes()
        Clear()
        Dim bt = LoadScript("Generic")
        Import(bt, GenericFile("01/02/2024,01/04/2024,BOUGHT,ABC,10,5.00,1.00,51.00,Bought ABC",
                               "01/02/2024,01/04/2024,Stock - Sell,XYZ,2,7.00,1.00,13.00,Sold XYZ"))
        Assert.True(bt.Checked)
        Dim map = OnUI(Function() Program.MapsTables("Generic"))
        Assert.Equal("", map.Select("OAction = 'BOUGHT'")(0)(1))
        Assert.Equal("Stock - Sell", map.Select("OAction = 'Stock - Sell'")(0)(1))
        Assert.Equal({"ABC", "XYZ"}, SerializedTables.StockTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Ticker"))).OrderBy(Function(t) t))
        ' Once the code is mapped, the next file's rows of that code take the program's action.
        map.Select("OAction = 'BOUGHT'")(0)(1) = "Stock - Buy"
        ' Setting the map's entry directly changes only later imports: the new row takes Stock -
        ' Buy, while the first row keeps BOUGHT.
        Import(bt, GenericFile("01/03/2024,01/05/2024,BOUGHT,ABC,1,5.00,0.00,5.00,Again"))
        Assert.Equal("Stock - Buy", Rows.Last()("Action"))
        Assert.Equal("BOUGHT", Rows.First()("Action"))
        ' The drop-downs: the action, its Option values (BUYTYPE) and the sub-accounts.
        SpinWait.SpinUntil(Function() OnUI(Function() TypeOf Program.DataGridView1.Rows(2).Cells("Option") Is DataGridViewComboBoxCell), 10000)
        OnUI(Sub()
                 Dim row = Program.DataGridView1.Rows(2)
                 Assert.IsType(Of DataGridViewComboBoxCell)(row.Cells("Action"))
                 Assert.Equal({"BUY", "BUYTOCOVER"}, DirectCast(row.Cells("Option"), DataGridViewComboBoxCell).Items.Cast(Of String))
                 Assert.Equal("BUY", row.Cells("Option").Value)
                 Assert.Equal("CASH", row.Cells("SecAcc").Value)
                 Assert.IsNotType(Of DataGridViewComboBoxCell)(Program.DataGridView1.Rows(0).Cells("Action"))
             End Sub)
    End Sub

    <Fact>
    Public Sub TotalsAreFlaggedRedOrYellowOnTheTotalCellOnly()
        Clear()
        ClickScript(LoadScript("Generic"), GenericFile("01/02/2024,01/02/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,exact",
                                                       "01/02/2024,01/02/2024,Stock - Buy,ABC,10,5.00,1.00,51.20,rounding",
                                                       "01/02/2024,01/02/2024,Stock - Sell,ABC,10,5.00,1.00,51.00,wrong",
                                                       "01/02/2024,01/02/2024,Cash Deposit,,0,0,0,99.00,unchecked"))
        ' Every marked cell once the drop-downs are set: "row:column:colour:error text".
        Dim marks = Function()
                        ' The marks are set by background work, so the test first waits for
                        ' comboWorker to finish. It then collects every cell that has error text
                        ' or a back colour.
                        SpinWait.SpinUntil(Function() OnUI(Function() Not Program.comboWorker.IsBusy), 10000)
                        Return OnUI(Function() Program.DataGridView1.Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)).
                                        Where(Function(c) c.ErrorText <> "" OrElse Not c.Style.BackColor.IsEmpty).
                                        Select(Function(c) $"{c.RowIndex}:{c.OwningColumn.Name}:{c.Style.BackColor.Name}:{c.ErrorText}").ToList)
                    End Function
        Dim flagged = {"1:Total:Yellow:Total should be 51.00 (Units x Price + Fees).", "2:Total:Red:Total should be 49.00 (Units x Price - Fees)."}
        Assert.Equal(flagged, marks())
        ' A row whose action is mapped gets an Action drop-down.
        Assert.IsType(Of DataGridViewComboBoxCell)(OnUI(Function() Program.DataGridView1.Rows(0).Cells("Action")))
        ' The wrong total edited to the right one as a user does, then Ctrl+Z.
        OnUI(Sub() EditCell(Program.DataGridView1.Rows(2).Cells("Total"), "49.00"))
        Assert.Equal(flagged.Take(1), marks())
        OnUI(Sub() Press(Program, Keys.Control Or Keys.Z))
        Assert.Equal(flagged, marks())
    End Sub

    <Fact>
    Public Sub UndoAndRedoAnImport()
        Clear()
        Dim bt = LoadScript("Generic")
        Import(bt, GenericFile("01/02/2024,01/02/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,first"))
        Import(bt, GenericFile("01/03/2024,01/03/2024,Stock - Buy,ABC,1,5.00,0.00,5.00,second"))
        ' Calls Form1_KeyDown through reflection with Control plus the key. Ctrl+Z removes the
        ' whole second import, and Ctrl+Y puts it back.
        Dim press = Sub(key As Keys) OnUI(Sub() Program.GetType.GetMethod("Form1_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Program, {Program, New KeyEventArgs(Keys.Control Or key)}))
        press(Keys.Z)
        Assert.Equal({"first"}, Rows.Select(Function(r) CStr(r("Memo"))))
        press(Keys.Y)
        Assert.Equal({"first", "second"}, Rows.Select(Function(r) CStr(r("Memo"))))
    End Sub

    <Fact>
    Public Sub TheGridIsSavedAndComesBackAtTheNextStart()
        ' Restart saves the settings, reloads the tables and starts the form again. The grid, the
        ' payload table, the securities and the Generic map must all come back.
        Clear()
        Import(LoadScript("Generic"), GenericFile("01/02/2024,01/02/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,kept"))
        Restart()
        Assert.Equal("kept", OnUI(Function() Program.DataGridView1.Rows(0).Cells("Memo").Value))
        Assert.Equal("kept", Rows.Single()("Memo"))
        Assert.Equal(51D, CDec(Rows.Single()("Total")))
        Assert.Equal("ABC", SerializedTables.StockTable.Rows(0)("Ticker"))
        Assert.True(OnUI(Function() Program.MapsTables.ContainsKey("Generic")))
    End Sub

    <Fact>
    Public Sub RowsOfAScriptThatEmptiesTheGridAreMapped()
        ' The first file puts Bank Interest in the map. A Buy entry is then added by hand. The
        ' second file's script empties the grid before adding its rows, yet those rows are still
        ' mapped: Buy becomes Stock - Buy. The map ends with each code once, in the order the
        ' codes were first met.
        Clear()
        Dim bt = LoadScript("CharlesSchwabb")
        ClickScript(bt, DataFile("009", "cash.csv"))
        OnUI(Sub() Program.MapsTables("Charles Schwabb").Rows.Add("Buy", "Stock - Buy"))
        ' The script empties the grid, then adds the second file's rows.
        ClickScript(bt, DataFile("009", "schwab.csv"))
        Assert.Equal({"Stock - Buy", "Sell to Open"}, Rows.Select(Function(r) CStr(r("Action"))))
        Assert.Equal({"Bank Interest", "Buy", "Sell to Open"}, OnUI(Function() Program.MapsTables("Charles Schwabb").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList))
    End Sub

    <Fact>
    Public Sub AProgramActionTheScriptChoseIsNotOverriddenByTheMap()
        ' Both lines share one source code, but the script picks deposit or withdrawal by itself.
        ' The map must not replace the script's choice with a single action for that code.
        Clear()
        ' CIBC books both EFT lines, in and out, under the one source code.
        ClickScript(LoadScript("CIBCInvestorsEdge"), TempFile("cibc.csv", "Account,12345678",
            "Transaction Date,Settlement Date,Currency of Sub-account Held In,Transaction Type,Symbol,Market,Description,Quantity,Price,Currency of Price,Commission,Exchange Rate,Amount,Currency of Amount",
            """March 6, 2024"",""March 6, 2024"",CAD,EFT,,,EFT IN,,,CAD,0,1,2000.00,CAD",
            """March 7, 2024"",""March 7, 2024"",CAD,EFT,,,EFT OUT,,,CAD,0,1,-1000.00,CAD"))
        Assert.Equal({"Cash Deposit", "Cash Withdrawal"}, Rows.Select(Function(r) CStr(r("Action"))))
    End Sub

    <Fact>
    Public Sub AScriptsCurrencyIsNotTheNextScripts()
        ' The first script sets a currency on its rows. The next script's row must instead take
        ' the currency of the current culture's region.
        Clear()
        ClickScript(LoadScript("BNYMellon"), DataFile("008", "bnymellon.csv"))
        ClickScript(LoadScript("Generic"), GenericFile("01/02/2024,01/02/2024,Stock - Buy,ABC,10,5.00,1.00,51.00,after"))
        Assert.Equal(New Globalization.RegionInfo(Globalization.CultureInfo.CurrentCulture.Name).ISOCurrencySymbol, Rows.Last()("Currency"))
    End Sub

    <Fact>
    Public Sub AnOptionsTotalCountsTheSharesPerContract()
        Clear()
        ClickScript(LoadScript("CharlesSchwabb"), DataFile("009", "schwab.csv"))
        ' 1 contract of 100 shares at 2.50, less 0.65 fees: 249.35.
        OnUI(Sub() EditCell(Program.DataGridView1.Rows(1).Cells("Action"), "Option - Sell"))
        Assert.Equal("", OnUI(Function() Program.DataGridView1.Rows(1).Cells("Total").ErrorText))
    End Sub
End Class
