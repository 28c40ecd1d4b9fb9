Imports System.Windows.Forms
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.Serialization

Public Class CryptoCom
    Implements IDynamic

    Private Currencies As New List(Of String)
    Private AssetList As New CryptoDictionary

    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton With {.AutoSize = False,
                    .Size = New Size(140, 40),
                    .Name = "CryptoCom",
                    .Text = btName,
                    .ToolTipText = String.Empty,
                    .AutoToolTip = False,
                    .DisplayStyle = ToolStripItemDisplayStyle.Image,
                    .Image = My.Resources.cryptogeneric,
                    .ImageScaling = ToolStripItemImageScaling.None,
                    .Tag = "Crypto.com"}
    End Function

    Public Structure StockID
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String
    End Structure

    Public Function DeserializeCryptos() As CryptoDictionary
        Dim serializer = New DataContractJsonSerializer(GetType(Dictionary(Of String, String)), New DataContractJsonSerializerSettings With {.UseSimpleDictionaryFormat = True})
        Dim cryptos As New CryptoDictionary
        ' The assets setting holds the asset list as JSON text, read as UTF-8.
        Using ms As New MemoryStream(Encoding.UTF8.GetBytes(My.Settings.assets))
            cryptos.dict = serializer.ReadObject(ms)
        End Using
        Return cryptos
    End Function

    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        Try
            ' ISO currency codes of every specific culture; a column 2 value in this list is
            ' treated as fiat rather than a coin ticker. If this or the asset load throws, the
            ' error is swallowed and both fields keep their earlier values (at first empty).
            Currencies = (From x In CultureInfo.GetCultures(CultureTypes.AllCultures) Where Not x.Equals(CultureInfo.InvariantCulture) And Not x.IsNeutralCulture Select New RegionInfo(x.Name).ISOCurrencySymbol).Distinct.ToList

            AssetList = DeserializeCryptos()

        Catch ex As Exception

        End Try

        tBox.Clear()

        Using parser As New TextFieldParser(fpath)
            parser.TextFieldType = FieldType.Delimited
            parser.Delimiters = New String() {","}
            parser.HasFieldsEnclosedInQuotes = True

            Dim stockList As New List(Of StockID)
            Dim tbRow As DataRow = Nothing

            'Transaction header form bank csv file (Order important - map file with header)
            Dim tcols As New Dictionary(Of String, Integer)
            'Timestamp(UTC), "Transaction Description", "Currency", "Amount", "To Currency", "To Amount", "Native Currency", "Native Amount", "Native Amount (in USD)", "Transaction Kind", "Transaction Hash"

            tcols.Add("Total", 7)       'Transaction Total - Additional processing required to split total into transaction.Total and transaction.Units
            tcols.Add("Action", 9)      'Transaction type Credit/Debit, Buy, Sell, Dividend - Additional processing required for stocks
            tcols.Add("Units", 3)       'Only for stocks, purchase or sale of stock shares
            tcols.Add("Memo", 1)        'Memo/Description, usually in plain language some additional detail
            tcols.Add("Ticker", 2)      'Ticker, only applicable for stocks/securities
            tcols.Add("Currency", 6)    'Currency used for transaction - if not specified USD is assumed

            'Create transaction and stock tables
            Dim dTransList As New Dictionary(Of Date, Integer)
            Dim messHold As New StringBuilder
            Dim d As Date = Nothing
            Dim csvData As New List(Of String())

            'Names of the holdings already in the stock table
            Dim stockNames As String() = (From x As DataRow In stockTable.Rows Select CStr(x("Name"))).ToArray
            Dim addedTickers As New List(Of String)

            'Skip the header
            parser.ReadFields()
            ' Rows with fewer than 10 fields are dropped, because column 9 is read for every row.
            While Not parser.EndOfData
                csvData.Add(parser.ReadFields)
                If csvData.Last.Count < 10 Then
                    csvData.Remove(csvData.Last)
                End If
            End While

            ' Per row, this takes the first character of column 7 that is neither a digit nor a
            ' minus sign. Only if every row yields the same one is it used, e.g. "12,50" and "3,1"
            ' give ','. Any mix, including a whole number that yields no character, falls back to
            ' '.'.
            Dim sep = csvData.Select(Function(x) x(tcols("Total")).Trim.ToCharArray.Where(Function(c) Not IsNumeric(c) AndAlso Not c.Equals("-"c)).FirstOrDefault).Distinct.ToArray
            Dim formatProvider As New NumberFormatInfo With {.NumberDecimalSeparator = If(sep.Count = 1, sep.First, "."c)}

            'Loop thru each item in the csvData
            For Each fields As String() In csvData
                ' Rows whose timestamp does not match this pattern are skipped without an entry in
                ' the error text.
                If Not Date.TryParseExact(fields(0).Trim, "yyyy-M-d H:m:s", Nothing, DateTimeStyles.None, d) Then
                    Continue For
                End If
                Try
                    'Increment the trans date daily count
                    If dTransList.ContainsKey(CDate(d.ToShortDateString)) Then
                        dTransList(CDate(d.ToShortDateString)) += 1
                    Else
                        dTransList.Add(CDate(d.ToShortDateString), 1)
                    End If

                    'Walk each item in the row
                    tbRow = retTable.NewRow
                    tbRow("tDate") = d
                    tbRow("sDate") = d
                    ' Example: the third row dated 2021-03-05 gets FITID20210305003. Numbers
                    ' follow file order within the day.
                    tbRow("FITID") = String.Format("FITID{0:yyyyMMdd}{1:000}", d, dTransList(CDate(d.ToShortDateString)))
                    tbRow("Action") = fields(tcols("Action")).Trim
                    tbRow("OAction") = fields(tcols("Action")).Trim
                    tbRow("Currency") = fields(tcols("Currency")).Trim
                    tbRow("Memo") = fields(tcols("Memo")).Trim
                    tbRow("Total") = Double.Parse(fields(tcols("Total")).Trim, formatProvider)
                    ' A non-fiat code in column 2 is the coin itself, so units come from column 3.
                    ' Otherwise ticker and units come from columns 4 and 5.
                    If Not String.IsNullOrEmpty(fields(tcols("Ticker"))?.Trim) Then
                        'Ticker is in position 2 in the list
                        If Not Currencies.Contains(fields(tcols("Ticker"))?.Trim) Then
                            tbRow("Ticker") = fields(tcols("Ticker")).Trim
                            tbRow("Units") = Double.Parse(fields(tcols("Units")).Trim, formatProvider)
                            GoTo Ea
                        End If
                    End If
                    If Not String.IsNullOrEmpty(fields(4)?.Trim) Then
                        'Ticker is in position 4 in the list
                        tbRow("Ticker") = fields(4).Trim
                    End If
                    If Not String.IsNullOrEmpty(fields(5)?.Trim) Then
                        'Units are in position 5 in the list
                        tbRow("Units") = Double.Parse(fields(5).Trim, formatProvider)
                    End If
Ea:
                    ' Price per unit, e.g. total 100 for 0.5 units gives 200. If no units were set
                    ' this throws, and the row goes to the error text.
                    tbRow("Price") = Double.Parse(tbRow("Total") / Double.Parse(tbRow("Units")))

                    ' Only the first row of each ticker missing from stockTable is queued,
                    ' carrying that row's date and price.
                    If Not IsDBNull(tbRow("Ticker")) AndAlso Not stockNames.Contains(CStr(tbRow("Ticker"))) AndAlso Not addedTickers.Contains(CStr(tbRow("Ticker"))) Then
                        stockList.Add(New StockID With {.xCUSIP = Nothing, .xName = Nothing, .xTicker = tbRow("Ticker"), .xPriceDate = d, .xPrice = tbRow("Price")})
                        addedTickers.Add(CStr(tbRow("Ticker")))
                    End If

                    ' Only fully parsed rows are added; failed ones are listed in tBox with their
                    ' fields.
                    retTable.Rows.Add(tbRow)
                Catch ex As Exception
                    'Append error message
                    messHold.Append(ex.Message & vbCrLf & String.Join(", ", fields) & vbCrLf + vbCrLf)
                End Try
            Next
            'Write out all the error messages
            If messHold.Length > 0 Then
                tBox.AppendText(messHold.ToString)
            End If

            If stockList.Count > 0 Then
                'Give holdings a name
                UpdateStock(stockTable, stockList)
            End If

            If retTable.Rows.Count = 0 Then
                MessageBox.Show("No transactions found." & vbCrLf & "Make sure you have selected a crypto.comn CSV file.", "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Using

        ' Always returns False, whether or not rows were imported.
        Return False
    End Function

    Private Sub UpdateStock(ByVal stockTable As DataTable, ByVal stockList As List(Of StockID))
        'Give holdings a name
        For Each Stk In stockList
            Dim r = (From x As DataRow In stockTable.Rows
                     Where x("Ticker").ToString = Stk.xTicker).FirstOrDefault

            If IsNothing(r) Then
                'New stock
                'Gives a temporary name to the stock, user can change later.
                Dim nnum = (From x As DataRow In stockTable.Rows
                            Where x("CUSIP").ToString.StartsWith("iCreateOFX")
                            Select CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                ' Exact ticker match in the asset list; when there is none, the ticker itself
                ' becomes the name.
                Dim nName As String = (From x As String In AssetList.dict.Keys
                    Where x.Equals(Stk.xTicker)
                    Select AssetList.dict(Stk.xTicker)).FirstOrDefault
                Dim ro As DataRow = stockTable.NewRow
                ' Order must match the stockTable columns: Ticker, Name, CUSIP, Price, PriceDate.
                ro.ItemArray = {Stk.xTicker, If(IsNothing(nName), Stk.xTicker, nName), String.Format("iCreateOFX{0:0000}", nnum), Stk.xPrice, Stk.xPriceDate}
                stockTable.Rows.Add(ro)
            Else
                ' AndAlso binds tighter than OrElse. Update if the date is newer and the price
                ' positive, or if the stored price is not positive and the new one is.
                If (Stk.xPriceDate.ToOADate > CDate(r("PriceDate")).ToOADate) AndAlso Stk.xPrice > 0 OrElse (CDbl(r("Price")) <= 0 AndAlso Convert.ToDouble(Stk.xPrice) > 0) Then
                    r.BeginEdit()
                    r("Price") = Stk.xPrice
                    r("PriceDate") = Stk.xPriceDate
                    r.EndEdit()
                End If
            End If
        Next
    End Sub

End Class

<Serializable()>
Public Class CryptoDictionary
    Implements ISerializable

    Public Sub New()
        dict = New Dictionary(Of String, String)
    End Sub

    Public dict As Dictionary(Of String, String)

    ''' <summary>
    ''' Each serialized member becomes one entry, name to value. Values must be strings, and a
    ''' repeated name makes Add throw.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        dict = New Dictionary(Of String, String)
        Dim ss As SerializationInfoEnumerator = info.GetEnumerator
        Do While ss.MoveNext
            With ss.Current
                dict.Add(.Name, DirectCast(.Value, String))
            End With
        Loop
    End Sub

    ''' <summary>
    ''' Writes each entry as a named value, the form the constructor above reads back.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        For Each ky In dict.Keys
            info.AddValue(ky, dict(ky))
        Next
    End Sub

End Class
