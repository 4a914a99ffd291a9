' Loads a worksheet or cell range from an Excel file through the ACE OLE DB provider, trims and
' reworks the rows, and hands the resulting DataTable to consumers. Settings are read from and
' written to one line-feed-separated tag string, and most property setters mark the data as
' needing a reload. Consumers pull data through GetData or Refresh, while an optional timer
' reloads on its own thread; both paths reach OpenData under the same lock. OpenData skips reloads
' inside a configured quiet window and replaces the held table only when the new one differs. It
' then writes a replaced table through Cache when caching is on, and announces it through the
' NewData event.
Imports System.Data.OleDb
Imports System.Threading
Imports System.Timers.Timer


Namespace DataProvider
Public Class Excel
    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised by OpenData when a changed table replaces the old one and randomizing is off; with
    ''' randomizing on, RandomizeRows raises it after shuffling instead.
    ''' </summary>
    Public Event NewData(ByVal Data As System.Data.DataTable)

    ''' <summary>
    ''' Taken from element 0 of the tag string and passed to every Cache read and write; the
    ''' TagString getter does not write it back.
    ''' </summary>
    Private _QueryID As String
    Private _GUID As String

    ''' <summary>
    ''' Number of attempts OpenData makes; with a value of 1 the first failure is rethrown at once
    ''' and the retry branch is never taken.
    ''' </summary>
    Private Const ccRetries As Integer = 1


    ''' <summary>
    ''' Set by most property setters and by a forced or overdue Refresh; GetData reloads while it is
    ''' true, and OpenData clears it only after a load that finished.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Time of the last finished load, in UTC; its initial value lies far in the past, so with
    ''' continuous refresh on the first non-forced Refresh counts as overdue.
    ''' </summary>
    Private _LastRefresh As DateTime = #1/1/2000#
    ''' <summary>
    ''' Set when OpenData installs a changed table and kept until ResetNewData, so callers poll it
    ''' through HasNewData.
    ''' </summary>
    Private _NewData As Boolean = False
    ''' <summary>
    ''' Set when an OpenData attempt fails on its last try, and cleared by the next load that
    ''' finishes.
    ''' </summary>
    Private _ErrorState As Boolean = False


    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String

    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between reloads; Refresh uses it for the overdue check, and the timer uses it times
    ''' 1000 as its interval in milliseconds.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    Private _QueryName As String = ""
    Private _Data As DataTable
    Private _Filename As String
    Private _Sheet As String
    Private _FirstRowFieldNames As Boolean = False
    Private _Range As String
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Start of the quiet window in minutes after local midnight, e.g. 8:30 is 510; the end value
    ''' below uses the same scale.
    ''' </summary>
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double

    Private _RemoveHTML As Boolean = False
    Private _RemoveLineFeeds As Boolean = False
    Private _SortData As Boolean = False
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String

    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double

    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean

    Private _FilterData As Boolean
    Private _FilterString As String
    Private _QueryTimeout As Integer = 30
    Private _UseDataCaching As Boolean
    ''' <summary>
    ''' Handed to FilterDataTable together with the filter string when filtering is on.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' WithEvents lets the Handles clause on _tmrRefresh_Elapsed attach to each new timer assigned
    ''' to this field.
    ''' </summary>
    Private WithEvents _tmrRefresh As Timers.Timer
    ''' <summary>
    ''' Guards _Data and the refresh flags across GetData, Refresh and the timer thread; SyncLock is
    ''' re-entrant on one thread, so Refresh calling GetData while holding it does not block.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    ''' <summary>
    ''' Keeps the presentation's full path for resolving the data file and for cache calls, and
    ''' applies the tag only when one is given, so a new object otherwise starts from the field
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)

        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        If Tag <> "" Then
            Me.TagString = Tag
        End If
    End Sub

    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    ''' <summary>
    ''' Serialises the settings one value per line in a fixed order, which the setter reads back by
    ''' position.
    ''' </summary>
    Public Property TagString() As String
        ' Note:  tags cannot contain a carrage return
        Get
            ' Booleans go out through CInt as -1 for True and 0 for False, which CBool turns back
            ' into True and False; GUID is read through its property, so building the tag creates
            ' a GUID when none exists.
            Return CStr(CInt(_ContinuousRefresh)) & vbLf & _
                _RefreshRate.ToString & vbLf & _
                _QueryName & vbLf & _
                _Filename & vbLf & _
                _Sheet & vbLf & _
                CInt(_FirstRowFieldNames) & vbLf & _
                _Range & vbLf & _
                CInt(_AddRowNumbers) & vbLf & _
                CInt(_DoNotRefreshBetween) & vbLf & _
                _DoNotRefreshBetweenBegin & vbLf & _
                _DoNotRefreshBetweenEnd & vbLf & _
                CInt(_RemoveHTML) & vbLf & _
                CInt(_SortData) & vbLf & _
                _SortColumn1 & vbLf & _
                _SortColumn2 & vbLf & _
                _SortColumn3 & vbLf & _
                _SortAD1 & vbLf & _
                _SortAD2 & vbLf & _
                _SortAD3 & vbLf & _
                CInt(_SpecialRowSelection) & vbLf & _
                _RowSelectionStartPosition & vbLf & _
                _RowSelectionNumberOfRows & vbLf & _
                CInt(_RemoveLineFeeds) & vbLf & _
                CInt(_FilterData) & vbLf & _
                EncodeSQLOneLine(_FilterString) & vbLf & _
                _QueryTimeout & vbLf & _
                _ServerSideFirstRows & vbLf & _
                GUID & vbLf & _
                CInt(_SpecialColumnSelection) & vbLf & _
                _ColumnSelection & vbLf & _
                CInt(_ColumnsRightToLeft) & vbLf & _
                CInt(_Randomize)
        End Get
        Set(ByVal str As String)
            ' Element 0 becomes the query ID and elements 1 to 4 are skipped, so the first setting
            ' read is element 5.
            Dim arString As String() = Split(str, vbLf)

            'Query ID, never modify
            _QueryID = arString(0)

            ' Each field below is read only when the array reaches its index, so a short tag
            ' leaves later fields at their current values; with an upper bound of 9, reading stops
            ' after _Sheet at index 9.
            Dim idx As Integer = 4

            idx += 1
            ' Fields are written directly rather than through the properties, so loading a tag
            ' does not set _NeedsRefresh.
            If arString.GetUpperBound(0) >= idx Then _ContinuousRefresh = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _RefreshRate = CDbl(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _QueryName = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _Filename = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _Sheet = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _FirstRowFieldNames = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _Range = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _AddRowNumbers = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _DoNotRefreshBetween = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _DoNotRefreshBetweenBegin = CDbl(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _DoNotRefreshBetweenEnd = CDbl(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _RemoveHTML = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortData = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortColumn1 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortColumn2 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortColumn3 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortAD1 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortAD2 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SortAD3 = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SpecialRowSelection = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _RowSelectionStartPosition = CDbl(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _RowSelectionNumberOfRows = CDbl(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _RemoveLineFeeds = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _FilterData = CBool(arString(idx))
            idx += 1
            ' Undoes the EncodeSQLOneLine step the getter applies to the filter string.
            If arString.GetUpperBound(0) >= idx Then _FilterString = DecodeSQLOneLine(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _QueryTimeout = CInt(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _ServerSideFirstRows = CDbl(arString(idx))
            idx += 1
            ' Stores the tag's GUID so later reads of GUID return it instead of generating a new
            ' one.
            If arString.GetUpperBound(0) >= idx Then Me._GUID = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _SpecialColumnSelection = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _ColumnSelection = arString(idx)
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _ColumnsRightToLeft = CBool(arString(idx))
            idx += 1
            If arString.GetUpperBound(0) >= idx Then _Randomize = CBool(arString(idx))
        End Set
    End Property

    ''' <summary>
    ''' Created on first read and kept, so every later cache call and serialised tag use the same
    ''' value.
    ''' </summary>
    Public Property GUID() As String
        Get
            If Me._GUID Is Nothing Then
                Me._GUID = System.Guid.NewGuid.ToString
            End If
            Return Me._GUID
        End Get
        Set(ByVal value As String)
            Me._GUID = value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            Return _QueryName
        End Get

        Set(ByVal Value As String)
            _QueryName = Value
        End Set
    End Property

    Public Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get

        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property

    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get

        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            ' Like most setters below, marks the data stale so the next GetData or Refresh reloads
            ' it.
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get

        Set(ByVal Value As Double)
            _RefreshRate = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get

        Set(ByVal Value As Boolean)
            _AutoRefresh = Value

            ' Turning it on replaces any existing timer with a new one whose interval is
            ' RefreshRate in milliseconds, e.g. 60 gives 60000; a later RefreshRate change reaches
            ' the timer only when AutoRefresh is set to true again.
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                ' Turning it off only stops the timer; Dispose is what releases it.
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set

    End Property

    Public Property Filename() As String
        Get
            Return _Filename
        End Get

        Set(ByVal Value As String)
            _Filename = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Sheet() As String
        Get
            Return _Sheet
        End Get

        Set(ByVal Value As String)
            _Sheet = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FirstRowFieldNames() As Boolean
        Get
            Return _FirstRowFieldNames
        End Get

        Set(ByVal Value As Boolean)
            _FirstRowFieldNames = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Range() As String
        Get
            Return _Range
        End Get

        Set(ByVal Value As String)
            _Range = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get

        Set(ByVal Value As Double)
            _ServerSideFirstRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get

        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get

        Set(ByVal Value As Boolean)
            _DoNotRefreshBetween = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get

        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get

        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get

        Set(ByVal Value As Boolean)
            _RemoveHTML = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get

        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get

        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get

        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get

        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get

        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get

        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get

        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get

        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get

        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get

        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get

        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get

        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get

        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get

        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get

        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get

        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' A stored zero is treated as unset and replaced by the 30-second default on read.
            If _QueryTimeout = 0 Then
                _QueryTimeout = 30
            End If

            Return _QueryTimeout
        End Get

        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property

    Private _Randomize As Boolean
    Public Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Built from Filename as stored, without ReplaceSystemFolders and without HDR or IMEX
    ''' settings; DataObjects connects with it, and OpenData only writes it into log lines.
    ''' </summary>
    Public Function ConnectionString() As String

        Return "Provider=Microsoft.ACE.OLEDB.12.0;" & _
        "Data Source=" & Filename & ";Extended Properties=""Excel 8.0"";"

    End Function

    Public Function Level1Completed() As Boolean
        'Enough settings are configured to save the query ID to the tags collection.

        If _Filename IsNot Nothing AndAlso _Filename.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lists the table names the provider reports for the file, reading the OLE DB schema
    ''' restricted to objects of type TABLE.
    ''' </summary>
    Public Function DataObjects() As List(Of String)

        Dim objConn As OleDbConnection = Nothing
        Try
            Dim collection As New List(Of String)
            Dim dt As DataTable = New DataTable

            objConn = New OleDbConnection(ConnectionString)
            objConn.Open()

            ' The restriction array filters on the fourth schema column, the table type, and
            ' leaves catalog, schema and name open.
            dt = objConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            For Each row In dt.Rows
                ' Every dollar sign is removed, so Sheet1$ becomes Sheet1, and a quoted name such
                ' as 'My Sheet$' becomes 'My Sheet' before the quotes are stripped below.
                Dim table As String = row("Table_Name").ToString.Replace("$", "")

                'If the table contains a space in its name, 
                'Filter out leading and trailing single quotes (Excel)
                If table.StartsWith("'") And table.EndsWith("'") Then
                    table = table.Substring(1, table.Length - 2)
                End If

                ' Different raw names can end up as the same text after the dollar and quote
                ' removal, so duplicates are dropped and first-seen order is kept.
                If Not collection.Contains(table) Then
                    collection.Add(table)
                End If
            Next

            objConn.Close()

            Return collection
        Catch ex As Exception
            ' Rethrown as a new exception that carries only the message; the Finally still closes
            ' the connection, and closing an already closed OleDbConnection does nothing.
            Throw New Exception(ex.Message)
        Finally
            If objConn IsNot Nothing Then objConn.Close()
        End Try

    End Function

    Public Function Columns() As List(Of String)
        'Returns the columns in this dataset

        Try
            ' Loads the data on demand when nothing is held yet, then returns the column names
            ' sorted alphabetically rather than in sheet order.
            Dim sReturn As New List(Of String)

            If _Data Is Nothing Then
                OpenData()
            End If

            For Each dc As DataColumn In _Data.Columns
                sReturn.Add(dc.ColumnName)
            Next

            sReturn.Sort()


            Return sReturn
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the held table, loading it first when nothing is held or a reload is pending; the
    ''' cache is consulted only for the first load and only with caching and continuous refresh both
    ''' on.
    ''' </summary>
    Public Function GetData() As DataTable
        'Consumer asks us for the data now.
        SyncLock _SyncRoot

        'Check the cache
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim c As New Cache
            Dim dt As DataTable = c.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If dt IsNot Nothing Then
                _Data = dt
                ' A cache hit counts as fresh, so the check below skips the file read.
                _NeedsRefresh = False
            End If
        End If

        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            ' This runs after every reload through GetData, even when OpenData found no change, so
            ' the rows are reshuffled and NewData is raised each time. The timer path
            ' shuffles and raises it only when OpenData replaced the table.
            If _Randomize Then
                RandomizeRows()
            End If
        End If

        Return _Data
        End SyncLock
    End Function

    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.

        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                'Are we overdue a refresh yet?
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        ' GetData takes the lock again on the same thread and reloads only if the flag is now set.
        GetData()
        End SyncLock
    End Sub

    Public Sub RandomizeRows()
        Try
            ' Acts only with randomizing on and a table held; a failure is logged to file and
            ' swallowed, and the unshuffled table stays in place.
            If _Randomize Then
                If _Data IsNot Nothing Then
                    _Data = RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reloads the configured range into _Data under the quiet-window, retry and change-detection
    ''' rules, and updates the refresh bookkeeping only after an attempt that finished.
    ''' </summary>
    Public Sub OpenData()
        LogMessageToFile("OpenData " & ConnectionString)
        ' Resolves the stored file name against the presentation's path; the resolved path is used
        ' for the load.
        Dim File As String = ReplaceSystemFolders(_Filename, _PresentationFilename)

        Dim retries As Integer = 1
        While retries <= ccRetries 'during development, just try once

            Try
                ' The quiet window applies only once a table is held, so the first load always
                ' goes ahead.
                If _DoNotRefreshBetween And _Data IsNot Nothing Then
                    ' Minutes after local midnight from the local clock, e.g. 14:05 gives 845.
                    Dim timeNowMinutes As Double = ((Now.Hour * 60) + Now.Minute)
                    Dim timeBeginMinutes As Double = DoNotRefreshBetweenBegin
                    Dim timeEndMinutes As Double = DoNotRefreshBetweenEnd

                    ' A window that crosses midnight has End below Begin. Adding a day makes the
                    ' evening side compare correctly: Begin 1320 and End 360 become 1320 to 1800,
                    ' so 23:00 (1380) is inside, and a time before Begin moves a day on too, so 02:00
                    ' (1560) is inside. Both ends are inclusive.
                    If timeEndMinutes < timeBeginMinutes Then
                        timeEndMinutes += 1440
                        If timeNowMinutes < timeBeginMinutes Then timeNowMinutes += 1440
                    End If

                    ' Without wrap, Begin 720 and End 780 skip a call at 12:30 (750) but not one
                    ' at 13:01 (781).
                    If timeNowMinutes >= timeBeginMinutes And timeNowMinutes <= timeEndMinutes Then

                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaves the Try without touching _NeedsRefresh, _ErrorState or
                        ' _LastRefresh, so the reload stays pending and runs on the first GetData
                        ' after the window ends.
                        Exit Try
                    End If
                End If

                LogMessageToFile("OpenData " & File & " " & _Sheet & " " & _Range & " " & _FirstRowFieldNames.ToString)
                Dim oldData As DataTable = _Data
                Dim newData As DataTable = OpenDataWork(File, _Sheet, _Range, _FirstRowFieldNames)

                ' new data available?
                If DataTableModified(oldData, newData) Then
                    LogMessageToFile("OpenData " & ConnectionString & " new data detected.")

                    _NewData = True

                    _Data = newData
                    ' The cache is written only for a changed table.
                    If _UseDataCaching Then
                        Dim c As New Cache
                        c.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If
                    ' With randomizing on, the event is left to RandomizeRows, so consumers
                    ' receive the shuffled table.
                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If

                Else
                    LogMessageToFile("OpenData " & ConnectionString & " no updates found.")
                End If

                ' do last setting in case the data load went bad, so that it will try to reload next time.
                _ErrorState = False
                _NeedsRefresh = False
                ' Stored in UTC to match the comparison in Refresh.
                _LastRefresh = Now.ToUniversalTime

            Catch ex1 As Threading.ThreadAbortException
                'Do nothing when the thread is ending (normal operations)
            Catch ex2 As Exception
                LogMessageToFile("OpenData exception: " & ConnectionString & " " & ex2.Message)
                ' retries starts at 1 and ccRetries is 1, so the first failure is the last: the
                ' error state is set and the exception is rethrown to the caller.
                If retries = ccRetries Then
                    ' last time
                    _ErrorState = True
                    Throw ex2
                Else
                    ' try again
                    Threading.Thread.Sleep(25)
                    retries += 1
                    Continue While
                End If
            End Try
            ' Reached after an attempt that finished, was skipped or was aborted; only the retry
            ' branch goes round again, and after an abort the reload stays pending.
            Exit While
        End While

    End Sub

    ''' <summary>
    ''' Reads the sheet or range into a DataSet, trims trailing blank rows, then runs the enabled
    ''' reworking steps in a fixed order and returns the first table; an empty file or sheet name
    ''' returns Nothing.
    ''' </summary>
    Private Function OpenDataWork(ByVal file As String, ByVal Sheet As String, ByVal Range As String, ByVal FirstRowsFieldNames As Boolean) As System.Data.DataTable

        Dim objConn As OleDbConnection = Nothing
        Try

            Dim connString As String
            Dim objDA As OleDbDataAdapter
            Dim ds As New DataSet

            'Open the excel file in a dataset

            If file = "" Then GoTo NoFile
            If Sheet = "" Then GoTo NoFile

            ' HDR=No makes the provider keep row one as data and name the columns F1, F2 and so
            ' on; IMEX=1 and MAXSCANROWS=100 govern how it guesses column types from the first
            ' rows.
            If FirstRowFieldNames Then
                connString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                connString = connString & "Data Source=" & file
                connString = connString & ";Extended Properties=""Excel 8.0;IMEX=1;MAXSCANROWS=100;"";"
            Else
                connString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                connString = connString & "Data Source=" & file
                connString = connString & ";Extended Properties=""Excel 8.0;HDR=No;IMEX=1;MAXSCANROWS=100;"";"
            End If

            objConn = New OleDbConnection(connString)
            objConn.Open()

            Dim OleDbCom As New OleDbCommand
            OleDbCom.CommandType = CommandType.Text
            OleDbCom.Connection = objConn


            ' A doubled single quote in the stored sheet name is collapsed to one before it goes
            ' into the bracketed table name, e.g. Q''1 becomes Q'1.
            If Sheet.ToString.Contains("''") Then
                Sheet = Sheet.Replace("''", "'")
            End If
            ' With no range the query reads [Sheet1$]; with A1:D20 it reads [Sheet1$A1:D20]; an
            ' empty but non-Nothing range takes the second branch and also gives [Sheet1$].
            If Range Is Nothing Then
                OleDbCom.CommandText = "Select * from [" & Sheet & "$]"
            Else
                OleDbCom.CommandText = "Select * from [" & Sheet & "$" & Range & "]"
            End If

            objDA = New OleDbDataAdapter(OleDbCom)

            objDA.Fill(ds)

            If ds.Tables(0).Rows.Count > 0 Then
                Dim bFoundData As Boolean = False

                ' Walks up from the last row and deletes each row whose cells all give empty text
                ' when joined to an empty string, stopping at the first row with any value; with
                ' ten rows of which the last two are blank, indexes 9 and 8 are deleted.
                For rowIdx As Integer = ds.Tables(0).Rows.Count - 1 To 0 Step -1
                    For columnIdx As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        If ds.Tables(0).Rows(rowIdx).Item(columnIdx) & "" <> "" Then
                            bFoundData = True
                        End If
                        If bFoundData Then Exit For
                    Next
                    If bFoundData Then Exit For

                    ds.Tables(0).Rows(rowIdx).Delete()
                Next

                If ds.Tables(0).GetChanges IsNot Nothing AndAlso ds.Tables(0).GetChanges.Rows.Count > 0 Then
                    ' Commits the deletions so the rows leave the table and later steps and row
                    ' counts no longer see them.
                    ds.Tables(0).AcceptChanges()
                End If
            End If

            objConn.Close()

            ' Each step takes and returns the DataSet, so this order decides what later steps see:
            ' filtering runs before sorting, row selection receives the sorted rows, and row
            ' numbers are added after both selections.
            ds = TextReplacements(ds)

            If _FilterData Then
                ds = FilterDataTable(_PresentationFilename, ds, _FilterString, _Variables)
            End If

            If _SortData Then
                ds = SortDataLocal(ds, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
            End If

            If _SpecialRowSelection Then
                ds = FilterSpecialRowSelection(ds, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
            End If

            If _SpecialColumnSelection Then
                ds = FilterSpecialColumnSelection(ds, _ColumnSelection)
            End If

            If _AddRowNumbers Then
                ds = AddRowNumber(ds)
            End If

            If _RemoveHTML Then
                ds = RemoveHTMLTags(ds)
            End If

            If _RemoveLineFeeds Then
                ds = RemoveLineFeedTags(ds)
            End If

            ' Commits whatever the steps changed, so no row in the returned table is still marked
            ' as added, modified or deleted.
            ds.AcceptChanges()
            Return ds.Tables(0)


' Reached only by the GoTo jumps above when the file or sheet name is empty.
NoFile:
            Return Nothing

        Catch Thr As Threading.ThreadAbortException
            'Do nothing when the thread is ending (normal operations)
        Catch ex As Exception
            ' Wraps only the message; the Finally closes the connection on every path, including
            ' the normal one where it is already closed.
            Throw New Exception(ex.Message)
        Finally
            If objConn IsNot Nothing Then objConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread; the lock makes this OpenData wait for a GetData or
    ''' Refresh call on another thread.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try

            SyncLock _SyncRoot
                Dim previousData As DataTable = _Data
                OpenData()
                ' OpenData replaces _Data only when the data changed, so the reference test limits
                ' the shuffle, and the event it raises, to real updates.
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Start is called again after each tick as long as AutoRefresh is still on, even when
            ' the reload threw.
            If _tmrRefresh IsNot Nothing Then
                If _AutoRefresh Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Clearing the flag first means an Elapsed handler that is still running does not call
        ' Start in its Finally.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        ' Clears the flag OpenData sets when it installs changed data; HasNewData keeps returning
        ' True until this is called.
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

End Class
End Namespace
