' Turns a comma-separated transaction file with the columns Date, Action, Ticker, Units, Price and
' Total into rows of a transactions DataTable that the caller passes in, and builds a toolbar
' button for the import. Gettrans reads the file one line at a time. It maps each known action
' code to one or two rows, each with a generated FITID, and collects a StockID for every security
' row it writes. After the whole file is read, row failures go to the given TextBox, and the
' collected StockIDs go to UpdateStockTable, which adds or refreshes rows in the securities table.
' Action codes that are not mapped are listed in a message box, and both tables must already have
' every column the code writes by name.
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Two members an importer exposes: one builds its toolbar button, the other fills tables passed in
''' by the caller from a file.
''' </summary>
Public Interface IDynamic
    Function GetButton(ByVal btName As String) As ToolStripButton
    ''' <summary>
    ''' fpath is the file to read, retTable receives transaction rows, stockTable receives
    ''' securities, and tBox receives the error text for each failed row.
    ''' </summary>
    Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean
End Interface

''' <summary>
''' Holds no fields, so each call works only on its arguments and leaves nothing behind between
''' imports.
''' </summary>
Public Class Custom1
    Implements IDynamic
    ''' <summary>
    ''' One security seen in the file, carried from Gettrans to UpdateStockTable; xName is filled
    ''' with the ticker, and Gettrans never assigns xCUSIP, so it stays Nothing.
    ''' </summary>
    Structure StockID
        Dim xTicker As String
        Dim xCUSIP As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As DateTime
    End Structure

    ''' <summary>
    ''' Builds a fixed 140x40 button that shows only the embedded custom image at its natural size.
    ''' btName becomes Text, which the Image display style does not draw, the tooltip is off, and
    ''' Name and Tag are both the fixed string Custom1 rather than btName.
    ''' </summary>
    Public Function GetButton(ByVal btName As String) As ToolStripButton Implements IDynamic.GetButton
        Dim abutton As New ToolStripButton
        With abutton
            .AutoSize = False
            .Size = New Size(140, 40)
            .Name = "Custom1"
            .Text = btName
            .ToolTipText = String.Empty
            .AutoToolTip = False
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .Image = My.Resources.custom
            .ImageScaling = ToolStripItemImageScaling.None
            .Tag = "Custom1"
        End With
        Return abutton
    End Function

    ''' <summary>
    ''' Reads fpath, appends rows to retTable and hands the collected securities to
    ''' UpdateStockTable; every path that completes returns False.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, ByVal retTable As DataTable, ByVal stockTable As DataTable, ByVal tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        ' The box is cleared first, so only this import's errors are shown in it.
        tBox.Clear()
        Dim msg As StringBuilder = New StringBuilder()
        ' The list can hold the same ticker many times, once per row; UpdateStockTable resolves
        ' the repeats.
        Dim stockList As List(Of StockID) = New List(Of StockID)()
        Dim cols() As String = {}

        Dim theDate As DateTime = Nothing
        Dim row1 As DataRow = Nothing
        ' Holds each unmapped action code once, in the order it first appears.
        Dim actionsList = New List(Of String)

        ' tempdate, time added to the date to make it unique. Can have multiple itemsat different price for the same date.
        Dim tempDates As New Dictionary(Of DateTime, Integer)
        ' One en-US culture serves both the date formats and usDbl, so parsing does not follow the
        ' machine's regional settings.
        Dim usCulture As New Globalization.CultureInfo("en-US")
        ' Numbers are read in en-US, with CDbl's currency signs, separators and brackets.
        Dim usDbl As Func(Of String, Double) = Function(s) Double.Parse(s, Globalization.NumberStyles.Any, usCulture)

        ' Reads the file as code page 1252 text; the Using disposes the parser, closing the file,
        ' even when an exception escapes the loop.
        Using MyReader As New TextFieldParser(fpath, System.Text.Encoding.GetEncoding(1252))
            MyReader.TextFieldType = FieldType.Delimited
            MyReader.Delimiters = New String() {","}

            ' Quoted fields may contain commas, so a Total written as "1,234.50" stays one field
            ' and usDbl reads it as 1234.5.
            MyReader.HasFieldsEnclosedInQuotes = True

            While Not MyReader.EndOfData
                ' A header line, a line whose first field is not in M/d/yyyy or MM/dd/yyyy form,
                ' or a line with a blank Action is skipped without any message.
                cols = MyReader.ReadFields()
                ' "Date","Action","Ticker","Units","Price","Total"
                If DateTime.TryParseExact(cols(0).Trim(), New String() {"M/d/yyyy", "MM/dd/yyyy"}, usCulture, Globalization.DateTimeStyles.None, theDate) AndAlso Not String.IsNullOrEmpty(cols(1).Trim()) Then
                    ' A row that fails, for example parsing a blank or non-numeric field,
                    ' is reported in tBox and the import goes on. Rows already added for that
                    ' line stay in retTable.
                    Try
                        ' Unique dates time added for multiple trans 
                        If tempDates.ContainsKey(theDate) Then
                            ' The count is the number of rows given this date so far and becomes
                            ' the FITID suffix, so the third row on the same day gets 003.
                            tempDates(theDate) = tempDates(theDate) + 1
                        Else
                            tempDates.Add(theDate, 1)
                        End If
                        row1 = retTable.NewRow()
                        With row1
                            .Item("sDate") = theDate
                            .Item("tDate") = theDate
                            ' The FITID is the text FITID, the date as yyyyMMdd, and the per-date
                            ' count as three digits; a date's first row ends in 001, and a count
                            ' above 999 makes the suffix four digits long.
                            .Item("FITID") = String.Format("FITID{0}{1}", CType(row1("tDate"), Date).ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))

                            ' Codes are matched exactly after trimming, so case and inner spaces
                            ' matter. BYD and SLW each yield two rows; every other code yields
                            ' one.
                            Select Case cols(1).Trim()
                                Case "BYD"
                                    .Item("OAction") = String.Format("{0}a", cols(1).Trim())
                                    .Item("Action") = "Cash Deposit"
                                    ' Abs makes the deposit positive whatever the sign of Total in
                                    ' the file, so -500 and 500 both give 500 units at price 1.
                                    .Item("Units") = Math.Abs(usDbl(cols(5).Trim()))
                                    .Item("Price") = 1
                                    .Item("Total") = Math.Abs(usDbl(cols(5).Trim()))
                                    retTable.Rows.Add(row1)

                                    ' The buy half of the pair bumps the per-date counter, so a
                                    ' first BYD on a date gives the deposit suffix 001 and the buy
                                    ' suffix 002, and the date's next row starts at 003.
                                    row1 = retTable.NewRow()
                                    With row1
                                        theDate.AddSeconds(1)
                                        .Item("sDate") = theDate
                                        .Item("tDate") = theDate
                                        tempDates(theDate) = tempDates(theDate) + 1
                                        .Item("OAction") = String.Format("{0}b", cols(1).Trim())
                                        .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                        .Item("Action") = "Mutual Fund - Buy"
                                        .Item("Ticker") = cols(2).Trim()
                                        .Item("Units") = usDbl(cols(3).Trim())
                                        .Item("Price") = usDbl(cols(4).Trim())
                                        .Item("Total") = usDbl(cols(5).Trim())
                                        ' Only the buy half of BYD records a security; the deposit
                                        ' row carries no ticker.
                                        Dim astock As New StockID
                                        With astock
                                            .xTicker = row1.Item("Ticker").ToString
                                            .xName = row1.Item("Ticker").ToString
                                            .xPriceDate = CDate(row1.Item("tDate"))
                                            ' CDec turns a DBNull price into 0 by way of Nothing;
                                            ' here Price was just parsed, so it holds the row's
                                            ' price.
                                            .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                        End With
                                        stockList.Add(astock)
                                    End With
                                    retTable.Rows.Add(row1)
                                ' SLW writes the sale first and then a cash withdrawal for Total;
                                ' unlike BYD, the cash amounts keep the sign given in the file.
                                Case "SLW"
                                    .Item("OAction") = String.Format("{0}a", cols(1).Trim())
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    .Item("Action") = "Mutual Fund - Sell"
                                    .Item("Ticker") = cols(2).Trim()
                                    .Item("Units") = usDbl(cols(3).Trim())
                                    .Item("Price") = usDbl(cols(4).Trim())
                                    .Item("Total") = usDbl(cols(5).Trim())
                                    Dim astock As New StockID
                                    With astock
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)

                                    ' The withdrawal takes the counter value after the sale's, so
                                    ' the sale ends in 001 and the withdrawal in 002 when the date
                                    ' is new.
                                    row1 = retTable.NewRow()
                                    With row1
                                        theDate.AddSeconds(1)
                                        tempDates(theDate) = tempDates(theDate) + 1
                                        .Item("OAction") = String.Format("{0}b", cols(1).Trim())
                                        .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                        .Item("sDate") = theDate
                                        .Item("tDate") = theDate
                                        .Item("Action") = "Cash Withdrawal"
                                        .Item("Units") = usDbl(cols(5).Trim())
                                        .Item("Price") = 1
                                        .Item("Total") = usDbl(cols(5).Trim())

                                    End With
                                    retTable.Rows.Add(row1)
                                ' BUY maps straight to a single Mutual Fund - Buy row, with no
                                ' cash row alongside it.
                                Case "BUY"
                                    .Item("OAction") = cols(1).Trim()
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    .Item("Action") = "Mutual Fund - Buy"
                                    .Item("Ticker") = cols(2).Trim()
                                    .Item("Units") = usDbl(cols(3).Trim())
                                    .Item("Price") = usDbl(cols(4).Trim())
                                    .Item("Total") = usDbl(cols(5).Trim())
                                    Dim astock As New StockID
                                    With astock
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)
                                Case "CGR", "SGR", "DRI"
                                    .Item("OAction") = cols(1).Trim()
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    .Item("Action") = "Mutual Fund - Re Invest"
                                    .Item("Ticker") = cols(2).Trim()
                                    .Item("Units") = usDbl(cols(3).Trim())
                                    .Item("Price") = usDbl(cols(4).Trim())
                                    .Item("Total") = usDbl(cols(5).Trim())
                                    ' CGR maps to option CGLONG and SGR to CGSHORT; DRI, the only
                                    ' other code that reaches this case, maps to DIV.
                                    .Item("option") = If(cols(1).Trim().Equals("CGR"), "CGLONG", If(cols(1).Trim().Equals("SGR"), "CGSHORT", "DIV"))
                                    Dim astock As New StockID
                                    With astock
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)
                                Case "DV+"
                                    .Item("OAction") = cols(1).Trim()
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    .Item("Action") = "Mutual Fund - DIV Income"
                                    .Item("Ticker") = cols(2).Trim()
                                    ' A cash dividend is booked as Total units at price 1, so
                                    ' Units equals Total; that 1 is no price of the fund.
                                    .Item("Units") = usDbl(cols(5).Trim())
                                    .Item("Price") = 1
                                    .Item("Total") = usDbl(cols(5).Trim())
                                    .Item("option") = "DIV"
                                    Dim astock As New StockID
                                    With astock
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        ' The zero price keeps a dividend from replacing the
                                        ' stored share price, because UpdateStockTable skips zero
                                        ' prices once a price has been stored.
                                        .xPrice = 0D
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)
                                Case "CGD", "SGD"
                                    .Item("OAction") = cols(1).Trim()
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    ' CGD gives the action Mutual Fund - CG Long with option
                                    ' CGLONG; SGD gives Mutual Fund - CG Short with CGSHORT.
                                    .Item("Action") = String.Format("Mutual Fund - {0}", If(cols(1).Trim().Equals("CGD"), "CG Long", "CG Short"))
                                    .Item("Ticker") = cols(2).Trim()
                                    .Item("Units") = usDbl(cols(3).Trim())
                                    .Item("Price") = usDbl(cols(4).Trim())
                                    .Item("Total") = usDbl(cols(5).Trim())
                                    .Item("option") = If(cols(1).Trim().Equals("CGD"), "CGLONG", "CGSHORT")

                                    Dim astock As New StockID
                                    With astock
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)
                                ' Unknown codes pass through unchanged as the Action, and
                                ' every column after Action is optional. Blank fields stay
                                ' DBNull instead of failing to parse.
                                Case Else
                                    .Item("OAction") = cols(1).Trim()
                                    .Item("FITID") = String.Format("FITID{0}{1}", theDate.ToString("yyyyMMdd"), tempDates(theDate).ToString("000"))
                                    .Item("Action") = cols(1).Trim()
                                    If Not String.IsNullOrEmpty(cols(2).Trim()) Then .Item("Ticker") = cols(2).Trim()
                                    If Not String.IsNullOrEmpty(cols(3).Trim()) Then .Item("Units") = usDbl(cols(3).Trim())
                                    If Not String.IsNullOrEmpty(cols(4).Trim()) Then .Item("Price") = usDbl(cols(4).Trim())
                                    If Not String.IsNullOrEmpty(cols(5).Trim()) Then .Item("Total") = usDbl(cols(5).Trim())
                                    Dim astock As New StockID
                                    With astock
                                        ' A blank ticker leaves DBNull in the row, which ToString
                                        ' turns into an empty string, and the entry still goes to
                                        ' UpdateStockTable.
                                        .xTicker = row1.Item("Ticker").ToString
                                        .xName = row1.Item("Ticker").ToString
                                        .xPriceDate = CDate(row1.Item("tDate"))
                                        .xPrice = CDec(If(IsDBNull(row1("Price")), Nothing, row1("Price")))
                                    End With
                                    stockList.Add(astock)
                                    retTable.Rows.Add(row1)

                                    ' Each unknown code is listed once in the final message,
                                    ' however many rows use it.
                                    If Not actionsList.Contains(cols(1).Trim()) Then
                                        actionsList.Add(cols(1).Trim())
                                    End If
                            End Select
                        End With
                    Catch ex As Exception
                        ' Each report line is the exception text followed by the values the row
                        ' held so far, separated by commas; the row that failed is not added to
                        ' retTable.
                        msg.Append(String.Format("{0} -> {1}{2}", ex.Message, String.Join(", ", row1.ItemArray), vbCrLf))
                    End Try

                End If
            End While
        End Using

        ' Errors are shown only after the whole file is read, one line per failed row.
        If msg.Length > 0 Then
            tBox.AppendText(msg.ToString())
        End If

        ' Securities are written once, after parsing, in file order; the transaction rows are
        ' already in retTable whether or not this runs.
        If stockList.Count > 0 Then
            UpdateStockTable(stockTable, stockList)
        End If
        If actionsList.Count > 0 Then
            MessageBox.Show(String.Format("The following actions have not been mapped.{0}Please map through the Actions dialog:{1}{2}{3}{4}", vbCrLf, vbCrLf, vbCrLf, String.Join(", ", actionsList.ToArray()), vbCrLf), "Un mapped actions.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Rows.Count includes any rows retTable held before the call, so the empty-file warning
        ' shows only when the table ends up empty.
        If retTable.Rows.Count = 0 AndAlso stockList.Count = 0 Then
            MessageBox.Show(String.Format("No transactions found. Expected file header is:{0}{1} Date,Action,Ticker,Units,Price,Total.{2}.", vbCrLf, vbCrLf, vbCrLf), "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds or updates one stockTable row for each StockID, matching on the Ticker text. A new row
    ''' is added at once, so a later entry with the same ticker in the same list finds it and takes
    ''' the update path.
    ''' </summary>
    Public Sub UpdateStockTable(ByVal stockTable As DataTable, ByVal stockList As List(Of StockID))
        For Each item In stockList
            'Stock may have been split. Find the stock with the right ticker..if not create a new row.

            Dim row1 = (From x As DataRow In stockTable.Rows Where x.Item("Ticker").ToString() = item.xTicker).FirstOrDefault()
            ' The match is exact, case-sensitive string equality, and the first matching row wins.
            If row1 Is Nothing Then
                Dim cusipNumber As Integer
                Try
                    ' A new CUSIP is iCreateOFX plus a number one above the largest existing such
                    ' number, so iCreateOFX0007 and iCreateOFX0012 give iCreateOFX0013. Max on an
                    ' empty set throws, as does a suffix CInt cannot read, and the catch then
                    ' falls back to 1.
                    cusipNumber = (From x As DataRow In stockTable.Rows Where x.Item("CUSIP").ToString().StartsWith("iCreateOFX") Select CInt(x.Item("CUSIP").ToString().Replace("iCreateOFX", Nothing))).Max() + 1
                Catch ex As Exception
                    cusipNumber = 1
                End Try
                row1 = stockTable.NewRow()
                ' ItemArray fills columns by position, so stockTable's first five columns must be
                ' Ticker, Name, CUSIP, Price and PriceDate, in that order.
                row1.ItemArray = New Object() {item.xTicker, item.xName, "iCreateOFX" & cusipNumber.ToString("0000"), item.xPrice, item.xPriceDate}
                stockTable.Rows.Add(row1)
            Else
                ' BeginEdit and EndEdit commit the three column changes as one edit.
                row1.BeginEdit()
                ' The existing CUSIP is kept when xCUSIP is Nothing, which holds for every entry
                ' that Gettrans builds.
                row1.Item("CUSIP") = If(IsNothing(item.xCUSIP), row1.Item("CUSIP"), item.xCUSIP)
                ' A stored price is replaced only by a nonzero price dated strictly later than the
                ' stored PriceDate, while an empty Price takes the entry's price, even 0. For
                ' example, a stored 10.50 with an earlier date and an entry of 11.25 dated later
                ' change both Price and PriceDate, but a DV+ entry with price 0 changes neither.
                row1.Item("Price") = If(IsDBNull(row1.Item("Price")), item.xPrice, If(item.xPriceDate.ToOADate() > CDate(row1.Item("PriceDate")).ToOADate() AndAlso item.xPrice <> FormatNumber(0, 2) AndAlso Not IsNothing(item.xPrice), item.xPrice, row1.Item("Price")))
                ' This runs after the Price update because both tests read the stored PriceDate;
                ' done first, it would make the Price test compare the entry's date with itself,
                ' and that test would never pass.
                row1.Item("PriceDate") = If(IsDBNull(row1.Item("PriceDate")), item.xPriceDate, If(item.xPriceDate.ToOADate() > CDate(row1.Item("PriceDate")).ToOADate() AndAlso item.xPrice <> FormatNumber(0, 2) AndAlso Not IsNothing(item.xPrice), item.xPriceDate, row1.Item("PriceDate")))
                row1.EndEdit()
            End If
        Next
    End Sub
End Class
