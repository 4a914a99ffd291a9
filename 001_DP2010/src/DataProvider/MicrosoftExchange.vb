' Wraps one Exchange query for a PowerPoint presentation. It holds the connection and shaping
' settings, runs the query through the CData Exchange ADO.NET provider, and returns a DataTable
' after a chain of local filters, sorts and selections. Settings are written to and read from one
' line-feed separated string through TagString. Most setters mark the data stale so the next
' GetData or Refresh reloads it. GetData, Refresh, Columns and the optional timer all reach
' OpenData under one shared lock; OpenData replaces the held table only when the new result
' differs, then raises NewData. When recurring calendar items are wanted, GetEventRecurrences
' expands each recurring series into single occurrence rows, leaving out deleted instances and
' using the server's own rows for modified ones.
Imports System.Data.CData
Imports System.Data.CData.Exchange

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic

Namespace DataProvider
Public Class MicrosoftExchange


    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String) 'Used for debugging only
    ''' <summary>
    ''' Raised with the held table in two cases: when OpenData stores changed data while Randomize
    ''' is off, and by RandomizeRows after each shuffle.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

    ''' <summary>
    ''' Number of passes OpenData's retry loop makes. At 1 the body runs once.
    ''' </summary>
    Private Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by most property setters and by Refresh. GetData reloads while it is True, and OpenData
    ''' clears it only after a load completes.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Time of the last completed load, stored in UTC by OpenData and compared with UTC now in
    ''' Refresh. The start value lies far in the past, so the first timed check is always due.
    ''' </summary>
    Private _LastRefresh As DateTime = #1/1/2000#
    ''' <summary>
    ''' Set to True when OpenData stores changed data. Only ResetNewData lowers it, so a caller can
    ''' poll HasNewData and then reset it.
    ''' </summary>
    Private _NewData As Boolean = False
    ''' <summary>
    ''' Lock shared by GetData, Refresh and OpenData. Monitor locks are re-entrant, so GetData and
    ''' Refresh can call OpenData while already holding it; the timer thread waits on the same
    ''' object.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    'DPAPI Presentation Properties
    Private _ID As Double, _Name As String, _Level As enumConnectionLevel, _Type As enumConnectionTypes
    ''' <summary>
    ''' The full name is part of the cache key, together with GUID and _QueryID. It is also passed
    ''' to SQLUseVariables and FilterDataTable.
    ''' </summary>
    Private _Presentation As PowerPoint.Presentation, _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds. Refresh adds this value to _LastRefresh, and AutoRefresh multiplies it by 1000 for
    ''' the timer interval, so 60 means one minute.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    Private _Data As DataTable

    ''' <summary>
    ''' Taken from field 0 of a tag string and passed to the cache calls together with GUID.
    ''' </summary>
    Private _QueryID As String 'Needed for caching
    ''' <summary>
    ''' Created on the first read of GUID when no tag supplied one. It is then written out by the
    ''' TagString getter, so a saved tag keeps the same cache key.
    ''' </summary>
    Private _GUID As String 'Needed for caching

    'Private Connection
    Private _QueryName As String = "", _Server As String = "", _Username As String = "", _Password As String = "", _Platform As String = "", _AuthenticationScheme As String = ""
    Private _TableDirect As Boolean = True, _SQL As String = "", _IncludeBodies As Boolean = False, _IncludeRecurrences As Boolean = False, _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    ''' <summary>
    ''' Begin and End are minutes after midnight, compared in OpenData with hour * 60 + minute; 540
    ''' stands for 9:00.
    ''' </summary>
    Private _DoNotRefreshBetween As Boolean = False, _DoNotRefreshBetweenBegin As Double, _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean = False, _RemoveLineFeeds As Boolean = False
    Private _SortData As Boolean, _SortColumn1 As String, _SortColumn2 As String, _SortColumn3 As String,
            _SortAD1 As String, _SortAD2 As String, _SortAD3 As String
    ''' <summary>
    ''' Start position and row count handed to FilterSpecialRowSelection. With the defaults, 100
    ''' rows are taken from position 1.
    ''' </summary>
    Private _SpecialRowSelection As Boolean = True, _RowSelectionStartPosition As Double = 1, _RowSelectionNumberOfRows As Double = 100
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _FilterData As Boolean, _FilterString As String
    ''' <summary>
    ''' Seconds given to the command's CommandTimeout. The getter turns 0 back into 30.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean

    ''' <summary>
    ''' Named values handed to SQLUseVariables and FilterDataTable, so query and filter text can
    ''' refer to them.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' An empty set of settings, for a dialog to fill in and hand to DataConnection.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Presentation may be Nothing, in which case the file name stays empty. A non-empty Tag is
    ''' parsed through the TagString setter, which overwrites the field defaults with the saved
    ''' settings; an empty Tag keeps the defaults.
    ''' </summary>
    Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)
        If Presentation IsNot Nothing Then _PresentationFilename = Presentation.FullName
        _Presentation = Presentation
        _UseDataCaching = UseDataCaching

        _Variables = PresentationProperties
        If Tag <> "" Then Me.TagString = Tag

    End Sub

    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    Public Property TagString() As String
        Get
            ' Joins the fields in a fixed order with line feeds. Booleans pass through CInt, so
            ' True is written as -1 and False as 0. The password goes through EncryptString, and
            ' the SQL and filter text go through EncodeSQLOneLine. Reading GUID here creates one
            ' if none exists yet.
            Return (CInt(_ContinuousRefresh) & vbLf & _
                _RefreshRate.ToString & vbLf & _
                _QueryName & vbLf & _
                _Server & vbLf & _
                _Username & vbLf & _
                EncryptString(_Password) & vbLf & _
                _Platform & vbLf & _
                CInt(_TableDirect) & vbLf & _
                EncodeSQLOneLine(_SQL) & vbLf & _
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
                _AuthenticationScheme & vbLf & _
                CInt(_Randomize) & vbLf & _
                CInt(_IncludeBodies) & vbLf & _
                CInt(_IncludeRecurrences))

        End Get
        Set(ByVal value As String)
            ' Layout read by the setter: field 0 is the query ID, fields 1 to 4 are skipped, and
            ' the settings start at field 5 in the order listed below. Each read is guarded by the
            ' upper bound, so a shorter string leaves the remaining settings at their current
            ' values.
            Dim v() As String
            Dim arg As Integer
            v = Split(value, vbLf)

            _QueryID = v(0)
            arg = 4
            arg += 1
            ' Each string is converted implicitly to the field's type. For Booleans, "-1" or
            ' "True" becomes True and "0" becomes False; numeric fields parse the text under the
            ' current culture. A value that cannot convert throws and stops the parse part way,
            ' leaving the earlier fields already assigned.
            If v.GetUpperBound(0) >= arg Then _ContinuousRefresh = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _RefreshRate = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _QueryName = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _Server = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _Username = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _Password = EncryptString(v(arg))
            arg += 1
            If v.GetUpperBound(0) >= arg Then _Platform = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _TableDirect = v(arg)
            arg += 1
            ' SQL and filter text pass through DecodeSQLOneLine before they are stored.
            If v.GetUpperBound(0) >= arg Then _SQL = DecodeSQLOneLine(v(arg))
            arg += 1
            If v.GetUpperBound(0) >= arg Then _AddRowNumbers = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _DoNotRefreshBetween = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _DoNotRefreshBetweenBegin = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _DoNotRefreshBetweenEnd = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _RemoveHTML = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortData = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortColumn1 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortColumn2 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortColumn3 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortAD1 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortAD2 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SortAD3 = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SpecialRowSelection = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _RowSelectionStartPosition = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _RowSelectionNumberOfRows = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _RemoveLineFeeds = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _FilterData = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _FilterString = DecodeSQLOneLine(v(arg))
            arg += 1
            If v.GetUpperBound(0) >= arg Then _QueryTimeout = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _ServerSideFirstRows = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _GUID = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _SpecialColumnSelection = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _ColumnSelection = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _ColumnsRightToLeft = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _AuthenticationScheme = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _Randomize = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _IncludeBodies = v(arg)
            arg += 1
            If v.GetUpperBound(0) >= arg Then _IncludeRecurrences = v(arg)
        End Set
    End Property

    Public Property GUID() As String
        Get
            ' Created lazily, so every instance has a key for the cache and the tag string. Once
            ' set, it stays until the setter replaces it.
            If _GUID Is Nothing Then _GUID = System.Guid.NewGuid().ToString()
            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the query name or the file name below does not mark the data stale. Most of the
    ''' other setters do.
    ''' </summary>
    Property QueryName() As String
        Get
            Return _QueryName
        End Get
        Set(ByVal value As String)
            _QueryName = value
        End Set
    End Property

    Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal value As String)
            _PresentationFilename = value
        End Set
    End Property

    ''' <summary>
    ''' Like most setters that follow, this marks the data stale, so the next GetData or Refresh
    ''' reloads instead of serving the held table.
    ''' </summary>
    Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal value As Boolean)
            _ContinuousRefresh = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property

    Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal value As Boolean)
            ' Turning this on replaces any earlier timer with a new one. Its interval is
            ' RefreshRate seconds in milliseconds, so 60 gives 60000. A later RefreshRate change
            ' does not reach a running timer until AutoRefresh is set again. Turning it off only
            ' stops the timer; Dispose releases it.
            _AutoRefresh = value
            If _AutoRefresh = True Then
                If Not _tmrRefresh Is Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If Not _tmrRefresh Is Nothing Then _tmrRefresh.Stop()
            End If
        End Set
    End Property

    Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal value As String)
            _Server = value
            _NeedsRefresh = True
        End Set
    End Property

    Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
            _NeedsRefresh = True
        End Set
    End Property

    Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
            _NeedsRefresh = True
        End Set
    End Property

    Property Platform() As String
        Get
            Return _Platform
        End Get
        Set(ByVal value As String)
            _Platform = value
            _NeedsRefresh = True
        End Set
    End Property

    Property AuthenticationScheme() As String
        Get
            Return _AuthenticationScheme
        End Get
        Set(ByVal value As String)
            _AuthenticationScheme = value
            _NeedsRefresh = True
        End Set
    End Property

    Property TableDirect() As Boolean
        Get
            Return _TableDirect
        End Get
        Set(ByVal value As Boolean)
            _TableDirect = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal value As String)
            _SQL = value
            _NeedsRefresh = True
        End Set
    End Property

    Property IncludeBodies() As Boolean
        Get
            Return _IncludeBodies
        End Get
        Set(ByVal value As Boolean)
            _IncludeBodies = value
            _NeedsRefresh = True
        End Set
    End Property

    Property IncludeRecurrences() As Boolean
        Get
            Return _IncludeRecurrences
        End Get
        Set(ByVal value As Boolean)
            _IncludeRecurrences = value
            _NeedsRefresh = True
        End Set
    End Property

    Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(ByVal value As Double)
            _ServerSideFirstRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(ByVal value As Boolean)
            _AddRowNumbers = value
            _NeedsRefresh = True
        End Set
    End Property

    Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal value As Boolean)
            _DoNotRefreshBetween = value
            _NeedsRefresh = True
        End Set
    End Property

    Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenBegin = value
            _NeedsRefresh = True
        End Set
    End Property

    Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenEnd = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(ByVal value As Boolean)
            _RemoveHTML = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(ByVal value As Boolean)
            _RemoveLineFeeds = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal value As Boolean)
            _SortData = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal value As String)
            _SortColumn1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal value As String)
            _SortColumn2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal value As String)
            _SortColumn3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal value As String)
            _SortAD1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal value As String)
            _SortAD2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal value As String)
            _SortAD3 = value
            _NeedsRefresh = True
        End Set
    End Property


    Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal value As Boolean)
            _SpecialRowSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal value As Double)
            _RowSelectionStartPosition = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal value As Double)
            _RowSelectionNumberOfRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal value As Boolean)
            _SpecialColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(ByVal value As String)
            _ColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(ByVal value As Boolean)
            _ColumnsRightToLeft = value
            _NeedsRefresh = True
        End Set
    End Property

    Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(ByVal value As Boolean)
            _FilterData = value
            _NeedsRefresh = True
        End Set
    End Property

    Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
            _NeedsRefresh = True
        End Set
    End Property

    Property QueryTimeOut() As Integer
        Get
            ' For an Integer, Nothing compares as 0, so an unset or zero timeout is read back as
            ' 30 and stored.
            If _QueryTimeout = Nothing Then
                _QueryTimeout = 30
            End If

            Return _QueryTimeout
        End Get
        Set(ByVal value As Integer)
            _QueryTimeout = value
            _NeedsRefresh = True
        End Set
    End Property

    Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that _tmrRefresh_Elapsed is attached to whichever timer instance the
    ''' field holds, including one replaced by the AutoRefresh setter.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer

    ''' <summary>
    ''' Builds the provider connection string from the current properties. For example, server s,
    ''' user u, password p, platform x and scheme a give
    ''' "server=s;user=u;Password=p;;platform=x;auth scheme=a;". Both DataObjects and OpenDataWork
    ''' open their connections with it.
    ''' </summary>
    Public Function ConnectionString() As String
        Dim cs As String
        cs = "server=" & Server & ";user=" & Username & ";Password=" & Password & ";;platform=" & Platform & ";auth scheme=" & AuthenticationScheme & ";"
        Return cs
    End Function

    ''' <summary>
    ''' Same layout as ConnectionString, with the password text replaced. It is used in debug events
    ''' and log lines.
    ''' </summary>
    Public Function ConnectionStringForLogging() As String
        Dim cs As String
        cs = "server=" & Server & ";user=" & Username & ";Password=;Password=###REMOVED###;;platform=" & Platform & ";auth scheme=" & AuthenticationScheme & ";"
        Return cs
    End Function

    ''' <summary>
    ''' True when the server, user name and platform are all non-empty. The server field is checked
    ''' for Nothing before its length is read.
    ''' </summary>
    Function Level1Completed() As Boolean
        If _Server IsNot Nothing Then
            If _Server.Length > 0 And Username.Length > 0 And Platform.Length > 0 Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Opens a connection with ConnectionString, lists the tables of type BASE TABLE through
    ''' GetTablesName, and returns them without duplicates. The Finally closes the connection on
    ''' every path. Any failure reaches the caller as a plain Exception that carries only the
    ''' original message.
    ''' </summary>
    Function DataObjects() As List(Of String)
        Dim ec As ExchangeConnection = Nothing
        Try
            Dim objectList As New List(Of String)
            'Open Connection
            Dim p As New DataSet
            ec = New ExchangeConnection(ConnectionString())
            ec.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            ec.Open()

            'Build Tables
            Dim tables As Generic.List(Of String) = GetTablesName(ec, "BASE TABLE")

            For Each table As String In tables
                If objectList.Contains(table) = False Then objectList.Add(table)
            Next
            ec.Close()
            Return objectList
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If ec IsNot Nothing Then ec.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the provider's TABLES schema, keeps the rows whose TABLE_TYPE equals type, and
    ''' collects their TABLE_NAME values in schema order, skipping repeats. The type is placed
    ''' inside quotes in a DataTable.Select filter, so it must not contain a quote. With no matching
    ''' rows, the array has length zero and an empty list is returned.
    ''' </summary>
    Private Function GetTablesName(conn As ExchangeConnection, ByVal type As String) As Generic.List(Of String)
        Dim lstTables As New Generic.List(Of String)

        Dim dtTable As DataTable = conn.GetSchema("TABLES")
        Dim tables As DataRow() = dtTable.Select(("TABLE_TYPE='" & type & "'"))
        Dim colIndex As Integer = dtTable.Columns.IndexOf("TABLE_NAME")
        Dim strTables(tables.Length - 1) As String

        For i As Integer = 0 To tables.Length - 1
            strTables(i) = DirectCast(tables(i).ItemArray(colIndex), String)
            If Not lstTables.Contains(strTables(i)) Then
                lstTables.Add(strTables(i))
            End If
        Next
        Return lstTables
    End Function


    ''' <summary>
    ''' Returns the held table's column names, sorted, loading the data first when none is held. If
    ''' no table is held after that, the list is empty. Failures are rethrown as a plain Exception
    ''' carrying the message.
    ''' </summary>
    Function Columns() As List(Of String)
        Try
            Dim columnlist As New List(Of String)
            'Return columns
            If _Data Is Nothing Then
                OpenData()
            End If

            If _Data IsNot Nothing Then
                For Each _col As DataColumn In _Data.Columns
                    columnlist.Add(_col.ColumnName)
                Next
                columnlist.Sort()
            End If

            Return columnlist
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetData() As DataTable
        SyncLock _SyncRoot
        ' A cache read is tried only when nothing is held, caching is on and continuous refresh is
        ' on. A hit counts as fresh and clears the stale flag, so the server is not queried on
        ' this call.
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh = True Then
            'We do not have any data in memory
            'Let's try to see if we can pull some from temp file
            Dim mc As New Cache
            ' The key values here match those OpenData passes to WriteCache: GUID, file name,
            ' query ID, the continuous flag and the rate.
            Dim dt As DataTable = mc.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If dt IsNot Nothing Then
                _Data = dt
                _NeedsRefresh = False
            End If
        End If
        ' Loads when the table is still empty or marked stale. Shuffling runs here after the load
        ' because OpenData holds back the NewData event while Randomize is set and leaves it to
        ' RandomizeRows.
        If _Data Is Nothing = True Or _NeedsRefresh = True Then
            OpenData()

            'Randomize rows
            If _Randomize = True Then RandomizeRows()
        End If

        Return _Data
        End SyncLock
    End Function

    ''' <summary>
    ''' A forced call marks the data stale unconditionally. Otherwise the elapsed-time check below
    ''' may mark it. GetData then reloads only if the data is stale, so an unforced call within the
    ''' interval returns the held table.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced = True Then
            _NeedsRefresh = True
        Else
            ' With continuous refresh on, a load at 10:00:00 UTC with a rate of 60 becomes due
            ' once UTC now passes 10:01:00. With it off, only a forced call or an earlier setter
            ' change causes a reload.
            If _ContinuousRefresh = True Then
                'Determine if Refresh Required
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If
        GetData()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the held table with the shuffled copy from RandomizeDataTable and raises NewData
    ''' with it. A failure is only written to the log file, and the unshuffled table stays in place.
    ''' </summary>
    Sub RandomizeRows()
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
    ''' Performs one load under the shared lock. The sleep window and the comparison with the held
    ''' table decide whether anything changes; _NeedsRefresh and _LastRefresh are updated only when
    ''' a load finishes.
    ''' </summary>
    Sub OpenData()
        'New Way
        SyncLock _SyncRoot

        RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging())
        ' Every successful path and the sleep window leave the loop with Exit For. Any exception
        ' on the first pass is rethrown, so the Sleep branch is reached only on later passes.
        For retries As Integer = 1 To ccRetries
            Try
                ' The sleep window below applies only when a table is already held, so a first
                ' load is never suppressed by it.
                LogMessageToFile("OpenData TRC 1 ")
                'Do not refresh data source
                If _DoNotRefreshBetween And _Data IsNot Nothing Then
                    'Refresh in the middle of the dataset has been suspended because of the timing conditions
                    Dim dtNow As Double = (Now.Hour * 60) + Now.Minute
                    ' For a same-day window, Begin 540 and End 1020 skip loads from 9:00 through
                    ' 17:00, with both ends included.
                    Dim dtStart As Double = DoNotRefreshBetweenBegin
                    Dim dtEnd As Double = DoNotRefreshBetweenEnd
                    ' An end before the start is moved a day on: Begin 1320 and End 360 give dtEnd
                    ' 1800, and a time before the start is moved a day on too, so the test below
                    ' then holds from 1320 through 1439 and from 0 through 360.
                    If dtEnd < dtStart Then
                        dtEnd = dtEnd + 1440 'Add 24 hours
                        If dtNow < dtStart Then dtNow = dtNow + 1440
                    End If
                    If dtStart <= dtNow And dtNow <= dtEnd Then
                        'Do not refresh
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here skips the bookkeeping below. The stale flag and the
                        ' last-refresh time stay as they were, and callers keep getting the held
                        ' table.
                        Exit For
                    End If
                End If
                LogMessageToFile("OpenData TRC 2 ")

                LogMessageToFile("OpenData " & _SQL)

                Dim OldData As DataTable
                Dim NewData As DataTable
                ' OldData keeps the held table so DataTableModified can compare it with the fresh
                ' result. Only a reported difference replaces _Data, writes the cache and sets the
                ' new-data flag; otherwise the old table object stays.
                OldData = _Data
                LogMessageToFile("OpenData TRC 3 ")
                ' The result has already passed through every local filter, sort and selection
                ' step. It is Nothing when the SQL text is empty.
                NewData = OpenDataWork(Server, Username, Password, SQL, TableDirect)
                LogMessageToFile("OpenData TRC 4 ")

                'Make Changes To Data If Required

                If DataTableModified(OldData, NewData) Then
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " New data detected.")
                    _NewData = True

                    _Data = NewData
                    If _UseDataCaching = True Then
                        Dim mc As New Cache
                        mc.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, the event is left to RandomizeRows, which raises it with
                    ' the shuffled table.
                    If _Randomize = False Then RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " no updates found.")
                End If

                ' Reached whether or not the data changed, so an unchanged result still counts as
                ' a refresh for the interval check in Refresh. The time is kept in UTC to match
                ' that comparison.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
                Exit For
            Catch ex1 As System.Threading.ThreadAbortException

            Catch ex As Exception
                If retries = 1 Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25)
                End If
            End Try
        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the query and shapes the result. The connection string always comes from
    ''' ConnectionString(), with BodyType=Text appended when RemoveHTML is set. Empty SQL or a
    ''' thread abort gives Nothing. Other failures are rethrown as a plain Exception with the
    ''' original message, and the Finally closes whichever connection ec holds last.
    ''' </summary>
    Private Function OpenDataWork(Server As String, Username As String, Password As String, sql As String, TableDirect As Boolean) As DataTable
        Dim ec As ExchangeConnection = Nothing
        Try
            Dim ds As New DataSet

            ec = New ExchangeConnection(ConnectionString())

            ec.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"

            If ConnectionString() <> "" Then
                If sql <> "" Then
                    Dim strCS As String
                    strCS = ConnectionString()
                    If _RemoveHTML = True Then strCS += ";BodyType=Text"
                    ec = New ExchangeConnection(strCS)
                    ec.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
                    ec.Open()

                    Dim cmd As New ExchangeCommand
                    cmd.Connection = ec
                    cmd.CommandTimeout = QueryTimeOut
                    ' In table-direct mode the SQL property holds a table name, and every column
                    ' of that table is selected. Otherwise the text passes through
                    ' SQLUseVariables, with the presentation file name and Variables, before it
                    ' runs. Both forms run as CommandType.Text.
                    If TableDirect = False Then
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = SQLUseVariables(_PresentationFilename, sql, _Variables)
                    Else
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = "SELECT * FROM " & sql
                    End If

                    Dim da As New ExchangeDataAdapter(cmd)
                    ' Fill adds one table per result set. Only table 0 is shaped and returned.
                    da.Fill(ds)

                    If ds.Tables.Count > 0 Then

                        ' Rows for recurring series are replaced by their expanded occurrences up
                        ' to 12 months from now. The occurrence rows come from
                        ' CreateOcurrenceTable, which has no IsRecurring column, so ImportRow
                        ' leaves that value empty in them. The delete loop below therefore keeps
                        ' them while removing the series rows themselves.
                        If _IncludeRecurrences = True Then
                            'Include recurrence events
                            Dim curDate As DateTime = Now
                            Dim RecurrenceEndDate As DateTime = curDate.AddMonths(12)
                            Dim Recurrences As DataTable = GetEventRecurrences(ec, cmd.CommandText, RecurrenceEndDate)

                            For Each dr As DataRow In Recurrences.Rows
                                ' ImportRow copies values into the same-named columns of table 0,
                                ' converting the string values to that table's column types.
                                ds.Tables(0).ImportRow(dr)
                            Next

                            ' Delete only marks unchanged rows, so deleting inside the For Each
                            ' leaves the enumeration intact. AcceptChanges afterwards removes the
                            ' marked rows for good.
                            For Each dr1 As DataRow In ds.Tables(0).Rows
                                If ds.Tables(0).Columns.Contains("IsRecurring") AndAlso IsDBNull(dr1("IsRecurring")) = False Then
                                    If dr1("IsRecurring") = True Then
                                        dr1.Delete()
                                    End If
                                End If
                            Next

                            ' AcceptChanges runs only when GetChanges reports pending rows,
                            ' because GetChanges returns Nothing when there are none.
                            If ds.Tables(0).GetChanges IsNot Nothing AndAlso ds.Tables(0).GetChanges.Rows.Count > 0 Then ds.Tables(0).AcceptChanges()
                        Else
                            'Do not include recurrence events
                            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns.Contains("IsRecurring") Then
                                ' Without expansion, rows flagged IsRecurring are dropped
                                ' outright, and rows with an empty flag stay.
                                For Each dr1 As DataRow In ds.Tables(0).Rows
                                    If IsDBNull(dr1("IsRecurring")) = False Then
                                        If dr1("IsRecurring") = True Then
                                            dr1.Delete()
                                        End If
                                    End If
                                Next
                            End If
                            If ds.Tables(0).GetChanges IsNot Nothing AndAlso ds.Tables(0).GetChanges.Rows.Count > 0 Then ds.Tables(0).AcceptChanges()
                        End If

                        ' The shaping order matters. Filtering and sorting run before row
                        ' selection, so a start position counts rows of the filtered, sorted
                        ' table. Row numbers are added after both selections, so the numbering
                        ' sees only the rows kept.
                        ds = TextReplacements(ds)

                        If Me.FilterData = True Then
                            ds = FilterDataTable(_PresentationFilename, ds, Me.FilterString, Variables)
                        End If

                        If _SortData = True Then
                            ds = SortDataLocal(ds, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                        End If

                        If Me.SpecialRowSelection = True Then
                            ds = FilterSpecialRowSelection(ds, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                        End If

                        If Me.SpecialColumnSelection = True Then
                            ds = FilterSpecialColumnSelection(ds, _ColumnSelection)
                        End If

                        If _AddRowNumbers = True Then
                            ds = AddRowNumber(ds)
                        End If

                        ' Bodies are fetched one row at a time after the selections, so only the
                        ' kept rows cost a query, and only if column selection left both Body and
                        ' ItemId. Each lookup doubles any quotes in the item ID. A failed lookup
                        ' is ignored and the row keeps its earlier body.
                        If Me.IncludeBodies = True AndAlso ds.Tables.Count > 0 Then
                            Dim dt As DataTable
                            dt = ds.Tables(0)

                            If dt.Columns.Contains("Body") = True And dt.Columns.Contains("ItemId") Then
                                'Get individual bodies.
                                Dim cmdForEachRow As New ExchangeCommand()
                                For Each dr As DataRow In dt.Rows
                                    Try
                                        Dim dtForEachRow As New DataTable
                                        cmdForEachRow.Connection = ec
                                        If TableDirect = True Then
                                            ' In table-direct mode the table name is the SQL text
                                            ' itself; otherwise it is the word after FROM, taken
                                            ' from GetTableNameFromSQL.
                                            cmdForEachRow.CommandText = "SELECT * FROM " & sql & " WHERE ItemID = '" & Replace(dr("ItemID").ToString, "'", "''") & "'"
                                        Else
                                            cmdForEachRow.CommandText = "SELECT * FROM " & GetTableNameFromSQL(sql) & " WHERE ItemID = '" & Replace(dr("ItemID").ToString, "'", "''") & "'"
                                        End If

                                        Dim daForEachRow As New ExchangeDataAdapter(cmdForEachRow)
                                        daForEachRow.Fill(dtForEachRow)

                                        If dtForEachRow.Rows.Count > 0 Then
                                            dr("Body") = dtForEachRow.Rows(0)("Body")
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                            End If
                            dt = Nothing
                        End If

                        ' HTML and line-feed removal run last, after the bodies have been filled
                        ' in, so fetched bodies are cleaned too.
                        If Me._RemoveHTML Then
                            ds = RemoveHTMLTags(ds)
                        End If

                        If Me._RemoveLineFeeds Then
                            ds = RemoveLineFeedTags(ds)
                        End If

                        ' The connection is closed here before returning. The Finally closes it
                        ' again on every path, including the early Return Nothing.
                        ec.Close()

                        ' Commits any row changes left by the steps above, so the returned table
                        ' has no pending changes.
                        ds.AcceptChanges()

                        Return ds.Tables(0)
                    End If
                    ec.Close()
                End If
            End If
            Return Nothing
        Catch ex1 As System.Threading.ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If ec IsNot Nothing Then ec.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits on single spaces and returns the word after the first FROM, in any case; for example,
    ''' "SELECT Subject FROM Inbox WHERE x = 1" gives "Inbox". With no FROM, or FROM as the last
    ''' word, the whole text comes back. Two spaces after FROM give an empty word, since Split keeps
    ''' empty entries.
    ''' </summary>
    Private Function GetTableNameFromSQL(sql As String) As String
        Dim words() As String = sql.Split(" ")

        For i As Integer = words.GetLowerBound(0) To words.GetUpperBound(0)
            If words(i).ToLower = "from" Then
                If i + 1 <= words.GetUpperBound(0) Then
                    'Return the next value
                    Return words(i + 1)
                Else
                    GoTo returnSQL
                End If
            End If
        Next

returnSQL:
        Return sql
    End Function


    ''' <summary>
    ''' Runs on a timer thread. OpenData takes the shared lock, so this handler waits for any
    ''' GetData in progress. Comparing references shows whether OpenData stored a new table, and
    ''' only then is it shuffled and announced. Failures are logged and rethrown, and the Finally
    ''' restarts the timer while AutoRefresh is on.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            Dim previousData As DataTable = _Data
            OpenData()
            If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            If _tmrRefresh IsNot Nothing Then
                If _AutoRefresh = True Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Clearing the flag first means a handler that is already running will not start the timer
        ' again in its Finally.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Pairs with HasNewData: a caller reads the flag that OpenData set on changed data, then
    ''' lowers it here until the next change.
    ''' </summary>
    Sub ResetNewData()
        _NewData = False
    End Sub

    Function HasNewData() As Boolean
        Return _NewData
    End Function

    'Recurrent Events Code Start
    Private Shared Function GetEventRecurrences(Connection As ExchangeConnection, sql As String, EndDate As DateTime) As DataTable

        ' Expands each recurring calendar series into one row per occurrence in the 22-column
        ' table from CreateOcurrenceTable. Each series is re-read by ItemId, and its
        ' Recurrence_Type picks the generator. Deleted occurrences are skipped, and modified ones
        ' are fetched as their own items through AddOccurrence. A series with no end of its own
        ' runs to the EndDate passed in. An elementsCount of -1 means the series has no occurrence
        ' count.
        Dim elementsCount As Integer = -1
        Dim RecurrenceEndDate As DateTime = EndDate

        Dim ocurrencesTable As DataTable = CreateOcurrenceTable()

        Dim cmd As ExchangeCommand = Connection.CreateCommand()

        ' The list of series is read with this fixed query on [Calendar], independent of the table
        ' or filter named in the caller's text.
        cmd.CommandText = "select * from [Calendar] WHERE IsRecurring=True "

        If (sql.ToLower.Contains(" where ") = True) Then
            Dim WhereSeparator As String = " where "
            Dim WhereIndex As Integer = InStr(sql.ToLower, WhereSeparator)
            Dim part1 As String = sql.ToLower.Substring(0, WhereIndex) 'The SELECT part
            Dim part2 As String = sql.ToLower.Substring(WhereIndex + WhereSeparator.Length - 1)
        End If

        Dim d As New ExchangeDataAdapter(cmd)
        Dim rcalendar As New DataTable

        d.Fill(rcalendar)
        Dim RecurrentAppointments As New DataTable
        ' For each recurrent event, I'm filtering the instances and removing the deleted and modified instances
        For j As Integer = 0 To rcalendar.Rows.Count - 1
            LogMessageToFile("Processing subject: " & rcalendar.Rows(j).Item("Subject").ToString)

            ' EndDate is reset for each series because the branches below overwrite it with that
            ' series' own end.
            EndDate = RecurrenceEndDate

            If IsDBNull(rcalendar.Rows(j)("IsRecurring")) = False AndAlso CBool(rcalendar.Rows(j)("IsRecurring")) Then
                ' The adapter d holds cmd as its select command, so changing CommandText here
                ' makes the next Fill read only this series. Clearing first leaves a single row,
                ' which Rows(0) refers to.
                cmd.CommandText = "select * from [Calendar] where ItemId = '" & Replace(rcalendar.Rows(j).Item("ItemId").ToString, "'", "''") & "'"
                RecurrentAppointments.Clear()

                d.Fill(RecurrentAppointments)

                ' A series without its own recurrence start uses the item's Start instead.
                If IsDBNull(RecurrentAppointments.Rows(0)("Recurrence_StartDate")) = True Then RecurrentAppointments.Rows(0)("Recurrence_StartDate") = RecurrentAppointments.Rows(0)("Start")
                Dim RecurrenceStartDate As DateTime = Convert.ToDateTime(RecurrentAppointments.Rows(0)("Recurrence_StartDate"))

                ' An end-date series takes its end from the row. A numbered series keeps its
                ' count, which each generator turns into an end date. Any other duration keeps the
                ' horizon passed in.
                If RecurrentAppointments.Rows(0)("Recurrence_Duration").ToString.ToLower = "enddaterecurrence" Then
                    EndDate = Convert.ToDateTime(RecurrentAppointments.Rows(0)("Recurrence_EndDate"))
                    elementsCount = -1
                ElseIf RecurrentAppointments.Rows(0)("Recurrence_Duration").ToString.ToLower = "numberedrecurrence" Then
                    elementsCount = Convert.ToInt32(RecurrentAppointments.Rows(0)("Recurrence_NumberOfOccurrences"))
                Else
                    elementsCount = -1
                End If

                Dim Multiplier As Integer
                ' An empty interval counts as 1, meaning every day, week, month or year.
                ' Multiplier scales each generator's step.
                If IsDBNull(RecurrentAppointments.Rows(0)("Recurrence_Interval")) = True Then
                    Multiplier = 1
                Else
                    Multiplier = Convert.ToInt32(RecurrentAppointments.Rows(0)("Recurrence_Interval"))
                End If

                Dim AppointmentStart As DateTime = Convert.ToDateTime(RecurrentAppointments.Rows(0)("Start"))
                Dim AppointmentEnd As DateTime = Convert.ToDateTime(RecurrentAppointments.Rows(0)("End"))

                ' Both lists are keyed by the start each occurrence would have had. The generators
                ' look up their computed starts directly, and a match must be exact to the tick.
                Dim DeletedOccurrences As ArrayList = GetDeletedOcurrences(RecurrentAppointments.Rows(0)("DeletedOccurrences_Aggregate").ToString)

                Dim UpdatedOccurrences As UOccurrenceInfo = GetUpdatedOcurrences(RecurrentAppointments.Rows(0)("ModifiedOccurrences_Aggregate").ToString)

                Select Case RecurrentAppointments.Rows(0)("Recurrence_Type").ToString.ToLower
                    Case "dailyrecurrence"
                        ' For example, 5 occurrences every 2 days gives an end 8 days after the
                        ' recurrence start.
                        If elementsCount > 0 Then EndDate = _
                            RecurrenceStartDate.AddDays((elementsCount - 1) * Multiplier)

                        ' The loop counts from the recurrence start, while AppointmentStart and
                        ' AppointmentEnd step from the item's own Start and End by the same
                        ' interval. Those two values are what get matched against the lists and
                        ' written out.
                        Dim currentDate As DateTime = RecurrenceStartDate
                        While currentDate <= EndDate
                            If DeletedOccurrences.Contains(AppointmentStart) = False Then 'Exclude deleted occurrence
                                If UpdatedOccurrences.Contains(AppointmentStart) = True Then
                                    AddOccurrence(Connection, ocurrencesTable, UpdatedOccurrences.GetValue(AppointmentStart))
                                Else
                                    ocurrencesTable.Rows.Add(RecurrentAppointments.Rows(0)("ItemId"), RecurrentAppointments.Rows(0)("Subject"), RecurrentAppointments.Rows(0)("Sensitivity"), RecurrentAppointments.Rows(0)("Body"),
                                                        RecurrentAppointments.Rows(0)("Categories"), RecurrentAppointments.Rows(0)("Importance"), RecurrentAppointments.Rows(0)("IsDraft"), RecurrentAppointments.Rows(0)("DateTimeCreated"),
                                                 RecurrentAppointments.Rows(0)("ReminderDueBy"), RecurrentAppointments.Rows(0)("ReminderIsSet"), RecurrentAppointments.Rows(0)("ReminderMinutesBeforeStart"), AppointmentStart,
                                                 AppointmentEnd, RecurrentAppointments.Rows(0)("IsAllDayEvent"), RecurrentAppointments.Rows(0)("LegacyFreeBusyStatus"),
                                                         RecurrentAppointments.Rows(0)("Location"), RecurrentAppointments.Rows(0)("IsMeeting"), RecurrentAppointments.Rows(0)("IsCancelled"), RecurrentAppointments.Rows(0)("CalendarItemType"), RecurrentAppointments.Rows(0)("OrganizerName"), RecurrentAppointments.Rows(0)("OrganizerEmailAddress"), RecurrentAppointments.Rows(0)("Duration"))
                                End If
                            End If
                            AppointmentStart = AppointmentStart.AddDays(Multiplier)
                            AppointmentEnd = AppointmentEnd.AddDays(Multiplier)
                            currentDate = currentDate.AddDays(Multiplier)
                        End While
                    Case "weeklyrecurrence"
                        ' DaysOfWeek is matched by substring against each day's English enum name,
                        ' so a value listing Monday and Wednesday lets both days through.
                        Dim DaysOfWeek As String = RecurrentAppointments.Rows(0)("Recurrence_DaysOfWeek").ToString
                        Dim Recurrence_FirstDayOfWeek As String = RecurrentAppointments.Rows(0)("Recurrence_FirstDayOfWeek").ToString
                        ' Enum.Parse needs an exact DayOfWeek name. Other text throws out of this
                        ' method and up through OpenDataWork.
                        Dim FirstDayOfWeek As DayOfWeek = CType(System.Enum.Parse(GetType(DayOfWeek), Recurrence_FirstDayOfWeek), DayOfWeek)

                        ' A count ends count × interval weeks after the start; for example, 4
                        ' occurrences every 2 weeks end 56 days on. Days after EndDate or before
                        ' the start are filtered out below.
                        If elementsCount > 0 Then EndDate = _
                            RecurrenceStartDate.AddDays(elementsCount * Multiplier * 7)
                        ' getFirstWeekDate moves back to the week's first day, so the inner loop
                        ' walks a whole week. The outer loop then jumps Multiplier weeks.
                        Dim currentWeekDay As DateTime = getFirstWeekDate(FirstDayOfWeek, RecurrenceStartDate)
                        While currentWeekDay <= EndDate
                            Dim currentDay As DateTime = currentWeekDay
                            ' Iterating the elements of current week
                            While currentDay < currentWeekDay.AddDays(7)

                                ' currentDay must meet these conditions:
                                ' - Be one of the days the event was set to recur on.
                                ' - Be on or later than the RecurrenceStartDate (in case the start date is in the middle of a recurring week).
                                ' - Be the RecurrenceEndDate or before it.  Again, in the RecurrenceEndDate is in the middle of a week.
                                ' - Not be one of the DeletedOccurrences.

                                Dim CurrentDateTime As DateTime = currentDay.Date + AppointmentStart.TimeOfDay

                                If _
                                    DaysOfWeek.Contains(currentDay.DayOfWeek.ToString()) AndAlso _
                                    currentDay >= RecurrenceStartDate AndAlso _
                                    currentDay <= EndDate AndAlso _
                                    DeletedOccurrences.Contains(CurrentDateTime) = False Then

                                    If UpdatedOccurrences.Contains(CurrentDateTime) = True Then
                                        AddOccurrence(Connection, ocurrencesTable, UpdatedOccurrences.GetValue(CurrentDateTime))
                                    Else
                                        ' Extracting neccesary information for current element
                                        ocurrencesTable.Rows.Add(RecurrentAppointments.Rows(0)("ItemId"), RecurrentAppointments.Rows(0)("Subject"),
                RecurrentAppointments.Rows(0)("Sensitivity"), RecurrentAppointments.Rows(0)("Body"), RecurrentAppointments.Rows(0)("Categories"),
                RecurrentAppointments.Rows(0)("Importance"), RecurrentAppointments.Rows(0)("IsDraft"), RecurrentAppointments.Rows(0)("DateTimeCreated"),
                RecurrentAppointments.Rows(0)("ReminderDueBy"), RecurrentAppointments.Rows(0)("ReminderIsSet"), RecurrentAppointments.Rows(0)("ReminderMinutesBeforeStart"),
                currentDay.Date + AppointmentStart.TimeOfDay, currentDay.Date + AppointmentEnd.TimeOfDay, RecurrentAppointments.Rows(0)("IsAllDayEvent"), RecurrentAppointments.Rows(0)("LegacyFreeBusyStatus"),
                RecurrentAppointments.Rows(0)("Location"), RecurrentAppointments.Rows(0)("IsMeeting"), RecurrentAppointments.Rows(0)("IsCancelled"), RecurrentAppointments.Rows(0)("CalendarItemType"), RecurrentAppointments.Rows(0)("OrganizerName"), RecurrentAppointments.Rows(0)("OrganizerEmailAddress"), RecurrentAppointments.Rows(0)("Duration"))
                                    End If

                                End If
                                currentDay = currentDay.AddDays(1)
                            End While

                            ' Adding to current week start date the amount of weeks setted to recur. 
                            currentWeekDay = currentWeekDay.AddDays(Multiplier * 7)
                        End While
                    Case "absolutemonthlyrecurrence"
                        ' The day of the month is added to the first of each visited month, so
                        ' DayOfMonth 15 gives the 15th. The month start is at midnight, so adding
                        ' the item's start time gives the exact start to match against the deleted
                        ' and modified lists.
                        Dim DayOfMonth As Integer = Convert.ToInt32(RecurrentAppointments.Rows(0)("Recurrence_DayOfMonth"))

                        ' For example, 6 occurrences every 2 months end 10 months after the
                        ' recurrence start.
                        If elementsCount > 0 Then EndDate = _
                            RecurrenceStartDate.AddMonths((elementsCount - 1) * Multiplier)

                        Dim currentDay As DateTime = getFirstMonthDate(RecurrenceStartDate)

                        ' Iterating month by month, from RecurrenceStartDate to the RecurrenceEndDate
                        While currentDay <= EndDate
                            If DeletedOccurrences.Contains((currentDay + AppointmentStart.TimeOfDay).AddDays(DayOfMonth - 1)) = False Then
                                If UpdatedOccurrences.Contains((currentDay + AppointmentStart.TimeOfDay).AddDays(DayOfMonth - 1)) = True Then
                                    AddOccurrence(Connection, ocurrencesTable, UpdatedOccurrences.GetValue((currentDay + AppointmentStart.TimeOfDay).AddDays(DayOfMonth - 1)))
                                Else
                                    ocurrencesTable.Rows.Add(RecurrentAppointments.Rows(0)("ItemId"), RecurrentAppointments.Rows(0)("Subject"),
                                                            RecurrentAppointments.Rows(0)("Sensitivity"), RecurrentAppointments.Rows(0)("Body"), RecurrentAppointments.Rows(0)("Categories"),
                                                            RecurrentAppointments.Rows(0)("Importance"), RecurrentAppointments.Rows(0)("IsDraft"), RecurrentAppointments.Rows(0)("DateTimeCreated"),
                                                            RecurrentAppointments.Rows(0)("ReminderDueBy"), RecurrentAppointments.Rows(0)("ReminderIsSet"), RecurrentAppointments.Rows(0)("ReminderMinutesBeforeStart"),
                                                            (currentDay + AppointmentStart.TimeOfDay).AddDays(DayOfMonth - 1), (currentDay + AppointmentEnd.TimeOfDay).AddDays(DayOfMonth - 1),
                                                            RecurrentAppointments.Rows(0)("IsAllDayEvent"), RecurrentAppointments.Rows(0)("LegacyFreeBusyStatus"),
                                                            RecurrentAppointments.Rows(0)("Location"), RecurrentAppointments.Rows(0)("IsMeeting"), RecurrentAppointments.Rows(0)("IsCancelled"), RecurrentAppointments.Rows(0)("CalendarItemType"), RecurrentAppointments.Rows(0)("OrganizerName"), RecurrentAppointments.Rows(0)("OrganizerEmailAddress"), RecurrentAppointments.Rows(0)("Duration"))
                                End If
                            End If

                            currentDay = currentDay.AddMonths(Multiplier)
                        End While
                    Case "relativemonthlyrecurrence"
                        Dim RecurrentAppointments_DayOfWeekIndex As String = RecurrentAppointments.Rows(0)("Recurrence_DayOfWeekIndex").ToString
                        ' GetWeekIndex gives 1 to 4 for first to fourth, and 5 for last.
                        Dim DayOfWeekIndex As Integer = GetWeekIndex(RecurrentAppointments_DayOfWeekIndex)
                        Dim DayOfWeek As DayOfWeek
                        ' When the days value is not a single day name, the index number is used
                        ' as the day of the week (0 Sunday to 6 Saturday), and the first such day
                        ' is taken. For example, index second (2) then selects the first Tuesday.
                        If System.Enum.TryParse(RecurrentAppointments.Rows(0)("Recurrence_DaysOfWeek").ToString(), DayOfWeek) = False Then
                            DayOfWeek = DayOfWeekIndex
                            DayOfWeekIndex = 1
                        End If

                        If elementsCount > 0 Then EndDate = RecurrenceStartDate.AddMonths((elementsCount - 1) * Multiplier)

                        Dim CurrentMonth As DateTime = getFirstMonthDate(RecurrenceStartDate)
                        Dim DateTime5 As DateTime
                        While CurrentMonth <= EndDate
                            ' Current day of week:
                            DateTime5 = NthOf(CurrentMonth, DayOfWeekIndex, DayOfWeek)
                            ' A fifth occurrence that runs into the next month falls back to the
                            ' fourth, which is how last is found. In a month that starts on a
                            ' Wednesday, the fifth Monday falls outside the month, so the fourth
                            ' Monday, the 27th, is used.
                            If DateTime5.Month <> CurrentMonth.Month Then DateTime5 = NthOf(CurrentMonth, DayOfWeekIndex - 1, DayOfWeek)

                            ' Deleted and modified entries are matched by the computed date plus
                            ' the item's start time.
                            If DeletedOccurrences.Contains(DateTime5 + AppointmentStart.TimeOfDay) = False Then
                                If UpdatedOccurrences.Contains(DateTime5 + AppointmentStart.TimeOfDay) = True Then
                                    AddOccurrence(Connection, ocurrencesTable, UpdatedOccurrences.GetValue(DateTime5 + AppointmentStart.TimeOfDay))
                                Else
                                    ocurrencesTable.Rows.Add(RecurrentAppointments.Rows(0)("ItemId"), RecurrentAppointments.Rows(0)("Subject"),
                                                                RecurrentAppointments.Rows(0)("Sensitivity"), RecurrentAppointments.Rows(0)("Body"), RecurrentAppointments.Rows(0)("Categories"),
                                                                RecurrentAppointments.Rows(0)("Importance"), RecurrentAppointments.Rows(0)("IsDraft"), RecurrentAppointments.Rows(0)("DateTimeCreated"),
                                                                RecurrentAppointments.Rows(0)("ReminderDueBy"), RecurrentAppointments.Rows(0)("ReminderIsSet"), RecurrentAppointments.Rows(0)("ReminderMinutesBeforeStart"),
                                                                DateTime5 + AppointmentStart.TimeOfDay, DateTime5 + AppointmentEnd.TimeOfDay,
                                                                RecurrentAppointments.Rows(0)("IsAllDayEvent"), RecurrentAppointments.Rows(0)("LegacyFreeBusyStatus"),
                                                                RecurrentAppointments.Rows(0)("Location"), RecurrentAppointments.Rows(0)("IsMeeting"), RecurrentAppointments.Rows(0)("IsCancelled"), RecurrentAppointments.Rows(0)("CalendarItemType"), RecurrentAppointments.Rows(0)("OrganizerName"), RecurrentAppointments.Rows(0)("OrganizerEmailAddress"), RecurrentAppointments.Rows(0)("Duration"))
                                End If
                            End If

                            ' Setting CurrentMonth for next loop iteration
                            CurrentMonth = CurrentMonth.AddMonths(Multiplier)
                        End While
                    ' An empty type is treated as yearly: with no days value the date is absolute,
                    ' otherwise it is relative. The absolute call sits in an extra Try as well as
                    ' logging its own failures.
                    Case ""
                        If (RecurrentAppointments.Rows(0)("Recurrence_DaysOfWeek").ToString = "") Then
                            Console.WriteLine("absoluteyearlyrecurrence")
                            Try
                                AddAbsoluteYearlyRecurrence(Connection, ocurrencesTable, RecurrentAppointments, DeletedOccurrences, UpdatedOccurrences, elementsCount, RecurrenceStartDate, EndDate)
                            Catch ex As Exception

                            End Try
                        Else
                            Console.WriteLine("relativeyearlyrecurrence")
                            AddRelativeYearlyRecurrence(Connection, ocurrencesTable, RecurrentAppointments, DeletedOccurrences, UpdatedOccurrences, elementsCount, RecurrenceStartDate, EndDate)
                        End If

                    Case "absoluteyearlyrecurrence"
                        Try
                            AddAbsoluteYearlyRecurrence(Connection, ocurrencesTable, RecurrentAppointments, DeletedOccurrences, UpdatedOccurrences, elementsCount, RecurrenceStartDate, EndDate)
                        Catch ex As Exception

                        End Try
                    Case "relativeyearlyrecurrence"
                        AddRelativeYearlyRecurrence(Connection, ocurrencesTable, RecurrentAppointments, DeletedOccurrences, UpdatedOccurrences, elementsCount, RecurrenceStartDate, EndDate)
                End Select
            End If
        Next
        ' Commits the added rows so they import as unchanged rows. The delete loop in OpenDataWork
        ' relies on that to enumerate safely.
        ocurrencesTable.AcceptChanges()

        Return ocurrencesTable
    End Function

    ''' <summary>
    ''' Reads a modified occurrence by its own ItemId and appends it with its own start, end and
    ''' other values, in the column order of CreateOcurrenceTable. Rows(0) must exist, so an ItemId
    ''' the server does not return throws.
    ''' </summary>
    Private Shared Sub AddOccurrence(connection As ExchangeConnection, ocurrencesTable As DataTable, ItemId As String)
        Dim UpdatedOccurrenceCommand As ExchangeCommand = connection.CreateCommand()
        UpdatedOccurrenceCommand.CommandText = "select * from [Calendar] where ItemId = '" & Replace(ItemId, "'", "''") & "'"
        Dim upOccurrence As New DataTable
        Dim adapter As New ExchangeDataAdapter(UpdatedOccurrenceCommand)
        adapter.Fill(upOccurrence)
        ocurrencesTable.Rows.Add(upOccurrence.Rows(0)("ItemId"), upOccurrence.Rows(0)("Subject"), upOccurrence.Rows(0)("Sensitivity"), upOccurrence.Rows(0)("Body"),
upOccurrence.Rows(0)("Categories"), upOccurrence.Rows(0)("Importance"), upOccurrence.Rows(0)("IsDraft"), upOccurrence.Rows(0)("DateTimeCreated"),
upOccurrence.Rows(0)("ReminderDueBy"), upOccurrence.Rows(0)("ReminderIsSet"), upOccurrence.Rows(0)("ReminderMinutesBeforeStart"),
upOccurrence.Rows(0)("Start"), upOccurrence.Rows(0)("End"), upOccurrence.Rows(0)("IsAllDayEvent"), upOccurrence.Rows(0)("LegacyFreeBusyStatus"),
upOccurrence.Rows(0)("Location"), upOccurrence.Rows(0)("IsMeeting"), upOccurrence.Rows(0)("IsCancelled"), upOccurrence.Rows(0)("CalendarItemType"), upOccurrence.Rows(0)("OrganizerName"), upOccurrence.Rows(0)("OrganizerEmailAddress"), upOccurrence.Rows(0)("Duration"))
    End Sub

    ''' <summary>
    ''' Parses the ModifiedOccurrences XML. Each Occurrence contributes its OriginalStart as the key
    ''' and the Id attribute of its ItemId element as the value. An empty string gives an empty
    ''' result, and malformed XML throws from LoadXml.
    ''' </summary>
    Private Shared Function GetUpdatedOcurrences(ByVal aggregate As String) As UOccurrenceInfo
        Dim ModifiedOccurrencesInfo As New UOccurrenceInfo

        If aggregate <> "" Then
            Dim document As New Xml.XmlDocument
            document.LoadXml(aggregate)

            Dim ModifiedOccurrences As Xml.XmlNodeList
            ModifiedOccurrences = document.Item("ModifiedOccurrences").GetElementsByTagName("Occurrence")

            For j As Integer = 0 To ModifiedOccurrences.Count - 1
                ModifiedOccurrencesInfo.Add(Convert.ToDateTime(ModifiedOccurrences.Item(j).Item("OriginalStart").InnerText), ModifiedOccurrences.Item(j).Item("ItemId").Attributes("Id").Value())
            Next
        End If
        Return ModifiedOccurrencesInfo
    End Function

    ''' <summary>
    ''' Parses the DeletedOccurrences XML into a list holding the Start of each DeletedOccurrence.
    ''' Empty input gives an empty list. The values are boxed DateTimes, so Contains compares exact
    ''' values.
    ''' </summary>
    Private Shared Function GetDeletedOcurrences(ByVal aggregate As String) As ArrayList
        Dim DeletedOccurence_List As New ArrayList
        If aggregate <> "" Then
            ' modifiedOccurrencesString have some stuff only if the event suffered some change.
            Dim document As New Xml.XmlDocument
            document.LoadXml(aggregate)

            Dim DeletedOccurrences As Xml.XmlNodeList
            DeletedOccurrences = document.Item("DeletedOccurrences").GetElementsByTagName("DeletedOccurrence")

            For j As Integer = 0 To DeletedOccurrences.Count - 1
                DeletedOccurence_List.Add(Convert.ToDateTime(DeletedOccurrences.Item(j).Item("Start").InnerText))
            Next
        End If
        Return DeletedOccurence_List
    End Function

    ''' <summary>
    ''' Adds one occurrence per year on the Nth weekday of the series' month. The month name is read
    ''' with en-US rules and the "MMMM" pattern, so "March" gives 3. Any failure, such as an
    ''' unparsable day or month, is logged, and the rest of this series is skipped.
    ''' </summary>
    Private Shared Sub AddRelativeYearlyRecurrence(connection As ExchangeConnection, ocurrencesTable As DataTable, rcalendar As DataTable, DeletedItem As ArrayList, uOccurrence As UOccurrenceInfo, occurrenceNumber As Integer, startDate As DateTime, endDate As DateTime)
        Try
            Dim appointmentStartTime As DateTime
            Dim appointmentEndTime As DateTime

            Dim info As New Globalization.CultureInfo("en-US", False)

            Dim _DayOfWeek As DayOfWeek
            Dim dayOfWeekIndex As Integer

            appointmentStartTime = Convert.ToDateTime(rcalendar.Rows(0)("Start"))
            appointmentEndTime = Convert.ToDateTime(rcalendar.Rows(0)("End"))

            ' Enum.Parse needs a single exact day name; a list or other text throws, and the Catch
            ' below logs it.
            _DayOfWeek = CType(System.Enum.Parse(GetType(DayOfWeek), rcalendar.Rows(0)("Recurrence_DaysOfWeek").ToString()), DayOfWeek)
            dayOfWeekIndex = GetWeekIndex(rcalendar.Rows(0)("Recurrence_DayOfWeekIndex").ToString())

            Dim occ_Month_Number As Integer = DateTime.ParseExact(rcalendar.Rows(0)("Recurrence_Month").ToString(), "MMMM", info).Month


            ' A count becomes one year fewer than that many years after the start, e.g. 3 gives an end two years on.
            If occurrenceNumber > 0 Then endDate =
                startDate.AddYears(occurrenceNumber - 1)
            ' Iterating month by month, from RecurrenceStartDate to the RecurrenceEndDate
            Dim currentDay As DateTime = getFirstMonthDate(startDate)
            While currentDay <= endDate
                ' NthOf finds the Nth chosen weekday in the series' month of the year being
                ' visited. Index 5 runs past the month when that month has only four such
                ' weekdays.
                Dim appoStartTime = NthOf(New DateTime(currentDay.Year, occ_Month_Number, 1), dayOfWeekIndex, _DayOfWeek)
                If appoStartTime.Month <> currentDay.Month Then appoStartTime = NthOf(New DateTime(currentDay.Year, occ_Month_Number, 1), dayOfWeekIndex - 1, _DayOfWeek)
                ' Each year reuses the time of day from the previous start and end values, which
                ' stays the same because every new value is a date plus that same time.
                appointmentStartTime = appoStartTime + appointmentStartTime.TimeOfDay
                appointmentEndTime = appoStartTime + appointmentEndTime.TimeOfDay
                If DeletedItem.Contains(appointmentStartTime) = False Then
                    If uOccurrence.Contains(appointmentStartTime) = True Then
                        AddOccurrence(connection, ocurrencesTable, uOccurrence.GetValue(appointmentStartTime))
                    Else
                        ocurrencesTable.Rows.Add(rcalendar.Rows(0)("ItemId"), rcalendar.Rows(0)("Subject"), rcalendar.Rows(0)("Sensitivity"), rcalendar.Rows(0)("Body"), rcalendar.Rows(0)("Categories"), rcalendar.Rows(0)("Importance"),
                                                rcalendar.Rows(0)("IsDraft"), rcalendar.Rows(0)("DateTimeCreated"), rcalendar.Rows(0)("ReminderDueBy"), rcalendar.Rows(0)("ReminderIsSet"), rcalendar.Rows(0)("ReminderMinutesBeforeStart"), appointmentStartTime, appointmentEndTime, rcalendar.Rows(0)("IsAllDayEvent"), rcalendar.Rows(0)("LegacyFreeBusyStatus"), rcalendar.Rows(0)("Location"), rcalendar.Rows(0)("IsMeeting"), rcalendar.Rows(0)("IsCancelled"), rcalendar.Rows(0)("CalendarItemType"), rcalendar.Rows(0)("OrganizerName"), rcalendar.Rows(0)("OrganizerEmailAddress"), rcalendar.Rows(0)("Duration"))
                    End If
                End If
                currentDay = currentDay.AddYears(1)
            End While
        Catch ex As Exception
            LogMessageToFile("AddRelativeYearlyRecurrence. Skipping processing. " & rcalendar.Rows(0)("Subject").ToString & ". " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one occurrence per year on a fixed day of the month, which defaults to the 1st. The
    ''' date is built in the year and month of currentDay, which starts at the first of the
    ''' recurrence start month and steps one year at a time. A count of 3 ends two years after the
    ''' start.
    ''' </summary>
    Private Shared Sub AddAbsoluteYearlyRecurrence(connection As ExchangeConnection, ocurrencesTable As DataTable, rcalendar As DataTable, DeletedItem As ArrayList, uOccurrence As UOccurrenceInfo, occurrenceNumber As Integer, startDate As DateTime, endDate As DateTime)
        Try
            Dim appointmentStartTime As DateTime
            Dim appointmentEndTime As DateTime
            Dim info As New Globalization.CultureInfo("en-US", False)

            Dim InOccurrenceMonthOfYear As String
            Dim InOccurrenceDate As Integer
            appointmentStartTime = Convert.ToDateTime(rcalendar.Rows(0)("Start"))
            appointmentEndTime = Convert.ToDateTime(rcalendar.Rows(0)("End"))
            InOccurrenceMonthOfYear = rcalendar.Rows(0)("Recurrence_Month").ToString()
            InOccurrenceDate = 1
            If IsDBNull(rcalendar.Rows(0)("Recurrence_DayOfMonth")) = False Then InOccurrenceDate = Convert.ToInt32(rcalendar.Rows(0)("Recurrence_DayOfMonth"))

            If occurrenceNumber > 0 Then endDate =
                startDate.AddYears(occurrenceNumber - 1)

            ' Iterating month by month, from RecurrenceStartDate to the RecurrenceEndDate
            Dim currentDay As DateTime = getFirstMonthDate(startDate)
            While currentDay <= endDate
                ' Current day of month:
                Try
                    ' A day that does not exist in that month, such as day 31 in a 30-day month,
                    ' throws here. That year is skipped and the loop moves to the next one.
                    appointmentStartTime = New DateTime(currentDay.Year, currentDay.Month, InOccurrenceDate) + appointmentStartTime.TimeOfDay
                Catch
                    currentDay = currentDay.AddYears(1)
                    Continue While
                End Try
                Try
                    ' Built the same way as the start. If it throws, the previous end value
                    ' remains.
                    appointmentEndTime = New DateTime(currentDay.Year, currentDay.Month, InOccurrenceDate) + appointmentEndTime.TimeOfDay
                Catch
                End Try
                If DeletedItem.Contains(appointmentStartTime) = False Then
                    If uOccurrence.Contains(appointmentStartTime) = True Then
                        AddOccurrence(connection, ocurrencesTable, uOccurrence.GetValue(appointmentStartTime))
                    Else
                        ocurrencesTable.Rows.Add(rcalendar.Rows(0)("ItemId"), rcalendar.Rows(0)("Subject"), rcalendar.Rows(0)("Sensitivity"),
rcalendar.Rows(0)("Body"), rcalendar.Rows(0)("Categories"), rcalendar.Rows(0)("Importance"), rcalendar.Rows(0)("IsDraft"),
rcalendar.Rows(0)("DateTimeCreated"), rcalendar.Rows(0)("ReminderDueBy"), rcalendar.Rows(0)("ReminderIsSet"),
rcalendar.Rows(0)("ReminderMinutesBeforeStart"), appointmentStartTime, appointmentEndTime, rcalendar.Rows(0)("IsAllDayEvent"),
rcalendar.Rows(0)("LegacyFreeBusyStatus"), rcalendar.Rows(0)("Location"), rcalendar.Rows(0)("IsMeeting"), rcalendar.Rows(0)("IsCancelled"), rcalendar.Rows(0)("CalendarItemType"), rcalendar.Rows(0)("OrganizerName"), rcalendar.Rows(0)("OrganizerEmailAddress"), rcalendar.Rows(0)("Duration"))
                    End If
                End If
                currentDay = currentDay.AddYears(1)
            End While
        Catch ex As Exception
            LogMessageToFile("AddAbsoluteYearlyRecurrence. Skipping processing. " & rcalendar.Rows(0)("Subject").ToString & ". " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Columns added by name alone hold strings. Every Rows.Add call in these generators passes
    ''' values by position, so this order must match them.
    ''' </summary>
    Private Shared Function CreateOcurrenceTable() As DataTable
        Dim ocurrencesTable As New DataTable
        ocurrencesTable.Columns.Add("ItemId")
        ocurrencesTable.Columns.Add("Subject")
        ocurrencesTable.Columns.Add("Sensitivity")
        ocurrencesTable.Columns.Add("Body")
        ocurrencesTable.Columns.Add("Categories")
        ocurrencesTable.Columns.Add("Importance")
        ocurrencesTable.Columns.Add("IsDraft")
        ocurrencesTable.Columns.Add("DateTimeCreated")
        ocurrencesTable.Columns.Add("ReminderDueBy")
        ocurrencesTable.Columns.Add("ReminderIsSet")
        ocurrencesTable.Columns.Add("ReminderMinutesBeforeStart")
        ocurrencesTable.Columns.Add("Start")
        ocurrencesTable.Columns.Add("End")
        ocurrencesTable.Columns.Add("IsAllDayEvent")
        ocurrencesTable.Columns.Add("LegacyFreeBusyStatus")
        ocurrencesTable.Columns.Add("Location")
        ocurrencesTable.Columns.Add("IsMeeting")
        ocurrencesTable.Columns.Add("IsCancelled")
        ocurrencesTable.Columns.Add("CalendarItemType")
        ocurrencesTable.Columns.Add("OrganizerName")
        ocurrencesTable.Columns.Add("OrganizerEmailAddress")
        ocurrencesTable.Columns.Add("Duration")


        ocurrencesTable.AcceptChanges()
        Return ocurrencesTable
    End Function

    Private Shared Function getFirstWeekDate(ByVal dayOfWeek As DayOfWeek, ByVal input As DateTime) As DateTime
        ' Returns the first date of the week corresponding to "input".
        ' For example, "firstDayOfWeek" is DayOfWeek.Monday, and "input" is 04/22/2009 (Wednesday), the result will be 04/20/2009.

        Dim dayOfWeekInt As Integer = dayOfWeek
        Dim inputDayOfWeekInt As Integer = input.DayOfWeek

        ' Sunday is 0 in DayOfWeek. When the week starts on Monday, a Sunday input is treated as
        ' day 7, so it goes back six days to the Monday before rather than forward one.
        If (inputDayOfWeekInt = 0 AndAlso dayOfWeekInt = 1) Then inputDayOfWeekInt = 7
        Dim difference As Integer = dayOfWeekInt - inputDayOfWeekInt

        Return input.AddDays(difference)
    End Function

    ''' <summary>
    ''' Midnight on the first of d's month. The monthly and yearly generators step forward from it.
    ''' </summary>
    Private Shared Function getFirstMonthDate(d As DateTime) As DateTime
        Return New DateTime(d.Year, d.Month, 1, 0, 0, 0)
    End Function


    ' Returns this month's Nth occurence of Day
    Public Shared Function NthOf(ByVal CurDate As DateTime, ByVal Occurrence As Integer, ByVal Day As DayOfWeek) As DateTime
        ' Moves to the chosen weekday nearest the start of the month. If that lies before the 1st,
        ' the count is raised by one to make up for it. For example, for Monday in a month
        ' starting on a Wednesday, TempDate is two days before the 1st, so the first Monday is the
        ' 6th.
        Dim StartDate As DateTime = New DateTime(CurDate.Year, CurDate.Month, 1)
        ' First day of month
        Dim TempDate As DateTime = If(StartDate.DayOfWeek = Day, StartDate, StartDate.AddDays(Day - StartDate.DayOfWeek))
        If TempDate < StartDate Then Occurrence += 1
        Return TempDate.AddDays(7 * (Occurrence - 1))
    End Function

    Private Shared Function GetWeekIndex(wIndex As String) As Integer
        ' Unknown text, including an empty string, maps to 1, so an unrecognised index behaves
        ' like first.
        Select Case wIndex.ToLower()
            Case "first"
                Return 1
            Case "second"
                Return 2
            Case "third"
                Return 3
            Case "fourth"
                Return 4
            Case "last"
                Return 5
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Two parallel lists map an original start time to an ItemId. With duplicate keys, the first
    ''' entry wins. GetValue on an absent key throws, which is why every caller checks Contains
    ''' first.
    ''' </summary>
    Public Class UOccurrenceInfo
        Dim keys As List(Of DateTime) = Nothing
        Dim ItemIds As List(Of String) = Nothing

        Public Sub New()
            keys = New List(Of DateTime)
            ItemIds = New List(Of String)
        End Sub

        Public Sub Add(t As DateTime, s As String)
            keys.Add(t)
            ItemIds.Add(s)
        End Sub

        Public Sub Clear()
            keys.Clear()
            ItemIds.Clear()
        End Sub

        Public Function GetValue(t As DateTime) As String
            Dim index As Integer = keys.IndexOf(t)
            Return ItemIds(index)
        End Function

        Public Function Contains(t As DateTime) As Boolean
            Return keys.Contains(t)
        End Function

    End Class

    'Recurrent Events Code End

End Class
End Namespace
