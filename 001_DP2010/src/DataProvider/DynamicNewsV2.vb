' Loads a news feed through the CData RSS provider into a DataTable, reshapes it, and hands it to
' callers and to NewData listeners. Settings are private fields. Property setters change them and
' mark the data stale. TagString reads or writes them all at once as one line-feed separated
' string. GetData returns the held table, first trying Cache when caching and continuous refresh
' are on, and calls OpenData when there is no table or it is stale. Refresh and the AutoRefresh
' timer also lead to OpenData. OpenData runs _GetRSS and then PostProcessing, and GetData, Refresh
' and the timer handler hold _SyncRoot while doing so.
Option Explicit On
Imports DP2010.DataProvider
Imports DP2010.Common
Imports System.Xml
Imports System.Net
Imports System.Timers

Namespace DataProvider
Public Class DynamicNewsV2
    Private _QueryID As String
    Private _GUID As String
    Public Event LogEvent(Type As EventLogEntryType, Message As String)
    Public Event LogDebug(Message As String)

    ''' <summary>
    ''' OpenData raises this when it stores a changed table and Randomize is off. With Randomize on,
    ''' it leaves the event to RandomizeRows, so listeners receive the shuffled table rather than
    ''' the feed order.
    ''' </summary>
    Public Event NewData(Data As DataTable)
    ''' <summary>
    ''' With one attempt, the loop in OpenData runs once and an error is rethrown at once, so the
    ''' sleep-and-continue branch there does not run.
    ''' </summary>
    Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by nearly every setter and by a forced or overdue Refresh. Cleared by a completed
    ''' OpenData pass or by a cache hit in GetData.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' UTC time of the last completed OpenData pass. The early start value makes the first
    ''' time-based check in Refresh find the interval already passed.
    ''' </summary>
    Private _LastRefresh As DateTime = New DateTime(2000, 1, 1)
    ''' <summary>
    ''' Raised to True by OpenData when it stores a changed table. Only ResetNewData lowers it
    ''' again, so a caller polls HasNewData and then resets it.
    ''' </summary>
    Private _NewData As Boolean = False
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between refreshes. Refresh adds it with AddSeconds, and AutoRefresh multiplies it by
    ''' 1000 for the timer, so 60 gives an interval of 60000 ms.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    Private _Data As DataTable
    Private _QueryName As String = ""
    Private _RSSFeed As String = ""
    Private _UseArticlesWithPicturesOnly As Boolean
    Private _RemoveUnexistingImages As Boolean
    Private _LimitRows As Boolean
    ''' <summary>
    ''' Held as a Double, exposed as an Integer through MaximumNumberOfRows and written into
    ''' TagString as a number.
    ''' </summary>
    Private _MaxRows As Double = 0
    Private _DownloadImagesLocally As Boolean
    Private _RemoveHTML As Boolean = True
    Private _RemoveLineFeeds As Boolean = False
    Private _UseProxy As Boolean = False
    Private _ProxyServer As String = ""
    Private _ProxyPort As String = ""
    Private _ProxyUsername As String = ""
    Private _ProxyPassword As String = ""
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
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
    ''' <summary>
    ''' Sent to the provider as the timeout= part of the connection string. QueryTimeOut turns a
    ''' stored 0 back into 30.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    ''' <summary>
    ''' Only the presentation constructor sets this. With the parameterless constructor it stays
    ''' False, so neither GetData nor OpenData touches Cache.
    ''' </summary>
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean
    ''' <summary>
    ''' Passed with the presentation file name and the filter text to FilterDataTable. Changing it
    ''' does not mark the data stale.
    ''' </summary>
    Private _Variables As Specialized.NameValueCollection

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The presentation's full name keys the cache entries and goes to the filter step. The tag is
    ''' applied last and only when it is non-empty, so an empty tag leaves every field at its
    ''' default.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Specialized.NameValueCollection, ByVal Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        If Not Tag = "" Then Me.TagString = Tag
    End Sub

    Public Property Variables As Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property


    ''' <summary>
    ''' Serializes settings in a fixed order. Booleans go through CInt, so True is written as -1 and
    ''' False as 0, which CBool reads back. The password goes through EncryptString, and the filter
    ''' through EncodeSQLOneLine so it cannot break the line-feed separation.
    ''' </summary>
    Public Property TagString As String
        Get
            ' Reading GUID here creates and stores a new identifier if none exists yet, so
            ' serializing a fresh object fixes its cache identity.
            Return CInt(_ContinuousRefresh) & ControlChars.Lf & _RefreshRate.ToString() & ControlChars.Lf & _QueryName & ControlChars.Lf & _RSSFeed & ControlChars.Lf & CInt(_UseArticlesWithPicturesOnly) & ControlChars.Lf & CInt(_RemoveUnexistingImages) & ControlChars.Lf & CInt(_LimitRows) & ControlChars.Lf & _MaxRows & ControlChars.Lf & CInt(_RemoveHTML) & ControlChars.Lf & CInt(_UseProxy) & ControlChars.Lf & _ProxyServer & ControlChars.Lf & _ProxyPort & ControlChars.Lf & _ProxyUsername & ControlChars.Lf & EncryptString(_ProxyPassword) & ControlChars.Lf & CInt(_AddRowNumbers) & ControlChars.Lf & CInt(_DoNotRefreshBetween) & ControlChars.Lf & _DoNotRefreshBetweenBegin & ControlChars.Lf & _DoNotRefreshBetweenEnd & ControlChars.Lf & CInt(_SortData) & ControlChars.Lf & _SortColumn1 & ControlChars.Lf & _SortColumn2 & ControlChars.Lf & _SortColumn3 & ControlChars.Lf & _SortAD1 & ControlChars.Lf & _SortAD2 & ControlChars.Lf & _SortAD3 & ControlChars.Lf & CInt(_SpecialRowSelection) & ControlChars.Lf & _RowSelectionStartPosition & ControlChars.Lf & _RowSelectionNumberOfRows & ControlChars.Lf & CInt(_RemoveLineFeeds) & ControlChars.Lf & CInt(_FilterData) & ControlChars.Lf & EncodeSQLOneLine(_FilterString) & ControlChars.Lf & _QueryTimeout & ControlChars.Lf & _ServerSideFirstRows & ControlChars.Lf & GUID & ControlChars.Lf & CInt(_SpecialColumnSelection) & ControlChars.Lf & _ColumnSelection & ControlChars.Lf & CInt(_ColumnsRightToLeft) & ControlChars.Lf & CInt(_DownloadImagesLocally) & ControlChars.Lf & CInt(_Randomize)
        End Get
        Set(value As String)
            ' The first element becomes _QueryID, elements 1 to 4 are not read, and settings are
            ' taken from index 5 on. Each assignment runs only when the string has that many
            ' elements, so a short string leaves the remaining fields unchanged. Fields are
            ' written directly, so _NeedsRefresh is not set. A malformed value, such as
            ' non-numeric text for a Double, throws from CDbl or CBool after the earlier fields
            ' have already been assigned.
            Dim s() As String = Split(value, ControlChars.Lf)
            _QueryID = s(0)
            Dim pos As Integer = 4
            pos += 1 'ContinuousRefresh
            If s.GetUpperBound(0) >= pos Then Me._ContinuousRefresh = CBool(s(pos))
            pos += 1 ' Refresh rate
            If s.GetUpperBound(0) >= pos Then Me._RefreshRate = CDbl(s(pos))
            pos += 1 ' Query name
            If s.GetUpperBound(0) >= pos Then Me._QueryName = CStr(s(pos))
            pos += 1 ' RSSFeed
            If s.GetUpperBound(0) >= pos Then Me._RSSFeed = CStr(s(pos))
            pos += 1 ' UseArticlesWithPicturesOnly
            If s.GetUpperBound(0) >= pos Then Me._UseArticlesWithPicturesOnly = CBool(s(pos))
            pos += 1 ' RemoveUnexistingImages
            If s.GetUpperBound(0) >= pos Then Me._RemoveUnexistingImages = CBool(s(pos))
            pos += 1 ' LimitRows
            If s.GetUpperBound(0) >= pos Then Me._LimitRows = CBool(s(pos))
            pos += 1 ' MaxRows
            If s.GetUpperBound(0) >= pos Then Me._MaxRows = CDbl(s(pos))
            pos += 1 ' Remove HTML Tags
            If s.GetUpperBound(0) >= pos Then Me._RemoveHTML = CBool(s(pos))
            pos += 1 ' Use proxy
            If s.GetUpperBound(0) >= pos Then Me._UseProxy = CBool(s(pos))
            pos += 1 ' Proxy server
            If s.GetUpperBound(0) >= pos Then Me._ProxyServer = CStr(s(pos))
            pos += 1 ' Proxy port
            If s.GetUpperBound(0) >= pos Then Me._ProxyPort = CStr(s(pos))
            pos += 1 ' Proxy username
            If s.GetUpperBound(0) >= pos Then Me._ProxyUsername = CStr(s(pos))
            pos += 1 ' Proxy password
            If s.GetUpperBound(0) >= pos Then Me._ProxyPassword = EncryptString(s(pos))
            pos += 1 ' Add row numbers
            If s.GetUpperBound(0) >= pos Then Me._AddRowNumbers = CBool(s(pos))
            pos += 1
            If s.GetUpperBound(0) >= pos Then Me._DoNotRefreshBetween = CBool(s(pos))
            pos += 1
            If s.GetUpperBound(0) >= pos Then Me._DoNotRefreshBetweenBegin = CDbl(s(pos))
            pos += 1
            If s.GetUpperBound(0) >= pos Then Me._DoNotRefreshBetweenEnd = CDbl(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortData = CBool(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortColumn1 = CStr(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortColumn2 = CStr(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortColumn3 = CStr(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortAD1 = CStr(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortAD2 = CStr(s(pos))
            pos += 1 ' Sort Data
            If s.GetUpperBound(0) >= pos Then Me._SortAD3 = CStr(s(pos))
            pos += 1 ' Special row selection
            If s.GetUpperBound(0) >= pos Then Me._SpecialRowSelection = CBool(s(pos))
            pos += 1
            If s.GetUpperBound(0) >= pos Then Me._RowSelectionStartPosition = CDbl(s(pos))
            pos += 1
            If s.GetUpperBound(0) >= pos Then Me._RowSelectionNumberOfRows = CDbl(s(pos))
            pos += 1 ' RemoveLineFeeds
            If s.GetUpperBound(0) >= pos Then Me._RemoveLineFeeds = CBool(s(pos))
            pos += 1 ' Filter Data
            If s.GetUpperBound(0) >= pos Then Me._FilterData = CBool(s(pos))
            pos += 1 ' Filter Data
            If s.GetUpperBound(0) >= pos Then Me._FilterString = DecodeSQLOneLine(s(pos))
            pos += 1 ' Query Timeout
            If s.GetUpperBound(0) >= pos Then Me._QueryTimeout = CInt(s(pos))
            pos += 1 ' Server side first rows
            If s.GetUpperBound(0) >= pos Then Me._ServerSideFirstRows = CDbl(s(pos))
            pos += 1 ' Data Unique ID
            ' This value becomes the GUID used as the cache key in GetData and OpenData.
            If s.GetUpperBound(0) >= pos Then Me._GUID = CStr(s(pos))
            pos += 1 ' Special column selection
            If s.GetUpperBound(0) >= pos Then Me._SpecialColumnSelection = CBool(s(pos))
            pos += 1 ' Column selection
            If s.GetUpperBound(0) >= pos Then Me._ColumnSelection = CStr(s(pos))
            pos += 1 ' Columns right to left
            If s.GetUpperBound(0) >= pos Then Me._ColumnsRightToLeft = CBool(s(pos))
            pos += 1 ' Download images locally
            If s.GetUpperBound(0) >= pos Then Me._DownloadImagesLocally = CBool(s(pos))
            pos += 1 ' Randomize
            If s.GetUpperBound(0) >= pos Then Me._Randomize = CBool(s(pos))

        End Set
    End Property

    ''' <summary>
    ''' Created lazily on the first read and then kept, so every later read and every cache call
    ''' uses the same value unless TagString or this setter replaces it.
    ''' </summary>
    Public Property GUID() As String
        Get
            If Me._GUID Is Nothing Then Me._GUID = System.Guid.NewGuid.ToString
            Return Me._GUID
        End Get
        Set(ByVal value As String)
            Me._GUID = value
        End Set
    End Property

    Public Property QueryName As String
        Get
            Return _QueryName
        End Get
        Set(value As String)
            _QueryName = value
        End Set
    End Property

    ''' <summary>
    ''' Not marked stale when changed, although the cache key and the filter step both use this
    ''' name.
    ''' </summary>
    Property PresentationFilename As String
        Get
            PresentationFilename = _PresentationFilename
        End Get
        Set(value As String)
            _PresentationFilename = value
        End Set
    End Property

    ''' <summary>
    ''' Also gates the cache read in GetData and the time check in Refresh. With it off, Refresh
    ''' only reloads when forced or when a setter has already flagged a change.
    ''' </summary>
    Property RefreshContinuously As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(value As Boolean)
            _ContinuousRefresh = value
            _NeedsRefresh = True
        End Set
    End Property

    Property RefreshRate As Double
        Get
            Return _RefreshRate
        End Get
        Set(value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Turning on disposes any previous timer and starts a new one, using the rate current at that
    ''' moment. A later RefreshRate change does not reach a running timer until AutoRefresh is set
    ''' True again. A rate of 0 or less makes the Interval assignment throw.
    ''' </summary>
    Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            _AutoRefresh = value
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                ' Turning off a timer that was never created does nothing. Otherwise the timer is
                ' only stopped, and turning it on again replaces it.
                If _tmrRefresh Is Nothing Then Exit Property
                _tmrRefresh.Stop()
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets the Handles clause on _tmrRefresh_Elapsed attach to whichever timer object
    ''' this field holds.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' Refresh takes this lock and then calls GetData, which takes it again. SyncLock is re-entrant
    ''' on the same thread, so this does not deadlock.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    ''' <summary>
    ''' A new address marks the data stale, so the next GetData or overdue Refresh fetches from it.
    ''' </summary>
    Public Property RSSFeed As String
        Get
            Return _RSSFeed
        End Get
        Set(value As String)
            _RSSFeed = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property UseArticlesWithPicturesOnly As Boolean
        Get
            Return _UseArticlesWithPicturesOnly
        End Get
        Set(value As Boolean)
            _UseArticlesWithPicturesOnly = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveUnexistingImages As Boolean
        Get
            Return _RemoveUnexistingImages
        End Get
        Set(value As Boolean)
            _RemoveUnexistingImages = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property LimitRows As Boolean
        Get
            Return _LimitRows
        End Get
        Set(value As Boolean)
            _LimitRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property MaximumNumberOfRows As Integer
        Get
            Return CInt(_MaxRows)
        End Get
        Set(value As Integer)
            _MaxRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DownloadImagesLocally As Boolean
        Get
            Return _DownloadImagesLocally
        End Get
        Set(value As Boolean)
            _DownloadImagesLocally = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(value As Boolean)
            _RemoveHTML = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(value As Boolean)
            _RemoveLineFeeds = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property UseProxy As Boolean
        Get
            Return _UseProxy
        End Get
        Set(value As Boolean)
            _UseProxy = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyServer As String
        Get
            Return _ProxyServer
        End Get
        Set(value As String)
            _ProxyServer = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyPort As String
        Get
            Return _ProxyPort
        End Get
        Set(value As String)
            _ProxyPort = value
            _NeedsRefresh = True
        End Set
    End Property


    Public Property ProxyUsername As String
        Get
            Return _ProxyUsername
        End Get
        Set(value As String)
            _ProxyUsername = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyPassword As String
        Get
            Return _ProxyPassword
        End Get
        Set(value As String)
            _ProxyPassword = value
            _NeedsRefresh = True
        End Set
    End Property

    ' Check if Level 1 is completed (i.e. sufficient data has been entered to go to subsequent levels)
    Public Function Level1Completed() As Boolean
        ' Only a non-empty feed address is required. Every other setting has a usable default.
        If _RSSFeed IsNot Nothing AndAlso _RSSFeed.Length > 0 Then
            Level1Completed = True
        Else
            Level1Completed = False
        End If
    End Function


    ''' <summary>
    ''' Loads the data first if none is held, calling OpenData without taking _SyncRoot. It then
    ''' returns the column names in alphabetical order. With no feed address, _GetRSS yields
    ''' Nothing, PostProcessing fails on it, and that error comes out here as a plain Exception
    ''' carrying only its message.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim cols As New List(Of String)
            If _Data Is Nothing Then OpenData()
            For Each dc As DataColumn In _Data.Columns
                cols.Add(dc.ColumnName)
            Next
            cols.Sort()
            Return cols
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Property ServerSideFirstRows As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(value As Double)
            _ServerSideFirstRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AddRowNumbers As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(value As Boolean)
            _AddRowNumbers = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(value As Boolean)
            _DoNotRefreshBetween = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(value As Double)
            _DoNotRefreshBetweenBegin = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(value As Double)
            _DoNotRefreshBetweenEnd = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData As Boolean
        Get
            Return _SortData
        End Get
        Set(value As Boolean)
            _SortData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1 As String
        Get
            Return _SortColumn1
        End Get
        Set(value As String)
            _SortColumn1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2 As String
        Get
            Return _SortColumn2
        End Get
        Set(value As String)
            _SortColumn2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3 As String
        Get
            Return _SortColumn3
        End Get
        Set(value As String)
            _SortColumn3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1 As String
        Get
            Return _SortAD1
        End Get
        Set(value As String)
            _SortAD1 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2 As String
        Get
            Return _SortAD2
        End Get
        Set(value As String)
            _SortAD2 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3 As String
        Get
            Return _SortAD3
        End Get
        Set(value As String)
            _SortAD3 = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(value As Boolean)
            _SpecialRowSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(value As Double)
            _RowSelectionStartPosition = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(value As Double)
            _RowSelectionNumberOfRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(value As Boolean)
            _SpecialColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection As String
        Get
            Return _ColumnSelection
        End Get
        Set(value As String)
            _ColumnSelection = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(value As Boolean)
            _ColumnsRightToLeft = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData As Boolean
        Get
            Return _FilterData
        End Get
        Set(value As Boolean)
            _FilterData = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            _FilterString = value
            _NeedsRefresh = True
        End Set
    End Property


    ''' <summary>
    ''' A stored 0 is replaced by 30 and written back, so a zero read from TagString or a setter
    ''' still gives a 30-second provider timeout.
    ''' </summary>
    Public Property QueryTimeOut As Integer
        Get
            If _QueryTimeout = 0 Then _QueryTimeout = 30
            Return _QueryTimeout
        End Get
        Set(value As Integer)
            _QueryTimeout = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize As Boolean
        Get
            Return _Randomize
        End Get
        Set(value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' A cache read is tried only when no table is held, caching is on and continuous refresh is
    ''' on. A hit clears the stale flag so no network fetch follows, and it is not shuffled. A fetch
    ''' then happens if there is still no table or the flag is set. After any fetch, Randomize
    ''' reshuffles the table even if OpenData found no change.
    ''' </summary>
    Public Function GetData() As DataTable
        SyncLock _SyncRoot
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim c As New Cache
            Dim dt As DataTable = c.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not dt Is Nothing Then
                _Data = dt
                _NeedsRefresh = False
            End If
        End If

        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            If _Randomize Then RandomizeRows()
        End If

        Return _Data
        End SyncLock
    End Function

    ''' <summary>
    ''' Example: with a rate of 60 and a last refresh at 10:00:00 UTC, a call at 10:00:30 leaves the
    ''' flag as it is, while a call at 10:01:01 sets it. GetData then performs the actual load under
    ''' the same lock.
    ''' </summary>
    Public Sub Refresh(Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced Then
            _NeedsRefresh = True
        ElseIf _ContinuousRefresh Then
            If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then _NeedsRefresh = True
        End If
        GetData()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces _Data with the table returned by RandomizeDataTable and announces it through
    ''' NewData. A failure is logged and not thrown, leaving the previous table in place.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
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
    ''' Fetches through OpenDataWork and compares the result with the held table using
    ''' DataTableModified. Only a changed result is stored, written to the cache and announced. An
    ''' unchanged result is dropped and the old table stays. Both outcomes clear the stale flag and
    ''' stamp _LastRefresh. A quiet-hours exit does neither, so the next call tries again.
    ''' </summary>
    Public Sub OpenData()
        RaiseEvent LogDebug("OpenData " & _RSSFeed)
        For ct = 1 To ccRetries
            Try
                ' Quiet hours apply only once data is loaded, so the first load always fetches.
                ' Times are minutes since local midnight. For example, begin 1320 (22:00) and end
                ' 360 (06:00) become 1320 to 1800, and 23:00 (1380) falls inside, as does 02:00
                ' (120, moved to 1560).
                If _DoNotRefreshBetween And (_Data IsNot Nothing) Then
                    ' Quiet hours use local wall-clock minutes, while the refresh interval is
                    ' measured against UTC in _LastRefresh.
                    Dim nowApplication As Double = Now.Hour * 60 + Now.Minute
                    Dim beginSleep As Double = DoNotRefreshBetweenBegin
                    Dim endSleep As Double = DoNotRefreshBetweenEnd
                    If endSleep < beginSleep And nowApplication < beginSleep Then nowApplication = nowApplication + 24 * 60
                    If endSleep < beginSleep Then endSleep = endSleep + 24 * 60
                    ' Both ends are inclusive. With begin and end both 600, only the minute 10:00
                    ' is blocked, and equal values never take the midnight wrap above.
                    If (beginSleep <= nowApplication) And (nowApplication <= endSleep) Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        Exit For
                    End If
                End If

                ' The previous table is kept so DataTableModified can compare it with the fresh
                ' one.
                Dim oldData As DataTable = _Data
                Dim newData As DataTable = OpenDataWork(_RSSFeed)
                If DataTableModified(oldData, newData) Then
                    LogMessageToFile("OpenData " & _RSSFeed & " new data detected.")
                    _NewData = True
                    _Data = newData

                    ' The cache write happens only when content changed. It is keyed by the same
                    ' GUID, file name, query ID and refresh settings that GetData uses to read it
                    ' back.
                    If _UseDataCaching Then
                        Dim c As New Cache
                        c.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If
                    If Not _Randomize Then RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData " & _RSSFeed & " no updates found.")
                End If
                ' This also runs when nothing changed, so an unchanged feed still restarts the
                ' interval that Refresh measures.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
            Catch ex1 As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' On the last attempt the error reaches the caller: GetData, Refresh, Columns or
                ' the timer handler.
                If ct = ccRetries Then Throw ex
                Threading.Thread.Sleep(25)
                Continue For
            End Try
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Fetch first, then reshape. An empty address makes _GetRSS return Nothing, PostProcessing
    ''' then fails on it, and the error propagates to OpenData.
    ''' </summary>
    Private Function OpenDataWork(ByVal URL As String) As DataTable
        Try
            Dim dt As DataTable = _GetRSS(URL, UseArticlesWithPicturesOnly, RemoveUnexistingImages)
            dt = PostProcessing(dt)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Zero means no limit. Rows are deleted from the end so lower indexes stay valid. Example: 10
    ''' rows and a maximum of 3 runs ix from 10 down to 4, deleting positions 9 to 3 and keeping the
    ''' first three rows. AcceptChanges then removes the rows marked as deleted.
    ''' </summary>
    Private Function LimitMaxRows(ByVal dt As DataTable, ByVal maximumrows As Integer) As DataTable
        If Not dt Is Nothing AndAlso (maximumrows <> 0 And maximumrows < dt.Rows.Count) Then
            'Remove unrequired rows
            For ix As Integer = dt.Rows.Count To maximumrows + 1 Step -1
                dt.Rows(ix - 1).Delete()
            Next
            dt.AcceptChanges()
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Steps run in a fixed order. Empty columns are pruned, multi-valued image columns are
    ''' reduced, FeaturedImage is added, images are optionally downloaded, FeaturedImage is filled,
    ''' and rows without images are optionally dropped. Text replacements, filter, sort, row
    ''' selection, column selection and row numbers follow, then HTML and line-feed stripping.
    ''' Filters and sorting therefore see text before HTML is removed, and row numbers count only
    ''' the rows that remain.
    ''' </summary>
    Private Function PostProcessing(ByVal dtresults As DataTable) As DataTable
        ' Columns are walked backwards because some are removed inside the loop. A string column
        ' survives if any row has non-empty text, and a DateTime column if any row is non-null.
        ' Columns of any other type never match a Case, so they are always removed, and with zero
        ' rows every column is removed.
        For ix As Integer = dtresults.Columns.Count - 1 To 0 Step -1
            Dim dc As DataColumn = dtresults.Columns(ix)
            Dim validcolumn As Double = 0
            For Each dr As DataRow In dtresults.Rows
                Select Case dc.DataType
                    Case GetType(System.String)
                        ' Concatenating with an empty string turns DBNull into an empty string, so
                        ' null cells count as empty without a separate check.
                        If dr(dc.ColumnName) & "" <> "" Then
                            validcolumn += 1
                            Exit For
                        End If
                    Case GetType(System.DateTime)
                        If Not IsDBNull(dr(dc.ColumnName)) Then
                            validcolumn += 1
                            Exit For
                        End If
                End Select
            Next
            If validcolumn = 0 Then
                dtresults.Columns.Remove(dc.ColumnName)
            End If
        Next
        dtresults.AcceptChanges()

        ' When a cell holds a comma-separated list, it is replaced by the first entry ending in
        ' .jpg, .png, .bmp or .gif, ignoring case. Example: "a.html,b.JPG,c.png" becomes "b.JPG".
        ' A list with no such entry, or a single value, is left unchanged. The four blocks that
        ' follow apply the same rule to their own columns.
        If dtresults.Columns.Contains("ThumbnailURL") Then
            ' Walk thru if more than one picture
            For Each r1 As DataRow In dtresults.Rows
                If r1("ThumbnailURL") & "" <> "" Then
                    Dim series() As String
                    series = CStr(r1("ThumbnailURL") & "").Split(",")
                    If series.GetUpperBound(0) > 0 Then
                        For Each itm As String In series
                            If itm.ToLower.EndsWith(".jpg") Or itm.ToLower.EndsWith(".png") Or itm.ToLower.EndsWith(".bmp") Or itm.ToLower.EndsWith(".gif") Then
                                r1("ThumbnailURL") = itm
                                Exit For
                            End If

                        Next
                    End If
                End If
            Next
            dtresults.AcceptChanges()
        End If

        ' LinkHRef is reduced this way because it also serves as an image source for FeaturedImage
        ' and for the picture-only row check below.
        If dtresults.Columns.Contains("LinkHRef") Then
            ' Walk thru if more than one picture
            For Each r1 As DataRow In dtresults.Rows
                If r1("LinkHRef") & "" <> "" Then
                    Dim series() As String
                    series = CStr(r1("LinkHRef") & "").Split(",")
                    If series.GetUpperBound(0) > 0 Then
                        For Each itm As String In series
                            If itm.ToLower.EndsWith(".jpg") Or itm.ToLower.EndsWith(".png") Or itm.ToLower.EndsWith(".bmp") Or itm.ToLower.EndsWith(".gif") Then
                                r1("LinkHRef") = itm
                                Exit For
                            End If

                        Next
                    End If
                End If
            Next
            dtresults.AcceptChanges()
        End If

        If dtresults.Columns.Contains("Image1280x720") Then
            ' Walk thru if more than one picture
            For Each r1 As DataRow In dtresults.Rows
                If r1("Image1280x720") & "" <> "" Then
                    Dim series() As String
                    series = CStr(r1("Image1280x720") & "").Split(",")
                    If series.GetUpperBound(0) > 0 Then
                        For Each itm As String In series
                            If itm.ToLower.EndsWith(".jpg") Or itm.ToLower.EndsWith(".png") Or itm.ToLower.EndsWith(".bmp") Or itm.ToLower.EndsWith(".gif") Then
                                r1("Image1280x720") = itm
                                Exit For
                            End If

                        Next
                    End If
                End If
            Next
            dtresults.AcceptChanges()
        End If

        If dtresults.Columns.Contains("Image1920x1080") Then
            ' Walk thru if more than one picture
            For Each r1 As DataRow In dtresults.Rows
                If r1("Image1920x1080") & "" <> "" Then
                    Dim series() As String
                    series = CStr(r1("Image1920x1080") & "").Split(",")
                    If series.GetUpperBound(0) > 0 Then
                        For Each itm As String In series
                            If itm.ToLower.EndsWith(".jpg") Or itm.ToLower.EndsWith(".png") Or itm.ToLower.EndsWith(".bmp") Or itm.ToLower.EndsWith(".gif") Then
                                r1("Image1920x1080") = itm
                                Exit For
                            End If

                        Next
                    End If
                End If
            Next
            dtresults.AcceptChanges()
        End If

        If dtresults.Columns.Contains("Image800x600") Then
            ' Walk thru if more than one picture
            For Each r1 As DataRow In dtresults.Rows
                If r1("Image800x600") & "" <> "" Then
                    Dim series() As String
                    series = CStr(r1("Image800x600") & "").Split(",")
                    If series.GetUpperBound(0) > 0 Then
                        For Each itm As String In series
                            If itm.ToLower.EndsWith(".jpg") Or itm.ToLower.EndsWith(".png") Or itm.ToLower.EndsWith(".bmp") Or itm.ToLower.EndsWith(".gif") Then
                                r1("Image800x600") = itm
                                Exit For
                            End If

                        Next
                    End If
                End If
            Next
            dtresults.AcceptChanges()
        End If

        ' Added after pruning, so it survives even when empty. The download step, the fill step
        ' and the picture-only check can then address it in every table.
        If Not dtresults.Columns.Contains("FeaturedImage") Then
            dtresults.Columns.Add("FeaturedImage", GetType(System.String))
        End If

        ' The download range reuses the row-selection start and count even when
        ' SpecialRowSelection is off. It runs before filtering and sorting, so the positions refer
        ' to feed order.
        If _DownloadImagesLocally Then
            dtresults = GetImagesLocally(dtresults, CInt(_RowSelectionStartPosition), CInt(_RowSelectionNumberOfRows))
        End If

        ' The source column is chosen from the first row only. Each later test overrides an
        ' earlier one, so priority rises down the list, ending with GroupContentURL. Example: if
        ' row 0 has MediaContentURL and ThumbnailURL filled, ThumbnailURL wins. It is then copied
        ' into every row whose FeaturedImage is empty, even where that row's source cell is empty.
        Dim imagefield As String = ""
        If dtresults.Rows.Count > 0 Then
            If dtresults.Columns.Contains("EnclosureURL") AndAlso dtresults.Rows(0)("EnclosureURL") & "" <> "" Then imagefield = "EnclosureURL"
            If dtresults.Columns.Contains("MediaContentURL") AndAlso dtresults.Rows(0)("MediaContentURL") & "" <> "" Then imagefield = "MediaContentURL"
            If dtresults.Columns.Contains("MediaThumbnailURL") AndAlso dtresults.Rows(0)("MediaThumbnailURL") & "" <> "" Then imagefield = "MediaThumbnailURL"
            If dtresults.Columns.Contains("LinkHRef") AndAlso dtresults.Rows(0)("LinkHRef") & "" <> "" Then imagefield = "LinkHRef"
            If dtresults.Columns.Contains("ThumbnailURL") AndAlso dtresults.Rows(0)("ThumbnailURL") & "" <> "" Then imagefield = "ThumbnailURL"
            If dtresults.Columns.Contains("Image1280x720") AndAlso dtresults.Rows(0)("Image1280x720") & "" <> "" Then imagefield = "Image1280x720"
            If dtresults.Columns.Contains("Image1920x1080") AndAlso dtresults.Rows(0)("Image1920x1080") & "" <> "" Then imagefield = "Image1920x1080"
            If dtresults.Columns.Contains("Image800x600") AndAlso dtresults.Rows(0)("Image800x600") & "" <> "" Then imagefield = "Image800x600"
            If dtresults.Columns.Contains("GroupContentURL") AndAlso dtresults.Rows(0)("GroupContentURL") & "" <> "" Then imagefield = "GroupContentURL"

            For Each r As DataRow In dtresults.Rows
                If imagefield <> "" AndAlso r("FeaturedImage") & "" = "" Then
                    r("FeaturedImage") = r(imagefield)
                End If
            Next

        End If


        ' A row is kept if any of the listed image columns holds text. The earlier AcceptChanges
        ' left every row Unchanged, so Delete only marks rows and the For Each can continue.
        ' Marked rows leave the table at a later AcceptChanges.
        If UseArticlesWithPicturesOnly Then
            For Each r As DataRow In dtresults.Rows
                Dim delete As Boolean = True
                If dtresults.Columns.Contains("EnclosureURL") AndAlso r("EnclosureURL") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("MediaContentURL") AndAlso r("MediaContentURL") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("MediaThumbnailURL") AndAlso r("MediaThumbnailURL") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("LinkHRef") AndAlso r("LinkHRef") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("ThumbnailURL") AndAlso r("ThumbnailURL") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("FeaturedImage") AndAlso r("FeaturedImage") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("Image1280x720") AndAlso r("Image1280x720") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("Image1920x1080") AndAlso r("Image1920x1080") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("Image800x600") AndAlso r("Image800x600") & "" <> "" Then delete = False
                If dtresults.Columns.Contains("GroupContentURL") AndAlso r("GroupContentURL") & "" <> "" Then delete = False
                If delete Then r.Delete()
            Next

            ' Applies only inside the picture-only branch. One column is chosen from the first row
            ' not marked deleted, using the same rising priority as above plus FeaturedImage.
            ' Every surviving row is then dropped if IsImage rejects that column's text. No
            ' request is made; IsImage judges by the name alone.
            If RemoveUnexistingImages Then
                imagefield = ""
                For Each r As DataRow In dtresults.Rows
                    ' Reading a field of a row marked as deleted throws, so those rows are
                    ' skipped.
                    If r.RowState <> DataRowState.Deleted Then
                        If imagefield = "" Then
                            If dtresults.Columns.Contains("EnclosureURL") AndAlso r("EnclosureURL") & "" <> "" Then imagefield = "EnclosureURL"
                            If dtresults.Columns.Contains("MediaContentURL") AndAlso r("MediaContentURL") & "" <> "" Then imagefield = "MediaContentURL"
                            If dtresults.Columns.Contains("MediaThumbnailURL") AndAlso r("MediaThumbnailURL") & "" <> "" Then imagefield = "MediaThumbnailURL"
                            If dtresults.Columns.Contains("LinkHRef") AndAlso r("LinkHRef") & "" <> "" Then imagefield = "LinkHRef"
                            If dtresults.Columns.Contains("ThumbnailURL") AndAlso r("ThumbnailURL") & "" <> "" Then imagefield = "ThumbnailURL"
                            If dtresults.Columns.Contains("FeaturedImage") AndAlso r("FeaturedImage") & "" <> "" Then imagefield = "FeaturedImage"
                            If dtresults.Columns.Contains("Image1280x720") AndAlso r("Image1280x720") & "" <> "" Then imagefield = "Image1280x720"
                            If dtresults.Columns.Contains("Image1920x1080") AndAlso r("Image1920x1080") & "" <> "" Then imagefield = "Image1920x1080"
                            If dtresults.Columns.Contains("Image800x600") AndAlso r("Image800x600") & "" <> "" Then imagefield = "Image800x600"
                            If dtresults.Columns.Contains("GroupContentURL") AndAlso r("GroupContentURL") & "" <> "" Then imagefield = "GroupContentURL"
                        End If
                        If imagefield <> "" AndAlso Not IsImage(CStr(r(imagefield))) Then
                            r.Delete()
                        End If
                    End If
                Next

            End If
        End If


        dtresults = TextReplacements(dtresults)

        If _FilterData Then
            ' The presentation file name and the variables travel with the filter text to
            ' FilterDataTable.
            dtresults = FilterDataTable(_PresentationFilename, dtresults, _FilterString, _Variables)
        End If

        If _SortData Then
            dtresults = SortDataLocal(dtresults, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
        End If

        If _SpecialRowSelection Then
            dtresults = FilterSpecialRowSelection(dtresults, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
        End If

        If _SpecialColumnSelection Then
            dtresults = FilterSpecialColumnSelection(dtresults, _ColumnSelection)
        End If
        If _AddRowNumbers Then
            dtresults = AddRowNumber(dtresults)
        End If

        If _RemoveHTML Then
            dtresults = RemoveHTMLTags(dtresults)
        End If

        If _RemoveLineFeeds Then
            dtresults = RemoveLineFeedTags(dtresults)
        End If

        dtresults.AcceptChanges()
        PostProcessing = dtresults
    End Function

    ''' <summary>
    ''' Builds the connection string as semicolon-separated key=value pairs: timeout, then
    ''' optionally the SOCKS5 proxy fields, then uri, for example "timeout=30;uri=" followed by the
    ''' feed address. It reads the first schema entry whose type is VIEW with SELECT *. An empty
    ''' address returns Nothing. A ThreadAbortException is caught and the function returns Nothing.
    ''' Other errors are rethrown with only their message.
    ''' </summary>
    Private Function _GetRSS(ByVal RSSFeed As String, ByVal UseArticlesWithPicturesOnly As Boolean, ByVal RemoveUnexistingImages As Boolean) As DataTable
        Try

            Dim rss As New CData.RSS.RSSConnection
            rss.RuntimeLicense = "YOUR_CDATA_RSS_RUNTIME_LICENSE"

            Dim RSSconnectionstring As String = "timeout=" & QueryTimeOut
            If (RSSFeed & "") <> "" Then
                Try
                    If _UseProxy Then
                        RaiseEvent LogDebug("Using proxy " & _ProxyServer & ":" & _ProxyPort)
                        RSSconnectionstring &= ";firewall type=SOCKS5"
                        RSSconnectionstring &= ";firewall server=" & _ProxyServer
                        RSSconnectionstring &= ";firewall port=" & _ProxyPort
                        RSSconnectionstring &= ";firewall user=" & _ProxyUsername
                        RSSconnectionstring &= ";firewall password=" & _ProxyPassword
                    End If
                Catch

                End Try

                RSSconnectionstring &= ";uri=" & RSSFeed
                Try
                    ' The first attempt asks the provider to read the address as RSS and sends a
                    ' fixed user-agent string.
                    rss.ConnectionString = RSSconnectionstring & ";format=RSS;Other='UserAgent=PostmanRuntime/7.16.3'"
                    rss.Open()

                    Dim tables As DataTable = rss.GetSchema("TABLES", Nothing)
                    Dim rows() As DataRow = tables.Select("TABLE_TYPE='VIEW'")
                    Dim int_TABLE_NAME As Integer = tables.Columns.IndexOf("TABLE_NAME")
                    Dim tablenames(rows.Length - 1) As String
                    ' With no VIEW entry, rows(0) throws. In this attempt that leads to the ATOM
                    ' retry, and in the retry it reaches the outer handler.
                    Dim tablename As String = CStr(rows(0).ItemArray(int_TABLE_NAME))
                    Dim cmd As CData.RSS.RSSCommand = rss.CreateCommand()
                    cmd.CommandText = "SELECT * FROM [" & tablename & "]"
                    cmd.CommandType = CommandType.Text
                    Dim dt As New DataTable
                    Dim da As New CData.RSS.RSSDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dt)
                    Return dt
                Catch ex2 As Exception
                    ' Any failure of the RSS attempt, whether while opening, reading the schema or
                    ' filling, leads to a new connection that reads the same address as ATOM.
                    ' Errors from this second attempt go to the outer handler.
                    rss = New CData.RSS.RSSConnection
                    rss.RuntimeLicense = "YOUR_CDATA_RSS_RUNTIME_LICENSE"

                    rss.ConnectionString = RSSconnectionstring & ";format=ATOM"
                    rss.Open()

                    Dim tables As DataTable = rss.GetSchema("TABLES", Nothing)
                    Dim rows() As DataRow = tables.Select("TABLE_TYPE='VIEW'")
                    Dim int_TABLE_NAME As Integer = tables.Columns.IndexOf("TABLE_NAME")
                    Dim tablenames(rows.Length - 1) As String
                    Dim tablename As String = CStr(rows(0).ItemArray(int_TABLE_NAME))
                    Dim cmd As CData.RSS.RSSCommand = rss.CreateCommand()
                    cmd.CommandText = "SELECT * FROM [" & tablename & "]"
                    cmd.CommandType = CommandType.Text
                    Dim dt As New DataTable
                    Dim da As New CData.RSS.RSSDataAdapter
                    da.SelectCommand = cmd
                    da.Fill(dt)
                    Return dt


                End Try

            Else
                Return Nothing
            End If

        Catch ex1 As System.Threading.ThreadAbortException
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text between the first two double quotes after the first "media:content url=".
    ''' Example: &lt;media:content url="pic.jpg"/&gt; gives pic.jpg. Returns an empty string if the
    ''' marker is missing or a quote is missing.
    ''' </summary>
    Private Function GetImageURL(ByVal xml As String) As String
        Try
            Dim pos As Integer = xml.IndexOf("media:content url=")
            If pos > -1 Then
                Dim remaining As String = xml.Substring(pos, xml.Length - pos)
                Dim pos1 As Integer = remaining.IndexOf("""")
                Dim pos2 As Integer = remaining.IndexOf("""", pos1 + 1)
                If pos1 > -1 And pos2 > -1 Then
                    Return remaining.Substring(pos1 + 1, pos2 - pos1 - 1)
                End If
            End If
            Return ""
        Catch ex As Exception
            GetImageURL = ""
        End Try
    End Function

    ''' <summary>
    ''' Works on a copy and returns the untouched original if anything throws. Positions are counted
    ''' from 1. A start of 0 covers every row, and a count of 0 means up to the end. Example: start
    ''' 3 and count 2 handles rows 3 and 4. For each row, only the first column in the ElseIf chain
    ''' that exists in the table is processed. If EnclosureURL exists, later columns are never
    ''' tried, even when that row's EnclosureURL is empty.
    ''' </summary>
    Private Function GetImagesLocally(ByVal dtresults As DataTable, ByVal startpos As Integer, ByVal number As Integer) As DataTable
        Try
            Dim dtresultsout As DataTable = dtresults.Copy
            Dim nowindex As Integer = 0

            If number = 0 Then number = dtresultsout.Rows.Count
            For Each row As DataRow In dtresultsout.Rows
                nowindex += 1
                If (startpos = 0) Or ((startpos <= nowindex) And (nowindex <= startpos + number - 1)) Then
                    If dtresults.Columns.Contains("EnclosureURL") Then
                        If row("EnclosureURL") & "" <> "" Then
                            row("EnclosureURL") = GetImageLocally(CStr(row("EnclosureURL")))
                        End If
                    ElseIf dtresults.Columns.Contains("MediaContentURL") Then
                        If row("MediaContentURL") & "" <> "" Then
                            row("MediaContentURL") = GetImageLocally(CStr(row("MediaContentURL")))
                        End If
                    ElseIf dtresults.Columns.Contains("MediaThumbnailURL") Then
                        If row("MediaThumbnailURL") & "" <> "" Then
                            row("MediaThumbnailURL") = GetImageLocally(CStr(row("MediaThumbnailURL")))
                        End If
                    ElseIf dtresults.Columns.Contains("LinkHRef") Then
                        If row("LinkHRef") & "" <> "" Then
                            row("LinkHRef") = GetImageLocally(CStr(row("LinkHRef")))
                        End If
                    ElseIf dtresults.Columns.Contains("ThumbnailURL") Then
                        If row("ThumbnailURL") & "" <> "" Then
                            row("ThumbnailURL") = GetImageLocally(CStr(row("ThumbnailURL")))
                        End If
                    ElseIf dtresults.Columns.Contains("GroupContentURL") Then
                        If row("GroupContentURL") & "" <> "" Then
                            ' Only a comma-separated value is replaced, by the local copy of its
                            ' first entry. A single value is left as the remote address.
                            If row("GroupContentURL").ToString.Contains(",") Then row("GroupContentURL") = GetImageLocally(row("GroupContentURL").ToString.Split(","c)(0))
                        End If
                    ElseIf dtresults.Columns.Contains("description") Then
                        If row("description") & "" <> "" Then
                            ' Case-insensitive, lazy match that captures the double-quoted src of
                            ' the first img tag in the description. Only that first image is
                            ' downloaded, into FeaturedImage.
                            Dim match As String = "(?i)<img.*?src=""(?<url>.*?)"".*?>"
                            Dim r As New System.Text.RegularExpressions.Regex(match)
                            For Each M As System.Text.RegularExpressions.Match In r.Matches(row("description") & "")
                                row("FeaturedImage") = GetImageLocally(M.Groups("url").Value)
                                Exit For
                            Next
                        End If
                    End If

                    ' The three fixed-resolution columns are downloaded only for feeds whose
                    ' address contains the domain on this line, in addition to the column handled
                    ' by the chain above.
                    If _RSSFeed.Contains("digichief.com") Then
                        If dtresults.Columns.Contains("Image1280x720") Then
                            If row("Image1280x720") & "" <> "" Then
                                row("Image1280x720") = GetImageLocally(CStr(row("Image1280x720")))
                            End If
                        End If
                        If dtresults.Columns.Contains("Image1920x1080") Then
                            If row("Image1920x1080") & "" <> "" Then
                                row("Image1920x1080") = GetImageLocally(CStr(row("Image1920x1080")))
                            End If
                        End If
                        If dtresults.Columns.Contains("Image800x600") Then
                            If row("Image800x600") & "" <> "" Then
                                row("Image800x600") = GetImageLocally(CStr(row("Image800x600")))
                            End If
                        End If
                    End If
                End If
            Next
            dtresultsout.AcceptChanges()
            Return dtresultsout
        Catch ex As Exception
            Return dtresults
        End Try
    End Function

    ''' <summary>
    ''' Removes every CR and LF and then trims the ends. A Nothing input falls through and returns
    ''' Nothing.
    ''' </summary>
    Private Function PPTrim(ByVal s As String) As String
        Try
            If s IsNot Nothing Then Return Trim(s.Replace(vbCr, "").Replace(vbLf, ""))
        Catch ex As Exception
            Return s
        End Try
    End Function

    ''' <summary>
    ''' Returns the local path of a downloaded or already cached image. It returns the original URL
    ''' if any step throws, and an empty string if the temp folder is missing or the response is not
    ''' OK. The file name is derived from the URL alone, so the same URL always maps to the same
    ''' file, and an existing file is reused without a request.
    ''' </summary>
    Private Function GetImageLocally(ByVal url As String) As String
        Try
            'Clean up
            Static mDateCleanUp As DateTime = Now.AddMinutes(1)
            Dim img As System.Drawing.Image
            Static mSslConfigured As Boolean = True ' need just once
            Dim tempfilename As String

            ' ServicePointManager settings are process-wide, so TLS 1.2 then applies to every HTTP
            ' request made through it in the process, not only to these downloads.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            tempfilename = My.Computer.FileSystem.SpecialDirectories.Temp
            If System.IO.Directory.Exists(tempfilename) Then
                tempfilename &= "\" & My.Application.Info.Title & "\News"

                Try
                    ' Cleanup deletes files in the News folder last accessed 12 or more hours ago.
                    ' If the folder does not exist yet, GetFiles throws and the empty Catch skips
                    ' the cleanup.
                    If Now > mDateCleanUp Then
                        LogMessageToFile("GetImageLocally Cleaning up")
                        ' Clean up
                        For Each fl As System.IO.FileInfo In New System.IO.DirectoryInfo(tempfilename).GetFiles()
                            Dim dif As TimeSpan = Now.ToUniversalTime.Subtract(fl.LastAccessTime.ToUniversalTime)
                            If dif.TotalHours >= 12 Then
                                Try
                                    fl.Delete()
                                    LogMessageToFile("File info, deleted: " & fl.Name)
                                Catch ex As Exception
                                    LogMessageToFile("Error at delete: " & ex.Message)
                                End Try
                            End If
                        Next
                        mDateCleanUp = Now.AddMinutes(60)
                        LogMessageToFile("GetImageLocally Next Clean up at " & mDateCleanUp.ToString())
                    End If
                Catch ex As Exception
                End Try

                If Not System.IO.Directory.Exists(tempfilename) Then System.IO.Directory.CreateDirectory(tempfilename)
                If System.IO.Directory.Exists(tempfilename) Then
                    Dim tempshortfilename As String = System.IO.Path.GetRandomFileName()

                    ' Quick fix
                    If url.StartsWith("./") Then
                        Try
                            Dim digichiefimage As String
                            Dim digichiefrssfeed As String = _RSSFeed
                            Dim digichiefprefix As String = ""

                            If _RSSFeed.ToLower.StartsWith("https://") Then
                                digichiefprefix = "https://"
                                digichiefrssfeed = digichiefrssfeed.Remove(0, 8)
                            ElseIf _RSSFeed.ToLower.StartsWith("http://") Then
                                digichiefprefix = "http://"
                                digichiefrssfeed = digichiefrssfeed.Remove(0, 7)
                            End If

                            Dim sdigichiefrssfeed() As String = digichiefrssfeed.Split("/"c)
                            digichiefrssfeed = digichiefprefix
                            For ix As Integer = sdigichiefrssfeed.GetLowerBound(0) To sdigichiefrssfeed.GetUpperBound(0) - 2
                                digichiefrssfeed = digichiefrssfeed & sdigichiefrssfeed(ix) & "/"
                            Next
                            digichiefimage = url.Remove(0, 2)
                            url = digichiefrssfeed & digichiefimage
                            LogMessageToFile("Digichief relative image " & url)
                        Catch exd As Exception
                        End Try


                    End If

                    ' The random name computed here survives only if the next line throws.
                    ' Normally the name is the URL with all characters invalid in file names
                    ' removed. Example: h/p/a.jpg becomes hpa.jpg.
                    Dim tempcleanfilename As String = IO.Path.Combine(tempfilename, System.IO.Path.GetFileNameWithoutExtension(tempshortfilename) & System.IO.Path.GetExtension(url))
                    Try
                        tempcleanfilename = String.Join("", url.Split(System.IO.Path.GetInvalidFileNameChars()))
                    Catch
                    End Try
                    Dim localfilename As String = tempfilename & "\" & System.IO.Path.GetFileNameWithoutExtension(tempcleanfilename) & System.IO.Path.GetExtension(url)
                    Dim selectedExtension As String = System.IO.Path.GetExtension(url)
                    ' Example: a URL ending in .webp is saved as a name ending in .webp.jpg. A URL
                    ' ending in .jpeg keeps that extension.
                    If selectedExtension.ToLower <> ".jpg" And selectedExtension.ToLower <> ".bmp" And selectedExtension.ToLower <> ".gif" And selectedExtension.ToLower <> ".jpeg" And selectedExtension.ToLower <> ".png" Then localfilename = localfilename & ".jpg"

                    ' An existing file is returned without contacting the server. A changed image
                    ' at the same URL is fetched again only after cleanup has deleted the old
                    ' file.
                    If System.IO.File.Exists(localfilename) Then
                        Try
                            Return localfilename
                        Catch ex As Exception
                        End Try
                    Else
                        LogMessageToFile("GetImageLocally tempfilename " & localfilename & " will be downloaded.")
                        Dim oHttpWRq As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
                        Try
                            If _UseProxy Then
                                ' This uses an HTTP WebProxy with the same server and port, unlike
                                ' the SOCKS5 setting used for the feed itself. If the port does
                                ' not parse, the error is logged and ends the download, so the
                                ' URL is returned.
                                Dim proxy__1 As New WebProxy(Me.ProxyServer, Integer.Parse(_ProxyPort))
                                proxy__1.Credentials = New NetworkCredential(_ProxyUsername, Me.ProxyPassword)
                                oHttpWRq.Proxy = proxy__1
                            End If
                        Catch ex2 As Exception
                            LogMessageToFile("Proxy settings error: " & ex2.Message)
                            Throw
                        End Try
                        ' HttpWebRequest throws a WebException for error statuses, which ends in
                        ' the outer Catch and returns the URL. The StatusCode test below only
                        ' separates OK from other success codes.
                        Dim oHttpWResp As HttpWebResponse = CType(oHttpWRq.GetResponse(), HttpWebResponse)
                        Using oHttpWResp

                        If oHttpWRq.HaveResponse Then
                            If oHttpWResp.StatusCode = HttpStatusCode.OK Then
                                ' Content that cannot be decoded as an image makes FromStream
                                ' throw, so the caller keeps the remote URL.
                                img = System.Drawing.Image.FromStream(oHttpWResp.GetResponseStream())
                                Using img
                                ' The file may have appeared since the check above, so it is
                                ' deleted before saving to avoid a clash with an existing file.
                                If System.IO.File.Exists(localfilename) Then
                                    Try
                                        LogMessageToFile("Temp file exists. Deleting " & localfilename)
                                        System.IO.File.Delete(localfilename)
                                    Catch ex As Exception
                                        LogMessageToFile("Error on deleting temp file " & localfilename & ": " & ex.Message)
                                    End Try
                                End If
                                img.Save(localfilename)
                                End Using
                                img = Nothing

                                oHttpWResp = Nothing
                                oHttpWRq = Nothing

                                Return localfilename
                            End If
                        End If

                        oHttpWResp = Nothing
                        oHttpWRq = Nothing
                        End Using
                    End If

                End If
            End If


            ' Reached when the temp folder is missing or the response was not OK. The caller then
            ' stores an empty string in the image column.
            Return ""

        Catch ex As Exception
            LogMessageToFile("Error at GetImageLocally " & url & ": " & ex.Message)
            ' The caller writes this back into its column, so a failed download leaves the remote
            ' address in place.
            Return url
        End Try

    End Function


    ''' <summary>
    ''' Nothing, or text of three characters or fewer, gives DateTime.MinValue. Otherwise the last
    ''' three characters are dropped and the rest is parsed with the current culture as UTC. The
    ''' result is converted to local time. Text that still does not parse throws ArgumentException.
    ''' </summary>
    Private Shared Function ConvertDateTime(ByVal inputValue As String) As DateTime
        If Not (inputValue Is Nothing) Then
            If inputValue.Length > 3 Then
                inputValue = inputValue.Substring(0, inputValue.Length - 3)
            Else
                Return System.DateTime.MinValue
            End If
        Else
            Return System.DateTime.MinValue
        End If
        Dim result As DateTime

        If System.DateTime.TryParse(inputValue, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.AssumeUniversal, result) Then
            result = System.DateTime.SpecifyKind(result, DateTimeKind.Utc)
            Return result.ToLocalTime
        Else
            Throw New ArgumentException("Invalid date was provided!")
        End If
    End Function

    ''' <summary>
    ''' This runs on a thread-pool thread; OpenData holds _SyncRoot, so calls from other threads
    ''' wait for it. The timer restarts only while AutoRefresh is on.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        ' The previous table is remembered because OpenData replaces _Data only when the content
        ' changed. A changed reference therefore means new data, and only then is it shuffled.
        ' Errors are logged and rethrown, and System.Timers.Timer suppresses exceptions thrown
        ' from Elapsed handlers.
        Try

            SyncLock _SyncRoot
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timer refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            If _tmrRefresh IsNot Nothing AndAlso _AutoRefresh Then
                _tmrRefresh.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Always parses with en-US conventions, whatever the current culture is. Text that does not
    ''' fit them throws a FormatException.
    ''' </summary>
    Private Function ConvertDateToLocalCulture(ByVal d As String) As DateTime
        Dim cultureinfo As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
        Return Convert.ToDateTime(d, cultureinfo)

    End Function

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' The flag is cleared before disposing, so a handler still running sees AutoRefresh off in
        ' its Finally block and does not restart the timer.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Lowers the flag that OpenData raises on changed data, so the next HasNewData call reports
    ''' only later changes.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

    ''' <summary>
    ''' A case-insensitive substring test anywhere in the text, with no request made. Example:
    ''' "photo.png?w=2" and "a.jpg.html" pass, but "a.jpeg" and "a.bmp" do not.
    ''' </summary>
    Private Function IsImage(ByVal url As String) As Boolean
        If url.ToUpper.Contains(".JPG") Then
            Return True
        ElseIf url.ToUpper.Contains(".GIF") Then
            Return True
        ElseIf url.ToUpper.Contains(".PNG") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Nothing falls through without a Return and yields False. An http or https address gets a
    ''' HEAD request with a 10-second timeout and counts as existing if no exception occurs. Any
    ''' other text is checked as a local file path.
    ''' </summary>
    Private Function ImageExists(ByVal url As String) As Boolean
        If url Is Nothing Then
        ElseIf url.ToLower.StartsWith("http") Then
            Dim hWebRequest As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            hWebRequest.Method = "HEAD"
            hWebRequest.Timeout = 10000
            Try
                hWebRequest.GetResponse()
                hWebRequest = Nothing
                Return True
            Catch ex As Exception
                LogMessageToFile("Error ImageExists: " & url & ". " & ex.Message)
                hWebRequest = Nothing
                Return False
            End Try
        Else
            Return System.IO.File.Exists(url)
        End If
    End Function

End Class
End Namespace
