' Turns rows of Form1.DataGridView1 into OFX investment transaction and position XML elements,
' using one public builder per aggregate, each taking a row index. Each builder reads that row's
' cells and gets its shared children from private helpers: InvTran for ids, dates and memo, SecID
' for the security id looked up in Form1.StocksTable, InvBuy or InvSell for units, price, fees and
' totals, and InvPosition for holdings. It then appends its own type-specific elements. Child
' elements appear in the order of the Add calls. Currency is the base currency and must be set
' before any builder runs, because every row whose Currency cell differs from it gets a CURRENCY
' block. Each failure is rethrown as an ArgumentException naming the element and row, and outer
' builders wrap it again, so inner messages end up nested inside outer ones.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq


Public Class OFXClass

    ''' <summary>
    ''' Base currency that each row's Currency cell is compared with. If it is left as Nothing, VB
    ''' string comparison treats it as "", so any row with a non-empty currency gets a CURRENCY
    ''' block.
    ''' </summary>
    Public Currency As String

    ''' <summary>
    ''' Match returns the first match from the start of the text: up to 32 characters, stopping
    ''' early at a newline because '.' does not match it. A 40-character memo yields its first 32
    ''' characters. It is used only for NAME in BankTransactions.
    ''' </summary>
    Private ReadOnly limit_32 As New Regex(".{0,32}") '// Limit Property Content To 32

    ''' <summary>
    ''' Builds INVTRAN with FITID, trade date (tDate) and settle date (sDate), both formatted as 14
    ''' digits yyyyMMddHHmmss. It adds an optional MEMO cut to 32 characters. Every transaction
    ''' builder calls this first, so its elements always come first in each aggregate.
    ''' </summary>
    Private Function InvTran(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INVTRAN")
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            ' A DBNull memo becomes "" so the Length check below cannot fail. A memo that is
            ' Nothing rather than DBNull passes the IsDBNull test and produces an empty MEMO
            ' element.
            Dim Memo = If(IsDBNull(Row.Cells("Memo").Value), String.Empty, CStr(Row.Cells("Memo").Value))
            result.Add(New XElement("FITID", Row.Cells("FITID").Value))
            ' CDate throws on a DBNull or unparsable date. The Catch reports that as an INVTRAN
            ' error for this row.
            result.Add(New XElement("DTTRADE", CDate(Row.Cells("tDate").Value).ToString("yyyyMMddHHmmss")))
            result.Add(New XElement("DTSETTLE", CDate(Row.Cells("sDate").Value).ToString("yyyyMMddHHmmss")))
            ' MEMO is written only when the cell holds a value, and it is cut to 32 characters, so
            ' a 45-character memo keeps characters 1 to 32.
            If Not IsDBNull(Row.Cells("Memo").Value) Then _
           result.Add(New XElement("MEMO",
                                   If(Memo.Length > 32, Memo.Substring(0, 32), Memo)))
            Return result
        Catch exception As Exception
            ' Messages of two characters or fewer are replaced with "Null Message". The original
            ' exception type is lost here and only its text survives.
            Throw New ArgumentException($"Error adding INVTRAN, line No: {rowIndex}, MSG: {If(exception.Message.Length > 2, exception.Message, "Null Message")}" & vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds SECID by matching the row's Ticker against column 0 of Form1.StocksTable and taking
    ''' column 2 of the first matching stock row as the identifier.
    ''' </summary>
    Private Function SecID(ByVal rowIndex As Integer) As XElement
        ' Declared outside the Try so the Catch can read the Ticker cell for its message.
        Dim myDataGridViewRow As DataGridViewRow = Nothing
        Try
            Dim result = New XElement("SECID")
            myDataGridViewRow = Form1.DataGridView1.Rows(rowIndex)

            ' FirstOrDefault gives Nothing when no stock row has this ticker. The StartsWith call
            ' below then throws, so an unknown ticker ends in the Catch and is reported with its
            ' ticker and row.
            Dim UniqueId = (From x As DataRow In Form1.StocksTable.Rows Where x(0).ToString = CStr(myDataGridViewRow.Cells("Ticker").Value) Select CStr(x(2))).FirstOrDefault
            ' An identifier beginning with "iCreate" is replaced by the ticker itself. Both this
            ' line and the next test the same prefix, so UNIQUEID and UNIQUEIDTYPE always agree:
            ' either ticker with TICKER, or the stored id with CUSIP.
            result.Add(New XElement("UNIQUEID", If(UniqueId.StartsWith("iCreate"), myDataGridViewRow.Cells("Ticker").Value, UniqueId)))
            result.Add(New XElement("UNIQUEIDTYPE", If(UniqueId.StartsWith("iCreate"), "TICKER", "CUSIP")))
            Return result
        Catch exception As Exception
            ' A DBNull ticker is shown as "Null Ticker". Short inner messages of two characters or
            ' fewer are dropped.
            Throw New ArgumentException(
                $"Error adding SECID for: {If(IsDBNull(myDataGridViewRow.Cells("Ticker").Value), "Null Ticker", CStr(myDataGridViewRow.Cells("Ticker").Value))}, line No: {rowIndex}, MSG: {If(exception.Message.Length > 2, ", MSG: " & exception.Message, "")}" & vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Shared body of every BUY aggregate: INVTRAN, SECID, UNITS, UNITPRICE, optional FEES, TOTAL,
    ''' optional CURRENCY, SUBACCTSEC and SUBACCTFUND, in that order. Callers set IsCurrency to True
    ''' when the row's currency differs from Currency.
    ''' </summary>
    Private Function InvBuy(ByVal rowIndex As Integer, Optional ByVal IsCurrency As Boolean = False) As XElement
        Try
            Dim result = New XElement("INVBUY")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            result.Add(New XElement("UNITPRICE", Row.Cells("Price").Value))
            ' FEES appears only for positive fees, so zero or negative fees are omitted. A DBNull
            ' Fees cell makes CDec throw, which is reported as an INVBUY error.
            If CDec(Row.Cells("Fees").Value) > 0 Then
                result.Add(New XElement("FEES", Row.Cells("Fees").Value))
            End If
            ' TOTAL is forced to be non-positive, since a buy is money going out. A total of
            ' 1250.50 is written as -1250.50, -300 stays -300 and 0 stays 0.
            result.Add(New XElement("TOTAL", CDec(Row.Cells("Total").Value) * If(CDec(Row.Cells("Total").Value) > 0, -1, 1)))
            ' The CURRENCY block sits between TOTAL and SUBACCTSEC, so moving this block changes
            ' the element order in the output.
            If IsCurrency Then
                result.Add(New XElement("CURRENCY",
                                        New XElement("CURRATE", Row.Cells("Rate").Value),
                                        New XElement("CURSYM", Row.Cells("Currency").Value)
                                       )
                          )
            End If
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            Return result
        Catch exception As Exception
            ' Inner messages of two characters or fewer are left out of the wrapped message.
            Throw New ArgumentException("Error adding INVBUY, line No: " & rowIndex &
                                           If(exception.Message.Length <= 2, "",
                                              ", MSG: " & exception.Message) &
                                           vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVBUY in BUYDEBT and appends ACCRDINT taken from the Option1 cell.
    ''' </summary>
    Public Function BuyDebt(ByVal rowIndex As Integer) As XElement
        Dim myDataGridViewRow As DataGridViewRow = Nothing
        Try
            Dim result = New XElement("BUYDEBT")
            myDataGridViewRow = Form1.DataGridView1.Rows(rowIndex)
            ' Passes True for IsCurrency when the row currency differs from the base currency, for
            ' example EUR against a base of USD.
            result.Add(InvBuy(rowIndex, CStr(myDataGridViewRow.Cells("Currency").Value) <> Currency))
            ' ACCRDINT is added only when Option1 is positive. An Option1 of 0 omits it, and a
            ' DBNull Option1 throws inside CDec.
            If CDec(myDataGridViewRow.Cells("Option1").Value) > 0 Then _
               result.Add(New XElement("ACCRDINT", myDataGridViewRow.Cells("Option1").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                $"Error adding BUYDEBT for: {If(IsDBNull(myDataGridViewRow.Cells("Ticker").Value), "Null Ticker", CStr(myDataGridViewRow.Cells("Ticker").Value))}, line No: {rowIndex}, MSG: {If(exception.Message.Length > 2, ", MSG: " & exception.Message, "")}" & vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' BUYOTHER contains only the shared INVBUY block, with no extra elements.
    ''' </summary>
    Public Function BuyOther(ByVal rowIndex As Integer) As XElement
        Dim myDataGridViewRow As DataGridViewRow = Nothing
        Try
            Dim result = New XElement("BUYOTHER")
            myDataGridViewRow = Form1.DataGridView1.Rows(rowIndex)
            result.Add(InvBuy(rowIndex, CStr(myDataGridViewRow.Cells("Currency").Value) <> Currency))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                $"Error adding BUYOTHER for: {If(IsDBNull(myDataGridViewRow.Cells("Ticker").Value), "Null Ticker", CStr(myDataGridViewRow.Cells("Ticker").Value))}, line No: {rowIndex}, MSG: {If(exception.Message.Length > 2, ", MSG: " & exception.Message, "")}" & vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVBUY in BUYMF and appends BUYTYPE copied unchanged from the Option cell.
    ''' </summary>
    Public Function BuyMutual(ByVal rowIndex As Integer) As XElement
        Dim myDataGridViewRow As DataGridViewRow = Nothing
        Try
            Dim result = New XElement("BUYMF")
            myDataGridViewRow = Form1.DataGridView1.Rows(rowIndex)
            result.Add(InvBuy(rowIndex, CStr(myDataGridViewRow.Cells("Currency").Value) <> Currency))
            result.Add(New XElement("BUYTYPE", myDataGridViewRow.Cells("Option").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                $"Error adding BUYMF for: {If(IsDBNull(myDataGridViewRow.Cells("Ticker").Value), "Null Ticker", CStr(myDataGridViewRow.Cells("Ticker").Value))}, line No: {rowIndex}, MSG: {If(exception.Message.Length > 2, ", MSG: " & exception.Message, "")}" & vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVBUY in BUYOPT and appends OPTBUYTYPE from Option and SHPERCTRCT from Option1.
    ''' </summary>
    Public Function BuyOption(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("BUYOPT")
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(InvBuy(rowIndex, CStr(Row.Cells("Currency").Value) <> Currency))
            result.Add(New XElement("OPTBUYTYPE", Row.Cells("Option").Value))
            ' FormatNumber with 0 decimals rounds to a whole number, so 99.6 becomes "100". Digit
            ' grouping follows the regional settings, so 1000 may come out as "1,000".
            result.Add(New XElement("SHPERCTRCT", FormatNumber(Row.Cells("Option1").Value, 0)))
            Return result
        Catch exception As Exception
            ' Unlike the helpers above, this omits the inner message only when it is null or
            ' empty, so short messages are kept.
            Throw New ArgumentException(
                "Error adding BUYOPT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVBUY in BUYSTOCK and appends BUYTYPE copied from the Option cell.
    ''' </summary>
    Public Function BuyStock(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("BUYSTOCK")
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(InvBuy(rowIndex, CStr(Row.Cells("Currency").Value) <> Currency))
            result.Add(New XElement("BUYTYPE", Row.Cells("Option").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding BUYSTOCK, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds CLOSUREOPT directly from INVTRAN and SECID, without INVBUY. OPTACTION comes from
    ''' Option and SHPERCTRCT from Option1. UNITS are written with their stored sign and there is no
    ''' currency block.
    ''' </summary>
    Public Function CloseOption(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("CLOSUREOPT")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("OPTACTION", Row.Cells("Option").Value))
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            result.Add(New XElement("SHPERCTRCT", FormatNumber(Row.Cells("Option1").Value, 0)))
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding CLOSUREOPT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds INCOME. TOTAL is written with its stored sign, unlike the buy builders. The Fees cell
    ''' feeds WITHHOLDING here rather than FEES.
    ''' </summary>
    Public Function InvIncome(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INCOME")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("INCOMETYPE", Row.Cells("Option").Value))
            result.Add(New XElement("TOTAL", Row.Cells("Total").Value))
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            ' Compares fees rounded to two decimals as text. A value of 0.004 gives "0.00", equal
            ' to zero, so WITHHOLDING is omitted. Values of 0.01 or -2.50 are written, so negative
            ' amounts are kept here, unlike FEES elsewhere.
            If Not CDec(Row.Cells("Fees").Value).ToString("N2").Equals(CDec(0).ToString("N2")) Then _
           result.Add(New XElement("WITHHOLDING", Row.Cells("Fees").Value))
            ' The CURRENCY block comes last in INCOME, after the optional WITHHOLDING.
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding INCOME, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds INVEXPENSE: INVTRAN, SECID, TOTAL with its stored sign, both sub-accounts, and
    ''' CURRENCY when the row currency differs from the base.
    ''' </summary>
    Public Function InvExpense(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INVEXPENSE")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("TOTAL", Row.Cells("Total").Value))
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding INVEXPENSE, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds JRNLFUND without SECID, because it moves cash between sub-accounts. The destination
    ''' comes from SecAcc and the source from the Option cell. TOTAL keeps its stored sign.
    ''' </summary>
    Public Function JournalCash(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("JRNLFUND")
            result.Add(InvTran(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SUBACCTTO", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFROM", Row.Cells("Option").Value))
            result.Add(New XElement("TOTAL", Row.Cells("Total").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding JRNLFUND, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds JRNLSEC. Unlike JournalCash, the source sub-account is read from FundAcc here, and
    ''' UNITS replaces TOTAL.
    ''' </summary>
    Public Function JournalSecurity(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("JRNLSEC")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SUBACCTTO", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFROM", Row.Cells("FundAcc").Value))
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding JRNLSEC, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds MARGININTEREST without SECID. TOTAL is forced to be non-positive, and CURRENCY is
    ''' added for foreign rows.
    ''' </summary>
    Public Function MarginInterestExp(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("MARGININTEREST")
            result.Add(InvTran(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            ' A positive total is negated, so 12.40 becomes -12.40. A zero or negative cell value
            ' is written as it stands.
            result.Add(New XElement("TOTAL",
                                    If(CDec(Row.Cells("Total").Value) > 0,
                                      CDec(Row.Cells("Total").Value) * -1,
                                      Row.Cells("Total").Value)))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding MARGININTEREST, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds REINVEST in this order: INVTRAN, SECID, INCOMETYPE, TOTAL, SUBACCTSEC, UNITS,
    ''' UNITPRICE, optional FEES, optional TAXEXEMPT, optional CURRENCY.
    ''' </summary>
    Public Function ReInvest(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("REINVEST")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("INCOMETYPE", Row.Cells("Option").Value))
            ' TOTAL is forced to be non-positive in the same way as MARGININTEREST: 80 becomes -80
            ' and -80 stays as it is.
            result.Add(New XElement("TOTAL",
                                    If(CDec(Row.Cells("Total").Value) > 0,
                                      CDec(Row.Cells("Total").Value) * -1,
                                      Row.Cells("Total").Value)))
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            result.Add(New XElement("UNITPRICE", Row.Cells("Price").Value))
            If CDec(Row.Cells("Fees").Value) > 0 Then _
           result.Add(New XElement("FEES", Row.Cells("Fees").Value))
            ' Here the FundAcc cell is a flag. TAXEXEMPT is written, with value "Y", only when the
            ' cell is exactly "Y". Any other value, or DBNull, omits it.
            If Not IsDBNull(Row.Cells("FundAcc").Value) Then _
           If Row.Cells("FundAcc").Value = "Y" Then _
           result.Add(New XElement("TAXEXEMPT", Row.Cells("FundAcc").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding REINVEST, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds RETOFCAP with the same layout as INVEXPENSE: TOTAL with its stored sign, both
    ''' sub-accounts, then an optional CURRENCY.
    ''' </summary>
    Public Function ReturnCapital(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("RETOFCAP")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("TOTAL", Row.Cells("Total").Value))
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding RETOFCAP, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Shared body of every SELL aggregate. UNITS is forced to be non-positive, while TOTAL keeps
    ''' its stored sign. CURRENCY is decided here from the row rather than passed in as with InvBuy,
    ''' but it takes the same place between TOTAL and SUBACCTSEC.
    ''' </summary>
    Public Function InvSell(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INVSELL")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            ' Sold units are written as negative: 50 becomes -50, and -50 or 0 stay as they are.
            result.Add(New XElement("UNITS", If(CDec(Row.Cells("Units").Value) > 0, CDec(Row.Cells("Units").Value) * -1, Row.Cells("Units").Value)))
            result.Add(New XElement("UNITPRICE", Row.Cells("Price").Value))
            If CDec(Row.Cells("Fees").Value) > 0 Then _
           result.Add(New XElement("FEES", Row.Cells("Fees").Value))
            result.Add(New XElement("TOTAL", Row.Cells("Total").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            Return result
        Catch exception As Exception
            ' Trims the inner message before the length check, so a message made only of
            ' whitespace is also dropped.
            Throw New ArgumentException(
                "Error adding INVSELL, line No: " & rowIndex &
                If(exception.Message.Trim.Length <= 2,
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVSELL in SELLDEBT, adds SELLREASON from Option, and adds ACCRDINT from Option1 only
    ''' when it is positive.
    ''' </summary>
    Public Function SellDebt(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SELLDEBT")
            result.Add(InvSell(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SELLREASON", Row.Cells("Option").Value))
            If CDec(Row.Cells("Option1").Value) > 0 Then _
           result.Add(New XElement("ACCRDINT", Row.Cells("Option1").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SELLDEBT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' SELLOTHER contains only the shared INVSELL block.
    ''' </summary>
    Public Function SellOther(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SELLOTHER")
            result.Add(InvSell(rowIndex))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SELLOTHER, line No: " & rowIndex &
                If(exception.Message.Length <= 2,
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVSELL in SELLMF and appends SELLTYPE from the Option cell.
    ''' </summary>
    Public Function SellMF(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SELLMF")
            result.Add(InvSell(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SELLTYPE", Row.Cells("Option").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SELLMF, line No: " & rowIndex &
                If(exception.Message.Length <= 2,
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVSELL in SELLOPT and adds OPTSELLTYPE from Option and SHPERCTRCT from Option1,
    ''' rounded to a whole number as in BuyOption.
    ''' </summary>
    Public Function SellOption(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SELLOPT")
            result.Add(InvSell(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("OPTSELLTYPE", Row.Cells("Option").Value))
            result.Add(New XElement("SHPERCTRCT", FormatNumber(Row.Cells("Option1").Value, 0)))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SELLOPT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVSELL in SELLSTOCK and appends SELLTYPE from the Option cell.
    ''' </summary>
    Public Function SellStock(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SELLSTOCK")
            result.Add(InvSell(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SELLTYPE", Row.Cells("Option").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SELLSTOCK, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds SPLIT by reading cells whose names do not match their meaning here: OLDUNITS from
    ''' Option, NEWUNITS from Units, NUMERATOR from FundAcc and DENOMINATOR from Option1.
    ''' </summary>
    Public Function StockSplit(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("SPLIT")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("OLDUNITS", Row.Cells("Option").Value))
            ' NEWUNITS is always written as non-negative, so a Units cell of -200 yields 200. The
            ' call is resolved at run time on the cell's object value, so a non-numeric or DBNull
            ' cell fails and is reported as a SPLIT error.
            result.Add(New XElement("NEWUNITS", Math.Abs(Row.Cells("Units").Value)))
            result.Add(New XElement("NUMERATOR", Row.Cells("FundAcc").Value))
            result.Add(New XElement("DENOMINATOR", Row.Cells("Option1").Value))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding SPLIT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Builds TRANSFER, with TFERACTION read from FundAcc and POSTYPE from Option. Units keep their
    ''' stored sign.
    ''' </summary>
    Public Function StockTransfer(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("TRANSFER")
            result.Add(InvTran(rowIndex))
            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SUBACCTSEC", Row.Cells("SecAcc").Value))
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            result.Add(New XElement("TFERACTION", Row.Cells("FundAcc").Value))
            result.Add(New XElement("POSTYPE", Row.Cells("Option").Value))
            ' UNITPRICE is omitted only for a price of exactly zero, so negative prices are still
            ' written.
            If CDec(Row.Cells("Price").Value) <> 0 Then _
           result.Add(New XElement("UNITPRICE", Row.Cells("Price").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding TRANSFER, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function
#Region "Invposition"
    ''' <summary>
    ''' Builds INVPOS for holdings, so there is no INVTRAN and SECID comes first. HELDINACCT comes
    ''' from SecAcc, MKTVAL from Total and DTPRICEASOF from sDate. The MEMO here is written without
    ''' the 32-character cut that InvTran applies.
    ''' </summary>
    Private Function InvPosition(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INVPOS")

            result.Add(SecID(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)

            result.Add(New XElement("HELDINACCT", Row.Cells("SecAcc").Value))
            result.Add(New XElement("POSTYPE", Row.Cells("Option").Value))
            result.Add(New XElement("UNITS", Row.Cells("Units").Value))
            result.Add(New XElement("UNITPRICE", Row.Cells("Price").Value))
            result.Add(New XElement("MKTVAL", Row.Cells("Total").Value))
            result.Add(New XElement("DTPRICEASOF", CDate(Row.Cells("sDate").Value).ToString("yyyyMMddHHmmss")))
            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           result.Add(New XElement("CURRENCY",
                                   New XElement("CURRATE", Row.Cells("Rate").Value),
                                   New XElement("CURSYM", Row.Cells("Currency").Value)
                                  )
                     )
            If Not IsDBNull(Row.Cells("Memo").Value) Then _
           result.Add(New XElement("MEMO", Row.Cells("Memo").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding INVPOS, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' POSDEBT contains only the shared INVPOS block. PositionOther, PositionMF and PositionStock
    ''' below follow the same pattern with their own element names.
    ''' </summary>
    Public Function PositionDebt(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("POSDEBT")
            result.Add(InvPosition(rowIndex))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding POSDEBT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    Public Function PositionOther(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("POSOTHER")
            result.Add(InvPosition(rowIndex))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding POSOTHER, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    Public Function PositionMF(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("POSMF")
            result.Add(InvPosition(rowIndex))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding POSMF, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    ''' <summary>
    ''' Wraps INVPOS in POSOPT and adds SECURED from the FundAcc cell, after the position block.
    ''' </summary>
    Public Function PositionOPT(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("POSOPT")
            result.Add(InvPosition(rowIndex))
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            result.Add(New XElement("SECURED", Row.Cells("FundAcc").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding POSOPT, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

    Public Function PositionStock(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("POSSTOCK")
            result.Add(InvPosition(rowIndex))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding POSSTOCK, line No: " & rowIndex &
                If(String.IsNullOrEmpty(exception.Message),
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Builds INVBANKTRAN as a STMTTRN element followed by SUBACCTFUND. Here the CURRENCY block
    ''' goes inside STMTTRN rather than in the outer element.
    ''' </summary>
    Public Function BankTransactions(ByVal rowIndex As Integer) As XElement
        Try
            Dim result = New XElement("INVBANKTRAN")
            Dim stmtTrn = New XElement("STMTTRN")
            Dim Row = Form1.DataGridView1.Rows(rowIndex)
            ' Only the last space-separated word of the Action cell is kept, so "Interest Paid"
            ' becomes "Paid". That word picks TRNTYPE below: "Paid" or "Received" give INT,
            ' "Deposit" gives CREDIT, and other words give DEBIT.
            Dim Action = CStr(Row.Cells("Action").Value).Split(" "c).Last()
            stmtTrn.Add(
                    New XElement("TRNTYPE",
                        If(Action.Equals("Account Expense"),
                            "DEBIT",
                            If(
                                {
                                    "Paid",
                                    "Received"
                                }.Contains(Action),
                                "INT",
                                    If(Action.Equals("Deposit"),
                                        "CREDIT",
                                        "DEBIT")))))
            stmtTrn.Add(New XElement("DTPOSTED", CDate(Row.Cells("sDate").Value).ToString("yyyyMMddHHmmss")))
            ' The amount is negated only for "Paid" or "Withdrawal" with a positive total, so a
            ' withdrawal of 200 becomes -200. A deposit of 200 stays 200, and a withdrawal already
            ' stored as -200 is left unchanged.
            stmtTrn.Add(New XElement("TRNAMT", CDec(Row.Cells("Total").Value) * If({
                                    "Paid",
                                    "Withdrawal"
                                }.Contains(Action) AndAlso CDec(Row.Cells("Total").Value) > 0,
                                             -1, 1)))
            stmtTrn.Add(New XElement("FITID", Row.Cells("FITID").Value))
            ' NAME uses the text after the last "+" in the memo, trimmed, or the whole memo when
            ' there is no "+". The result is then cut to 32 characters by limit_32, so "Ref 12 +
            ' Payee Co" gives "Payee Co".
            If Not IsDBNull(Row.Cells("Memo").Value) Then _
           stmtTrn.Add(New XElement("NAME",
                                    limit_32.Match(
                                        If(CStr(Row.Cells("Memo").Value).Contains("+"),
                    CStr(Row.Cells("Memo").Value).Split("+"c).Last.Trim, CStr(Row.Cells("Memo").Value))).Value))

            ' MEMO repeats the full memo with no length cut, while NAME above carries the
            ' shortened form.
            If Not IsDBNull(Row.Cells("Memo").Value) Then _
           stmtTrn.Add(New XElement("MEMO", Row.Cells("Memo").Value))

            If CStr(Row.Cells("Currency").Value) <> Currency Then _
           stmtTrn.Add(New XElement("CURRENCY",
                                    New XElement("CURRATE", Row.Cells("Rate").Value),
                                    New XElement("CURSYM", Row.Cells("Currency").Value)
                                   )
                      )

            result.Add(stmtTrn)
            ' SUBACCTFUND is added after STMTTRN, so it follows the statement transaction inside
            ' INVBANKTRAN.
            result.Add(New XElement("SUBACCTFUND", Row.Cells("FundAcc").Value))
            Return result
        Catch exception As Exception
            Throw New ArgumentException(
                "Error adding INVBANKTRAN, line No: " & rowIndex &
                If(exception.Message.Length <= 2,
                   "",
                   ", MSG: " & exception.Message) &
                vbCrLf)
        End Try
    End Function

End Class
