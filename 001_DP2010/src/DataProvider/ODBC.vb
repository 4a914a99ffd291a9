' Wraps one ODBC data source for a PowerPoint presentation: it keeps the query settings, loads the
' result into a DataTable, reshapes it and tells listeners when it changes. The settings are saved
' and restored as one line-feed separated string through TagString, and most setters mark the
' loaded data as stale. GetData and Refresh hold _SyncRoot, may first fill _Data from the Cache,
' and call OpenData. OpenData respects a daily quiet window, runs OpenDataWork, and replaces _Data
' only when DataTableModified reports a change. An optional Timers.Timer calls OpenData on a pool
' thread under the same lock, and shuffled tables raise NewData only after the shuffle.
Imports System.Timers
Imports System.Data.Odbc

Namespace DataProvider
Public Class ODBC

    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of every OpenData call with the masked connection string from
    ''' ConnectionStringForLogging, so the password never reaches this event.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Carries the current _Data. OpenData raises it for a changed table unless _Randomize is set;
    ''' in that case RandomizeRows raises it after shuffling, so listeners get the shuffled order.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

    ''' <summary>
    ''' Taken from element 0 of the string given to the TagString setter and passed to the Cache as
    ''' part of the key for this query.
    ''' </summary>
    Dim _QueryID As String
    Dim _GUID As String
    ''' <summary>
    ''' With a value of 1, the loop in OpenData makes one attempt, and the first failure is rethrown
    ''' at once.
    ''' </summary>
    Const ccRetries As Integer = 1
    ''' <summary>
    ''' Set by the setters that change the query or its processing, and by Refresh. GetData reloads
    ''' while it is True, and OpenData clears it after a load.
    ''' </summary>
    Dim _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Kept in UTC to match the Now.ToUniversalTime comparison in Refresh. Because the start value
    ''' lies far in the past, the first unforced Refresh always finds the interval elapsed.
    ''' </summary>
    Dim _LastRefresh As Date = #1/1/2000#
    Dim _NewData As Boolean = False
    Dim _ID As Double
    Dim _Name As String
    Dim _Level As enumConnectionLevel
    Dim _Type As enumConnectionTypes
    Dim _PresentationFilename As String = ""
    Dim _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds: Refresh adds it with AddSeconds, and AutoRefresh multiplies it by 1000 for the
    ''' timer interval.
    ''' </summary>
    Dim _RefreshRate As Double = 60
    Dim _AutoRefresh As Boolean = False
    Dim _Data As DataTable
    Dim _QueryName As String = ""
    Dim _Server As String = ""
    Dim _Username As String = ""
    Dim _Password As String = ""
    Dim _TableDirect As Boolean = True
    Dim _SQL As String = ""
    Dim _ServerSideFirstRows As Double
    Dim _AddRowNumbers As Boolean = False
    Dim _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes since local midnight, compared in OpenData with Hour * 60 + Minute, so 22:00 is
    ''' 1320.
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
    ''' <summary>
    ''' Seconds, handed to OdbcCommand.CommandTimeout. The QueryTimeOut getter turns 0 into 30.
    ''' </summary>
    Dim _QueryTimeout As Integer = 30
    Dim _UseDataCaching As Boolean
    Dim _Randomize As Boolean
    Dim _Variables As Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Declared WithEvents so that _tmrRefresh_Elapsed is wired to whichever timer instance the
    ''' AutoRefresh setter last assigned.
    ''' </summary>
    Private WithEvents _tmrRefresh As Timers.Timer
    ''' <summary>
    ''' A private lock object shared by GetData, Refresh and the timer handler, so only one load of
    ''' _Data runs at a time.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    ''' <summary>
    ''' The presentation's full path is kept for the Cache, variable substitution and filtering. A
    ''' non-empty Tag restores the saved settings through TagString, after _Variables has been set.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Collections.Specialized.NameValueCollection, ByVal Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        If Tag <> "" Then
            Me.TagString = Tag
        End If
    End Sub

    Public Property Variables() As Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property


    ''' <summary>
    ''' The getter writes each Boolean as CInt, which gives -1 for True and 0 for False. The
    ''' setter's implicit conversion turns "-1" back into True and "0" into False.
    ''' </summary>
    Public Property TagString() As String
        Get
            With Me
                ' Reading .GUID here creates and stores a new GUID when none exists yet, so saving
                ' the settings also fixes this object's cache identity.
                Dim strOut As String =
                    CInt(._ContinuousRefresh) & vbLf _
                    & ._RefreshRate.ToString() & vbLf _
                    & ._QueryName & vbLf _
                    & ._Server & vbLf _
                    & ._Username & vbLf _
                    & EncryptString(._Password) & vbLf _
                    & CInt(._TableDirect) & vbLf _
                    & EncodeSQLOneLine(._SQL) & vbLf _
                    & CInt(._AddRowNumbers) & vbLf _
                    & CInt(._DoNotRefreshBetween) & vbLf _
                    & ._DoNotRefreshBetweenBegin & vbLf _
                    & ._DoNotRefreshBetweenEnd & vbLf _
                    & CInt(._RemoveHTML) & vbLf _
                    & CInt(._SortData) & vbLf _
                    & ._SortColumn1 & vbLf _
                    & ._SortColumn2 & vbLf _
                    & ._SortColumn3 & vbLf _
                    & ._SortAD1 & vbLf _
                    & ._SortAD2 & vbLf _
                    & ._SortAD3 & vbLf _
                    & CInt(._SpecialRowSelection) & vbLf _
                    & ._RowSelectionStartPosition & vbLf _
                    & ._RowSelectionNumberOfRows & vbLf _
                    & CInt(._RemoveLineFeeds) & vbLf _
                    & CInt(._FilterData) & vbLf _
                    & EncodeSQLOneLine(._FilterString) & vbLf _
                    & ._QueryTimeout & vbLf _
                    & ._ServerSideFirstRows & vbLf _
                    & .GUID & vbLf _
                    & CInt(._SpecialColumnSelection) & vbLf _
                    & ._ColumnSelection & vbLf _
                    & CInt(._ColumnsRightToLeft) & vbLf _
                    & CInt(._Randomize)
                Return strOut
            End With
        End Get
        Set(ByVal value As String)
            With Me
                ' Element 0 is taken as the query id. Elements 1 to 4 are not read, and settings
                ' start at index 5, in the same order the getter writes them.
                Dim strAr() As String = Split(value, vbLf)
                _QueryID = strAr(0)
                ' The counter starts at 4 and is increased before each read. Every read checks
                ' GetUpperBound first, so a shorter string leaves the later fields at their
                ' current values instead of failing.
                Dim iCount As Integer = 4
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._ContinuousRefresh = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._RefreshRate = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._QueryName = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._Server = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._Username = strAr(iCount)
                iCount += 1
                ' The stored text goes through EncryptString, the same call the getter applies
                ' when it writes the password.
                If strAr.GetUpperBound(0) >= iCount Then ._Password = EncryptString(strAr(iCount))
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._TableDirect = strAr(iCount)
                iCount += 1
                ' SQL and FilterString go through EncodeSQLOneLine and DecodeSQLOneLine, so a
                ' statement that spans several lines fits in one element of the line-feed
                ' separated string.
                If strAr.GetUpperBound(0) >= iCount Then ._SQL = DecodeSQLOneLine(strAr(iCount))
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._AddRowNumbers = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._DoNotRefreshBetween = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._DoNotRefreshBetweenBegin = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._DoNotRefreshBetweenEnd = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._RemoveHTML = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortData = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortColumn1 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortColumn2 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortColumn3 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortAD1 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortAD2 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SortAD3 = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SpecialRowSelection = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._RowSelectionStartPosition = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._RowSelectionNumberOfRows = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._RemoveLineFeeds = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._FilterData = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._FilterString = DecodeSQLOneLine(strAr(iCount))
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._QueryTimeout = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._ServerSideFirstRows = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then Me._GUID = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._SpecialColumnSelection = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._ColumnSelection = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._ColumnsRightToLeft = strAr(iCount)
                iCount += 1
                If strAr.GetUpperBound(0) >= iCount Then ._Randomize = strAr(iCount)
            End With
        End Set
    End Property

    ''' <summary>
    ''' Created on first read, then kept. The Cache calls in GetData and OpenData use it as the
    ''' identity of this connection.
    ''' </summary>
    Public Property GUID() As String
        Get
            If Me._GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If

            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            Return _QueryName
        End Get
        Set(ByVal value As String)
            _QueryName = value
        End Set
    End Property

    Public Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal value As String)
            _PresentationFilename = value
        End Set
    End Property

    ''' <summary>
    ''' This setter and every setter after it, apart from AutoRefresh, set _NeedsRefresh. The next
    ''' GetData call then reloads, even after a cache hit.
    ''' </summary>
    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal value As Boolean)
            _ContinuousRefresh = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal value As Boolean)
            ' The timer is built from the current _RefreshRate, so a later change to RefreshRate
            ' only affects the interval once AutoRefresh is set True again. For example, 60
            ' seconds gives 60000 ms.
            _AutoRefresh = value

            If _AutoRefresh Then
                ' Any earlier timer is disposed before a new one is assigned, so only one timer
                ' drives _tmrRefresh_Elapsed.
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    ' Turning auto refresh off only stops the timer. It is kept until the next
                    ' True assignment or until Dispose.
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal value As String)
            _Server = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property TableDirect() As Boolean
        Get
            Return _TableDirect
        End Get
        Set(ByVal value As Boolean)
            _TableDirect = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal value As String)
            _SQL = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(ByVal value As Double)
            _ServerSideFirstRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(ByVal value As Boolean)
            _AddRowNumbers = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal value As Boolean)
            _DoNotRefreshBetween = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenBegin = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenEnd = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(ByVal value As Boolean)
            _RemoveHTML = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(ByVal value As Boolean)
            _RemoveLineFeeds = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal value As Boolean)
            _SortData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal value As String)
            _SortColumn1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal value As String)
            _SortColumn2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal value As String)
            _SortColumn3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal value As String)
            _SortAD1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal value As String)
            _SortAD2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal value As String)
            _SortAD3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal value As Boolean)
            _SpecialRowSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal value As Double)
            _RowSelectionStartPosition = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal value As Double)
            _RowSelectionNumberOfRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal value As Boolean)
            _SpecialColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(ByVal value As String)
            _ColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(ByVal value As Boolean)
            _ColumnsRightToLeft = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(ByVal value As Boolean)
            _FilterData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' A stored 0 is replaced by the 30-second default here, and the replacement is written
            ' back to the field.
            If Me._QueryTimeout = 0 Then
                Me._QueryTimeout = 30
            End If
            Return _QueryTimeout
        End Get
        Set(ByVal value As Integer)
            _QueryTimeout = value
            _NeedsRefresh = True
        End Set
    End Property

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
    ''' Builds a DSN-based ODBC string from Server, Username and Password. OpenData, OpenDataWork
    ''' and DataObjects use it for every connection.
    ''' </summary>
    Public Function ConnectionString() As String
        Dim strAns As String

        ' Wrapping the password in braces keeps a ";" inside it from ending the Pwd value in
        ' the ODBC connection string.
        If Me.Password.Contains(";") Then
            strAns = "DSN=" & Me.Server & ";Uid=" & Me.Username & ";Pwd={" & Me.Password & "};"
        Else
            strAns = "DSN=" & Me.Server & ";Uid=" & Me.Username & ";Pwd=" & Me.Password & ";"
        End If

        Return strAns
    End Function

    ''' <summary>
    ''' The same layout as ConnectionString, with the password replaced by a fixed marker, for log
    ''' messages and the LogDebug event.
    ''' </summary>
    Public Function ConnectionStringForLogging() As String
        Dim strAns As String = "DSN=" & Me.Server & ";Uid=" & Me.Username & ";Pwd=###REMOVED###;"
        Return strAns
    End Function

    ''' <summary>
    ''' Lists the names of the tables in the data source. Drivers report the name column under
    ''' different names, so both spellings are tried.
    ''' </summary>
    Public Function DataObjects() As List(Of String)
        Dim con As OdbcConnection = Nothing
        Try
            Dim ansAr As New List(Of String)
            Dim dtTables As New DataTable

            con = New OdbcConnection(Me.ConnectionString)
            con.Open()
            ' GetSchema("tables") returns one row per table. Its column layout depends on the ODBC
            ' driver.
            dtTables = con.GetSchema("tables")

            If dtTables.Columns.Contains("Table_Name") Then
                For Each dr As DataRow In dtTables.Rows
                    ansAr.Add(dr("Table_Name").ToString)
                Next
            ElseIf dtTables.Columns.Contains("TABLENAME") Then
                For Each dr As DataRow In dtTables.Rows
                    ansAr.Add(dr("TABLENAME").ToString)
                Next
            Else
                ' When neither column exists, the schema's column names are written to the log and
                ' an empty list is returned.
                LogMessageToFile("Column Table_Name, nor tablename is not in columns list. ")
                LogMessageToFile("Number of columns in schema: " & dtTables.Columns.Count)
                For Each dc As DataColumn In dtTables.Columns
                    LogMessageToFile("Schema column:  " & dc.ColumnName)
                Next
            End If

            con.Close()

            Return ansAr
        Catch ex As Exception
            ' Any failure comes back as a plain Exception that keeps only the message. The Finally
            ' block closes the connection in both cases.
            Throw New Exception(ex.Message)
        Finally
            If con IsNot Nothing Then con.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the column names of the loaded table, sorted alphabetically. When no table is loaded
    ''' it calls OpenData directly, without GetData's lock or cache lookup.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim ansAr As New List(Of String)

            ' If OpenData leaves _Data at Nothing, for example because SQL is empty, the loop
            ' below raises an error. The catch rethrows it with the same message.
            If _Data Is Nothing Then OpenData()

            For Each ci As DataColumn In _Data.Columns
                ansAr.Add(ci.ColumnName)
            Next

            ansAr.Sort()

            Return ansAr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Shuffles the loaded table only when _Randomize is set and data exists, then raises NewData
    ''' with the new order. Failures are logged, not thrown.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
            If Me._Randomize Then
                If _Data IsNot Nothing Then
                    Me._Data = RandomizeDataTable(Me._Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub

    Public Function GetData() As DataTable
        ' GetData can be called from Refresh, which already holds this lock. Monitor locks are
        ' re-entrant, so the nested SyncLock does not block.
        SyncLock _SyncRoot

        ' The cache is checked only while no table is loaded, caching is on and continuous refresh
        ' is set. A hit clears _NeedsRefresh so that the cached table is returned without querying
        ' the source.
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim ca As New Cache
            Dim dtCache As DataTable = ca.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If dtCache IsNot Nothing Then
                _Data = dtCache
                _NeedsRefresh = False
            End If
        End If

        ' This reloads when there is still no table, or when a setter or Refresh has flagged a
        ' change.
        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()

            ' The table is shuffled again after every load attempt while _Randomize is set,
            ' whether or not OpenData replaced it.
            If Me._Randomize Then
                Me.RandomizeRows()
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
                ' With RefreshRate 60 and a last load at 10:00:00 UTC, a call at 10:00:30 sets
                ' nothing. A call at 10:01:01 sets the flag.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        GetData()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reports whether the first step of setup is done, which here means only that Server is
    ''' non-empty.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If _Server IsNot Nothing AndAlso _Server.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the query result and replaces _Data only when it differs from the current table. It
    ''' updates the flags, the cache and the listeners to match.
    ''' </summary>
    Public Sub OpenData()
        RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging)

        For iLoop As Integer = 1 To ccRetries
            Try
                ' The quiet window applies only once a table exists, so the first load always
                ' runs, even inside the window.
                If _DoNotRefreshBetween And _Data IsNot Nothing Then
                    ' Local time in minutes since midnight. For example, 14:35 gives 875.
                    Dim dtmNow As Double = (Now.Hour * 60) + Now.Minute
                    Dim dtmBegin As Double = DoNotRefreshBetweenBegin
                    Dim dtmEnd As Double = DoNotRefreshBetweenEnd

                    ' An End earlier than Begin means the window runs past midnight, so 1440
                    ' minutes are added to End. For example, Begin 1320 and End 360 give End 1800.
                    ' A dtmNow before Begin is then shifted by 1440 as well.
                    If dtmEnd < dtmBegin Then
                        dtmEnd += 1440
                        ' With the window 1320 to 1800, a time of 02:00 gives 120, which is moved
                        ' to 1560 and falls inside. A time of 12:00 gives 720, which becomes 2160
                        ' and falls outside.
                        If dtmNow < dtmBegin Then dtmNow += 1440
                    End If

                    If dtmBegin <= dtmNow And dtmNow <= dtmEnd Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here keeps _NeedsRefresh and _LastRefresh unchanged, so the next
                        ' GetData or Refresh call tries again.
                        Exit Sub
                    End If
                End If

                LogMessageToFile("OpenData " & Me._SQL & " " & Me._TableDirect.ToString)
                Dim dtOld As DataTable = _Data
                Dim dtNew As DataTable
                Try
                    dtNew = OpenDataWork(ConnectionString, Me._SQL, Me._TableDirect)
                Catch ex As Exception
                    ' When an error message mentions Oracle, the query is tried once more as free
                    ' text, SELECT * FROM followed by the SQL setting. That text then goes through
                    ' variable substitution in OpenDataWork.
                    If ex.Message.ToUpper.Contains("ORACLE") Then
                        Try
                            dtNew = OpenDataWork(ConnectionString, "SELECT * FROM " & Me._SQL, False)
                        Catch ex1 As Exception
                            Throw ex1
                        End Try
                    Else
                        Throw ex
                    End If
                End Try

                ' DataTableModified decides whether anything reaches listeners. An unchanged
                ' result keeps the existing table object, so handlers that compare references see
                ' no change.
                If DataTableModified(dtOld, dtNew) Then
                    LogMessageToFile("OpenData " & ConnectionStringForLogging & " new data detected.")
                    ' _NewData stays True until ResetNewData is called, so a poller can see a
                    ' change even if it missed the NewData event.
                    _NewData = True
                    _Data = dtNew
                    If _UseDataCaching Then
                        Dim ca As New Cache
                        ' Only changed tables are written to the cache. GetData reads them back
                        ' under the same GUID, file and query id.
                        ca.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If
                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & ConnectionStringForLogging & " no updates found.")
                End If

                ' The flag is cleared and the time is stamped after every completed load, even
                ' when nothing changed. This restarts the interval that Refresh checks.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' Because ccRetries is 1, this branch is taken on the first failure. The Sleep and
                ' Continue path runs only if the count is raised.
                If iLoop = ccRetries Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25)
                    Continue For
                End If
            End Try
            Exit For
        Next
    End Sub


    ''' <summary>
    ''' Runs the query and applies every enabled transformation to the result. It returns the first
    ''' table, or Nothing when the connection string or SQL is empty, or when no table comes back.
    ''' </summary>
    Private Function OpenDataWork(ByVal connectionstring As String, ByVal sql As String, ByVal TableDirect As Boolean) As DataTable
        Dim con As OdbcConnection = Nothing
        Try
            Dim dsData As New DataSet

            If If(connectionstring, "") <> "" Then
                If If(sql, "") <> "" Then
                    con = New OdbcConnection(connectionstring)
                    con.Open()
                    Dim cmd As New OdbcCommand
                    cmd.Connection = con

                    ' Uses the QueryTimeOut property rather than the field, so a stored 0 becomes
                    ' 30 seconds.
                    cmd.CommandTimeout = Me.QueryTimeOut
                    If Not TableDirect Then
                        cmd.CommandType = CommandType.Text
                        ' Free-text SQL first has the presentation variables substituted by
                        ' SQLUseVariables.
                        cmd.CommandText = SQLUseVariables(Me._PresentationFilename, sql, Me._Variables, enumConnectionTypes.None)
                    Else
                        cmd.CommandType = CommandType.Text
                        ' In table-direct mode the setting is a table name. "Orders" becomes
                        ' SELECT * FROM Orders, and "Order Details" is wrapped in brackets because
                        ' of the space.
                        If InStr(sql, " ") = 0 Then
                            cmd.CommandText = "SELECT * FROM " & sql
                        Else
                            cmd.CommandText = "SELECT * FROM [" & sql & "]"
                        End If
                    End If

                    Dim da As New OdbcDataAdapter(cmd)
                    da.Fill(dsData)

                    con.Close()

                    If dsData.Tables.Count > 0 Then
                        ' The order of these steps matters. Filtering and sorting come before the
                        ' row selection, so the start position counts rows in sorted order. Row
                        ' numbers are added after the row and column selections, so they number
                        ' the rows that remain.
                        dsData = TextReplacements(dsData)

                        If _FilterData Then dsData = FilterDataTable(_PresentationFilename, dsData, _FilterString, _Variables)
                        If _SortData Then dsData = SortDataLocal(dsData, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                        If _SpecialRowSelection Then dsData = FilterSpecialRowSelection(dsData, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                        If _SpecialColumnSelection Then dsData = FilterSpecialColumnSelection(dsData, _ColumnSelection)
                        If _AddRowNumbers Then dsData = AddRowNumber(dsData)
                        If _RemoveHTML Then dsData = RemoveHTMLTags(dsData)
                        If _RemoveLineFeeds Then dsData = RemoveLineFeedTags(dsData)

                        ' AcceptChanges marks every row as unchanged after the transformations, so
                        ' the returned table carries no pending row states.
                        dsData.AcceptChanges()

                        Return dsData.Tables(0)
                    End If
                End If
            End If

            Return Nothing
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Only the message is kept. OpenData's Oracle fallback looks for the word in this
            ' message.
            Throw New Exception(ex.Message)
        Finally
            ' The connection was already closed after Fill. This close covers the case where an
            ' exception is thrown before that point.
            If con IsNot Nothing Then con.Close()
        End Try
    End Function

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. The load holds _SyncRoot, so
    ''' GetData and Refresh on other threads wait for it. The .NET Framework timer swallows
    ''' exceptions thrown from this handler.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            SyncLock _SyncRoot
                ' The table is kept before the load so that a shuffle happens only when OpenData
                ' has replaced it. An unchanged result is not reshuffled on each tick.
                Dim dtBefore As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot dtBefore Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timer refresh failed: " & ex.Message)
            ' The failure is logged first, because the exception then leaves the timer callback.
            Throw New Exception(ex.Message)
        Finally
            If _tmrRefresh IsNot Nothing Then
                ' The timer restarts only while auto refresh is on. Dispose clears _AutoRefresh
                ' first, so a tick that is already running does not start it again.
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
        ' _AutoRefresh is cleared before the timer is disposed, so the Finally block of a handler
        ' that is still running does not call Start.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Acknowledges the change that HasNewData reports. The flag is set again only when OpenData
    ''' stores a changed table.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    ''' <summary>
    ''' True from the first changed table stored by OpenData until ResetNewData is called. An
    ''' unchanged reload leaves it as it is.
    ''' </summary>
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

End Class
End Namespace
