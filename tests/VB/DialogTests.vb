Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The top menu's dialogs, run through their own handlers against the program's tables.
''' </summary>
Public Class DialogTests
    ''' <summary>
    ''' Empties the tables, then imports two rows through the Generic script's button and its file
    ''' dialog. Both rows carry the unmapped source code BOUGHT for ABC, so the grid starts with
    ''' rows of one code and the securities table with one security.
    ''' </summary>
    Private Shared Sub ImportABC()
        Clear()
        ClickScript(LoadScript("Generic"), TempFile("rows.csv", "Trade Date,Settle Date,Action,Ticker,Units,Price,Fees,Total,Memo",
                                               "01/02/2024,01/04/2024,BOUGHT,ABC,10,5.00,1.00,51.00,one",
                                               "01/03/2024,01/04/2024,BOUGHT,ABC,1,5.00,0.00,5.00,two"))
    End Sub

    ''' <summary>
    ''' The Action Map dialog is opened from the menu. After OK, both the grid rows and the Generic
    ''' map's entry must hold the chosen action. After Cancel, both must still hold the earlier
    ''' choice, so Cancel drops the new pick instead of applying it.
    ''' </summary>
    <Fact>
    Public Sub AnActionMapChangeReachesTheGridRowsOfThatCodeAndCancelPutsItBack()
        ImportABC()
        ' In the Action Map, BOUGHT's Program Action drop-down: a choice, then OK or Cancel.
        Dim pick = Sub(action As String, button As String)
                       Answering(Sub(f)
                                     If TypeOf f Is Actions Then
                                         ' Single throws unless BOUGHT appears in exactly one row,
                                         ' so the dialog must list each source code once. Column 1
                                         ' must be a drop-down, not a text cell.
                                         Dim cell = DirectCast(f, Actions).DataGridView1.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "BOUGHT").Cells(1)
                                         Assert.IsType(Of DataGridViewComboBoxCell)(cell)
                                         EditCell(cell, action)
                                         Click(f, button)
                                     End If
                                 End Sub, Sub() Program.ActionMapToolStripMenuItem.PerformClick())
                   End Sub
        pick("Stock - Buy", "OK")
        ' Both imported rows carry BOUGHT, so both must change: OK pushes the map's change into
        ' rows already in the grid, not only into later imports.
        Assert.All(SerializedTables.PayLoad.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Stock - Buy", r("Action")))
        ' MapsTables is keyed by script name; its OAction column holds the source code and column
        ' 1 the program action.
        Assert.Equal("Stock - Buy", OnUI(Function() Program.MapsTables("Generic").Select("OAction = 'BOUGHT'")(0)(1)))
        pick("Cash Deposit", "Cancel")
        Assert.Equal("Stock - Buy", OnUI(Function() Program.MapsTables("Generic").Select("OAction = 'BOUGHT'")(0)(1)))
        Assert.All(SerializedTables.PayLoad.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Stock - Buy", r("Action")))
    End Sub

    ''' <summary>
    ''' DIVX begins with DIV, yet each code gets its own drop-down. Mapping them differently must
    ''' leave each row with its own action, so the DIVX row must not take DIV's action.
    ''' </summary>
    <Fact>
    Public Sub EachCodeOfTheMapHasItsDropDownAndALongerCodeKeepsItsOwnAction()
        Clear()
        ClickScript(LoadScript("Generic"), TempFile("rows.csv", "Trade Date,Settle Date,Action,Ticker,Units,Price,Fees,Total,Memo",
                                               "01/03/2024,01/03/2024,DIVX,ABC,0,0,0,4.75,special",
                                               "01/06/2024,01/06/2024,DIV,ABC,0,0,0,2.00,dividend"))
        Answering(Sub(f)
                      If TypeOf f Is Actions Then
                          Dim rows = DirectCast(f, Actions).DataGridView1.Rows.Cast(Of DataGridViewRow).ToList
                          ' Every row of the map, not only the edited ones, must offer its action
                          ' as a drop-down.
                          Assert.All(rows, Sub(r) Assert.IsType(Of DataGridViewComboBoxCell)(r.Cells(1)))
                          EditCell(rows.Single(Function(r) CStr(r.Cells(0).Value) = "DIVX").Cells(1), "Cash Interest Received")
                          EditCell(rows.Single(Function(r) CStr(r.Cells(0).Value) = "DIV").Cells(1), "Stock - DIV Income")
                          Click(f, "OK")
                      End If
                  End Sub, Sub() Program.ActionMapToolStripMenuItem.PerformClick())
        ' Rows stay in file order, so DIVX's row comes first.
        Assert.Equal({"Cash Interest Received", "Stock - DIV Income"}, Rows.Select(Function(r) CStr(r("Action"))))
    End Sub

    ''' <summary>Security Details' Import Stocks with csv chosen in its file dialog; the title of the box it shows.</summary>
    Private Function ImportSecuritiesCsv(csv As String) As String
        ' The handler answers three forms in turn. The Stocks dialog gets Import Stocks, then OK.
        ' The file dialog titled with "Stocks' CSV" is given csv. Any other form is taken as the
        ' result box, and its title is kept. The Import Stocks click does not return until its
        ' modal file dialog and result box have been answered by the harness timer inside that
        ' nested loop; only then is OK clicked on the Stocks dialog. The result stays Nothing if
        ' no result box opens.
        Dim result As String = Nothing
        Answering(Sub(f)
                      If TypeOf f Is Stocks Then
                          Click(f, "Import Stocks")
                          Click(f, "OK")
                      ElseIf f.Text.Contains("Stocks' CSV") Then
                          ChooseFile(f, csv)
                      Else
                          result = f.Text
                          Click(f, "OK")
                      End If
                  End Sub, Sub() Program.SecurityDetailsToolStripMenuItem.PerformClick())
        Return result
    End Function

    <Fact>
    Public Sub ASecuritiesCsvAddsAndUpdatesRows()
        ImportABC()
        ' Each data line gives ticker, name, CUSIP and price. ABC already exists from the import,
        ' so its line must update that row, while NEW's line adds a row.
        Dim csv = TempFile("stocks.csv", """Ticker"",""Name"",""CUSIP""", "ABC,ABC Corp,000000ABC,12.5", "NEW,New Co,000000NEW,3")
        Assert.Equal("Imported Stocks result.", ImportSecuritiesCsv(csv))
        Dim abc = SerializedTables.StockTable.Select("Ticker = 'ABC'").Single
        Assert.Equal("ABC Corp", abc("Name"))
        Assert.Equal(12.5D, CDec(abc("Price")))
        Assert.Equal("New Co", SerializedTables.StockTable.Select("Ticker = 'NEW'").Single()("Name"))
    End Sub

    <Fact>
    Public Sub AMalformedLineOfASecuritiesCsvIsLoggedAsReadAndTheRestImported()
        Clear()
        ' The first and third lines put text straight after a closing quote. These lines must be
        ' written to the main log as they stand, while the well-formed line between them is still
        ' imported.
        Dim csv = TempFile("stocks.csv", """BAD""x,Bad Co,000000BAD", "GOOD,Good Co,000000GOOD,2", """WORSE""y,Worse Co,000000WRS")
        ImportSecuritiesCsv(csv)
        Dim log = OnUI(Function() Program.TextBox1.Text)
        Assert.Contains("""BAD""x,Bad Co,000000BAD", log)
        Assert.Contains("""WORSE""y,Worse Co,000000WRS", log)
        Assert.DoesNotContain("GOOD, Good Co", log)
        Assert.Equal("Good Co", SerializedTables.StockTable.Select("Ticker = 'GOOD'").Single()("Name"))
    End Sub

    <Fact>
    Public Sub APriceDateIsEditedInTheSecurityDetailsAnEmptyOneToo()
        Clear()
        OnUI(Sub()
                 ' Rows.Add fills the columns in table order: ticker, name, CUSIP, price and price
                 ' date. One row is given a date and the other DBNull.
                 SerializedTables.StockTable.Rows.Add("DTD", "Dated Co", "000000DTD", 1D, #1/31/2024#)
                 SerializedTables.StockTable.Rows.Add("NOD", "Undated Co", "000000NOD", 1D, DBNull.Value)
             End Sub)
        Dim editorText As String = Nothing
        Answering(Sub(f)
                      If TypeOf f Is Stocks Then
                          Dim grid = DirectCast(f, Stocks).DataGridView1
                          Dim dateCell = Function(ticker As String) grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Ticker").Value) = ticker).Cells("PriceDate")
                          EditCell(dateCell("DTD"), "2/14/2024")
                          ' The empty cell's editor does not show the date edited before.
                          grid.CurrentCell = dateCell("NOD")
                          grid.BeginEdit(True)
                          editorText = grid.EditingControl.Text
                          grid.EditingControl.Text = "2/15/2024"
                          grid.EndEdit()
                          Click(f, "OK")
                      End If
                  End Sub, Sub() Program.SecurityDetailsToolStripMenuItem.PerformClick())
        Assert.DoesNotContain("2/14/2024", editorText)
        Assert.Equal(#2/14/2024#, SerializedTables.StockTable.Select("Ticker = 'DTD'").Single()("PriceDate"))
        Assert.Equal(#2/15/2024#, SerializedTables.StockTable.Select("Ticker = 'NOD'").Single()("PriceDate"))
    End Sub

    ''' <summary>
    ''' F4 on the Stocks dialog asks for a purge. ABC is used by the grid's rows, so the purge is
    ''' refused with a box titled "Error purging securities.", and the securities table keeps its
    ''' one row.
    ''' </summary>
    <Fact>
    Public Sub APurgeIsRefusedWhileTheGridUsesASecurity()
        ImportABC()
        Dim refusal As String = Nothing
        Answering(Sub(f)
                      If TypeOf f Is Stocks Then
                          ' Press raises OnKeyDown through reflection, so the form's own key
                          ' handling runs as for a real key press.
                          Press(f, Keys.F4)
                          Click(f, "OK")
                      Else
                          refusal = f.Text
                          Click(f, "OK")
                      End If
                  End Sub, Sub() Program.SecurityDetailsToolStripMenuItem.PerformClick())
        Assert.Equal("Error purging securities.", refusal)
        Assert.Single(SerializedTables.StockTable.Rows)
    End Sub

    <Fact>
    Public Sub HelpShowsTheHelpTextWithItsHeadingsStyled()
        Dim bold As Boolean
        Answering(Sub(f)
                      Dim box = DirectCast(f, Investment_OFX_Writer.Help).RichTextBox1
                      ' Find selects the matched heading, so SelectionFont reports that heading's
                      ' font.
                      box.Find("3. The File Settings", RichTextBoxFinds.MatchCase)
                      bold = box.SelectionFont.Bold
                      ' Closing the Help form lets the menu click return, which ends Answering.
                      f.Close()
                  End Sub, Sub() Program.HelpToolStripMenuItem.PerformClick())
        Assert.True(bold)
    End Sub
End Class

Public Class ScriptsDialogTests
    ''' <summary>
    ''' The dialog's grid field and its cell-click handler are private, so both are reached by
    ''' reflection. A click in column 5 of the row whose column 1 holds the tag toggles whether that
    ''' script's button is shown, and OK keeps the change.
    ''' </summary>
    Private Shared Sub ToggleInScriptsDialog(tag As String)
        Answering(Sub(f)
                      If TypeOf f Is Scripts Then
                          Dim grid = DirectCast(f.GetType.GetField("_DataGridView1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), DataGridView)
                          Dim row = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(1).Value) = tag)
                          f.GetType.GetMethod("DataGridView1_CellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {grid, New DataGridViewCellEventArgs(5, row.Index)})
                          Click(f, "OK")
                      End If
                  End Sub, Sub() Program.DownloadsToolStripMenuItem.PerformClick())
    End Sub

    ''' <summary>
    ''' The script starts hidden. The first toggle must show it after a restart, proving the choice
    ''' is saved. The second toggle hides the toolbar button at once, and a restart must keep it
    ''' hidden.
    ''' </summary>
    <Fact>
    Public Sub ShowAndHideAScriptsButtonAndRememberIt()
        Assert.False(LoadScript("DodgeAndCox").Available)
        ToggleInScriptsDialog("Dodge And Cox")
        Restart()
        Assert.True(LoadScript("DodgeAndCox").Available)
        ToggleInScriptsDialog("Dodge And Cox")
        Assert.False(OnUI(Function() Program.ToolStrip1.Items.OfType(Of ToolStripButton).Single(Function(b) CStr(b.Tag) = "Dodge And Cox").Available))
        Restart()
        Assert.False(LoadScript("DodgeAndCox").Available)
    End Sub
End Class
