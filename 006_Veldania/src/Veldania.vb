' Imports a broker's transaction CSV into the caller's transaction table and refreshes prices in
' the shared stock table. Gettrans asks for a file and reads it with TextFieldParser. If any
' security name has no row in stockTable, it refuses the whole import and offers a template CSV
' listing those names. Accepted rows are sorted by date and turned into transaction rows through
' GetAction, with per-day counters building FITIDs and a second expense row for fee actions.
' "Ending Balance" rows update stock prices instead of adding transactions, and UpdateStockTable
' merges StockID records into stockTable.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Public Class Veldania
    Implements IDynamic

    Public ownDialog As Boolean


    Public Sub New()
        ownDialog = True
    End Sub

    Public Overloads Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        ' Builds a fixed 140x40, image-only toolbar button whose Name and Tag are both "Veldania",
        ' so callers can identify the importer by either.
        Return New ToolStripButton With {.AutoSize = False, .Size = New Size(140, 40), .Name = "Veldania", .Text = btName, .ToolTipText = String.Empty, .AutoToolTip = False, .DisplayStyle = ToolStripItemDisplayStyle.Image, .Image = My.Resources.loginLogo, .ImageScaling = ToolStripItemImageScaling.None, .Tag = "Veldania"}
    End Function


    ''' <summary>
    ''' The incoming fpath is always replaced by the file chosen in the dialog. Column layout read
    ''' below: 1 security name, 2 date, 3 action, 4 total, 5 price, 6 units, 7 balance units.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans

        tBox.Clear()

        Dim rList As New List(Of StockID)

        Dim elist As New StringBuilder

        Using xDialog = New OpenFileDialog()
            xDialog.FileName = Nothing
            xDialog.Filter = "Veldania CSV Files|*.csv;*.CSV"
            xDialog.Title = "Select Veldania CSV File"

            If xDialog.ShowDialog() = DialogResult.OK Then
                fpath = xDialog.FileName
                ' The table is emptied only after a file is picked, so cancelling leaves the
                ' previous rows in place.
                retTable.Rows.Clear()
            Else
                Return False
            End If
        End Using

        Dim csvData As String()
        Dim dDate As Date
        Dim skipList As New List(Of String)
        Dim tList As New List(Of String())

        Using cFile = New TextFieldParser(fpath)
            cFile.TextFieldType = FieldType.Delimited
            cFile.Delimiters = New String() {","}
            cFile.HasFieldsEnclosedInQuotes = True
            While Not cFile.EndOfData
                csvData = cFile.ReadFields
                If csvData.Length > 1 Then
                    ' Rows whose date field is not M/d/yyyy, such as a header row, are dropped
                    ' silently.
                    If Date.TryParseExact(csvData(2).Trim, {"M/d/yyyy", "M/dd/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then
                        ' A security is accepted only if its trimmed name exactly matches a Name
                        ' in stockTable. Unknown names are recorded once each in skipList.
                        If IsNothing((From x As DataRow In stockTable.Rows Where x.Item("Name").Equals(csvData(1).Trim)).FirstOrDefault) Then
                            If Not skipList.Contains(csvData(1).Trim) Then
                                skipList.Add(csvData(1).Trim)
                            End If
                        Else
                            tList.Add(csvData)
                        End If
                    End If
                End If
            End While
        End Using

        ' A single unknown name aborts the import before any transaction row is built.
        If skipList.Count > 0 Then
            MessageBox.Show($"Unable to complete requested action as the following securities do not have symbols.:{vbCrLf}{vbCrLf}{String.Join(", ", skipList)}{vbCrLf}{vbCrLf}Please add symbols to template CSV and import via Securities dialog.", "Securities lacking symbols", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Try
                Using sdlg As New SaveFileDialog With {
                    .Filter = "Stocks' CSV File (*.csv)|*.csv",
                    .Title = "iCreateOFX - Export Stocks' CSV File",
                    .AddExtension = True,
                    .CheckFileExists = False
                }
                    If sdlg.ShowDialog = DialogResult.OK Then
                        Dim sHeader As String = String.Join(",", {"Ticker", "Name", "CUSIP", "Price", "PriceDate", "Index", "Alias"})
                        ' Each line puts the name in the second of seven fields, matching the
                        ' header. For example, "Fund A" becomes ",Fund A,,,,,".
                        Dim output As String() = ({sHeader}).Union(skipList.Select(Function(x) $",{x},,,,,").ToArray).ToArray
                        If File.Exists(sdlg.FileName) Then
                            File.Delete(sdlg.FileName)
                        End If

                        File.WriteAllLines(sdlg.FileName, output)
                    End If
                End Using

            Catch ex As Exception

            End Try

            Return False
        End If


        ' Counts the rows already issued per day so each FITID gets a running suffix.
        Dim dateDict As New Dictionary(Of Date, Integer)
        ' With these styles and the en-US provider, a string like "($1,234.50)" parses to
        ' -1234.50.
        Dim nStyle As NumberStyles = NumberStyles.AllowParentheses + NumberStyles.AllowDecimalPoint + NumberStyles.AllowThousands + NumberStyles.AllowCurrencySymbol
        Dim nProvider As New CultureInfo("en-US")
        nProvider.NumberFormat.CurrencySymbol = "$"

        Dim rRow As DataRow = Nothing
        Dim hRow As DataRow = Nothing
        Dim feeAmount As Decimal = 0

        ' Sorting by date first makes the per-day FITID counters follow file order within
        ' ascending dates.
        tList = tList.OrderBy(Function(x) Date.ParseExact(x(2), "M/d/yyyy", CultureInfo.InvariantCulture)).ToList


        For Each line In tList
            Try
                If Date.TryParseExact(line(2).Trim, {"M/d/yyyy", "M/dd/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then
                    ' "Ending Balance" produces no transaction. It only sets the matching stock's
                    ' Price and PriceDate.
                    If line(3).Trim.Equals("Ending Balance") Then
                        hRow = (From stockRow As DataRow In stockTable.Rows Where stockRow.Item("Name").Equals(line(1).Trim)).FirstOrDefault

                        If Not IsNothing(hRow) Then
                            hRow.BeginEdit()
                            hRow("Price") = Decimal.Parse(line(5).Trim, nStyle, nProvider)
                            hRow("PriceDate") = dDate
                            hRow.EndEdit()
                        End If
                    Else
                        ' The counter is bumped before the row is built, so the first row of a day
                        ' gets suffix 001.
                        If dateDict.ContainsKey(dDate.ToShortDateString) Then
                            dateDict.Item(dDate.ToShortDateString) += 1
                        Else
                            dateDict.Add(dDate.ToShortDateString, 1)
                        End If

                        rRow = retTable.NewRow

                        rRow.Item("tDate") = dDate
                        rRow.Item("sDate") = dDate
                        ' The FITID is "FITID" plus yyyyMMdd plus a three-digit counter, so the
                        ' third row on a given day ends in 003.
                        rRow.Item("FITID") = $"FITID{Format(CDate(rRow.Item("tDate").ToString), "yyyyMMdd")}{dateDict.Item(dDate.ToShortDateString):000}"

                        rRow.Item("Ticker") = (From stockRow As DataRow In stockTable.Rows Where stockRow.Item("Name").Equals(line(1).Trim) Select stockRow.Item("Ticker")).FirstOrDefault
                        rRow.Item("OAction") = line(3).Trim
                        rRow.Item("Action") = GetAction(line(3).Trim)
                        ' This parse uses the default number style, not nStyle, so a currency
                        ' symbol or parentheses in the units field throws. The line is then logged
                        ' and skipped.
                        rRow.Item("Units") = Math.Abs(Decimal.Parse(line(6).Trim, nProvider))
                        rRow.Item("Price") = Decimal.Parse(line(5).Trim, nStyle, nProvider)
                        rRow.Item("Total") = Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider))
                        rRow.Item("Memo") = $"{line(3).Trim} {line(1).Trim}"


                        ' For buys and sells, units times price is rounded to two decimals and
                        ' compared with the reported total. Any gap becomes Fees. For example, 10
                        ' × 12.345 = 123.45 against a total of 120.00 gives Fees 3.45.
                        If GetAction(line(3).Trim).EndsWith("Sell", StringComparison.CurrentCultureIgnoreCase) OrElse GetAction(line(3).Trim).EndsWith("Buy", StringComparison.CurrentCultureIgnoreCase) Then
                            Dim calcTot As Decimal = CDec((Math.Abs(Decimal.Parse(line(6).Trim, nProvider)) * Decimal.Parse(line(5).Trim, nStyle, nProvider)).ToString("N2"))
                            If calcTot <> Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider)) Then
                                'this branch for Fees
                                rRow.Item("Fees") = Math.Abs(calcTot - Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider)))

                            End If
                        ElseIf line(3).Trim.Equals("Capital Gains") Then
                            ' Capital gains are tagged CGLONG, and any units×price versus total
                            ' gap is recorded as fees, as for buys and sells.
                            rRow.Item("Option") = "CGLONG"

                            Dim calcTot As Decimal = CDec((Math.Abs(Decimal.Parse(line(6).Trim, nProvider)) * Decimal.Parse(line(5).Trim, nStyle, nProvider)).ToString("N2"))
                            If calcTot <> Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider)) Then
                                rRow.Item("Fees") = Math.Abs(calcTot - Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider)))

                            End If
                        ElseIf line(3).Trim.Equals("Dividend") Then
                            ' Unlike the buy/sell branch, the difference here is signed and
                            ' unrounded. It is kept only when its size is at least 0.02, so small
                            ' rounding gaps are ignored.
                            feeAmount = Decimal.Parse(line(4).Trim, nStyle, nProvider) - Decimal.Parse(line(6).Trim, nProvider) * Decimal.Parse(line(5).Trim, nStyle, nProvider)
                            If Math.Abs(feeAmount) >= 0.02 Then
                                rRow.Item("Fees") = feeAmount
                            End If

                        ElseIf line(3).Trim.Equals("Beginning Balance") Then
                            ' Opening positions take units from column 7, and Total is computed as
                            ' units × price instead of being read from the file.
                            rRow.Item("Units") = Math.Abs(Decimal.Parse(line(7).Trim, nStyle, nProvider))
                            rRow.Item("Total") = Math.Abs(Decimal.Parse(line(7).Trim, nStyle, nProvider)) * Decimal.Parse(line(5).Trim, nStyle, nProvider)
                            rRow.Item("SecAcc") = "CASH"
                            rRow.Item("FundAcc") = "IN"
                            rRow.Item("Option") = "LONG"

                        End If

                        retTable.Rows.Add(rRow)
                        ' An action whose last word is "fee" (any case) also gets a second row
                        ' booked as an expense.
                        If line(3).Trim.Split(" ").Last.Trim.Equals("fee", StringComparison.OrdinalIgnoreCase) Then

                            ' The extra row takes the next counter value, so its FITID differs
                            ' from the row just added.
                            If dateDict.ContainsKey(dDate.ToShortDateString) Then
                                dateDict.Item(dDate.ToShortDateString) += 1
                            Else
                                dateDict.Add(dDate.ToShortDateString, 1)
                            End If

                            rRow = retTable.NewRow

                            rRow.Item("tDate") = dDate
                            rRow.Item("sDate") = dDate
                            rRow.Item("FITID") = $"FITID{Format(CDate(rRow.Item("tDate").ToString), "yyyyMMdd")}{dateDict.Item(dDate.ToShortDateString):000}"


                            rRow.Item("Ticker") = (From stockRow As DataRow In stockTable.Rows Where stockRow.Item("Name").Equals(line(1).Trim) Select stockRow.Item("Ticker")).FirstOrDefault
                            rRow.Item("OAction") = $"{line(3).Trim}_FEE"
                            rRow.Item("Action") = GetAction(line(3).Trim, True)
                            ' Units equal the absolute total at price 1, so the expense row's
                            ' total matches its units.
                            rRow.Item("Units") = Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider))
                            rRow.Item("Price") = 1.0
                            rRow.Item("Total") = Math.Abs(Decimal.Parse(line(4).Trim, nStyle, nProvider))
                            rRow.Item("Memo") = line(3).Trim


                            feeAmount = Decimal.Parse(line(4).Trim, nStyle, nProvider) - Decimal.Parse(line(6).Trim, nProvider) * Decimal.Parse(line(5).Trim, nStyle, nProvider)
                            If Math.Abs(feeAmount) >= 0.02 Then
                                rRow.Item("Fees") = feeAmount
                            End If

                            retTable.Rows.Add(rRow)

                        End If
                    End If

                End If

            Catch ex As Exception
                ' A failing line is logged with all its fields and the loop moves on to the next
                ' line.
                elist.AppendLine($"Error: {ex.Message} - {String.Join(", ", line)}")
            End Try

        Next

        If retTable.Rows.Count = 0 Then
            ' Logged errors are shown in a message when no row was produced, else in the log.
            MessageBox.Show($"The following errors were logged:{vbCrLf}{vbCrLf}{elist}", "Error(s) loading Lightspeed CSV file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            elist.Clear()
        Else
            tBox.AppendText(elist.ToString)
            ' This branch runs only when rows exist, so CopyToDataTable has rows to copy. The
            ' result is ordered newest first.
            retTable = (From row As DataRow In retTable.AsEnumerable Order By CDate(row.Item("tDate")) Descending Select row).CopyToDataTable
            If rList.Count > 0 Then
                UpdateStockTable(stockTable, rList.Distinct.ToList, tBox)
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Maps file action names to the caller's action names. When isFee is True, fee actions become
    ''' "Expense" instead of "Sell".
    ''' </summary>
    Private Function GetAction(ByVal action As String, Optional isFee As Boolean = False) As String
        Try
            Select Case action
                Case "Beginning Balance"
                    Return "Mutual Fund - Transfer"
                Case "Contributions"
                    Return "Mutual Fund - Buy"
                Case "Advisory Fee"
                    Return $"Mutual Fund - {If(isFee, "Expense", "Sell")}"
                Case "Recordkeeping Fee"
                    Return $"Mutual Fund - {If(isFee, "Expense", "Sell")}"
                Case "Capital Gains"
                    Return "Mutual Fund - Re Invest"
                Case "Dividend"
                    Return "Mutual Fund - Re Invest"
                Case Else
                    ' Unlisted actions ending in the word "fee" are treated like the listed fees.
                    ' For example, "Custody Fee" gives "Mutual Fund - Sell". Any other action is
                    ' returned unchanged.
                    Return If(action.Trim.Split(" ").Last.Trim.Equals("fee", StringComparison.OrdinalIgnoreCase), $"Mutual Fund - {If(isFee, "Expense", "Sell")}", action)

            End Select
        Catch ex As Exception
            ' A Nothing action reaches Case Else, where Trim throws, and is returned as is.
            Return action
        End Try

    End Function

    ''' <summary>
    ''' Merges each StockID into stockTable by Ticker, adding a row when none matches. Per-item
    ''' errors are written to xBox, and the loop continues.
    ''' </summary>
    Private Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox)

        For Each ID As StockID In stockList
            Try
                Dim xCount As Integer = 0
                Dim locRow As DataRow = (From srow In stockTable.Rows Where srow.Item("Ticker").Equals(ID.xTicker)).FirstOrDefault
                Try
                    ' The next synthetic CUSIP number is one more than the largest numeric suffix
                    ' among "iCreateOFX" CUSIPs. For example, iCreateOFX0007 leads to 8. With none
                    ' present, DefaultIfEmpty gives 0 + 1. A suffix that is not a number also
                    ' falls back to 1.
                    xCount = (From srow As DataRow In stockTable.Rows Where srow.Item("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x.Item("CUSIP").ToString.Replace("iCreateOFX", vbNullString))).DefaultIfEmpty.Max + 1
                Catch ex As Exception
                    xCount = 1
                End Try
                If locRow Is Nothing Then
                    Dim nRow As DataRow = stockTable.NewRow
                    ' ItemArray fills the first five columns positionally as Ticker, Name, CUSIP,
                    ' Price, PriceDate. A Nothing CUSIP gets the synthetic one, padded to four
                    ' digits.
                    nRow.ItemArray = {ID.xTicker, ID.xName, If(IsNothing(ID.xCUSIP), $"iCreateOFX{xCount.ToString("0000")}", ID.xCUSIP), ID.xPrice, ID.xPriceDate}
                    stockTable.Rows.Add(nRow)
                Else
                    locRow.BeginEdit()
                    ' A Nothing name or CUSIP keeps the existing value, and a zero price leaves
                    ' both Price and PriceDate untouched.
                    locRow.Item("Name") = If(IsNothing(ID.xName), locRow.Item("Name"), ID.xName)
                    locRow.Item("CUSIP") = If(IsNothing(ID.xCUSIP), locRow.Item("CUSIP"), ID.xCUSIP)
                    If ID.xPrice <> 0 Then
                        locRow.Item("Price") = ID.xPrice
                        locRow.Item("PriceDate") = ID.xPriceDate
                    End If

                    locRow.EndEdit()
                End If
            Catch ex As Exception
                xBox.AppendText("updStock: " + ex.Message + vbCrLf + String.Join(", ", {ID.xName, ID.xTicker, ID.xCUSIP}) + vbCrLf + vbCrLf)
            End Try
        Next
    End Sub

    Public Structure StockID
        Implements IEquatable(Of StockID)

        Dim xTicker As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As Date
        Dim xCUSIP As String

        ''' <summary>
        ''' Returns True only when this instance's PriceDate is strictly later than other's and
        ''' Ticker and Name match. CUSIP is compared only when both sides have one.
        ''' </summary>
        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            If IsNothing(other.xCUSIP) OrElse IsNothing(xCUSIP) Then
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xName.Equals(other.xName)
            Else
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso xTicker.Equals(other.xTicker) AndAlso xCUSIP.Equals(other.xCUSIP) AndAlso xName.Equals(other.xName)
            End If
        End Function
    End Structure

End Class
