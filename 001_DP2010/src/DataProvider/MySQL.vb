' Wraps one MySQL query used by a PowerPoint presentation. It holds the connection and
' post-processing settings, saves them as a line-separated tag string, and loads, transforms and
' caches the result as a DataTable. Callers read data through GetData or Refresh, which reuse the
' loaded table unless a setting change, a forced refresh or an elapsed refresh interval sets
' _NeedsRefresh. OpenData then queries the server through OpenDataWork and raises NewData only
' when the new table differs from the old one. An optional timer runs the same reload on a
' thread-pool thread, and _Lock serialises it with GetData and Refresh.
Imports System.Timers

Namespace DataProvider
Public Class MySQL
    ''' <summary>
    ''' Taken from the first line of a tag given to TagString; passed to the cache together with
    ''' GUID and the presentation filename to identify this query's cached data.
    ''' </summary>
    Private _QueryID As String
    Private _GUID As String
    ''' <summary>
    ''' Number of load attempts OpenData makes; at 1, a failure is rethrown on the first attempt
    ''' without any pause.
    ''' </summary>
    Private Const ccRetries As Integer = 1
    Public Delegate Sub LogEventEventHandler(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    Public Event LogEvent As LogEventEventHandler
    Public Delegate Sub LogDebugEventHandler(ByVal Message As String)
    Public Event LogDebug As LogDebugEventHandler
    Public Delegate Sub NewDataEventHandler(ByVal Data As DataTable)
    Public Event NewData As NewDataEventHandler
    ''' <summary>
    ''' Set by every connection or processing setter and by Refresh; GetData reloads while it is
    ''' True, and OpenData clears it after a completed load.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Time of the last completed load in UTC; the early default makes the first non-forced Refresh
    ''' find the interval already passed.
    ''' </summary>
    Private _LastRefresh As DateTime = #1/1/2000#
    ''' <summary>
    ''' Latched True when a load produced changed data, and stays True until ResetNewData is called.
    ''' </summary>
    Private _NewData As Boolean = False

    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between reloads, read both by Refresh and as the timer interval.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    Private _Data As DataTable

    Private _QueryName As String = ""
    Private _Server As String = ""
    Private _Username As String = ""
    Private _Password As String = ""
    Private _Database As String = ""
    ''' <summary>
    ''' ConnectionString omits the Port entry only when this is 0 or negative.
    ''' </summary>
    Private _PortNumber As Integer = 3306
    Private _TableDirect As Boolean = True

    Private _SQL As String = ""
    Private _ServerSideFirstRows As Double

    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean = False
    Private _RemoveLineFeeds As Boolean = False
    Private _SortData As Boolean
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
    Private _Randomize As Boolean
    ''' <summary>
    ''' Presentation-level name/value pairs that are substituted into the SQL and passed to the
    ''' filter step.
    ''' </summary>
    Private _Variables As Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Declared WithEvents, so each new Timer assigned here is wired to _tmrRefresh_Elapsed
    ''' automatically.
    ''' </summary>
    Private WithEvents _tmrRefresh As Timers.Timer
    ''' <summary>
    ''' Serialises loads between callers and the timer thread; Monitor locks are re-entrant, so
    ''' Refresh can call GetData while it already holds this lock.
    ''' </summary>
    Private ReadOnly _Lock As New Object

    ''' <summary>
    ''' Only the presentation's full path is kept, not the presentation object. An empty tag leaves
    ''' every setting at its default, and GUID is then created on first read; otherwise the tag
    ''' restores the saved settings.
    ''' </summary>
    Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, UseDataCaching As Boolean, PresentationProperties As Collections.Specialized.NameValueCollection, Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        If Tag = "" Then
            'Create new tag with guid, otherwise the guid will be set later
        Else
            Me.TagString = Tag
        End If
    End Sub

    Property Variables As Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the settings with line feeds in a fixed order that the setter reads back. Booleans go
    ''' through CInt, so True is written as -1 and False as 0, and VB turns "-1" back into True on
    ''' assignment. SQL and filter text pass through EncodeSQLOneLine so their own text is kept
    ''' within a single line of the record.
    ''' </summary>
    Property TagString() As String
        Get
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _Server & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & _Database & vbLf & _PortNumber & vbLf & CInt(_TableDirect) & vbLf & EncodeSQLOneLine(_SQL) & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CInt(_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Value As String)
            Dim Values() As String
            ' The setter expects the first line to be the query ID and the settings to begin at
            ' index 5, after four more leading lines that are skipped. The getter emits only the
            ' settings, starting with RefreshContinuously.
            Values = Split(Value, vbLf)
            _QueryID = Values(0)

            ' Each field is read only if the array reaches its index, so a shorter tag leaves the
            ' remaining settings unchanged; for example, a tag whose upper bound is 19 restores
            ' the fields up to _RemoveHTML and leaves the sort settings and everything after them
            ' untouched.
            Dim i As Integer = 4
            i += 1
            ' Assignments go to the fields directly and bypass the property setters, so restoring
            ' a tag does not set _NeedsRefresh.
            If Values.GetUpperBound(0) >= i Then _ContinuousRefresh = Values(i) 'Refresh permanently
            i += 1
            ' Strings are converted implicitly to Double, Integer and Boolean; a value that does
            ' not parse throws and stops the rest of the restore.
            If Values.GetUpperBound(0) >= i Then _RefreshRate = Values(i) 'Refresh rate in seconds
            i += 1
            If Values.GetUpperBound(0) >= i Then _QueryName = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _Server = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _Username = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _Password = EncryptString(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _Database = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _PortNumber = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _TableDirect = Values(i)
            i += 1
            ' Pairs with EncodeSQLOneLine in the getter; the filter string below is handled the
            ' same way.
            If Values.GetUpperBound(0) >= i Then _SQL = DecodeSQLOneLine(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _AddRowNumbers = Values(i) 'Toevoegen rij nummers
            i += 1
            If Values.GetUpperBound(0) >= i Then _DoNotRefreshBetween = Values(i) 'Do Not Refresh between
            i += 1
            If Values.GetUpperBound(0) >= i Then _DoNotRefreshBetweenBegin = Values(i) 'Not refresh start
            i += 1
            If Values.GetUpperBound(0) >= i Then _DoNotRefreshBetweenEnd = Values(i) 'Not refresh finish
            i += 1
            If Values.GetUpperBound(0) >= i Then _RemoveHTML = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortData = CBool(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortColumn1 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortColumn2 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortColumn3 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortAD1 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortAD2 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SortAD3 = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SpecialRowSelection = CBool(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _RowSelectionStartPosition = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _RowSelectionNumberOfRows = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _RemoveLineFeeds = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _FilterData = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _FilterString = DecodeSQLOneLine(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _QueryTimeout = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _ServerSideFirstRows = Values(i)
            i += 1
            ' Restoring the GUID keeps the cache key the same after the tag is read back; without
            ' it a new GUID would be generated on first read.
            If Values.GetUpperBound(0) >= i Then _GUID = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _SpecialColumnSelection = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _ColumnSelection = Values(i)
            i += 1
            If Values.GetUpperBound(0) >= i Then _ColumnsRightToLeft = CBool(Values(i))
            i += 1
            If Values.GetUpperBound(0) >= i Then _Randomize = CBool(Values(i))
        End Set
    End Property
    ''' <summary>
    ''' Generated lazily on first read and then kept, so a connection without a restored tag still
    ''' gets one stable identifier, which TagString saves and the cache uses as a key.
    ''' </summary>
    Property GUID() As String
        Get
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If
            Return _GUID
        End Get
        Set(ByVal Value As String)
            _GUID = Value
        End Set
    End Property

    Property QueryName() As String
        Get
            Return _QueryName
        End Get
        Set(ByVal Value As String)
            _QueryName = Value
        End Set
    End Property
    Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the setters that follow, it marks _NeedsRefresh, so the next GetData or Refresh reloads
    ''' from the server even if the interval has not passed.
    ''' </summary>
    Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            _NeedsRefresh = True
        End Set
    End Property
    ''' <summary>
    ''' Changing the rate does not alter a running timer's interval, which is read only when
    ''' AutoRefresh is set to True.
    ''' </summary>
    Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal Value As Double)
            _RefreshRate = Value
            _NeedsRefresh = True
        End Set
    End Property
    ''' <summary>
    ''' Setting True replaces any existing timer with a new one whose interval is RefreshRate in
    ''' milliseconds; for example, 60 seconds gives 60000. Setting False only stops the timer, and
    ''' only setting True again restarts it.
    ''' </summary>
    Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value
            If _AutoRefresh = True Then
                If Me._tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                Me._tmrRefresh = New Timers.Timer
                Me._tmrRefresh.Interval = _RefreshRate * 1000
                Me._tmrRefresh.Start()
            Else
                If Me._tmrRefresh IsNot Nothing Then _tmrRefresh.Stop()
            End If
        End Set
    End Property

    Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal Value As String)
            _Server = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property Database() As String
        Get
            Return _Database
        End Get
        Set(ByVal Value As String)
            _Database = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property PortNumber() As Integer
        Get
            Return _PortNumber
        End Get
        Set(ByVal Value As Integer)
            _PortNumber = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property TableDirect() As Boolean
        Get
            Return _TableDirect
        End Get
        Set(ByVal Value As Boolean)
            _TableDirect = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal Value As String)
            _SQL = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(ByVal Value As Double)
            _ServerSideFirstRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal Value As Boolean)
            _DoNotRefreshBetween = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(ByVal Value As Boolean)
            _RemoveHTML = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property
    ''' <summary>
    ''' An Integer compared with Nothing tests for 0, so a stored timeout of 0 is replaced by 30
    ''' seconds on read.
    ''' </summary>
    Property QueryTimeOut() As Integer
        Get
            If _QueryTimeout = Nothing Then
                _QueryTimeout = 30
            End If
            Return _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property
    Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal Value As Boolean)
            _Randomize = Value
            _NeedsRefresh = True
        End Set
    End Property
    ''' <summary>
    ''' Builds a semicolon-separated string from the current properties; for example, server S,
    ''' database D, user U and port 3306 give Server=S;Database=D;User=U;Password= followed by the
    ''' password, then Port=3306;.
    ''' </summary>
    Public Function ConnectionString() As String
        Dim S As String

        S = "Server=" & Me.Server & ";Database=" & Me.Database & ";User=" & Me.Username & ";Password=" & Me.Password & ";"
        If Me.PortNumber > 0 Then S = S & "Port=" & Me.PortNumber & ";"
        Return S
    End Function
    ''' <summary>
    ''' Same layout as ConnectionString but with the password masked, for log and debug output.
    ''' </summary>
    Public Function ConnectionStringForLogging() As String
        Dim S As String

        S = "Server=" & Me.Server & ";Database=" & Me.Database & ";User=" & Me.Username & ";Password=###REMOVED###;"
        If Me.PortNumber > 0 Then S = S & "Port=" & Me.PortNumber & ";"
        Return S
    End Function
    ''' <summary>
    ''' True once server, database and user name are all non-empty; the password and port are not
    ''' checked. Only _Server is tested for Nothing, while the other two start as empty strings.
    ''' </summary>
    Function Level1Completed() As Boolean
        If _Server IsNot Nothing AndAlso (_Server.Length > 0 And _Database.Length > 0 And _Username.Length > 0) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Lists the base tables and views of the configured database by querying
    ''' INFORMATION_SCHEMA.TABLES and drops other table types. The connection is closed in Finally
    ''' even when the fill fails, and any error is rethrown as a new Exception that carries only the
    ''' message.
    ''' </summary>
    Public Function DataObjects() As List(Of String)
        Try
            'Try to return the list of tables/views/etc.. This is used for the query definition wizard
            Dim ObjectNames As List(Of String) = New List(Of String)
            Dim ds As New DataSet
            Dim cn As CData.MySQL.MySQLConnection = Nothing
            Dim da As CData.MySQL.MySQLDataAdapter
            Dim cm As CData.MySQL.MySQLCommand

            cn = New CData.MySQL.MySQLConnection(Me.ConnectionString)
            cn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            cn.Open()
            Try
            cm = New CData.MySQL.MySQLCommand
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.CommandText = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA=@schema "
            ' The database name is bound as a parameter rather than joined into the SQL text.
            cm.Parameters.Add(New CData.MySQL.MySQLParameter("@schema", _Database))
            da = New CData.MySQL.MySQLDataAdapter(cm)
            da.Fill(ds)
            Finally
                cn.Close()
            End Try

            'List tables
            If ds.Tables.Count > 0 Then
                For Each Row As DataRow In ds.Tables(0).Rows
                    ' TABLE_TYPE is upper-cased first, so the match does not depend on the casing
                    ' the server returns.
                    If Row.Item("TABLE_TYPE").ToString.ToUpper = "BASE TABLE" Or Row.Item("TABLE_TYPE").ToString.ToUpper = "VIEW" Then
                        ObjectNames.Add(Row.Item("Table_Name").ToString)
                    End If
                Next
            End If

            cn.Close()

            Return ObjectNames
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads the data through OpenData when nothing is loaded yet, then returns its column names
    ''' sorted alphabetically.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim ColumnNames As List(Of String) = New List(Of String)
            If _Data Is Nothing Then Me.OpenData()
            For Each oColumn As DataColumn In _Data.Columns
                ColumnNames.Add(oColumn.ColumnName)
            Next
            ColumnNames.Sort()

            Return ColumnNames
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the current table and loads it only when needed. On the first call, with caching and
    ''' continuous refresh both on, a cached copy keyed by GUID, presentation, query ID and refresh
    ''' settings is tried first, and a hit clears _NeedsRefresh so no query runs. Otherwise the
    ''' server is queried when nothing is loaded or a refresh was flagged.
    ''' </summary>
    Public Function GetData() As DataTable
        SyncLock _Lock
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            'Try to read the data from cache
            Dim c As New Cache()
            Dim dt As DataTable = c.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If dt IsNot Nothing Then
                _Data = dt
                _NeedsRefresh = False
            End If
        End If
        If _Data Is Nothing Or _NeedsRefresh = True Then
            Me.OpenData()
            ' On this path rows are shuffled after each load attempt, whether or not the data
            ' changed, and RandomizeRows raises NewData.
            If _Randomize = True Then
                Me.RandomizeRows()
            End If
        End If
        Return _Data
        End SyncLock
    End Function
    ''' <summary>
    ''' A forced call always reloads. Otherwise, with continuous refresh on, the interval is checked
    ''' in UTC: with RefreshRate 60 and the last load at 10:00:00, a call at 10:00:59 keeps the data
    ''' and a call at 10:01:01 reloads.
    ''' </summary>
    Public Sub Refresh(Forced As Boolean)
        SyncLock _Lock
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then _NeedsRefresh = True
            End If
        End If
        Me.GetData()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Replaces _Data with the table from RandomizeDataTable and raises NewData. Failures are
    ''' written to the log file and not passed on, so the unshuffled data stays in place.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
            If _Randomize = True AndAlso _Data IsNot Nothing Then
                _Data = RandomizeDataTable(_Data)
                RaiseEvent NewData(_Data)
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Performs one load with the sleep-window check and change detection; GetData and the timer
    ''' call it while holding _Lock. When the new table matches the old one, _Data stays and no
    ''' event is raised, but _NeedsRefresh is still cleared and _LastRefresh moves on.
    ''' </summary>
    Public Sub OpenData()
        RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging)
        For i = 1 To ccRetries
            Try
                Dim oNewData As DataTable

                'Do not refresh during a set period of time?
                If Me._DoNotRefreshBetween = True And Not _Data Is Nothing Then
                    Dim Start As Double
                    Dim Finish As Double
                    Dim Time As Double

                    ' Times are minutes after local midnight, in the same unit as the Begin and
                    ' End settings.
                    Time = (Now.Hour * 60) + Now.Minute
                    Start = DoNotRefreshBetweenBegin
                    Finish = DoNotRefreshBetweenEnd

                    ' A window that crosses midnight is unrolled into one range. For example,
                    ' Begin 1320 (22:00) and End 360 (06:00) give Finish 1800; at 02:00 Time is
                    ' 120, which is below Start, so it becomes 1560 and falls inside 1320 to 1800,
                    ' and the load is skipped.
                    If Finish < Start Then
                        Finish += 1440 '24 hours
                        If Time < Start Then Time += 1440
                    End If

                    If Start <= Time And Time <= Finish Then
                        'Do not refresh
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here keeps _NeedsRefresh and _LastRefresh as they were, so the
                        ' next call checks the window again.
                        Exit Sub
                    End If
                End If

                LogMessageToFile("OpenData " & _SQL & " " & _TableDirect.ToString)
                ' Kept so the comparison below sees the table from before this load.
                Dim OldData As DataTable = _Data
                oNewData = OpenDataWork(ConnectionString, _SQL, _TableDirect)

                'Compare with current data
                If DataTableModified(OldData, oNewData) Then
                    LogMessageToFile("OpenData " & ConnectionStringForLogging & " new data detected.")
                    _NewData = True
                    _Data = oNewData

                    ' Only changed data is written to the cache, under the same key that GetData
                    ' reads with.
                    If _UseDataCaching = True Then
                        'Store data in cache to save time when viewing the presentation
                        Dim c As New Cache()
                        c.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, the event is left to RandomizeRows, so listeners only
                    ' receive the shuffled table.
                    If _Randomize = False Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & ConnectionStringForLogging & " no updates found.")
                End If
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
            Catch tax As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' A ThreadAbortException is caught above without a retry, and the runtime raises
                ' it again at the end of that handler. Other failures are rethrown when i is 1;
                ' otherwise the loop pauses 25 ms before the next attempt.
                If i = 1 Then
                    Throw ex 'Last attempt so throw the exception
                Else
                    System.Threading.Thread.Sleep(25)
                End If
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Runs the query and the local post-processing steps and returns the first resulting table. It
    ''' returns Nothing when the connection string or SQL is empty or the fill yields no table, and
    ''' it rethrows errors as a new Exception carrying only the message.
    ''' </summary>
    Private Function OpenDataWork(ByVal connectionstring As String, ByVal sql As String, TableDirect As Boolean) As DataTable
        Try
            Dim ds As New DataSet()
            Dim cn As CData.MySQL.MySQLConnection = Nothing

            If connectionstring <> "" Then
                If sql <> "" Then
                    cn = New CData.MySQL.MySQLConnection(connectionstring)
                    cn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
                    cn.Open()
                    Try
                    Dim cmd As New CData.MySQL.MySQLCommand
                    cmd.Connection = cn
                    ' QueryTimeOut turns a stored 0 into 30 seconds.
                    cmd.CommandTimeout = Me.QueryTimeOut 'Timeout in seconds
                    ' In query mode the SQL first has presentation variables substituted by
                    ' SQLUseVariables; in table-direct mode, sql holds an object name and the
                    ' whole object is read.
                    If TableDirect = False Then
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = SQLUseVariables(_PresentationFilename, sql, _Variables, -1)
                    Else
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = "SELECT * FROM " & sql
                    End If

                    Dim da As New CData.MySQL.MySQLDataAdapter(cmd)
                    da.Fill(ds)
                    Finally
                        cn.Close()
                    End Try
                    ' Each step receives and returns a DataSet, in this fixed order: text
                    ' replacements, filter, sort, row selection, column selection, row numbers,
                    ' then HTML and line-feed removal.
                    If ds.Tables.Count > 0 Then
                        'Now run text replacements if there are any to handle
                        ds = TextReplacements(ds)

                        'DP Filtering functionality
                        If _FilterData Then
                            ds = FilterDataTable(_PresentationFilename, ds, _FilterString, _Variables)
                        End If

                        ' Sorting runs before row selection, so the start position and row count
                        ' pick from the sorted order.
                        If _SortData Then
                            ds = SortDataLocal(ds, Me.SortColumn1, Me.SortColumn2, Me.SortColumn3, Me.SortAD1, Me.SortAD2, Me.SortAD3)
                        End If

                        'First row selection, then column selection, since selected columns have to be available.
                        If Me._SpecialRowSelection Then
                            ds = FilterSpecialRowSelection(ds, Me._RowSelectionStartPosition, Me._RowSelectionNumberOfRows)
                        End If
                        If Me._SpecialColumnSelection = True Then
                            ds = FilterSpecialColumnSelection(ds, Me._ColumnSelection)
                        End If

                        ' Row numbers are added only after filtering, sorting and selection have
                        ' shaped the table.
                        If _AddRowNumbers = True Then
                            ds = AddRowNumber(ds)
                        End If
                        If Me._RemoveHTML Then
                            ds = RemoveHTMLTags(ds)
                        End If
                        If Me._RemoveLineFeeds Then
                            ds = RemoveLineFeedTags(ds)
                        End If
                        ' Accepts the row changes made by the steps above, so the returned table
                        ' has no rows still marked as added or modified.
                        ds.AcceptChanges()

                        Return ds.Tables(0)
                    End If
                End If
            End If

            Return Nothing
        Catch tax As System.Threading.ThreadAbortException
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' System.Timers.Timer raises this on a thread-pool thread. It holds _Lock, so another thread
    ''' calling GetData or Refresh waits until the load is done.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            SyncLock _Lock
                ' Compared by reference: OpenData assigns a new table only when the data changed,
                ' so unchanged data keeps its current order and raises no event.
                Dim OldData As DataTable = _Data
                Me.OpenData()
                ' Only new data is shuffled; RandomizeRows raises NewData for it.
                If _Randomize = True AndAlso _Data IsNot OldData Then
                    Me.RandomizeRows()
                End If
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timer refresh failed: " & ex.Message)
            ' Logged before being rethrown, so the failure reaches the log file whatever happens
            ' to the rethrown exception.
            Throw New Exception(ex.Message)
        Finally
            ' Restarted only while AutoRefresh is still on, so after Dispose or after AutoRefresh
            ' is set to False this handler does not start the timer again.
            If Me._tmrRefresh IsNot Nothing AndAlso Me._AutoRefresh Then
                Me._tmrRefresh.Start()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Cleared first so that an Elapsed handler already running does not restart the timer in
        ' its Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Callers clear the flag after consuming the data; HasNewData then returns False until
    ''' OpenData detects another change.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function
End Class
End Namespace
