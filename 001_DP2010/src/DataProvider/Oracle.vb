' Loads an Oracle query or table into a DataTable for PowerPoint slides, keeps it current and
' tells listeners when its content changes. Settings arrive through a linefeed-separated tag
' string or through property setters, and most setters only mark the data stale. GetData, Refresh
' and the refresh timer then call OpenData, which runs OpenDataWork and swaps in the new table
' only when it differs from the one already held. OpenDataWork fetches rows with
' System.Data.OracleClient and passes the DataSet through the shared filter, sort, selection and
' cleanup helpers in a set order. GetData, Refresh and the timer handler serialise on _DataLock,
' and with caching on, tables are read from and written to a Cache keyed by GUID, presentation
' file and query ID.
Imports System.Data.OracleClient
Imports System.Collections.Specialized
Imports System.Timers
Imports Microsoft.Win32

Namespace DataProvider
    Public Class Oracle

#Region "Fields"

        Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
        ''' <summary>
        ''' Raised at the start of OpenData, always with the password-masked connection string.
        ''' </summary>
        Public Event LogDebug(ByVal Message As String)
        ''' <summary>
        ''' Raised by OpenData when a changed table arrives and Randomize is off, or by
        ''' RandomizeRows after a shuffle, so a listener gets one push per reload.
        ''' </summary>
        Public Event NewData(ByVal Data As System.Data.DataTable)
        ''' <summary>
        ''' Taken from element 0 of the tag string and passed as part of the cache key on both read
        ''' and write.
        ''' </summary>
        Dim _QueryID As String
        Dim _GUID As String
        Const ccRetries As Integer = 1
        ''' <summary>
        ''' Set by nearly every settings setter and by a forced Refresh; cleared only after OpenData
        ''' finishes a fetch, so GetData reloads while it is True.
        ''' </summary>
        Dim _NeedsRefresh As Boolean = False
        ''' <summary>
        ''' A date far in the past, so the first non-forced Refresh with continuous refresh on
        ''' always finds the data due.
        ''' </summary>
        Dim _LastRefresh As System.DateTime = New System.DateTime(2000, 1, 1)
        ''' <summary>
        ''' Set when OpenData swaps in a changed table and stays True until ResetNewData is called.
        ''' </summary>
        Dim _NewData As Boolean = False
        Dim _ID As Double
        Dim _Name As String
        Dim _Level As enumConnectionLevel
        Dim _Type As enumConnectionTypes
        Dim _PresentationFilename As String = ""
        Dim _ContinuousRefresh As Boolean = True
        ''' <summary>
        ''' In seconds; the timer converts it to milliseconds and Refresh adds it to _LastRefresh.
        ''' </summary>
        Dim _RefreshRate As Double = 60
        Dim _AutoRefresh As Boolean = False
        ''' <summary>
        ''' The current result table; Nothing until the first successful load or cache read, and
        ''' replaced as a whole rather than edited in place.
        ''' </summary>
        Dim _Data As System.Data.DataTable
        Dim _QueryName As String = ""
        Dim _DataSource As String = ""
        Dim _Username As String = ""
        Dim _Password As String = ""
        Dim _TableDirect As Boolean = True
        Dim _SQL As String = ""
        Dim _ServerSideFirstRows As Double
        Dim _AddRowNumbers As Boolean = False
        Dim _DoNotRefreshBetween As Boolean = False
        ''' <summary>
        ''' Both bounds are minutes since midnight, compared in OpenData against Now.Hour * 60 +
        ''' Now.Minute; an end smaller than the begin means the window spans midnight.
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
        ''' Defaults to 30; QueryTimeOut also turns a stored 0 back into 30.
        ''' </summary>
        Dim _QueryTimeout As Integer = 30
        ''' <summary>
        ''' Fixed at construction; enables both the cache read in GetData and the cache write in
        ''' OpenData.
        ''' </summary>
        Dim _UseDataCaching As Boolean
        Dim _Randomize As Boolean
        ''' <summary>
        ''' Passed to SQLUseVariables and FilterDataTable so placeholders in the SQL and the filter
        ''' text are replaced with presentation properties.
        ''' </summary>
        Private _Variables As NameValueCollection
        ''' <summary>
        ''' Declared WithEvents so assigning a new Timer in AutoRefresh hooks _tmrRefresh_Elapsed to
        ''' it automatically.
        ''' </summary>
        Private WithEvents _tmrRefresh As System.Timers.Timer
        ''' <summary>
        ''' Guards _Data and the refresh flags against the timer thread and callers reading or
        ''' reloading at the same time.
        ''' </summary>
        Private ReadOnly _DataLock As New Object

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Only the presentation's full path is kept, for caching and variable lookup; with an
        ''' empty tag every setting keeps its field default.
        ''' </summary>
        Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As NameValueCollection, ByVal Tag As String)

            _PresentationFilename = Presentation.FullName
            _UseDataCaching = UseDataCaching
            _Variables = PresentationProperties
            If Tag <> "" Then
                Me.TagString = Tag
            End If

        End Sub

#End Region

#Region "Properties"

        Public Property Variables As NameValueCollection
            Get
                Return _Variables
            End Get
            Set(value As NameValueCollection)
                _Variables = value
            End Set
        End Property

        ''' <summary>
        ''' Overloads here only distinguishes the declaration; the value is the whole connection
        ''' configuration packed into one vbLf-separated string.
        ''' </summary>
        Public Overloads Property TagString() As String
            Get
                ' Fields are written in a fixed order; booleans are negated before CStr, so True
                ' (numerically -1) becomes "1" and False becomes "0", and SQL and filter text go
                ' through EncodeSQLOneLine, which the setter reverses with DecodeSQLOneLine.
                ' Reading GUID here creates one if none exists yet.
                TagString = CStr(-_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _DataSource & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & CStr(-_TableDirect) & vbLf & EncodeSQLOneLine(_SQL) & vbLf & CStr(-_AddRowNumbers) & vbLf & CStr(-_DoNotRefreshBetween) & vbLf & CStr(_DoNotRefreshBetweenBegin) & vbLf & CStr(_DoNotRefreshBetweenEnd) & vbLf & CStr(-_RemoveHTML) & vbLf & CStr(-_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CStr(-_SpecialRowSelection) & vbLf & CStr(_RowSelectionStartPosition) & vbLf & CStr(_RowSelectionNumberOfRows) & vbLf & CStr(-_RemoveLineFeeds) & vbLf & CStr(-_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CStr(-_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CStr(-_ColumnsRightToLeft) & vbLf & CStr(-_Randomize)
            End Get
            Set(ByVal value As String)
                Dim a As String()
                Dim x As Integer

                ' Split the string on the vbLf character if it is there.
                a = Split(value, vbLf)

                ' Read in all the array elements. Fields are being added over time so make sure an array exists before accessing it.
                _QueryID = a(0)
                ' Element 0 is the query ID and elements 1 to 4 are not read; each line below
                ' increments x before reading, so ContinuousRefresh comes from element 5,
                ' RefreshRate from 6, and so on.
                x = 4
                ' The bound check lets a shorter tag load, keeping defaults for fields past its
                ' end; a present but non-numeric element such as an empty string makes CBool or
                ' CDbl throw InvalidCastException.
                x += 1 : If a.GetUpperBound(0) >= x Then _ContinuousRefresh = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _RefreshRate = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _QueryName = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _DataSource = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _Username = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _Password = EncryptString(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _TableDirect = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _SQL = DecodeSQLOneLine(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _AddRowNumbers = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _DoNotRefreshBetween = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _DoNotRefreshBetweenBegin = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _DoNotRefreshBetweenEnd = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _RemoveHTML = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _SortData = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _SortColumn1 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SortColumn2 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SortColumn3 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SortAD1 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SortAD2 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SortAD3 = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SpecialRowSelection = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _RowSelectionStartPosition = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _RowSelectionNumberOfRows = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _RemoveLineFeeds = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _FilterData = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _FilterString = DecodeSQLOneLine(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _QueryTimeout = CInt(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _ServerSideFirstRows = CDbl(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _GUID = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _SpecialColumnSelection = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _ColumnSelection = a(x)
                x += 1 : If a.GetUpperBound(0) >= x Then _ColumnsRightToLeft = CBool(a(x))
                x += 1 : If a.GetUpperBound(0) >= x Then _Randomize = CBool(a(x))
            End Set
        End Property

        ''' <summary>
        ''' Created on first read and then fixed; because TagString's getter reads it, saving the
        ''' tag stores it, and it keys the cache between sessions.
        ''' </summary>
        Public Property GUID() As String
            Get
                If _GUID Is Nothing Then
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
        ''' Like the other settings setters, changing this only marks the data stale; nothing is
        ''' fetched until GetData, Refresh or the timer runs.
        ''' </summary>
        Public Property RefreshContinuously() As Boolean
            Get
                Return _ContinuousRefresh
            End Get
            Set(ByVal value As Boolean)
                _ContinuousRefresh = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RefreshRate() As Double
            Get
                Return _RefreshRate
            End Get
            Set(ByVal value As Double)
                _RefreshRate = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' Turning this on always replaces the timer, so changing RefreshRate takes effect only
        ''' when AutoRefresh is set again.
        ''' </summary>
        Public Property AutoRefresh() As Boolean
            Get
                Return _AutoRefresh
            End Get
            Set(ByVal value As Boolean)
                _AutoRefresh = value

                ' If this is a viewer then AutoRefresh will be enabled.
                If _AutoRefresh = True Then

                    ' The old timer is stopped and disposed first so two timers never fire
                    ' refreshes for the same connection.
                    If Not _tmrRefresh Is Nothing Then
                        _tmrRefresh.Stop()
                        _tmrRefresh.Dispose()
                    End If
                    _tmrRefresh = New System.Timers.Timer

                    ' DP2010 Refreshrate is in seconds, the timer interval setting is in milliseconds.
                    _tmrRefresh.Interval = _RefreshRate * 1000
                    _tmrRefresh.Start()

                Else
                    ' If there was an old timer then turn that one off now.
                    If Not _tmrRefresh Is Nothing Then
                        ' The timer is stopped but kept; with _AutoRefresh False, the Finally
                        ' block in the Elapsed handler will not restart it.
                        _tmrRefresh.Stop()
                    End If
                End If
            End Set
        End Property

        Public Property DataSource() As String
            Get
                Return _DataSource
            End Get
            Set(ByVal value As String)
                _DataSource = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property Username() As String
            Get
                Return _Username
            End Get
            Set(ByVal value As String)
                _Username = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property TableDirect() As Boolean
            Get
                Return _TableDirect
            End Get
            Set(ByVal value As Boolean)
                _TableDirect = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SQL() As String
            Get
                Return _SQL
            End Get
            Set(ByVal value As String)
                _SQL = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ServerSideFirstRows() As Double
            Get
                Return _ServerSideFirstRows
            End Get
            Set(ByVal value As Double)
                _ServerSideFirstRows = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property AddRowNumbers() As Boolean
            Get
                Return _AddRowNumbers
            End Get
            Set(ByVal value As Boolean)
                _AddRowNumbers = value
                ' Make sure we know we have to refresh.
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
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RemoveLineFeeds() As Boolean
            Get
                Return _RemoveLineFeeds
            End Get
            Set(ByVal value As Boolean)
                _RemoveLineFeeds = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortData() As Boolean
            Get
                Return _SortData
            End Get
            Set(ByVal value As Boolean)
                _SortData = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortColumn1() As String
            Get
                Return _SortColumn1
            End Get
            Set(ByVal value As String)
                _SortColumn1 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortColumn2() As String
            Get
                Return _SortColumn2
            End Get
            Set(ByVal value As String)
                _SortColumn2 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortColumn3() As String
            Get
                Return _SortColumn3
            End Get
            Set(ByVal value As String)
                _SortColumn3 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD1() As String
            Get
                Return _SortAD1
            End Get
            Set(ByVal value As String)
                _SortAD1 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD2() As String
            Get
                Return _SortAD2
            End Get
            Set(ByVal value As String)
                _SortAD2 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD3() As String
            Get
                Return _SortAD3
            End Get
            Set(ByVal value As String)
                _SortAD3 = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SpecialRowSelection() As Boolean
            Get
                Return _SpecialRowSelection
            End Get
            Set(ByVal value As Boolean)
                _SpecialRowSelection = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RowSelectionStartPosition() As Double
            Get
                Return _RowSelectionStartPosition
            End Get
            Set(ByVal value As Double)
                _RowSelectionStartPosition = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RowSelectionNumberOfRows() As Double
            Get
                Return _RowSelectionNumberOfRows
            End Get
            Set(ByVal value As Double)
                _RowSelectionNumberOfRows = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SpecialColumnSelection() As Boolean
            Get
                Return _SpecialColumnSelection
            End Get
            Set(ByVal value As Boolean)
                _SpecialColumnSelection = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ColumnSelection() As String
            Get
                Return _ColumnSelection
            End Get
            Set(ByVal value As String)
                _ColumnSelection = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ColumnsRightToLeft() As Boolean
            Get
                Return _ColumnsRightToLeft
            End Get
            Set(ByVal value As Boolean)
                _ColumnsRightToLeft = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property FilterData() As Boolean
            Get
                Return _FilterData
            End Get
            Set(ByVal value As Boolean)
                _FilterData = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property FilterString() As String
            Get
                Return _FilterString
            End Get
            Set(ByVal value As String)
                _FilterString = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property QueryTimeOut() As Integer
            Get
                ' Comparing an Integer with Nothing compares with 0, so a stored 0 reads back, and
                ' is saved, as 30.
                If _QueryTimeout = Nothing Then _QueryTimeout = 30
                Return _QueryTimeout
            End Get
            Set(ByVal value As Integer)
                _QueryTimeout = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

        Public Property Randomize() As Boolean
            Get
                Return _Randomize
            End Get
            Set(ByVal value As Boolean)
                _Randomize = value
                ' Make sure we know we have to refresh.
                _NeedsRefresh = True
            End Set
        End Property

#End Region

#Region "Methods"

        Public Function ConnectionString() As String    ' Datasource
            Dim a As String

            ' Carries the password in plain form for opening connections; logging uses
            ' ConnectionStringForLogging, which masks it.
            a = "Data Source=" & DataSource & ";User Id=" & Username & ";Password=" & Password & ";"
            ConnectionString = a

        End Function

        Public Function ConnectionStringForLogging() As String   ' Datasource
            Dim a As String

            a = "Data Source=" & DataSource & ";User Id=" & Username & ";Password=###REMOVED###;"
            ConnectionStringForLogging = a

        End Function

        ''' <summary>
        ''' DataSource is checked for Nothing before its length, but Username and Password are
        ''' joined with And, so both lengths are evaluated and a Nothing in either raises
        ''' NullReferenceException.
        ''' </summary>
        Public Function Level1Completed() As Boolean
            ' Is Level 1 completed ? ( Datasource - Username - Password)

            If (
                _DataSource IsNot Nothing AndAlso
                _DataSource.Length > 0 AndAlso
                _Username.Length > 0 And _Password.Length > 0) Then
                Level1Completed = True
            Else
                Level1Completed = False
            End If

        End Function

        ''' <summary>
        ''' Lists objects the user can pick: tables of type USER, qualified as Owner.Table_Name,
        ''' followed by views under their bare name.
        ''' </summary>
        Public Function DataObjects() As List(Of String)
            Dim x As OracleConnection = Nothing
            Try

                Dim d As New List(Of String)
                Dim r As DataRow
                Dim t As New DataTable

                x = New OracleConnection(ConnectionString)
                x.Open()

                LogMessageToFile("Oracle DataObjects " & ConnectionStringForLogging & " ")

                LogMessageToFile("Oracle DataObjects request tables  ")
                ' The OracleClient "Tables" schema collection holds Owner, Table_Name and Type
                ' columns; rows of any other type, such as system tables, are logged but not
                ' offered.
                t = x.GetSchema("Tables")
                For Each r In t.Rows
                    LogMessageToFile("Type|Owner|Table_name " & r.Item("Type").ToString & "|" & r.Item("Owner").ToString & "|" & r.Item("Table_Name").ToString)
                    If (r.Item("Type").ToString.ToUpper = "USER") Then
                        d.Add(r.Item("Owner").ToString & "." & r.Item("Table_Name").ToString)
                    End If
                Next

                LogMessageToFile("Oracle DataObjects request views  ")
                ' Views are added without the owner prefix, unlike tables.
                t = x.GetSchema("Views")
                For Each r In t.Rows
                    LogMessageToFile("View_name " & r.Item("View_Name").ToString)
                    d.Add(r.Item("View_Name").ToString)
                Next

                x.Close()

                Return d

            Catch ex As Exception
                ' Rethrown as a plain Exception carrying only the message, so callers can't catch
                ' provider-specific exception types or see the original stack trace.
                Throw New Exception(ex.Message)
            Finally
                ' Runs on every path; closing an already closed OracleConnection raises no error,
                ' so the earlier Close in the Try is harmless.
                If x IsNot Nothing Then x.Close()
            End Try
        End Function

        ''' <summary>
        ''' Loads the data first if none is held yet, then returns the column names sorted
        ''' alphabetically rather than in query order; this call does not take _DataLock.
        ''' </summary>
        Public Function Columns() As List(Of String)
            Try
                Dim l As New List(Of String)
                Dim c As DataColumn

                If _Data Is Nothing Then
                    ' If OpenData leaves _Data Nothing, for example because the SQL is empty, the
                    ' loop below fails and the error is rethrown as a plain Exception.
                    OpenData()
                End If

                For Each c In _Data.Columns
                    l.Add(c.ColumnName)
                Next
                l.Sort()

                Return l

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Function GetData() As System.Data.DataTable
            ' GetData is called by any PPT slide which needs data.

            ' If caching is turned on and the data is not read, then read the cache data.
            ' If there is no cache data, then the data will need to be refreshed.

            SyncLock _DataLock
            ' The cache is consulted only while no table is held, so it serves the first call
            ' after construction; a table found there clears _NeedsRefresh and skips the database
            ' entirely.
            If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
                Dim d As DataTable
                Dim c As New Cache

                d = c.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)

                If Not d Is Nothing Then
                    _Data = d
                    _NeedsRefresh = False
                End If
            End If

            ' With Randomize on, every reload reshuffles _Data, even when OpenData found the rows
            ' unchanged.
            If _Data Is Nothing Or _NeedsRefresh = True Then
                ' No data, or the data needs to be refreshed.

                ' Also randomizes the rows depending on the settings.
                OpenData()
                If _Randomize = True Then
                    RandomizeRows()
                End If

            End If

            Return _Data
            End SyncLock

        End Function

        ''' <summary>
        ''' Forced always reloads; otherwise a reload happens only when continuous refresh is on and
        ''' the refresh period has passed, or when a setter already flagged the data stale.
        ''' </summary>
        Public Sub Refresh(ByVal Forced As Boolean)

            ' If we receive a request to refresh with Forced then retrieve new data
            ' even though the Refreshrate or queryname have not been changed.
            SyncLock _DataLock

            If Forced = True Then
                _NeedsRefresh = True
            Else
                If _ContinuousRefresh = True Then
                    ' If necessary refresh data
                    If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                        _NeedsRefresh = True
                    End If
                End If
            End If

            ' GetData takes _DataLock again; a Monitor lock can be re-entered by the thread that
            ' already holds it, so this does not deadlock.
            GetData()
            End SyncLock

        End Sub

        ''' <summary>
        ''' Does nothing unless Randomize is on and data exists; failures are only logged, so a bad
        ''' shuffle leaves the previous table in place without raising NewData.
        ''' </summary>
        Public Sub RandomizeRows()
            Try
                ' Randomize the rows.
                If _Randomize = True AndAlso Not _Data Is Nothing Then
                    _Data = RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            Catch ex As Exception
                LogMessageToFile("Randomize rows failed: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Fetches fresh data and replaces _Data only when it differs. It takes no lock itself and
        ''' relies on GetData and the timer handler, which call it inside _DataLock.
        ''' </summary>
        Public Sub OpenData()

            RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging)
            RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging & " | " & _SQL & " | " & _TableDirect.ToString)

            ' The loop body runs once; because x is 1 on that pass, any exception other than
            ' ThreadAbortException is rethrown to the caller.
            For x = 1 To 1

                Try

                    ' Retrieve data.

                    Dim Data As DataTable

                    ' Check if DoNotRefreshBetween is on. 
                    ' If the connection is supposed to sleep then exit this sub.
                    ' Only do this if data has been retrieved before.

                    If _DoNotRefreshBetween = True And Not _Data Is Nothing Then

                        ' Example: a window from 1320 (22:00) to 240 (04:00) at 01:30 gives b1 =
                        ' 90; since the end is smaller, the end becomes 1680 and b1 becomes 1530,
                        ' which lies in 1320..1680, so no refresh. At 12:00, b1 = 720 becomes 2160
                        ' and falls outside.
                        Dim b1 As Double = (Now.Hour * 60) + Now.Minute
                        Dim b2 As Double = DoNotRefreshBetweenBegin
                        Dim b3 As Double = DoNotRefreshBetweenEnd

                        ' If the refresh sleep begins before midnight (e.g. 22:00 - 04:00)
                        If b3 < b2 Then
                            b3 = b3 + 1440
                            If b1 < b2 Then b1 = b1 + 1440
                        End If

                        If b2 <= b1 And b1 <= b3 Then
                            ' Between begin and end, going to sleep.
                            LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                            ' Leaves before _NeedsRefresh and _LastRefresh are updated, so the
                            ' data stays flagged stale and each later call checks the window
                            ' again. The window is skipped while _Data is Nothing, so a first load
                            ' always runs.
                            Exit Sub    ' don't refresh data
                        End If

                    End If

                    LogMessageToFile("OpenData " & _SQL & " " & _TableDirect.ToString)
                    Dim d1 As DataTable
                    ' The previous reference is kept for the comparison below; it may be Nothing
                    ' on the first load.
                    d1 = _Data
                    Data = OpenDataWork(ConnectionString, _SQL, _TableDirect)

                    ' Compare the new data vs the existing data.
                    ' If the data changed we will signal this.
                    ' This is used later on for Refresh on Next Slide.
                    If DataTableModified(d1, Data) Then
                        LogMessageToFile("OpenData " & ConnectionStringForLogging & " new data detected.")
                        _NewData = True
                        ' _Data is replaced only on change; otherwise the old reference is kept,
                        ' which lets the timer handler tell a real update from an unchanged one.
                        _Data = Data

                        ' If data caching is turned on then store the new data for future use.
                        If _UseDataCaching = True Then
                            Dim c As New Cache
                            c.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                        End If

                        ' If the data is to be randomized by rows then don't push the data yet.
                        ' Randomize rows will push the data after it finishes.
                        If _Randomize = False Then
                            RaiseEvent NewData(_Data)
                        End If
                    Else
                        LogMessageToFile("OpenData " & ConnectionStringForLogging & " no updates found.")
                    End If


                    ' Reached only after a fetch that did not throw, so a failed fetch leaves the
                    ' data flagged for reload on the next call.
                    _NeedsRefresh = False
                    _LastRefresh = Now.ToUniversalTime

                Catch ThreadAbortException As System.Threading.ThreadAbortException
                    ' Timeout has occurred - possibly due to server side error.
                    ' Take no action.
                Catch ex As Exception

                    If x = 1 Then
                        Throw ex
                    End If

                    System.Threading.Thread.Sleep(25)
                    Continue For

                End Try

                Exit For

            Next

        End Sub

        ''' <summary>
        ''' Opens a connection, runs either the SQL or a whole-table select, and returns the first
        ''' result table after the configured transformations.
        ''' </summary>
        Private Function OpenDataWork(ByVal connString As String, ByVal sqlText As String, ByVal TableDirect As Boolean) As System.Data.DataTable
            Dim c As OracleConnection = Nothing
            Try

                ' Retrieve data and return in a DataTable array.
                LogMessageToFile("OpenDataWork " & ConnectionStringForLogging())
                LogMessageToFile("OpenDataWork " & sqlText)
                LogMessageToFile("OpenDataWork " & TableDirect.ToString)

                Dim d As New System.Data.DataSet

                ' Check if settings are valid.
                If connString = "" Then Exit Function
                If sqlText = "" Then Exit Function

                c = New OracleConnection(connString)

                c.Open()
                Dim y As New OracleCommand
                y.Connection = c

                If TableDirect = False Then

                    y.CommandType = CommandType.Text

                    ' Allow for variables - backtick (`) replacement.

                    y.CommandText = SQLUseVariables(_PresentationFilename, sqlText, _Variables)
                    LogMessageToFile("OpenDataWork not tabledirect: " & y.CommandText.ToString)

                Else
                    y.CommandType = CommandType.Text

                    ' sqlText is treated as a table or view name, for example OWNER.ORDERS becomes
                    ' SELECT * FROM OWNER.ORDERS.
                    y.CommandText = "SELECT * FROM " & sqlText
                    LogMessageToFile("OpenDataWork  tabledirect: " & y.CommandText.ToString)

                End If

                Dim a As OracleDataAdapter
                a = New OracleDataAdapter(y)
                ' Fill adds the result to the DataSet; only Tables(0) is returned at the end.
                a.Fill(d)

                ' The connection is closed before the local transformations, which need only the
                ' filled DataSet; the Finally closes it again on the error path.
                c.Close()

                ' The order matters: filtering runs before sorting, row and column selection
                ' receive the filtered, sorted set, and the cleanup helpers run last on what
                ' remains.
                If d.Tables.Count > 0 Then
                    d = TextReplacements(d)

                    If _FilterData = True Then
                        d = FilterDataTable(_PresentationFilename, d, _FilterString, _Variables)
                    End If
                    If _SortData = True Then
                        d = SortDataLocal(d, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                    End If
                    If _SpecialRowSelection = True Then
                        d = FilterSpecialRowSelection(d, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                    End If
                    If _SpecialColumnSelection = True Then
                        d = FilterSpecialColumnSelection(d, _ColumnSelection)
                    End If
                    If _AddRowNumbers = True Then
                        d = AddRowNumber(d)
                    End If
                    If _RemoveHTML = True Then
                        d = RemoveHTMLTags(d)
                    End If
                    If _RemoveLineFeeds = True Then
                        d = RemoveLineFeedTags(d)
                    End If

                    ' Marks every row as unchanged so row states left by the transformations don't
                    ' carry into the returned table.
                    d.AcceptChanges()

                    Return d.Tables(0)
                End If

            Catch ThreadAbortException As System.Threading.ThreadAbortException
                ' Timeout has occurred - possibly due to server side error.
                ' Take no action.
            Catch ex As Exception
                ' Provider errors lose their type here as well; OpenData then rethrows this
                ' wrapper.
                Throw New Exception(ex.Message)
            Finally
                If c IsNot Nothing Then c.Close()
            End Try

        End Function

        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the reload runs under
        ''' _DataLock to avoid racing GetData and Refresh.
        ''' </summary>
        Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed

            ' Retrieve data from the data source.
            ' This could either be a Database or a Web source.
            ' This is specific to the child object.

            Try
                SyncLock _DataLock
                    ' Reference comparison: OpenData assigns a new table only when the data
                    ' changed, so an unchanged fetch skips both the shuffle and any NewData push.
                    Dim previousData As DataTable = _Data
                    OpenData()
                    ' Only new data is shuffled; RandomizeRows then pushes it.
                    If _Data IsNot previousData Then RandomizeRows()
                End SyncLock

            Catch ex As Exception
                LogMessageToFile("Timer refresh failed: " & ex.Message)
                Throw New Exception(ex.Message)
            Finally

                ' The timer is restarted only while AutoRefresh is still on, so after Dispose or
                ' after AutoRefresh is turned off a running handler won't revive it.
                If Not _tmrRefresh Is Nothing AndAlso _AutoRefresh = True Then
                    ' Make sure timer doesn't stop after custom web application event (WSS 3.0/MOSS).
                    _tmrRefresh.Start()
                End If
            End Try

        End Sub
        ''' <summary>
        ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
        ''' </summary>
        Public Sub Dispose()
            ' The flag is cleared before disposing so an Elapsed handler already running sees
            ' AutoRefresh off in its Finally block and does not call Start on the disposed timer.
            _AutoRefresh = False
            If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
        End Sub

        ''' <summary>
        ''' Clears the change flag set by OpenData; callers pair this with HasNewData after they
        ''' have acted on a change.
        ''' </summary>
        Public Sub ResetNewData()
            _NewData = False
        End Sub
        ''' <summary>
        ''' Stays True from the first changed load until ResetNewData, however many reloads happen
        ''' in between.
        ''' </summary>
        Public Function HasNewData() As Boolean
            Return _NewData
        End Function
#End Region

    End Class
End Namespace
