' Reads a brokerage CSV export and turns each transaction line into a row of retTable, adding or
' repricing securities in stockTable along the way. Gettrans first scans for the header row whose
' first cell is "Run Date", maps column names to indexes, collects the data lines after it and
' reverses them. Each line is then mapped by its Action text to a category, given an ID built from
' the trade date and a running counter, and passed through UpdateStock when it carries a symbol.
' GetButton supplies the toolbar button, and the IDynamic interface at the end is the contract
' both members fulfil.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Public Class FidelityUS
    Implements IDynamic

    ''' <summary>
    ''' Builds a fixed 140 by 40 image-only button; Name and Tag are the values that identify this
    ''' importer, and btName only sets Text, which the image display style does not draw.
    ''' </summary>
    Public Function GetButton(btName As String) As ToolStripButton Implements IDynamic.GetButton
        Return (New ToolStripButton With {
            .AutoSize = False,
            .Size = New Size(140, 40),
            .Name = "fidelityus",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.Resources.fidelityus,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "Fidelity US"
            })
    End Function

    ''' <summary>
    ''' Reads the CSV at fpath and appends one row to retTable per accepted line. Any line that
    ''' throws while being read or mapped is counted in err_count rather than stopping the import,
    ''' and a message box reports the count at the end.
    ''' </summary>
    Public Function Gettrans(ByVal fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        tBox.Clear()
        Dim newTrade As DataRow = Nothing
        Dim err_count As Integer = 0
        Dim headerPositions As New Dictionary(Of String, Integer)
        Dim dtransDate As Date = Nothing, dtTradeDate As Date = Nothing
        Dim headerLength As Integer = 0
        Dim cultureEnUS As New Globalization.CultureInfo("en-US")
        ' Numbers are read as Double.TryParse reads them by default, in en-US.
        Dim numStyle As NumberStyles = NumberStyles.Float Or NumberStyles.AllowThousands
        Dim fields As String() = Nothing
        Dim listOfMissingStocks As New List(Of String)
        ' Per-key counter that supplies the three-digit suffix of each FITID.
        Dim dictDateCounter As New Dictionary(Of Date, Integer)
        Dim dValue, dquantity, dprice, dFees, dComms, dStrike As Double
        ' Collects raw field arrays of data lines so they can be reversed before mapping.
        Dim transactionList As New List(Of String())
        Dim missCols As New List(Of String)
        Dim optionDetails As String() = {}
        Dim dtExpire As Date
        Dim regexMatch As MatchCollection

        '(1) - download csv from fidelity US
        '    https://oms.fidelity.com/ftgw/OMS/oms.prc
        '    set date range and select all categories
        '    choose csv download.
        '(2) be sure not to use the FYTRANSACTIONimport button on the dashboard of quicken and this will fail.
        '(3)
        ' Quicken-Imported Investment transactions have no activity/investment account.
        '    you must load it into an account and then using move transactions, move it to the account you want.

        Using csvReader As New TextFieldParser(fpath, System.Text.Encoding.GetEncoding("utf-8"), True)
            csvReader.TextFieldType = FieldType.Delimited
            csvReader.Delimiters = New String() {","}
            csvReader.HasFieldsEnclosedInQuotes = True
            'read all header info and valid transaction rows.
            While csvReader.EndOfData = False
                Try
                    fields = csvReader.ReadFields

                    ' Header names are stored without "($)" and trimmed, so "Amount ($)" becomes
                    ' "Amount". A repeated header name makes Add throw, which is caught below and
                    ' counted as one error.
                    If fields(0).Equals("Run Date") Then
                        For Each field As String In fields
                            If Not String.IsNullOrEmpty(field) Then
                                headerPositions.Add(field.Replace("($)", String.Empty).Trim, Array.IndexOf(fields, field))
                            End If
                        Next
                        ' Highest column index among named headers; a later line must have at
                        ' least this many fields to be mapped.
                        headerLength = headerPositions.Values.Max()

                        ' Consumes the rest of the file, so the outer loop ends as soon as this
                        ' finishes.
                        While csvReader.EndOfData = False
                            fields = csvReader.ReadFields
                            ' Keeps only lines with more than 10 fields and a non-empty first
                            ' cell, which drops blank and footer lines.
                            If fields.Count > 10 AndAlso Not String.IsNullOrEmpty(fields(0)) Then
                                transactionList.Add(fields)
                            End If
                        End While
                        ' Lines are mapped in the reverse of file order, so the FITID counter
                        ' numbers them in that order.
                        transactionList.Reverse()

                    End If
                Catch ex As Exception
                    err_count += 1
                End Try
            End While

            Try
                For Each line As String() In transactionList
                    ' A line is mapped only when a header was found, it is long enough and its Run
                    ' Date parses as M/d/yyyy or MM/dd/yyyy; other lines are skipped without
                    ' counting an error.
                    If headerPositions.Keys.Count <> 0 AndAlso line.Count >= headerLength AndAlso
                        Not String.IsNullOrEmpty(line(headerPositions("Run Date")).Trim) AndAlso
                        Date.TryParseExact(line(headerPositions("Run Date")).Trim, {"M/d/yyyy", "MM/dd/yyyy"}, cultureEnUS, DateTimeStyles.None, dtTradeDate) Then

                        Try
                            If dictDateCounter.ContainsKey(dtransDate) Then
                                dictDateCounter(dtransDate) += 1
                            Else
                                dictDateCounter.Add(dtransDate, 1)
                            End If

                            newTrade = retTable.NewRow

                            newTrade("tDate") = dtTradeDate

                            ' Uses the Settlement Date when that column exists and parses,
                            ' otherwise copies the trade date.
                            newTrade("sDate") = If(headerPositions.ContainsKey("Settlement Date") AndAlso
                                           Not String.IsNullOrEmpty(line(headerPositions("Settlement Date")).Trim) AndAlso
                                           Date.TryParseExact(line(headerPositions("Settlement Date")).Trim, {"M/d/yyyy", "MM/dd/yyyy"}, cultureEnUS, DateTimeStyles.None, dtTradeDate),
                                           dtTradeDate, newTrade("tDate"))

                            ' The ID is "ID", the trade date as yyyyMMdd, then the counter padded
                            ' to three digits, so a counter of 7 gives a suffix of "007".
                            newTrade("FITID") = "ID" & Format(CType(newTrade("tDate").ToString, Date), "yyyyMMdd") & dictDateCounter(dtransDate).ToString("000")

                            newTrade("Units") = If(Double.TryParse(line(headerPositions("Quantity")).Trim, numStyle, cultureEnUS, dquantity), dquantity, 0.0)
                            newTrade("Price") = If(Double.TryParse(line(headerPositions("Price")).Trim, numStyle, cultureEnUS, dprice), dprice, 0.0)
                            ' Fees are the sum of the Fees and Commission cells, with either one
                            ' counting as 0 when it does not parse.
                            newTrade("Fees") = If(Double.TryParse(line(headerPositions("Fees")).Trim, numStyle, cultureEnUS, dFees), dFees, 0.0) + If(Double.TryParse(line(headerPositions("Commission")).Trim, numStyle, cultureEnUS, dComms), dComms, 0.0)
                            newTrade("Total") = If(Double.TryParse(line(headerPositions("Amount")).Trim, numStyle, cultureEnUS, dValue), dValue, 1.0)
                            ' Leading and trailing dashes are stripped from the symbol before it
                            ' is used as the ticker.
                            newTrade("Ticker") = line(headerPositions("Symbol")).Trim("-"c).Trim
                            newTrade("Memo") = line(headerPositions("Action")).Trim

                            ' Branches are tested in order and the first prefix that matches wins;
                            ' the option prefixes such as "YOU SOLD OPENING" must stay above the
                            ' plain "YOU SOLD" test or option trades would be booked as stock
                            ' trades.
                            If line(headerPositions("Action")).Trim.StartsWith("DIVIDEND RECEIVED") Then
                                newTrade("Action") = "Stock - DIV Income"
                            ElseIf line(headerPositions("Action")).Trim.StartsWith("Electronic Funds Transfer") Then
                                ' The sign of Total picks the cash direction: a positive amount is
                                ' a deposit, while zero or negative is a withdrawal.
                                newTrade("Action") = $"Cash {If(CType(newTrade("Total"), Double) > 0.0, "Deposit", "Withdrawal")}"

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("INTEREST") Then
                                newTrade("Action") = $"Cash Interest {If(CType(newTrade("Total"), Double) > 0.0, "Received", "Paid")}"
                            ElseIf line(headerPositions("Action")).Trim.StartsWith("DEBIT CARD PURCHASE") Then
                                newTrade("Action") = "Cash Withdrawal"

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("REINVESTMENT") Then
                                newTrade("Action") = "Stock - Buy"

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("TRANSFERRED TO") OrElse
                                line(headerPositions("Action")).Trim.StartsWith("TRANSFERRED FROM") Then
                                newTrade("SecAcc") = "OTHER"
                                newTrade("Option") = "CASH"
                                newTrade("Action") = "Journal Cash"

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("MARGIN INTEREST") Then
                                ' Units carries the absolute interest amount, so a Total of -4.20
                                ' gives "Cash Interest Paid" with 4.20 units.
                                newTrade("Action") = If(CType(newTrade("Total"), Decimal) < 0, "Cash Interest Paid", "Cash Interest Received")
                                newTrade("Units") = Math.Abs(CType(newTrade("Total"), Decimal))

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("EXPIRED PUT") OrElse
                               line(headerPositions("Action")).Trim.StartsWith("EXPIRED CALL") OrElse
                               line(headerPositions("Action")).Trim.StartsWith("ASSIGNED") Then
                                newTrade("Action") = "Option - Transfer"
                                newTrade("SecAcc") = "CASH"
                                newTrade("FundAcc") = "IN"
                                newTrade("Option") = "LONG"

                                newTrade("Option1") = 100
                                newTrade("Option2") = 0.0
                                ' The Security Description prefix "PUT " selects PUT; anything
                                ' else is treated as CALL.
                                newTrade("Option3") = If(line(headerPositions("Security Description")).StartsWith("PUT "), "PUT", "CALL")
                                newTrade("Units") = Math.Abs(If(Double.TryParse(line(headerPositions("Quantity")).Trim, numStyle, cultureEnUS, dquantity), dquantity, 1.0))

                                ' Splits the ticker at the last P for puts or the last C for
                                ' calls, so "XYZ240119C150" becomes "XYZ240119" and "150".
                                optionDetails = Regex.Split(CType(newTrade("Ticker"), String), If(line(headerPositions("Security Description")).StartsWith("PUT "), "P(?!.*P)", "C(?!.*C)"))
                                regexMatch = Regex.Matches(line(headerPositions("Security Description")).Trim, "\(([^)]*)\)")
                                ' Removes the text inside the description's first parentheses from
                                ' the first split part and parses the remaining six digits as
                                ' yyMMdd, falling back to the current time. A description without
                                ' parentheses makes regexMatch(0) throw, and the line is counted
                                ' as an error.
                                newTrade("dtExpire") = If(Date.TryParseExact(optionDetails.First().Replace(regexMatch(0).Value.Replace("(", String.Empty).Replace(")", String.Empty), String.Empty).Trim, "yyMMdd", Nothing, DateTimeStyles.None, dtExpire), dtExpire, Date.Now)

                            ElseIf line(headerPositions("Action")).Trim.StartsWith("REVERSE SPLIT") Then
                                ' Each match is a run of digits plus the character after it, when
                                ' that character is not a dot or digit; a split line needs exactly
                                ' two such matches, otherwise the raw Action text is kept.
                                regexMatch = Regex.Matches(line(headerPositions("Security Description")).Trim, "\d+($|[^\.\d])")
                                If regexMatch.Count = 2 Then
                                    newTrade("Option") = regexMatch(0).Value
                                    newTrade("Action") = "Stock - Split"
                                    newTrade("FundAcc") = regexMatch(0).Value
                                    newTrade("Option1") = regexMatch(1).Value
                                Else
                                    newTrade("Action") = line(headerPositions("Action")).Trim
                                End If


                            ElseIf line(headerPositions("Action")).StartsWith("YOU SOLD OPENING") OrElse
                               line(headerPositions("Action")).StartsWith("YOU SOLD CLOSING") OrElse
                               line(headerPositions("Action")).StartsWith("YOU BOUGHT CLOSING") OrElse
                               line(headerPositions("Action")).StartsWith("YOU BOUGHT OPENING") Then
                                newTrade("Action") = If(line(headerPositions("Action")).StartsWith("YOU SOLD"), "Option - Sell", "Option - Buy")

                                If (line(headerPositions("Security Description")).StartsWith("CALL ") OrElse
                                    line(headerPositions("Security Description")).StartsWith("PUT ")) Then
                                    ' Combines the side (SOLD or BOUGHT) with OPENING or CLOSING,
                                    ' so "YOU SOLD OPENING" gives SELLTOOPEN and "YOU BOUGHT
                                    ' CLOSING" gives BUYTOCLOSE. A line whose description does not
                                    ' start with "CALL " or "PUT " keeps only the generic Option
                                    ' action.
                                    newTrade("Option") = If(line(headerPositions("Action")).Contains("OPENING"),
                                                            If(line(headerPositions("Action")).Contains("SOLD"),
                                                               "SELLTOOPEN", "BUYTOOPEN"),
                                                             If(line(headerPositions("Action")).Contains("SOLD"),
                                                               "SELLTOCLOSE", "BUYTOCLOSE"))

                                    newTrade("Option1") = 100
                                    ' for option transaction - the first part of the ticker (before the last C or P) holds the underlying and expiry.
                                    optionDetails = Regex.Split(CType(newTrade("Ticker"), String), If(line(headerPositions("Security Description")).StartsWith("PUT "), "P(?!.*P)", "C(?!.*C)"))
                                    regexMatch = Regex.Matches(line(headerPositions("Security Description")).Trim, "\(([^)]*)\)")

                                    newTrade("dtExpire") = If(Date.TryParseExact(optionDetails.First().Replace(regexMatch(0).Value.Replace("(", String.Empty).Replace(")", String.Empty), String.Empty).Trim, "yyMMdd", Nothing, DateTimeStyles.None, dtExpire), dtExpire, Date.Now)
                                    ' The strike comes from the text after the split letter and is
                                    ' stored as a five-decimal string, so "150" becomes
                                    ' "150.00000"; if it does not parse, 0.0 is stored.
                                    newTrade("Option2") = If(Double.TryParse(optionDetails.Last().Trim, numStyle, cultureEnUS, dStrike), dStrike.ToString("N5", cultureEnUS), 0.0)
                                    newTrade("Option3") = If(line(headerPositions("Security Description")).StartsWith("PUT "), "PUT", "CALL")
                                End If

                            ElseIf line(headerPositions("Action")).StartsWith("YOU SOLD") OrElse line(headerPositions("Action")).StartsWith("YOU BOUGHT") Then

                                newTrade("Action") = If(line(headerPositions("Action")).StartsWith("YOU SOLD"), "Stock - Sell", "Stock - Buy")
                                newTrade("Option") = If(line(headerPositions("Action")).StartsWith("YOU SOLD"), "SELL", "BUY")

                            ElseIf line(headerPositions("Action")).StartsWith("SHORT-TERM CAP GAIN") OrElse
                                   line(headerPositions("Action")).StartsWith("LONG-TERM CAP GAIN") Then
                                newTrade("Action") = If(line(headerPositions("Action")).StartsWith("LONG-TERM CAP GAIN"), "Stock - CG Long", "Stock - CG Short")
                                newTrade("Option") = If(line(headerPositions("Action")).StartsWith("LONG-TERM CAP GAIN"), "CGLONG", "CGSHORT")
                            Else
                                ' Unmatched actions keep their own text with the security
                                ' description removed from it.
                                newTrade("Action") = line(headerPositions("Action")).Trim.Replace(line(headerPositions("Security Description")).Trim, String.Empty).Trim
                            End If

                            ' Keeps a copy of the mapped action under OAction.
                            newTrade("OAction") = newTrade("Action")

                            'lookup stock with date and ticker.
                            'use that ticker.
                            If String.IsNullOrEmpty((line(headerPositions("Symbol")).Trim)) Then
                                ' Lines with no symbol, such as cash movements, are added without
                                ' a stock lookup.
                                retTable.Rows.Add(newTrade)

                            ElseIf UpdateStock(stockTable, {CType(newTrade("Ticker"), String), line(headerPositions("Security Description")).Trim("-"c).Trim, CType(newTrade("Price"), Decimal), dtTradeDate}) = True Then
                                retTable.Rows.Add(newTrade)
                            Else
                                ' The raw Action text is kept so the summary message can name the
                                ' lines whose stock was not resolved.
                                listOfMissingStocks.Add(line(headerPositions("Action")).Trim)
                            End If

                            ' Records each distinct Security Type seen, once per value.
                            If Not missCols.Contains(line(headerPositions("Security Type")).Trim) Then
                                missCols.Add(line(headerPositions("Security Type")).Trim)
                            End If
                        Catch ex As Exception
                            err_count += 1
                        End Try
                    End If

                Next
            Catch ex As Exception

            End Try
        End Using

        Dim unks As String = String.Join(vbCrLf, missCols.ToArray)
        Dim vrr = From p As DataRow In retTable.Rows
                  Where Not IsDBNull(p("Action"))
                  Select CStr(p("Action"))
        Dim allTypes As String() = vrr.Distinct().ToArray
        ' Reports how many lines failed stock resolution and lists their Action texts once each.
        If listOfMissingStocks.Count > 0 Then
            MessageBox.Show("Could not resolve " & listOfMissingStocks.Count & " stocks (references listed below)." & vbCrLf & vbCrLf & String.Join(", ", listOfMissingStocks.Distinct.ToArray), "Error resolving stocks", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' The message appears whenever a row or line could not be read.
        If err_count > 0 Then
            MessageBox.Show("Error parsing " & err_count & " transaction rows." & vbCrLf &
                            "The file format may have changed from the expected one, please send new format to support via website.", "Error loading", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Looks up a ticker by exact Name. When none matches, it builds one from the first letters of
    ''' the capitalised words that are not the last word, followed by the first three characters of
    ''' the last word. For example "Blue River Trading" gives "BR" plus "Tra", which is "BRTra", and
    ''' a last word shorter than three characters adds nothing.
    ''' </summary>
    Public Function GetTicker(stockTable As DataTable, security As String) As String

        Dim stockRow = (From row As DataRow In stockTable.Rows
                      Where row.Item("Name").ToString.Equals(security)
                      ).FirstOrDefault

        Dim ticker As String
        If IsNothing(stockRow) Then
            Dim words As String() = security.Split(" "c)
            ticker = String.Join(Nothing, New String() {
                                        New String(words.Where(Function(x) Array.IndexOf(words, x) <> words.Length - 1 AndAlso Char.IsUpper(x.Chars(0))) _
                                                   .Select(Function(x) x.Chars(0)).ToArray)}) & If(words.Last.Trim.Length = 3, words.Last.Trim, If(words.Last.Trim.Length > 3, words.Last.Trim.Substring(0, 3), Nothing))

            'return first letter of each capitalised word and the start of the last word
        Else
            'stock finds
            Return stockRow.Item("Ticker").ToString

        End If
        Return ticker
    End Function
    ''' <summary>
    ''' Update stock using ticker, price and date parameters.
    ''' </summary>
    ''' <param name="stockTable"></param>
    ''' <param name="stockDes"></param>
    ''' <returns></returns>
    Public Function UpdateStock(stockTable As DataTable, stockDes() As Object) As Boolean

        ' Matches on the ticker text only; the first matching row is used.
        Dim stockRow = (From row As DataRow In stockTable.Rows
                      Where row.Item("Ticker").ToString = CStr(stockDes(0))
                      ).FirstOrDefault

        If IsNothing(stockRow) Then
            ' The next generated CUSIP is one above the highest existing numeric suffix after
            ' "iCreateOFX", or 1 when there is none, so an existing iCreateOFX0007 leads to
            ' iCreateOFX0008.
            Dim cusip = (From row As DataRow In stockTable.Rows
                         Where row.Item("CUSIP").ToString.StartsWith("iCreateOFX")
                         Select CInt((row.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing)))).DefaultIfEmpty(0).Max + 1

            'add stock! not found
            Dim newStock As DataRow = stockTable.NewRow
            ' ItemArray assignment depends on stockTable's columns being ticker, name, CUSIP,
            ' price and price date, in that order.
            newStock.ItemArray = New Object() {stockDes(0), stockDes(1), "iCreateOFX" & cusip.ToString("0000"), stockDes(2), stockDes(3)}
            stockTable.Rows.Add(newStock)

        ElseIf (CType(stockDes(3), Date).ToOADate > CType(stockRow("PriceDate"), Date).ToOADate AndAlso CType(stockDes(2), Double) > 0.0) OrElse
                (CType(stockRow("Price"), Double) <= 0.0 AndAlso CType(stockDes(2), Double) > 0.0) Then
            ' BeginEdit and EndEdit group the price and date change into a single row edit.
            stockRow.BeginEdit()
            stockRow("Price") = CType(stockDes(2), String)
            stockRow("PriceDate") = CType(stockDes(3), Date)
            stockRow.EndEdit()
        End If

        Return True
    End Function

End Class

''' <summary>
''' Contract each importer exposes: GetButton supplies its toolbar button and Gettrans loads a file
''' into the transaction and stock tables.
''' </summary>
Public Interface IDynamic
    Function GetButton(btName As String) As ToolStripButton
    Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean
End Interface
