' Imports a Pershing transaction export from an Excel workbook into the caller's transaction
' DataTable, and adds the securities it mentions to a stock DataTable. Gettrans asks the user for
' a file and first tries ParseNoDriverExcel, which reads the .xlsx package directly through
' NoDriverExcel and GetColumnIndex. Only when that returns False does Gettrans read the first
' sheet through the ACE OLE DB provider via GetData and map columns from one of several fixed
' header layouts. Both paths look up the account's currency in a per-user JSON file; for a new
' account they ask through CurrencyDialog, fed by GetCurrencies, and save the answer. Each dated
' row then becomes one output row with action, FITID, memo, units, fees, price and total, and the
' distinct securities go to UpdateStockTable at the end. Rows that throw are grouped by message
' and shown in a message box, and currencyCulture is cleared once the rows of a file have been
' processed.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
''' <summary>
''' Implements IDynamic through GetButton, which builds the toolbar button, and Gettrans, which runs
''' a whole import; the private functions below exist only to serve Gettrans.
''' </summary>
Public Class Pershing
    Implements IDynamic
    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Matches from the start of the text for up to 32 characters, and stops earlier at a line feed
    ''' since "." does not match one; both parsers use it to shorten the memo text.
    ''' </summary>
    Private ReadOnly limit_32 As New Regex(".{0,32}")
    ''' <summary>
    ''' Maps an ISO currency code to a culture. It is filled by GetCurrencies and cleared after each
    ''' import; numbers are parsed en-US whatever the currency.
    ''' </summary>
    Private ReadOnly currencyCulture As New Dictionary(Of String, CultureInfo)
    '¯\_(ツ)_/¯ trial and error to find out the needed format in regards to differences between Pershing platfrom formats and codes
    Public Structure StockID
        Implements IEquatable(Of StockID)
        ''' <summary>
        ''' Describes one security collected during an import and handed to UpdateStockTable. Both
        ''' parsers put the same Security ID text in xTicker and xName, take xCUSIP from the Cusip
        ''' column, and leave xPrice and xPriceDate at their defaults.
        ''' </summary>
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String
        ''' <summary>
        ''' Two entries are equal only when the other's price date is strictly earlier than this
        ''' one's and the ticker and name match; the CUSIP is compared as well only when both sides
        ''' have one.
        ''' </summary>
        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            ' A missing CUSIP on either side drops the CUSIP test instead of comparing Nothing
            ' with a value.
            If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xName.Equals(other.xName)
            Else
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xCUSIP.Equals(other.xCUSIP) AndAlso xName.Equals(other.xName)
            End If
        End Function
    End Structure

    ''' <summary>
    ''' Reads the workbook through NoDriverExcel and fills retTable. It returns False only when the
    ''' package cannot be read or no row begins with Date, and that False tells Gettrans to try the
    ''' OLE DB path. Once a header is found it returns True even when no transaction was loaded, so
    ''' the OLE DB path is not tried in that case.
    ''' </summary>
    Private Function ParseNoDriverExcel(filePath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
        Dim payload = NoDriverExcel(filePath)
        If Not payload.Item1 Then
            Return False
        End If
        ' Positions in each row array count from column B, because NoDriverExcel drops column A.
        ' The header is the first row whose first kept cell starts with Date, in any letter case.
        Dim headerRow = payload.Item2.Where(Function(r) r(0).StartsWith("Date", StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
        If headerRow Is Nothing Then
            Console.WriteLine("Header row not found in the Excel file.")
            Return False
        End If
        ' Map headers to indices
        Dim headerIndices As New Dictionary(Of String, Integer)
        ' Each header text maps to its first position in the header row, and Type is stored as
        ' Account Type to match the key used by the other path. A repeated header text, including
        ' two blank cells padded in as empty strings, makes Add throw; this loop is outside any
        ' Try, so that exception leaves this method and Gettrans.
        For Each header As String In headerRow
            headerIndices.Add(If(header.Equals("Type"), "Account Type", header), Array.IndexOf(headerRow, header))
        Next
        Dim csDict As New Dictionary(Of String, String)
        Dim symbol As String = String.Empty

        ' Everything in this block is best effort. A failure to read or write the JSON file, or
        ' inside the dialog, lands in the empty Catch and leaves symbol at whatever it held, which
        ' is an empty string if the failure came before it was set. tBox.Tag is then also left
        ' unset.
        Try
            Dim userAppDataPath As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
            ' Combine the path with your configuration file name
            Dim currencyJson As String = IO.Path.Combine(userAppDataPath, "Pershing")
            If Not Directory.Exists(currencyJson) Then
                Directory.CreateDirectory(currencyJson).Refresh()
            End If
            currencyJson = IO.Path.Combine(currencyJson, "pershing.json")
            Dim currencySerializer As New DataContractJsonSerializer(GetType(Dictionary(Of String, String)))
            If File.Exists(currencyJson) Then
                ' The file text is copied into a memory stream through a StreamWriter, which
                ' writes UTF-8. The stream is then rewound to position 0 before the serializer
                ' reads it; without the reset, ReadObject would start at the end of the stream and
                ' find nothing.
                Using msF As New MemoryStream()
                    Using msW As New StreamWriter(msF)
                        msW.Write(File.ReadAllText(currencyJson))
                        msW.Flush()
                        msF.Position = 0
                        csDict = CType(currencySerializer.ReadObject(msF), Dictionary(Of String, String))
                    End Using
                End Using
            End If
            ' The account id is the text after the last colon in the first cell of the first row
            ' starting with Account. A cell without a colon yields the whole cell, and a file with
            ' no such row uses the literal 1234567890. For example, a cell "Account: 12AB" gives
            ' "12AB".
            Dim accountRow = payload.Item2.Where(Function(r) r(0).StartsWith("Account", StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
            Dim acid As String = If(accountRow IsNot Nothing AndAlso accountRow.Length > 0, accountRow(0).Split(":").Last.Trim(), "1234567890")
            acid = acid.Trim
            ' The Tag is set to AC: followed by the id. An id that is empty after trimming is
            ' replaced by the literal here only, so acid itself stays empty for the dictionary
            ' lookup below.
            tBox.Tag = $"AC:{If(String.IsNullOrEmpty(acid), "1234567890", acid)}"

            ' A known account reuses its saved code without asking. A new account prompts once and
            ' gets USD when the dialog returns no selection, and the whole dictionary is then
            ' written back with the new entry. The code also becomes the default value of
            ' retTable's Currency column, so any new row of that table starts with it.
            If csDict.ContainsKey(acid) Then
                symbol = csDict.Item(acid)
                retTable.Columns("Currency").DefaultValue = symbol
            Else
                Using ccDialog As New CurrencyDialog()
                    ' GetCurrencies also fills currencyCulture as it runs; that dictionary is
                    ' cleared again at the end of this method.
                    ccDialog.currencies = GetCurrencies()
                    ccDialog.ShowDialog()
                    symbol = If(ccDialog.SelectedCurrency, "USD")
                End Using
                retTable.Columns("Currency").DefaultValue = symbol
                csDict.Add(acid, symbol)
                ' File.Create truncates an existing file, so this write replaces the earlier JSON
                ' with the full updated dictionary.
                Using fs As FileStream = File.Create(currencyJson)
                    currencySerializer.WriteObject(fs, csDict)
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Pershing's numbers are en-US whatever the account's currency, on the first import of an
        ' account as on later ones.
        Dim currentCulture As CultureInfo = New CultureInfo("en-US")
        ' Holds the securities seen in this file, one per distinct Security ID text, for
        ' UpdateStockTable once every row has been read.
        Dim dStockList As List(Of StockID) = New List(Of StockID)
        Dim ErrorBuilder As StringBuilder = New StringBuilder
        ' eCountDict counts errors by message so that each distinct message is reported once;
        ' tDateDCount counts rows per trade date so that FITIDs can be numbered.
        Dim eCountDict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim tDateDCount As Dictionary(Of Date, Integer) = New Dictionary(Of Date, Integer)

        Dim rowNew As DataRow = Nothing
        Dim tDate As Date = Nothing, sDate As Date = Nothing

        ' Process data rows
        Dim dataRows = payload.Item2.Where(Function(r) payload.Item2.IndexOf(r) > payload.Item2.IndexOf(headerRow)).ToList()
        For Each ro As String() In dataRows
            Try
                'WELTETIX-291 filter out unsettled transactions
                If Date.TryParse(ro(headerIndices("Date")), tDate) Then
                    ' The per-date counter is raised before the row is built, so a row that later
                    ' throws still uses up a number. The counter becomes the last three digits of
                    ' the FITID: the third row on a given trade date gets FITID, then the eight
                    ' yyyyMMdd digits, then 003. Past 999 rows on one day the suffix grows to four
                    ' digits.
                    If tDateDCount.ContainsKey(tDate) Then
                        tDateDCount(tDate) += 1
                    Else
                        tDateDCount.Add(tDate, 1)
                    End If
                    ' rowNew is filled field by field and is added to retTable only after every
                    ' parse has succeeded. Memo takes the first 32 characters of Details, or of
                    ' Activity Description or position 4 when Details is missing, and a Stock
                    ' Split Received activity sets FundAcc to IN.
                    rowNew = retTable.NewRow()
                    rowNew.Item("tDate") = tDate.ToShortDateString

                    ' Handle settlement date
                    If headerIndices.ContainsKey("Settlement Date") AndAlso Not String.IsNullOrEmpty(ro(headerIndices("Settlement Date"))) Then
                        ' Only text in the "MMM d, yyyy" form matches, with en-US month names. A
                        ' settlement cell that the reader already turned into a short date
                        ' matches neither pattern, so the trade date is used instead.
                        If Date.TryParseExact(ro(headerIndices("Settlement Date")), {"MMM d, yyyy", "MMM dd, yyyy"}, currentCulture, DateTimeStyles.None, sDate) Then
                            rowNew.Item("sDate") = sDate.ToShortDateString
                        Else
                            rowNew.Item("sDate") = tDate.ToShortDateString
                        End If
                    Else
                        rowNew.Item("sDate") = tDate.ToShortDateString
                    End If

                    rowNew.Item("Currency") = symbol
                    ' Ticker gets the Security ID text, which is an empty string when the cell is
                    ' blank, and an empty ticker never earns the _X marker.
                    If Not IsDBNull(ro(headerIndices("Security ID"))) Then rowNew.Item("Ticker") = ro(headerIndices("Security ID"))
                    ' Handle actions and tickers
                    ' Actual X tickers.
                    Dim markX As String = If(Not IsDBNull(ro(headerIndices("Security ID"))) AndAlso
                        CStr(rowNew.Item("Ticker")).Length = 5 AndAlso
                        CStr(rowNew.Item("Ticker")).EndsWith("X", StringComparison.OrdinalIgnoreCase),
                        "_X", String.Empty)

                    ' constN is the trimmed activity text plus the _X marker, which is set by a
                    ' five-character Security ID ending in X in either case. For example, ticker
                    ' ABCDX with activity "Buy 10" gives the action Buy_X, while "Dividend
                    ' Received" on the same ticker gives "Dividend Received_X".
                    Dim constN As String = $"{ro(headerIndices("Activity Description")).Trim}{markX}"

                    ' Any activity starting with Buy or Sell, case-sensitive, collapses to a bare
                    ' Buy or Sell plus the marker and drops the rest of its text; every other
                    ' activity keeps its full text.
                    If constN.StartsWith("Buy") Then
                        rowNew.Item("Action") = $"Buy{markX}"
                    ElseIf constN.StartsWith("Sell") Then
                        rowNew.Item("Action") = $"Sell{markX}"
                    ElseIf constN.StartsWith("YOUR ASSET TRANSFERRED") Then
                        ' A transfer row with a blank Security ID is marked as cash with a -CASH
                        ' suffix. Position 2 is used when the header has no Security ID column.
                        If String.IsNullOrWhiteSpace(ro(If(headerIndices.ContainsKey("Security ID"), headerIndices("Security ID"), 2))) Then
                            rowNew.Item("Action") = $"{constN}-CASH"
                        Else
                            rowNew.Item("Action") = $"{constN}{markX}"
                        End If
                    Else
                        rowNew.Item("Action") = $"{constN}{markX}"
                    End If
                    ' WELTETIX-247 keep track of the original action for further manipulation in the memo
                    rowNew.Item("OAction") = rowNew.Item("Action")

                    ' WELTETIX-561 modified to avoid double FITIDs on same day transaction by appending a daily sequence based on tDate
                    rowNew.Item("FITID") = $"FITID{CDate(rowNew.Item("tDate")):yyyyMMdd}{tDateDCount(tDate):000}"

                    ' WELTETIX-293 cleanup duplicated information
                    rowNew.Item("Memo") = limit_32.Match(ro(If(headerIndices.ContainsKey("Details"), headerIndices("Details"), If(headerIndices.ContainsKey("Activity Description"), headerIndices("Activity Description"), 4))))
                    'WELTETIX-218 indicate stock splits
                    If ro(headerIndices("Activity Description")).Trim.Equals("Stock Split Received") Then rowNew.Item("FundAcc") = "IN"

                    ' Parse numerical fields
                    rowNew.Item("Units") = Math.Abs(Double.Parse(ro(If(headerIndices.ContainsKey("Quantity"), headerIndices("Quantity"), 8)), NumberStyles.Any, currentCulture))
                    'WELTETIX-201 Use Fee instead of Principal.
                    ' Units, Fees and Total keep only the magnitude. NumberStyles.Any accepts
                    ' currency signs, grouping and parentheses: "($1,234.50)" parses as -1234.5
                    ' under en-US and is stored as 1234.5. Position 11 is used when the header has
                    ' no fee column.
                    rowNew.Item("Fees") = Math.Abs(Double.Parse(ro(If(headerIndices.ContainsKey("Commission / Fees"), headerIndices("Commission / Fees"), 11)), NumberStyles.Any, currentCulture))

                    ' Handle price
                    If constN.StartsWith("Buy") OrElse constN.StartsWith("Sell") Then
                        ' For Buy and Sell, the price may come from the last word of the activity
                        ' text, which can carry more decimals than the Price column. That text is
                        ' used only when it rounds to exactly the Price value at two decimals:
                        ' with text ending 12.3456 and Price 12.35 the row gets "12.3456", while
                        ' Price 12.30 makes the Price column win.
                        If headerIndices.ContainsKey("Activity Description") Then
                            Dim tempPrice As Double = Double.Parse(ro(headerIndices("Price")), NumberStyles.Any, currentCulture)
                            Dim pText As String = ro(If(headerIndices.ContainsKey("Activity Description"), headerIndices("Activity Description"), 4)).Trim.Split(" "c).Last
                            Dim tPrice As Double
                            ' IsNumeric applies the current culture and TryParse repeats the test
                            ' under en-US, so both must accept the word; a trailing word such as
                            ' "shares" fails and the Price column is used.
                            If IsNumeric(pText) AndAlso Double.TryParse(pText, NumberStyles.Any, currentCulture, tPrice) Then
                                If Math.Round(tPrice, 2).Equals(tempPrice) Then
                                    rowNew.Item("Price") = pText
                                Else
                                    rowNew.Item("Price") = Double.Parse(ro(If(headerIndices.ContainsKey("Price"), headerIndices("Price"), 9)), NumberStyles.Any, currentCulture)
                                End If
                            Else
                                rowNew.Item("Price") = Double.Parse(ro(If(headerIndices.ContainsKey("Price"), headerIndices("Price"), 9)), NumberStyles.Any, currentCulture)
                            End If
                        End If
                    Else
                        rowNew.Item("Price") = Double.Parse(ro(If(headerIndices.ContainsKey("Price"), headerIndices("Price"), 9)), NumberStyles.Any, currentCulture)
                    End If
                    ' Dividend rows still need a parsable Price cell, because the parse above runs
                    ' first; only after it succeeds is the price forced to 0.
                    If ro(headerIndices("Activity Description")).Equals("Cash Dividend Received") Then
                        rowNew.Item("Price") = 0
                    End If

                    ' Total is the magnitude of Net Amount. An empty Quantity, Fees, Price or Net
                    ' Amount cell makes Double.Parse throw, so the row never reaches Rows.Add and
                    ' its error is logged below instead.
                    rowNew.Item("Total") = Math.Abs(Double.Parse(ro(headerIndices("Net Amount")), NumberStyles.Any, currentCulture))

                    retTable.Rows.Add(rowNew)

                    ' Each distinct Security ID text is collected once. Its CUSIP comes from the
                    ' Cusip column or position 17, and ElementAtOrDefault gives Nothing when the
                    ' row is shorter than that, which UpdateStockTable treats as having no CUSIP.
                    If Not String.IsNullOrWhiteSpace(ro(If(headerIndices.ContainsKey("Security ID"), headerIndices("Security ID"), 2))) Then
                        ' Used to update stock table
                        If Not dStockList.Any(Function(x) x.xTicker = ro(If(headerIndices.ContainsKey("Security ID"), headerIndices("Security ID"), 2))) Then
                            Dim secID As String = ro(If(headerIndices.ContainsKey("Security ID"), headerIndices("Security ID"), 2))
                            If Not IsDBNull(secID) Then
                                dStockList.Add(New StockID With {
                                    .xTicker = secID,
                                    .xName = secID,
                                    .xCUSIP = ro.ElementAtOrDefault(If(headerIndices.ContainsKey("Cusip"), headerIndices("Cusip"), 17))
                                })
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors are grouped by message text. Each message is appended only once, together
                ' with the values of rowNew, which is the row being built or, when the failure
                ' came before NewRow, the previously built row.
                If eCountDict.ContainsKey(ex.Message) Then eCountDict(ex.Message) += 1 Else eCountDict.Add(ex.Message, 1)
                If eCountDict(ex.Message) = 1 Then
                    ErrorBuilder.Append($"Add row: {ex.Message} => {String.Join(", ", rowNew.ItemArray)}{vbCrLf}")
                End If
            End Try
        Next

        ' With no rows loaded, the user sees either a plain notice or the collected errors, and
        ' the method still returns True, so Gettrans does not go on to OLE DB. Stocks are updated
        ' only when at least one row was added.
        If retTable.Rows.Count = 0 Then
            If ErrorBuilder.Length = 0 Then
                MessageBox.Show($"No transactions were loaded from the file.", "No data loaded", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{ErrorBuilder}", "Error loading transactions", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            If ErrorBuilder.Length > 0 Then MessageBox.Show($"Issues logged while processing some rows:{vbCrLf}{vbCrLf}{ErrorBuilder}" & vbCrLf, "Issues encountered", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If dStockList.Count > 0 Then UpdateStockTable(stockTable, dStockList.Distinct.ToList, tBox)
        End If
        ' Cleanup
        ErrorBuilder.Clear()
        ' currencyCulture was filled only if the currency dialog ran; clearing it keeps one
        ' import's entries from carrying over into the next.
        currencyCulture.Clear()
        dStockList.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Reads the first worksheet of an .xlsx package with ZipArchive and XmlDocument, without any
    ''' database driver, and returns each row as an array of cell strings. Any exception, such as
    ''' from an older .xls file that is not a zip package, is caught and returned as Success False
    ''' with Data set to Nothing.
    ''' </summary>
    Private Function NoDriverExcel(filePath As String) As (Success As Boolean, Data As List(Of String()), AccountID As String, Message As String)
        Try
            Dim result As New List(Of String())
            Dim accid As String = String.Empty
            Using archive As ZipArchive = ZipFile.OpenRead(filePath)
                ' formatsDict maps a cell style index, held as the text found in a cell's s
                ' attribute, to the numFmtId of the xf at that position under cellXfs, since cells
                ' refer to cellXfs entries by their position.
                Dim formatsDict As New Dictionary(Of String, Integer)()
                Dim builtInFormats As New HashSet(Of String)()
                ' Read styles.xml to get cell formats
                Dim stylesEntry As ZipArchiveEntry = archive.GetEntry("xl/styles.xml")
                If stylesEntry IsNot Nothing Then
                    Dim stylesDoc As New XmlDocument()
                    stylesDoc.Load(stylesEntry.Open())
                    Dim cellXfs = stylesDoc.GetElementsByTagName("cellXfs")
                    If cellXfs.Count > 0 Then
                        Dim xfs As XmlNodeList = CType(cellXfs(0), XmlElement).GetElementsByTagName("xf")
                        For i = 0 To xfs.Count - 1
                            Dim xf = CType(xfs(i), XmlElement)
                            Dim numFmtId As Integer
                            If Integer.TryParse(xf.GetAttribute("numFmtId"), numFmtId) Then
                                formatsDict(i.ToString()) = numFmtId
                            End If
                        Next
                    End If
                End If
                ' Read shared strings
                Dim sharedStrings As New List(Of String)
                ' Shared strings are kept in file order, because cells of type s refer to them by
                ' position. The text of each si is the join of all its t elements, so rich text
                ' runs come back as one string.
                Dim sharedStringsEntry As ZipArchiveEntry = archive.GetEntry("xl/sharedStrings.xml")
                If sharedStringsEntry IsNot Nothing Then
                    Dim sharedStringsDoc As New XmlDocument()
                    sharedStringsDoc.Load(sharedStringsEntry.Open())
                    For Each si As XmlElement In sharedStringsDoc.GetElementsByTagName("si")
                        Dim text As String = ""
                        For Each t As XmlElement In si.GetElementsByTagName("t")
                            text += t.InnerText
                        Next
                        sharedStrings.Add(text)
                    Next
                End If
                ' Read worksheet data
                Dim sheetEntry As ZipArchiveEntry = archive.GetEntry("xl/worksheets/sheet1.xml")
                ' Only the part named sheet1.xml is read. If the package has no such part, opening
                ' it throws and the catch below reports failure.
                Dim sheetDoc As New XmlDocument()
                sheetDoc.Load(sheetEntry.Open())
                Dim ns As New XmlNamespaceManager(sheetDoc.NameTable)
                ' The row and cell elements sit in the spreadsheetml default namespace, so XPath
                ' needs that namespace bound to a prefix; without it the x: queries would find
                ' nothing.
                ns.AddNamespace("x", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")

                Dim rowNodes As XmlNodeList = sheetDoc.SelectNodes("//x:row", ns)
                For Each rowNode As XmlNode In rowNodes
                    Dim rowContent As New List(Of String)()
                    Dim cellNodes As XmlNodeList = rowNode.SelectNodes("x:c", ns)
                    ' Empty columns can be missing from the XML, so expectedCellIndex tracks the
                    ' next column and blank strings are inserted until the cell's own column is
                    ' reached; a row holding only A1 and D1 gets empty strings for B and C.
                    ' Missing cells after the last stored one are not added, so a row can be
                    ' shorter than the header, and an index past its end throws inside the
                    ' caller's per-row Try.
                    Dim expectedCellIndex = 0
                    For Each cellNode As XmlElement In cellNodes
                        Dim cellReference As String = cellNode.GetAttribute("r")  ' e.g., "A1"
                        Dim currentCellIndex As Integer = GetColumnIndex(cellReference)
                        ' Add blank cells for any skipped columns
                        While expectedCellIndex < currentCellIndex
                            rowContent.Add("") ' Add blank cell
                            expectedCellIndex += 1
                        End While
                        ' The t attribute picks where the value comes from. s is an index into
                        ' sharedStrings, and an index out of range gives an empty string;
                        ' inlineStr joins the cell's own t elements; anything else takes v as
                        ' written, or Nothing when v is absent.
                        Dim cellType As String = cellNode.GetAttribute("t")
                        Dim cellStyleIndex As String = cellNode.GetAttribute("s")
                        Dim cellValue As String = ""
                        If cellType = "s" Then  ' Shared string
                            Dim vNode As XmlNode = cellNode.SelectSingleNode("x:v", ns)
                            If vNode IsNot Nothing Then
                                Dim sstIndex As Integer = Integer.Parse(vNode.InnerText)
                                cellValue = If(sstIndex < sharedStrings.Count, sharedStrings(sstIndex), "")
                            End If
                        ElseIf cellType = "inlineStr" Then  ' Inline string (rare)
                            For Each t As XmlElement In cellNode.GetElementsByTagName("t")
                                cellValue += t.InnerText
                            Next
                        Else
                            Dim vNode As XmlNode = cellNode.SelectSingleNode("x:v", ns)
                            cellValue = vNode?.InnerText  ' Numeric or other types
                        End If
                        ' Format the cell based on style, for example, if it's a date
                        If formatsDict.ContainsKey(cellStyleIndex) Then
                            ' A cell whose style uses one of the listed number format ids and
                            ' holds a number is turned into a short date string in the current
                            ' culture through the OLE Automation serial. Text that does not parse
                            ' as a number, or a cell without a style attribute, is left unchanged.
                            Dim numFmt As Integer = formatsDict(cellStyleIndex)
                            ' Check for built-in date formats (numFmt between 14 and 22 are usually dates)
                            If (numFmt >= 14 AndAlso numFmt <= 22) OrElse numFmt = 164 Then
                                ' Convert to date if it matches a date format
                                Dim dateValue As Double
                                If Double.TryParse(cellValue, dateValue) Then
                                    cellValue = DateTime.FromOADate(dateValue).ToShortDateString()
                                End If
                            End If
                        End If

                        ' Interpolation turns a Nothing value into an empty string, so every
                        ' stored cell is a String.
                        rowContent.Add($"{cellValue}")
                        expectedCellIndex += 1  ' Move to the next expected cell

                    Next
                    If rowContent.Count > 0 Then
                        ' accid takes the text after the last colon of an Account row's column A,
                        ' read before that column is dropped.
                        If rowContent(0).StartsWith("Account") Then accid = rowContent(0).Split(":").Last.Trim
                        ' Column A is dropped from every row, so every cell position and every
                        ' "Date" or "Account" prefix check in the caller counts from column B. A
                        ' row with cells only in column A is left out.
                        If rowContent.Count > 1 Then result.Add(rowContent.Skip(1).ToArray)
                    End If
                Next
            End Using
            Return (True, result, accid, "XLSX file read successfully.")
        Catch ex As Exception
            Return (False, Nothing, String.Empty, $"Error reading XLSX file: {ex.Message}")
        End Try
    End Function

    ' Helper function to convert Excel column letters to index (A, B, C, ... to 0-based index)
    Private Function GetColumnIndex(cellRef As String) As Integer
        ' Letters are read as base-26 digits with A as 1, and the row digits are ignored: AB12
        ' gives 1, then 1*26+2 = 28, which is returned as 27. A reference with no letters returns
        ' -1.
        Dim columnIndex As Integer = 0
        For Each ch As Char In cellRef.ToUpper().Where(AddressOf Char.IsLetter)
            columnIndex = columnIndex * 26 + (Asc(ch) - Asc("A") + 1)
        Next
        Return columnIndex - 1 ' Convert to 0-based index
    End Function

    ''' <summary>
    ''' Builds a fixed 140 by 40 image-only button. btName becomes its Text, which the Image display
    ''' style does not draw, and Name and Tag are both Pershing.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {
            .AutoSize = False,
            .Size = New Size(140, 40),
            .Name = "Pershing",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.pershing,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Pershing"
        }
    End Function

    ''' <summary>
    ''' Runs one import. The user picks a file, retTable is emptied only after the dialog is
    ''' confirmed, and ParseNoDriverExcel is tried first; only when it returns False does the OLE DB
    ''' path below run. Cancelling returns False without touching retTable, and the fpath argument
    ''' is always replaced by the chosen file name.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        Using ofd As New OpenFileDialog()
            ofd.FileName = Nothing
            ofd.Filter = "Pershing Excel Files|*.xls;*.xlsx;*.xlsm"
            ofd.Title = "Select Pershing Excel File"
            If ofd.ShowDialog() <> DialogResult.OK Then
                Return False
            End If
            fpath = ofd.FileName
            retTable.Rows.Clear()
        End Using
        If ParseNoDriverExcel(fpath, retTable, stockTable, tBox) Then Return True
        'Potentially useful if the Microsoft query driver is available
        Dim ErrorBuilder As StringBuilder = New StringBuilder
        Dim tDate As Date = Nothing, sDate As Date = Nothing
        Dim dStockList As List(Of StockID) = New List(Of StockID)
        'decided to cut off at 32 characters, extra caracters will generate an error at upload else
        Dim oleTable As New DataTable
        ' GetData fills oleTable from the first sheet with HDR=YES, so the sheet's first row
        ' becomes the column names and is not a data row. The real header is searched for among
        ' the rows below it.
        Dim dataStart As (success As Boolean, message As String) = GetData(fpath, oleTable)

        If Not dataStart.success Then
            MessageBox.Show(dataStart.message, "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        'WELTETIX-118 Alter the search of the idx to avoid problems with merged cells over the data table header
        Dim headRow As DataRow = oleTable.Rows.Cast(Of DataRow)() _
                            .Where(Function(x) x.ItemArray().Contains("Activity Description") AndAlso
                                       (x.ItemArray().Contains("Account Type") OrElse x.ItemArray().Contains("Type"))) _
                            .FirstOrDefault()

        ' headRow is the first row whose values include Activity Description and either Account
        ' Type or Type, compared as whole cell values; a file with no such row is rejected.
        If IsNothing(headRow) Then
            MessageBox.Show($"Unable to detect expected transactions' header. Ensure you have a Pershing excel file.", "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' accountRow is the first row with any non-empty cell that starts with Account.
        Dim accountRow As DataRow = oleTable.Rows.Cast(Of DataRow)() _
                            .Where(Function(x) Not IsNothing(x.ItemArray.Where(Function(w) Not IsDBNull(w) AndAlso CStr(w).StartsWith("Account")).FirstOrDefault())).FirstOrDefault()

        ' The id is taken from column 0, or from column 1 when column 0 is empty, as the text
        ' after the last colon. With no account row, the literal ":1234567890" splits to
        ' 1234567890.
        Dim acid As String = If(IsNothing(accountRow), ":1234567890", CStr(If(IsDBNull(accountRow.ItemArray(0)), accountRow.ItemArray(1), accountRow.ItemArray(0)))).Split(":").Last.Trim
        If String.IsNullOrEmpty(acid) Then acid = "1234567890"
        Dim csDict As New Dictionary(Of String, String)
        Dim symbol As String = String.Empty
        ' Uses the same per-account currency lookup and save as ParseNoDriverExcel, and swallows
        ' failures the same way.
        Try
            Dim userAppDataPath As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
            ' Combine the path with your configuration file name
            Dim currencyJson As String = IO.Path.Combine(userAppDataPath, "Pershing")
            If Not Directory.Exists(currencyJson) Then
                Directory.CreateDirectory(currencyJson).Refresh()
            End If
            currencyJson = IO.Path.Combine(currencyJson, "pershing.json")
            Dim currencySerializer As New DataContractJsonSerializer(GetType(Dictionary(Of String, String)))
            If File.Exists(currencyJson) Then
                Using msF As New MemoryStream()
                    Using msW As New StreamWriter(msF)
                        msW.Write(File.ReadAllText(currencyJson))
                        msW.Flush()
                        msF.Position = 0
                        csDict = CType(currencySerializer.ReadObject(msF), Dictionary(Of String, String))
                    End Using
                End Using
            End If
            If csDict.ContainsKey(acid) Then
                symbol = csDict.Item(acid)
                retTable.Columns("Currency").DefaultValue = symbol
            Else
                Using ccDialog As New CurrencyDialog()
                    ccDialog.currencies = GetCurrencies()
                    ccDialog.ShowDialog()
                    symbol = If(ccDialog.SelectedCurrency, "USD")
                End Using
                retTable.Columns("Currency").DefaultValue = symbol
                csDict.Add(acid, symbol)
                Using fs As FileStream = File.Create(currencyJson)
                    currencySerializer.WriteObject(fs, csDict)
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Here the Tag is set after the Try, so it is set even when the currency block failed.
        tBox.Tag = $"AC:{acid}"
        Dim currentCulture As CultureInfo = New CultureInfo("en-US")

        Dim hIDX As New Dictionary(Of String, Integer)

        ' When column 0 of the header is empty, the header starts one column to the right and the
        ' column map comes from a fixed name list instead of the header's own cells: each name
        ' maps to its position in the list plus 1. With the list that includes Account, Security
        ' ID is at list position 4 and therefore at column 5.
        If IsDBNull(headRow.ItemArray(0)) Then
            ' WELTETIX-239 Alter the stock id to verify the nickname account
            If headRow.ItemArray().Contains("Account Nickname") OrElse IsDBNull(headRow.ItemArray(6)) Then
                ' WELTETIX-281 verify the account id is in the header, 
                If headRow.ItemArray().Contains("Account") Then
                    ' The same list is written twice, once for the loop and once for IndexOf, so
                    ' both copies must change together; Type is stored under the key Account Type.
                    For Each colName As String In {
                        "Date",
                        "Account",
                        "Type",
                        "Account Nickname",
                        "Security ID",
                        "Activity Description",
                        "Net Amount",
                        "Details",
                        "Trade Date",
                        "Quantity",
                        "Price",
                        "Principal",
                        "Commission / Fees",
                        "Settlement Date",
                        "Principal In Local Currency",
                        "Commission / Fees In Local Currency",
                        "Net Amount In Local Currency",
                        "Price In Local Currency",
                        "Cusip",
                        "Payee",
                        "Paid For",
                        "Request Reason"
                    }
                        hIDX.Add(If(colName.Equals("Type"), "Account Type", colName), Array.IndexOf(New String() {
                        "Date",
                        "Account",
                        "Type",
                        "Account Nickname",
                        "Security ID",
                        "Activity Description",
                        "Net Amount",
                        "Details",
                        "Trade Date",
                        "Quantity",
                        "Price",
                        "Principal",
                        "Commission / Fees",
                        "Settlement Date",
                        "Principal In Local Currency",
                        "Commission / Fees In Local Currency",
                        "Net Amount In Local Currency",
                        "Price In Local Currency",
                        "Cusip",
                        "Payee",
                        "Paid For",
                        "Request Reason"
                    }, colName) + 1)
                    Next
                Else
                    ' This list drops Account, so every later name sits one column further left
                    ' than in the list above.
                    For Each colName As String In {
                        "Date",
                        "Type",
                        "Account Nickname",
                        "Security ID",
                        "Activity Description",
                        "Net Amount",
                        "Details",
                        "Trade Date",
                        "Quantity",
                        "Price",
                        "Principal",
                        "Commission / Fees",
                        "Settlement Date",
                        "Principal In Local Currency",
                        "Commission / Fees In Local Currency",
                        "Net Amount In Local Currency",
                        "Price In Local Currency",
                        "Cusip",
                        "Payee",
                        "Paid For",
                        "Request Reason"
                    }
                        hIDX.Add(If(colName.Equals("Type"), "Account Type", colName), Array.IndexOf(New String() {
                            "Date",
                            "Type",
                            "Account Nickname",
                            "Security ID",
                            "Activity Description",
                            "Net Amount",
                            "Details",
                            "Trade Date",
                            "Quantity",
                            "Price",
                            "Principal",
                            "Commission / Fees",
                            "Settlement Date",
                            "Principal In Local Currency",
                            "Commission / Fees In Local Currency",
                            "Net Amount In Local Currency",
                            "Price In Local Currency",
                            "Cusip",
                            "Payee",
                            "Paid For",
                            "Request Reason"
                        }, colName) + 1)
                    Next
                End If
            Else
                ' This layout has neither Account nor Account Nickname, so Security ID is at
                ' column 3.
                For Each colName As String In {
                    "Date",
                    "Type",
                    "Security ID",
                    "Activity Description",
                    "Net Amount",
                    "Details",
                    "Trade Date",
                    "Quantity",
                    "Price",
                    "Principal",
                    "Commission / Fees",
                    "Settlement Date",
                    "Principal In Local Currency",
                    "Commission / Fees In Local Currency",
                    "Net Amount In Local Currency",
                    "Price In Local Currency",
                    "Cusip",
                    "Payee",
                    "Paid For",
                    "Request Reason"
                }
                    hIDX.Add(If(colName.Equals("Type"), "Account Type", colName), Array.IndexOf(New String() {
                        "Date",
                        "Type",
                        "Security ID",
                        "Activity Description",
                        "Net Amount",
                        "Details",
                        "Trade Date",
                        "Quantity",
                        "Price",
                        "Principal",
                        "Commission / Fees",
                        "Settlement Date",
                        "Principal In Local Currency",
                        "Commission / Fees In Local Currency",
                        "Net Amount In Local Currency",
                        "Price In Local Currency",
                        "Cusip",
                        "Payee",
                        "Paid For",
                        "Request Reason"
                    }, colName) + 1)
                Next
            End If
        Else
            ' When the header starts in column 0, its own cells name the columns. Each non-empty
            ' cell maps to its first position, and an empty cell takes the dCols name at the same
            ' position. A name seen twice, or an empty cell whose dCols name also appears in the
            ' header, makes Add throw outside any Try.
            Dim dCols As String() = {
                "Date",
                "Account Type",
                "Security ID",
                "Activity Description",
                "Net Amount",
                "Details",
                "Trade Date",
                "Quantity",
                "Price",
                "Principal",
                "Commission / Fees",
                "Settlement Date",
                "Balance Type",
                "Principal In Local Currency",
                "Commission / Fees In Local Currency",
                "Net Amount In Local Currency",
                "Price In Local Currency",
                "Cusip",
                "Payee",
                "Paid For",
                "Request Reason"
            }
            Dim colIdx As Integer = 0
            For Each colName As Object In headRow.ItemArray
                If IsDBNull(colName) Then
                    hIDX.Add(dCols(colIdx), colIdx)
                Else
                    hIDX.Add(CStr(colName), Array.IndexOf(headRow.ItemArray, colName))
                End If
                colIdx += 1
            Next
        End If

        ' Only rows after the header row are processed.
        Dim ri As Integer = oleTable.Rows.IndexOf(headRow)
        Dim oleRows As DataRow() = oleTable.Rows.Cast(Of DataRow)().Where(Function(x) oleTable.Rows.IndexOf(x) > ri).ToArray
        Dim rowNew As DataRow = Nothing
        Dim tDateDCount As Dictionary(Of Date, Integer) = New Dictionary(Of Date, Integer)
        Dim eCountDict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        For Each oleRow As DataRow In oleRows
            Try
                Dim oleRowI As Object() = oleRow.ItemArray

                'WELTETIX-291 filter out unsettled transactions
                If Date.TryParseExact(Convert.ToString(oleRowI(hIDX("Date"))), {"MMM d, yyyy", "MMM dd, yyyy"}, currentCulture, DateTimeStyles.None, tDate) Then
                    If tDateDCount.ContainsKey(tDate) Then
                        tDateDCount(tDate) += 1
                    Else
                        tDateDCount.Add(tDate, 1)
                    End If
                    rowNew = retTable.NewRow()
                    rowNew.Item("tDate") = tDate.ToShortDateString
                    ' The settlement date follows the same text rule and falls back to the trade
                    ' date when it is DBNull or does not match.
                    If hIDX.ContainsKey("Settlement Date") AndAlso
                        Not IsDBNull(oleRowI(hIDX("Settlement Date"))) AndAlso
                        Date.TryParseExact(oleRowI(hIDX("Settlement Date")), {"MMM d, yyyy", "MMM dd, yyyy"}, currentCulture, DateTimeStyles.None, sDate) Then
                        rowNew.Item("sDate") = sDate.ToShortDateString()
                    Else
                        rowNew.Item("sDate") = tDate.ToShortDateString
                    End If
                    rowNew.Item("Currency") = symbol
                    If Not IsDBNull(oleRowI(hIDX("Security ID"))) Then rowNew.Item("Ticker") = oleRowI(hIDX("Security ID"))
                    'Construct NEW Action
                    'Actual X tickers.
                    Dim markX As String = If(Not IsDBNull(oleRowI(hIDX("Security ID"))) AndAlso
            CStr(rowNew.Item("Ticker")).Length = 5 AndAlso
            CStr(rowNew.Item("Ticker")).EndsWith("X", StringComparison.OrdinalIgnoreCase),
            "_X", String.Empty)
                    Dim constN As String = $"{oleRowI(hIDX("Activity Description")).Trim}{markX}"
                    If constN.StartsWith("Buy") Then
                        rowNew.Item("Action") = $"Buy{markX}"
                    ElseIf constN.StartsWith("Sell") Then
                        rowNew.Item("Action") = $"Sell{markX}"
                    Else
                        ' Unlike the other path, a transfer counts as cash only when the Security
                        ' ID cell is DBNull, not when it holds blank text.
                        If constN.StartsWith("YOUR ASSET TRANSFERRED") AndAlso IsDBNull(oleRowI(If(hIDX.ContainsKey("Security ID"), hIDX("Security ID"), 2))) Then
                            rowNew.Item("Action") = $"{constN}-CASH"
                        Else
                            rowNew.Item("Action") = $"{constN}{markX}"
                        End If
                    End If
                    'WELTETIX-247 keep track of the original action for further manipulation in the memo
                    rowNew.Item("OAction") = rowNew.Item("Action")
                    'WELTETIX-561 modified to avoid double FITIDs on same day transaction by appending a daily sequence based on tDate
                    rowNew.Item("FITID") = $"FITID{CDate(rowNew.Item("tDate")):yyyyMMdd}{tDateDCount(tDate):000}"
                    'WELTETIX-293 cleanup duplicated information
                    rowNew.Item("Memo") = limit_32.Match(Convert.ToString(oleRowI(If(hIDX.ContainsKey("Details"), hIDX("Details"), If(hIDX.ContainsKey("Activity Description"), hIDX("Activity Description"), 4)))))
                    'WELTETIX-218 indicate stock splits
                    If CStr(oleRowI(hIDX("Activity Description")).Trim).Equals("Stock Split Received") Then rowNew.Item("FundAcc") = "IN"
                    ' Units, Fees, Price and Total keep only their magnitudes, as in
                    ' ParseNoDriverExcel. A DBNull numeric cell cannot be converted for
                    ' Double.Parse, so that row is logged instead of added.
                    rowNew.Item("Units") = Math.Abs(Double.Parse(oleRowI(If(hIDX.ContainsKey("Quantity"), hIDX("Quantity"), 8)), NumberStyles.Any, currentCulture))
                    'WELTETIX-455 fee o nsold actions should not be deduced from net amount
                    rowNew.Item("Fees") = Math.Abs(Double.Parse(oleRowI(If(hIDX.ContainsKey("Commission / Fees"), hIDX("Commission / Fees"), 11)), NumberStyles.Any, currentCulture))
                    'WELTETIX-201 Use Fee instead of Principal.
                    If constN.StartsWith("Buy") OrElse constN.StartsWith("Sell") Then
                        If hIDX.ContainsKey("Activity Description") Then
                            ' This makes the same price choice as ParseNoDriverExcel: the last
                            ' word of the activity text wins only when it rounds at two decimals
                            ' to the Price cell.
                            Dim tempPrice As Double = Double.Parse(oleRowI(hIDX("Price")), NumberStyles.Any, currentCulture)
                            Dim pText As String = CStr(oleRowI(If(hIDX.ContainsKey("Activity Description"), hIDX("Activity Description"), 4))).Trim.Split(" "c).Last
                            Dim tPrice As Double
                            If IsNumeric(pText) AndAlso Double.TryParse(pText, NumberStyles.Any, currentCulture, tPrice) Then
                                If Math.Round(tPrice, 2).Equals(tempPrice) Then
                                    rowNew.Item("Price") = pText
                                Else
                                    rowNew.Item("Price") = Double.Parse(oleRowI(If(hIDX.ContainsKey("Price"), hIDX("Price"), 9)), NumberStyles.Any, currentCulture)
                                End If
                            Else
                                rowNew.Item("Price") = Double.Parse(oleRowI(If(hIDX.ContainsKey("Price"), hIDX("Price"), 9)), NumberStyles.Any, currentCulture)
                            End If
                        End If
                    Else
                        rowNew.Item("Price") = Double.Parse(oleRowI(If(hIDX.ContainsKey("Price"), hIDX("Price"), 9)), NumberStyles.Any, currentCulture)
                    End If
                    ' The dividend test compares the raw, untrimmed cell value with Object.Equals.
                    If oleRowI(hIDX("Activity Description")).Equals("Cash Dividend Received") Then
                        rowNew.Item("Price") = 0
                    End If
                    rowNew.Item("Total") = Math.Abs(Double.Parse(oleRowI(hIDX("Net Amount")), NumberStyles.Any, currentCulture))

                    retTable.Rows.Add(rowNew)
                    ' Stocks are collected when the Security ID cell is not DBNull. The CUSIP
                    ' becomes an empty string when the Cusip cell is DBNull, because
                    ' Convert.ToString gives an empty string for DBNull.
                    If Not IsDBNull(oleRowI(If(hIDX.ContainsKey("Security ID"), hIDX("Security ID"), 2))) Then
                        'Following need to be distinct (not already existing in datatable
                        If Not dStockList.Any(Function(x) x.xTicker = oleRowI(If(hIDX.ContainsKey("Security ID"), hIDX("Security ID"), 2))) Then
                            Dim secID As Object = oleRowI(If(hIDX.ContainsKey("Security ID"), hIDX("Security ID"), 2))
                            If Not IsDBNull(secID) Then
                                dStockList.Add(New StockID With {
                                   .xTicker = secID,
                                   .xName = secID,
                                   .xCUSIP = Convert.ToString(oleRowI(If(hIDX.ContainsKey("Cusip"), hIDX("Cusip"), 17)))
                                })
                            End If
                        End If

                    End If
                End If
            Catch ex As Exception
                If eCountDict.ContainsKey(ex.Message) Then eCountDict(ex.Message) += 1 Else eCountDict.Add(ex.Message, 1)
                If eCountDict(ex.Message) = 1 Then
                    ErrorBuilder.Append($"Add row: {ex.Message} => {String.Join(", ", rowNew.ItemArray)}{vbCrLf}")
                End If
            End Try
        Next
        ' Unlike the first path, an empty result always shows the error box, even when no errors
        ' were logged, and the method then returns False.
        If retTable.Rows.Count = 0 Then
            MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{ErrorBuilder}", "Error loading transactions", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If ErrorBuilder.Length > 0 Then MessageBox.Show($"Issues logged while processing some rows:{vbCrLf}{vbCrLf}{ErrorBuilder}" & vbCrLf, "Issues encountered", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If dStockList.Count > 0 Then
                UpdateStockTable(stockTable, dStockList.Distinct.ToList, tBox)
            End If
        End If
        ErrorBuilder.Clear()
        currencyCulture.Clear()
        dStockList.Clear()
        Return retTable.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Builds the sorted list of distinct ISO currency codes from the regions of all specific
    ''' cultures. Neutral cultures and the invariant culture, whose name is empty, are skipped, and
    ''' so is any culture whose RegionInfo cannot be built.
    ''' </summary>
    Private Function GetCurrencies() As String()
        Dim isoSymbols As New List(Of String)
        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
            Dim region As RegionInfo
            Try
                If ci.IsNeutralCulture OrElse String.IsNullOrEmpty(ci.Name) Then
                    ' Skip neutral cultures, they don't have RegionInfo
                    Continue For
                Else
                    region = New RegionInfo(ci.Name)
                End If
            Catch ex As Exception
                ' Skip this culture if RegionInfo creation fails
                Continue For
            End Try
            If Not isoSymbols.Contains(region.ISOCurrencySymbol) Then
                isoSymbols.Add(region.ISOCurrencySymbol)
            End If
            ' The first culture seen for a currency code is kept for it.
            If Not currencyCulture.ContainsKey(region.ISOCurrencySymbol) Then
                currencyCulture.Add(region.ISOCurrencySymbol, ci)
            End If
        Next
        ' OrderBy uses the default string comparer, so the order follows the current culture's
        ' comparison rules.
        Return isoSymbols.OrderBy(Function(x) x).ToArray
    End Function

    ''' <summary>
    ''' Opens the workbook with the ACE OLE DB provider named in the connection string, which must
    ''' be installed, and fills payload from the first entry of the schema's table list. HDR=YES
    ''' turns row 1 into column names. Any exception, including a missing provider, comes back as
    ''' success False with its message.
    ''' </summary>
    Private Function GetData(filepath As String, payload As DataTable) As (success As Boolean, message As String)

        Try
            'Microsoft.ACE.OLEDB.16.0 , this is for x64, make sure that the 64bit OLEDB query driver for ACE is installed, you can check on microsoft's site if the file is still available ; Microsoft.ACE.OLEDB.12.0
            'Get the data table:
            Dim strConnectionStringBuilder As New OleDbConnectionStringBuilder() With {.Provider = "Microsoft.ACE.OLEDB.12.0", .DataSource = filepath}
            strConnectionStringBuilder.Add("Extended Properties", "Excel 12.0 Xml;HDR=YES;CHARSET=utf8")
            Using connection As New OleDbConnection(strConnectionStringBuilder.ConnectionString)
                connection.Open()
                Dim tables As DataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                ' The table name is wrapped in brackets so that sheet names holding spaces or
                ' symbols still form a valid query.
                Dim sql = "SELECT * FROM [" & tables.Rows(0)("TABLE_NAME") & "]"
                Using da As New OleDbDataAdapter(sql, connection)
                    da.Fill(payload)
                End Using
            End Using
            Return (success:=True, message:=String.Empty)
        Catch ex As Exception
            Return (success:=False, message:=ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Merges the collected securities into stockTable: a ticker not yet present becomes a new row,
    ''' and an existing row is updated in place. An error for one stock is written to the text box,
    ''' and the loop goes on with the next stock.
    ''' </summary>
    Private Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox)
        For Each stock As StockID In stockList
            Dim nextId As Integer = 0
            Try
                ' The ticker lookup uses Object.Equals on the cell value, so it matches only a
                ' cell holding an equal String.
                Dim relative As DataRow = stockTable.Rows.Cast(Of DataRow)().Where(Function(x) x.Item("Ticker").Equals(stock.xTicker)).FirstOrDefault
                Try
                    ' nextId is one more than the largest number after the iCreateOFX prefix among
                    ' existing CUSIPs, or 1 when there are none; with iCreateOFX0007 and
                    ' iCreateOFX0012 present it is 13. It is recomputed for each stock, so rows
                    ' added earlier in this loop are counted. If any suffix is not a number, CInt
                    ' throws and nextId becomes 1.
                    nextId = stockTable.Rows.Cast(Of DataRow)().Where(Function(x) x.Item("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                Catch ex As Exception
                    nextId = 1
                End Try
                If relative Is Nothing Then
                    Dim stockNew As DataRow = stockTable.NewRow
                    ' ItemArray is assigned by position, so stockTable's columns must be in the
                    ' order Ticker, Name, CUSIP, Price, PriceDate. A stock without a CUSIP gets a
                    ' generated one padded to four digits, such as iCreateOFX0013 for nextId 13.
                    stockNew.ItemArray = {
                        stock.xTicker,
                        stock.xName,
                        If(String.IsNullOrEmpty(stock.xCUSIP), "iCreateOFX" & nextId.ToString("0000"), stock.xCUSIP),
                        stock.xPrice,
                        stock.xPriceDate
                    }
                    stockTable.Rows.Add(stockNew)
                Else
                    relative.BeginEdit()
                    ' An existing row keeps its name where the new one is Nothing and its CUSIP
                    ' where it is blank. Price and PriceDate change only for a nonzero price.
                    relative.Item("Name") = If(IsNothing(stock.xName), relative.Item("Name"), stock.xName)
                    relative.Item("CUSIP") = If(String.IsNullOrEmpty(stock.xCUSIP), relative.Item("CUSIP"), stock.xCUSIP)
                    If stock.xPrice <> 0 Then
                        relative.Item("Price") = stock.xPrice
                        relative.Item("PriceDate") = stock.xPriceDate
                    End If
                    relative.EndEdit()
                End If
            Catch ex As Exception
                ' The message adds the name, ticker and CUSIP of the failing stock, joined by
                ' commas, followed by a blank line.
                xBox.AppendText("updStock: " & ex.Message & vbCrLf & String.Join(", ", New String() {stock.xName, stock.xTicker, stock.xCUSIP}) & vbCrLf & vbCrLf)
            End Try
        Next
    End Sub
End Class
