Imports System.Globalization

''' <summary>
''' Reads a QIF export into the program's transaction and security tables, and supplies the toolbar
''' button for it through IDynamic.
''' </summary>
Public Class QIFFile
    Implements IDynamic
    ''' <summary>
    ''' Quantities, prices, fees and amounts are parsed with this culture and NumberStyles.Any, so
    ''' "1,234.50" reads as 1234.5 whatever the machine's own culture is.
    ''' </summary>
    Private ReadOnly providerUS As IFormatProvider = CultureInfo.CreateSpecificCulture("en-US")
    ''' <summary>
    ''' QIF date forms: 1/2/2024, 1/2'24 (the apostrophe marks 2000 on) and 1/2/99; blanks are removed
    ''' before parsing, so " 1/ 2'24" reads too.
    ''' </summary>
    Private ReadOnly qifDates As String() = {"M/d/yyyy", "M/d\'yy", "M/d/yy"}
    ''' <summary>
    ''' QIF investment action, its X form taken off, to the program's action (after the security's
    ''' kind) and the income type that goes in Option.
    ''' </summary>
    Private ReadOnly qifActions As New Dictionary(Of String, String()) From {
        {"Buy", {"Buy", Nothing}},
        {"Sell", {"Sell", Nothing}},
        {"Div", {"DIV Income", "DIV"}},
        {"IntInc", {"INT Income", "INTEREST"}},
        {"CGLong", {"CG Long", "CGLONG"}},
        {"CGShort", {"CG Short", "CGSHORT"}},
        {"MiscInc", {"MISC Income", "MISC"}},
        {"ReinvDiv", {"Re Invest", "DIV"}},
        {"ReinvInt", {"Re Invest", "INTEREST"}},
        {"ReinvLg", {"Re Invest", "CGLONG"}},
        {"ReinvSh", {"Re Invest", "CGSHORT"}},
        {"ShrsIn", {"Transfer", Nothing}},
        {"ShrsOut", {"Transfer", Nothing}},
        {"StkSplit", {"Split", Nothing}}
    }

    ''' <summary>
    ''' Image-only fixed-size button: btName goes into Text, which this style does not show, and no
    ''' tooltip appears.
    ''' </summary>
    Public Function GetButton(btName As String) As System.Windows.Forms.ToolStripButton Implements IDynamic.GetButton
        Return New System.Windows.Forms.ToolStripButton() With {
            .AutoSize = False,
            .Size = New Size(140, 40),
            .Name = "QIFFile",
            .Text = btName,
            .ToolTipText = String.Empty,
            .AutoToolTip = False,
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = My.Resources.QIFFile,
            .ImageScaling = ToolStripItemImageScaling.None,
            .Tag = "QIF File"
          }
    End Function
    ''' <summary>
    ''' Reads the !Type:Security records into stockTable and each !Type:Invst record into one row of
    ''' retTable. A line's first letter is its field, "^" ends a record.
    ''' </summary>
    Public Function Gettrans(fpath As String, retTable As DataTable, stockTable As DataTable, tBox As TextBox) As Boolean Implements IDynamic.Gettrans
        ' Gathers a message for each record that fails. It is shown at the end only when it holds
        ' more than five characters.
        Dim uStr As New Text.StringBuilder
        ' Counts the transactions seen per trade date during this call. The count numbers the
        ' FITIDs, so two records on one day get different IDs.
        Dim hDate As New Dictionary(Of Date, Integer)
        ' Security name to its symbol and type, from the !Type:Security records.
        Dim secLst As New Dictionary(Of String, String())
        ' The current record's fields, keyed by their case-sensitive first letter. Only the first
        ' line with a given letter is kept, and later ones in the same record are dropped.
        Dim rec As New Dictionary(Of Char, String)
        ' Rows already in retTable are not counted, so the empty-file check at the end sees only
        ' the rows this call adds.
        Dim firstNew As Integer = retTable.Rows.Count
        ' Securities first, wherever the file puts them, so each transaction finds its symbol.
        For Each pass As String In {"!type:security", "!type:invst"}
            ' The file is read once per pass, so lineNo restarts and always gives the file's own
            ' line number.
            Dim lineNo As Integer = 0
            ' Stays Nothing until the first "!" header, and Nothing never equals a pass name, so
            ' lines before any header are skipped.
            Dim section As String = Nothing
            For Each line As String In IO.File.ReadLines(fpath)
                lineNo += 1
                ' Blank lines are dropped here because line(0) below needs at least one character.
                If String.IsNullOrEmpty(line.Trim) Then Continue For
                ' Any line starting with "!" in the first column opens a section. The header is
                ' lowercased, so "!Type:Invst" matches. A record left half read is discarded.
                If line.StartsWith("!") Then
                    section = line.Trim.ToLower
                    rec.Clear()
                    Continue For
                End If
                ' Lines of any other section, including their "^", are ignored in this pass.
                If section <> pass Then Continue For
                If Not line.StartsWith("^") Then
                    ' For example, "T1,234.50" stores "1,234.50" under 'T'.
                    If Not rec.ContainsKey(line(0)) Then rec.Add(line(0), line.Substring(1).Trim)
                    Continue For
                End If
                ' The try covers one record: a record that fails is reported and skipped, and the
                ' reading goes on.
                Try
                    ' A security record without a name line is dropped without a message.
                    If section = "!type:security" AndAlso rec.ContainsKey("N"c) Then
                        ' The S symbol is used as the ticker, or the name when no symbol is given.
                        Dim ticker As String = If(rec.ContainsKey("S"c), rec("S"c), rec("N"c))
                        ' Keyed by name, so a later record for the same name replaces the earlier
                        ' one. The type comes from the T line, such as "Mutual Fund".
                        secLst(rec("N"c)) = {ticker, If(rec.ContainsKey("T"c), rec("T"c), Nothing)}
                        ' The ticker match is exact and case-sensitive. A new row takes the values
                        ' Ticker, name and generated key, in stockTable's column order.
                        If Not stockTable.Rows.Cast(Of DataRow).Any(Function(x) x.Item("Ticker").ToString.Equals(ticker)) Then
                            ' The next generated key is one above the highest iCreateOFX number.
                            Dim xKey As Integer = stockTable.Rows.Cast(Of DataRow).Where(Function(x) x.Item("CUSIP").ToString.StartsWith("iCreateOFX")).Select(Function(x) CInt(x.Item("CUSIP").ToString.Replace("iCreateOFX", Nothing))).DefaultIfEmpty(0).Max + 1
                            ' For example, with iCreateOFX0003 and iCreateOFX0012 present the new
                            ' key is iCreateOFX0013, and an empty table gives iCreateOFX0001. A
                            ' non-numeric suffix makes CInt throw, and the record is then
                            ' reported.
                            stockTable.Rows.Add(ticker, rec("N"c), "iCreateOFX" & xKey.ToString("0000"))
                        End If
                    ElseIf section = "!type:invst" Then
                        Dim tradeDate As Date
                        ' All blanks are removed and the three QIF forms are tried. For example,
                        ' "1/ 2'24" becomes "1/2'24" and matches M/d'yy as 2 January 2024. A
                        ' record without a D line gets the same message.
                        If Not rec.ContainsKey("D"c) OrElse Not Date.TryParseExact(rec("D"c).Replace(" ", ""), qifDates, CultureInfo.InvariantCulture, DateTimeStyles.None, tradeDate) Then
                            uStr.Append($"Date Parse fail, Line:{lineNo}{vbNewLine}{String.Join(", ", rec.Values)}{vbNewLine}{vbNewLine}")
                        Else
                            ' retTable must have every column named below, because a missing one
                            ' throws and the whole record is skipped.
                            Dim outRow As DataRow = retTable.NewRow()
                            Dim qAction As String = If(rec.ContainsKey("N"c), rec("N"c), String.Empty)
                            ' A Y name not found in secLst is itself used as the ticker, with no
                            ' type. With no Y line the ticker and type are both Nothing.
                            Dim sec As String() = If(rec.ContainsKey("Y"c) AndAlso secLst.ContainsKey(rec("Y"c)), secLst(rec("Y"c)), {If(rec.ContainsKey("Y"c), rec("Y"c), Nothing), Nothing})
                            Dim kind As String
                            ' Select Case compares strings with VB equality, where Nothing equals
                            ' "", so a missing or empty type also falls to Stock.
                            Select Case sec(1)
                                Case "Mutual Fund" : kind = "Mutual Fund"
                                Case "Bond", "CD" : kind = "Debt"
                                Case "Option", "Emp. Stock Opt." : kind = "Option"
                                Case "Stock", Nothing : kind = "Stock"
                                Case Else : kind = "Other"
                            End Select
                            ' One trailing X is removed, so "BuyX" becomes "Buy" and "MiscIncX"
                            ' becomes "MiscInc". A lone "X" is kept as it is.
                            Dim act As String = If(qAction.Length > 1 AndAlso qAction.EndsWith("X"), qAction.Substring(0, qAction.Length - 1), qAction)
                            outRow("tDate") = tradeDate
                            ' QIF has no settlement date, so it repeats the trade date.
                            outRow("sDate") = tradeDate
                            If hDate.ContainsKey(tradeDate) Then
                                hDate(tradeDate) += 1
                            Else
                                hDate.Add(tradeDate, 1)
                            End If
                            ' For example, the third transaction dated 2 January 2024 gets
                            ' "FITID20240102003".
                            outRow("FITID") = $"FITID{tradeDate:yyyyMMdd}{hDate(tradeDate):000}"
                            ' Keeps the action exactly as the file wrote it, X included.
                            outRow("OAction") = qAction
                            ' Cash moves in or out regardless of any security on the line.
                            If act = "XIn" OrElse act = "XOut" Then
                                outRow("Action") = If(act = "XIn", "Cash Deposit", "Cash Withdrawal")
                            ElseIf act = "IntInc" AndAlso sec(0) Is Nothing Then
                                outRow("Action") = "Cash Interest Received"
                            ElseIf qifActions.ContainsKey(act) Then
                                ' For example, Div on a mutual fund gives "Mutual Fund - DIV
                                ' Income" with Option "DIV", and ReinvLg on a stock gives "Stock -
                                ' Re Invest" with Option "CGLONG".
                                outRow("Action") = $"{kind} - {qifActions(act)(0)}"
                                outRow("Option") = qifActions(act)(1)
                                ' A share transfer's direction, IN or OUT, is the TFERACTION the program
                                ' writes from FundAcc.
                                If act.StartsWith("Shrs") Then outRow("FundAcc") = act.Substring(4).ToUpper
                            Else
                                ' An unknown or missing action still produces a row, marked "Not
                                ' Applicable".
                                outRow("Action") = "Not Applicable"
                            End If
                            outRow("Ticker") = sec(0)
                            ' Units, Price and Fees are set only when their line exists. Text that
                            ' does not parse throws before the row is added.
                            If rec.ContainsKey("Q"c) Then outRow("Units") = Decimal.Parse(rec("Q"c), NumberStyles.Any, providerUS)
                            If rec.ContainsKey("I"c) Then outRow("Price") = Decimal.Parse(rec("I"c), NumberStyles.Any, providerUS)
                            If rec.ContainsKey("O"c) Then outRow("Fees") = Decimal.Parse(rec("O"c), NumberStyles.Any, providerUS)
                            ' The amount is taken from T, then U, then the $ line, and 0 when none
                            ' is present.
                            Dim amount As String = If(rec.ContainsKey("T"c), rec("T"c), If(rec.ContainsKey("U"c), rec("U"c), If(rec.ContainsKey("$"c), rec("$"c), "0")))
                            outRow("Total") = Decimal.Parse(amount, NumberStyles.Any, providerUS)
                            ' Without an M line the raw action text serves as the memo.
                            outRow("Memo") = If(rec.ContainsKey("M"c), rec("M"c), qAction)
                            ' Reached only after every parse has succeeded, so a failing record
                            ' never leaves a partial row.
                            retTable.Rows.Add(outRow)
                        End If
                    End If
                Catch ex As Exception
                    ' lineNo here is the line of the "^" that closed the failing record.
                    uStr.Append($"Line:{lineNo}, Err: {ex.Message}{vbNewLine}{String.Join(", ", rec.Values)}{vbNewLine}{vbNewLine}")
                End Try
                ' Cleared after every "^", on success or error, so fields never carry over into
                ' the next record.
                rec.Clear()
            Next
        Next
        If retTable.Rows.Count = firstNew Then
            ' When nothing was added, any parse errors are appended to the warning.
            MessageBox.Show("No transactions found." & vbNewLine & "See help file for the QIF file layout." & vbCr & vbCr & If(uStr.Length > 5, uStr.ToString, Nothing), "File empty error.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf uStr.Length > 5 Then
            MessageBox.Show(uStr.ToString, "Errors loading file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        ' Returns True whatever was loaded, and reports problems only through the message boxes.
        Return True
    End Function

End Class
