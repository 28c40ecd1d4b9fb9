' Imports transactions from a comma-separated fund export into the caller's transaction table, and
' fills in the security table for funds it has not seen before. Gettrans lets the user pick the
' file and turns each dated row into a transaction with a per-date FITID. While reading, it
' records each fund's last price and date and collects the fund names missing from the security
' table. GetSecurities then posts one OpenFIGI search per missing name and, when a search finds
' nothing, gets a local record from GenerateSecurity. Gettrans writes those results into the
' security table and finally replaces fund names in the transactions with tickers.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Text.Encoding
Imports System.Windows.Forms
''' <summary>
''' Importer for Albevio CSV transaction exports, loaded through IDynamic.
''' </summary>
Public Class Albevio
    Implements IDynamic	'Implements interface for dynamically loaded utilities
    ' Gettrans opens its own file dialog, so the program opens none before it.
    Public ownDialog As Boolean = True

    ''' <summary>
    ''' Gets importer button
    ''' </summary>
    ''' <param name="btName">Button Text</param>
    ''' <returns>ToolStripButton</returns>
    Public Function GetButton(btName As String) As System.Windows.Forms.ToolStripButton Implements IDynamic.GetButton

        ' Name and Tag are both "Albevio". Only the image is shown, so the text is not
        ' displayed on the button.
        Return New System.Windows.Forms.ToolStripButton With {
            .AutoSize = False, .Size = New System.Drawing.Size(140, 40),
            .Name = "Albevio", .Text = btName, .ToolTipText = String.Empty,
            .AutoToolTip = False, .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.albevion, .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Albevio", .TextAlign = Drawing.ContentAlignment.TopLeft}

    End Function
    ''' <summary>
    ''' Gets transactions
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans

        ' Collects one message per failed row so the import can keep reading; it is written to
        ' tBox once at the end, and only when something was logged.
        Dim errorlog As New System.Text.StringBuilder

        ' The fpath argument is never read; the file always comes from this dialog, and cancelling
        ' it skips all work while the method still returns True.
        Dim csvFile As New OpenFileDialog With {.FileName = Nothing,
            .Filter = "Albevio CSV file (*.csv)|*.csv",
            .Title = "Select Albevio CSV file"}

        ' An entry's position here is its CSV column number, and Array.IndexOf(headers, ...) below
        ' turns a header into a field index, so "Fund Name" at index 3 reads the fourth field.
        ' Reordering entries changes which column feeds which value.
        Dim headers As String() = New String() {"Transaction Type", "Date", "Source", "Fund Name", "Unit Count", "Unit Value", "Transaction Amount"}

        If csvFile.ShowDialog = DialogResult.OK Then


            Dim currentRecord As String() = Nothing
            Dim recordDate As DateTime = CDate(Nothing)
            Dim newRecord As DataRow = Nothing
            ' Counts the rows seen so far for each date, giving the sequence number in the FITID.
            ' The date key is stored in its string form.
            Dim dCount As New Dictionary(Of String, Integer)
            Dim unknownFunds As New List(Of String)
            ' A fund counts as known only when its trimmed name exactly equals a Name already in
            ' the security table.
            Dim allSecurities = stockTable.Rows.Cast(Of DataRow).Select(Function(x) CType(x("Name"), String)).ToList
            ' Keyed by fund name. Each matching row overwrites the entry, so the values from the
            ' last row for a fund in file order are the ones later written to the security table.
            Dim prices As New Dictionary(Of String, Double)
            Dim pricedates As New Dictionary(Of String, Date)
            ' Earlier rows are cleared, so each import replaces the table's contents rather than
            ' appending to them.
            retTable.Rows.Clear()

            ' Quoted fields keep a fund name or amount that contains commas in a single field.
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvFile.FileName) With {.TextFieldType = FileIO.FieldType.Delimited,
                                                                                                 .Delimiters = New String() {","}, .HasFieldsEnclosedInQuotes = True}

                While Not parser.EndOfData
                    'Processing row
                    Try

                        currentRecord = parser.ReadFields
                        ' Rows whose second field is not an M/d/yy date are skipped without
                        ' logging. This drops the header line, and "3/5/24" parses while
                        ' "03/05/2024" does not. The slash is read as a slash on any machine locale.
                        If DateTime.TryParseExact(currentRecord(1), "M/d/yy", CultureInfo.InvariantCulture, DateTimeStyles.None, recordDate) Then

                            If dCount.ContainsKey(recordDate) Then
                                dCount(recordDate) += 1
                            Else
                                dCount.Add(recordDate, 1)
                            End If

                            'Process the record
                            newRecord = retTable.NewRow

                            ' Both dates take the record date as a short date string in the
                            ' current culture.
                            newRecord("tDate") = recordDate.ToShortDateString
                            newRecord("sDate") = recordDate.ToShortDateString
                            ' The second row dated 3/5/24 gets FITID20240305002. The count is
                            ' padded to three digits, so a 1000th row on one date gets four. The
                            ' counter restarts on each import.
                            newRecord("FITID") = "FITID" & Format(recordDate, "yyyyMMdd") & dCount(recordDate).ToString("000")

                            ' Walks the header list, not the CSV fields. "Date" has no case
                            ' because the date was read above. A parse failure throws to the outer
                            ' Catch, so a partly filled row is never added.
                            For Each header As String In headers

                                Select Case header

                                    Case "Transaction Type"
                                        newRecord("Action") = currentRecord(Array.IndexOf(headers, header)).Trim
                                        ' OAction keeps a copy of the action text as read from the
                                        ' file.
                                        newRecord("OAction") = newRecord("Action")

                                    Case "Unit Count"
                                        ' Parsing with en-US means "1,234.5" reads as 1234.5
                                        ' whatever the machine locale; a blank or non-numeric
                                        ' field throws and the row is logged.
                                        newRecord("Units") = Double.Parse(currentRecord(Array.IndexOf(headers, header)).Trim, New CultureInfo("en-US"))

                                    Case "Unit Value"
                                        newRecord("Price") = Double.Parse(currentRecord(Array.IndexOf(headers, header)).Trim, New CultureInfo("en-US"))

                                    Case "Transaction Amount"
                                        newRecord("Total") = Double.Parse(currentRecord(Array.IndexOf(headers, header)).Trim, New CultureInfo("en-US"))

                                    Case "Fund Name"
                                        ' Ticker holds the fund name for now; later steps swap it
                                        ' for the real ticker.
                                        newRecord("Ticker") = currentRecord(Array.IndexOf(headers, header)).Trim
                                    Case "Source"
                                        ' Memo is the Source value, a dash, then the fund name.
                                        newRecord("Memo") = String.Format("{0} - {1}", currentRecord(Array.IndexOf(headers, header)).Trim, currentRecord(Array.IndexOf(headers, "Fund Name")).Trim)

                                End Select

                            Next
                            ' The price goes through Decimal and back to Double before it is
                            ' stored; the last row for a fund wins.
                            If prices.ContainsKey(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) Then
                                prices(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) = System.Convert.ToDouble(CDec(newRecord("Price")))
                            Else
                                prices.Add(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim, System.Convert.ToDouble(CDec(newRecord("Price"))))
                            End If

                            If pricedates.ContainsKey(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) Then
                                pricedates(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) = recordDate
                            Else
                                pricedates.Add(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim, recordDate)
                            End If

                            ' Each missing name is added once, in order of first appearance, which
                            ' also keeps the keys sent to GetSecurities unique.
                            If Not allSecurities.Contains(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) AndAlso Not unknownFunds.Contains(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim) Then

                                unknownFunds.Add(currentRecord(Array.IndexOf(headers, "Fund Name")).Trim)
                            End If

                            ' A row that Rows.Add rejects, for example one breaking a constraint
                            ' on the table, is logged with its values and reading continues.
                            If Not String.IsNullOrEmpty(newRecord("Total").ToString) Then
                                Try
                                    retTable.Rows.Add(newRecord)
                                Catch ex As Exception
                                    errorlog.Append(ex.Message & vbCrLf & String.Join(", ", newRecord.ItemArray) & vbCrLf & vbCrLf)
                                End Try
                            Else
                                newRecord.Delete()
                            End If

                        End If

                    Catch ex As Exception
                        ' A failing line, for example a number that does not parse, is logged and
                        ' reading continues; the log is shown in the text box at the end.
                        errorlog.Append(ex.Message & vbCrLf & If(newRecord Is Nothing, String.Empty, String.Join(", ", newRecord.ItemArray)) & vbCrLf & vbCrLf)
                    End Try
                End While

            End Using

            ' The web lookup runs only when at least one fund is missing from the security table.
            If unknownFunds.Count > 0 Then

                ' Nothing means the lookup failed or threw; then no security rows are added or
                ' updated, and those transactions keep their fund names.
                Dim securitiesObj = GetSecurities(unknownFunds.ToArray, stockTable)

                Dim taStock As DataRow = Nothing
                If securitiesObj IsNot Nothing Then
                    For Each sname In securitiesObj.Keys
                        ' Looks up the existing security row whose Name matches the returned fund
                        ' name.
                        taStock = stockTable.Rows.Cast(Of DataRow).Where(Function(a) a("Name").Equals(sname)).FirstOrDefault
                        If IsNothing(taStock) Then
                            Dim newStock As DataRow = stockTable.NewRow
                            newStock("Name") = sname
                            ' Only the first search hit is used for both Ticker and CUSIP.
                            newStock("Ticker") = securitiesObj(sname).data.First.ticker
                            newStock("CUSIP") = securitiesObj(sname).data.First.uniqueID
                            ' A fund with no recorded price gets 0 and today's date.
                            newStock("Price") = If(prices.ContainsKey(sname), prices(sname), 0.0#)
                            newStock("PriceDate") = If(pricedates.ContainsKey(sname), pricedates(sname), Date.Today)
                            stockTable.Rows.Add(newStock)
                        Else

                            ' An existing row with this Name has its CUSIP, Ticker, Price and
                            ' PriceDate overwritten by the lookup and file values.
                            taStock.BeginEdit()
                            taStock("CUSIP") = securitiesObj(sname).data.First.uniqueID
                            taStock("Ticker") = securitiesObj(sname).data.First.ticker
                            taStock("Price") = If(prices.ContainsKey(sname), prices(sname), 0.0#)
                            taStock("PriceDate") = If(pricedates.ContainsKey(sname), pricedates(sname), Date.Today)
                            taStock.EndEdit()
                        End If

                        ' Rewrites this fund's transactions from fund name to ticker; rows whose
                        ' Ticker is DBNull are skipped.
                        For Each r As DataRow In retTable.Rows
                            If Not IsDBNull(r("Ticker")) AndAlso CStr(r("Ticker")).Equals(sname) Then
                                r.BeginEdit()
                                r("Ticker") = securitiesObj(sname).data.First.ticker
                                r.EndEdit()
                            End If

                        Next

                    Next
                End If
            End If
            ' Runs after any unknown funds were added. It replaces each row's fund name
            ' with the ticker stored for that Name.
            If retTable.Rows.Count > 0 Then
                'Get possible tickers
                Dim possTicks = stockTable.Rows.Cast(Of DataRow).Select(Function(x) CType(x("Name"), String)).Distinct.ToArray
                ' Intersecting the Names with the same Names leaves the distinct Names, so
                ' availTicks lists every security Name.
                Dim availTicks = possTicks.Intersect(stockTable.Rows.Cast(Of DataRow).Select(Function(x) CType(x("Name"), String)).Distinct.ToArray).ToArray
                'Parse transaction table verify tickers
                For Each t As DataRow In retTable.Rows
                    ' Rows whose Ticker still equals a security Name, such as funds that were
                    ' already known, get that security's Ticker; when Names repeat, the first
                    ' matching row is used.
                    If availTicks.Contains(CStr(t("Ticker"))) Then


                        t.BeginEdit()
                        t("Ticker") = stockTable.Rows.Cast(Of DataRow).Where(Function(a) CStr(a("Name")).Equals(CStr(t("Ticker")))).Select(Function(a) CStr(a("Ticker"))).FirstOrDefault
                        t.EndEdit()
                    End If

                Next
            End If


        End If

        ' True is returned whether or not any rows were read; the caller sees the outcome through
        ' retTable and the text box.
        If errorlog.Length > 0 Then tBox.AppendText(errorlog.ToString)
        Return True
    End Function

    ''' <summary>
    ''' Get Security
    ''' </summary>
    Private Function GetSecurities(args As String(), stocks As DataTable) As Dictionary(Of String, OpenFIGIResponse)
        ' Any exception, including a failed web request, makes the method return Nothing, which
        ' also drops results already gathered for earlier names.
        Try

            'Find highest seed id

            Dim seed As Integer = stocks.Rows.Cast(Of DataRow).Where(Function(x) x("CUSIP").startswith("iCreateOFX")).Select(Function(x) CInt(x("CUSIP").ToString.Replace("iCreateOFX", String.Empty))).DefaultIfEmpty(1).Max

            Dim ret As New Dictionary(Of String, OpenFIGIResponse)
            Dim serial As New DataContractJsonSerializer(GetType(OpenFIGIResponse))
            Dim request As String = Nothing
            ' These ServicePointManager settings are process-wide, so they also apply to any other
            ' request the process makes afterwards; TLS 1.2 is forced.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            System.Net.ServicePointManager.DefaultConnectionLimit = 9999

            For Each arg In args


                ' The body is {"query": "<name>"} with "Ret Opt" removed, so "Stable Value Ret
                ' Opt" searches for "Stable Value". The result is still keyed by the full name, so
                ' Gettrans can match it back to its transactions.
                request = "{" + String.Format("""{0}"": ""{1}""", "query", arg.Replace("Ret Opt", String.Empty).Trim) + "}"

                ' The environment variable OPENFIGI_URL, when set, names another search address.
                Dim req = System.Net.WebRequest.Create(If(Environment.GetEnvironmentVariable("OPENFIGI_URL"), "https://api.openfigi.com/v2/search"))

                req.Method = "POST"


                req.ContentType = "text/json"
                req.Headers.Add("X-OPENFIGI-APIKEY", "YOUR_OPENFIGI_API_KEY")
                ' The length is set from the request's character count before anything is written.
                req.ContentLength = request.Length


                ' The request stream must be written and closed before GetResponse sends the
                ' request.
                Using sWriter As New StreamWriter(req.GetRequestStream)
                    sWriter.Write(request)
                    sWriter.Flush()
                    sWriter.Close()
                End Using

                ' The whole response text is read, re-encoded as UTF-16 bytes and deserialized
                ' into an OpenFIGIResponse.
                Using sReader As New StreamReader(req.GetResponse.GetResponseStream)


                    ' One POST per fund. Args come from unknownFunds, which has no duplicates, so Add
                    ' does not collide.
                    ret.Add(arg, CType(serial.ReadObject(New System.IO.MemoryStream(Unicode.GetBytes(sReader.ReadToEnd))), OpenFIGIResponse))


                End Using

                'If Not found create a seed


                If ret.Item(ret.Keys.Last).data.Count = 0 Then
                    ' The seed starts at the highest numeric suffix among existing iCreateOFX
                    ' CUSIPs, or at 1 when there are none. With iCreateOFX0003 and iCreateOFX0007
                    ' present, the first generated ID is iCreateOFX0008; with none, it is
                    ' iCreateOFX0002.
                    seed = seed + 1
                    ret.Item(ret.Keys.Last).data = GenerateSecurity(arg, stocks, seed)
                End If


            Next

            ' An empty name list returns Nothing rather than an empty dictionary.
            Return If(ret.Keys.Count > 0, ret, Nothing)
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-element result for a name the search did not find, using the seed the caller
    ''' has already incremented; on an exception it returns an empty list.
    ''' </summary>
    Private Function GenerateSecurity(name As String, stocks As DataTable, seed As Integer) As List(Of SecurityDatum)
        Try

            Dim taRet As New List(Of SecurityDatum)
            ' The ticker is the first character of each space-separated word, so "Stable Value
            ' Fund" becomes "SVF". With seed 7 the ID is iCreateOFX0007. Consecutive spaces give
            ' no empty word.
            taRet.Add(New SecurityDatum With {.name = name, .ticker = String.Join(String.Empty, name.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s(0))), .uniqueID = String.Format("iCreateOFX{0}", seed.ToString("0000"))})

            Return taRet
        Catch ex As Exception
            Return New List(Of SecurityDatum)
        End Try
    End Function
    ''' <summary>
    ''' Shape the JSON search reply is read into: "data" holds the list of matches and "error" holds
    ''' the service's message. The DataMember names must match the JSON keys.
    ''' </summary>
    <DataContract(Name:="OpenFIGIResponse")>
    Private Class OpenFIGIResponse

        Private _data As List(Of SecurityDatum)

        <DataMember(name:="data")>
        Property data() As List(Of SecurityDatum)
            Get
                Return _data
            End Get
            Set(value As List(Of SecurityDatum))
                _data = value
            End Set
        End Property
        Private _Error As String

        <DataMember(name:="error")>
        Property [Error]() As String
            Get
                Return _Error
            End Get
            Set(value As String)
                _Error = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' One search hit. This class reads only ticker and uniqueID from it, and GenerateSecurity
    ''' fills in name, ticker and uniqueID.
    ''' </summary>
    <DataContract(Name:="SecurityDatum")>
    Private Class SecurityDatum
        Private _figi As String

        <DataMember(name:="figi")>
        Property figi() As String
            Get
                Return _figi
            End Get
            Set(value As String)
                _figi = value
            End Set
        End Property
        Private _name As String

        <DataMember(name:="name")>
        Property name() As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        Private _ticker As String

        <DataMember(name:="ticker")>
        Property ticker() As String
            Get
                Return _ticker
            End Get
            Set(value As String)
                _ticker = value
            End Set
        End Property
        Private _exchCode As String

        <DataMember(name:="exchCode")>
        Property exchCode() As String
            Get
                Return _exchCode
            End Get
            Set(value As String)
                _exchCode = value
            End Set
        End Property
        Private _compositeFIGI As String

        <DataMember(name:="compositeFIGI")>
        Property compositeFIGI() As String
            Get
                Return _compositeFIGI
            End Get
            Set(value As String)
                _compositeFIGI = value
            End Set
        End Property
        Private _uniqueID As String

        <DataMember(name:="uniqueID")>
        Property uniqueID() As String
            Get
                Return _uniqueID
            End Get
            Set(value As String)
                _uniqueID = value
            End Set
        End Property
        Private _securityType As String

        <DataMember(name:="securityType")>
        Property securityType() As String
            Get
                Return _securityType
            End Get
            Set(value As String)
                _securityType = value
            End Set
        End Property
        Private _marketSector As String

        <DataMember(name:="marketSector")>
        Property marketSector() As String
            Get
                Return _marketSector
            End Get
            Set(value As String)
                _marketSector = value
            End Set
        End Property
        Private _shareClassFIGI As String

        <DataMember(name:="shareClassFIGI")>
        Property shareClassFIGI() As String
            Get
                Return _shareClassFIGI
            End Get
            Set(value As String)
                _shareClassFIGI = value
            End Set
        End Property
        ''' <summary>
        ''' Typed as Object, so whatever JSON value arrives for this key can be read.
        ''' </summary>
        Private _uniqueIDFutOpt As Object

        <DataMember(name:="uniqueIDFutOpt")>
        Property uniqueIDFutOpt() As Object
            Get
                Return _uniqueIDFutOpt
            End Get
            Set(value As Object)
                _uniqueIDFutOpt = value
            End Set
        End Property
        Private _securityType2 As String

        <DataMember(name:="securityType2")>
        Property securityType2() As String
            Get
                Return _securityType2
            End Get
            Set(value As String)
                _securityType2 = value
            End Set
        End Property
        Private _securityDescription As String

        <DataMember(name:="securityDescription")>
        Property securityDescription() As String
            Get
                Return _securityDescription
            End Get
            Set(value As String)
                _securityDescription = value
            End Set
        End Property
    End Class
End Class
