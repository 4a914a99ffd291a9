' Holds the settings for one Facebook page query tied to a PowerPoint presentation, fetches that
' page's details into a single-row DataTable, and reshapes the table with optional filter, sort,
' row, column and text clean-up steps. The settings round-trip through TagString as one
' line-feed-separated string, so they can be stored with the presentation and restored later.
' GetData and Refresh decide whether to reuse the held table, read it from the disk cache, or call
' OpenData. OpenData runs under a lock so the refresh timer's thread and direct callers never
' fetch at the same time. When a fetch yields a changed table, OpenData keeps it, writes it to the
' cache, sets the new-data flag and raises NewData.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Namespace DataProvider
''' <summary>
''' Callers get results either by pulling with GetData or Refresh, or by handling NewData, which
''' fires from OpenData only when a fetch differs from the held table.
''' </summary>
Public Class DynamicLikes

#Region "Private Fields"

    ''' <summary>
    ''' Taken from field 0 of a restored tag string and passed to the cache, together with GUID and
    ''' the presentation path, when cache entries are read and written.
    ''' </summary>
    Private _QueryID As String
    ''' <summary>
    ''' Left as Nothing until the GUID getter creates a value or TagString restores one.
    ''' </summary>
    Private _GUID As String

    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of each OpenData call with the page URL.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)


    ''' <summary>
    ''' Upper bound of OpenData's attempt loop; at 1 the loop body runs once.
    ''' </summary>
    Private Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by most setting setters, by Refresh when the data is stale, and cleared after a cache
    ''' hit or a completed fetch; GetData fetches while it is True.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Kept in UTC. The starting value lies far in the past, so the first non-forced Refresh finds
    ''' the data stale.
    ''' </summary>
    Private _LastRefresh As DateTime = New DateTime(2000, 1, 1)
    ''' <summary>
    ''' Set by OpenData when a fetch brings changed data; only ResetNewData clears it.
    ''' </summary>
    Private _NewData As Boolean = False

    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes

    Private _PresentationFilename As String = ""

    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' In seconds: Refresh adds it to _LastRefresh with AddSeconds, and AutoRefresh multiplies it
    ''' by 1000 to get the timer interval in milliseconds.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    ''' <summary>
    ''' The last accepted result table; Nothing until a cache read or a fetch fills it.
    ''' </summary>
    Private _Data As DataTable
    '
    ' Query
    Private _QueryName As String = ""

    Private _FacebookURL As String = ""
    Private _FacebookID As String = ""

    Private _ServerSideFirstRows As Double
    '
    ' Refresh restrictions
    Private _AddRowNumbers As Boolean = False

    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes since local midnight, compared in OpenData against Hour * 60 + Minute; for example
    ''' 23:00 is 1380.
    ''' </summary>
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double

    Private _RemoveHTML As Boolean = False
    Private _RemoveLineFeeds As Boolean = False
    '
    ' Proxy
    Private _UseProxy As Boolean = False
    Private _ProxyServer As String = ""
    Private _ProxyPort As String = ""
    Private _ProxyUsername As String = ""
    Private _ProxyPassword As String = ""
    '
    ' Sorting
    Private _SortData As Boolean = False
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    '
    ' Special row selection
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    '
    ' Special column selection
    Private _SpecialColumnSelection As Boolean
    Private _ColumnsRightToLeft As Boolean
    Private _ColumnSelection As String
    '
    ' Filtering
    Private _FilterData As Boolean
    Private _FilterString As String
    '
    ' TimeOut
    Private _QueryTimeout As Integer = 30

    ''' <summary>
    ''' When True, GetData tries the disk cache before fetching, and OpenData writes each changed
    ''' table back to it.
    ''' </summary>
    Private _UseDataCaching As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable with the filter string when filtering is on.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Only the presentation's full path is kept, for use as part of the cache key; a non-empty Tag
    ''' restores every stored setting through the TagString setter.
    ''' </summary>
    Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)
        MyBase.New()

        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        ' An empty tag leaves the field defaults in place, such as a 60-second rate and a
        ' 30-second timeout.
        If Not Tag = "" Then
            Me.TagString = Tag
        End If


    End Sub
#End Region

    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property


    ''' <summary>
    ''' Serialises the settings to one string with a line feed between fields, so the order of
    ''' fields in the getter and the setter is the format itself.
    ''' </summary>
    Public Property TagString() As String
        Get
            ' Booleans go out through CInt, so True is written as -1 and False as 0; the filter
            ' string is encoded to a single line first, because a line feed inside it would split
            ' into extra fields.
            TagString = CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _
            _QueryName & vbLf & _
            _FacebookURL & vbLf & _
            _FacebookID & vbLf & _
            CInt(_AddRowNumbers) & vbLf & _
            CInt(_DoNotRefreshBetween) & vbLf & _
            _DoNotRefreshBetweenBegin & vbLf & _
            _DoNotRefreshBetweenEnd & vbLf & _
            CInt(_RemoveHTML) & vbLf & _
            _UseProxy & vbLf & _
            _ProxyServer & vbLf & _
            _ProxyPort & vbLf & _
            _ProxyUsername & vbLf & _
            EncryptString(_ProxyPassword) & vbLf & _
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
            CInt(_ColumnsRightToLeft)

        End Get
        Set(ByVal value As String)
            ' Splits on line feeds only; a tag with N separators yields N + 1 fields, indexed 0 to
            ' N.
            Dim TagStrings() As String = Split(value, vbLf)
            ' Field 0 is taken as the query ID.
            _QueryID = TagStrings(0)
            ' Starts at 4 and is incremented before each read, so the first setting below is read
            ' from field 5 and each later setting from the next field.
            Dim IntDone As Integer = 4


            IntDone += 1
            ' Each read is guarded by the array's upper bound, so a shorter tag leaves the
            ' remaining settings at their current values instead of throwing; a field that CBool
            ' or CDbl cannot convert does throw.
            If TagStrings.GetUpperBound(0) >= IntDone Then
                ' CBool accepts the -1 and 0 that the getter writes, as well as True and False.
                _ContinuousRefresh = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _RefreshRate = CDbl(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _QueryName = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _FacebookURL = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _FacebookID = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _AddRowNumbers = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _DoNotRefreshBetween = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _DoNotRefreshBetweenBegin = CDbl(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _DoNotRefreshBetweenEnd = CDbl(TagStrings(IntDone))
            End If
            '
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _RemoveHTML = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _UseProxy = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ProxyServer = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ProxyPort = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ProxyUsername = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ProxyPassword = EncryptString(TagStrings(IntDone))
            End If
            '
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortData = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortColumn1 = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortColumn2 = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortColumn3 = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortAD1 = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortAD2 = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SortAD3 = TagStrings(IntDone)
            End If
            '
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SpecialRowSelection = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _RowSelectionStartPosition = CDbl(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _RowSelectionNumberOfRows = CDbl(TagStrings(IntDone))
            End If
            '
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _RemoveLineFeeds = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            'Filter
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _FilterData = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                ' Reverses the single-line encoding the getter applies.
                _FilterString = DecodeSQLOneLine(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _QueryTimeout = CInt(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ServerSideFirstRows = CDbl(TagStrings(IntDone))
            End If
            IntDone += 1

            ' GUID
            If TagStrings.GetUpperBound(0) >= IntDone Then
                ' Restoring the stored GUID keeps the cache key the same across sessions, so a
                ' cached table written earlier can be found again.
                Me._GUID = TagStrings(IntDone)
            End If
            IntDone += 1

            'Special column selection
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _SpecialColumnSelection = CBool(TagStrings(IntDone))
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ColumnSelection = TagStrings(IntDone)
            End If
            IntDone += 1
            If TagStrings.GetUpperBound(0) >= IntDone Then
                _ColumnsRightToLeft = CBool(TagStrings(IntDone))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Forms part of the cache key, and the getter writes it into the tag string.
    ''' </summary>
    Public Property GUID As String
        Get
            ' Created lazily on first read, so a setting that was never saved still gets a stable
            ' key for the rest of this object's life.
            If Me._GUID Is Nothing Then
                Me._GUID = System.Guid.NewGuid().ToString()
            End If
            Return Me._GUID
        End Get
        Set(value As String)
            Me._GUID = value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            QueryName = _QueryName
        End Get
        Set(ByVal value As String)
            _QueryName = value
        End Set
    End Property
    Public Property PresentationFilename() As String
        Get
            PresentationFilename = _PresentationFilename
        End Get
        Set(ByVal value As String)
            _PresentationFilename = value
        End Set
    End Property
    ''' <summary>
    ''' This setter and the other setting setters below mark the data as needing a refresh, so the
    ''' next GetData refetches with the new settings; the FacebookURL and FacebookID setters do not.
    ''' </summary>
    Public Property RefreshContinuously() As Boolean
        Get
            RefreshContinuously = _ContinuousRefresh
        End Get
        Set(ByVal value As Boolean)
            _ContinuousRefresh = value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property RefreshRate() As Double
        Get
            RefreshRate = _RefreshRate
        End Get
        Set(ByVal value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ServerSideFirstRows() As Double
        Get
            ServerSideFirstRows = _ServerSideFirstRows
        End Get
        Set(ByVal value As Double)
            _ServerSideFirstRows = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AddRowNumbers() As Boolean
        Get
            AddRowNumbers = _AddRowNumbers
        End Get
        Set(ByVal value As Boolean)
            _AddRowNumbers = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            DoNotRefreshBetween = _DoNotRefreshBetween
        End Get
        Set(ByVal value As Boolean)
            _DoNotRefreshBetween = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenBegin = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal value As Double)
            _DoNotRefreshBetweenEnd = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            RemoveHTML = _RemoveHTML
        End Get
        Set(ByVal value As Boolean)
            _RemoveHTML = value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Proxy
    Public Property UseProxy() As Boolean
        Get
            UseProxy = _UseProxy
        End Get
        Set(ByVal Value As Boolean)
            _UseProxy = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ProxyServer() As String
        Get
            ProxyServer = _ProxyServer
        End Get
        Set(ByVal Value As String)
            _ProxyServer = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ProxyPort() As String
        Get
            ProxyPort = _ProxyPort
        End Get
        Set(ByVal Value As String)
            _ProxyPort = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ProxyUsername() As String
        Get
            ProxyUsername = _ProxyUsername
        End Get
        Set(ByVal Value As String)
            _ProxyUsername = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            ProxyPassword = _ProxyPassword
        End Get
        Set(ByVal Value As String)
            _ProxyPassword = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            RemoveLineFeeds = _RemoveLineFeeds
        End Get
        Set(ByVal value As Boolean)
            _RemoveLineFeeds = value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Sorting
    Public Property SortData() As Boolean
        Get
            SortData = _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortColumn1() As String
        Get
            SortColumn1 = _SortColumn1
        End Get
        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortColumn2() As String
        Get
            SortColumn2 = _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortColumn3() As String
        Get
            SortColumn3 = _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortAD1() As String
        Get
            SortAD1 = _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortAD2() As String
        Get
            SortAD2 = _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SortAD3() As String
        Get
            SortAD3 = _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Row selection
    Public Property SpecialRowSelection() As Boolean
        Get
            SpecialRowSelection = _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property RowSelectionStartPosition() As Double
        Get
            RowSelectionStartPosition = _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property RowSelectionNumberOfRows() As Double
        Get
            RowSelectionNumberOfRows = _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Column selection
    Public Property SpecialColumnSelection() As Boolean
        Get
            SpecialColumnSelection = _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ColumnSelection() As String
        Get
            ColumnSelection = _ColumnSelection
        End Get
        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property ColumnsRightToLeft() As Boolean
        Get
            ColumnsRightToLeft = _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Filtering
    Public Property FilterData() As Boolean
        Get
            FilterData = _FilterData
        End Get
        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            FilterString = _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property
    '
    ' Query
    Public Property QueryTimeOut() As Integer
        Get
            ' A stored 0 is replaced by 30 and kept, so reads never return 0.
            If _QueryTimeout = 0 Then
                _QueryTimeout = 30
            End If
            QueryTimeOut = _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property
    ''' <summary>
    ''' Turning it on replaces any existing timer with a new one-shot timer, so calling it twice
    ''' does not leave two timers running; the interval is taken from the refresh rate at that
    ''' moment.
    ''' </summary>
    Public Property AutoRefresh() As Boolean
        Get
            AutoRefresh = _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                    _tmrRefresh.Dispose()
                End If
                _tmrRefresh = New System.Timers.Timer()
                ' One-shot: the Elapsed handler restarts the timer only after OpenData returns, so
                ' timed fetches never overlap.
                _tmrRefresh.AutoReset = False
                ' A rate of 60 seconds gives an interval of 60000 milliseconds.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    ' The timer is only stopped, not disposed, so setting AutoRefresh back to True
                    ' disposes it and builds a new one.
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that _tmrRefresh_Elapsed handles its Elapsed event.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer

    ''' <summary>
    ''' Unlike the other setting setters, this one and FacebookID do not set _NeedsRefresh, so the
    ''' next GetData keeps the held data unless a refresh is flagged another way.
    ''' </summary>
    Public Property FacebookURL() As String
        Get
            FacebookURL = _FacebookURL
        End Get
        Set(ByVal Value As String)
            _FacebookURL = Value
        End Set
    End Property

    Public Property FacebookID() As String
        Get
            FacebookID = _FacebookID
        End Get
        Set(ByVal Value As String)
            _FacebookID = Value
        End Set
    End Property

#Region "Methods"
    Public Delegate Sub NewDataEventHandler(ByVal Data As DataTable)
    Public Event NewData As NewDataEventHandler

    ''' <summary>
    ''' True when a page URL is set; the page ID is not checked here, although OpenDataWork needs
    ''' both.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If _FacebookURL IsNot Nothing AndAlso _FacebookURL.Length > 0 Then
            Level1Completed = True
        Else
            Level1Completed = False
        End If
    End Function
    ''' <summary>
    ''' Fetches the data first if nothing is held yet, then returns the column names sorted
    ''' alphabetically, not in table order.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim lstColumns As New List(Of String)
            If _Data Is Nothing Then
                OpenData()
            End If
            For Each col As DataColumn In _Data.Columns
                lstColumns.Add(col.ColumnName)
            Next
            lstColumns.Sort()
            Return lstColumns
        Catch ex As Exception
            ' The new exception carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the held table. It fills the table from the cache or a fetch when the table is
    ''' missing, and refetches when a refresh is flagged.
    ''' </summary>
    Public Function GetData() As DataTable
        ' The cache is read only when no table is held, caching is on and continuous refresh is
        ' on; the cache call also receives the refresh settings.
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim c As New Cache
            Dim dtCache As DataTable = c.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not dtCache Is Nothing Then
                _Data = dtCache
                ' A cache hit counts as fresh, so the fetch below is skipped unless the table is
                ' still missing.
                _NeedsRefresh = False
            End If
        End If

        ' This also runs when there is no data at all, so GetData fetches on first use even when
        ' no refresh was flagged.
        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()
        End If
        Return _Data
    End Function
    ''' <summary>
    ''' Decides whether a refresh is due, then hands over to GetData, which does the actual loading.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        '
        ' Forced overrules all settings

        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                ' Example: with a rate of 60 and a last refresh at 12:00:00 UTC, a call at
                ' 12:00:30 flags nothing, while one at 12:01:01 flags a refresh.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        ' Even when nothing was flagged, GetData still fetches if no table is held yet.
        GetData()

    End Sub
    ''' <summary>
    ''' Shared by all callers of OpenData on this object, including the timer thread.
    ''' </summary>
    Private ReadOnly _OpenDataLock As New Object
    ''' <summary>
    ''' Fetches a new table unless the quiet-hours window applies. It then replaces the held table
    ''' only when the new one differs, and records the time of the fetch.
    ''' </summary>
    Public Sub OpenData()
        SyncLock _OpenDataLock
        RaiseEvent LogDebug("OpenData " & _FacebookURL)

        Dim ii As Integer = 1

        ' With ccRetries at 1 the body runs once, so the first failure goes straight to the
        ' caller.
        While ii <= ccRetries
            Try
                '
                ' Do not refresh between section
                Dim dtSelected As DataTable
                ' The quiet-hours window applies only when a table is already held, so the first
                ' load always fetches.
                If _DoNotRefreshBetween And _Data IsNot Nothing Then
                    Dim iTimeValue As Double
                    Dim iStartTime As Double
                    Dim iEndTime As Double
                    ' Uses local time, while _LastRefresh is kept in UTC.
                    iTimeValue = Now.Hour * 60 + Now.Minute
                    iStartTime = DoNotRefreshBetweenBegin
                    iEndTime = DoNotRefreshBetweenEnd
                    '
                    ' Sleep over night case: 23:00 - 05:00
                    If iEndTime < iStartTime Then
                        ' Example for 23:00 to 05:00: begin 1380 and end 300 become 1380 and 1740;
                        ' at 02:00 the time 120 becomes 1560, which falls inside, so no fetch; at
                        ' 12:00 the time 720 becomes 2160, which is outside, so the fetch goes
                        ' ahead.
                        iEndTime = iEndTime + 1440 ' add 1440 minutes
                        If iTimeValue < iStartTime Then
                            iTimeValue = iTimeValue + 1440
                        End If
                    End If

                    ' Both ends are inclusive, so a fetch at exactly the begin or end minute is
                    ' skipped.
                    If iStartTime <= iTimeValue And iTimeValue <= iEndTime Then
                        'No do nothing but sleep
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Returning here leaves _NeedsRefresh and _LastRefresh unchanged, so the
                        ' refresh is still pending on the next call; the lock is released on the
                        ' way out.
                        Return
                    End If
                End If
                '
                ' If no sleep, refresh the data
                LogMessageToFile("OpenData " & _FacebookURL)
                ' Kept so the fetched table can be compared with what callers already have.
                Dim dtOldData As DataTable = _Data

                dtSelected = OpenDataWork(_FacebookURL, _FacebookID)

                ' When the tables match, the held table stays as it is and no event fires, but the
                ' refresh still counts as done below.
                If DataTableModified(dtOldData, dtSelected) Then
                    LogMessageToFile("OpenData " & _FacebookURL & " new data detected.")
                    _NewData = True
                    _Data = dtSelected
                    '
                    ' Save data to disk if we have to for later use if we don't have to refresh
                    If _UseDataCaching Then
                        Dim c As New Cache
                        ' The cache entry is keyed by GUID, presentation path and query ID, and
                        ' also receives the refresh settings, matching the read in GetData.
                        c.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' Raised while the lock is held, on whatever thread called OpenData, which may
                    ' be the timer thread.
                    RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData " & _FacebookURL & " no updates found.")
                End If

                _NeedsRefresh = False
                ' Recorded in UTC to match the staleness check in Refresh.
                _LastRefresh = Now.ToUniversalTime

            Catch ErrorObject As System.Threading.ThreadAbortException
            Catch ErrorObject As Exception
                ' On the first attempt the error is passed to the caller; only later attempts
                ' would pause for 25 ms and try again.
                If ii = 1 Then
                    Throw ErrorObject
                Else
                    Threading.Thread.Sleep(25)
                End If
            End Try
            ii += 1
        End While

        End SyncLock
    End Sub
    ''' <summary>
    ''' Builds a fixed 18-column result table and fills at most one row from the page query. It then
    ''' applies the optional reshaping steps, and returns Nothing when the URL or ID is empty.
    ''' </summary>
    Private Function OpenDataWork(ByVal url As String, ByVal ID As String) As DataTable
        Try
            Dim dtResult As New DataTable
            dtResult.TableName = "Facebook"
            ' The column set is created before the query, so the table has the same schema even
            ' when the page returns no rows.
            dtResult.Columns.Add("Name", GetType(String))
            dtResult.Columns.Add("Category", GetType(String))
            dtResult.Columns.Add("Link", GetType(String))
            dtResult.Columns.Add("About", GetType(String))
            dtResult.Columns.Add("Description", GetType(String))
            dtResult.Columns.Add("LocationStreet", GetType(String))
            dtResult.Columns.Add("LocationCity", GetType(String))
            dtResult.Columns.Add("LocationState", GetType(String))
            dtResult.Columns.Add("LocationCountry", GetType(String))
            dtResult.Columns.Add("LocationZip", GetType(String))
            dtResult.Columns.Add("Phone", GetType(String))
            dtResult.Columns.Add("Website", GetType(String))
            dtResult.Columns.Add("Founded", GetType(String))
            dtResult.Columns.Add("Mission", GetType(String))

            ' The four count columns are numeric; the other fourteen are strings.
            dtResult.Columns.Add("Likes", GetType(Double))
            dtResult.Columns.Add("Checkins", GetType(Double))
            dtResult.Columns.Add("TalkingAbout", GetType(Double))
            dtResult.Columns.Add("WereHere", GetType(Double))

            ' Both the URL and the page ID must be non-empty; only the ID goes into the query.
            If If(url, "") <> "" And If(ID, "") <> "" Then
                'Lets set up the connection
                Dim sAccessToken As String = ObtainFacebookAccessToken()
                Dim dt As New DataTable

                Using conn As New System.Data.CData.Facebook.FacebookConnection(sAccessToken)
                    conn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"

                    ' The page ID is passed as a parameter rather than joined into the SQL text.
                    Using cmd As New System.Data.CData.Facebook.FacebookCommand("SELECT * FROM Pages WHERE ID = @ID", conn)
                        cmd.Parameters.Add(New System.Data.CData.Facebook.FacebookParameter("@ID", ID))
                        Using da As New System.Data.CData.Facebook.FacebookDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End Using
                End Using


                ' Only the first returned row is copied; when the page query returns nothing, the
                ' table stays empty but still goes through the steps below.
                If dt.Rows.Count > 0 Then



                    Dim dr As DataRow = dtResult.NewRow
                    dr.Item("Name") = dt.Rows(0).Item("Name")
                    dr.Item("Category") = dt.Rows(0).Item("Category")
                    dr.Item("Link") = dt.Rows(0).Item("Link")
                    dr.Item("About") = dt.Rows(0).Item("About")
                    dr.Item("Description") = dt.Rows(0).Item("Description")
                    dr.Item("LocationStreet") = dt.Rows(0).Item("LocationStreet")
                    dr.Item("LocationCity") = dt.Rows(0).Item("LocationCity")
                    dr.Item("LocationState") = dt.Rows(0).Item("LocationState")
                    dr.Item("LocationCountry") = dt.Rows(0).Item("LocationCountry")
                    dr.Item("LocationZip") = dt.Rows(0).Item("LocationZip")
                    dr.Item("Phone") = dt.Rows(0).Item("Phone")
                    dr.Item("Website") = dt.Rows(0).Item("Website")
                    dr.Item("Founded") = dt.Rows(0).Item("Founded")
                    dr.Item("Mission") = dt.Rows(0).Item("Mission")
                    dr.Item("Likes") = dt.Rows(0).Item("Likes")
                    dr.Item("Checkins") = dt.Rows(0).Item("Checkins")
                    ' The provider's count columns are copied into shorter names, so the shown
                    ' name differs from the source name here and on the next line.
                    dr.Item("TalkingAbout") = dt.Rows(0).Item("TalkingAboutCount")
                    dr.Item("WereHere") = dt.Rows(0).Item("WereHereCount")

                    dtResult.Rows.Add(dr)
                End If

                ' Text replacements run first, so later filtering and sorting see the replaced
                ' values. The order after that matters: the row window is taken after sorting, and
                ' row numbers are added after rows and columns are chosen.
                dtResult = TextReplacements(dtResult)

                If _FilterData Then ' Filter the datatable
                    dtResult = FilterDataTable(_PresentationFilename, dtResult, _FilterString, _Variables)
                End If
                If _SortData Then ' Sort datatable
                    ' Passes the property values, which are the same fields the tag string stores.
                    dtResult = SortDataLocal(dtResult, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                End If
                If _SpecialRowSelection Then
                    dtResult = FilterSpecialRowSelection(dtResult, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                End If
                If _SpecialColumnSelection Then
                    dtResult = FilterSpecialColumnSelection(dtResult, _ColumnSelection)
                End If

                If _AddRowNumbers Then
                    dtResult = AddRowNumber(dtResult)
                End If
                If _RemoveHTML Then
                    dtResult = RemoveHTMLTags(dtResult)
                End If
                If _RemoveLineFeeds Then
                    dtResult = RemoveLineFeedTags(dtResult)
                End If

                ' Marks all rows as unchanged before the copy is returned, so the returned table
                ' has no pending row changes.
                dtResult.AcceptChanges()

                Return dtResult.Copy()
            Else
                ' The URL or ID is missing, so no query is run.
                Return Nothing
            End If

        Catch thr As System.Threading.ThreadAbortException
            ' A thread abort during the fetch ends the function without a result.
            Exit Function
        Catch ErrorObject As Exception
            ' Only the message is kept when rethrowing.
            Throw New Exception(ErrorObject.Message) 'Retry at a later stage

        End Try
    End Function
    '
    ' Refresh timer
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        ' Runs on the timer's thread; OpenData's lock keeps it from overlapping a fetch started by
        ' GetData or Refresh.
        Try
            OpenData()
        Catch ErrorObject As Exception
            Throw New Exception(ErrorObject.Message)
        Finally
            ' The one-shot timer is restarted whether OpenData succeeded or threw, as long as auto
            ' refresh is still on.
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
        ' Clearing the flag first means an Elapsed handler that is already running will not
        ' restart the timer in its Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Lets the caller acknowledge the change that HasNewData reported; only the next changed fetch
    ''' sets the flag again.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub
    ''' <summary>
    ''' Stays True after a changed fetch until ResetNewData is called, so a poller sees each change
    ''' even if several fetches ran in between.
    ''' </summary>
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function
#End Region
End Class
End Namespace
