' Fetches a weather forecast for one latitude and longitude from the forecast.io web service and
' hands it to the rest of the program as a one-row DataTable whose columns hold current, hourly
' and daily values. Settings live in private fields. They are saved and restored as one line-feed
' separated string through TagString, and nearly every property setter marks the data stale.
' GetData, Refresh and the optional refresh timer all lead into OpenData. OpenData runs the
' download through OpenDataWork's chain of filter, sort and selection steps, retries failed
' attempts, and raises NewData only when the result differs from the table already held. The
' nested ForecastIOWeather class flattens the DataSet parsed from the response into that single
' wide row.
Imports System.Math
Imports System.Net
Imports System.Text
Imports System.Timers

Namespace DataProvider
Public Class DynamicWeatherForecastIO

    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of each OpenData run, carrying the coordinates about to be fetched.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised from OpenData with the new table, and only when it differs from the table held
    ''' before. When auto-refresh is on it can fire on the timer's thread rather than the caller's.
    ''' </summary>
    Public Event NewData(ByVal Data As System.Data.DataTable)
    ''' <summary>
    ''' Set only from element 0 of a tag string; it is passed as part of the cache key on both the
    ''' cache read in GetData and the cache write in OpenData.
    ''' </summary>
    Private _QueryID As String
    ''' <summary>
    ''' Backing field for GUID; stays Nothing until GUID is read or a tag string supplies it.
    ''' </summary>
    Private _GUID As String
    ''' <summary>
    ''' Number of attempts OpenData makes before letting the last exception escape to its caller.
    ''' </summary>
    Private Const ccRetries As Integer = 3
    ''' <summary>
    ''' Shared by every instance, so constructing one under a German or Dutch thread culture changes
    ''' it for all instances; other cultures leave whatever value it already holds.
    ''' </summary>
    Private Shared RunningLanguage As String = "en"
    ''' <summary>
    ''' Set by nearly every property setter and by Refresh. Cleared only after a fetch completes in
    ''' OpenData or after a successful cache read in GetData.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' UTC time of the last completed fetch. The initial value lies far in the past, so the first
    ''' non-forced Refresh with continuous refresh always treats the interval as elapsed.
    ''' </summary>
    Private _LastRefresh As Date = New Date(2000, 1, 1)
    ''' <summary>
    ''' Set by OpenData whenever a changed table arrives; callers poll it with HasNewData and clear
    ''' it with ResetNewData.
    ''' </summary>
    Private _NewData As Boolean = False
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String = ""

    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Interval in seconds. Refresh adds it with AddSeconds, and AutoRefresh multiplies it by 1000
    ''' for the timer, so the default 60 gives a 60000 ms tick.
    ''' </summary>
    Private _RefreshRate As Double = 60.0
    Private _AutoRefresh As Boolean = False
    ''' <summary>
    ''' The last table delivered. It stays Nothing until the first fetch or cache read, and the
    ''' sleep window in OpenData only applies once it is set.
    ''' </summary>
    Private _Data As DataTable
    Private _QueryName As String = ""

    ''' <summary>
    ''' Chooses the data source in OpenDataWork. 2 is the only value with a case there; any other
    ''' value yields an empty table that still passes through the later steps.
    ''' </summary>
    Private _Provider As Integer = 2
    ''' <summary>
    ''' An empty or Nothing key makes OpenDataWork return Nothing without a request and makes
    ''' Level1Completed return False.
    ''' </summary>
    Private _APIKey As String = ""
    Private _Latitude As Double 'lat
    Private _Longitude As Double 'long
    Private _IncludeDataCurrently As Boolean = True
    Private _IncludeDataHourly As Boolean = True
    Private _IncludeDataDaily As Boolean = True
    Private _Language As String = "en"
    ''' <summary>
    ''' A value of "c", in any letter case, adds units=si to the request; any other value leaves the
    ''' service's default units.
    ''' </summary>
    Private _CorF As String = ""
    ''' <summary>
    ''' Passed with the provider number to WeatherIconsFolder to pick the folder that icon names are
    ''' prefixed with.
    ''' </summary>
    Private _IconSet As String = ""
    Private _DataTable As String = ""

    Private _UseProxy As Boolean = False
    Private _ProxyServer As String = ""
    Private _ProxyPort As String = ""
    Private _ProxyUsername As String = ""
    Private _ProxyPassword As String = ""

    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' The window's begin and end are minutes since midnight, because OpenData compares them with
    ''' Hour*60+Minute; for example 1320 means 22:00.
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
    ''' <summary>
    ''' The QueryTimeOut getter turns a stored 0 into this default of 30.
    ''' </summary>
    Private _QueryTimeout As Integer = 30 ' in seconds
    ''' <summary>
    ''' When True, GetData may serve a cached table and OpenData writes each changed table to the
    ''' cache.
    ''' </summary>
    Private _UseDataCaching As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable together with the filter string when filtering is on.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Captures the presentation's full path for the cache key and filtering, then applies a saved
    ''' tag if one is given; an empty tag leaves every field at its default.
    ''' </summary>
    Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        ' The tag goes through the TagString setter, so the query id and every saved setting are
        ' restored before the first fetch.
        If Tag <> "" Then
            Me.TagString = Tag
        End If

        'Indien de presentaties in vreemde talen worden geschreven moet hier een variabele Cultuur op kunnen gezet worden
        If Threading.Thread.CurrentThread.CurrentCulture.ToString.StartsWith("de-") Then
            ' Only the culture name prefix is checked, so every German or Dutch regional culture
            ' maps to the same language code.
            RunningLanguage = "de"
        ElseIf Threading.Thread.CurrentThread.CurrentCulture.ToString.StartsWith("nl-") Then
            RunningLanguage = "nl"
        End If
    End Sub

#Region "Properties"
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
            ' Serializes 43 settings in a fixed order, one per line-feed separated field. Booleans
            ' go through CInt, so True is written as -1 and False as 0; UseProxy is the one
            ' Boolean written as its text form. Reading GUID here creates an id if none exists, so
            ' saving a tag also fixes the cache id. The filter string passes through
            ' EncodeSQLOneLine because a raw line feed inside it would split into extra fields and
            ' shift every later one.
            Return CInt(Me._ContinuousRefresh) & vbLf &
                Me._RefreshRate.ToString & vbLf &
                Me._QueryName & vbLf &
                Me._Provider & vbLf &
                Me._APIKey & vbLf &
                Me._Latitude & vbLf &
                Me._Longitude & vbLf &
                CInt(Me._IncludeDataCurrently) & vbLf &
                CInt(Me._IncludeDataHourly) & vbLf &
                CInt(Me._IncludeDataDaily) & vbLf &
                Me._Language & vbLf &
                Me._CorF & vbLf &
                Me._IconSet & vbLf &
                Me._DataTable & vbLf &
                CInt(Me._AddRowNumbers) & vbLf &
                CInt(Me._DoNotRefreshBetween) & vbLf &
                Me._DoNotRefreshBetweenBegin & vbLf &
                Me._DoNotRefreshBetweenEnd & vbLf &
                CInt(Me._RemoveHTML) & vbLf &
                Me._UseProxy & vbLf &
                Me._ProxyServer & vbLf &
                Me._ProxyPort & vbLf &
                Me._ProxyUsername & vbLf &
                EncryptString(Me._ProxyPassword) & vbLf &
                CInt(Me._SortData) & vbLf &
                Me._SortColumn1 & vbLf &
                Me._SortColumn2 & vbLf &
                Me._SortColumn3 & vbLf &
                Me._SortAD1 & vbLf &
                Me._SortAD2 & vbLf &
                Me._SortAD3 & vbLf &
                CInt(Me._SpecialRowSelection) & vbLf &
                Me._RowSelectionStartPosition & vbLf &
                Me._RowSelectionNumberOfRows & vbLf &
                CInt(Me._RemoveLineFeeds) & vbLf &
                CInt(Me._FilterData) & vbLf &
                EncodeSQLOneLine(Me._FilterString) & vbLf &
                Me._QueryTimeout & vbLf &
                Me._ServerSideFirstRows & vbLf &
                Me.GUID & vbLf &
                CInt(Me._SpecialColumnSelection) & vbLf &
                Me._ColumnSelection & vbLf &
                CInt(Me._ColumnsRightToLeft)
        End Get
        Set(ByVal Value As String)
            Dim strSplit() As String
            Dim i As Integer
            ' Splits on line feed only; any line feed left inside a value would move every later
            ' setting to the wrong index.
            strSplit = Split(Value, vbLf)
            ' Element 0 is taken as the query id and elements 1 to 4 are skipped. The first
            ' setting is therefore read from element 5, and each later one from the next index, in
            ' the same order the getter writes them.
            _QueryID = strSplit(0)
            i = 4
            i += 1
            ' Each field is read only when the array reaches its index, so a shorter string leaves
            ' the remaining settings at their current values. Implicit conversion turns "-1" or
            ' "True" into True and "0" into False. Fields are assigned directly rather than
            ' through the properties, so loading a tag does not mark the data stale.
            If strSplit.GetUpperBound(0) >= i Then Me._ContinuousRefresh = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._RefreshRate = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._QueryName = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._Provider = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._APIKey = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._Latitude = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._Longitude = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._IncludeDataCurrently = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._IncludeDataHourly = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._IncludeDataDaily = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._Language = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._CorF = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._IconSet = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._DataTable = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._AddRowNumbers = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._DoNotRefreshBetween = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._DoNotRefreshBetweenBegin = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._DoNotRefreshBetweenEnd = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._RemoveHTML = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._UseProxy = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ProxyServer = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ProxyPort = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ProxyUsername = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ProxyPassword = EncryptString(strSplit(i))
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortData = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortColumn1 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortColumn2 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortColumn3 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortAD1 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortAD2 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SortAD3 = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SpecialRowSelection = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._RowSelectionStartPosition = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._RowSelectionNumberOfRows = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._RemoveLineFeeds = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._FilterData = strSplit(i)
            i += 1
            ' Reverses the EncodeSQLOneLine applied by the getter, restoring the filter string to
            ' its original form.
            If strSplit.GetUpperBound(0) >= i Then Me._FilterString = DecodeSQLOneLine(strSplit(i))
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._QueryTimeout = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ServerSideFirstRows = strSplit(i)
            i += 1
            ' Restoring the saved GUID keeps the cache key the same across save and reload, so a
            ' cached table written earlier can be found again.
            If strSplit.GetUpperBound(0) >= i Then Me._GUID = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._SpecialColumnSelection = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ColumnSelection = strSplit(i)
            i += 1
            If strSplit.GetUpperBound(0) >= i Then Me._ColumnsRightToLeft = strSplit(i)
        End Set
    End Property
#Region "GUID"
    Public Property GUID() As String
        Get
            ' Created on first read and kept from then on. GetData and OpenData both pass it to
            ' the cache, so it must not change between a cache write and a later read.
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If
            Return _GUID
        End Get
        Set(ByVal Value As String)
            _GUID = Value
        End Set
    End Property
#End Region

    Public Property QueryName() As String
        Get
            QueryName = _QueryName
        End Get
        Set(ByVal Value As String)
            _QueryName = Value
        End Set
    End Property

    Public Property PresentationFilename() As String
        Get
            PresentationFilename = _PresentationFilename
        End Get
        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property
#Region "RefreshRate"
    Public Property RefreshContinuously() As Boolean
        Get
            RefreshContinuously = _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            ' Changing a setting only marks the data stale, and the next GetData or Refresh
            ' fetches again. The setters below follow the same pattern, except QueryName and
            ' PresentationFilename, which do not mark anything stale.
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            RefreshRate = _RefreshRate
        End Get
        Set(ByVal Value As Double)
            _RefreshRate = Value
            ' A running refresh timer keeps its old interval; only setting AutoRefresh again
            ' re-reads _RefreshRate into the timer.
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "ServerSideFirstRows"
    Public Property ServerSideFirstRows() As Double
        Get
            ServerSideFirstRows = _ServerSideFirstRows
        End Get
        Set(ByVal Value As Double)
            _ServerSideFirstRows = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "AddRowNumbers"
    Public Property AddRowNumbers() As Boolean
        Get
            AddRowNumbers = _AddRowNumbers
        End Get
        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "DoNotRefreshBetween"
    Public Property DoNotRefreshBetween() As Boolean
        Get
            DoNotRefreshBetween = _DoNotRefreshBetween
        End Get
        Set(ByVal Value As Boolean)
            ' OpenData only applies the window once some data is already loaded, so turning this
            ' on never blocks the first load.
            _DoNotRefreshBetween = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "RemoveHTML"
    Public Property RemoveHTML() As Boolean
        Get
            RemoveHTML = _RemoveHTML
        End Get
        Set(ByVal Value As Boolean)
            _RemoveHTML = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "RemoveLineFeeds"
    Public Property RemoveLineFeeds() As Boolean
        Get
            RemoveLineFeeds = _RemoveLineFeeds
        End Get
        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region

#Region "SortData"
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
#End Region

#Region "SpecialRowSelection"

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
            ' Start position and row count are passed unchanged to FilterSpecialRowSelection, and
            ' only when SpecialRowSelection is True.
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
#End Region
#Region "SpecialColumnSelection"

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
            ' Passed to FilterSpecialColumnSelection only when SpecialColumnSelection is True.
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "SpecialColumnSelection"

    Public Property ColumnsRightToLeft() As Boolean
        Get
            ColumnsRightToLeft = _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "FilterData"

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
            ' Applied through FilterDataTable only while FilterData is True; it is stored in the
            ' tag in encoded form.
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
#Region "QueryTimeOut"
    Public Property QueryTimeOut() As Integer
        Get
            ' A stored 0 is replaced by 30 and written back to the field, so this getter never
            ' returns 0.
            If _QueryTimeout = 0 Then _QueryTimeout = 30
            QueryTimeOut = _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region

#Region "Proxy"
    Public Property UseProxy() As Boolean
        Get
            UseProxy = _UseProxy
        End Get
        Set(ByVal Value As Boolean)
            ' GetForecastIOWeatherInfo reads the proxy settings on every request, so a change here
            ' applies to the next fetch.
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
            ' Held here in plain form; the TagString getter passes it through EncryptString before
            ' it goes into the tag.
            _ProxyPassword = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region
    Public Property AutoRefresh() As Boolean
        Get
            AutoRefresh = _AutoRefresh
        End Get
        Set(ByVal value As Boolean)
            _AutoRefresh = value
            ' Turning this on creates the timer once and resets its interval from _RefreshRate
            ' every time. Turning it off only stops the timer and keeps the instance, so it can be
            ' started again later.
            If _AutoRefresh Then
                If _tmrRefresh Is Nothing Then _tmrRefresh = New System.Timers.Timer
                ' Converts seconds to milliseconds: a rate of 60 gives 60000 and a rate of 0.5
                ' gives 500.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                ' Stopping is skipped when no timer was ever created.
                If Not _tmrRefresh Is Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property Provider() As Integer
        Get
            Provider = _Provider
        End Get
        Set(ByVal Value As Integer)
            _Provider = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property APIKey() As String
        Get
            APIKey = _APIKey
        End Get
        Set(ByVal Value As String)
            _APIKey = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property Longitude() As Double
        Get
            Longitude = _Longitude
        End Get
        Set(ByVal Value As Double)
            _Longitude = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property Latitude() As Double
        Get
            Latitude = _Latitude
        End Get
        Set(ByVal Value As Double)
            _Latitude = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property IncludeDataCurrently() As Boolean
        Get
            IncludeDataCurrently = _IncludeDataCurrently
        End Get
        Set(ByVal Value As Boolean)
            _IncludeDataCurrently = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property IncludeDataHourly() As Boolean
        Get
            IncludeDataHourly = _IncludeDataHourly
        End Get
        Set(ByVal Value As Boolean)
            _IncludeDataHourly = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property IncludeDataDaily() As Boolean
        Get
            IncludeDataDaily = _IncludeDataDaily
        End Get
        Set(ByVal Value As Boolean)
            _IncludeDataDaily = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property Language() As String
        Get
            Language = _Language
        End Get
        Set(ByVal Value As String)
            _Language = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property CelciusOrFahrenheit() As String
        Get
            CelciusOrFahrenheit = _CorF
        End Get
        Set(ByVal Value As String)
            ' Compared with "c" case-insensitively when the request URL is built; the value itself
            ' is not checked here.
            _CorF = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property IconSet() As String
        Get
            IconSet = _IconSet
        End Get
        Set(ByVal Value As String)
            _IconSet = Value
            _NeedsRefresh = True
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Wraps the DataSet parsed from one response and exposes each forecast value as a typed
    ''' property. The include flags must match the ones used to build the request, because
    ''' ToDataTable reads only the sections they enable.
    ''' </summary>
    Public Class ForecastIOWeather
        Sub New(ByVal ds As DataSet, ByVal iconfolder As String, ByVal IncludeDataCurrently As Boolean, ByVal IncludeDataHourly As Boolean, ByVal IncludeDataDaily As Boolean)
            _ds = ds
            ' Prefixed directly to each icon name, with no separator inserted between folder and
            ' name.
            _iconfolder = iconfolder
            _IncludeDataCurrently = IncludeDataCurrently
            _IncludeDataHourly = IncludeDataHourly
            _IncludeDataDaily = IncludeDataDaily
        End Sub

        Private _ds As DataSet
        Private _iconfolder As String
        Private _IncludeDataCurrently As Boolean
        Private _IncludeDataHourly As Boolean
        Private _IncludeDataDaily As Boolean
        ''' <summary>
        ''' Counts the given seconds from the Unix epoch, so 3600 gives one hour past it. The result
        ''' carries no time zone, so every caller adds the Offset hours itself.
        ''' </summary>
        Public Function UnixToWindowsTime(ByVal time As Double) As Date
            Return DateAdd(DateInterval.Second, Val(time), #1/1/1970#)
        End Function

        ''' <summary>
        ''' Builds a single row. It has 4 location columns, then 14 current columns, 14 for each of
        ''' 48 hours and 24 for each of 7 days, so with all sections on there are 4+14+672+168 = 858
        ''' columns. Hour numbers run 01 to 48 and day numbers 00 to 06, zero-padded by Format,
        ''' giving names such as Hourly05Temperature and Daily00SunriseTime.
        ''' </summary>
        Public Function ToDataTable() As DataTable
            Dim r As DataRow
            ToDataTable = New DataTable
            With ToDataTable
                .Columns.Add("Latitude", Type.GetType("System.Double"))
                .Columns.Add("Longitude", Type.GetType("System.Double"))
                .Columns.Add("Timezone", Type.GetType("System.String"))
                .Columns.Add("Offset", Type.GetType("System.Double"))

                If _IncludeDataCurrently = True Then
                    .Columns.Add("CurrentlyTime", Type.GetType("System.DateTime"))
                    .Columns.Add("CurrentlySummary", Type.GetType("System.String"))
                    .Columns.Add("CurrentlyIcon", Type.GetType("System.String"))
                    .Columns.Add("CurrentlyPrecipIntensity", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyPrecipProbability", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyTemperature", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyApparentTemperature", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyDewPoint", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyHumidity", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyWindSpeed", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyWindBearing", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyCloudCover", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyPressure", Type.GetType("System.Double"))
                    .Columns.Add("CurrentlyOzone", Type.GetType("System.Double"))
                End If
                If _IncludeDataHourly = True Then
                    For i As Integer = 1 To 48
                        .Columns.Add("Hourly" & Format$(i, "00") & "Time", Type.GetType("System.DateTime"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Summary", Type.GetType("System.String"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Icon", Type.GetType("System.String"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "PrecipIntensity", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "PrecipProbability", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Temperature", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "ApparentTemperature", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "DewPoint", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Humidity", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "WindSpeed", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "WindBearing", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "CloudCover", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Pressure", Type.GetType("System.Double"))
                        .Columns.Add("Hourly" & Format$(i, "00") & "Ozone", Type.GetType("System.Double"))
                    Next
                End If
                If _IncludeDataDaily = True Then
                    For i As Integer = 0 To 6
                        .Columns.Add("Daily" & Format$(i, "00") & "Time", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "Summary", Type.GetType("System.String"))
                        .Columns.Add("Daily" & Format$(i, "00") & "Icon", Type.GetType("System.String"))
                        .Columns.Add("Daily" & Format$(i, "00") & "SunriseTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "SunsetTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "MoonPhase", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "PrecipIntensity", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "PrecipIntensityMax", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "PrecipProbability", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "TemperatureMin", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "TemperatureMinTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "TemperatureMax", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "TemperatureMaxTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "ApparentTemperatureMin", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "ApparentTemperatureMinTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "ApparentTemperatureMax", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "ApparentTemperatureMaxTime", Type.GetType("System.DateTime"))
                        .Columns.Add("Daily" & Format$(i, "00") & "DewPoint", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "Humidity", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "WindSpeed", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "WindBearing", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "CloudCover", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "Pressure", Type.GetType("System.Double"))
                        .Columns.Add("Daily" & Format$(i, "00") & "Ozone", Type.GetType("System.Double"))
                    Next
                End If
            End With

            ' Each property read below parses the DataSet again, and each hourly or daily read
            ' searches the tables again, so filling the row repeats that work for every column.
            r = ToDataTable.NewRow
            With r
                .Item("Latitude") = Latitude
                .Item("Longitude") = Longitude
                .Item("Timezone") = Timezone
                .Item("Offset") = Offset
                If _IncludeDataCurrently = True Then
                    .Item("CurrentlyTime") = CurrentlyTime
                    .Item("CurrentlySummary") = CurrentlySummary
                    ' The icon cell holds a file path, not the bare name: a folder "icons\" and an
                    ' icon "rain" give "icons\rain.png".
                    .Item("CurrentlyIcon") = _iconfolder & CurrentlyIcon & ".png"
                    .Item("CurrentlyPrecipIntensity") = CurrentlyPrecipIntensity
                    .Item("CurrentlyPrecipProbability") = CurrentlyPrecipProbability
                    .Item("CurrentlyTemperature") = CurrentlyTemperature
                    .Item("CurrentlyApparentTemperature") = CurrentlyApparentTemperature
                    .Item("CurrentlyDewPoint") = CurrentlyDewPoint
                    .Item("CurrentlyHumidity") = CurrentlyHumidity
                    .Item("CurrentlyWindSpeed") = CurrentlyWindSpeed
                    .Item("CurrentlyWindBearing") = CurrentlyWindBearing
                    .Item("CurrentlyCloudCover") = CurrentlyCloudCover
                    .Item("CurrentlyPressure") = CurrentlyPressure
                    .Item("CurrentlyOzone") = CurrentlyOzone
                End If
                If _IncludeDataHourly = True Then
                    ' The range 1 to 48 is fixed. When the response holds fewer hourly rows, the
                    ' guarded getters return Date.MinValue for the time and 0 or Nothing for the
                    ' other columns.
                    For i As Integer = 1 To 48
                        .Item("Hourly" & Format$(i, "00") & "Time") = HourlyTime(i)
                        .Item("Hourly" & Format$(i, "00") & "Summary") = HourlySummary(i)
                        .Item("Hourly" & Format$(i, "00") & "Icon") = _iconfolder & HourlyIcon(i) & ".png"
                        .Item("Hourly" & Format$(i, "00") & "PrecipIntensity") = HourlyPrecipIntensity(i)
                        .Item("Hourly" & Format$(i, "00") & "PrecipProbability") = HourlyPrecipProbability(i)
                        .Item("Hourly" & Format$(i, "00") & "Temperature") = HourlyTemperature(i)
                        .Item("Hourly" & Format$(i, "00") & "ApparentTemperature") = HourlyApparentTemperature(i)
                        .Item("Hourly" & Format$(i, "00") & "DewPoint") = HourlyDewPoint(i)
                        .Item("Hourly" & Format$(i, "00") & "Humidity") = HourlyHumidity(i)
                        .Item("Hourly" & Format$(i, "00") & "WindSpeed") = HourlyWindSpeed(i)
                        .Item("Hourly" & Format$(i, "00") & "WindBearing") = HourlyWindBearing(i)
                        .Item("Hourly" & Format$(i, "00") & "CloudCover") = HourlyCloudCover(i)
                        .Item("Hourly" & Format$(i, "00") & "Pressure") = HourlyPressure(i)
                        .Item("Hourly" & Format$(i, "00") & "Ozone") = HourlyOzone(i)
                    Next
                End If
                If _IncludeDataDaily = True Then
                    ' Days 0 to 6 match the 0-based daily getters, so each day column is read from
                    ' the row with the same number.
                    For i As Integer = 0 To 6
                        .Item("Daily" & Format$(i, "00") & "Time") = DailyTime(i)
                        .Item("Daily" & Format$(i, "00") & "Summary") = DailySummary(i)
                        .Item("Daily" & Format$(i, "00") & "Icon") = _iconfolder & DailyIcon(i) & ".png"
                        .Item("Daily" & Format$(i, "00") & "SunriseTime") = DailySunriseTime(i)
                        .Item("Daily" & Format$(i, "00") & "SunsetTime") = DailySunsetTime(i)
                        .Item("Daily" & Format$(i, "00") & "MoonPhase") = DailyMoonPhase(i)
                        .Item("Daily" & Format$(i, "00") & "PrecipIntensity") = DailyPrecipIntensity(i)
                        .Item("Daily" & Format$(i, "00") & "PrecipIntensityMax") = DailyPrecipIntensityMax(i)
                        .Item("Daily" & Format$(i, "00") & "PrecipProbability") = DailyPrecipProbability(i)
                        .Item("Daily" & Format$(i, "00") & "TemperatureMin") = DailyTemperatureMin(i)
                        .Item("Daily" & Format$(i, "00") & "TemperatureMinTime") = DailyTemperatureMinTime(i)
                        .Item("Daily" & Format$(i, "00") & "TemperatureMax") = DailyTemperatureMax(i)
                        .Item("Daily" & Format$(i, "00") & "TemperatureMaxTime") = DailyTemperatureMaxTime(i)
                        .Item("Daily" & Format$(i, "00") & "ApparentTemperatureMin") = DailyApparentTemperatureMin(i)
                        .Item("Daily" & Format$(i, "00") & "ApparentTemperatureMinTime") = DailyApparentTemperatureMinTime(i)
                        .Item("Daily" & Format$(i, "00") & "ApparentTemperatureMax") = DailyApparentTemperatureMax(i)
                        .Item("Daily" & Format$(i, "00") & "ApparentTemperatureMaxTime") = DailyApparentTemperatureMaxTime(i)
                        .Item("Daily" & Format$(i, "00") & "DewPoint") = DailyDewPoint(i)
                        .Item("Daily" & Format$(i, "00") & "Humidity") = DailyHumidity(i)
                        .Item("Daily" & Format$(i, "00") & "WindSpeed") = DailyWindSpeed(i)
                        .Item("Daily" & Format$(i, "00") & "WindBearing") = DailyWindBearing(i)
                        .Item("Daily" & Format$(i, "00") & "CloudCover") = DailyCloudCover(i)
                        .Item("Daily" & Format$(i, "00") & "Pressure") = DailyPressure(i)
                        .Item("Daily" & Format$(i, "00") & "Ozone") = DailyOzone(i)
                    Next
                End If

            End With
            ToDataTable.Rows.Add(r)
        End Function
        Public ReadOnly Property Latitude() As Double
            Get
                ' Location values come from the first row of the first table. Parsing with the
                ' invariant culture accepts a dot as the decimal separator under any thread
                ' culture.
                Return Double.Parse(_ds.Tables(0).Rows(0)("latitude"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property Longitude() As Double
            Get
                Return Double.Parse(_ds.Tables(0).Rows(0)("longitude"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property Timezone() As String
            Get
                Return _ds.Tables(0).Rows(0)("timezone")
            End Get
        End Property
        Public ReadOnly Property Offset() As Double
            Get
                Return Double.Parse(_ds.Tables(0).Rows(0)("offset"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyTime() As DateTime
            Get
                ' Converts epoch seconds to a date and then shifts it by Offset hours; for
                ' example, an Offset of 2 moves the result two hours later.
                Dim res As Date = Me.UnixToWindowsTime(_ds.Tables("currently").Rows(0)("Time"))
                res = res.AddHours(Offset)
                Return res
            End Get
        End Property
        Public ReadOnly Property CurrentlySummary() As String
            Get
                Return _ds.Tables("currently").Rows(0)("Summary")
            End Get
        End Property
        Public ReadOnly Property CurrentlyIcon() As String
            Get
                Return _ds.Tables("currently").Rows(0)("Icon")
            End Get
        End Property
        Public ReadOnly Property CurrentlyPrecipIntensity() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("PrecipIntensity"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyPrecipProbability() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("PrecipProbability"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyTemperature() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("Temperature"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyApparentTemperature() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("ApparentTemperature"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyDewPoint() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("DewPoint"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyHumidity() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("Humidity"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyWindSpeed() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("WindSpeed"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyWindBearing() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("WindBearing"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyCloudCover() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("CloudCover"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyPressure() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("Pressure"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property CurrentlyOzone() As Double
            Get
                Return Double.Parse(_ds.Tables("currently").Rows(0)("Ozone"), System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        ''' <summary>
        ''' Finds the table named "hourly", ignoring case, and returns the position of the table
        ''' after it, whose rows the hourly getters read. If "hourly" sits at position 1 the result
        ''' is 2. Returns -1 when no table has that name.
        ''' </summary>
        Private Function HourlyDataTableID() As Integer
            Dim dt As DataTable
            Dim i As Integer = 0
            For Each dt In _ds.Tables
                If dt.TableName.ToString.ToLower = "hourly" Then
                    Return i + 1
                End If
                i += 1
            Next
            Return -1
        End Function

        '1 base
        Default Public ReadOnly Property HourlyTime(ByVal h As Integer) As DateTime
            Get
                ' HourlyTime is the class's default property, so indexing an instance directly
                ' reads it. The guard admits h from 1 up to the row count and reads row h-1; for
                ' example, h = 48 reads row 47 only when at least 48 rows exist.
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Dim res As Date = Me.UnixToWindowsTime(_ds.Tables(id).Rows(h - 1)("Time"))
                    res = res.AddHours(Offset)
                    Return res
                End If
                ' Date.MinValue marks a missing hour or a missing hourly table.
                Return Date.MinValue
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlySummary(ByVal h As Integer) As String
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    ' When the guard fails, this getter and the other non-time hourly getters
                    ' below end without a Return. They then yield their type's default: Nothing
                    ' for strings and 0 for Doubles.
                    Return _ds.Tables(id).Rows(h - 1)("Summary")
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyIcon(ByVal h As Integer) As String
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return _ds.Tables(id).Rows(h - 1)("Icon")
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyPrecipIntensity(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("PrecipIntensity"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyPrecipProbability(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("PrecipProbability"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyTemperature(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("Temperature"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyApparentTemperature(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("ApparentTemperature"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyDewPoint(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("DewPoint"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyHumidity(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("Humidity"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyWindSpeed(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("WindSpeed"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyWindBearing(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("WindBearing"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyCloudCover(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("CloudCover"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyPressure(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("Pressure"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '1 base
        Public ReadOnly Property HourlyOzone(ByVal h As Integer) As Double
            Get
                Dim id As Integer = HourlyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count Then
                    Return Double.Parse(_ds.Tables(id).Rows(h - 1)("Ozone"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same lookup as HourlyDataTableID but for the table named "daily": it returns the
        ''' position after that table, or -1 when there is none.
        ''' </summary>
        Private Function DailyDataTableID() As Integer
            Dim dt As DataTable
            Dim i As Integer = 0
            For Each dt In _ds.Tables
                If dt.TableName.ToString.ToLower = "daily" Then
                    Return i + 1
                End If
                i += 1
            Next
            Return -1
        End Function

        '0 base
        Public ReadOnly Property DailyTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                ' Uses 0-based days: h from 0 to Count-1 reads row h directly. Seven rows admit 0
                ' to 6, which is exactly the range ToDataTable asks for.
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Dim res As Date = Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("Time"))
                    res = res.AddHours(Offset)
                    Return res
                End If
                Return Date.MinValue
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailySummary(ByVal h As Integer) As String
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return _ds.Tables(id).Rows(h)("Summary")
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyIcon(ByVal h As Integer) As String
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return _ds.Tables(id).Rows(h)("Icon")
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailySunriseTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    ' Sunrise and sunset times go through the same epoch conversion and Offset
                    ' shift as the main daily time.
                    Dim res As Date = Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("SunriseTime"))
                    res = res.AddHours(Offset)
                    Return res
                End If
                Return Date.MinValue
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailySunsetTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Dim res As Date = Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("SunsetTime"))
                    res = res.AddHours(Offset)
                    Return res
                End If
                Return Date.MinValue
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyMoonPhase(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("MoonPhase"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyPrecipIntensity(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("PrecipIntensity"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyPrecipIntensityMax(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("PrecipIntensityMax"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyPrecipProbability(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("PrecipProbability"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyTemperatureMin(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("TemperatureMin"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyTemperatureMinTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    ' When the guard fails this getter yields Date's default value, which equals
                    ' the Date.MinValue that DailyTime returns explicitly.
                    Return Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("TemperatureMinTime")).AddHours(Offset)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyTemperatureMax(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("TemperatureMax"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyTemperatureMaxTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("TemperatureMaxTime")).AddHours(Offset)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyApparentTemperatureMin(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("ApparentTemperatureMin"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyApparentTemperatureMinTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("ApparentTemperatureMinTime")).AddHours(Offset)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyApparentTemperatureMax(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("ApparentTemperatureMax"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyApparentTemperatureMaxTime(ByVal h As Integer) As DateTime
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Me.UnixToWindowsTime(_ds.Tables(id).Rows(h)("ApparentTemperatureMaxTime")).AddHours(Offset)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyDewPoint(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("DewPoint"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyHumidity(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("Humidity"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyWindSpeed(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("WindSpeed"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyWindBearing(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("WindBearing"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyCloudCover(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("CloudCover"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyPressure(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("Pressure"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property
        '0 base
        Public ReadOnly Property DailyOzone(ByVal h As Integer) As Double
            Get
                Dim id As Integer = DailyDataTableID()
                If id <> -1 AndAlso h <= _ds.Tables(id).Rows.Count - 1 Then
                    Return Double.Parse(_ds.Tables(id).Rows(h)("Ozone"), System.Globalization.CultureInfo.InvariantCulture)
                End If
            End Get
        End Property

    End Class
    Public Function Level1Completed() As Boolean
        ' True only when an API key is present. OpenDataWork applies the same test before it sends
        ' any request.
        If _APIKey IsNot Nothing AndAlso _APIKey.Length > 0 Then
            Return True
        End If
        Return False
    End Function
    Public Function DataObjects() As System.Collections.Generic.List(Of String)
        Try
            Return Nothing
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads data first when none is held, so calling this can trigger a network fetch. Names come
    ''' back in alphabetical order, not table order. Any error is rethrown as a plain Exception that
    ''' carries only the message.
    ''' </summary>
    Public Function Columns() As System.Collections.Generic.List(Of String)
        Dim DataColumn As DataColumn
        Try
            Columns = New System.Collections.Generic.List(Of String)
            If _Data Is Nothing Then
                OpenData()
            End If
            For Each DataColumn In _Data.Columns
                Columns.Add(DataColumn.ColumnName)
            Next
            Columns.Sort()
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try
    End Function
    Public Function GetData() As DataTable
        ' The cache is consulted only when no table is held yet, caching is on and continuous
        ' refresh is on. A hit also clears the stale flag, so the cached table is returned without
        ' a fetch even if a setter had marked the data stale.
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim cache As New Cache
            Dim d As DataTable
            d = cache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not d Is Nothing Then
                _Data = d
                _NeedsRefresh = False
            End If
        End If
        ' The fetch runs inside this call, so GetData blocks through the download and any retries.
        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()
        End If
        GetData = _Data
    End Function
    Public Sub Refresh(ByVal Forced As Boolean)
        ' The flag is not cleared, so staleness set by property setters still causes a fetch, as do
        ' Forced and an elapsed interval. GetData also fetches when no data is loaded.
        If Forced = True Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh = True Then
                ' With a rate of 60 and a last refresh at 10:00:00 UTC, a call at 10:00:59 leaves
                ' the flag alone and a call at 10:01:01 sets it.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime() Then
                    _NeedsRefresh = True
                End If
            End If
        End If
        GetData()
    End Sub

    ''' <summary>
    ''' Serializes OpenData between ordinary callers and the timer's Elapsed handler, which
    ''' System.Timers.Timer raises on a thread-pool thread. This keeps two fetches from updating
    ''' _Data, _LastRefresh and the flags at the same time.
    ''' </summary>
    Private ReadOnly _OpenDataLock As New Object
    Public Sub OpenData()
        SyncLock _OpenDataLock
        RaiseEvent LogDebug("OpenData " & _Latitude.ToString & " " & _Longitude.ToString)
        Dim c As Integer
        ' Makes up to ccRetries attempts. A failed attempt waits 25 ms and tries again, and the
        ' third failure is rethrown; a success or an active sleep window leaves the loop.
        For c = 1 To ccRetries
            Try
                Dim d As DataTable
                'Check sleep setting 
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
                    Dim currentMinutes As Double
                    Dim startMinutes As Double
                    Dim endMinutes As Double
                    currentMinutes = ((Now.Hour * 60) + Now.Minute)
                    startMinutes = DoNotRefreshBetweenBegin
                    endMinutes = DoNotRefreshBetweenEnd

                    ' This will let you do times like 10PM to 5AM.
                    If (endMinutes < startMinutes) Then
                        ' For a window from 1320 (22:00) to 300 (05:00), the end becomes 1740. At
                        ' 02:00, current 120 becomes 1560 and falls inside. At 23:30, current 1410
                        ' stays as is and is inside. At 12:00, current 720 becomes 2160, which is
                        ' outside, so the fetch runs.
                        endMinutes += 1440  ' Number of minutes in 24 hours.
                        If currentMinutes < startMinutes Then currentMinutes += 1440
                    End If

                    ' Both ends are inclusive. Leaving here keeps _NeedsRefresh and _LastRefresh
                    ' unchanged, so the data stays stale and the next call checks the window
                    ' again.
                    If ((startMinutes <= currentMinutes) And (currentMinutes <= endMinutes)) Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        Exit For
                    End If
                End If

                ' Keeps the previous table so it can be compared with the new result.
                Dim TempData As DataTable = _Data
                ' The download runs while the lock is held, so any other OpenData call waits until
                ' this one finishes.
                d = OpenDataWork(_APIKey, _Latitude, _Longitude, _IncludeDataCurrently, _IncludeDataHourly, IncludeDataDaily, Language, _CorF)

                ' Only a result that DataTableModified reports as different replaces _Data, sets
                ' _NewData, is written to the cache and raises NewData. An unchanged result skips
                ' all of that but still counts below as a completed refresh.
                If DataTableModified(TempData, d) Then
                    LogMessageToFile("OpenData " & _Latitude.ToString & " " & _Longitude.ToString & " new data detected.")
                    _NewData = True
                    _Data = d
                    If _UseDataCaching Then
                        Dim cache As New Cache()
                        cache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If
                    ' NewData is raised while the lock is still held, so handlers run before any
                    ' other OpenData call can start.
                    RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData " & _Latitude.ToString & " " & _Longitude.ToString & " no updates found.")
                End If
                ' Reached for both changed and unchanged results. The stale flag and the timestamp
                ' are reset only after an attempt that did not throw.
                _NeedsRefresh = False
                'Setting refresh to UTC time for invariance between timezones
                'E.g.: two people in different timezones opening pres in same conditions
                '- moving a presentation to a different server in a different timezone would reset all timers
                _LastRefresh = Now.ToUniversalTime
            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' Earlier failures are swallowed so the loop can retry; only the last attempt's
                ' exception reaches the caller.
                If c = ccRetries Then
                    Throw ex
                End If
                System.Threading.Thread.Sleep(25)
                Continue For
            End Try
            ' A completed attempt ends the loop, so no further attempts are made.
            Exit For
        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the fetch and then a fixed chain: text replacements, filter, sort, row selection,
    ''' column selection, row numbers, HTML removal and line-feed removal. Row numbers come after
    ''' filtering, sorting and selection, so they are added to the rows that remain.
    ''' </summary>
    Private Function OpenDataWork(apikey As String, latitude As Double, longitude As Double, IncludeDataCurrently As Boolean, IncludeDataHourly As Boolean, IncludeDataDaily As Boolean, Language As String, CorF As String) As DataTable
        Try
            OpenDataWork = New DataTable
            ' An empty or Nothing key returns Nothing without sending any request.
            If If(_APIKey, "") <> "" Then
                ' Any provider value other than 2 skips the fetch and keeps the empty table
                ' created above.
                Select Case Provider
                    Case 2 'forecast.io
                        OpenDataWork = GetForecastIOWeatherInfo(apikey, latitude, longitude, IncludeDataCurrently, IncludeDataHourly, IncludeDataDaily, Language, CorF)
                End Select
                OpenDataWork = TextReplacements(OpenDataWork)

                If _FilterData = True Then
                    OpenDataWork = FilterDataTable(_PresentationFilename, OpenDataWork, _FilterString, _Variables)
                End If

                If _SortData = True Then
                    OpenDataWork = SortDataLocal(OpenDataWork, SortColumn1, SortColumn2,
                                SortColumn3, SortAD1, SortAD2, SortAD3)
                End If

                If Me._SpecialRowSelection = True Then
                    OpenDataWork = FilterSpecialRowSelection(OpenDataWork,
                                    _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                End If

                If Me._SpecialColumnSelection = True Then
                    OpenDataWork = FilterSpecialColumnSelection(OpenDataWork, _ColumnSelection)
                End If

                If _AddRowNumbers = True Then
                    OpenDataWork = AddRowNumber(OpenDataWork)
                End If

                If _RemoveHTML = True Then
                    OpenDataWork = RemoveHTMLTags(OpenDataWork)
                End If

                If _RemoveLineFeeds = True Then
                    OpenDataWork = RemoveLineFeedTags(OpenDataWork)
                End If

                ' AcceptChanges marks every row unchanged, and Copy returns a separate table. The
                ' result handed to _Data and the cache is therefore a different instance from the
                ' one the steps above worked on.
                OpenDataWork.AcceptChanges()
                OpenDataWork = OpenDataWork.Copy
            Else
                OpenDataWork = Nothing
            End If
        Catch esql As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Rethrown as a plain Exception with only the message, which OpenData then counts as a
            ' failed attempt.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Called on a thread-pool thread at each interval and fetches through OpenData, which takes
    ''' the lock. The Finally block restarts the timer only while _AutoRefresh is still True, so
    ''' Dispose or turning AutoRefresh off keeps it stopped.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            OpenData()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If Not _tmrRefresh Is Nothing Then
                If _AutoRefresh = True Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on the Elapsed handler attaches to whichever timer
    ''' instance is assigned here.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' _AutoRefresh is cleared first, so a handler already running sees False in its Finally
        ' block and does not restart the disposed timer.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        _NewData = False
    End Sub
    Public Function HasNewData() As Boolean
        ' Stays True until ResetNewData is called, however many fetches follow, so callers see
        ' every change at least once.
        HasNewData = _NewData
    End Function
    ''' <summary>
    ''' Builds the request URL, downloads the JSON through WebClient and renames the daily data
    ''' array. It then converts the text to a DataSet and flattens that through ForecastIOWeather.
    ''' Returns Nothing when the conversion yields no tables.
    ''' </summary>
    Private Function GetForecastIOWeatherInfo(ByVal apikey As String, ByVal latitude As Double, ByVal longitude As Double, ByVal IncludeDataCurrently As Boolean, ByVal IncludeDataHourly As Boolean, ByVal IncludeDataDaily As Boolean, ByVal Language As String, ByVal CorF As String) As DataTable

        Dim ds As New DataSet
        Dim d As New DataTable
        Dim wClient As New WebClient
        ' Decodes the response as UTF-8, so summaries in languages with non-ASCII letters arrive
        ' intact.
        wClient.Encoding = Encoding.UTF8

        ' ServicePointManager settings are process-wide, so forcing TLS 1.2 here also affects
        ' every later request in the process, not just this one.
        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Try
            ' Without a specific proxy, the system default proxy is used with the process's
            ' default credentials. A failure on this path is only logged and the request still
            ' goes ahead.
            If Not UseProxy Then
                LogMessageToFile("Using default proxy settings ")
                wClient.Proxy = WebProxy.GetDefaultProxy()
                wClient.Credentials = WebProxy.GetDefaultProxy.Credentials
                wClient.Proxy.Credentials = CredentialCache.DefaultCredentials
            Else
                LogMessageToFile("Using specific proxy settings ")
                ' CInt throws on an empty or non-numeric port. That error, like any other failure
                ' with the specific proxy, is logged and ends the request, so it never goes out
                ' without the configured proxy.
                wClient.Proxy = New WebProxy(ProxyServer, CInt(ProxyPort))
                wClient.Proxy.Credentials = New NetworkCredential(ProxyUsername, ProxyPassword)
                Dim nc As New NetworkCredential(ProxyUsername, ProxyPassword)
                wClient.Proxy.Credentials = nc
            End If
        Catch ex As Exception
            LogMessageToFile("Proxy error: " & ex.Message)
            If UseProxy Then Throw
        End Try
        LogMessageToFile("Proxy settings done")

        Dim lat As String
        Dim lon As String
        ' Coordinates are formatted with the thread culture, so under nl or de they may contain a
        ' decimal comma. Replacing commas gives the dot the URL needs, so 52,37 becomes 52.37.
        lat = _Latitude.ToString
        lon = _Longitude.ToString
        lat = lat.Replace(",", ".")
        lon = lon.Replace(",", ".")

        ' The path ends in key/latitude,longitude. With CorF "c", hourly excluded and language
        ' "en", the query part becomes units=si&exclude=minutely,hourly&lang=en.
        Dim url As String = "https://api.forecast.io/forecast/" & _APIKey & "/" & lat & "," & lon & "?"
        If CorF.ToLower = "c" Then
            url += "units=si&"
        End If

        ' Minutely data is always excluded, and each disabled section is appended to the same
        ' comma-separated exclude list.
        url += "exclude=minutely"
        If _IncludeDataCurrently = False Then
            url += ",currently"
        End If
        If _IncludeDataHourly = False Then
            url += ",hourly"
        End If
        If _IncludeDataDaily = False Then
            url += ",daily"
        End If
        url += "&lang=" & _Language

        ' The key is masked as *** in the log line. The check matters because Replace throws when
        ' asked to replace an empty string.
        LogMessageToFile("GetForecastIOWeatherInfo: " & If(_APIKey <> "", url.Replace(_APIKey, "***"), url))

        Try
        Dim s As String = wClient.DownloadString(url)
        ' Finds the first data array after the daily key and renames it to datadaily, giving the
        ' daily rows a name distinct from the hourly data array. Replace works on everything from
        ' that point to the end, so any later occurrence of the same pattern is renamed too.
        Dim idx As Integer = s.IndexOf(",""daily"":{")
        If idx > -1 Then
            idx = s.IndexOf(",""data"":[{", idx)
            If (idx > -1) Then
                Dim part1 As String = s.Substring(0, idx)
                Dim part2 As String = s.Substring(idx, s.Length - idx)
                part2 = part2.Replace(",""data"":[{", ",""datadaily"":[{")
                s = part1 & part2
            End If
        End If
        ' Conversion sits inside the Try, so the WebClient is disposed even when the download or
        ' the conversion throws; the exception still reaches OpenData's retry loop.
        ds = ConvertJsonStringToDataSet(s)

        Finally
        ' Dispose failures are ignored so they do not mask the outcome of the request.
        Try
            wClient.Dispose()
        Catch ignored As Exception
        End Try
        End Try

        If ds.Tables.Count > 0 Then
            ' Passes the same instance flags that built the exclude list, so ToDataTable reads
            ' only the sections that were requested.
            Dim w As New ForecastIOWeather(ds, WeatherIconsFolder(_Provider, _IconSet), _IncludeDataCurrently, _IncludeDataHourly, _IncludeDataDaily)
            Return w.ToDataTable()
        Else
            Return Nothing
        End If

    End Function

End Class
End Namespace
