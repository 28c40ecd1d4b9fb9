' Imports a brokerage CSV export into the caller's tables through the IDynamic contract. Gettrans
' reads the file one line at a time and acts on the header rows it finds. After a transaction
' header, each following dated row becomes a row of retTable. After a holdings header, ticker and
' name pairs are collected. An "Account" line stores an account tag in the text box's Tag.
' Securities not found by name are collected as StockID values and, once the whole file is read,
' handed through Distinct to UpdateStockTable, which inserts or edits rows of stockTable; row
' errors are collected and reported instead of stopping the import.
Imports Microsoft.VisualBasic.FileIO

Public Class TDTrustCanada
        Implements IDynamic


    ''' <summary>
    ''' Holds one security bound for stockTable. Fields left unset tell UpdateStockTable to keep the
    ''' stored value: Nothing for name and CUSIP, 0 for price, Date.MinValue for the price date.
    ''' </summary>
    Public Structure StockID
        Implements IEquatable(Of StockID)
        Public xTicker As String
        Public xName As String
        Public xPrice As Decimal
        Public xPriceDate As Date
        Public xCUSIP As String

        Public Overloads Function Equals(other As StockID) As Boolean Implements IEquatable(Of StockID).Equals
            ' Returns True only when the other value's price date is strictly earlier than this
            ' one's and the tickers and names match; the CUSIPs are also compared when both are
            ' set. Two values with the same price date, such as both Date.MinValue, compare as not
            ' equal.
            If Not IsNothing(other.xCUSIP) AndAlso Not IsNothing(xCUSIP) Then
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso
                        xTicker.Equals(other.xTicker) AndAlso
                        xCUSIP.Equals(other.xCUSIP) AndAlso
                        xName.Equals(other.xName)
            Else
                Return other.xPriceDate.ToOADate < xPriceDate.ToOADate AndAlso
                        xTicker.Equals(other.xTicker) AndAlso
                        xName.Equals(other.xName)
            End If

        End Function
    End Structure


    ''' <summary>
    ''' Builds a fixed 140 by 40 image-only toolbar button. btName goes into Text, which the Image
    ''' display style does not draw.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return New ToolStripButton() With {
                .AutoSize = False,
                .Size = New System.Drawing.Size(140, 40),
                .Name = "TDTrustCanada",
                .Text = btName,
                .ToolTipText = String.Empty,
                .AutoToolTip = False,
                .DisplayStyle = ToolStripItemDisplayStyle.Image,
                .Image = My.Resources.td,
                .ImageScaling = ToolStripItemImageScaling.None,
                .Tag = "TDTrustCanada"
            }
    End Function

    ''' <summary>
    ''' Gathers the ISO currency code of the region of each specific culture, once per code, sorted
    ''' alphabetically. Neutral cultures and the empty invariant name are skipped before RegionInfo
    ''' is built from the name, and any culture whose RegionInfo constructor throws is passed over.
    ''' </summary>
    Private Function GetCurrencies() As String()
        Dim currencies As New List(Of String)

        For Each culture In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.AllCultures)
            Try
                If culture.IsNeutralCulture OrElse String.IsNullOrEmpty(culture.Name) Then Continue For

                Dim region As New System.Globalization.RegionInfo(culture.Name)
                Dim currencySymbol As String = region.ISOCurrencySymbol

                If Not currencies.Contains(currencySymbol) Then
                    currencies.Add(currencySymbol)
                End If
            Catch ex As Exception
                ' Ignore any cultures that cause errors
            End Try

        Next

        ' Sort the list of currencies alphabetically
        Return currencies.OrderBy(Function(x) x).ToArray()
    End Function

    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        Dim dbcurr As String = String.Empty
        ' The currency prompt is skipped only when the path contains lowercase "holdings". Closing
        ' the dialog without a choice gives "CAD", and a skipped prompt leaves the currency empty.
        If Not fpath.Contains("holdings") Then
            Using cDialog As New CurrencyDialog

                cDialog.currencies = GetCurrencies()
                cDialog.ShowDialog()
                dbcurr = If(cDialog.selectedCurrency Is Nothing, "CAD", cDialog.selectedCurrency)
            End Using
        End If

        ' Stored security names, used below first for an exact match on Description and then for a
        ' prefix match.
        Dim stkNamesDB = (From x As DataRow In stockTable.Rows Select CStr(x("Name"))).ToList

        Dim stockList2Add As New List(Of StockID)
        Dim description As String = String.Empty
        Dim msg As New Text.StringBuilder


        Using csvParser As TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(fpath)
            csvParser.Delimiters = New String() {","}
            csvParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            csvParser.HasFieldsEnclosedInQuotes = True
            Dim currentline() As String

            While Not csvParser.EndOfData
                currentline = csvParser.ReadFields()
                ' Intersect yields distinct values, so a count of 8 means every listed transaction
                ' column is present in this line.
                If currentline.Intersect({"Trade Date", "Settle Date", "Description", "Action", "Quantity", "Price", "Commission", "Net Amount"}).Count >= 8 Then
                    Dim headers As New Dictionary(Of String, Integer)
                    For Each item In currentline
                        ' The key is trimmed but the index comes from the untrimmed item. A
                        ' repeated header name makes Add throw.
                        headers.Add(item.Trim, Array.IndexOf(currentline, item))
                    Next

                    ' Counts rows per trade date so that each transaction gets a distinct FITID
                    ' within the file.
                    Dim dayCount As New Dictionary(Of Date, Integer)
                    Dim tDay As Date
                    Dim settleDay As Date
                    Dim drNew As DataRow
                    While Not csvParser.EndOfData
                        currentline = csvParser.ReadFields

                        ' Month names are read in English on any machine culture.
                        ' Rows whose trade date does not parse are skipped without any message.
                        If Date.TryParseExact(currentline(headers("Trade Date")), {"d MMM yyyy",
                                                                   "dd MMM yyyy"},
                                                  Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None,
                                                  tDay) Then
                            ' The count goes up before the row is built, so a row that later fails
                            ' still uses up its sequence number.
                            If dayCount.ContainsKey(tDay) Then
                                dayCount(tDay) = dayCount(tDay) + 1
                            Else
                                dayCount.Add(tDay, 1)
                            End If

                            drNew = retTable.NewRow
                            Try
                                drNew("tDate") = tDay.ToShortDateString

                                ' The settle date falls back to the trade date when the column is
                                ' missing, blank or not in the accepted formats.
                                If headers.ContainsKey("Settle Date") AndAlso Not String.IsNullOrEmpty(currentline(headers("Settle Date")).Trim) AndAlso Date.TryParseExact(currentline(headers("Settle Date")), {"d MMM yyyy",
                                                                   "dd MMM yyyy"},
                                                  Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None,
                                                  settleDay) Then
                                    drNew("sDate") = settleDay.ToShortDateString
                                Else
                                    drNew("sDate") = tDay.ToShortDateString
                                End If


                                drNew("Currency") = dbcurr
                                ' The FITID is "FITID" plus yyyyMMdd plus the per-day count padded
                                ' to three digits, so the third row on a given day ends in "003".
                                ' tDate is read back with CDate, which uses the current culture.
                                drNew("FITID") = $"FITID{CDate(drNew("tDate")):yyyyMMdd}{dayCount(tDay):000}"

                                drNew("Action") = currentline(headers("Action")).Trim()
                                drNew("OAction") = If(IsDBNull(drNew("Action")), String.Empty, CStr(drNew("Action")))

                                ' Quantity keeps its sign, while price, commission and net amount
                                ' are stored as absolute values. A blank cell leaves the column
                                ' unset, and a cell that does not parse throws, so the whole row
                                ' is dropped and reported.
                                If Not String.IsNullOrEmpty(currentline(headers("Quantity")).Trim) Then drNew("Units") = Double.Parse(currentline(headers("Quantity")).Trim(), Globalization.CultureInfo.InvariantCulture)
                                If Not String.IsNullOrEmpty(currentline(headers("Price")).Trim) Then drNew("Price") = Math.Abs(Double.Parse(currentline(headers("Price")).Trim(), Globalization.CultureInfo.InvariantCulture))
                                If Not String.IsNullOrEmpty(currentline(headers("Commission")).Trim) Then drNew("Fees") = Math.Abs(Double.Parse(currentline(headers("Commission")).Trim(), Globalization.CultureInfo.InvariantCulture))
                                If Not String.IsNullOrEmpty(currentline(headers("Net Amount")).Trim) Then drNew("Total") = Math.Abs(Double.Parse(currentline(headers("Net Amount")).Trim(), Globalization.CultureInfo.InvariantCulture))
                                description = currentline(headers("Description"))

                                ' Ticker lookup order: an exact name match, then the first stored
                                ' name that is a prefix of the description, then a generated
                                ' ticker for rows with a non-zero quantity. Rows with no quantity
                                ' or a zero quantity get no ticker.
                                If Not stkNamesDB.Contains(currentline(headers("Description"))) Then
                                    If stkNamesDB.Where(Function(x) description.StartsWith(x)).Any Then
                                        drNew("Ticker") = (From x As DataRow In stockTable.Rows
                                                           Where Not IsDBNull(x("Name")) AndAlso
                                                           Not IsDBNull(x("Ticker")) AndAlso
                                                           description.StartsWith(x("Name"))
                                                           Select CStr(x("Ticker"))).FirstOrDefault
                                    Else
                                        If Not String.IsNullOrEmpty(currentline(headers("Quantity")).Trim) AndAlso Double.Parse(currentline(headers("Quantity")).Trim(), Globalization.CultureInfo.InvariantCulture) <> 0 Then
                                            stockList2Add.Add(New StockID With {.xTicker = GetTicker(description), .xName = description})
                                            drNew("Ticker") = stockList2Add.Last.xTicker
                                        End If
                                    End If
                                Else
                                    drNew("Ticker") = (From x As DataRow In stockTable.Rows
                                                       Where x("Name") = description
                                                       Select CStr(x("Ticker"))).FirstOrDefault
                                End If

                                retTable.Rows.Add(drNew)
                            Catch ex As Exception
                                ' The row is not added, and the message lists the columns filled
                                ' so far.
                                msg.Append("Add row:" & ex.Message & vbCrLf & String.Join(", ", drNew.ItemArray) & vbCrLf & vbCrLf)
                            End Try
                        End If

                    End While
                    If msg.Length > 0 Then tBox.AppendText(msg.ToString)
                ElseIf currentline.Intersect({"Symbol", "Market", "Description", "Quantity", "Average Cost", "Price", "Book Cost", "Market Value"}).Count = 8 Then
                    tBox.Tag = String.Empty
                    msg.Clear()
                    While Not csvParser.EndOfData
                        currentline = csvParser.ReadFields

                        ' Lines missing either a symbol or a name are only reported. They are not
                        ' added.
                        If Not String.IsNullOrWhiteSpace(currentline(0).Trim) AndAlso Not String.IsNullOrWhiteSpace(currentline(2).Trim) Then
                            stockList2Add.Add(New StockID With {.xTicker = currentline(0).Trim, .xName = currentline(2).Trim})
                        Else
                            msg.Append($"Ticker = {If(String.IsNullOrEmpty(currentline(0).Trim), "Ticker not set", currentline(0).Trim)}, Name = {If(String.IsNullOrEmpty(currentline(2).Trim), "Not set", currentline(2).Trim)}{vbCrLf}")
                        End If

                    End While

                    ' This count is shown before UpdateStockTable runs, so it includes items that
                    ' may later fail there.
                    If stockList2Add.Any Then MessageBox.Show($"Adding {stockList2Add.Count} securities to database.", "Add Securties", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    If msg.Length > 0 Then MessageBox.Show($"Error adding securities to database.{vbCrLf}{vbCrLf}{msg}", "Add Securties", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                ElseIf currentline.First.Equals("Account") Then

                    ' Keeps the text after the last hyphen of the line's last field. For example,
                    ' "Cash - ABC1" gives "AC:ABC1".
                    tBox.Tag = $"AC:{currentline.Last.Split("-"c).Last.Trim}"

                End If
            End While

            ' Runs once after the whole file is read, so securities from both the transaction and
            ' holdings sections are applied together.
            If stockList2Add.Count > 0 Then UpdateStockTable(stockTable, stockList2Add.Distinct.ToList, tBox)

        End Using
        stockList2Add.Clear()
    End Function
    Private Function GetTicker(description As String) As String

        Dim tickerArray = description.Split(" "c)
        ' Joins the first character of each space-separated word that starts with a letter or
        ' digit. For example, "ABC GROWTH FUND" gives "AGF", and a word such as "&" is skipped.
        Return String.Join("", (From x In tickerArray Where Not String.IsNullOrWhiteSpace(x.Trim) AndAlso Char.IsLetterOrDigit(x) Select x(0)))
    End Function

    ''' <summary>
    ''' Matches each item to stockTable by Ticker. A new row is inserted when no match exists, and
    ''' the matching row is edited otherwise.
    ''' </summary>
    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID), xBox As TextBox)
        For Each item In stockList
            Try
                Dim drU = (From x As DataRow In stockTable.Rows Where x("Ticker").Equals(item.xTicker)).FirstOrDefault

                Dim maxId As Integer = 0
                Try
                    ' Finds the next number for generated CUSIPs: the largest numeric suffix after
                    ' "iCreateOFX" plus 1, or 1 when there is none. With iCreateOFX0007 present,
                    ' the next is iCreateOFX0008. A suffix that is not a number makes CInt throw,
                    ' which resets the value to 1.
                    maxId = (From x As DataRow In stockTable.Rows Where x("CUSIP").ToString.StartsWith("iCreateOFX") Select CInt(x("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                Catch ex As Exception
                    maxId = 1
                End Try
                If drU Is Nothing Then
                    Dim drNew = stockTable.NewRow
                    ' The values are positional, so stockTable's columns must be in the order
                    ' Ticker, Name, CUSIP, Price, PriceDate.
                    drNew.ItemArray = {item.xTicker,
                                          item.xName,
                                          If(IsNothing(item.xCUSIP), "iCreateOFX" & maxId.ToString("0000"), item.xCUSIP),
                                          item.xPrice,
                                          item.xPriceDate}
                    stockTable.Rows.Add(drNew)
                Else
                    drU.BeginEdit()
                    ' Name and CUSIP are kept when the incoming value is Nothing, Price and
                    ' PriceDate when none was read (0 and Date.MinValue).
                    drU("Name") = If(IsNothing(item.xName), drU("Name"), item.xName)
                    drU("CUSIP") = If(IsNothing(item.xCUSIP), drU("CUSIP"), item.xCUSIP)
                    drU("Price") = If(item.xPrice = 0, drU("Price"), item.xPrice)
                    drU("PriceDate") = If(item.xPriceDate = Date.MinValue, drU("PriceDate"), item.xPriceDate)
                    drU.EndEdit()
                End If
            Catch ex As Exception
                ' A failing item is logged with its name, ticker and CUSIP, and the loop goes on
                ' to the next one.
                xBox.AppendText($"updStock: {ex.Message}" & vbCrLf & String.Join(", ", {item.xName, item.xTicker, item.xCUSIP}) & vbCrLf & vbCrLf)
            End Try
        Next
    End Sub


End Class
