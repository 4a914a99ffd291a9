' Loads the items of one Outlook folder into a DataTable for a PowerPoint presentation and keeps
' that table current. Settings arrive through properties or through the line-feed separated
' TagString, and most setters mark the data as stale. GetData, Refresh and the auto-refresh timer
' all lead to OpenData, which calls OpenDataWork to read the folder through Outlook interop and
' run the optional row pipeline. OpenData replaces _Data only when the content differs, then
' writes the cache and raises NewData. DataObjects lists tables through a CData Exchange
' connection instead of Outlook.
Imports System.Data.CData.Exchange
Imports Microsoft.Office.Interop


Namespace DataProvider
Public Class MicrosoftOutlook

    Public Event LogEvent(Type As System.Diagnostics.EventLogEntryType, Message As String)
    ''' <summary>
    ''' Raised by OpenData with the loggable connection string before each load attempt.
    ''' </summary>
    Public Event LogDebug(Message As String)
    ''' <summary>
    ''' Raised with the current table when OpenData stores changed data and randomization is off, or
    ''' by RandomizeRows after shuffling, so subscribers receive rows in their final order.
    ''' </summary>
    Public Event NewData(Data As System.Data.DataTable)

    ''' <summary>
    ''' Number of load attempts OpenData makes; at 1 a failure is rethrown on the first attempt and
    ''' the pause between attempts never runs.
    ''' </summary>
    Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set only from element 0 of a TagString value, and passed with GUID and the filename to
    ''' Cache.ReadCache and Cache.WriteCache.
    ''' </summary>
    Dim _QueryID As String
    Dim _GUID As String

    ''' <summary>
    ''' Set by most property setters and by Refresh. GetData reloads while it is True and OpenData
    ''' clears it after a completed load, so a load skipped by the no-refresh window leaves it set.
    ''' </summary>
    Dim _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Time of the last completed load, kept in UTC; the initial value lies far in the past, so the
    ''' first non-forced Refresh with continuous refresh on is always due.
    ''' </summary>
    Dim _LastRefresh As DateTime = #1/1/2000#

    ''' <summary>
    ''' Set by OpenData when it stores changed data; read through HasNewData and cleared only by
    ''' ResetNewData.
    ''' </summary>
    Dim _NewData As Boolean = False

    Dim _ID As Double
    Dim _Name As String
    Dim _Level As enumConnectionLevel
    Dim _Type As enumConnectionTypes

    Dim _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    Dim _PresentationFilename As String = ""

    ' data provider settings
    Dim _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between refreshes; Refresh compares it against _LastRefresh, and AutoRefresh turns
    ''' it into the timer interval in milliseconds.
    ''' </summary>
    Dim _RefreshRate As Double = 60
    Dim _AutoRefresh As Boolean = False

    Dim _Data As DataTable

    Dim _QueryName As String = ""
    Dim _FolderName As String = ""
    Dim _StoreID As String = ""
    Dim _EntryID As String = ""
    ''' <summary>
    ''' Selects the reader in OpenDataWork: 0 mail, 1 appointments, 2 contacts, 3 journal, 4 notes,
    ''' 5 tasks; -1 or any other value produces no table.
    ''' </summary>
    Dim _ItemType As Integer = -1
    ''' <summary>
    ''' Day counts for the date windows: each reader takes Today minus its Back value, and
    ''' appointments also take Today plus CalendarForward.
    ''' </summary>
    Dim _MailBack As Integer
    Dim _CalendarBack As Integer
    Dim _CalendarForward As Integer
    Dim _JournalBack As Integer
    Dim _TaskBack As Integer


    Dim _ServerSideFirstRows As Double
    Dim _AddRowNumbers As Boolean = False
    Dim _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes after local midnight; OpenData treats an end earlier than the begin as a window that
    ''' crosses midnight.
    ''' </summary>
    Dim _DoNotRefreshBetweenBegin As Double
    Dim _DoNotRefreshBetweenEnd As Double
    Dim _RemoveHTML As Boolean = False
    Dim _RemoveLineFeeds As Boolean = False

    Dim _SortData As Boolean
    Dim _SortColumn1 As String
    Dim _SortColumn2 As String
    Dim _SortColumn3 As String
    Dim _SortAD1 As String
    Dim _SortAD2 As String
    Dim _SortAD3 As String

    Dim _SpecialRowSelection As Boolean
    Dim _RowSelectionStartPosition As Double
    Dim _RowSelectionNumberOfRows As Double

    Dim _SpecialColumnSelection As Boolean
    Dim _ColumnSelection As String
    Dim _ColumnsRightToLeft As Boolean

    Dim _FilterData As Boolean
    Dim _FilterString As String

    Dim _QueryTimeout As Integer = 30

    Dim _UseDataCaching As Boolean
    Dim _Randomize As Boolean

    ''' <summary>
    ''' Handed to FilterDataTable along with the filter string when FilterData is on.
    ''' </summary>
    Dim _Variables As System.Collections.Specialized.NameValueCollection

    ' For auto refresh
    WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' Serializes GetData and the timer handler, so a timed reload cannot run while a caller is
    ''' reading or loading _Data.
    ''' </summary>
    Private ReadOnly _DataLock As New Object


    Public Sub New()
    End Sub

    Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, UseDataCaching As Boolean, Optional PresentationProperties As System.Collections.Specialized.NameValueCollection = Nothing, Optional ByVal Tag As String = "")

        If Presentation IsNot Nothing Then
            _PresentationFilename = Presentation.FullName
        End If
        _Presentation = Presentation
        _UseDataCaching = UseDataCaching
        ' Kept by reference, so later changes the caller makes to the collection are seen by the
        ' next filtered load.
        _Variables = PresentationProperties

        ' The Tag is parsed last, so its settings override the field defaults; an empty Tag leaves
        ' those defaults in place.
        If Tag <> "" Then
            Me.TagString = Tag
        End If

    End Sub

    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    Public Property TagString As String
        Get

            ' Joins the settings with line feed characters in a fixed order. Booleans go through
            ' CInt, so True is written as -1 and False as 0, both of which CBool reads back.
            ' Reading Me.GUID here generates a GUID if none exists yet.
            Return CInt(_ContinuousRefresh) & Chr(10) &
                _RefreshRate.ToString & Chr(10) &
                _QueryName & Chr(10) &
                _FolderName & Chr(10) &
                _StoreID & Chr(10) &
                _EntryID & Chr(10) &
                _ItemType & Chr(10) &
                _MailBack & Chr(10) &
                _CalendarBack & Chr(10) &
                _CalendarForward & Chr(10) &
                _JournalBack & Chr(10) &
                _TaskBack & Chr(10) &
                CInt(_AddRowNumbers) & Chr(10) &
                CInt(_DoNotRefreshBetween) & Chr(10) &
                _DoNotRefreshBetweenBegin & Chr(10) &
                _DoNotRefreshBetweenEnd & Chr(10) &
                CInt(_RemoveHTML) & Chr(10) &
                CInt(_SortData) & Chr(10) &
                _SortColumn1 & Chr(10) &
                _SortColumn2 & Chr(10) &
                _SortColumn3 & Chr(10) &
                _SortAD1 & Chr(10) &
                _SortAD2 & Chr(10) &
                _SortAD3 & Chr(10) &
                CInt(_SpecialRowSelection) & Chr(10) &
                _RowSelectionStartPosition & Chr(10) &
                _RowSelectionNumberOfRows & Chr(10) &
                CInt(_RemoveLineFeeds) & Chr(10) &
                CInt(_FilterData) & Chr(10) &
                EncodeSQLOneLine(_FilterString) & Chr(10) &
                _QueryTimeout & Chr(10) &
                _ServerSideFirstRows & Chr(10) &
                Me.GUID & Chr(10) &
                CInt(_SpecialColumnSelection) & Chr(10) &
                _ColumnSelection & Chr(10) &
                CInt(_ColumnsRightToLeft) & Chr(10) &
                CInt(_Randomize)
        End Get
        Set(value As String)
            ' Element 0 is the query ID and elements 1 to 4 are not read. i starts at 4 and is
            ' incremented before each read, so the first setting comes from element 5. Each read
            ' checks the upper bound first, so a shorter string leaves the remaining fields
            ' unchanged.
            Dim obj() As String = Split(value, Chr(10))

            '[2] Query ID
            Me._QueryID = obj(0)
            Dim i As Integer = 4


            '[ 6] Refresh continuously
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._ContinuousRefresh = CBool(obj(i))

            '[ 7] Refresh rate
            i += 1
            ' Assigned through an implicit string-to-Double conversion, which depends on Option
            ' Strict being off and uses the current culture.
            If obj.GetUpperBound(0) >= i Then Me._RefreshRate = obj(i)

            '[ Query name
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._QueryName = CStr(obj(i))

            '[ Folder name
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._FolderName = CStr(obj(i))

            '[ Store ID
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._StoreID = CStr(obj(i))

            '[ Entry ID
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._EntryID = CStr(obj(i))

            '[ Items type
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._ItemType = CInt(obj(i))

            '[ How many days mail back
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._MailBack = CInt(obj(i))

            '[ How many days calendar back
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._CalendarBack = CInt(obj(i))

            '[ How many days calendar forward
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._CalendarForward = CInt(obj(i))

            '[ How many days journal back
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._JournalBack = CInt(obj(i))

            '[ How many days tasks back
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._TaskBack = CInt(obj(i))

            '[16] Add row numbers
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._AddRowNumbers = CBool(obj(i))

            '[17] Do not refresh between
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._DoNotRefreshBetween = CBool(obj(i))

            '[18] Do not refresh between begin
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._DoNotRefreshBetweenBegin = CDbl(obj(i))

            '[19] Do not refresh between end
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._DoNotRefreshBetweenEnd = CDbl(obj(i))

            '[20] Remove HTML
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._RemoveHTML = CBool(obj(i))

            '[21] Data sort
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortData = CBool(obj(i))

            '[22] Sort column 1
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortColumn1 = obj(i)

            '[22] Sort column 2
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortColumn2 = obj(i)

            '[22] Sort column 3
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortColumn3 = obj(i)

            '[24] Sort AD 1
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortAD1 = obj(i)

            '[24] Sort AD 2
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortAD2 = obj(i)

            '[24] Sort AD 3
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SortAD3 = obj(i)

            '[18] Special row selection
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SpecialRowSelection = CBool(obj(i))

            '[34] Row selection start position
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._RowSelectionStartPosition = obj(i)

            '[35] Row selection number of rows
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._RowSelectionNumberOfRows = obj(i)

            '[36] Remove line feed characters
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._RemoveLineFeeds = CBool(obj(i))

            '[42] Filter data options
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._FilterData = CBool(obj(i))

            '[43] Filter string
            i += 1
            ' Decoded with DecodeSQLOneLine, the counterpart of the EncodeSQLOneLine call the
            ' getter makes.
            If obj.GetUpperBound(0) >= i Then Me._FilterString = DecodeSQLOneLine(obj(i))

            '[64] Query Timeout
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._QueryTimeout = CInt(obj(i))

            '[23] Server Side First Rows only
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._ServerSideFirstRows = CDbl(obj(i))

            ' GUID
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._GUID = obj(i)

            '[31] Column selection for Excel
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._SpecialColumnSelection = CBool(obj(i))

            '[32] Column selection string
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._ColumnSelection = obj(i)

            '[33] Columns right to left
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._ColumnsRightToLeft = CBool(obj(i))

            '[65] Randomize rows
            i += 1
            If obj.GetUpperBound(0) >= i Then Me._Randomize = CBool(obj(i))

        End Set
    End Property

#Region "Custom properties"

    Public Property GUID As String
        Get

            ' Created on first read and then kept, so TagString and the cache calls see the same
            ' value from then on.
            If Me._GUID Is Nothing Then Me._GUID = System.Guid.NewGuid.ToString

            Return Me._GUID
        End Get
        Set(value As String)
            Me._GUID = value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            Return _QueryName
        End Get
        Set(value As String)
            _QueryName = value
        End Set
    End Property

    Public Property PresentationFilename As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal value As String)
            _PresentationFilename = value
        End Set
    End Property

    Public Property [RefreshContinuously]() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(value As Boolean)
            _ContinuousRefresh = value
            ' Like most setters below, this flags the data as stale so the next GetData call
            ' reloads it.
            _NeedsRefresh = True
        End Set
    End Property

    Public Property [RefreshRate]() As Double
        Get
            Return _RefreshRate
        End Get
        Set(value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal value As Boolean)
            _AutoRefresh = value

            ' Turning AutoRefresh on replaces any existing timer with a new one whose interval is
            ' RefreshRate in milliseconds, so 60 becomes 60000. A rate of zero or less makes the
            ' Interval assignment throw. Because the timer is declared WithEvents, assigning it
            ' attaches the Elapsed handler.
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                    _tmrRefresh.Dispose()
                End If
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else

                If _tmrRefresh IsNot Nothing Then

                    ' Turning AutoRefresh off only stops the timer; the object stays, and a later
                    ' enable disposes it before creating a new one.
                    _tmrRefresh.Stop()

                End If
            End If

        End Set

    End Property

    Public Property FolderName() As String
        Get
            Return _FolderName
        End Get
        Set(value As String)
            _FolderName = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property StoreID() As String
        Get
            Return _StoreID
        End Get
        Set(value As String)
            _StoreID = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property EntryID() As String
        Get
            Return _EntryID
        End Get
        Set(value As String)
            _EntryID = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ItemType() As Integer
        Get
            Return _ItemType
        End Get
        Set(value As Integer)
            ' Unlike the folder and filter setters, this setter and the day-count setters below do
            ' not set _NeedsRefresh, so a change only takes effect at the next load triggered some
            ' other way.
            _ItemType = value
        End Set
    End Property

    Public Property MailBack() As Integer
        Get
            Return _MailBack
        End Get
        Set(value As Integer)
            _MailBack = value
        End Set
    End Property

    Public Property CalendarBack() As Integer
        Get
            Return _CalendarBack
        End Get
        Set(value As Integer)
            _CalendarBack = value
        End Set
    End Property

    Public Property CalendarForward() As Integer
        Get
            Return _CalendarForward
        End Get
        Set(value As Integer)
            _CalendarForward = value
        End Set
    End Property

    Public Property JournalBack() As Integer
        Get
            Return _JournalBack
        End Get
        Set(value As Integer)
            _JournalBack = value
        End Set
    End Property

    Public Property TaskBack() As Integer
        Get
            Return _TaskBack
        End Get
        Set(value As Integer)
            _TaskBack = value
        End Set
    End Property

    Public Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(value As Double)
            _ServerSideFirstRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property [AddRowNumbers]() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(value As Boolean)
            _AddRowNumbers = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(value As Boolean)
            _DoNotRefreshBetween = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(value As Double)
            _DoNotRefreshBetweenBegin = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(value As Double)
            _DoNotRefreshBetweenEnd = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(value As Boolean)
            _RemoveHTML = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(value As Boolean)
            _RemoveLineFeeds = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(value As Boolean)
            _SortData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(value As String)
            _SortColumn1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(value As String)
            _SortColumn2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(value As String)
            _SortColumn3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(value As String)
            _SortAD1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(value As String)
            _SortAD2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(value As String)
            _SortAD3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(value As Boolean)
            _SpecialRowSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(value As Double)
            _RowSelectionStartPosition = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(value As Double)
            _RowSelectionNumberOfRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(value As Boolean)
            _SpecialColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(value As String)
            _ColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(value As Boolean)
            _ColumnsRightToLeft = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(value As Boolean)
            _FilterData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            _FilterString = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' A zero timeout is replaced with 30 and stored, so callers never read 0.
            If Me._QueryTimeout = 0 Then
                Me._QueryTimeout = 30
            End If

            Return Me._QueryTimeout
        End Get
        Set(value As Integer)
            _QueryTimeout = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

#End Region

#Region "Standard functions"

    '''''''''''''''''''''''''''''''''''''''''''''''''
    ' The connection string, filled with the properties
    '''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function ConnectionString() As String
        ' Only the folder name goes into the string; OpenDataWork only checks that it is not
        ' empty, and DataObjects hands it to ExchangeConnection.
        Return "Folder=" & FolderName & ";"
    End Function

    Public Function ConnectionStringForLogging() As String
        Return "Folder=" & FolderName & ";"
    End Function


    Public Function Level1Completed() As Boolean

        ' True only when both IDs are non-empty. And evaluates both sides, so either field holding
        ' Nothing throws on Length; both fields start as empty strings.
        If (_StoreID.Length() > 0) And (_EntryID.Length() > 0) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Get a list of the objects 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function DataObjects() As List(Of String)
        ' Any failure reaches the caller as a plain Exception that carries only the original
        ' message.
        Try
            ' Set the function return value
            Dim names As New List(Of String)
            Dim tableNames As List(Of String)

            Dim dataset1 As New DataSet()


            Dim conn As New ExchangeConnection(Me.ConnectionString())
            conn.RuntimeLicense = "YOUR_RUNTIME_LICENSE"

            ' Open the connection            
            Try
            conn.Open()

            ' Keeps only entries whose TABLE_TYPE is BASE TABLE, and adds each name once even if
            ' the schema lists it more than once.
            tableNames = GetTablesName(conn, "BASE TABLE")

            For Each name As String In tableNames
                If Not names.Contains(name) Then
                    names.Add(name)
                End If
            Next

            conn.Close()
            Return names
            Finally
                conn.Close()
            End Try

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Gets a list of tebles got metadataCollectionName. 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GetTablesName(ByVal conn As ExchangeConnection, ByVal type As String) As List(Of String)

        Dim tableNames As New List(Of String)

        ' Reads the provider's TABLES schema collection, then filters its rows with a
        ' DataTable.Select expression that puts the requested type in quotes.
        Dim collectionValue As DataTable = conn.GetSchema("TABLES", Nothing)

        Dim tableRows As DataRow() = collectionValue.Select("TABLE_TYPE='" & type & "'")

        Dim tableNameIndex As Integer = collectionValue.Columns.IndexOf("TABLE_NAME")

        ' With no matching rows this declares an empty array with upper bound -1, so the loop does
        ' not run and an empty list is returned.
        Dim tableName(tableRows.Length - 1) As String

        For i As Integer = 0 To tableRows.Length - 1

            tableName(i) = CStr(tableRows(i).ItemArray(tableNameIndex))

            If Not tableNames.Contains(tableName(i)) Then
                tableNames.Add(tableName(i))
            End If

        Next

        Return tableNames

    End Function

    ''''''''''''''''''''''''''''''''''''''''
    ' Gets a list of columns
    ''''''''''''''''''''''''''''''''''''''''
    Public Function Columns() As List(Of String)
        Try
            Dim cols As New List(Of String)

            ' Loads on demand. If OpenDataWork produced no table, _Data stays Nothing and an empty
            ' list comes back.
            If _Data Is Nothing Then
                OpenData()
            End If

            If _Data IsNot Nothing Then
                For Each col As DataColumn In _Data.Columns
                    cols.Add(col.ColumnName)
                Next

                ' Names are returned in alphabetical order, not in the order of the table's
                ' columns.
                cols.Sort()
            End If


            Return cols

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


#End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''
    ' Gets the data table
    ''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetData() As DataTable

        ' The lock covers the whole check-and-load, so only one thread at a time reads the cache,
        ' calls OpenData or shuffles rows.
        SyncLock _DataLock
        ' First check if data caching os used and the datatable is still empty
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then

            ' Check the cache
            Dim Cache As New Cache
            Dim CachedData As DataTable

            ' The cache is read only before the first load, and only with caching and continuous
            ' refresh both on. A hit clears _NeedsRefresh, so the load below is skipped and no
            ' NewData is raised for the cached table.
            CachedData = Cache.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)

            ' Something was read from the cache
            If CachedData IsNot Nothing Then
                _Data = CachedData
                _NeedsRefresh = False

            End If

        End If

        ' Reloads when there is no table or when a setter or Refresh marked it stale.
        ' RandomizeRows runs after every such load, even when OpenData kept the previous table, so
        ' the rows are reshuffled and NewData is raised each time.
        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            If _Randomize Then
                RandomizeRows()
            End If
        End If

        Return _Data
        End SyncLock

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Refreshes the DataTable
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub Refresh(Forced As Boolean)


        ' A forced call always reloads. Otherwise a reload is due only with continuous refresh on
        ' and RefreshRate seconds past the last load: a last load at 10:00:00 UTC with rate 60
        ' becomes due after 10:01:00. When nothing is due, GetData still returns the current table
        ' and loads only if none exists or a setter flagged it.
        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime() Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        GetData()

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function to randomize the records in the datatable
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub RandomizeRows()

        Try
            ' Failures are logged and not rethrown, which leaves _Data as it was.
            If _Randomize = True AndAlso _Data IsNot Nothing Then
                _Data = RandomizeDataTable(_Data)

                ' New data function was called before the random order was known. Calling it again to run the right new data procedure
                RaiseEvent NewData(_Data)

            End If

        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try


    End Sub

    ''''''''''''''''''''''''''''''''''''
    ' Open the datatable and if needed, cache the results
    ''''''''''''''''''''''''''''''''''''
    Public Sub OpenData()

        RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging())

        For i As Integer = 1 To ccRetries

            Try
                ' Check if we need to wait for the refresh again
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
                    ' Do not refresh If the current time is between DoNotRefreshBetweenBegin And DoNotRefreshBetweenEnd
                    Dim tmpCurMin As Double = (Now.Hour * 60) + Now.Minute
                    ' The window check applies only once a table exists, so the first load is
                    ' never blocked. When the end is earlier than the begin, 1440 is added to the
                    ' end and to any current time before the begin. Example: begin 1320 (22:00)
                    ' and end 360 (06:00) make the end 1800. At 02:00 the current 120 becomes
                    ' 1560, which falls inside the window, so the load is skipped. At 12:00 the
                    ' current 720 becomes 2160, which is above 1800, so the load runs.
                    Dim tmpMin As Double = DoNotRefreshBetweenBegin
                    Dim tmpMax As Double = DoNotRefreshBetweenEnd
                    ' Take into account the possibility of the max time being on the next day ("vannacht")
                    If tmpMax < tmpMin Then
                        tmpMax += 1440
                        If tmpCurMin < tmpMin Then tmpCurMin += 1440
                    End If

                    If tmpMin <= tmpCurMin And tmpCurMin <= tmpMax Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here skips the bookkeeping below, so _NeedsRefresh stays set and
                        ' _LastRefresh keeps its old value; the next GetData checks the window
                        ' again.
                        Exit Sub
                    End If

                End If

                LogMessageToFile("OpenData " & _FolderName)

                ' Get the previous dataset to check if the new data differs
                Dim tmpDataTable As DataTable = _Data

                ' The previous table is held in tmpDataTable so DataTableModified can compare the
                ' old content with the new.
                Dim tmpTable As DataTable = OpenDataWork(StoreID, EntryID)

                ' Only a detected change replaces _Data. Otherwise the old instance stays, and the
                ' timer handler relies on that to tell by reference whether anything changed.
                If DataTableModified(tmpDataTable, tmpTable) = True Then
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " New data detected.")

                    ' Tell the provider that there is new data
                    _NewData = True

                    ' Set the new data
                    _Data = tmpTable

                    ' Cache the results (if datacaching is on)
                    If _UseDataCaching Then
                        Dim Cache As New Cache
                        ' Written only when the content changed, with the same identifying
                        ' arguments that GetData uses to read the cache.
                        Cache.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' Start the new data function immidiatly (if randomization is off)
                    If Not _Randomize Then
                        ' With randomization on, raising NewData is left to RandomizeRows, so
                        ' subscribers get the shuffled order.
                        RaiseEvent NewData(_Data)
                    End If

                Else
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " no updates found.")
                End If

                ' Reached for both changed and unchanged results, so an unchanged load still
                ' restarts the RefreshRate interval counted by Refresh.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime()

            Catch exc As Threading.ThreadAbortException

            Catch ex As Exception

                ' Throw an expection if this was the last attempt
                If i = ccRetries Then
                    ' Only the last attempt rethrows. _NeedsRefresh stays True, so a later GetData
                    ' retries the load.
                    Throw ex
                Else
                    ' Wait briefly before retry
                    System.Threading.Thread.Sleep(25)
                End If
            End Try

        Next


    End Sub

    Private Function OpenDataWork(ByVal StoreID As String, ByVal EntryID As String) As DataTable
        Try

            If Me.ConnectionString() <> "" Then

                ' Without both a store ID and an entry ID, no Outlook session is started and
                ' Nothing is returned.
                If _StoreID <> "" Then
                    If _EntryID <> "" Then
                        Dim mapiObject As Microsoft.Office.Interop.Outlook._NameSpace
                        ' A new Outlook Application object is created on every load.
                        Dim objapp As New Microsoft.Office.Interop.Outlook.Application()

                        mapiObject = objapp.GetNamespace("MAPI")
                        ' Logs on with the default profile, showing no dialog and starting no new
                        ' session, then resolves the folder from the entry and store IDs.
                        mapiObject.Logon(Nothing, Nothing, False, False)

                        Dim outlookFolder As Microsoft.Office.Interop.Outlook.Folder = mapiObject.GetFolderFromID(_EntryID, _StoreID)

                        ' Logoff comes before the reads, but the readers below still use the
                        ' folder object obtained before it.
                        mapiObject.Logoff()
                        Dim resultData As DataTable = Nothing


                        ' One reader runs for values 0 to 5; any other value leaves resultData as
                        ' Nothing, and the function then returns Nothing.
                        If ItemType = 0 Then resultData = GetMailItems(outlookFolder)
                        If ItemType = 1 Then resultData = GetAppointmentItems(outlookFolder)
                        If ItemType = 2 Then resultData = GetContactItems(outlookFolder)
                        If ItemType = 3 Then resultData = GetJournalItems(outlookFolder)
                        If ItemType = 4 Then resultData = GetNoteItems(outlookFolder)
                        If ItemType = 5 Then resultData = GetTaskItems(outlookFolder)


                        If resultData IsNot Nothing Then

                            ' Each step takes a table and returns one, so their order decides what
                            ' later steps see. Text replacements and filtering run before sorting,
                            ' row selection runs on the sorted result, and row numbers are added
                            ' after both row and column selection.
                            resultData = TextReplacements(resultData)

                            If _FilterData = True Then
                                resultData = FilterDataTable(_PresentationFilename, resultData, _FilterString, _Variables)
                            End If

                            ' Sort the final result set
                            If _SortData Then resultData = SortDataLocal(resultData, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)

                            ' Handle the special row selection
                            If _SpecialRowSelection = True Then resultData = FilterSpecialRowSelection(resultData, _RowSelectionStartPosition, _RowSelectionNumberOfRows)

                            ' Handle the special columns selection
                            If _SpecialColumnSelection = True Then resultData = FilterSpecialColumnSelection(resultData, _ColumnSelection)

                            ' Add row numbers if requested
                            If _AddRowNumbers Then resultData = AddRowNumber(resultData)

                            ' Handle the replace of html items
                            If _RemoveHTML = True Then resultData = RemoveHTMLTags(resultData)

                            ' Handle the removal of line feed characters
                            If _RemoveLineFeeds = True Then resultData = RemoveLineFeedTags(resultData)


                            ' Make sure the rows aren't seen as changed
                            resultData.AcceptChanges()

                            ' AcceptChanges was called on the table just before this return.
                            Return resultData

                        End If

                    End If
                End If

            End If


            Return Nothing

        Catch exc As Threading.ThreadAbortException

        Catch ex As Exception
            ' Any failure surfaces as a plain Exception with only the message, which OpenData
            ' rethrows on its last attempt.
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the mail items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetMailItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("SenderEmailAddress")
            resultColumns.Add("SenderName")
            resultColumns.Add("To")
            resultColumns.Add("Cc")
            resultColumns.Add("Subject")
            ' Columns added without a type default to String; the date columns are typed, so they
            ' hold DateTime values rather than text.
            resultColumns.Add("ReceivedTime", Type.GetType("System.DateTime"))
            resultColumns.Add("Body")

            Dim items As Outlook.Items = f.Items

            ' The cutoff is midnight today minus MailBack days. It is written into the Find filter
            ' as a short date in the current culture, and Find/FindNext then visit only the
            ' matching items.
            Dim dt As Date = Today.AddDays(-_MailBack)

            Dim item As Object = items.Find("[ReceivedTime] >= '" & dt.ToShortDateString.ToString + "'")

            While Not item Is Nothing
                ' The late-bound Class check, which relies on Option Strict being off, skips
                ' anything in the folder that is not a mail item.
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then

                    Dim mi As Microsoft.Office.Interop.Outlook.MailItem

                    Try
                        mi = item

                        Dim resultRow As DataRow = resultData.NewRow

                        resultRow("SenderEmailAddress") = mi.SenderEmailAddress
                        resultRow("SenderName") = mi.SenderName
                        resultRow("To") = mi.To
                        resultRow("CC") = mi.CC
                        resultRow("Subject") = mi.Subject
                        resultRow("ReceivedTime") = mi.ReceivedTime
                        resultRow("Body") = mi.Body

                        resultData.Rows.Add(resultRow)

                    Catch ex As Exception
                        ' A failing item is logged and skipped, and the rest of the folder is
                        ' still read.
                        LogMessageToFile(FolderName & ": Synchronize folder item " & mi.Subject & "failed: " & ex.Message)
                    End Try

                End If

                item = items.FindNext()
            End While

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the calendar items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetAppointmentItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("Subject")
            resultColumns.Add("Location")
            resultColumns.Add("Start", Type.GetType("System.DateTime"))
            resultColumns.Add("End", Type.GetType("System.DateTime"))
            resultColumns.Add("AllDayEvent", Type.GetType("System.Boolean"))
            resultColumns.Add("Duration", Type.GetType("System.Double"))
            resultColumns.Add("Organizer")
            ' Importance and Sensitivity are stored as Doubles holding the numeric values of
            ' Outlook's enumerations.
            resultColumns.Add("Importance", Type.GetType("System.Double"))
            resultColumns.Add("Sensitivity", Type.GetType("System.Double"))
            resultColumns.Add("Body")

            Dim items As Outlook.Items = f.Items

            Dim minDate As Date = Today.AddDays(-_CalendarBack)
            Dim maxDate As Date = Today.AddDays(_CalendarForward)

            ' Sorting by Start must come before IncludeRecurrences for Outlook to return recurring
            ' appointments as individual occurrences in date order. The early exit below also ends
            ' what could otherwise be an endless run of occurrences.
            items.Sort("Start")
            items.IncludeRecurrences = True

            For Each item As Object In items
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then

                    Dim ai As Microsoft.Office.Interop.Outlook.AppointmentItem

                    Try
                        ai = item
                        Dim subje As String = ai.Subject
                        Dim st As Date = ai.Start

                        ' Since the items are ordered by date and we're looking forward, an exit can be made after max date has been reached
                        If ai.Start > maxDate Then Exit For

                        ' Keeps every appointment that overlaps the window, so one that started
                        ' before minDate but ends inside it is included.
                        If InTimeFrame(ai.Start, ai.End, minDate, maxDate) Then

                            Dim resultRow As DataRow = resultData.NewRow

                            resultRow("Subject") = ai.Subject
                            resultRow("Location") = ai.Location
                            resultRow("Start") = ai.Start
                            resultRow("End") = ai.End
                            resultRow("AllDayEvent") = ai.AllDayEvent
                            resultRow("Duration") = ai.Duration
                            resultRow("Organizer") = ai.Organizer
                            resultRow("Importance") = ai.Importance
                            resultRow("Sensitivity") = ai.Sensitivity
                            resultRow("Body") = ai.Body

                            resultData.Rows.Add(resultRow)

                        End If

                    Catch ex As Exception
                        LogMessageToFile(FolderName & ": Synchronize folder item " & ai.Subject & "failed: " & ex.Message)
                    End Try

                End If

            Next

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    Private Function InTimeFrame(itemstart As DateTime, itemend As DateTime, mindate As Date, maxdate As Date) As Boolean

        ' An item is out only if it ends before mindate or starts after maxdate. With a window
        ' from today minus 2 days to today plus 7 days, a meeting that ended yesterday stays in
        ' and one that ended three days ago is left out.
        Return Not (itemend < mindate.ToString("d") Or itemstart > maxdate.ToString("d"))

    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the contact items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetContactItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("FirstName")
            resultColumns.Add("LastName")
            resultColumns.Add("CompanyName")
            resultColumns.Add("Email")
            resultColumns.Add("HomePhone")
            resultColumns.Add("WorkPhone")
            resultColumns.Add("MobilePhone")

            ' Contacts have no date window, so every contact in the folder becomes a row. Email
            ' takes only the first e-mail address.
            For Each item As Object In f.Items
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olContact Then

                    Dim ci As Microsoft.Office.Interop.Outlook.ContactItem

                    Try
                        ci = item

                        Dim resultRow As DataRow = resultData.NewRow

                        resultRow("FirstName") = ci.FirstName
                        resultRow("LastName") = ci.LastName
                        resultRow("CompanyName") = ci.CompanyName
                        resultRow("Email") = ci.Email1Address
                        resultRow("HomePhone") = ci.HomeTelephoneNumber
                        resultRow("WorkPhone") = ci.BusinessTelephoneNumber
                        resultRow("MobilePhone") = ci.MobileTelephoneNumber

                        resultData.Rows.Add(resultRow)

                    Catch ex As Exception
                        LogMessageToFile(FolderName & ": Synchronize folder item " & ci.Subject & "failed: " & ex.Message)
                    End Try

                End If
            Next

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the journal items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetJournalItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("Subject")
            resultColumns.Add("Type")
            resultColumns.Add("Start", Type.GetType("System.DateTime"))
            resultColumns.Add("Duration")
            resultColumns.Add("Companies")

            Dim items As Outlook.Items = f.Items

            Dim dt As Date = Today.AddDays(-_JournalBack)

            ' Same cutoff pattern as mail, applied to the journal Start field with JournalBack
            ' days.
            Dim item As Object = items.Find("[Start] >= '" & dt.ToShortDateString.ToString + "'")

            While Not item Is Nothing
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olJournal Then

                    Dim ji As Microsoft.Office.Interop.Outlook.JournalItem

                    Try
                        ji = item

                        Dim resultRow As DataRow = resultData.NewRow

                        resultRow("Subject") = ji.Subject
                        resultRow("Type") = ji.Type
                        resultRow("Start") = ji.Start
                        resultRow("Duration") = ji.Duration
                        resultRow("Companies") = ji.Companies

                        resultData.Rows.Add(resultRow)

                    Catch ex As Exception
                        LogMessageToFile(FolderName & ": Synchronize folder item " & ji.Subject & "failed: " & ex.Message)
                    End Try

                End If

                item = items.FindNext()
            End While

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the note items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetNoteItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("Subject")
            resultColumns.Add("Categories")
            resultColumns.Add("CreationTime", Type.GetType("System.DateTime"))
            resultColumns.Add("LastModificationTime", Type.GetType("System.DateTime"))
            resultColumns.Add("Body")

            ' Notes are read without any date limit.
            For Each item As Object In f.Items
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olNote Then

                    Dim ni As Microsoft.Office.Interop.Outlook.NoteItem

                    Try
                        ni = item

                        Dim resultRow As DataRow = resultData.NewRow

                        resultRow("Subject") = ni.Subject
                        resultRow("Categories") = ni.Categories
                        resultRow("CreationTime") = ni.CreationTime
                        resultRow("LastModificationTime") = ni.LastModificationTime
                        resultRow("Body") = ni.Body

                        resultData.Rows.Add(resultRow)

                    Catch ex As Exception
                        LogMessageToFile(FolderName & ": Synchronize folder item " & ni.Subject & "failed: " & ex.Message)
                    End Try

                End If
            Next

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''''''''''''''''''''''''''''''''''''
    ' reads the task items
    ''''''''''''''''''''''''''''''''''''
    Private Function GetTaskItems(ByVal f As Outlook.MAPIFolder) As DataTable
        Try
            Dim resultData As New DataTable

            Dim resultColumns As DataColumnCollection = resultData.Columns

            resultColumns.Add("Subject")
            resultColumns.Add("StartDate", Type.GetType("System.DateTime"))
            resultColumns.Add("DueDate", Type.GetType("System.DateTime"))
            ' Status keeps the numeric value of the task status as a Double.
            resultColumns.Add("Status", Type.GetType("System.Double"))
            resultColumns.Add("Body")

            Dim items As Outlook.Items = f.Items

            Dim dt As Date = Today.AddDays(-_TaskBack)

            ' Keeps a task if its start date or its due date is on or after today minus TaskBack
            ' days, or if either date is empty. With TaskBack 30, a task due last week that
            ' started two months ago is kept.
            Dim item As Object = items.Find("([StartDate] >= '" & dt.ToShortDateString.ToString + "' or [StartDate] = '') OR ([DueDate] >= '" & dt.ToShortDateString.ToString + "' or [DueDate] = '')")

            While Not item Is Nothing
                If item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olTask Then

                    Dim ti As Microsoft.Office.Interop.Outlook.TaskItem

                    Try
                        ti = item

                        Dim resultRow As DataRow = resultData.NewRow

                        resultRow("Subject") = ti.Subject
                        resultRow("StartDate") = ti.StartDate
                        resultRow("DueDate") = ti.DueDate
                        resultRow("Status") = ti.Status
                        resultRow("Body") = ti.Body

                        resultData.Rows.Add(resultRow)

                    Catch ex As Exception
                        LogMessageToFile(FolderName & ": Synchronize folder item " & ti.Subject & "failed: " & ex.Message)
                    End Try

                End If

                item = items.FindNext()
            End While

            Return resultData

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ' Handles the AutoRefresh
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed

        Try
            ' Holds the same lock as GetData. Comparing references afterwards tells whether
            ' OpenData swapped in a new table, and only then are rows shuffled, which also raises
            ' NewData.
            SyncLock _DataLock
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            ' Start the tmrRefresh again if AutoRefresh is still on
            If _tmrRefresh IsNot Nothing AndAlso _AutoRefresh Then
                ' Runs on success and failure alike, so one failed refresh does not stop later
                ' ones. Dispose clears _AutoRefresh, so no restart follows it.
                _tmrRefresh.Start()
            End If
        End Try

    End Sub

    ' Resets the new data flag
    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Cleared first so that a timer handler already running does not restart the timer in its
        ' Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        ' Consumers check HasNewData and then call this; OpenData sets the flag again at the next
        ' detected change.
        _NewData = False
    End Sub

    ' Checks if there is new data
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function


End Class
End Namespace
