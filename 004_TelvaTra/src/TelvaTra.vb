' Reads a spreadsheet export that lists funds with their transactions and market values, fills a
' caller-supplied transaction table from it, and updates a securities table in place. Gettrans
' drives the import: GetConnection picks an OLE DB provider, the first sheet is read into a
' DataTable, the fund names are taken from between the 'Fund' and 'Total market value' marker
' rows, and each fund's section below them is split into price rows and transaction rows. Funds
' not yet in the securities table, or holding a generated 'iCreateOFX' id, are looked up by name
' through GetSecurities against the OpenFIGI search service, and _generateSec makes up a ticker
' and id when nothing matches. Transactions are then written with a per-date FITID counter.
' Failures on single funds or rows go into a log that is appended to the text box and do not stop
' the import.
Imports System.Runtime.Serialization
Imports Microsoft.Win32
Imports System.Net
Imports System.IO

Public Class TelvaTra : Implements IDynamic
    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Target type for DataContractJsonSerializer: the JSON 'data' array and 'error' string map
    ''' onto these properties. A field missing from the reply leaves its property Nothing, so a
    ''' reply that carries only 'error' has data Nothing.
    ''' </summary>
    <DataContract(Name:="OpenFIGIResponse")>
    Private Class OpenFIGIResponse
        <DataMember(Name:="data")>
        Public Property data As List(Of SecurityDatum)

        <DataMember(Name:="error")>
        Public Property [Error] As String
    End Class

    ''' <summary>
    ''' One search hit. Gettrans copies only ticker and uniqueID from the first hit into the
    ''' securities table, and _generateSec fills name, ticker and uniqueID when the search finds
    ''' nothing.
    ''' </summary>
    <DataContract(Name:="SecurityDatum")>
    Private Class SecurityDatum
        <DataMember(Name:="figi")>
        Public Property figi As String

        <DataMember(Name:="name")>
        Public Property name As String

        <DataMember(Name:="ticker")>
        Public Property ticker As String

        <DataMember(Name:="exchCode")>
        Public Property exchCode As String

        <DataMember(Name:="compositeFIGI")>
        Public Property compositeFIGI As String

        <DataMember(Name:="uniqueID")>
        Public Property uniqueID As String

        <DataMember(Name:="securityType")>
        Public Property securityType As String

        <DataMember(Name:="marketSector")>
        Public Property marketSector As String

        <DataMember(Name:="shareClassFIGI")>
        Public Property shareClassFIGI As String

        <DataMember(Name:="uniqueIDFutOpt")>
        Public Property uniqueIDFutOpt As Object

        <DataMember(Name:="securityType2")>
        Public Property securityType2 As String

        <DataMember(Name:="securityDescription")>
        Public Property securityDescription As String
    End Class

    ''' <summary>
    ''' Builds a fixed 140 by 40 toolbar button that shows only the resource image. btName goes into
    ''' Text, but the Image display style keeps it from being drawn, and with empty tooltip text and
    ''' AutoToolTip off no tooltip appears.
    ''' </summary>
    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {
                    .AutoSize = False,
                    .Size = New Size(140, 40),
                    .Name = "telvatra",
                    .Text = btName,
                    .ToolTipText = String.Empty,
                    .AutoToolTip = False,
                    .DisplayStyle = ToolStripItemDisplayStyle.Image,
                    .Image = My.Resources.telvatra,
                    .ImageScaling = ToolStripItemImageScaling.None,
                    .Tag = "TelvaTra",
                    .TextAlign = ContentAlignment.TopLeft
                    }
    End Function

    ''' <summary>
    ''' Returns True once a chosen file has been processed, and False when the dialog is cancelled
    ''' or the read fails. The fpath argument is overwritten by the chosen file, retTable is cleared
    ''' before it is filled, and stockTable is changed in place.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        Dim log As New Text.StringBuilder

        Try

            Dim gfile As OpenFileDialog = New OpenFileDialog() With {
                    .FileName = Nothing, 'Default file name
                    .Filter = "TelvaTra XLS file (*.xls)|*.xls", 'Filter files by extension 
                    .Title = "Select TelvaTra XLS file"
                }
            If gfile.ShowDialog() = DialogResult.OK Then
                ' retTable is cleared only after the user confirms a file, so a cancel leaves
                ' earlier results in place. txDict counts transactions per date across all funds
                ' in this import and feeds the FITID suffix.
                retTable.Clear() : Dim txDict As New Dictionary(Of Date, Integer)
                fpath = gfile.FileName
                Dim con As OleDb.OleDbConnection = GetConnection(fpath)
                Dim tmpDataTable As New DataTable
                ' GetConnection returns Nothing when it finds no usable ACE or Jet provider.
                ' Return Nothing in a Boolean function yields False.
                If IsNothing(con) Then
                    MessageBox.Show("Cannot load Excel file without either:" & vbCrLf & "1. Excel being installed." & vbCrLf & "OR:" & vbCrLf & "2. Access DB Engine driver installed." & vbCrLf & vbCrLf & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables")
                    Return Nothing
                End If
                Try
                    con.Open()
                    ' Only the first table the schema lists is read, so the data must be on that
                    ' sheet. With the ACE strings' HDR=No the top row stays a data row, and the
                    ' marker search below relies on reading it.
                    Dim sht As DataTable = con.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, {Nothing, Nothing, Nothing, "TABLE"})
                    Using da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter("SELECT * FROM [" & sht.Rows(0)("TABLE_NAME") & "]", con)
                        da.Fill(tmpDataTable)
                    End Using
                    con.Close()
                Catch ex As Exception
                    MessageBox.Show("Error connecting to Excel file." & vbCrLf & ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End Try

                ' Indexes of the rows whose first cell is exactly 'Fund' or 'Total market value'.
                ' The fund names sit between the lowest and the highest of these, and each fund's
                ' own section lies below the highest.
                Dim fundLines As List(Of Integer) = (From x As DataRow In tmpDataTable.Rows Where Not IsDBNull(x(0)) AndAlso (x(0).Equals("Fund") OrElse x(0).Equals("Total market value")) Select tmpDataTable.Rows.IndexOf(x)).ToList
                Dim fundNames As New List(Of String)
                ' With no marker row, Min throws and the outer catch reports a read error. With a
                ' single marker, Min and Max are equal, the loop runs zero times, and the
                ' empty-list message below fires. Empty first cells inside the range are skipped.
                For x As Integer = fundLines.Min + 1 To fundLines.Max - 1
                    If IsDBNull(tmpDataTable.Rows(x)(0)) Then
                        Continue For
                    End If
                    fundNames.Add(tmpDataTable.Rows(x)(0))
                Next x
                If fundNames.Count = 0 Then
                    MessageBox.Show("Unable to extract securities' list. Ensure you are using the XLS file downloaded from TelvaTra.", "Securities' error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End If

                ' tmpTxTable holds each fund's raw transaction rows as item arrays. prices and
                ' priceDate hold the fund's market-value price and its date. All three are keyed
                ' by fund name.
                Dim tmpTxTable As New Dictionary(Of String, List(Of Object()))
                Dim prices As New Dictionary(Of String, Double)
                Dim priceDate As New Dictionary(Of String, Date)
                Dim tDate As Date
                For Each fName As String In fundNames
                    Try
                        Dim dRows As IEnumerable(Of DataRow), txInfo As New List(Of Object())
                        'exported by fund? ..one fund per excel file?
                        'this fund could be here twice, once before classes, and once with the classes
                        dRows = (From x As DataRow In tmpDataTable.Rows Where Not IsDBNull(x.Item(0)) AndAlso x.Item(0).Equals(fName) AndAlso tmpDataTable.Rows.IndexOf(x) > fundLines.Max)
                        ' Index of the fund's first heading row below the markers. When the fund
                        ' has no such row, FirstOrDefault gives 0 and the scan starts at row 1.
                        Dim firstln As Integer = (From x As DataRow In dRows Select tmpDataTable.Rows.IndexOf(x)).FirstOrDefault
                        For rowIndex As Integer = firstln + 1 To tmpDataTable.Rows.Count - 1
                            If IsDBNull(tmpDataTable.Rows(rowIndex)(0)) Then Exit For '++ up till empty cell denotes eos
                            ' Column headings ('Date') and the opening balance line carry no
                            ' transaction, so they are skipped before the split below.
                            If tmpDataTable.Rows(rowIndex)(0).Equals("Date") OrElse tmpDataTable.Rows(rowIndex)(1).Equals("Opening market value") Then Continue For
                            If tmpDataTable.Rows(rowIndex)(1).Equals("Market value") Then
                                ' Column 7 is divided by 100, so 250 becomes 2.5. A second 'Market
                                ' value' row for the same fund, or a fund name listed twice, makes
                                ' Add throw. The catch logs it and that pass's transactions are
                                ' not stored, so any entries from an earlier pass stand.
                                prices.Add(fName, tmpDataTable.Rows(rowIndex)(7) / 100)
                                ' The row's date text becomes the price date, and today is used
                                ' when it does not parse.
                                priceDate.Add(fName, If(Date.TryParse(tmpDataTable.Rows(rowIndex)(0), tDate), tDate, Date.Today))
                            Else
                                txInfo.Add(tmpDataTable.Rows(rowIndex).ItemArray)
                            End If
                        Next rowIndex
                        tmpTxTable.Add(fName, txInfo)
                    Catch ex As Exception
                        log.Append(String.Format("Error logging txs -> {0}{1}", ex.Message, vbCrLf))
                    End Try
                Next fName

                Dim posLines = (From x As DataRow In stockTable.Rows Where fundNames.Contains(x("Name")))
                Dim knownStocks As DataRow() = posLines.ToArray
                Dim newAdditions As New List(Of String)
                ' A fund is sent for lookup when it has no securities row, or when any of its rows
                ' carries a generated 'iCreateOFX' id. Placeholder ids are therefore retried on
                ' each import.
                For Each fName As String In fundNames
                    Dim samePosLines = (From x As DataRow In knownStocks Where x("Name").Equals(fName))
                    If IsNothing(samePosLines.FirstOrDefault) Then
                        newAdditions.Add(fName)
                    Else
                        Dim ocfPosLines = (From x As DataRow In knownStocks Where x("Name").Equals(fName) AndAlso CType(x("CUSIP"), String).StartsWith("iCreateOFX"))
                        If Not IsNothing(ocfPosLines.FirstOrDefault) Then newAdditions.Add(fName)
                    End If

                Next fName

                If newAdditions.Count > 0 Then
                    ' GetSecurities returns Nothing when no lookup succeeds, and the empty
                    ' dictionary used instead skips the loop.
                    Dim result As Dictionary(Of String, OpenFIGIResponse) = If(GetSecurities(newAdditions.ToArray, stockTable), New Dictionary(Of String, OpenFIGIResponse))
                    For Each js As String In result.Keys
                        Try
                            'check if all exist
                            Dim frows = (From x As DataRow In stockTable.Rows Where x("Name").Equals(js))
                            Dim tmp As DataRow = frows.FirstOrDefault
                            ' A fund with no row gets a new one; otherwise the first matching row
                            ' is edited. Price defaults to 0.0 and PriceDate to today when the
                            ' file held no market value row. If data is empty or Nothing, First
                            ' throws and only that fund is logged and left unchanged.
                            If IsNothing(tmp) Then
                                'add new
                                Dim row As DataRow = stockTable.NewRow
                                row("Name") = js
                                row("Ticker") = result(js).data.First.ticker
                                row("CUSIP") = result(js).data.First.uniqueID
                                row("Price") = If(prices.ContainsKey(js), prices(js), 0.0)
                                row("PriceDate") = If(priceDate.ContainsKey(js), priceDate(js), Date.Today)
                                stockTable.Rows.Add(row)
                            Else
                                'For this fund, edit the relevant row
                                Dim targetRow As DataRow = (From x As DataRow In stockTable.Rows Where x("Name").Equals(js)).FirstOrDefault
                                With targetRow
                                    .BeginEdit()
                                    .Item("CUSIP") = result(js).data.First.uniqueID
                                    .Item("Ticker") = result(js).data.First.ticker
                                    .Item("Price") = If(prices.ContainsKey(js), prices(js), 0.0)
                                    .Item("PriceDate") = If(priceDate.ContainsKey(js), priceDate(js), Date.Today)
                                    .EndEdit()
                                End With
                            End If

                        Catch ex As Exception
                            log.Append(String.Format("Error resolving funds -> {0}{1}", ex.Message, vbCrLf))
                        End Try
                    Next js
                End If

                'at this point, do we add the transaction now? 
                Dim d As Date = Date.MinValue, nRow As DataRow = Nothing
                ' Transactions are written only after the securities table is updated, so the
                ' Ticker lookup below also finds funds added in this run.
                For Each key As String In tmpTxTable.Keys
                    For Each nfo As Object() In tmpTxTable(key)
                        Try
                            Dim xdt As Double
                            ' Rows whose first cell does not parse as a date are dropped without a
                            ' log entry.
                            If Date.TryParse(nfo(0), d) Then
                                nRow = retTable.NewRow
                                nRow("tDate") = d.ToShortDateString
                                nRow("sDate") = d.ToShortDateString
                                ' Units come from column 6, and price from column 7 divided by
                                ' 100; either falls back to 0 when it is not numeric. Total is the
                                ' absolute product, so -10 units at 250 gives a Total of 25.
                                nRow("Units") = If(Double.TryParse(nfo(6), xdt), xdt, 0)
                                nRow("Price") = If(Double.TryParse(nfo(7), xdt), xdt / 100.0, 0)
                                nRow("Total") = Math.Abs(nRow("Units") * nRow("Price"))
                                nRow("Memo") = $"{nfo(1)} - {nfo(6)} units @ {nfo(7)}"
                                nRow("Ticker") = (From a As DataRow In stockTable.Rows Where a("Name").Equals(key) Select a("Ticker")).FirstOrDefault

                                'add counter to transaction date, cater for date and time both 
                                If txDict.ContainsKey(d) Then
                                    txDict(d) += 1
                                Else
                                    txDict.Add(d, 1)
                                End If
                                ' The FITID is 'FITID', then the date as yyyyMMdd, then the
                                ' per-date count padded to three digits, so the first and second
                                ' transactions with one date value end in 001 and 002. The counter
                                ' is shared across funds, so rows from two funds with the same
                                ' date value still get distinct ids.
                                nRow("FITID") = String.Format("FITID{0}{1}", d.ToString("yyyyMMdd"), txDict(d).ToString("D3"))
                                ' Known activity names map to action names: a Switch in is a buy,
                                ' a Switch out is a sell, and any other name passes through
                                ' unchanged.
                                Select Case nfo(1)
                                    Case "Reinvestment"
                                        nRow("Action") = "Stock - Re Invest"
                                    Case "Switch out", "Switch in"
                                        nRow("Action") = If(nfo(1).Equals("Switch in"), "Stock - Buy", "Stock - Sell")
                                    Case "Annual administration fee"
                                        nRow("Action") = "Stock - Expense"
                                    Case Else
                                        nRow("Action") = nfo(1)
                                End Select
                                retTable.Rows.Add(nRow)
                            End If
                        Catch ex As Exception
                            log.Append(String.Format("Error adding tx: {0} -> {1}{2}", String.Join(", ", nfo), ex.Message, vbCrLf))
                        End Try
                    Next nfo
                Next key
                ' The log reaches the text box only when something failed, and True is returned
                ' even then.
                If log.Length > 0 Then tBox.AppendText(log.ToString)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("Error reading TelvaTra file." & vbCrLf & ex.Message, "TelvaTra Error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up each fund name. Returns a dictionary from the name as given to its parsed reply, or
    ''' Nothing when no lookup succeeded or the setup threw. A reply with no hits gets a generated
    ''' security through _generateSec.
    ''' </summary>
    Private Function GetSecurities(ByVal args() As String, ByVal stocks As DataTable) As Dictionary(Of String, OpenFIGIResponse)
        Try
            ' Next free number for generated ids: the highest numeric suffix among existing
            ' 'iCreateOFX' CUSIPs (or 1 when there are none), plus one. With ids ending 0003 and
            ' 0007 this gives 8, and the increment before each generated id makes the first one 9.
            ' A suffix that is not numeric throws, and the whole call returns Nothing.
            Dim prevID As Integer = ((From x As DataRow In stocks.Rows
                                      Where x("CUSIP").startswith("iCreateOFX")
                                      Select CType(x("CUSIP").ToString.Replace("iCreateOFX", String.Empty), Integer)).DefaultIfEmpty(1).Max) + 1 'get latest number - from stocktable
            Dim RetData As New Dictionary(Of String, OpenFIGIResponse)
            Dim ser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(OpenFIGIResponse))
            Dim json_str As String = Nothing

            ' These ServicePointManager settings are process-wide. They force TLS 1.2 and raise
            ' the connection limit for every later request in the application, not only these.
            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Net.ServicePointManager.DefaultConnectionLimit = 9999

            Dim str_query As String = Nothing

            For Each item As String In args
                Try
                    ' A share-class name is shortened to its base name plus the last word inside
                    ' the parentheses, so 'Global Fund (Class A)' is searched as 'Global Fund A'.
                    ' Other names are sent unchanged.
                    str_query = If(item.Contains("(Class"), $"{item.Split("(").First}{item.Split("("c, ")"c)(1).Split(" ").Last}", item)
                    ' The body is a one-field JSON object such as {"query": "Global Fund A"}, with
                    ' the name inserted as it stands.
                    json_str = "{" & String.Format("""{0}"": ""{1}""", "query", str_query) & "}"
                    ' The environment variable OPENFIGI_URL, when set, names another search address.
                    Dim request As Net.WebRequest = WebRequest.Create(If(Environment.GetEnvironmentVariable("OPENFIGI_URL"), "https://api.openfigi.com/v2/search"))
                    request.Method = "POST"
                    request.ContentType = "text/json"
                    request.Headers.Add("X-OPENFIGI-APIKEY", "YOUR-OPENFIGI-API-KEY")
                    ' ContentLength counts the UTF-8 bytes the StreamWriter sends.
                    request.ContentLength = Text.Encoding.UTF8.GetByteCount(json_str)

                    ' Disposing the writer closes the request stream, which has to happen before
                    ' GetResponse sends the request.
                    Using workStream As New StreamWriter(request.GetRequestStream())
                        workStream.Write(json_str)
                        workStream.Flush()
                        workStream.Close()
                    End Using

                    Using respr As New StreamReader(request.GetResponse.GetResponseStream())
                        ' The response text is re-encoded as UTF-16 bytes before deserialising. A name
                        ' repeated in args makes Add throw, and its first result stands.
                        RetData.Add(item, ser.ReadObject(New MemoryStream(Text.Encoding.Unicode.GetBytes(respr.ReadToEnd))))
                    End Using

                    ' An empty hit list is replaced by one generated security. prevID rises before
                    ' each one, so no two generated securities share a seed, and a seed is used up
                    ' even when _generateSec keeps the fund's existing id.
                    If RetData(RetData.Keys.Last).data.Count = 0 Then
                        prevID += 1
                        RetData(RetData.Keys.Last).data = _generateSec(item, stocks, prevID)
                    End If
                Catch ex As Exception
                    ' A failed request leaves this name out; the other names are still looked up.
                End Try
            Next

            ' Returns Nothing rather than an empty dictionary, and Gettrans turns it back into an
            ' empty one.
            Return If(RetData.Keys.Count > 0, RetData, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-item list that stands in for a search hit. The seed is padded to four digits,
    ''' so 9 gives iCreateOFX0009. The share-class shortening matches GetSecurities, so 'Global Fund
    ''' (Class A)' gets the ticker 'GFA'.
    ''' </summary>
    Private Function _generateSec(ByVal name As String, ByVal stocks As DataTable, ByVal seed As Integer) As List(Of SecurityDatum)
        Try
            'Entry not found: We need to enter: name, and ticker
            Dim str_query As String = If(name.Contains("(Class"), $"{name.Split("(").First}{name.Split("("c, ")"c)(1).Split(" ").Last}", name)
            ' The ticker is the first letter of each space-separated word, so "Balanced Fund C"
            ' gives "BFC". An empty word (a double space) throws, and an empty list is returned.
            ' A fund already in stocks keeps its id; only a new one takes the seed.
            Return New List(Of SecurityDatum) From {New SecurityDatum With {.name = name, .ticker = String.Join(String.Empty, str_query.Split(" ").Select(Function(s) s(0))),
                                                                                                           .uniqueID = If((From x As DataRow In stocks.Rows Where x("Name").Equals(name) Select CStr(x("CUSIP"))).FirstOrDefault, $"iCreateOFX{seed.ToString("0000")}")}}
        Catch ex As Exception
            Return New List(Of SecurityDatum)
        End Try
    End Function

    ''' <summary>
    ''' Reads the first sheet of an Excel file through the ACE 12.0 provider, with the first row as
    ''' headers. Returns its rows as pipe-separated text lines in a MemoryStream.
    ''' </summary>
    Private Function FillGridFromExcel(ByVal filepath As String) As MemoryStream
        Dim tmpDataTable As New DataTable
        Dim builder As New OleDb.OleDbConnectionStringBuilder() With {
            .Provider = "Microsoft.ACE.OLEDB.12.0"
        }
        builder.Provider = "Microsoft.ACE.OLEDB.12.0"
        builder.DataSource = filepath
        builder.Add("Extended Properties", "Excel 12.0 Xml;HDR=YES")

        Dim con As New OleDb.OleDbConnection(builder.ConnectionString)

        con.Open()
        Dim sht As DataTable = con.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, {Nothing, Nothing, Nothing, "TABLE"})
        Dim querystr As String = "SELECT * FROM [" & sht.Rows(0)("TABLE_NAME") & "]"
        Using da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(querystr, con)
            da.Fill(tmpDataTable)
        End Using
        con.Close()
        Dim strBuilder As New Text.StringBuilder
        Dim row2 As New List(Of String)
        Dim image As New List(Of Byte())
        Dim bTypes As New List(Of String)
        For Each row As DataRow In tmpDataTable.Rows
            For Each col As DataColumn In tmpDataTable.Columns
                If bTypes.Count <> tmpDataTable.Columns.Count Then
                    bTypes.Add(col.DataType.Name)
                End If
                ' Nulls become empty strings, and every '?' is removed before trimming, so each
                ' line holds as many fields as the table has columns.
                row2.Add(CStr(If(IsDBNull(row(col.ColumnName)), String.Empty, row(col.ColumnName))).Replace("?", String.Empty).Trim)
            Next col
            strBuilder.Append(String.Join("|", row2.ToArray) & vbCrLf)
            row2.Clear()
        Next row
        ' ASCII encoding turns any non-ASCII character into '?', so those characters come back as
        ' '?' even though literal ones were stripped above.
        Return New MemoryStream(Text.Encoding.ASCII.GetBytes(strBuilder.ToString))


    End Function

    ''' <summary>
    ''' Searches the installer product keys under HKLM for a ProductName containing 'Access database
    ''' engine' (case-sensitive) and returns True at the first match. A missing root key, or no
    ''' match, gives False.
    ''' </summary>
    Public Function CheckForOLEDB() As Boolean
        Dim ver As String = String.Empty
        Dim installed As Boolean = False
        Dim basePointRegistry As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\Installer\Products")
        If basePointRegistry IsNot Nothing Then
            For Each subKeyName As String In basePointRegistry.GetSubKeyNames()
                Using sid As RegistryKey = basePointRegistry.OpenSubKey(subKeyName)
                    For Each vName As String In sid.GetValueNames()

                        If vName.ToUpper = "PRODUCTNAME" Then
                            installed = DirectCast(sid.GetValue(vName.ToUpper), String).Contains("Access database engine")

                            If installed Then
                                Return installed
                            End If
                        End If
                    Next vName
                End Using
            Next subKeyName
        End If
        Return False
    End Function

    ''' <summary>
    ''' Chooses a connection string from the installed providers in this order: ACE 12.0, any other
    ''' ACE, Jet 4.0, then any other Jet. Returns Nothing when none is listed or an error occurs.
    ''' The connection is returned unopened, and Gettrans opens it.
    ''' </summary>
    Private Function GetConnection(ByVal filePath As String) As OleDb.OleDbConnection
        Dim ishtml As Boolean = False
        Try
            ' A file whose text contains '<html' is read with the HTML Import extended property
            ' instead of an Excel one. If reading the file fails, ishtml stays False.
            ishtml = IO.File.ReadAllText(filePath).Contains("<html")
        Catch ex As Exception
        Finally

        End Try
        Try

            Dim fInfo As FileInfo = New FileInfo(filePath)

            Dim oleDbProviderList As OleDb.OleDbEnumerator = New OleDb.OleDbEnumerator()

            ' Column 0 of the enumerator's table holds each provider's name.
            Dim installedProvider As List(Of String) = (From x As DataRow In oleDbProviderList.GetElements.Rows Select CType(x(0), String)).ToList

            'If Microsoft.ACE.OLEDB.12.0 provider is present, use it to read both xls and xlsx file type
            If installedProvider.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties={1}{2}{3};", filePath, Chr(34), If(ishtml, "HTML Import;HDR=No;IMEX=1", "Excel 12.0;HDR=No"), Chr(34)))
            ElseIf installedProvider.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).FirstOrDefault IsNot Nothing Then
                'if Microsoft.ACE.OLEDB.12.0 provider is not present, but other Microsoft.ACE.OLEDB.* type providers are, use the latest version. Try to read both xls and xlsx file type
                Dim ver As String = installedProvider.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).FirstOrDefault.Replace("Microsoft.ACE.OLEDB.", String.Empty).Trim
                Return New OleDb.OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}{3}{4};",
                                                               installedProvider.Where(Function(x) x.StartsWith("Microsoft.ACE.OLEDB")).FirstOrDefault.Trim,
                                                               filePath, Chr(34), If(ishtml, "HTML Import;HDR=No;IMEX=1", $"Excel {ver};HDR=No"), Chr(34)))

                'oleDbProviderList contains Microsoft.Jet.OLEDB.4.0 provider
            ElseIf installedProvider.Contains("Microsoft.Jet.OLEDB.4.0") Then
                ' The Jet strings use HDR=YES, so the sheet's first row becomes column names
                ' rather than data, unlike the ACE strings' HDR=No.
                Return New OleDb.OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties={1}Excel 8.0;HDR=YES;IMEX=1{2}", filePath, Chr(34), Chr(34)))
            ElseIf installedProvider.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).FirstOrDefault IsNot Nothing Then
                'oleDbProviderList contains newer version of Microsoft.Jet.OLEDB.* provider
                Dim ver As String = installedProvider.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).FirstOrDefault.Replace("Microsoft.Jet.OLEDB", String.Empty).Trim
                Return New OleDb.OleDbConnection(String.Format("Provider={0};Data Source={1};Extended Properties={2}Excel 8.0;HDR=YES;IMEX=1{3}", installedProvider.Where(Function(x) x.StartsWith("Microsoft.Jet.OLEDB")).FirstOrDefault.Trim, filePath, Chr(34), Chr(34)))
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

End Class
