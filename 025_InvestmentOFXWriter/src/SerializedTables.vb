' Keeps the application's account lists, maps, stock list, transaction grid data and a string
' dictionary as shared in-memory objects, and stores each one as a JSON string in application
' settings. Each public property fills its cache lazily through InitializeDictionary, which
' deserializes the matching setting or builds an empty structure when that setting is blank. The
' shared constructor hooks the settings events, so a settings load fills missing caches and a
' settings save writes every non-null cache back as JSON once Form1 reports its initialization
' complete. ReloadFromSettings drops all five caches and rebuilds them under one lock, so
' references taken earlier still point at the old objects.
Imports System.Runtime.Serialization.Json
''' <summary>
''' Every member is Shared, so the whole application sees one copy of each cache, and they are kept
''' in step with My.Settings rather than with any instance.
''' </summary>
Public Class SerializedTables
    ''' <summary>
    ''' Outer key to an inner string-to-string dictionary, loaded from SerializedAcs; Nothing means
    ''' not yet loaded or cleared by ReloadFromSettings.
    ''' </summary>
    Private Shared _accountsDictionary As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Named DataTables loaded from SerializedMap; Nothing means the next access to MapsDictionary
    ''' reloads it from settings.
    ''' </summary>
    Private Shared _mapDictionary As Dictionary(Of String, DataTable)
    ''' <summary>
    ''' Stock list table from SerializedStocks or InistocksTable; loading makes sure it ends up with
    ''' an Alias column that is not unique.
    ''' </summary>
    Private Shared _mstockTable As DataTable
    ''' <summary>
    ''' Transaction rows from SerializedPayLoad, or the empty column layout from InipayloadTable
    ''' when that setting is blank.
    ''' </summary>
    Private Shared _mpayTable As DataTable
    ''' <summary>
    ''' String pairs stored in the displayedSCs setting; filled last by InitializeDictionary.
    ''' </summary>
    Private Shared _displayedSCs As Dictionary(Of String, String)
    ''' <summary>
    ''' Shared by ReloadFromSettings and InitializeDictionary so that clearing and reloading the
    ''' caches cannot interleave with another thread's lazy load.
    ''' </summary>
    Private Shared ReadOnly _initLock As New Object()
    ''' <summary>
    ''' Rereads every cache from the current settings strings, for example after those strings have
    ''' been replaced outside this class.
    ''' </summary>
    Public Shared Sub ReloadFromSettings()
        ' InitializeDictionary takes this same lock again on the same thread; SyncLock is
        ' re-entrant for the owning thread, so the nested lock does not block.
        SyncLock _initLock
            ' All five fields must be cleared first, because InitializeDictionary only loads
            ' fields that are still Nothing.
            _displayedSCs = Nothing
            _accountsDictionary = Nothing
            _mapDictionary = Nothing
            _mstockTable = Nothing
            _mpayTable = Nothing
            ' Called while the lock is still held, so no other thread can see the half-cleared
            ' state between the resets and the reload.
            InitializeDictionary()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the settings event handlers are
    ''' attached before any cache is read or saved.
    ''' </summary>
    Shared Sub New()
        ' A settings load triggers HandleSettingsLoad, which fills any caches that are still
        ' empty.
        AddHandler My.Settings.SettingsLoaded, AddressOf HandleSettingsLoad
        ' A settings save triggers HandleSettingsSaving, which turns the in-memory caches back
        ' into JSON strings just before they are written.
        AddHandler My.Settings.SettingsSaving, AddressOf HandleSettingsSaving
    End Sub
    ''' <summary>
    ''' Returns the live shared dictionary, not a copy, so changes made by callers are what
    ''' HandleSettingsSaving later serializes.
    ''' </summary>
    Public Shared ReadOnly Property AccountsDictionary As Dictionary(Of String, Dictionary(Of String, String))
        Get
            ' The null check happens outside the lock; InitializeDictionary checks each field
            ' again inside the lock, so two threads racing here still load each field only once.
            If _accountsDictionary Is Nothing Then InitializeDictionary()
            Return _accountsDictionary
        End Get
    End Property
    ''' <summary>
    ''' Same lazy pattern as AccountsDictionary; the returned DataTables are the shared instances
    ''' that get saved.
    ''' </summary>
    Public Shared ReadOnly Property MapsDictionary As Dictionary(Of String, DataTable)
        Get
            ' Only loads fields that are still Nothing, so calling it here never replaces a map
            ' dictionary that is already loaded.
            If _mapDictionary Is Nothing Then InitializeDictionary()
            Return _mapDictionary
        End Get
    End Property
    ''' <summary>
    ''' Callers get the shared stock table, either rebuilt from SerializedStocks or created empty
    ''' with the seven columns from InistocksTable.
    ''' </summary>
    Public Shared ReadOnly Property StockTable As DataTable
        Get
            ' A first access to any one property loads every cache that is still Nothing, not just
            ' this one.
            If _mstockTable Is Nothing Then InitializeDictionary()
            Return _mstockTable
        End Get
    End Property
    ''' <summary>
    ''' The transaction table backing the grid; when SerializedPayLoad is blank it starts with the
    ''' empty column layout from InipayloadTable.
    ''' </summary>
    Public Shared ReadOnly Property PayLoad As DataTable
        Get
            ' The same single loader as the other properties, so the first access here also fills
            ' the account, map and stock caches.
            If _mpayTable Is Nothing Then InitializeDictionary()
            Return _mpayTable
        End Get
    End Property
    ''' <summary>
    ''' Lazily loaded like the others; its block is the last one in InitializeDictionary.
    ''' </summary>
    Public Shared ReadOnly Property DisplayedDictionary As Dictionary(Of String, String)
        Get
            ' Returns an empty dictionary rather than Nothing when the displayedSCs setting is
            ' blank.
            If _displayedSCs Is Nothing Then InitializeDictionary()
            Return _displayedSCs
        End Get
    End Property
    ''' <summary>
    ''' Fills each cache that is Nothing, in a fixed order: accounts, maps, stocks, payload, then
    ''' the displayed dictionary. Caches that are already loaded are left as they are.
    ''' </summary>
    Private Shared Sub InitializeDictionary()
        ' Holds the shared lock for the whole load, so a concurrent ReloadFromSettings cannot
        ' clear fields halfway through.
        SyncLock _initLock
            ' One serializer variable is reused; each block creates a serializer for its own
            ' target type before reading.
            Dim js As DataContractJsonSerializer = Nothing
            ' A blank setting gives an empty dictionary, so callers never receive Nothing from
            ' AccountsDictionary.
            If _accountsDictionary Is Nothing Then
                If String.IsNullOrEmpty(My.Settings.SerializedAcs) Then
                    _accountsDictionary = New Dictionary(Of String, Dictionary(Of String, String))
                Else
                    ' The serializer type must match the shape that HandleSettingsSaving wrote,
                    ' which is a dictionary of dictionaries of strings.
                    js = New DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String, String))))
                    ' The JSON text is pushed into a memory stream because ReadObject reads from a
                    ' stream, not from a string.
                    Using ms As New IO.MemoryStream
                        ' StreamWriter encodes the text as UTF-8 by default, which
                        ' DataContractJsonSerializer can read.
                        Using sw As New IO.StreamWriter(ms)
                            sw.Write(My.Settings.SerializedAcs)
                            ' Without Flush, the characters could stay in the writer's buffer and
                            ' ReadObject would find an empty or cut-off stream.
                            sw.Flush()
                            ' The write leaves the position at the end of the stream; rewinding to
                            ' zero lets ReadObject start at the first byte.
                            ms.Position = 0
                            ' ReadObject returns Object; assigning it to the typed field relies on
                            ' a late-bound conversion, and any JSON that does not fit the type
                            ' makes this line throw.
                            _accountsDictionary = js.ReadObject(ms)
                        End Using
                    End Using
                End If
            End If
            ' Same pattern for the maps: a blank setting gives an empty dictionary, otherwise the
            ' JSON is deserialized.
            If _mapDictionary Is Nothing Then
                If String.IsNullOrEmpty(My.Settings.SerializedMap) Then
                    _mapDictionary = New Dictionary(Of String, DataTable)
                Else
                    ' Deserializes into a dictionary of DataTables, matching what
                    ' HandleSettingsSaving writes.
                    js = New DataContractJsonSerializer(GetType(Dictionary(Of String, DataTable)))
                    Using ms As New IO.MemoryStream
                        Using sw As New IO.StreamWriter(ms)
                            sw.Write(My.Settings.SerializedMap)
                            sw.Flush()
                            ms.Position = 0
                            ' The inner Using blocks dispose the writer and the memory stream once
                            ' the dictionary has been read out.
                            _mapDictionary = js.ReadObject(ms)
                        End Using
                    End Using
                End If
            End If
            ' The stock table either comes fresh from InistocksTable or is read from JSON and then
            ' adjusted to the current column layout.
            If _mstockTable Is Nothing Then
                If String.IsNullOrEmpty(My.Settings.SerializedStocks) Then
                    ' A blank setting gives the full seven-column empty table, with Alias already
                    ' present and not unique.
                    _mstockTable = InistocksTable()
                Else
                    ' Deserialized as a plain DataTable; its columns are whatever the stored JSON
                    ' describes.
                    js = New DataContractJsonSerializer(GetType(System.Data.DataTable))
                    Using ms As New IO.MemoryStream
                        Using sw As New IO.StreamWriter(ms)
                            sw.Write(My.Settings.SerializedStocks)
                            sw.Flush()
                            ms.Position = 0
                            ' After this read the column count decides the adjustment below.
                            _mstockTable = js.ReadObject(ms)
                        End Using
                    End Using
                    ' A stored table with a count other than seven, for example six columns saved
                    ' before Alias existed, gets Alias appended as a nullable string column,
                    ' giving seven.
                    If _mstockTable.Columns.Count <> 7 Then
                        ' The added column has no Unique flag, so any number of rows may share the
                        ' same alias or have none.
                        _mstockTable.Columns.Add(New DataColumn() With {
                                                                     .ColumnName = "Alias",
                                                                     .DataType = GetType(String),
                                                                     .AllowDBNull = True})
                    Else
                        ' With exactly seven columns the table is assumed to contain Alias
                        ' already; its Unique flag is cleared so that rows with repeated alias
                        ' values can be added.
                        If _mstockTable.Columns.Item("Alias").Unique Then
                            _mstockTable.Columns.Item("Alias").Unique = False
                        End If
                    End If
                End If
            End If
            ' A blank SerializedPayLoad gives the empty transaction layout; otherwise the stored
            ' table is used as it was read, with no column adjustment.
            If _mpayTable Is Nothing Then
                If String.IsNullOrEmpty(My.Settings.SerializedPayLoad) Then
                    ' The new table has no rows, only the columns and defaults defined in
                    ' InipayloadTable.
                    _mpayTable = InipayloadTable()
                Else
                    js = New DataContractJsonSerializer(GetType(System.Data.DataTable))
                    Using ms As New IO.MemoryStream
                        Using sw As New IO.StreamWriter(ms)
                            sw.Write(My.Settings.SerializedPayLoad)
                            sw.Flush()
                            ms.Position = 0
                            _mpayTable = js.ReadObject(ms)
                        End Using
                    End Using
                End If
            End If
            ' The last cache loaded; both branches end with Return, and since nothing follows this
            ' block the other caches are unaffected.
            If _displayedSCs Is Nothing Then
                If String.IsNullOrEmpty(My.Settings.displayedSCs) Then
                    _displayedSCs = New Dictionary(Of String, String)
                    ' Return inside SyncLock still releases the lock when the method exits.
                    Return
                Else
                    js = New DataContractJsonSerializer(GetType(Dictionary(Of String, String)))
                    Using ms As New IO.MemoryStream
                        Using sw As New IO.StreamWriter(ms)
                            sw.Write(My.Settings.displayedSCs)
                            sw.Flush()
                            ms.Position = 0
                            ' Return inside the nested Using blocks still disposes the writer and
                            ' the stream, then releases the lock.
                            _displayedSCs = js.ReadObject(ms)
                            Return
                        End Using
                    End Using
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs when My.Settings raises SettingsLoaded; loads only when one of the first four caches is
    ''' still Nothing.
    ''' </summary>
    Private Shared Sub HandleSettingsLoad(sender As Object, e As EventArgs)
        ' The displayed dictionary is not part of this test, but when the loader does run it fills
        ' that cache too if it is Nothing.
        If _accountsDictionary Is Nothing OrElse _mapDictionary Is Nothing OrElse _mstockTable Is Nothing OrElse _mpayTable Is Nothing Then
            InitializeDictionary()
        End If
    End Sub
    ''' <summary>
    ''' Runs when My.Settings raises SettingsSaving, so the settings strings are refreshed from
    ''' memory just before they are written out.
    ''' </summary>
    Private Shared Sub HandleSettingsSaving(sender As Object, e As EventArgs)
        ' Until Form1 sets this flag nothing is serialized and every setting keeps its previous
        ' string, so a save during startup cannot overwrite stored data with partly built caches.
        If Form1._initializationComplete Then
            ' A cache that is Nothing, never loaded or just cleared, leaves its setting untouched
            ' instead of replacing it with an empty value.
            If _accountsDictionary IsNot Nothing Then
                ' The serializer type matches the one InitializeDictionary uses to read
                ' SerializedAcs back.
                Dim js As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String, String))))
                Using ms As New IO.MemoryStream
                    ' Writes the JSON as UTF-8 bytes into the memory stream, leaving the position
                    ' at the end.
                    js.WriteObject(ms, _accountsDictionary)
                    ' Rewinding is needed, otherwise the reader would start at the end and return
                    ' an empty string.
                    ms.Position = 0
                    ' StreamReader decodes the UTF-8 bytes back into the text that is stored in
                    ' the setting.
                    Using sw As IO.StreamReader = New IO.StreamReader(ms)
                        ' ReadToEnd captures the whole JSON document as one string value.
                        My.Settings.SerializedAcs = sw.ReadToEnd
                    End Using
                End Using
            End If
            ' Maps are written the same way, each DataTable within the dictionary included.
            If _mapDictionary IsNot Nothing Then
                Dim js As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(Dictionary(Of String, DataTable)))
                Using ms As New IO.MemoryStream
                    js.WriteObject(ms, _mapDictionary)
                    ms.Position = 0
                    Using sw As IO.StreamReader = New IO.StreamReader(ms)
                        My.Settings.SerializedMap = sw.ReadToEnd
                    End Using
                End Using
            End If
            ' The stock table is saved with its current columns, including Alias, so the next load
            ' finds seven columns.
            If _mstockTable IsNot Nothing Then
                Dim js As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(System.Data.DataTable))
                Using ms As New IO.MemoryStream
                    js.WriteObject(ms, _mstockTable)
                    ms.Position = 0
                    Using sw As IO.StreamReader = New IO.StreamReader(ms)
                        My.Settings.SerializedStocks = sw.ReadToEnd
                    End Using
                End Using
            End If
            ' The transaction table is saved in full, rows included, so unsaved grid content
            ' persists between sessions.
            If _mpayTable IsNot Nothing Then
                Dim js As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(System.Data.DataTable))
                Using ms As New IO.MemoryStream
                    js.WriteObject(ms, _mpayTable)
                    ms.Position = 0
                    Using sw As IO.StreamReader = New IO.StreamReader(ms)
                        My.Settings.SerializedPayLoad = sw.ReadToEnd
                    End Using
                End Using
            End If
            ' The displayed dictionary goes to the displayedSCs setting, read back by the last
            ' block of InitializeDictionary.
            If _displayedSCs IsNot Nothing Then
                Dim js As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(Dictionary(Of String, String)))
                Using ms As New IO.MemoryStream
                    js.WriteObject(ms, _displayedSCs)
                    ms.Position = 0
                    Using sw As IO.StreamReader = New IO.StreamReader(ms)
                        My.Settings.displayedSCs = sw.ReadToEnd
                    End Using
                End Using
            End If
        End If
    End Sub
    'initialization for stock ticker table
    Private Shared Function InistocksTable() As System.Data.DataTable
        ' Builds the empty seven-column layout; the seven here is the count that
        ' InitializeDictionary checks on a loaded table.
        Dim stockTable = New DataTable("StockTable")
        ' Ticker, Name and CUSIP must be filled, and CUSIP is unique, so adding a second row with
        ' an existing CUSIP raises a constraint error.
        stockTable.Columns.AddRange(
                              {New DataColumn() With {
                                                        .ColumnName = "Ticker",
                                                        .DataType = GetType(String),
                                                        .AllowDBNull = False},
                              New DataColumn() With {
                                                        .ColumnName = "Name",
                                                        .DataType = GetType(String),
                                                        .AllowDBNull = False},
                              New DataColumn() With {
                                                        .ColumnName = "CUSIP",
                                                        .DataType = GetType(String),
                                                        .Unique = True,
                                                        .AllowDBNull = False},
                              New DataColumn() With {
                                                        .ColumnName = "Price",
                                                        .DataType = GetType(Decimal),
                                                        .AllowDBNull = True},
                              New DataColumn() With {
                                                        .ColumnName = "PriceDate",
                                                        .DataType = GetType(Date),
                                                        .AllowDBNull = True},
                              New DataColumn() With {
                                                        .ColumnName = "Index",
                                                        .DataType = GetType(Int32),
                                                        .AllowDBNull = False,
                                                        .AutoIncrement = True,
                                                        .AutoIncrementSeed = 0,
                                                        .AutoIncrementStep = 1},
                              New DataColumn() With {
                                                        .ColumnName = "Alias",
                                                        .DataType = GetType(String),
                                                        .AllowDBNull = True}})
        ' Index auto-increments from seed 0 by step 1, so rows added to this fresh table get 0, 1,
        ' 2 and so on; Alias allows nulls and repeats.
        Return stockTable
    End Function
    'initialization for Pay source data table
    Private Shared Function InipayloadTable() As System.Data.DataTable
        ' Builds the empty transaction table whose columns and captions describe one trade per
        ' row.
        Dim PayTable = New DataTable("PayLoad")
        ' FITID is unique, so each transaction ID can occur once. Units, Price, Fees and Total
        ' default to zero formatted with two decimals and Rate to one. Currency defaults to the
        ' ISO symbol of the current culture's region, for example USD under en-US. The dtExpire
        ' default is the current time fixed when this table is created, so every new row gets that
        ' same moment.
        PayTable.Columns.AddRange(
                                  {New DataColumn() With {
                                                                .ColumnName = "cb",
                                                                .Caption = String.Empty,
                                                                .DataType = Type.GetType("System.Boolean"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = False},
                                       New DataColumn() With {
                                                                .ColumnName = "tDate",
                                                                .Caption = "Trade Date",
                                                                .DataType = Type.GetType("System.DateTime"),
                                                                .AllowDBNull = False},
                                       New DataColumn() With {
                                                                .ColumnName = "sDate",
                                                                .Caption = "Settle Date",
                                                                .DataType = Type.GetType("System.DateTime"),
                                                                .AllowDBNull = False},
                                       New DataColumn() With {
                                                                .ColumnName = "Action",
                                                                .Caption = "Action",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = False},
                                       New DataColumn() With {
                                                                .ColumnName = "Ticker",
                                                                .Caption = "Ticker",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "FITID",
                                                                .Caption = "FITID",
                                                                .Unique = True,
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = False},
                                       New DataColumn() With {
                                                                .ColumnName = "Units",
                                                                .Caption = "Units",
                                                                .DataType = Type.GetType("System.Decimal"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = FormatNumber(0, 2)},
                                       New DataColumn() With {
                                                                .ColumnName = "Price",
                                                                .Caption = "Price",
                                                                .DataType = Type.GetType("System.Decimal"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = FormatNumber(0, 2)},
                                       New DataColumn() With {
                                                                .ColumnName = "Fees",
                                                                .Caption = "Fees",
                                                                .DataType = Type.GetType("System.Decimal"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = FormatNumber(0, 2)},
                                       New DataColumn() With {
                                                                .ColumnName = "Total",
                                                                .Caption = "Total",
                                                                .DataType = Type.GetType("System.Decimal"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = FormatNumber(0, 2)},
                                       New DataColumn() With {
                                                                .ColumnName = "Memo",
                                                                .Caption = "Memo",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "Currency",
                                                                .Caption = "Currency",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True,
                                                                .DefaultValue = New Globalization.RegionInfo(System.Threading.Thread.CurrentThread.CurrentCulture.Name).ISOCurrencySymbol},
                                       New DataColumn() With {
                                                                .ColumnName = "Rate",
                                                                .Caption = "FX Rate",
                                                                .DataType = Type.GetType("System.Decimal"),
                                                                .AllowDBNull = False,
                                                                .DefaultValue = FormatNumber(1, 2)},
                                       New DataColumn() With {
                                                                .ColumnName = "Option",
                                                                .Caption = "Option",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "SecAcc",
                                                                .Caption = "Security Acc.",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "FundAcc",
                                                                .Caption = "Funding Acc.",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "Option1",
                                                                .Caption = "Option1",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "Option2",
                                                                .Caption = "Option2",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "Option3",
                                                                .Caption = "Option3",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True},
                                       New DataColumn() With {
                                                                .ColumnName = "dtExpire",
                                                                .Caption = "Expiration Date",
                                                                .DataType = Type.GetType("System.DateTime"),
                                                                .AllowDBNull = True,
                                                                .DefaultValue = System.DateTime.Now.ToString},
                                       New DataColumn() With {
                                                                .ColumnName = "OAction",
                                                                .Caption = "OAction",
                                                                .DataType = Type.GetType("System.String"),
                                                                .AllowDBNull = True}})
        ' The returned table has no rows; it stays the shared PayLoad cache until
        ' ReloadFromSettings replaces it.
        Return PayTable
    End Function
End Class
