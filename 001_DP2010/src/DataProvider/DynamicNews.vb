' Reads an RSS feed, or an Atom feed when the RSS read yields no rows, into a DataTable, then
' reshapes it for display: empty columns are dropped, images are optionally cached on disk, and
' rows are filtered, sorted, selected, numbered and cleaned of HTML and line feeds. Settings
' arrive one by one through properties or all at once through TagString, a line-feed-separated
' string. Each setting's setter marks the data stale. GetData and Refresh call OpenData, which
' fetches under a lock, keeps the new table only when it differs from the old one, writes it to
' the cache and raises NewData. An optional timer calls OpenData again every RefreshRate seconds,
' and the shuffle option re-raises NewData after reordering rows.
Imports System.IO
Imports System.Drawing.Imaging

Namespace DataProvider
Public Class DynamicNews

    ''' <summary>
    ''' Raised for messages meant for the event log; no code in this class raises it.
    ''' </summary>
    Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Carries the current table after a fetch that changed the data, or after a shuffle. When
    ''' shuffling is on, OpenData holds the event back so that listeners get the table only after
    ''' RandomizeRows has reordered it.
    ''' </summary>
    Event NewData(ByVal Data As DataTable)


    ''' <summary>
    ''' Number of attempts OpenData makes. With 1 the loop runs once and the first error is
    ''' rethrown.
    ''' </summary>
    Const ccRetries = 1

    ''' <summary>
    ''' Set by every setting's setter and by a forced or due Refresh; GetData fetches while it is
    ''' True, and OpenData clears it after a successful pass.
    ''' </summary>
    Dim _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Time of the last successful fetch, stored in UTC. The starting value lies in the past, so
    ''' the first unforced Refresh with continuous refresh on is always due.
    ''' </summary>
    Dim _LastRefresh As Date = #1/1/2000#
    ''' <summary>
    ''' Filled only from the first field of a tag string and passed to the cache as part of its key.
    ''' </summary>
    Dim _QueryID As String
    ''' <summary>
    ''' Set when OpenData stores changed data; it stays True until ResetNewData is called.
    ''' </summary>
    Dim _NewData As Boolean = False
    Dim _GUID As String

    ' GUID
    Property GUID As String
        Get
            ' The identifier is created on first read, so the TagString getter and the cache calls
            ' always get a value, even when no tag string supplied one.
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid().ToString
            End If
            Return _GUID
        End Get
        Set(value As String)
            _GUID = value
        End Set
    End Property


    ' New parameters
    Dim _ID As Double
    Dim _Name As String
    Dim _Level As enumConnectionLevel
    Dim _Type As enumConnectionTypes
    ''' <summary>
    ''' Used as part of the cache key together with the GUID and the query ID.
    ''' </summary>
    Dim _PresentationFilename As String = ""
    Dim _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds, used both for the refresh-due check in Refresh and for the timer interval.
    ''' </summary>
    Dim _RefreshRate As Double = 60
    Dim _AutoRefresh As Boolean = False
    Dim _Data As DataTable
    ' Level 1
    Dim _QueryName As String = ""
    Dim _RSSFeed As String = ""
    Dim _UseArticlesWithPicturesOnly As Boolean
    Dim _RemoveUnexistingImages As Boolean
    ' Level 2
    Dim _LimitRows As Boolean
    ''' <summary>
    ''' Read by MaximumNumberOfRows; 0 means no limit to LimitMaxRows.
    ''' </summary>
    Dim _MaxRows As Double = 0
    Dim _DownloadImagesLocally As Boolean
    ' Level 4
    Dim _RemoveHTML As Boolean = True
    Dim _RemoveLineFeeds As Boolean = False
    ' Level 4.5
    Dim _UseProxy As Boolean = False
    Dim _ProxyServer As String = ""
    Dim _ProxyPort As String = ""
    Dim _ProxyUsername As String = ""
    Dim _ProxyPassword As String = ""

    ' Level 5
    Dim _ServerSideFirstRows As Double
    Dim _AddRowNumbers As Boolean = False
    ' Level 5.5
    Dim _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes since midnight, for example 1320 for 22:00; OpenData compares it with the current
    ''' hour times 60 plus minutes.
    ''' </summary>
    Dim _DoNotRefreshBetweenBegin As Double
    Dim _DoNotRefreshBetweenEnd As Double
    ' Level 6
    Dim _SortData As Boolean = False
    Dim _SortColumn1 As String
    Dim _SortColumn2 As String
    Dim _SortColumn3 As String
    Dim _SortAD1 As String
    Dim _SortAD2 As String
    Dim _SortAD3 As String
    ' Level 6.5
    Dim _SpecialRowSelection As Boolean
    Dim _RowSelectionStartPosition As Double
    Dim _RowSelectionNumberOfRows As Double
    ' Level 7
    Dim _SpecialColumnSelection As Boolean
    Dim _ColumnSelection As String
    Dim _ColumnsRightToLeft As Boolean
    ' Level 8
    Dim _FilterData As Boolean
    Dim _FilterString As String

    Dim _QueryTimeout As Integer = 30

    Dim _UseDataCaching As Boolean
    Dim _Randomize As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable along with the filter string.
    ''' </summary>
    Dim _Variables As Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' An empty set of settings, for a dialog to fill in and hand to DataConnection.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds the settings for a presentation, takes its full path for the cache key, and then
    ''' applies a saved tag string if one is given.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                   Optional ByVal UseDataCaching As Boolean = False, Optional ByVal PresentationProperties As Collections.Specialized.NameValueCollection = Nothing, _
                   Optional ByVal Tag As String = "")
        MyBase.New()
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        ' The tag is applied last, so values it holds override the defaults set above.
        If Tag <> "" Then
            Me.TagString = Tag
        End If
    End Sub

    Public Property Variables() As Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal Value As Collections.Specialized.NameValueCollection)
            _Variables = Value
        End Set
    End Property

    ''' <summary>
    ''' Serialises the settings as line-feed-separated values and reads them back.
    ''' </summary>
    Property TagString() As String
        Get
            ' Values are joined in a fixed order. CInt of a Boolean gives -1 or 0 in Visual Basic,
            ' which CBool reads back as True or False. The filter string goes through
            ' EncodeSQLOneLine, which keeps a multi-line filter from breaking the line-feed
            ' separation.
            Return CStr(CInt(_ContinuousRefresh)) & vbLf & _
                    _RefreshRate.ToString & vbLf & _
                    _QueryName & vbLf & _
                    _RSSFeed & vbLf & _
                    CInt(_UseArticlesWithPicturesOnly) & vbLf & _
                    CInt(_RemoveUnexistingImages) & vbLf & _
                    CInt(_LimitRows) & vbLf & _
                    _MaxRows & vbLf & _
                    CInt(_RemoveHTML) & vbLf & _
                    CInt(_UseProxy) & vbLf & _
                    _ProxyServer & vbLf & _
                    _ProxyPort & vbLf & _
                    _ProxyUsername & vbLf & _
                    EncryptString(_ProxyPassword) & vbLf & _
                    CInt(_AddRowNumbers) & vbLf & _
                    CInt(_DoNotRefreshBetween) & vbLf & _
                    _DoNotRefreshBetweenBegin & vbLf & _
                    _DoNotRefreshBetweenEnd & vbLf & _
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
                    CInt(_DownloadImagesLocally) & vbLf & _
                    CInt(_Randomize)
        End Get
        Set(ByVal Tag As String)
            ' The setter is lenient about short input: each field is read only when the array
            ' reaches its index, so a shorter tag leaves the remaining settings at their current
            ' values.
            Dim TagValues() As String = Split(Tag, vbLf)
            _QueryID = TagValues(0)
            ' Each later field maps to the next setting in turn. For example, in a tag of seven
            ' fields (upper bound 6), index 5 sets ContinuousRefresh and index 6 sets RefreshRate,
            ' and nothing else changes.
            Dim I As Integer = 4
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ContinuousRefresh = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RefreshRate = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _QueryName = TagValues(I)
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RSSFeed = TagValues(I)
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _UseArticlesWithPicturesOnly = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RemoveUnexistingImages = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _LimitRows = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _MaxRows = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RemoveHTML = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _UseProxy = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ProxyServer = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ProxyPort = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ProxyUsername = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ProxyPassword = EncryptString(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _AddRowNumbers = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _DoNotRefreshBetween = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _DoNotRefreshBetweenBegin = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _DoNotRefreshBetweenEnd = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortData = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortColumn1 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortColumn2 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortColumn3 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortAD1 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortAD2 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SortAD3 = CStr(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SpecialRowSelection = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RowSelectionStartPosition = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RowSelectionNumberOfRows = CDbl(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _RemoveLineFeeds = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _FilterData = CBool(TagValues(I))
            I += 1
            ' Reverses the EncodeSQLOneLine applied by the getter, restoring the filter's original
            ' text.
            If TagValues.GetUpperBound(0) >= I Then _FilterString = DecodeSQLOneLine(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _QueryTimeout = CInt(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ServerSideFirstRows = CDbl(TagValues(I))
            I += 1
            ' A tag that carries a GUID keeps the same identifier, and so the same cache entry,
            ' across loads.
            If TagValues.GetUpperBound(0) >= I Then _GUID = TagValues(I)
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _SpecialColumnSelection = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ColumnSelection = TagValues(I)
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _ColumnsRightToLeft = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _DownloadImagesLocally = CBool(TagValues(I))
            I += 1
            If TagValues.GetUpperBound(0) >= I Then _Randomize = CBool(TagValues(I))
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
    ''' Like every other setting setter in this class, it marks the data stale so that the next
    ''' GetData or Refresh fetches again.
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
    ''' Turning auto refresh on replaces any existing timer with a new one that runs every
    ''' RefreshRate seconds. Turning it off only stops the timer and keeps it for later reuse.
    ''' </summary>
    Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value
            If _AutoRefresh Then
                ' The old timer is disposed before a new one is made, so two timers never fire for
                ' the same settings.
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                ' Seconds become milliseconds: a RefreshRate of 60 gives an interval of 60000.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Property RSSFeed() As String
        Get
            Return _RSSFeed
        End Get
        Set(ByVal Value As String)
            _RSSFeed = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property UseArticlesWithPicturesOnly() As Boolean
        Get
            Return _UseArticlesWithPicturesOnly
        End Get
        Set(ByVal Value As Boolean)
            _UseArticlesWithPicturesOnly = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property RemoveUnexistingImages() As Boolean
        Get
            Return _RemoveUnexistingImages
        End Get
        Set(ByVal Value As Boolean)
            _RemoveUnexistingImages = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property LimitRows() As Boolean
        Get
            Return _LimitRows
        End Get
        Set(ByVal Value As Boolean)
            _LimitRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Exposes the row limit as an Integer although it is stored as a Double.
    ''' </summary>
    Property MaximumNumberOfRows() As Integer
        Get
            Return _MaxRows
        End Get
        Set(ByVal Value As Integer)
            _MaxRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property DownloadImagesLocally() As Boolean
        Get
            Return _DownloadImagesLocally
        End Get
        Set(ByVal Value As Boolean)
            _DownloadImagesLocally = Value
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

    Property UseProxy() As Boolean
        Get
            Return _UseProxy
        End Get
        Set(ByVal Value As Boolean)
            _UseProxy = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property ProxyServer() As String
        Get
            Return _ProxyServer
        End Get
        Set(ByVal Value As String)
            _ProxyServer = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property ProxyPort() As String
        Get
            Return _ProxyPort
        End Get
        Set(ByVal Value As String)
            _ProxyPort = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property ProxyUsername() As String
        Get
            Return _ProxyUsername
        End Get
        Set(ByVal Value As String)
            _ProxyUsername = Value
            _NeedsRefresh = True
        End Set
    End Property

    Property ProxyPassword() As String
        Get
            Return _ProxyPassword
        End Get
        Set(ByVal Value As String)
            _ProxyPassword = Value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' True when a non-empty feed address is set, which is the minimum needed for a fetch.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If Not _RSSFeed Is Nothing AndAlso _RSSFeed.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the column names of the loaded table in sorted order, fetching the data first if
    ''' nothing has been loaded yet.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Columns = New List(Of String)
            If _Data Is Nothing Then OpenData()
            For Each Column As DataColumn In _Data.Columns
                Columns.Add(Column.ColumnName)
            Next
            Columns.Sort()
        Catch ex As Exception
            ' The rethrown exception keeps only the message; the original exception type and stack
            ' trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Function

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
    ''' A stored 0 is treated as unset and becomes 30 seconds. _GetRSS and _GetAtom read this value
    ''' for their timeouts.
    ''' </summary>
    Property QueryTimeOut() As Integer
        Get
            If _QueryTimeout = Nothing Then _QueryTimeout = 30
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
    ''' Returns the current table. The cache is tried first, then the feed is fetched when nothing
    ''' is loaded or a setting has changed. The same table object is returned, not a copy.
    ''' </summary>
    Public Function GetData() As DataTable
        ' The cache is read only when nothing is loaded yet, caching is on, and continuous refresh
        ' is on. The flags and query ID are passed so that the cache can judge whether its entry
        ' is still usable.
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim Cache As Cache = New Cache
            Dim CacheData As DataTable = Cache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not CacheData Is Nothing Then
                _Data = CacheData
                ' A cache hit counts as fresh, so the fetch below is skipped even if a setter had
                ' flagged a refresh.
                _NeedsRefresh = False
            End If
        End If
        ' The plain Or evaluates both sides, which is harmless here because both are simple field
        ' reads.
        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            ' Shuffling happens only after a fetch. RandomizeRows then raises NewData, which
            ' OpenData held back for this case.
            If _Randomize Then Me.RandomizeRows()
        End If
        GetData = _Data
    End Function

    Public Sub Refresh(ByVal Forced As Boolean)
        ' A flag set by a property setter is kept, so it still causes a fetch. Otherwise, unless
        ' forced, a fetch happens only when RefreshRate seconds have passed since the last
        ' successful refresh, compared in UTC, or when nothing is loaded.
        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If
        Me.GetData()
    End Sub

    ''' <summary>
    ''' Replaces the table with a shuffled one from RandomizeDataTable and raises NewData. Errors
    ''' are logged to file and not rethrown, so a failed shuffle leaves the previous table in place.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
            If _Randomize Then
                If Not _Data Is Nothing Then
                    _Data = RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serialises fetches, so that a timer tick and a GetData call from another thread never run
    ''' OpenData at the same time on one instance.
    ''' </summary>
    Private ReadOnly _OpenDataLock As New Object
    ''' <summary>
    ''' Fetches and post-processes the feed. The result is stored, cached and announced only when
    ''' DataTableModified reports a change, and the last-refresh time is updated on every success,
    ''' changed or not.
    ''' </summary>
    Public Sub OpenData()
        SyncLock _OpenDataLock
        RaiseEvent LogDebug("OpenData " & _RSSFeed)
        ' Each attempt is wrapped in Try. A success leaves through Exit Sub, which also releases
        ' the SyncLock, and a failure on the last attempt is rethrown.
        For Retry As Integer = 1 To ccRetries
            Try

                ' Just hold for sometime...
                If _DoNotRefreshBetween And Not _Data Is Nothing Then
                    ' Minutes since midnight. This local variable hides the Now function inside
                    ' this block.
                    Dim Now As Double = (Date.Now.Hour * 60) + Date.Now.Minute
                    Dim Not1 As Double = DoNotRefreshBetweenBegin
                    Dim Not2 As Double = DoNotRefreshBetweenEnd
                    ' A quiet window that crosses midnight is unrolled onto a 48-hour line. For
                    ' example, Begin 1320 (22:00) and End 360 (06:00) give Not2 = 1800; at 02:00,
                    ' Now = 120 becomes 1560, which lies between 1320 and 1800, so no refresh
                    ' happens. At 12:00, 720 becomes 2160, which is outside, so the fetch goes
                    ' ahead.
                    If Not2 < Not1 Then
                        Not2 += 1440
                        If Now < Not1 Then Now += 1440
                    End If
                    ' The window applies only when data already exists, so a first load always
                    ' fetches. Leaving here does not clear _NeedsRefresh or update _LastRefresh.
                    If Not1 <= Now And Now <= Not2 Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        Exit Sub
                    End If
                End If
                ' The previous table is kept so that DataTableModified can compare it with the
                ' fresh result.
                Dim OldData As DataTable = _Data
                Dim NewData As DataTable = OpenDataWork(_RSSFeed)
                ' Unchanged data leaves _Data, the cache and listeners alone, so displays do not
                ' redraw for an identical feed.
                If DataTableModified(OldData, NewData) Then
                    LogMessageToFile("OpenData " & _RSSFeed & " new data detected.")
                    _NewData = True
                    _Data = NewData
                    If _UseDataCaching Then
                        Dim Cache As Cache = New Cache
                        Cache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If
                    ' When shuffling is on, the event is left to RandomizeRows, called afterwards
                    ' from GetData or the timer handler.
                    If Not _Randomize Then RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData " & _RSSFeed & " no updates found.")
                End If
                ' Reached for both changed and unchanged data, so a successful fetch always resets
                ' the refresh-due clock.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
                Exit Sub
            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' On the last attempt the error goes back to the caller. With ccRetries at 1 this
                ' happens at once, and the 25 ms pause is never reached.
                If Retry = ccRetries Then Throw ex
                System.Threading.Thread.Sleep(25)
            End Try
        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tries the feed as RSS and falls back to Atom when RSS gives an empty table. Either result
    ''' then passes through PostProcessing.
    ''' </summary>
    Private Function OpenDataWork(ByVal URL As String) As DataTable
        Try
            Dim dt As DataTable = _GetRSS(URL, Me.UseArticlesWithPicturesOnly, Me.RemoveUnexistingImages)
            ' Is this an Atom Feed?
            If Not dt Is Nothing AndAlso (dt.Rows.Count = 0 Or dt.Columns.Count = 0) Then
                ' Because _GetRSS always adds its twelve columns, the fallback in practice follows
                ' an RSS read that produced no rows.
                dt = _GetAtom(URL, Me.UseArticlesWithPicturesOnly, Me.RemoveUnexistingImages)
                Return PostProcessing(dt)
            End If
            Return PostProcessing(dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Keeps only the first maximumrows rows. A limit of 0 means no limit. For example, 10 rows
    ''' with a limit of 3 delete the rows at indexes 9 down to 3; deleting from the end keeps the
    ''' lower indexes valid while the loop runs.
    ''' </summary>
    Private Function LimitMaxRows(ByVal dt As DataTable, ByVal maximumrows As Integer) As DataTable
        If Not dt Is Nothing AndAlso (maximumrows <> Nothing And maximumrows < dt.Rows.Count) Then
            For i As Integer = dt.Rows.Count To maximumrows + 1 Step -1
                dt.Rows(i - 1).Delete()
            Next
            ' Commits the deletions so that the rows are gone from the collection.
            dt.AcceptChanges()
        End If
        Return dt
    End Function


    ''' <summary>
    ''' Shapes a raw feed table into display rows. Blank columns are dropped, images are optionally
    ''' localised, rows without pictures are optionally removed, text replacements run, and then the
    ''' optional filter, sort, row selection, column selection, numbering, HTML removal and
    ''' line-feed removal run in that order.
    ''' </summary>
    Private Function PostProcessing(ByVal dtresults As DataTable) As DataTable
        'Get rid of Columns without data in them to minimize the size of the dataset
        For i As Integer = dtresults.Columns.Count - 1 To 0 Step -1
            ' Columns are walked from the last to the first, so removing one does not shift the
            ' ones still to be checked.
            Dim c As DataColumn = dtresults.Columns(i)
            Dim NotEmptyRows As Double = 0
            ' The scan stops at the first row that counts. A string column counts when its value
            ' is not blank, and a date column counts when its value is not DBNull.
            For Each R As DataRow In dtresults.Rows
                Select Case c.DataType
                    Case Type.GetType("System.String")
                        If CStr(R.Item(c.ColumnName) & "") <> "" Then NotEmptyRows += 1 : Exit For
                    Case Type.GetType("System.DateTime")
                        If Not IsDBNull(R.Item(c.ColumnName)) Then NotEmptyRows += 1 : Exit For
                    Case Else
                End Select
            Next
            ' A count of 0 means no row held a value, so the column is dropped to keep the table
            ' small.
            If NotEmptyRows = Nothing Then dtresults.Columns.Remove(c.ColumnName)
        Next
        ' Makes all rows Unchanged. Later Delete calls then only mark rows, so the For Each loops
        ' below can delete while they enumerate, and the marked rows disappear at the final
        ' AcceptChanges.
        dtresults.AcceptChanges()
        ' Image URLs are replaced with local file paths before the picture checks, so those checks
        ' see the local paths.
        If _DownloadImagesLocally Then
            dtresults = GetImagesLocally(dtresults)
        End If
        If UseArticlesWithPicturesOnly Then
            For Each R As DataRow In dtresults.Rows
                ' A row survives only when at least one image URL column that exists holds a
                ' non-empty value.
                Dim DeleteRow As Boolean = True
                If dtresults.Columns.Contains("EnclosureURL") Then If CStr(R.Item("EnclosureURL") & "") <> "" Then DeleteRow = False
                If dtresults.Columns.Contains("MediaContentURL") Then If CStr(R.Item("MediaContentURL") & "") <> "" Then DeleteRow = False
                If dtresults.Columns.Contains("MediaThumbnailURL") Then If CStr(R.Item("MediaContentURL") & "") <> "" Then DeleteRow = False
                If DeleteRow Then R.Delete()
            Next
            ' The image-type check runs only together with the pictures-only option, inside its
            ' block.
            If RemoveUnexistingImages Then
                ' The URL column is chosen once, from the first remaining row that has a value. A
                ' later match overrides an earlier one, so MediaContentURL wins over EnclosureURL.
                Dim URLColumn As String = ""
                For Each R As DataRow In dtresults.Rows
                    ' Rows deleted above are skipped, because reading a field of a deleted row
                    ' throws.
                    If R.RowState <> DataRowState.Deleted Then
                        If URLColumn = "" Then
                            If dtresults.Columns.Contains("EnclosureURL") Then If CStr(R.Item("EnclosureURL") & "") <> "" Then URLColumn = "EnclosureURL"
                            If dtresults.Columns.Contains("MediaContentURL") Then If CStr(R.Item("MediaContentURL") & "") <> "" Then URLColumn = "MediaContentURL"
                            If dtresults.Columns.Contains("MediaThumbnailURL") Then If CStr(R.Item("MediaContentURL") & "") <> "" Then URLColumn = "MediaContentURL"
                        End If
                        ' Rows whose chosen URL does not contain .JPG, .GIF or .PNG are deleted.
                        ' While no column has been chosen, rows are kept.
                        If URLColumn <> "" AndAlso Not IsImage(CStr(R.Item(URLColumn))) Then
                            R.Delete()
                        End If
                    End If
                Next
            End If
        End If

        ' Text Replacements
        dtresults = TextReplacements(dtresults)

        ' Filtering runs before sorting and row selection, so positions in the row selection refer
        ' to the filtered and sorted order.
        If _FilterData Then dtresults = FilterDataTable(_PresentationFilename, dtresults, _FilterString, _Variables)
        If _SortData Then dtresults = SortDataLocal(dtresults, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
        If _SpecialRowSelection Then dtresults = FilterSpecialRowSelection(dtresults, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
        If _SpecialColumnSelection Then dtresults = FilterSpecialColumnSelection(dtresults, _ColumnSelection)
        If _AddRowNumbers Then dtresults = AddRowNumber(dtresults)
        If _RemoveHTML Then dtresults = RemoveHTMLTags(dtresults)
        If _RemoveLineFeeds Then dtresults = RemoveLineFeedTags(dtresults)
        ' Commits every deletion made above, so callers get a table that holds only the kept rows.
        dtresults.AcceptChanges()
        Return dtresults
    End Function

    ''' <summary>
    ''' Fetches an RSS feed with the IPWorks Rsss component and builds a table with one row per
    ''' item, up to the server-side row cap. Each text field is stripped of HTML, line feeds are
    ''' optionally removed, and fields are trimmed. An image URL is picked from the enclosure, media
    ''' content, media thumbnail or the raw item XML.
    ''' </summary>
    Private Function _GetRSS(ByVal RSSFeed As String, _
                                ByVal UseArticlesWithPicturesOnly As Boolean, _
                                ByVal RemoveUnexistingImages As Boolean) As DataTable
        Try
            Dim retDataTable As New DataTable
            Dim X As nsoftware.IPWorksSSL.Rsss
            X = New nsoftware.IPWorksSSL.Rsss
            X.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            X.Timeout = Me.QueryTimeOut
            ' Comparing with Nothing is also True for an empty string, so a blank feed address
            ' returns Nothing without any network call.
            If RSSFeed = Nothing Then
                Return Nothing
            Else
                Try
                    ' An error with the proxy values, such as a port that Integer.Parse rejects,
                    ' ends the fetch, so the feed is not read without the configured proxy.
                    If _UseProxy Then
                        RaiseEvent LogDebug("Using proxy " & _ProxyServer & ":" & _ProxyPort)
                        X.Proxy.Server = _ProxyServer
                        X.Proxy.Port = Integer.Parse(_ProxyPort)
                        X.Proxy.User = _ProxyUsername
                        X.Proxy.Password = _ProxyPassword
                    End If
                Catch
                    If _UseProxy Then Throw
                End Try
                ' Sends the application's product name as the user agent.
                X.Config("UserAgent=" & My.Application.Info.ProductName)
                X.GetFeed(RSSFeed)

                ' The column set is fixed, so the table always has these twelve columns even when
                ' the feed has no items. OpenDataWork relies on this when it decides whether to
                ' try Atom.
                retDataTable = New DataTable("items")
                With retDataTable
                    ' Sequence holds the item's 1-based position in the feed and is the only
                    ' numeric column.
                    .Columns.Add("Sequence", Type.GetType("System.Double"))
                    .Columns.Add("Author")
                    .Columns.Add("Category")
                    .Columns.Add("CategoryDomain")
                    .Columns.Add("Comments")
                    .Columns.Add("Description")
                    .Columns.Add("Link")
                    .Columns.Add("PubDate", Type.GetType("System.DateTime"))
                    .Columns.Add("Source")
                    .Columns.Add("SourceURL")
                    .Columns.Add("Title")
                    .Columns.Add("EnclosureURL")
                    ' The raw XML of every item is captured before any field is changed below, for
                    ' the image search in GetImageURL.
                    Dim ItemsXML As List(Of String) = New List(Of String)
                    For I As Integer = 0 To X.Items.Count - 1
                        ItemsXML.Add(X.Items(I).ItemXML)
                    Next

                    ' A large cap stands for no limit. A positive ServerSideFirstRows replaces it,
                    ' so a value of 5 stops the loop after five rows.
                    Dim MaxRows As Double = 999999999
                    If _ServerSideFirstRows > 0 Then MaxRows = _ServerSideFirstRows
                    For RowCounter As Integer = 0 To X.Items.Count - 1
                        If retDataTable.Rows.Count >= MaxRows Then Exit For
                        ' The cleaned values are written back into the component's item before
                        ' being copied into the row, so the line-feed step below works on the
                        ' cleaned text.
                        X.Items(RowCounter).Author = StripTags(_RemoveHTML, X.Items(RowCounter).Author)
                        X.Items(RowCounter).Category = StripTags(_RemoveHTML, X.Items(RowCounter).Category)
                        X.Items(RowCounter).CategoryDomain = StripTags(_RemoveHTML, X.Items(RowCounter).CategoryDomain)
                        X.Items(RowCounter).Comments = StripTags(_RemoveHTML, X.Items(RowCounter).Comments)
                        X.Items(RowCounter).Description = StripTags(_RemoveHTML, X.Items(RowCounter).Description)
                        X.Items(RowCounter).Link = StripTags(_RemoveHTML, X.Items(RowCounter).Link)
                        X.Items(RowCounter).Source = StripTags(_RemoveHTML, X.Items(RowCounter).Source)
                        X.Items(RowCounter).Title = StripTags(_RemoveHTML, X.Items(RowCounter).Title)
                        Dim WorkString As String = ""
                        WorkString = X.Items(RowCounter).EnclosureUrl
                        ' The image URL is resolved in steps, and each later step that succeeds
                        ' overrides the earlier one. The order is the enclosure URL, then
                        ' media:content, then media:thumbnail, and last the raw item XML, which is
                        ' used only when everything else left it empty. A lookup that throws
                        ' leaves the previous value.
                        Try
                            ' RSS: Try media content to overrule the RSS EnclosureURL
                            WorkString = X.GetProperty("item[" & CStr(RowCounter + 1) & "]/media:content@url")
                        Catch ex As Exception
                        End Try
                        Try
                            ' RSS: Try media thumbnail to overrule the RSS EnclosureURL
                            WorkString = X.GetProperty("item[" & CStr(RowCounter + 1) & "]/media:thumbnail@url")
                        Catch ex As Exception
                        End Try
                        Try
                            ' If still not found, find image in entire XML
                            If WorkString = "" Then WorkString = GetImageURL(ItemsXML(RowCounter))
                        Catch ex As Exception
                        End Try

                        ' WorkString is cleaned of tags here. The line-feed step below starts
                        ' again from WorkString and so applies to the uncleaned value.
                        X.Items(RowCounter).EnclosureUrl = StripTags(_RemoveHTML, WorkString)
                        If _RemoveLineFeeds Then
                            X.Items(RowCounter).Author = StripLineFeeds(X.Items(RowCounter).Author)
                            X.Items(RowCounter).Category = StripLineFeeds(X.Items(RowCounter).Category)
                            X.Items(RowCounter).CategoryDomain = StripLineFeeds(X.Items(RowCounter).CategoryDomain)
                            X.Items(RowCounter).Comments = StripLineFeeds(X.Items(RowCounter).Comments)
                            X.Items(RowCounter).Description = StripLineFeeds(X.Items(RowCounter).Description)
                            X.Items(RowCounter).Link = StripLineFeeds(X.Items(RowCounter).Link)
                            X.Items(RowCounter).Source = StripLineFeeds(X.Items(RowCounter).Source)
                            X.Items(RowCounter).Title = StripLineFeeds(X.Items(RowCounter).Title)
                            X.Items(RowCounter).EnclosureUrl = StripLineFeeds(WorkString)
                        End If

                        ' The values are copied into the row after PPTrim has removed carriage
                        ' returns and line feeds and trimmed the ends.
                        Dim DtRow As DataRow = retDataTable.NewRow
                        DtRow("Sequence") = RowCounter + 1
                        DtRow("Author") = PPTrim(X.Items(RowCounter).Author)
                        DtRow("Category") = PPTrim(X.Items(RowCounter).Category)
                        DtRow("CategoryDomain") = PPTrim(X.Items(RowCounter).CategoryDomain)
                        DtRow("Comments") = PPTrim(X.Items(RowCounter).Comments)
                        DtRow("Description") = PPTrim(X.Items(RowCounter).Description)
                        DtRow("Link") = PPTrim(X.Items(RowCounter).Link)
                        ' Dates that IsDate accepts are parsed with US English rules. Others go to
                        ' ConvertDateTime, and a value that neither can read becomes DBNull.
                        If IsDate(X.Items(RowCounter).PubDate) Then
                            DtRow("PubDate") = ConvertDateToLocalCulture(X.Items(RowCounter).PubDate)
                        Else
                            Try
                                DtRow("PubDate") = ConvertDateTime(X.Items(RowCounter).PubDate)
                            Catch
                                DtRow("PubDate") = DBNull.Value
                            End Try
                        End If
                        DtRow("Source") = PPTrim(X.Items(RowCounter).Source)
                        DtRow("SourceURL") = PPTrim(X.Items(RowCounter).SourceURL)
                        DtRow("Title") = PPTrim(X.Items(RowCounter).Title)
                        DtRow("EnclosureUrl") = PPTrim(X.Items(RowCounter).EnclosureUrl)
                        retDataTable.Rows.Add(DtRow)
                    Next
                    .AcceptChanges()
                End With

                Return retDataTable
            End If
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the address as an Atom feed with the IPWorks Atoms component and fills a fixed
    ''' twelve-column table, one row per entry up to the server-side cap, with the same cleaning
    ''' steps as _GetRSS. The Description, Comments, SourceURL and Content columns are created but
    ''' not filled here.
    ''' </summary>
    Private Function _GetAtom(ByVal url As String, _
                              ByVal UseArticlesWithPicturesOnly As Boolean, _
                              ByVal RemoveUnexistingImages As Boolean) As DataTable
        Try
            Dim retDataTable As New DataTable
            ' DataTable column names are matched without regard to case, so the row assignments to
            ' "Author" below reach this column.
            retDataTable.Columns.Add(New DataColumn("author", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Category", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("CategoryDomain", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Comments", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Description", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Link", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("PubDate", Type.GetType("System.DateTime")))
            retDataTable.Columns.Add(New DataColumn("Source", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("SourceURL", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Title", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("EnclosureURL", Type.GetType("System.String")))
            retDataTable.Columns.Add(New DataColumn("Content", Type.GetType("System.String")))

            Dim X As nsoftware.IPWorksSSL.Atoms
            X = New nsoftware.IPWorksSSL.Atoms
            X = New nsoftware.IPWorksSSL.Atoms
            X.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            X.Timeout = Me.QueryTimeOut
            Try
                ' Without a configured proxy, automatic proxy and firewall detection is switched
                ' on, which the RSS path does not do. With a proxy, a bad value such as a
                ' non-numeric port is rethrown.
                If _UseProxy Then
                    RaiseEvent LogDebug("Using proxy " & _ProxyServer & ":" & _ProxyPort)
                    X.Proxy.Server = _ProxyServer
                    X.Proxy.Port = Integer.Parse(_ProxyPort)
                    X.Proxy.User = _ProxyUsername
                    X.Proxy.Password = _ProxyPassword
                Else
                    X.Proxy.AutoDetect = True
                    X.Firewall.AutoDetect = True
                End If
            Catch
                If _UseProxy Then Throw
            End Try
            X.Config("UserAgent=" & My.Application.Info.ProductName)
            X.GetFeed(url)

            ' The same row cap as in _GetRSS: a positive ServerSideFirstRows limits the rows, and
            ' otherwise the large cap applies.
            Dim MaxRows As Double = 999999999
            If _ServerSideFirstRows > 0 Then MaxRows = _ServerSideFirstRows
            For RowCounter As Integer = 0 To X.Entries.Count - 1
                If retDataTable.Rows.Count >= MaxRows Then Exit For
                Dim DtRow As DataRow = retDataTable.NewRow

                ' Entry fields are cleaned in place on the component before being copied into the
                ' row.
                X.Entries(RowCounter).AuthorName = StripTags(_RemoveHTML, X.Entries(RowCounter).AuthorName)
                X.Entries(RowCounter).CategoryLabel = StripTags(_RemoveHTML, X.Entries(RowCounter).CategoryLabel)
                X.Entries(RowCounter).CategoryTerm = StripTags(_RemoveHTML, X.Entries(RowCounter).CategoryTerm)
                X.Entries(RowCounter).LinkHref = StripTags(_RemoveHTML, X.Entries(RowCounter).LinkHref)
                X.Entries(RowCounter).Source = StripTags(_RemoveHTML, X.Entries(RowCounter).Source)
                X.Entries(RowCounter).Title = StripTags(_RemoveHTML, X.Entries(RowCounter).Title)

                If _RemoveLineFeeds Then
                    X.Entries(RowCounter).AuthorName = StripLineFeeds(X.Entries(RowCounter).AuthorName)
                    X.Entries(RowCounter).CategoryLabel = StripLineFeeds(X.Entries(RowCounter).CategoryLabel)
                    X.Entries(RowCounter).CategoryTerm = StripLineFeeds(X.Entries(RowCounter).CategoryTerm)
                    X.Entries(RowCounter).LinkHref = StripLineFeeds(X.Entries(RowCounter).LinkHref)
                    X.Entries(RowCounter).Source = StripLineFeeds(X.Entries(RowCounter).Source)
                    X.Entries(RowCounter).Title = StripLineFeeds(X.Entries(RowCounter).Title)
                End If

                DtRow("Author") = X.Entries(RowCounter).AuthorName
                DtRow("Category") = X.Entries(RowCounter).CategoryLabel
                DtRow("CategoryDomain") = X.Entries(RowCounter).CategoryTerm
                DtRow("Link") = X.Entries(RowCounter).LinkHref
                ' Only dates that IsDate accepts are parsed, with US English rules. Unlike in
                ' _GetRSS there is no second parser, so any other date becomes DBNull.
                If IsDate(X.Entries(RowCounter).Published) Then
                    DtRow("PubDate") = ConvertDateToLocalCulture(X.Entries(RowCounter).Published)
                Else
                    DtRow("PubDate") = DBNull.Value
                End If

                DtRow("Source") = X.Entries(RowCounter).Source
                DtRow("Title") = X.Entries(RowCounter).Title
                ' A PPTrim failure on any field leaves the remaining fields of that row untrimmed,
                ' and the row is still added.
                Try
                    DtRow("Author") = PPTrim(DtRow("Author"))
                    DtRow("Category") = PPTrim(DtRow("Category"))
                    DtRow("CategoryDomain") = PPTrim(DtRow("CategoryDomain"))
                    DtRow("Link") = PPTrim(DtRow("Link"))
                    DtRow("Source") = PPTrim(DtRow("Source"))
                    DtRow("Title") = PPTrim(DtRow("Title"))
                Catch ex As Exception
                End Try
                ' The thumbnail lookup runs after the content lookup and overwrites it. A failing
                ' lookup stores an empty string, so a failed thumbnail lookup also clears a
                ' content URL found just before.
                Try
                    DtRow("EnclosureURL") = X.GetProperty("item[" & CStr(RowCounter + 1) & "]/media:content@url")
                Catch ex As Exception
                    DtRow("EnclosureURL") = ""
                End Try
                Try
                    DtRow("EnclosureURL") = X.GetProperty("item[" & CStr(RowCounter + 1) & "]/media:thumbnail@url")
                Catch ex As Exception
                    DtRow("EnclosureURL") = ""
                End Try
                retDataTable.Rows.Add(DtRow)
            Next

            retDataTable.AcceptChanges()
            Return retDataTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the text between the first two double quotes after the first "media:content url=" in
    ''' the item XML. For example, media:content url="pic.jpg" gives pic.jpg. When no such text is
    ''' found, or the value is not in double quotes, it returns an empty string.
    ''' </summary>
    Private Function GetImageURL(ByVal xml As String) As String
        Try
            ' The match is case-sensitive and needs exactly one space before url.
            Dim ix As Integer = xml.IndexOf("media:content url=")
            If ix > -1 Then
                Dim s As String = xml.Substring(ix, xml.Length - ix)
                Dim p1 As Integer = s.IndexOf("""")
                Dim p2 As Integer = s.IndexOf("""", p1 + 1)
                ' Both quote positions must exist. A p1 of -1 makes the second search start at 0,
                ' which also finds nothing when there are no quotes.
                If p1 > -1 And p2 > -1 Then
                    Return s.Substring(p1 + 1, p2 - p1 - 1)
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces each non-empty image URL in a copy of the table with a local file path from
    ''' GetImageLocally. Any exception returns the original table unchanged, because it was never
    ''' modified.
    ''' </summary>
    Private Function GetImagesLocally(ByVal dtresults As DataTable) As DataTable
        Try
            ' The copy is edited, not the input, so a failure partway through cannot leave the
            ' input half converted.
            GetImagesLocally = dtresults.Copy
            For Each dtrow As DataRow In GetImagesLocally.Rows
                If dtresults.Columns.Contains("EnclosureURL") Then If CStr(dtrow.Item("EnclosureURL") & "") <> "" Then dtrow("EnclosureURL") = GetImageLocally(dtrow("EnclosureURL"))
                If dtresults.Columns.Contains("MediaContentURL") Then If CStr(dtrow.Item("MediaContentURL") & "") <> "" Then dtrow("MediaContentURL") = GetImageLocally(dtrow("MediaContentURL"))
                If dtresults.Columns.Contains("MediaThumbnailURL") Then If CStr(dtrow.Item("MediaThumbnailURL") & "") <> "" Then dtrow("MediaThumbnailURL") = GetImageLocally(dtrow("MediaThumbnailURL"))
            Next
            GetImagesLocally.AcceptChanges()
        Catch ex As Exception
            Return dtresults
        End Try
    End Function

    ''' <summary>
    ''' Removes every carriage return and line feed and trims the ends. Nothing in gives Nothing
    ''' out, because the function result is never assigned in that case.
    ''' </summary>
    Private Function PPTrim(ByVal s As String) As String
        Try
            If Not s Is Nothing Then
                PPTrim = Trim(s.Replace(vbCr, "").Replace(vbLf, ""))
            End If
        Catch ex As Exception
            Return s
        End Try
    End Function


    ''' <summary>
    ''' Downloads an image into a News folder under the temp directory and returns the local path.
    ''' An existing file with the same derived name is reused. It returns an empty string when the
    ''' temp directory is missing or the server's answer is not OK, and it returns the original URL
    ''' when an error is thrown.
    ''' </summary>
    Private Function GetImageLocally(ByVal url As String) As String
        Try
            ' Static locals keep their values between calls on the same instance. The first
            ' cleanup runs once a minute has passed since the first call, and later cleanups run
            ' hourly.
            Static StaticNextClean As Date = Now.AddMinutes(1)
            Static FirstTime As Boolean = True
            Dim tempimagemap As String = My.Computer.FileSystem.SpecialDirectories.Temp
            If System.IO.Directory.Exists(tempimagemap) Then
                tempimagemap = tempimagemap & "\" & My.Application.Info.Title & "\News"
                Try
                    ' Files whose last access lies 12 hours or more in the past are deleted. A
                    ' failure to delete one file is logged, and the loop goes on with the others.
                    If Now > StaticNextClean Then
                        LogMessageToFile("GetImageLocally Cleaning up")
                        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(tempimagemap)
                        For Each fi As IO.FileInfo In di.GetFiles
                            Dim ts As TimeSpan = Now.ToUniversalTime.Subtract(fi.LastAccessTime.ToUniversalTime)
                            If ts.TotalHours >= 12 Then
                                Try
                                    fi.Delete()
                                    LogMessageToFile("File info, deleted: " & fi.Name)
                                Catch ex As Exception
                                    LogMessageToFile("Error at delete: " & ex.Message)
                                End Try
                            End If
                        Next
                        StaticNextClean = Now.AddMinutes(60)
                        LogMessageToFile("GetImageLocally Next Clean up at " & StaticNextClean.ToString)

                    End If
                Catch ex As Exception
                End Try
                ' The folder is created on demand and checked again, so an empty string is
                ' returned if it could not be made.
                If Not System.IO.Directory.Exists(tempimagemap) Then System.IO.Directory.CreateDirectory(tempimagemap)
                If System.IO.Directory.Exists(tempimagemap) Then
                    'Define a new filename in temp folder; the actual name will come later.
                    Dim RandomName As String = System.IO.Path.GetRandomFileName()
                    Dim tempFilename As String = System.IO.Path.Combine(tempimagemap, IO.Path.GetFileNameWithoutExtension(RandomName) & IO.Path.GetExtension(url))

                    ' Now, let's change the temp filename to something meaningfull...
                    Try
                        ' The URL itself becomes the file name once characters that are invalid in
                        ' file names, such as colons and slashes, are dropped. The same URL
                        ' therefore maps to the same file and can be reused.
                        tempFilename = String.Join("", url.Split(Path.GetInvalidFileNameChars()))
                    Catch
                    End Try

                    ' Only the name part of the value above is kept and joined to the folder, with
                    ' the URL's extension added so that the saved file keeps its image type.
                    tempFilename = tempimagemap & "\" & IO.Path.GetFileNameWithoutExtension(tempFilename) & IO.Path.GetExtension(url)

                    ' We have to check if the url length results in a temp filename with a path longer than the max path length of 258...
                    Try
                        ' The full path is kept to 250 characters by keeping only the tail of the
                        ' name. For example, a 40-character folder path and a 230-character name
                        ' total 270, so only the last 210 characters of the full path are kept
                        ' after the folder.
                        Dim DirectoryPathLength = Path.GetDirectoryName(tempFilename).Length
                        Dim FileNameLength = Path.GetFileName(tempFilename).Length
                        Dim MaxCharInPath = 250
                        If DirectoryPathLength + FileNameLength > MaxCharInPath Then
                            tempFilename = tempimagemap & "\" & tempFilename.Substring(tempFilename.Length - (MaxCharInPath - DirectoryPathLength))
                        End If
                    Catch ex As Exception

                    End Try

                    ' Reuse the file if it was downloaded before
                    If IO.File.Exists(tempFilename) Then
                        ' A file already on disk is returned without a new download, which also
                        ' keeps cleanup from deleting files that are still in use.
                        Try
                            Return tempFilename
                        Catch ex As Exception
                        End Try
                    End If
                    LogMessageToFile("GetImageLocally tempfilename " & tempFilename & " will be downloaded.")
                    'create the web request for the image specified 
                    Dim wrmovie As System.Net.HttpWebRequest
                    ' The cast to HttpWebRequest assumes an http or https URL. Any other scheme
                    ' fails and ends in the outer Catch, which returns the URL.
                    wrmovie = System.Net.WebRequest.Create(url)
                    Try
                        ' A proxy error is logged and ends the download, so the URL is returned.
                        If _UseProxy Then
                            Dim wp As System.Net.WebProxy
                            ' A port that Integer.Parse rejects is logged and rethrown, and the
                            ' outer Catch then returns the original URL.
                            wp = New System.Net.WebProxy(Me.ProxyServer, Integer.Parse(_ProxyPort))
                            wp.Credentials = New System.Net.NetworkCredential(_ProxyUsername, Me.ProxyPassword)
                            wrmovie.Proxy = wp
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Proxy settings error: " & ex.Message)
                        Throw
                    End Try


                    'create the web response from the web request 
                    Dim response As System.Net.HttpWebResponse
                    ' Using disposes the response on every path out of this block, including the
                    ' early Return after saving.
                    response = wrmovie.GetResponse
                    Using response

                    'check to see if it responded 
                    If wrmovie.HaveResponse Then
                        'check if the response from the web server was ok 
                        If response.StatusCode = System.Net.HttpStatusCode.OK Then
                            ' The bytes are decoded as an image before anything is written, so
                            ' content that is not an image throws and the URL is returned instead.
                            Dim sourceImage As Drawing.Image = Drawing.Image.FromStream(response.GetResponseStream)
                            Using sourceImage
                            ' The file is deleted before saving, and a failed delete is only
                            ' logged, so Save may then fail and send control to the outer Catch.
                            If IO.File.Exists(tempFilename) Then
                                Try
                                    LogMessageToFile("Temp file exists. Deleting " & tempFilename)
                                    IO.File.Delete(tempFilename)
                                Catch ex As Exception
                                    LogMessageToFile("Error on deleting temp file " & tempFilename & ": " & ex.Message)
                                End Try
                            End If

                            sourceImage.Save(tempFilename)
                            End Using
                            sourceImage = Nothing

                            response = Nothing
                            wrmovie = Nothing
                            Return tempFilename
                        End If
                    End If
                    response = Nothing
                    wrmovie = Nothing
                    End Using
                End If
            End If
            ' Reached when the temp folder is unavailable or the server's answer was not OK.
            Return ""
        Catch ex As Exception
            LogMessageToFile("Error at GetImageLocally " & url & ": " & ex.Message)
            ' On any error the caller gets the remote URL back, so the row still points at the
            ' image online.
            Return url
        End Try
    End Function


    ''' <summary>
    ''' Parses a date string whose last three characters are dropped first, reading it as UTC and
    ''' returning it as local time. Nothing, or a string of three characters or fewer, returns the
    ''' default DateTime. Text that cannot be parsed throws, which _GetRSS turns into DBNull.
    ''' </summary>
    Private Shared Function ConvertDateTime(ByVal inputValue As String) As DateTime
        If inputValue Is Nothing Then Return Nothing

        If (inputValue.Length > 3) Then
            inputValue = inputValue.Substring(0, inputValue.Length - 3)
        Else
            Return Nothing
        End If

        Dim foo As DateTime
        ' The text is parsed with the current culture's rules, so the same feed text can parse
        ' differently on machines with different regional settings.
        If DateTime.TryParse _
            (inputValue, _
             System.Globalization.CultureInfo.CurrentCulture, _
             System.Globalization.DateTimeStyles.AssumeUniversal, _
             foo) _
        Then
            foo = DateTime.SpecifyKind(foo, DateTimeKind.Utc)

            Return foo.ToLocalTime()
        Else
            Throw New ArgumentException("Invalid date was provided!")
        End If
    End Function

    ''' <summary>
    ''' WithEvents wires the Handles clause to whatever timer is assigned, so the replacement timer
    ''' made in AutoRefresh gets the handler without an explicit AddHandler.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' On each tick the feed is fetched again. When OpenData stored a different table object and
    ''' shuffling is on, the new data is shuffled, and its NewData is raised from there.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            Dim OldData As DataTable = _Data
            Me.OpenData()
            ' Comparing references tells whether OpenData replaced the table, because it assigns
            ' _Data only when the data changed.
            If _Randomize AndAlso OldData IsNot _Data Then RandomizeRows()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The timer is restarted only while AutoRefresh is still on, so setting it off or
            ' calling Dispose prevents a restart after a tick that is already running.
            If _tmrRefresh IsNot Nothing Then
                If _AutoRefresh Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Parses with US English rules whatever the machine's culture is; text that does not fit those
    ''' rules throws.
    ''' </summary>
    Private Function ConvertDateToLocalCulture(ByVal d As String) As Date
        Dim US As Globalization.CultureInfo = New Globalization.CultureInfo("en-US")
        Return Convert.ToDateTime(d, US)
    End Function

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Clearing the flag first keeps a tick that is running from restarting the timer in its
        ' Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the flag that OpenData sets when it stores changed data, so the next HasNewData
    ''' reports only later changes.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    ''' <summary>
    ''' Stays True from the first changed fetch until ResetNewData, however many fetches happen in
    ''' between.
    ''' </summary>
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

    ''' <summary>
    ''' Matches the extension anywhere in the URL without regard to case, so a query string after
    ''' ".jpg" still counts as an image, and so does ".jpg" inside a folder name.
    ''' </summary>
    Private Function IsImage(ByVal url As String) As Boolean
        If url.ToUpper.Contains(".JPG") Then Return True
        If url.ToUpper.Contains(".GIF") Then Return True
        If url.ToUpper.Contains(".PNG") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Tells whether an image exists. An address starting with http is checked with a HEAD request,
    ''' where any error or timeout counts as missing and is logged. Any other text is checked as a
    ''' local file path, and Nothing gives False.
    ''' </summary>
    Private Function ImageExists(ByVal url As String) As Boolean
        If Not url Is Nothing Then
            If url.ToLower.StartsWith("http") Then
                Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
                ' HEAD asks only for headers, so the image is not downloaded; the timeout is 10000
                ' milliseconds, which is 10 seconds.
                request.Method = "HEAD"
                request.Timeout = 10000
                Try
                    request.GetResponse()
                    request = Nothing
                    Return True
                Catch ex As Exception
                    LogMessageToFile("Error ImageExists: " & url & ". " & ex.Message)
                    request = Nothing
                    Return False
                End Try
            Else
                Return System.IO.File.Exists(url)
            End If
        End If
    End Function

End Class
End Namespace
