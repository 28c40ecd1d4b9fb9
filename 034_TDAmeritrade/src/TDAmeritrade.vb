' Imports a comma-separated brokerage transaction export into a caller-supplied transactions
' DataTable, and merges the tickers it finds into a securities DataTable. GetButton supplies the
' toolbar button for the IDynamic interface. Gettrans reads each line, copies fields from fixed
' column positions into a new row, turns the raw action text into the program's action names,
' assigns a FITID when the file gives none, and adds the row. Reinvestment lines are folded into
' earlier income rows of the same ticker, so the income must come before its reinvestment in the
' file. At the end, the ticker and price pairs are passed to UpdateStockTable, and problems are
' reported in the TextBox instead of being thrown.
Imports Microsoft.VisualBasic.FileIO

' IDynamic interface will be used to access the dll
' dll files are added to project and must have build action set to embedded resource
' to reference project resource use the format "Projnamspace.My.Resource.Resourcename"
Public Class TDAmeritrade : Implements IDynamic

    ''' <summary>
    ''' Builds a fixed 140x40 button that shows only the embedded image. btName goes into Text, but
    ''' the image-only display style keeps it from being drawn.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton _
        Implements IDynamic.GetButton
        Return New ToolStripButton With {
        .AutoSize = False,
        .Size = New System.Drawing.Size(140, 40),
            .Name = "TDAmeritrade",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.ameritrade,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "TD Ameritrade"}
    End Function

    ''' <summary>
    ''' Parses the file at fpath, filling retTable and stockTable and writing diagnostics to tBox.
    ''' It returns False on every path, so callers must read results from the tables.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean _
        Implements IDynamic.Gettrans

        ' Clears messages left over from an earlier import.
        tBox.Clear()
        ' Quoted fields are honoured, so a comma inside a quoted description does not split the
        ' line into extra fields.
        Dim dParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(fpath) With {
            .TextFieldType = FieldType.Delimited,
            .Delimiters = {","},
            .HasFieldsEnclosedInQuotes = True
        }

        Dim stockList As New List(Of StockID), rRow As DataRow = Nothing
        Dim errString As New Text.StringBuilder

        ' myDates counts generated FITIDs per date. defDate receives each parsed date through
        ' TryParseExact's ByRef argument.
        Dim myDates As New Dictionary(Of Date, Integer),
            incomeRows As List(Of DataRow) = Nothing,
            dateFmts As String() = {"MM/dd/yyyy", "M/d/yyyy"},
            defDate As Date = Nothing

        ' Maps column names to zero-based field positions. Memo and Action both read field 2, so
        ' Memo keeps the raw description while Action is later overwritten with a translated name.
        Dim headers As New Dictionary(Of String, Integer) From {
        {"Memo", 2},
        {"Action", 2},
        {"Units", 3},
        {"Ticker", 4},
        {"Price", 5},
        {"Fees", 6},
        {"Total", 7},
        {"FITID", 1}
            }

        Do While Not dParser.EndOfData
            Dim rowData As String() = dParser.ReadFields
            Try
                ' Note: File has 10 fields, the FITID field is set but is empty

                If rowData.Count < 9 OrElse String.IsNullOrEmpty(rowData(0)) Then Continue Do
                ' File end identified by text that check headers will usually skip over
                If rowData(0).Contains("***END OF FILE***") Then Exit Do

                ' A line whose first field fits neither format, such as a header line, goes to the
                ' error log. For example, "3/5/2021" fails MM/dd/yyyy but matches M/d/yyyy.
                If Date.TryParseExact(rowData(0).Trim, dateFmts, Globalization.CultureInfo.InvariantCulture,
                           Globalization.DateTimeStyles.None, defDate) = True Then

                    rRow = retTable.NewRow
                    rRow("tDate") = defDate
                    rRow("sDate") = defDate

                    ' assign datatable fields
                    For Each cPair In headers
                        ' Copies each non-blank mapped field except Action. Total is reformatted
                        ' with two decimals and group separators, so "-1234.5" becomes
                        ' "-1,234.50".
                        If Not String.IsNullOrEmpty(rowData(cPair.Value)) AndAlso
                            cPair.Key <> "Action" AndAlso
                            Not String.IsNullOrEmpty(rowData(cPair.Value).Trim) Then
                            Try
                                rRow(cPair.Key) = If(Not cPair.Key.Equals("Total"),
                                                        rowData(cPair.Value).Trim,
                                    CDbl(rowData(cPair.Value).Trim).ToString("N2"))
                            Catch ex As Exception
                                ' A value the column rejects is reported, and the row continues
                                ' with that column left empty.
                                tBox.AppendText("Line:" & dParser.LineNumber _
                                                & ", Key: " & cPair.Key _
                                                & ", value: " & rowData(cPair.Value) & vbCrLf)
                            End Try
                        End If
                    Next
                    ' OAction keeps the untranslated action text for reference.
                    rRow("OAction") = rowData(headers("Action")).Trim
                    '' check Action field
                    Select Case rowData(headers("Action")).Trim
                        ' The sign of Total decides the direction. If Total is blank, CDec fails
                        ' and the outer Catch logs and drops the line.
                        Case "ELECTRONIC NEW ACCOUNT FUNDING",
                            "CLIENT REQUESTED ELECTRONIC FUNDING RECEIPT (FUNDS NOW)"
                            rRow("Action") = If(CDec(rRow("Total")) > 0,
                                    "Cash Deposit", "Cash Withdrawal")

                        Case "INTRA-ACCOUNT TRANSFER"
                            rRow("Action") = "Journal Cash"
                            ' A positive Total sets Option to CASH and SecAcc to MARGIN; any other
                            ' Total swaps them.
                            rRow("Option") = If(CDec(rRow("Total")) > 0,
                                                "CASH", "MARGIN")
                            rRow("SecAcc") = If(CDec(rRow("Total")) > 0,
                                                "MARGIN", "CASH")

                        Case "MONEY MARKET REDEMPTION",
                            "MONEY MARKET REDEMPTION (MMDA1)",
                            "MONEY MARKET PURCHASE",
                            "MONEY MARKET PURCHASE (MMDA1)"

                            ' Money market moves are treated as cash at price 1, with Units equal
                            ' to the absolute Total. For example, Total -250.00 gives a Cash
                            ' Withdrawal of 250 units.
                            rRow("Action") = If(CDec(rRow("Total")) < 0,
                                    "Cash Withdrawal",
                                    "Cash Deposit")
                            rRow("Price") = 1
                            rRow("Units") = Math.Abs(CDec(rRow("Total")))
                            rRow("FundAcc") = "CASH"

                        Case Else
                            If rowData(headers("Action")).StartsWith("Bought") _
                                OrElse rowData(headers("Action")).StartsWith(
                                                    "DIVIDEND REINVESTMENT") Then

                                ' The cash side of a reinvestment is discarded. Continue Do skips
                                ' FITID numbering, stock collection and the table add.
                                If rowData(headers("Action")).Contains("CASH DEBIT") Then
                                    rRow.Delete()
                                    Continue Do

                                ElseIf rowData(headers("Action")).Contains("SHARES") Then

                                    ' Looks back through rows already added for dividend or
                                    ' long-term gain income on the same ticker.
                                    incomeRows = (From x As DataRow In retTable.Rows
                                             Where Not IsDBNull(x.Item("Ticker")) AndAlso
                                                 x.Item("Ticker").Equals(rRow("Ticker")) AndAlso
                                                 (x.Item("Action").Equals("Stock - DIV Income") OrElse
                                                  x.Item("Action").Equals("Stock - CG Long"))).ToList

                                    ' The first match whose Units is zero or less takes the
                                    ' reinvested share count. Its price becomes Total / Units to
                                    ' four places (50.00 / 2.5 gives 20.0000), and the new action
                                    ' name keeps it from matching again. If nothing matches, the
                                    ' shares are not recorded.
                                    For Each dRow In incomeRows
                                        If CDec(dRow("Units")) <= 0 Then
                                            dRow.BeginEdit()
                                            dRow("Units") = rRow("Units")
                                            dRow("Price") = (CDec(dRow("Total")) / CDec(dRow("Units"))).ToString("N4")
                                            dRow("Action") = "Stock - Re Invest"
                                            dRow.EndEdit()
                                            Exit For
                                        End If
                                    Next
                                    ' The shares line itself is never added as its own row.
                                    rRow.Delete()
                                    Continue Do

                                Else    ' stock bought
                                    rRow("Action") = "Stock - Buy"
                                End If
                            ElseIf rowData(headers("Action")).StartsWith("Bought") OrElse
                                            rowData(headers("Action")).StartsWith(
                                            "INTERNAL TRANSFER BETWEEN ACCOUNTS OR ACCOUNT TYPES") Then

                                rRow("Action") = "Stock - Transfer"

                            ElseIf rowData(headers("Action")).StartsWith("LONG TERM GAIN") OrElse
                                rowData(headers("Action")).StartsWith("MONEY MARKET INTEREST") OrElse
                                rowData(headers("Action")).StartsWith("QUALIFIED DIVIDEND") OrElse
                                rowData(headers("Action")).StartsWith("ORDINARY DIVIDEND") Then
                                ' LONG TERM GAIN, MONEY MARKET INTEREST and the two dividend kinds
                                ' each get a matching Option code.
                                If rowData(headers("Action")).StartsWith("LONG TERM GAIN") Then
                                    rRow("Option") = "CGLONG"
                                    rRow("Action") = "Stock - CG Long"
                                ElseIf rowData(headers("Action")).StartsWith("MONEY MARKET INTEREST") Then
                                    rRow("Option") = "INTEREST"
                                    rRow("Action") = "Stock - INT Income"
                                Else
                                    rRow("Action") = "Stock - DIV Income"
                                    rRow("Option") = "DIV"

                                End If

                            Else
                                ' for debugging
                                rRow("Action") = rowData(headers("Action"))

                            End If

                    End Select

                    If IsNothing(rRow) Then
                        Continue Do
                    End If

                    ' Only rows whose file FITID is blank get a generated one: "FITID", the date
                    ' as yyyyMMdd, and a three-digit count for that date. The second such row on
                    ' 2021-03-05 becomes FITID20210305002. The count also advances for rows later
                    ' dropped, so numbers can skip.
                    If IsDBNull(rRow("FITID")) Then
                        If myDates.ContainsKey(defDate) Then
                            myDates(defDate) += 1
                        Else
                            myDates.Add(defDate, 1)
                        End If
                        rRow("FITID") = "FITID" & Format(CDate(rRow("tDate").ToString), "yyyyMMdd") _
                                    & myDates(defDate).ToString("000")
                    End If

                    If Not String.IsNullOrEmpty(rowData(headers("Ticker"))) _
                        AndAlso Not String.IsNullOrEmpty(rowData(headers("Total"))) Then
                        ' The file has no name column, so the ticker also serves as the name. A
                        ' blank price becomes 0 through CDec(Nothing).
                        stockList.Add(New StockID With {
                                        .xTicker = rowData(headers("Ticker")),
                                        .xName = rowData(headers("Ticker")),
                                        .xPriceDate = defDate,
                                        .xPrice = CDec(If(String.IsNullOrEmpty(rowData(headers("Price"))),
                                                            Nothing, rowData(headers("Price"))))})
                    End If

                    ' note: Some reinvestment field contain zeroes
                    If IsDBNull(rRow("Total")) OrElse
                        CDec(rRow("Total")) = 0 Then
                        Try
                            ' A zero or blank Total falls back to a positive Units value,
                            ' otherwise "0.00". A blank Units makes CDec throw, which is logged
                            ' here.
                            rRow("Total") = If(CDec(rRow("Units")) > 0,
                                                rRow("Units"),
                                                FormatNumber(0, 2))
                        Catch ex As Exception
                            errString.Append("Err fixing Total: " & ex.Message & vbCrLf _
                                 & String.Join(dParser.Delimiters(0), rRow.ItemArray) & vbCrLf & vbCrLf)
                        End Try

                    End If

                    ' Zero-total rows are discarded without an error.
                    If String.IsNullOrEmpty(rRow("Total").ToString) OrElse
                      CDec(rRow("Total")) = 0 Then
                        rRow.Delete()
                    Else
                        Try
                            ' A row the table refuses, for example through a constraint, is logged
                            ' with its values joined by the parser's delimiter.
                            retTable.Rows.Add(rRow)
                        Catch ex As Exception
                            errString.Append(ex.Message & vbCrLf _
                                            & String.Join(dParser.Delimiters(0), rRow.ItemArray) & vbCrLf & vbCrLf)
                        End Try
                    End If

                Else
                    ' A date failure is logged but not shown until the loop ends, together with
                    ' other row errors.
                    errString.Append("Date Parse fail, Line number: " & dParser.LineNumber & vbCrLf _
                                    & String.Join(dParser.Delimiters(0), rowData) & vbCrLf & vbCrLf)
                End If

            Catch ex As Exception
                ' Any other failure on a line is logged with the failing method's name, and
                ' parsing moves on to the next line.
                tBox.AppendText("Line:" & dParser.LineNumber _
                                & ", Error src: " & ex.TargetSite.Name _
                                & ", msg: " & ex.Message & vbCrLf _
                                & String.Join(dParser.Delimiters(0), rowData) & vbCrLf)
            End Try
        Loop
        ' !! Affects Dates when invalid date paired with debits/credits
        If errString.Length > 0 Then
            ' Collected row errors appear after the per-field messages already written during the
            ' loop.
            tBox.AppendText(errString.ToString)
        End If

        If stockList.Count > 0 Then
            ' Sends every ticker sighting, duplicates included, to the securities table.
            UpdateStockTable(stockTable, stockList)
        End If

        ' filter / sort datatable for no data condition
        If retTable.Rows.Count = 0 Then
            ' Warns when nothing was imported, which usually means the chosen file is not this
            ' kind of export.
            MessageBox.Show("No transactions found." & vbCrLf _
                             & "Make sure you have selected a TD Ameritrade file.",
                            "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Matches each sighting to a securities row by Ticker. Unknown tickers get a new row; known
    ''' ones may have their price moved forward. Sightings are handled in file order, so a ticker
    ''' seen twice is added once and then updated.
    ''' </summary>
    Public Sub UpdateStockTable(stockTable As DataTable, stockList As List(Of StockID))

        For Each x In stockList
            Dim xRow As DataRow = stockTable.Rows.Cast(Of DataRow).
                Where(Function(y) y.Item("Ticker").ToString = x.xTicker).FirstOrDefault
            If xRow Is Nothing Then

                Dim iVal As Integer = 0
                Try
                    ' The next id is the highest numeric suffix after the "iCreateOFX" prefix plus
                    ' one, so an existing ...0007 gives 8. With no such rows, Max throws on the
                    ' empty sequence, and the Catch starts at 1. A suffix that is not a number
                    ' also falls back to 1.
                    iVal = (From y As DataRow In stockTable.Rows
                                   Where y.Item("CUSIP").ToString.StartsWith("iCreateOFX")
                                   Select CInt(y.Item("CUSIP").ToString.Replace("iCreateOFX", ""))).Max + 1
                Catch ex As Exception
                    iVal = 1
                End Try

                Dim tRow As DataRow = stockTable.NewRow
                ' Values are assigned by position, so the table's first five columns must be in
                ' that order. Any further column keeps its default.
                tRow.ItemArray = {x.xTicker, x.xName, "iCreateOFX" & iVal.ToString("0000"), x.xPrice, x.xPriceDate}
                stockTable.Rows.Add(tRow)
                ' Row definition: Ticker, Security Name, Cusip, Current Price, Price date, CfID
            Else
                xRow.BeginEdit()
                ' The stored price is replaced when it is null, or when the sighting is dated
                ' later and its price is not zero. For example, 10 stored on 5/1 and 12 seen on
                ' 5/3 becomes 12.
                xRow.Item("Price") = If(IsDBNull(xRow.Item("Price")), x.xPrice,
                                    If((x.xPriceDate.ToOADate > CDate(xRow.Item("PriceDate")).ToOADate AndAlso
                                    x.xPrice <> FormatNumber(0, 2)) AndAlso Not IsNothing(x.xPrice),
                                    x.xPrice, xRow.Item("Price")))
                ' Uses the same test as the price, so price and date always move together. The
                ' test compares against the stored date, which has not been changed yet at this
                ' point.
                xRow.Item("PriceDate") = If(IsDBNull(xRow.Item("PriceDate")), x.xPriceDate,
                                    If((x.xPriceDate.ToOADate > CDate(xRow.Item("PriceDate")).ToOADate AndAlso
                                    x.xPrice <> FormatNumber(0, 2)) AndAlso Not IsNothing(x.xPrice),
                                    x.xPriceDate, xRow.Item("PriceDate")))
                xRow.EndEdit()
            End If
        Next

    End Sub

    ''' <summary>
    ''' One ticker sighting from a single transaction line: the ticker, its name (here the ticker
    ''' again), and the price and date seen.
    ''' </summary>
    Structure StockID
        Dim xTicker As String
        Dim xName As String
        Dim xPrice As Decimal
        Dim xPriceDate As Date
    End Structure

End Class

' Interface must match project namespace
Public Interface IDynamic

    ''' <summary>
    ''' Implementers fill both tables from the file and report problems in the TextBox.
    ''' </summary>
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
    ''' <summary>
    ''' Returns the toolbar button that represents this importer.
    ''' </summary>
    Function GetButton(btName As String) As ToolStripButton

End Interface
