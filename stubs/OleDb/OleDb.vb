' STAND-IN, not the real thing: Excel through System.Data.OleDb with Microsoft's ACE/Jet providers, a
' Windows component that Mono does not implement. Compiled into the Excel-reading parts only when not
' building on Windows (a type declared in source shadows the framework's), it hands the reading of
' .xls/.xlsx on to the NuGet package ExcelDataReader. Only the members those parts call are here.
Namespace Global.System.Data.OleDb

    Friend NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Friend Class OleDbConnectionStringBuilder
        Inherits Common.DbConnectionStringBuilder

        Public Property Provider As String
            Get
                Return If(ContainsKey("Provider"), CStr(Me("Provider")), String.Empty)
            End Get
            Set(value As String)
                Me("Provider") = value
            End Set
        End Property

        Public Property DataSource As String
            Get
                Return If(ContainsKey("Data Source"), CStr(Me("Data Source")), String.Empty)
            End Get
            Set(value As String)
                Me("Data Source") = value
            End Set
        End Property
    End Class

    ''' <summary>The registered OLE DB providers: the one this stand-in serves.</summary>
    Friend Class OleDbEnumerator
        ''' <summary>
        ''' This stub always lists one provider in two columns. The real GetElements lists every OLE
        ''' DB provider registered on the machine, with more columns per row.
        ''' </summary>
        Public Function GetElements() As DataTable
            Dim dt As New DataTable("SOURCES")
            dt.Columns.Add("SOURCES_NAME")
            dt.Columns.Add("SOURCES_DESCRIPTION")
            dt.Rows.Add("Microsoft.ACE.OLEDB.12.0", "Microsoft Office 12.0 Access Database Engine OLE DB Provider")
            Return dt
        End Function
    End Class

    ''' <summary>A workbook opened read-only: each sheet's used range, read whole at Open.</summary>
    Friend Class OleDbConnection
        Implements IDisposable

        Private ReadOnly builder As New OleDbConnectionStringBuilder
        Friend ReadOnly Sheets As New Dictionary(Of String, List(Of Object()))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(connectionString As String)
            builder.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState

        ''' <summary>HDR=No in the Extended Properties: columns F1…Fn and the first row is data.</summary>
        Friend ReadOnly Property HasHeader As Boolean
            Get
                Return Not Text.RegularExpressions.Regex.IsMatch(If(builder.ContainsKey("Extended Properties"), CStr(builder("Extended Properties")), ""), "HDR\s*=\s*No", Text.RegularExpressions.RegexOptions.IgnoreCase)
            End Get
        End Property

        Public Sub Open()
            If Not (builder.Provider.StartsWith("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) OrElse builder.Provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException($"The '{builder.Provider}' provider is not registered on the local machine.")
            End If
            ' Calling Open again here just re-reads the file, whereas the real OleDbConnection
            ' throws InvalidOperationException when it is already open.
            Sheets.Clear()
            Using fs As IO.Stream = IO.File.Open(builder.DataSource, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite),
                  reader As Global.ExcelDataReader.IExcelDataReader = Global.ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                Do
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim cells(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To reader.FieldCount - 1
                            cells(i) = If(reader.GetValue(i), DBNull.Value)
                        Next
                        rows.Add(cells)
                    End While
                    Sheets(reader.Name) = UsedRange(rows)
                Loop While reader.NextResult()
            End Using
            _State = ConnectionState.Open
        End Sub

        ''' <summary>The rows and columns from the first to the last non-empty cell, as Excel's used range.</summary>
        Private Shared Function UsedRange(rows As List(Of Object())) As List(Of Object())
            Dim used As Func(Of Object, Boolean) = Function(v As Object) Not IsDBNull(v) AndAlso Not (TypeOf v Is String AndAlso CStr(v).Length = 0)
            Dim usedRows = rows.Where(Function(r) r.Any(used)).ToList
            If usedRows.Count = 0 Then Return New List(Of Object())
            Dim width As Integer = rows.Max(Function(r) r.Length)
            Dim firstCol As Integer = Enumerable.Range(0, width).First(Function(c) usedRows.Any(Function(r) c < r.Length AndAlso used(r(c))))
            Dim lastCol As Integer = Enumerable.Range(0, width).Last(Function(c) usedRows.Any(Function(r) c < r.Length AndAlso used(r(c))))
            Return rows.Skip(rows.IndexOf(usedRows.First)).Take(rows.IndexOf(usedRows.Last) - rows.IndexOf(usedRows.First) + 1).
                Select(Function(r) Enumerable.Range(firstCol, lastCol - firstCol + 1).Select(Function(c) If(c < r.Length, r(c), DBNull.Value)).ToArray).ToList
        End Function

        ''' <summary>The sheets as tables "Name$" (quoted when not a plain word), in name order as ACE lists them.</summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            ' The schema Guid and the restrictions are ignored here, so every sheet comes back
            ' whatever is asked. The real method picks the rowset from the Guid and filters it by
            ' the restrictions.
            If State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is closed.")
            Dim dt As New DataTable("Tables")
            For Each col As String In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                dt.Columns.Add(col)
            Next
            For Each name As String In Sheets.Keys.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
                dt.Rows.Add(DBNull.Value, DBNull.Value, If(Text.RegularExpressions.Regex.IsMatch(name, "^\w+$"), $"{name}$", $"'{name.Replace("'", "''")}$'"), "TABLE")
            Next
            Return dt
        End Function

        Public Sub Close()
            Sheets.Clear()
            _State = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>Reads one sheet for "SELECT * FROM [Name$]".</summary>
    Friend Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly sql As String, connection As OleDbConnection

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            sql = selectCommandText
            connection = selectConnection
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Dim m = Text.RegularExpressions.Regex.Match(sql, "^\s*SELECT\s+\*\s+FROM\s+\[(.+)\]\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Any other command text fails here, whereas the real adapter hands it to the
            ' provider's SQL engine.
            If Not m.Success Then Throw New NotSupportedException($"Only SELECT * FROM [sheet$] is read here: {sql}")
            Dim name As String = m.Groups(1).Value.Replace("]]", "]")
            If name.StartsWith("'") AndAlso name.EndsWith("'") Then name = name.Substring(1, name.Length - 2).Replace("''", "'")
            If Not name.EndsWith("$") OrElse Not connection.Sheets.ContainsKey(name.TrimEnd("$"c)) Then
                Throw New InvalidOperationException($"The Microsoft Access database engine could not find the object '{name}'.")
            End If
            Dim rows As List(Of Object()) = connection.Sheets(name.TrimEnd("$"c))
            Dim names As New List(Of String)
            For c As Integer = 0 To If(rows.Count > 0, rows(0).Length, 0) - 1
                Dim head As Object = If(connection.HasHeader, rows(0)(c), DBNull.Value)
                Dim colName As String = If(IsDBNull(head) OrElse String.IsNullOrWhiteSpace(head.ToString), $"F{c + 1}", head.ToString)
                If names.Contains(colName, StringComparer.OrdinalIgnoreCase) Then colName = $"F{c + 1}"
                names.Add(colName)
                ' Columns are typed Object here and cells keep ExcelDataReader's own types. The
                ' real provider gives each column one type it infers from the sheet's data.
                If Not dataTable.Columns.Contains(colName) Then dataTable.Columns.Add(colName, GetType(Object))
            Next
            Dim count As Integer = 0
            For Each cells As Object() In rows.Skip(If(connection.HasHeader, 1, 0))
                Dim row As DataRow = dataTable.NewRow
                For c As Integer = 0 To names.Count - 1
                    row(names(c)) = cells(c)
                Next
                dataTable.Rows.Add(row)
                count += 1
            Next
            Return count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
