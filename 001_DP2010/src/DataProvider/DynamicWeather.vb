' Supplies weather data for a presentation as a single-row DataTable of current conditions and a
' five-day forecast, fetched from the Yahoo YQL weather service. DynamicWeather holds the
' connection settings and saves them to a line-feed separated tag string and reads them back from
' it. It reloads data through GetData, Refresh, OpenData or a timer, and its setters mark the data
' stale so the next GetData reloads. OpenData retries under a lock and skips reloading inside a
' configured quiet period. It replaces the held table, writes the cache and raises NewData only
' when the content changed. The load path resolves the location to a place id, queries the
' forecast and shapes it through YahooWeatherInfo, then applies the optional filtering, sorting,
' selection and cleanup steps in a fixed order.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Linq
Imports System.Resources
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports System.Data.CData.RSS
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Data.OracleClient
Imports System.Timers
Imports System.Device.Location
Imports DP2010.Modules.modFunctions

Namespace DataProvider

    ''' <summary>
    ''' Each instance is one weather connection: its settings persist through TagString, and its
    ''' loaded table stays in _Data until a reload with changed content replaces it.
    ''' </summary>
    Public Class DynamicWeather
        ''' <summary>
        ''' Taken from the first element of a tag string and passed to the cache, together with GUID
        ''' and the presentation file name, when reading and writing cached data.
        ''' </summary>
        Private _QueryID As String
        Private _GUID As String

        Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
        ''' <summary>
        ''' Raised at the very start of OpenData, before the lock is taken, so it fires even for a
        ''' call that then waits on the lock or skips because of the quiet period.
        ''' </summary>
        Public Event LogDebug(ByVal Message As String)
        ''' <summary>
        ''' Raised from inside OpenData while its lock is held, on whatever thread ran the reload,
        ''' which includes the refresh timer's thread.
        ''' </summary>
        Public Event NewData(ByVal Data As DataTable)

        ''' <summary>
        ''' Number of attempts OpenData makes before letting the last exception escape to its
        ''' caller.
        ''' </summary>
        Const ccRetries As Integer = 3

        ''' <summary>
        ''' Set by the settings setters and by Refresh; cleared after each completed OpenData
        ''' attempt and after a cache hit in GetData.
        ''' </summary>
        Private _NeedsRefresh As Boolean = False
        ''' <summary>
        ''' Compared in UTC by Refresh; the far-past start value means the first unforced Refresh
        ''' always marks the data stale.
        ''' </summary>
        Private _LastRefresh As Date = #1/1/2000#
        ''' <summary>
        ''' Set when OpenData stores a changed table and stays set until ResetNewData clears it, so
        ''' callers can poll HasNewData between reloads.
        ''' </summary>
        Private _NewData As Boolean = False
        ''' <summary>
        ''' Guards the whole of OpenData so that two reloads, for example one from the timer and one
        ''' from GetData, never run at the same time.
        ''' </summary>
        Private ReadOnly _OpenDataLock As New Object

        Private _ID As Double
        Private _Name As String
        Private _Level As enumConnectionLevel
        Private _Type As enumConnectionTypes
        ''' <summary>
        ''' Full path of the presentation; part of the cache key and passed to FilterDataTable.
        ''' </summary>
        Private _PresentationFilename As String = ""
        ''' <summary>
        ''' When off, GetData skips the cache read and an unforced Refresh never marks the data
        ''' stale.
        ''' </summary>
        Private _ContinuousRefresh As Boolean = True
        ''' <summary>
        ''' Seconds between reloads; Refresh adds it to the last load time, and AutoRefresh turns it
        ''' into the timer interval.
        ''' </summary>
        Private _RefreshRate As Double = 60
        Private _AutoRefresh As Boolean = False
        ''' <summary>
        ''' The last table stored by OpenData or read from the cache; Nothing until the first load
        ''' or cache hit.
        ''' </summary>
        Private _Data As DataTable


        Private _QueryName As String = ""
        ''' <summary>
        ''' Only provider 1 produces data in OpenDataWork; any other value leaves an empty table.
        ''' </summary>
        Private _Provider As Integer = 1
        ''' <summary>
        ''' Place text that the geo lookup resolves, or the literal [CURRENTLOCATION] to use device
        ''' coordinates; DataObjects instead downloads this value directly as a URL.
        ''' </summary>
        Private _WeatherLocation As String = ""
        ''' <summary>
        ''' Exactly "F" requests Fahrenheit units from the forecast query; any other value,
        ''' including an empty string, requests Celsius.
        ''' </summary>
        Private _CorF As String = ""
        ''' <summary>
        ''' Passed with the provider to WeatherIconsFolder to choose the folder in which each icon
        ''' path is built.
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
        ''' Begin and end of the quiet period in minutes after local midnight, so 22:00 is stored as
        ''' 1320.
        ''' </summary>
        Private _DoNotRefreshBetweenBegin As Double
        Private _DoNotRefreshBetweenEnd As Double

        'Data formatting
        Private _RemoveHTML As Boolean = False
        Private _RemoveLineFeeds As Boolean = False
        Private _SortData As Boolean = False
        ''' <summary>
        ''' Up to three sort columns with matching direction strings, handed unchanged to
        ''' SortDataLocal when SortData is on.
        ''' </summary>
        Private _SortColumn1 As String
        Private _SortColumn2 As String
        Private _SortColumn3 As String
        Private _SortAD1 As String
        Private _SortAD2 As String
        Private _SortAD3 As String
        Private _SpecialRowSelection As Boolean
        ''' <summary>
        ''' Start position and row count handed to FilterSpecialRowSelection, which runs after
        ''' filtering and sorting.
        ''' </summary>
        Private _RowSelectionStartPosition As Double
        Private _RowSelectionNumberOfRows As Double
        Private _SpecialColumnSelection As Boolean
        ''' <summary>
        ''' Column selection text handed unchanged to FilterSpecialColumnSelection.
        ''' </summary>
        Private _ColumnSelection As String
        Private _ColumnsRightToLeft As Boolean
        Private _FilterData As Boolean
        Private _FilterString As String
        ''' <summary>
        ''' A stored zero is read back as 30 by the QueryTimeOut getter.
        ''' </summary>
        Private _QueryTimeout As Integer = 30

        ''' <summary>
        ''' Enables both the cache read in GetData and the cache write after a reload that brought
        ''' changed data.
        ''' </summary>
        Private _UseDataCaching As Boolean
        ''' <summary>
        ''' Handed to FilterDataTable together with the filter string and presentation path.
        ''' </summary>
        Private _Variables As NameValueCollection

        ''' <summary>
        ''' Shared by all instances: each constructor that takes a presentation overwrites it with
        ''' the calling thread's culture, and the nested classes read it to localise day names.
        ''' </summary>
        Private Shared CurrentCult As CultureInfo
        ''' <summary>
        ''' Starts as "en", and a constructor only ever changes it to "de" or "nl", so a later
        ''' instance created under another culture leaves an earlier change in place.
        ''' </summary>
        Private Shared RunningLanguage As String = "en"


        ''' <summary>
        ''' An empty set of settings, for a dialog to fill in and hand to DataConnection.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Captures the presentation's full path for cache keys and filtering, applies a non-empty
        ''' tag, then records the culture; the checks match on the culture name prefix, so de-DE and
        ''' de-AT both give German.
        ''' </summary>
        Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, UseDataCaching As Boolean, PresentationProperties As NameValueCollection, Tag As String)
            _PresentationFilename = Presentation.FullName
            _UseDataCaching = UseDataCaching
            _Variables = PresentationProperties
            ' An empty tag leaves every setting at its field default, as for a new connection.
            If Tag <> "" Then Me.TagString = Tag
            CurrentCult = Thread.CurrentThread.CurrentCulture

            If CurrentCult.ToString.StartsWith("de-") Then
                RunningLanguage = "de"
            ElseIf CurrentCult.ToString.StartsWith("nl-") Then
                RunningLanguage = "nl"
            End If
        End Sub

        Public Property Variables() As NameValueCollection
            Get
                Return _Variables
            End Get
            Set(value As NameValueCollection)
                _Variables = value
            End Set
        End Property

        ''' <summary>
        ''' Serialises the settings as one value per line, joined by vbLf in a fixed order that the
        ''' setter reads back by position. Booleans go through CInt, so True is written as "-1",
        ''' which CBool turns back into True.
        ''' </summary>
        Public Property TagString() As String
            Get
                ' No value may contain a line feed, because the setter splits on vbLf and one
                ' extra break would shift every later field. Numbers use the current culture both
                ' ways: a rate of 1.5 written as "1,5" under de-DE reads back as 15 under en-US.
                Return CInt(_ContinuousRefresh) & vbLf & _
                       _RefreshRate.ToString & vbLf & _
                      _QueryName & vbLf & _
                          _Provider & vbLf & _
                        _WeatherLocation & vbLf & _
                       _CorF & vbLf & _
                       _IconSet & vbLf & _
                       _DataTable & vbLf & _
                       CInt(_AddRowNumbers) & vbLf & _
                       CInt(_DoNotRefreshBetween) & vbLf & _
                       _DoNotRefreshBetweenBegin & vbLf & _
                       _DoNotRefreshBetweenEnd & vbLf & _
                       CInt(_RemoveHTML) & vbLf & _
                        _UseProxy & vbLf & _
                         _ProxyServer & vbLf & _
                          _ProxyPort & vbLf & _
                           _ProxyUsername & vbLf & _
                            Modules.modFunctions.EncryptString(_ProxyPassword) & vbLf & _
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
            Set(ByVal Value As String)
                ' Split always yields at least one element, so an empty tag only sets _QueryID to
                ' an empty string and reads no settings.
                Dim params() As String = Split(Value, vbLf)
                ' Element zero becomes the query id; elements one to four are skipped, and
                ' settings are read from index five on.
                _QueryID = params(0)
                Dim Pos As Integer = 4
                ' Each field is read only when the tag is long enough, so a shorter tag leaves the
                ' remaining fields at their current values instead of failing.
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ContinuousRefresh = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _RefreshRate = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _QueryName = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _Provider = CInt(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _WeatherLocation = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _CorF = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _IconSet = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _DataTable = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _AddRowNumbers = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _DoNotRefreshBetween = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _DoNotRefreshBetweenBegin = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _DoNotRefreshBetweenEnd = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _RemoveHTML = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _UseProxy = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ProxyServer = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ProxyPort = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ProxyUsername = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ProxyPassword = Modules.modFunctions.EncryptString(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortData = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortColumn1 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortColumn2 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortColumn3 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortAD1 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortAD2 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SortAD3 = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SpecialRowSelection = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _RowSelectionStartPosition = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _RowSelectionNumberOfRows = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _RemoveLineFeeds = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _FilterData = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _FilterString = DecodeSQLOneLine(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _QueryTimeout = CInt(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ServerSideFirstRows = CDbl(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _GUID = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _SpecialColumnSelection = CBool(params(Pos))
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ColumnSelection = params(Pos)
                Pos += 1 : If params.GetUpperBound(0) >= Pos Then _ColumnsRightToLeft = CBool(params(Pos))
            End Set
        End Property


        ''' <summary>
        ''' Created on first read and then kept, so the value written into TagString and used for
        ''' cache keys stays the same until the setter or a restored tag replaces it.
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
            Set(New_QueryName As String)
                _QueryName = New_QueryName
            End Set
        End Property


        Public Property PresentationFilename() As String
            Get
                PresentationFilename = _PresentationFilename
            End Get
            Set(ByVal New_Filename As String)
                _PresentationFilename = New_Filename
            End Set
        End Property

        Public Property RefreshContinuously() As Boolean
            Get
                RefreshContinuously = _ContinuousRefresh
            End Get
            Set(ByVal New_RefreshContinuously As Boolean)
                _ContinuousRefresh = New_RefreshContinuously
                ' Every setter from here on marks the data stale, so the next GetData or Refresh
                ' reloads.
                _NeedsRefresh = True
            End Set
        End Property


        Public Property RefreshRate() As Double
            Get
                RefreshRate = _RefreshRate
            End Get
            Set(ByVal New_RefreshRate As Double)
                _RefreshRate = New_RefreshRate
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ServerSideFirstRows() As Double
            Get
                ServerSideFirstRows = _ServerSideFirstRows
            End Get
            Set(ByVal New_ServerSideFirstRows As Double)
                _ServerSideFirstRows = New_ServerSideFirstRows
                _NeedsRefresh = True
            End Set
        End Property


        Public Property AddRowNumbers() As Boolean
            Get
                AddRowNumbers = _AddRowNumbers
            End Get
            Set(ByVal New_AddRowNumbers As Boolean)
                _AddRowNumbers = New_AddRowNumbers
                _NeedsRefresh = True
            End Set
        End Property

        Public Property DoNotRefreshBetween() As Boolean
            Get
                DoNotRefreshBetween = _DoNotRefreshBetween
            End Get
            Set(ByVal New_DoNotRefreshBetween As Boolean)
                _DoNotRefreshBetween = New_DoNotRefreshBetween
                _NeedsRefresh = True
            End Set
        End Property

        Public Property DoNotRefreshBetweenBegin() As Double
            Get
                DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            End Get
            Set(ByVal New_DoNotRefreshBetweenBegin As Double)
                _DoNotRefreshBetweenBegin = New_DoNotRefreshBetweenBegin
                _NeedsRefresh = True
            End Set
        End Property

        Public Property DoNotRefreshBetweenEnd() As Double
            Get
                DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            End Get
            Set(ByVal New_DoNotRefreshBetweenEnd As Double)
                _DoNotRefreshBetweenEnd = New_DoNotRefreshBetweenEnd
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RemoveHTML() As Boolean
            Get
                RemoveHTML = _RemoveHTML
            End Get
            Set(ByVal New_RemoveHTML As Boolean)
                _RemoveHTML = New_RemoveHTML
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RemoveLineFeeds() As Boolean
            Get
                RemoveLineFeeds = _RemoveLineFeeds
            End Get
            Set(ByVal New_RemoveLineFeeds As Boolean)
                _RemoveLineFeeds = New_RemoveLineFeeds
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortData() As Boolean
            Get
                SortData = _SortData
            End Get
            Set(ByVal New_SortData As Boolean)
                _SortData = New_SortData
                _NeedsRefresh = True
            End Set
        End Property
        Public Property SortColumn1() As String
            Get
                SortColumn1 = _SortColumn1
            End Get
            Set(ByVal New_SortColumn1 As String)
                _SortColumn1 = New_SortColumn1
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortColumn2() As String
            Get
                SortColumn2 = _SortColumn2
            End Get
            Set(ByVal New_SortColumn2 As String)
                _SortColumn2 = New_SortColumn2
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortColumn3() As String
            Get
                SortColumn3 = _SortColumn3
            End Get
            Set(ByVal New_SortColumn3 As String)
                _SortColumn3 = New_SortColumn3
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD1() As String
            Get
                SortAD1 = _SortAD1
            End Get
            Set(ByVal New_SortAD1 As String)
                _SortAD1 = New_SortAD1
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD2() As String
            Get
                SortAD2 = _SortAD2
            End Get
            Set(ByVal New_SortAD2 As String)
                _SortAD2 = New_SortAD2
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SortAD3() As String
            Get
                SortAD3 = _SortAD3
            End Get
            Set(ByVal New_SortAD3 As String)
                _SortAD3 = New_SortAD3
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SpecialRowSelection() As Boolean
            Get
                SpecialRowSelection = _SpecialRowSelection
            End Get
            Set(ByVal New_SpecialRowSelection As Boolean)
                _SpecialRowSelection = New_SpecialRowSelection
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RowSelectionStartPosition() As Double
            Get
                RowSelectionStartPosition = _RowSelectionStartPosition
            End Get
            Set(ByVal New_RowSelectionStartPosition As Double)
                _RowSelectionStartPosition = New_RowSelectionStartPosition
                _NeedsRefresh = True
            End Set
        End Property

        Public Property RowSelectionNumberOfRows() As Double
            Get
                RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            End Get
            Set(ByVal New_RowSelectionNumberOfRows As Double)
                _RowSelectionNumberOfRows = New_RowSelectionNumberOfRows
                _NeedsRefresh = True
            End Set
        End Property

        Public Property SpecialColumnSelection() As Boolean
            Get
                SpecialColumnSelection = _SpecialColumnSelection
            End Get
            Set(ByVal New_SpecialColumnSelection As Boolean)
                _SpecialColumnSelection = New_SpecialColumnSelection
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ColumnSelection() As String
            Get
                ColumnSelection = _ColumnSelection
            End Get
            Set(ByVal New_ColumnSelection As String)
                _ColumnSelection = New_ColumnSelection
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ColumnsRightToLeft() As Boolean
            Get
                ColumnsRightToLeft = _ColumnsRightToLeft
            End Get
            Set(ByVal New_ColumnsRightToLeft As Boolean)
                _ColumnsRightToLeft = New_ColumnsRightToLeft
                _NeedsRefresh = True
            End Set
        End Property

        Public Property FilterData() As Boolean
            Get
                FilterData = _FilterData
            End Get
            Set(ByVal New_FilterData As Boolean)
                _FilterData = New_FilterData
                _NeedsRefresh = True
            End Set
        End Property

        Public Property FilterString() As String
            Get
                FilterString = _FilterString
            End Get
            Set(ByVal New_FilterString As String)
                _FilterString = New_FilterString
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' An Integer compared with Nothing is compared with zero, so an unset or zero timeout is
        ''' stored as 30 on first read.
        ''' </summary>
        Public Property QueryTimeOut() As Integer
            Get
                If _QueryTimeout = Nothing Then _QueryTimeout = 30
                QueryTimeOut = _QueryTimeout
            End Get
            Set(ByVal New_QueryTimeout As Integer)
                _QueryTimeout = New_QueryTimeout
                _NeedsRefresh = True
            End Set
        End Property

        Public Property UseProxy() As Boolean
            Get
                UseProxy = _UseProxy
            End Get
            Set(ByVal New_UseProxy As Boolean)
                _UseProxy = New_UseProxy
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ProxyServer() As String
            Get
                ProxyServer = _ProxyServer
            End Get
            Set(ByVal New_ProxyServer As String)
                _ProxyServer = New_ProxyServer
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ProxyPort() As String
            Get
                ProxyPort = _ProxyPort
            End Get
            Set(ByVal New_ProxyPort As String)
                _ProxyPort = New_ProxyPort
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ProxyUsername() As String
            Get
                ProxyUsername = _ProxyUsername
            End Get
            Set(ByVal New_ProxyUsername As String)
                _ProxyUsername = New_ProxyUsername
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ProxyPassword() As String
            Get
                ProxyPassword = _ProxyPassword
            End Get
            Set(ByVal New_ProxyPassword As String)
                _ProxyPassword = New_ProxyPassword
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' Turning it on discards any existing timer and starts a new one with the current
        ''' RefreshRate, so a rate changed later takes effect only when AutoRefresh is set again.
        ''' Turning it off stops the timer but keeps it.
        ''' </summary>
        Public Property AutoRefresh() As Boolean
            Get
                AutoRefresh = _AutoRefresh
            End Get
            Set(ByVal New_AutoRefresh As Boolean)
                _AutoRefresh = New_AutoRefresh
                If _AutoRefresh Then
                    If (_tmrRefresh IsNot Nothing) Then
                        _tmrRefresh.Stop()
                        _tmrRefresh.Dispose()
                    End If
                    _tmrRefresh = New System.Timers.Timer
                    ' Interval is in milliseconds: a RefreshRate of 60 seconds gives 60000.
                    _tmrRefresh.Interval = _RefreshRate * 1000
                    _tmrRefresh.Start()
                Else
                    If (_tmrRefresh IsNot Nothing) Then
                        _tmrRefresh.Stop()
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' WithEvents wires _tmrRefresh_Elapsed to whichever timer instance is currently assigned,
        ''' including each replacement made by AutoRefresh.
        ''' </summary>
        Private WithEvents _tmrRefresh As System.Timers.Timer


        Public Property Provider() As Integer
            Get
                Provider = _Provider
            End Get
            Set(ByVal value As Integer)
                _Provider = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property WeatherLocation() As String
            Get
                WeatherLocation = _WeatherLocation
            End Get
            Set(ByVal value As String)
                _WeatherLocation = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property CelciusOrFahrenheit() As String
            Get
                CelciusOrFahrenheit = _CorF
            End Get
            Set(ByVal value As String)
                _CorF = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property IconSet() As String
            Get
                IconSet = _IconSet
            End Get
            Set(ByVal value As String)
                _IconSet = value
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' True as soon as a location string is present; no other setting is checked.
        ''' </summary>
        Public Function Level1Completed() As Boolean
            If _WeatherLocation IsNot Nothing AndAlso _WeatherLocation.Length > 0 Then
                Level1Completed = True
            Else
                Level1Completed = False
            End If
        End Function

        ''' <summary>
        ''' Downloads the location as an XML document, loads it into a DataSet and returns the
        ''' distinct names of the tables ReadXml builds from it, for picking a table.
        ''' </summary>
        Public Function DataObjects() As List(Of String)
            Try
                Dim Results As New List(Of String)
                Dim ds As DataSet = New DataSet
                Dim wclient As New WebClient
                ' ServicePointManager settings are process-wide, so these lines affect every later
                ' .NET web request in the process, not only this download.
                System.Net.ServicePointManager.Expect100Continue = True
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                ' Any error while setting up the default proxy is ignored. An error with the
                ' specific proxy settings, such as a ProxyPort that is not a number, ends the
                ' download.
                Try
                    If UseProxy = False Then
                        Modules.modFunctions.LogMessageToFile("Using default proxy settings ")
                        ' With the default proxy, the proxy is given the current Windows user's
                        ' default credentials.
                        wclient.Proxy = WebProxy.GetDefaultProxy
                        wclient.Credentials = WebProxy.GetDefaultProxy.Credentials
                        wclient.Proxy.Credentials = CredentialCache.DefaultCredentials
                    Else
                        Modules.modFunctions.LogMessageToFile("Using specific proxy settings ")
                        wclient.Proxy = New WebProxy(ProxyServer, CInt(ProxyPort))
                        wclient.Proxy.Credentials = New Net.NetworkCredential(ProxyUsername, ProxyPassword)
                        Dim myProxyCredential As New NetworkCredential(ProxyUsername, ProxyPassword)
                        wclient.Proxy.Credentials = myProxyCredential
                    End If
                Catch When Not UseProxy
                End Try
                ' DownloadData blocks until the whole response is read; a network or HTTP error
                ' throws here and is rewrapped by the outer catch.
                Dim ms As New MemoryStream(wclient.DownloadData(_WeatherLocation))
                ds.ReadXml(ms)

                For Each tbl As DataTable In ds.Tables
                    ' A name is added only once, even when several tables share it.
                    If Not Results.Contains(tbl.TableName) Then
                        Results.Add(tbl.TableName)
                    End If
                Next

                ' Errors while disposing are ignored so they cannot turn a successful result into
                ' a failure.
                Try
                    ms.Dispose()
                    wclient.Dispose()
                Catch
                End Try

                Return Results

            Catch ex As System.Exception
                ' Only the message is carried into the new exception; the original type and stack
                ' trace are not kept.
                Throw New System.Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Loads data on first use by calling OpenData directly, bypassing the cache read in
        ''' GetData, and returns the column names sorted alphabetically rather than in table order.
        ''' </summary>
        Public Function Columns() As List(Of String)
            Dim Results As New List(Of String)
            Try
                If _Data Is Nothing Then OpenData()

                For Each col As DataColumn In _Data.Columns
                    Results.Add(col.ColumnName)
                Next
                Results.Sort()

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
            Return Results
        End Function

        ''' <summary>
        ''' Returns the current table, first trying the cache file when nothing is loaded yet, then
        ''' reloading when there is still no table or a setter or Refresh marked it stale.
        ''' </summary>
        Public Function GetData() As DataTable
            ' The cache is tried only when caching and continuous refresh are both on; a hit
            ' clears the stale flag so OpenData is not called straight afterwards.
            If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
                'See if there is a cache file.
                Dim oCache As New Cache
                Dim oData As DataTable
                oData = oCache.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
                If oData IsNot Nothing Then
                    _Data = oData
                    _NeedsRefresh = False
                End If
            End If

            ' Or evaluates both sides; either a missing table or a stale flag triggers the load.
            If (_Data Is Nothing) Or _NeedsRefresh Then
                OpenData()
            End If
            GetData = _Data
        End Function

        Public Sub Refresh(ByVal Forced As Boolean)
            ' Not cleared first, so a change a property setter flagged still reloads; otherwise an
            ' unforced Refresh reloads only when the refresh rate has elapsed.
            If Forced = True Then
                '
                ' Don't check the settings, just do it.
                '
                _NeedsRefresh = True
            Else
                'Add the refresh rate. If less than Now , we need a refresh. 
                If _ContinuousRefresh Then
                    ' With RefreshRate 60 and the last load at 10:00:00 UTC, a call at 10:00:30
                    ' leaves the flag as it was, while a call at 10:01:01 sets it.
                    If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                        _NeedsRefresh = True
                    End If
                End If
            End If
            ' GetData performs the reload only if the flag is set by now, and may still serve a
            ' cache file first when nothing is loaded.
            GetData()
        End Sub

        ''' <summary>
        ''' Loads under _OpenDataLock with up to ccRetries attempts 25 ms apart, and the exception
        ''' from the last attempt escapes. A completed attempt records the load time and clears the
        ''' stale flag even when the data turned out unchanged.
        ''' </summary>
        Public Sub OpenData()
            RaiseEvent LogDebug("OpenData " & _WeatherLocation)
            SyncLock _OpenDataLock
            For SupportRetries As Integer = 1 To ccRetries

                Try

                    ' The quiet period applies only once some data exists, so the first load
                    ' always goes ahead.
                    If _DoNotRefreshBetween And _Data IsNot Nothing Then
                        ' Minutes since local midnight, so 14:30 gives 870.
                        Dim Minute As Double = (Now.Hour * 60) + Now.Minute
                        Dim BeginPeriod As Double = DoNotRefreshBetweenBegin
                        Dim EndPeriod As Double = DoNotRefreshBetweenEnd
                        ' A window that crosses midnight is unrolled onto a second day: begin 1320
                        ' and end 360 become 1320 to 1800. At 02:00 the minute 120 becomes 1560
                        ' and falls inside; at 12:00 the minute 720 becomes 2160 and falls
                        ' outside.
                        If EndPeriod < BeginPeriod Then
                            EndPeriod += 1440
                            If Minute < BeginPeriod Then Minute += 1440
                        End If
                        If BeginPeriod <= Minute And Minute <= EndPeriod Then
                            LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                            ' Exit Sub leaves the SyncLock block, which releases the lock, and
                            ' leaves _NeedsRefresh and _LastRefresh unchanged.
                            Exit Sub
                        End If
                    End If
                    Modules.modFunctions.LogMessageToFile("OpenData " & _WeatherLocation)
                    Dim dtNew As DataTable
                    ' The previous table is kept for DataTableModified; when nothing changed, the
                    ' new table is discarded and _Data keeps the old instance.
                    Dim dtOld As DataTable = _Data
                    dtNew = OpenDataWork(_WeatherLocation, _CorF)
                    If DataTableModified(dtOld, dtNew) Then
                        Modules.modFunctions.LogMessageToFile("OpenData " & _WeatherLocation & " new data detected.")
                        _NewData = True
                        _Data = dtNew
                        ' The cache is written only for changed data, using the same key parts
                        ' that GetData reads with.
                        If _UseDataCaching Then
                            Dim oCache As New Cache
                            oCache.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                        End If
                        ' Handlers run on this thread while the lock is still held.
                        RaiseEvent NewData(_Data)
                    Else
                        LogMessageToFile("OpenData " & _WeatherLocation & " no updates found.")
                    End If
                    _NeedsRefresh = False
                    _LastRefresh = Now.ToUniversalTime

                Catch tx As System.Threading.ThreadAbortException
                Catch x As System.Exception
                    If SupportRetries = ccRetries Then
                        Throw x
                    Else
                        Thread.Sleep(25)
                        Continue For
                    End If
                End Try

                ' Reached only after a successful attempt, so no further attempts run.
                Exit For
            Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Builds the table for a location, then applies the optional steps in a fixed order:
        ''' filter, sort, row selection, column selection, row numbers, HTML removal and line-feed
        ''' removal. Row selection therefore picks from the filtered, sorted rows, and numbering is
        ''' added after both selections.
        ''' </summary>
        Private Function OpenDataWork(location As String, CorF As String) As DataTable
            Try
                Dim dtData As New DataTable
                ' VB string equality treats Nothing and an empty string alike, so an empty
                ' location also returns Nothing.
                If (location = Nothing) Then
                    Return Nothing
                End If

                ' Only provider 1 is handled; any other value continues with the empty table
                ' created above.
                Select Case Provider
                    Case Is = 1
                        Dim l As New YahooLocationItem
                        l.Location = location
                        dtData = GetYahooWeatherInfo(l, CorF)
                End Select

                dtData = TextReplacements(dtData)


                If _FilterData Then
                    dtData = Modules.modFunctions.FilterDataTable(_PresentationFilename, dtData, _FilterString, _Variables)
                End If

                If _SortData Then
                    dtData = Modules.modFunctions.SortDataLocal(dtData, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                End If

                If _SpecialRowSelection Then
                    dtData = Modules.modFunctions.FilterSpecialRowSelection(dtData, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                End If

                If _SpecialColumnSelection Then
                    dtData = Modules.modFunctions.FilterSpecialColumnSelection(dtData, _ColumnSelection)
                End If

                If _AddRowNumbers Then
                    dtData = Modules.modFunctions.AddRowNumber(dtData)
                End If

                If _RemoveHTML Then
                    dtData = Modules.modFunctions.RemoveHTMLTags(dtData)
                End If

                If _RemoveLineFeeds Then
                    dtData = Modules.modFunctions.RemoveLineFeedTags(dtData)
                End If

                ' Marks every row unchanged before a copy is returned, so the caller gets a table
                ' without pending row states and not tied to the intermediate tables.
                dtData.AcceptChanges()
                Return dtData.Copy
            Catch tx As System.Threading.ThreadAbortException
            Catch ex As System.Exception
                ' The note about the weather API is appended whatever the actual cause was.
                Throw New System.Exception(ex.Message & ". The Yahoo Weather API might be down. ")
            End Try
        End Function

        ''' <summary>
        ''' Runs OpenData on a thread-pool thread, where OpenData's lock keeps it from overlapping a
        ''' reload started by GetData or Refresh. The Finally restarts the timer only while
        ''' AutoRefresh is on.
        ''' </summary>
        Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
            Try
                OpenData()
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            Finally
                If Not _tmrRefresh Is Nothing Then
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
            ' Cleared before disposing, so an Elapsed handler that is still running sees
            ' AutoRefresh off in its Finally and does not restart the timer.
            _AutoRefresh = False
            If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
        End Sub

        Public Sub ResetNewData()
            _NewData = False
        End Sub

        ''' <summary>
        ''' Reports whether OpenData stored changed data since the last ResetNewData.
        ''' </summary>
        Public Function HasNewData() As Boolean
            HasNewData = _NewData
        End Function

        ''' <summary>
        ''' Per-instance cache of geo replies keyed by location text; it is also the lock object for
        ''' both Yahoo lookup methods.
        ''' </summary>
        Private colYahooGeoInfo As New System.Collections.Hashtable
        ''' <summary>
        ''' Returns the geo DataSet for a location, downloading it once per distinct text for each
        ''' instance. A failed download throws before the Add, so the next call tries again.
        ''' </summary>
        Private Function GetYahooGeoInfo(loc As String) As DataSet
            SyncLock colYahooGeoInfo
                If Not colYahooGeoInfo.Contains(loc) Then
                    Dim ds As New DataSet
                    Dim wclient As New WebClient
                    ' Errors while setting up the default proxy are ignored, and the download
                    ' proceeds without it.
                    Try
                        wclient.Proxy = WebProxy.GetDefaultProxy
                        wclient.Credentials = WebProxy.GetDefaultProxy.Credentials
                    Catch
                    End Try
                    System.Net.ServicePointManager.Expect100Continue = True
                    System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                    Dim url As String
                    ' The location is escaped with Uri.EscapeDataString before it is placed inside
                    ' the quoted query text.
                    url = "https://query.yahooapis.com/v1/public/yql?q=select * from geo.places(1) where text=""" & Uri.EscapeDataString(loc) & """&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys"
                    Dim ms As New MemoryStream(wclient.DownloadData(url))
                    ds.ReadXml(ms)
                    colYahooGeoInfo.Add(loc, ds)
                End If

                If colYahooGeoInfo.Contains(loc) Then
                    Return CType(colYahooGeoInfo.Item(loc), DataSet)
                End If
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Carries the location text into GetYahooWeatherInfo; OpenDataWork sets only Location.
        ''' </summary>
        Private Class YahooLocationItem
            Public Enum ForC
                FahrenHeit = 0
                Celsius = 1
            End Enum
            Public ID As Double
            Public Location As String
            Public FC As ForC
        End Class

        ''' <summary>
        ''' Resolves the location to a numeric place id, queries the forecast for it in the
        ''' requested unit and turns the reply into the one-row table. Returns Nothing when no id is
        ''' found, the reply has no tables or it has no location table.
        ''' </summary>
        Private Function GetYahooWeatherInfo(ni As YahooLocationItem, CorF As String) As DataTable
            ' Monitor locks are re-entrant, so the nested SyncLock in GetYahooGeoInfo on the same
            ' object does not block this thread; holding it here allows one weather lookup at a
            ' time per instance.
            SyncLock colYahooGeoInfo
                Dim ds As DataSet = GetYahooGeoInfo(ni.Location)
                ' -1 means that no place id has been found; the forecast query is skipped while it
                ' stays so.
                Dim woeid As Double = -1
                If ds IsNot Nothing Then
                    Dim tbl As DataTable = ds.Tables("place")
                    ' The current-location path runs only when the geo reply has no place table
                    ' and the text is exactly [CURRENTLOCATION].
                    If tbl Is Nothing AndAlso ni.Location = "[CURRENTLOCATION]" Then
                        Dim coord As GeoCoordinate = Modules.modFunctions.CurrentCoordinates()
                        If Not coord Is Nothing Then
                            Dim client As New WebClient
                            Try
                                client.Proxy = WebProxy.GetDefaultProxy
                                client.Credentials = WebProxy.GetDefaultProxy.Credentials
                            Catch
                            End Try
                            System.Net.ServicePointManager.Expect100Continue = True
                            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                            Dim url As String
                            ' Coordinates use the invariant culture, so the decimal separator is a
                            ' point on every system.
                            url = "https://query.yahooapis.com/v1/public/yql?q=SELECT%20*%20%20FROM%20geo.places%20WHERE%20text%3D%22(" & coord.Latitude.ToString(CultureInfo.InvariantCulture) & "%2C" & coord.Longitude.ToString(CultureInfo.InvariantCulture) & ")%22&format=xml&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys"
                            Dim ms As New MemoryStream(client.DownloadData(url))
                            Dim ds2 As New DataSet
                            ds2.ReadXml(ms)
                            ' A reply without a place row leaves woeid at -1, so no forecast is
                            ' requested.
                            Try
                                woeid = CDbl(ds2.Tables("place").Rows(0).Item("woeid"))
                            Catch ex As Exception
                            End Try
                        Else
                            LogMessageToFile("Unable to locate the current position. ")
                        End If
                    End If
                    If Not tbl Is Nothing Then
                        ' The place id is taken from the first column of the first place row,
                        ' which needs at least one row.
                        woeid = CDbl(tbl.Rows(0).Item(0))
                    End If
                    If woeid <> -1 Then
                        Dim sqlretr = "select * from weather.forecast where woeid = " & woeid
                        ' The comparison is case sensitive, so "f" gives Celsius.
                        If CorF = "F" Then
                            sqlretr &= " and u='f'"
                        Else
                            sqlretr &= " and u='c'"
                        End If
                        Dim ystr As String = "https://query.yahooapis.com/v1/public/yql?q=" & sqlretr & "&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys"
                        Dim ds2 = CallyAHOOWeatherService(ystr)

                        ' Tables are counted before the location is checked; a reply without a
                        ' location table yields no row, and the method falls through to Nothing.
                        If ds2.Tables.Count > 0 Then
                            Modules.modFunctions.LogMessageToFile("Call: " & ystr)
                            ' The icon folder depends on provider and icon set; each icon path is
                            ' that folder followed by a condition code and .png.
                            Dim wi As New YahooWeatherInfo(ds2, Modules.modFunctions.WeatherIconsFolder(Me._Provider, Me._IconSet))
                            If wi.LocationCity IsNot Nothing Then
                                Return wi.ToDataTable
                            End If
                        End If
                    End If
                End If
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Fetches the reply as XML through an HttpClient wrapped in OAuthMessageHandler, retrying
        ''' every 500 ms until a reply yields more than five tables. After 51 short or failed
        ''' replies it returns Nothing, and each exception is logged and counted like a short reply.
        ''' </summary>
        Private Function WeatherCall(req As String) As DataSet
            Dim Running As Boolean = True
            Dim RetryCounter As Integer = 0
            Do While Running
                Try
                    Dim retds As New DataSet
                    Dim updatedDate As DateTime = #1/1/2000#

                    Dim yahooHandler = New System.Net.Http.HttpClientHandler()
                    Dim oauthHandler = New OAuthMessageHandler(yahooHandler)
                    Dim ba As Byte()
                    ' Each attempt builds a new client with a 60-second timeout and disposes it at
                    ' the end of the Using block.
                    Using httpClient As New System.Net.Http.HttpClient(oauthHandler) With {.Timeout = New TimeSpan(0, 0, 60), .BaseAddress = New Uri("https://query.yahooapis.com/")}

                        ' Both calls block on .Result; the bytes parsed below come from the second
                        ' request.
                        Dim json = httpClient.GetAsync(req).Result.Content.ReadAsStringAsync().Result
                        ba = httpClient.GetByteArrayAsync(req).Result
                    End Using

                    Dim ms As IO.Stream = New MemoryStream(ba)
                    retds.ReadXml(ms)
                    Try
                        ' Encoding.ASCII turns non-ASCII bytes into question marks in the log
                        ' text; logging errors are ignored.
                        Modules.modFunctions.LogMessageToFile(System.Text.Encoding.ASCII.GetString(ba.ToArray))
                    Catch ex As Exception
                    End Try
                    ' Fewer than six tables counts as an incomplete reply and is retried.
                    If retds.Tables.Count > 5 Then
                        Return retds
                    Else
                        RetryCounter += 1
                        System.Threading.Thread.Sleep(500)
                        ' The counter is checked after the sleep, so the 51st short reply still
                        ' waits 500 ms before giving up.
                        If RetryCounter > 50 Then
                            Return Nothing
                        End If
                    End If

                Catch ex As Exception
                    Modules.modFunctions.LogMessageToFile("WeatherCall error: " & ex.Message)
                    RetryCounter += 1
                    If RetryCounter > 50 Then
                        Return Nothing
                    End If
                    System.Threading.Thread.Sleep(500)
                End Try
            Loop
        End Function

        ''' <summary>
        ''' Sends the request through WeatherCall and deletes forecast rows dated before today; any
        ''' error is logged and rethrown.
        ''' </summary>
        Private Function CallyAHOOWeatherService(req As String) As DataSet

            Dim retds As New DataSet
            Try


                Dim r2 As DataSet

                ' Appends the current time plus one second as a file-time number, so each request
                ' URL differs from the one before.
                Dim req2 As String = req & "&" & Now.AddSeconds(1).ToFileTimeUtc.ToString

                r2 = WeatherCall(req2)

                retds = r2
                ' If WeatherCall gave up and returned Nothing, this access throws, and the catch
                ' logs and rethrows the exception.
                If retds.Tables.Contains("forecast") Then
                    'Removal of past entries
                    For pos As Single = retds.Tables("forecast").Rows.Count - 1 To 0 Step -1
                        Dim dr As DataRow = retds.Tables("forecast").Rows(CInt(pos))
                        Dim wfc = New YahooWeatherInfo.ForecastDay(dr)
                        ' ForecastDay parses the date with CDate, which uses the current culture.
                        If wfc.Date < Today Then
                            dr.Delete()
                        End If
                    Next
                End If

            Catch ex As Exception
                LogMessageToFile("CallWeatherService error: " & ex.Message)
                Throw ex
            End Try
            Return retds
        End Function

        ''' <summary>
        ''' Tries up to four ParseExact patterns with the invariant culture and stops at the first
        ''' success. It tries the trimmed text with two patterns, then the text with its last
        ''' space-separated token removed with the same two patterns. If none matches, the sentinel
        ''' start value is returned.
        ''' </summary>
        Private Function YahooWeatherDate(ByVal orgs As String) As DateTime
            Dim tmpdat As DateTime = #1/1/2000#
            Dim tmpPos As Integer

            ' True on entry; each later block runs only while no earlier pattern has matched.
            If tmpdat = #1/1/2000# Then
                Try
                    Dim formattedDate As String = orgs.Trim()
                    Dim format As String = "ddd, dd MMM yyyy h:mm tt"
                    formattedDate = formattedDate.Substring(0, formattedDate.Length())
                    tmpdat = System.DateTime.ParseExact(formattedDate, format, System.Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception
                End Try
            End If

            If tmpdat = #1/1/2000# Then
                Try
                    Dim formattedDate As String = orgs.Trim()
                    Dim format As String = "ddd, dd MMM yyyy h:mm ttt"
                    formattedDate = formattedDate.Substring(0, formattedDate.Length())
                    tmpdat = System.DateTime.ParseExact(formattedDate, format, System.Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception
                End Try
            End If

            ' Cuts the text at its last space, dropping a trailing token after the AM/PM marker,
            ' so the rest can match the pattern; text without a space is left as it is.
            tmpPos = orgs.LastIndexOf(" ")
            If tmpPos <> -1 Then
                orgs = orgs.Remove(tmpPos).Trim
            End If

            If tmpdat = #1/1/2000# Then
                Try
                    Dim formattedDate As String = orgs.Trim()
                    formattedDate = formattedDate.Trim()
                    Dim format As String = "ddd, dd MMM yyyy h:mm tt"
                    formattedDate = formattedDate.Substring(0, formattedDate.Length())
                    tmpdat = System.DateTime.ParseExact(formattedDate, format, System.Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception
                End Try
            End If

            If tmpdat = #1/1/2000# Then
                Try
                    Dim formattedDate As String = orgs.Trim()
                    formattedDate = formattedDate.Trim()
                    Dim format As String = "ddd, dd MMM yyyy h:mm ttt"
                    formattedDate = formattedDate.Substring(0, formattedDate.Length())
                    tmpdat = System.DateTime.ParseExact(formattedDate, format, System.Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception
                End Try
            End If

            Return tmpdat
        End Function


        ''' <summary>
        ''' Wraps a forecast reply: the constructor picks the named tables, the properties read
        ''' fixed column positions from row zero of each, and ToDataTable flattens them into one
        ''' row. A missing table gives Nothing, zero or a minimum date, but the forecast properties
        ''' need five forecast rows.
        ''' </summary>
        Public Class YahooWeatherInfo
            Private _ds As DataSet
            Private _dtLocation As DataTable
            Private _dtUnits As DataTable
            Private _dtWind As DataTable
            Private _dtAtmosphere As DataTable
            Private _dtAstronomy As DataTable
            Private _dtCondition As DataTable
            Private _dtForecast As DataTable
            Private _iconfolder As String

            ''' <summary>
            ''' Tables are looked up by name; a name missing from the reply leaves that field
            ''' Nothing.
            ''' </summary>
            Public Sub New(ByVal ds As DataSet, ByVal iconfolder As String)
                _ds = ds
                _dtLocation = ds.Tables("location")
                _dtUnits = ds.Tables("units")
                _dtWind = ds.Tables("wind")
                _dtAtmosphere = ds.Tables("atmosphere")
                _dtAstronomy = ds.Tables("astronomy")
                _dtCondition = ds.Tables("condition")
                _dtForecast = ds.Tables("forecast")
                _iconfolder = iconfolder
            End Sub

            ''' <summary>
            ''' Builds a table with 56 typed columns and exactly one row, holding current
            ''' conditions, today and the next four forecast days, location, units, wind, atmosphere
            ''' and astronomy.
            ''' </summary>
            Public Function ToDataTable() As DataTable
                Dim dt As New DataTable
                dt.Columns.Add("ConditionNowCode", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionNowDate", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionNowTemperature", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionNowText", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionNowIcon", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD0Code", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD0Date", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionD0Day", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD0Low", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD0High", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD0Text", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD0Icon", System.Type.GetType("System.String"))

                dt.Columns.Add("ConditionD1Code", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD1Date", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionD1Day", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD1Low", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD1High", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD1Text", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD1Icon", System.Type.GetType("System.String"))

                dt.Columns.Add("ConditionD2Code", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD2Date", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionD2Day", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD2Low", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD2High", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD2Text", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD2Icon", System.Type.GetType("System.String"))

                dt.Columns.Add("ConditionD3Code", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD3Date", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionD3Day", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD3Low", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD3High", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD3Text", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD3Icon", System.Type.GetType("System.String"))

                dt.Columns.Add("ConditionD4Code", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD4Date", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("ConditionD4Day", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD4Low", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD4High", System.Type.GetType("System.Double"))
                dt.Columns.Add("ConditionD4Text", System.Type.GetType("System.String"))
                dt.Columns.Add("ConditionD4Icon", System.Type.GetType("System.String"))


                dt.Columns.Add("LocationCity", System.Type.GetType("System.String"))
                dt.Columns.Add("LocationCountry", System.Type.GetType("System.String"))
                dt.Columns.Add("LocationRegion", System.Type.GetType("System.String"))

                dt.Columns.Add("UnitsDistance", System.Type.GetType("System.String"))
                dt.Columns.Add("UnitsPressure", System.Type.GetType("System.String"))
                dt.Columns.Add("UnitsSpeed", System.Type.GetType("System.String"))
                dt.Columns.Add("UnitsTemperature", System.Type.GetType("System.String"))

                dt.Columns.Add("WindChill", System.Type.GetType("System.Double"))
                dt.Columns.Add("WindDirection", System.Type.GetType("System.Double"))
                dt.Columns.Add("WindSpeed", System.Type.GetType("System.Double"))

                dt.Columns.Add("AtmosphereHumidty", System.Type.GetType("System.Double"))
                dt.Columns.Add("AtmospherePressure", System.Type.GetType("System.Double"))
                dt.Columns.Add("AtmosphereRising", System.Type.GetType("System.Double"))
                dt.Columns.Add("AtmosphereVisibility", System.Type.GetType("System.Double"))

                dt.Columns.Add("AstronomySunrise", System.Type.GetType("System.DateTime"))
                dt.Columns.Add("AstronomySunset", System.Type.GetType("System.DateTime"))

                ' Every property is read while filling this row, so a forecast table with fewer
                ' than five rows makes this method throw.
                Dim r As DataRow = dt.NewRow
                r.Item("LocationCity") = LocationCity
                r.Item("LocationCountry") = LocationCountry
                r.Item("LocationRegion") = LocationRegion
                r.Item("UnitsDistance") = UnitsDistance
                r.Item("UnitsPressure") = UnitsPressure
                r.Item("UnitsSpeed") = UnitsSpeed
                r.Item("UnitsTemperature") = UnitsTemperature
                r.Item("WindChill") = WindChill
                r.Item("WindDirection") = WindDirection
                r.Item("WindSpeed") = WindSpeed
                r.Item("AtmosphereHumidty") = AtmosphereHumidty
                r.Item("AtmospherePressure") = AtmospherePressure
                r.Item("AtmosphereRising") = AtmosphereRising
                r.Item("AtmosphereVisibility") = AtmosphereVisibility
                ' Only the time of day is taken from the reply and placed on today's date; without
                ' an astronomy table the zero TimeSpan gives midnight today.
                r.Item("AstronomySunrise") = Today.AddHours(AstronomySunrise.Hours).AddMinutes(AstronomySunrise.Minutes).AddSeconds(AstronomySunrise.Seconds)
                r.Item("AstronomySunset") = Today.AddHours(AstronomySunset.Hours).AddMinutes(AstronomySunset.Minutes).AddSeconds(AstronomySunset.Seconds)

                r.Item("ConditionNowCode") = ConditionCode
                r.Item("ConditionNowDate") = ConditionDate
                r.Item("ConditionNowTemperature") = ConditionTemperature
                ' Texts are translated by condition code for German or Dutch; otherwise the
                ' reply's own text is used.
                r.Item("ConditionNowText") = TranslateConditionCode(ConditionText, ConditionCode)
                ' A folder of "icons\" with code 32 gives "icons\32.png"; no separator is added,
                ' so the folder must end with one.
                r.Item("ConditionNowIcon") = _iconfolder & ConditionCode & ".png"

                r.Item("ConditionD0Code") = ForecastToday.Code
                r.Item("ConditionD0Date") = ForecastToday.Date
                r.Item("ConditionD0Day") = ForecastToday.Day
                r.Item("ConditionD0Low") = ForecastToday.Low
                r.Item("ConditionD0High") = ForecastToday.High
                r.Item("ConditionD0Text") = TranslateConditionCode(ForecastToday.Text, ForecastToday.Code)
                r.Item("ConditionD0Icon") = _iconfolder & ForecastToday.Code & ".png"

                r.Item("ConditionD1Code") = ForecastD1.Code
                r.Item("ConditionD1Date") = ForecastD1.Date
                r.Item("ConditionD1Day") = ForecastD1.Day
                r.Item("ConditionD1Low") = ForecastD1.Low
                r.Item("ConditionD1High") = ForecastD1.High
                r.Item("ConditionD1Text") = TranslateConditionCode(ForecastD1.Text, ForecastD1.Code)
                r.Item("ConditionD1Icon") = _iconfolder & ForecastD1.Code & ".png"

                r.Item("ConditionD2Code") = ForecastD2.Code
                r.Item("ConditionD2Date") = ForecastD2.Date
                r.Item("ConditionD2Day") = ForecastD2.Day
                r.Item("ConditionD2Low") = ForecastD2.Low
                r.Item("ConditionD2High") = ForecastD2.High
                r.Item("ConditionD2Text") = TranslateConditionCode(ForecastD2.Text, ForecastD2.Code)
                r.Item("ConditionD2Icon") = _iconfolder & ForecastD2.Code & ".png"

                r.Item("ConditionD3Code") = ForecastD3.Code
                r.Item("ConditionD3Date") = ForecastD3.Date
                r.Item("ConditionD3Day") = ForecastD3.Day
                r.Item("ConditionD3Low") = ForecastD3.Low
                r.Item("ConditionD3High") = ForecastD3.High
                r.Item("ConditionD3Text") = TranslateConditionCode(ForecastD3.Text, ForecastD3.Code)
                r.Item("ConditionD3Icon") = _iconfolder & ForecastD3.Code & ".png"

                r.Item("ConditionD4Code") = ForecastD4.Code
                r.Item("ConditionD4Date") = ForecastD4.Date
                r.Item("ConditionD4Day") = ForecastD4.Day
                r.Item("ConditionD4Low") = ForecastD4.Low
                r.Item("ConditionD4High") = ForecastD4.High
                r.Item("ConditionD4Text") = TranslateConditionCode(ForecastD4.Text, ForecastD4.Code)
                r.Item("ConditionD4Icon") = _iconfolder & ForecastD4.Code & ".png"

                dt.Rows.Add(r)
                Return dt
            End Function

            ''' <summary>
            ''' Maps an English three-letter day to the stored culture's abbreviated name, where
            ''' index 0 is Sunday, so "mon" gives "Mo" under de-DE. Unknown text is logged and
            ''' returned unchanged, and any error, such as CurrentCult not yet set, also returns the
            ''' input.
            ''' </summary>
            Friend Function TranslateDay(str As String) As String
                Try
                    Select Case str.ToLower
                        Case Is = "sun"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(0)
                        Case Is = "mon"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(1)
                        Case Is = "tue"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(2)
                        Case Is = "wed"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(3)
                        Case Is = "thu"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(4)
                        Case Is = "fri"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(5)
                        Case Is = "sat"
                            Return CurrentCult.DateTimeFormat.AbbreviatedDayNames(6)
                        Case Else
                            Modules.modFunctions.LogMessageToFile("TranslateDay: Unknown day " & str & ". ")
                            Return str
                    End Select
                Catch ex As Exception
                    Return str
                End Try
            End Function

            ''' <summary>
            ''' Chooses the German or Dutch table by RunningLanguage and returns its entry for codes
            ''' 0 to 47 or 3200. Any other language, or any code outside those, falls through to the
            ''' original text.
            ''' </summary>
            Private Function TranslateConditionCode(str As String, code As Integer) As String
                Select Case RunningLanguage
                    Case "de"
                        Select Case code
                            Case 0
                                Return "Wirbelsturm"
                            Case 1
                                Return "Tropensturm"
                            Case 2
                                Return "Orkan"
                            Case 3
                                Return "schwere Gewitter"
                            Case 4
                                Return "Gewitter"
                            Case 5
                                Return "Regen und Schnee"
                            Case 6
                                Return "Regen und Graupelschauer"
                            Case 7
                                Return "Schnee und Graupelschauer"
                            Case 8
                                Return "Nieselregen gefrierend"
                            Case 9
                                Return "Nieselregen"
                            Case 10
                                Return "Eisregen"
                            Case 11
                                Return "Regenschauer"
                            Case 12
                                Return "Regen"
                            Case 13
                                Return "Schneegestöber"
                            Case 14
                                Return "leichte Schneeschauer"
                            Case 15
                                Return "Schneetreiben"
                            Case 16
                                Return "Schnee"
                            Case 17
                                Return "Hagel"
                            Case 18
                                Return "Schneeregen"
                            Case 19
                                Return "Staub"
                            Case 20
                                Return "neblig"
                            Case 21
                                Return "Dunst"
                            Case 22
                                Return "rauchig"
                            Case 23
                                Return "stürmisch"
                            Case 24
                                Return "windig"
                            Case 25
                                Return "kalt"
                            Case 26
                                Return "bewölkt"
                            Case 27
                                Return "Nachts überwiegend bewölkt"
                            Case 28
                                Return "Tags überwiegend bewölkt"
                            Case 29
                                Return "Nachts wechselnd bewölkt"
                            Case 30
                                Return "Tags wechselnd bewölkt"
                            Case 31
                                Return "Nachts klar"
                            Case 32
                                Return "sonnig"
                            Case 33
                                Return "Nachts schön"
                            Case 34
                                Return "Tags schön"
                            Case 35
                                Return "Regen und Hagel"
                            Case 36
                                Return "heiss"
                            Case 37
                                Return "vereinzelt Gewitter"
                            Case 38
                                Return "vereinzelte Gewitter"
                            Case 39
                                Return "vereinzelte Gewitter"
                            Case 40
                                Return "vereinzelte Schauer"
                            Case 41
                                Return "schwerer Schneefall"
                            Case 42
                                Return "vereinzelte Schneeschauer"
                            Case 43
                                Return "schwerer Schneefall"
                            Case 44
                                Return "wechselnd bewölkt"
                            Case 45
                                Return "Gewitterschauer"
                            Case 46
                                Return "Schneeschauer"
                            Case 47
                                Return "vereinzelt Gewitterschauer"
                            Case 3200
                                Return "nicht verfügbar"
                        End Select
                    Case "nl"
                        Select Case code
                            Case 0
                                Return "Windhoos"
                            Case 1
                                Return "Tropische storm"
                            Case 2
                                Return "Orkaan"
                            Case 3
                                Return "Zwaar onweer"
                            Case 4
                                Return "Onweer"
                            Case 5
                                Return "Natte sneeuw"
                            Case 6
                                Return "Regen en ijzel"
                            Case 7
                                Return "Sneeuw en ijzel"
                            Case 8
                                Return "Motijzel"
                            Case 9
                                Return "Motregen"
                            Case 10
                                Return "IJzel"
                            Case 11
                                Return "Buien"
                            Case 12
                                Return "Buien"
                            Case 13
                                Return "Windstoten met sneeuw"
                            Case 14
                                Return "Lichte sneeuwbuien"
                            Case 15
                                Return "Jachtsneeuw"
                            Case 16
                                Return "Sneeuw"
                            Case 17
                                Return "Hagel"
                            Case 18
                                Return "Ijzel"
                            Case 19
                                Return "Stof"
                            Case 20
                                Return "Mistig"
                            Case 21
                                Return "Wazig"
                            Case 22
                                Return "Rokerig"
                            Case 23
                                Return "Zware windstoten"
                            Case 24
                                Return "Winderig"
                            Case 25
                                Return "Koud"
                            Case 26
                                Return "Bewolkt"
                            Case 27
                                Return "Meestal bewolkt"
                            Case 28
                                Return "Meestal bewolkt"
                            Case 29
                                Return "Gedeeltelijk bewolkt"
                            Case 30
                                Return "Gedeeltelijk bewolkt"
                            Case 31
                                Return "Helder"
                            Case 32
                                Return "Zonnig"
                            Case 33
                                Return "Mooi weer"
                            Case 34
                                Return "Mooi weer"
                            Case 35
                                Return "Regen en hagel"
                            Case 36
                                Return "Heet"
                            Case 37
                                Return "Plaatselijk onweer"
                            Case 38
                                Return "Verspreid onweer"
                            Case 39
                                Return "Verspreid onweer"
                            Case 40
                                Return "Verspreide buien"
                            Case 41
                                Return "Zware sneeuw"
                            Case 42
                                Return "Verspreide sneeuwbuien"
                            Case 43
                                Return "Zware sneeuwval"
                            Case 44
                                Return "Gedeeltelijk bewolkt"
                            Case 45
                                Return "Onweersbuien"
                            Case 46
                                Return "Sneeuwbuien"
                            Case 47
                                Return "Plaatselijk onweersbuien"
                            Case 3200
                                Return "Niet beschikbaar"
                        End Select
                End Select
                Return str
            End Function


            ''' <summary>
            ''' Column positions are fixed: city, country and region are columns 0, 1 and 2 of the
            ''' first location row, so a reply with reordered columns would swap them.
            ''' </summary>
            Public ReadOnly Property LocationCity As String
                Get
                    If _dtLocation IsNot Nothing Then
                        LocationCity = CStr(_dtLocation.Rows(0).Item(0))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            Public ReadOnly Property LocationCountry As String
                Get
                    If _dtLocation IsNot Nothing Then
                        LocationCountry = CStr(_dtLocation.Rows(0).Item(1))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            Public ReadOnly Property LocationRegion As String
                Get
                    If _dtLocation IsNot Nothing Then
                        LocationRegion = CStr(_dtLocation.Rows(0).Item(2))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Units columns are read as distance, pressure, speed and temperature at positions 0
            ''' to 3.
            ''' </summary>
            Public ReadOnly Property UnitsDistance As String
                Get
                    If _dtUnits IsNot Nothing Then
                        UnitsDistance = CStr(_dtUnits.Rows(0).Item(0))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            Public ReadOnly Property UnitsPressure As String
                Get
                    If _dtUnits IsNot Nothing Then
                        UnitsPressure = CStr(_dtUnits.Rows(0).Item(1))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            Public ReadOnly Property UnitsSpeed As String
                Get
                    If _dtUnits IsNot Nothing Then
                        UnitsSpeed = CStr(_dtUnits.Rows(0).Item(2))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            Public ReadOnly Property UnitsTemperature As String
                Get
                    If _dtUnits IsNot Nothing Then
                        UnitsTemperature = CStr(_dtUnits.Rows(0).Item(3))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Numeric readings are parsed with the invariant culture, so a reply value such as
            ''' 1013.5 reads the same on any system; a missing wind table gives 0.
            ''' </summary>
            Public ReadOnly Property WindChill As Double
                Get
                    If _dtWind IsNot Nothing Then
                        WindChill = Double.Parse(CStr(_dtWind.Rows(0).Item(0)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property

            Public ReadOnly Property WindDirection As Double
                Get
                    If _dtWind IsNot Nothing Then
                        WindDirection = Double.Parse(CStr(_dtWind.Rows(0).Item(1)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property

            Public ReadOnly Property WindSpeed As Double
                Get
                    If _dtWind IsNot Nothing Then
                        WindSpeed = Double.Parse(CStr(_dtWind.Rows(0).Item(2)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Atmosphere columns are read as humidity, pressure, rising and visibility at
            ''' positions 0 to 3.
            ''' </summary>
            Public ReadOnly Property AtmosphereHumidty As Double
                Get
                    If _dtAtmosphere IsNot Nothing Then
                        AtmosphereHumidty = Double.Parse(CStr(_dtAtmosphere.Rows(0).Item(0)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property
            Public ReadOnly Property AtmospherePressure As Double
                Get
                    If _dtAtmosphere IsNot Nothing Then
                        AtmospherePressure = Double.Parse(CStr(_dtAtmosphere.Rows(0).Item(1)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property
            Public ReadOnly Property AtmosphereRising As Double
                Get
                    If _dtAtmosphere IsNot Nothing Then
                        AtmosphereRising = Double.Parse(CStr(_dtAtmosphere.Rows(0).Item(2)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property
            Public ReadOnly Property AtmosphereVisibility As Double
                Get
                    If _dtAtmosphere IsNot Nothing Then
                        AtmosphereVisibility = Double.Parse(CStr(_dtAtmosphere.Rows(0).Item(3)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property

            ''' <summary>
            ''' CType parses the text with the current culture, and seconds are dropped; without an
            ''' astronomy table the getter ends without a Return and yields TimeSpan.Zero.
            ''' </summary>
            Public ReadOnly Property AstronomySunrise As TimeSpan
                Get
                    If _dtAstronomy IsNot Nothing Then
                        Dim tmp As DateTime = CType(_dtAstronomy.Rows(0).Item(0), DateTime)
                        Return New TimeSpan(tmp.Hour, tmp.Minute, 0)
                    End If
                End Get
            End Property

            Public ReadOnly Property AstronomySunset As TimeSpan
                Get
                    If _dtAstronomy IsNot Nothing Then
                        Dim tmp As DateTime = CType(_dtAstronomy.Rows(0).Item(1), DateTime)
                        Return New TimeSpan(tmp.Hour, tmp.Minute, 0)
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Returning Nothing from an Integer property yields 0.
            ''' </summary>
            Public ReadOnly Property ConditionCode As Integer
                Get
                    If _dtCondition IsNot Nothing Then
                        ConditionCode = Integer.Parse(CStr(_dtCondition.Rows(0).Item(0)), CultureInfo.InvariantCulture)
                    Else
                        Return Nothing
                    End If
                End Get
            End Property
            ''' <summary>
            ''' Cuts the text at its last space before parsing with the h:mm tt pattern; the text
            ''' needs at least one space, since LastIndexOf returning -1 makes Substring throw.
            ''' </summary>
            Public ReadOnly Property ConditionDate As DateTime
                Get
                    If _dtCondition IsNot Nothing Then
                        Dim txt As String = CStr(_dtCondition.Rows(0).Item(1))

                        Dim format As String = "ddd, dd MMM yyyy h:mm tt"
                        Dim len As Integer = txt.LastIndexOf(" ")
                        Return System.DateTime.ParseExact(txt.Substring(0, len), format, System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        Return DateTime.MinValue
                    End If
                End Get
            End Property
            Public ReadOnly Property ConditionTemperature As Double
                Get
                    If _dtCondition IsNot Nothing Then
                        ConditionTemperature = Double.Parse(CStr(_dtCondition.Rows(0).Item(2)), CultureInfo.InvariantCulture)
                    Else
                        Return 0
                    End If
                End Get
            End Property

            Public ReadOnly Property ConditionText As String
                Get
                    If _dtCondition IsNot Nothing Then
                        ConditionText = CStr(_dtCondition.Rows(0).Item(3))
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Rows 0 to 4 supply today and the next four days in reply order; without a forecast
            ''' table these getters return Nothing.
            ''' </summary>
            Public ReadOnly Property ForecastToday As ForecastDay
                Get
                    If _dtForecast IsNot Nothing Then
                        Return New YahooWeatherInfo.ForecastDay(_dtForecast.Rows(0))
                    End If
                End Get
            End Property

            Public ReadOnly Property ForecastD1 As ForecastDay
                Get
                    If _dtForecast IsNot Nothing Then
                        Return New YahooWeatherInfo.ForecastDay(_dtForecast.Rows(1))
                    End If
                End Get
            End Property

            Public ReadOnly Property ForecastD2 As ForecastDay
                Get
                    If _dtForecast IsNot Nothing Then
                        Return New YahooWeatherInfo.ForecastDay(_dtForecast.Rows(2))
                    End If
                End Get
            End Property

            Public ReadOnly Property ForecastD3 As ForecastDay
                Get
                    If _dtForecast IsNot Nothing Then
                        Return New YahooWeatherInfo.ForecastDay(_dtForecast.Rows(3))
                    End If
                End Get
            End Property

            Public ReadOnly Property ForecastD4 As ForecastDay
                Get
                    If _dtForecast IsNot Nothing Then
                        Return New YahooWeatherInfo.ForecastDay(_dtForecast.Rows(4))
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Holds one forecast row, converted in the constructor with CInt, CDate and CDbl, so a
            ''' missing column or an unparsable value throws as soon as it is built.
            ''' </summary>
            Public Class ForecastDay
                Private _code As Integer
                Private _date As DateTime
                Private _day As String
                Private _high As Double
                Private _low As Double
                Private _text As String
                Public Sub New(ByVal dr As DataRow)
                    ' Columns are read by name here, unlike the positional reads in
                    ' YahooWeatherInfo.
                    _code = CInt(dr.Item("code"))
                    _date = CDate(dr.Item("date"))
                    _day = CStr(dr.Item("day"))
                    _high = CDbl(dr.Item("high"))
                    _low = CDbl(dr.Item("low"))
                    _text = CStr(dr.Item("text"))
                End Sub
                Public ReadOnly Property Code As Integer
                    Get
                        Return _code
                    End Get
                End Property
                Public ReadOnly Property [Date] As DateTime
                    Get
                        Return _date
                    End Get
                End Property

                ''' <summary>
                ''' Finds the stored day among the en-US abbreviations, ignoring case, and returns
                ''' the name at the same index from the stored culture. For example "Wed" is index 3
                ''' and yields that culture's Wednesday abbreviation. Text that matches none is
                ''' returned as stored.
                ''' </summary>
                Public ReadOnly Property Day As String
                    Get

                        Dim pos As Double = 0
                        For Each sday As String In System.Globalization.CultureInfo.GetCultureInfo("en-US").DateTimeFormat.AbbreviatedDayNames
                            If sday.ToLower = _day.ToLower Then
                                Dim thisDay As String = CurrentCult.DateTimeFormat.AbbreviatedDayNames(CInt(pos))
                                Return thisDay
                            Else
                                pos += 1
                            End If
                        Next

                        Return _day
                    End Get
                End Property

                Public ReadOnly Property High As Double
                    Get
                        Return _high
                    End Get
                End Property
                Public ReadOnly Property Low As Double
                    Get
                        Return _low
                    End Get
                End Property
                Public ReadOnly Property Text As String
                    Get
                        Return _text
                    End Get
                End Property
            End Class

        End Class


    End Class
End Namespace
