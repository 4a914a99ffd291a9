' Wraps one weather data query attached to a PowerPoint presentation. It holds the query settings,
' lists the tables found in a downloaded XML feed, and supplies the resulting DataTable on demand.
' Settings arrive either one at a time through properties or all at once through TagString, which
' packs them into a single line-feed-separated string. Nearly every setter marks _NeedsRefresh so
' that the next GetData reloads. GetData tries the cache first when caching and continuous refresh
' are both on, and otherwise loads through OpenData, which Columns also calls when nothing is
' loaded yet. Refresh decides whether a reload is due, by force or by elapsed time, and then calls
' GetData.
Imports System.Net
Imports System.IO

Namespace DataProvider

    Partial Public Class DataPointWeather

        ''' <summary>
        ''' Filled only from the first line-feed field in the TagString setter. It is one of the
        ''' keys GetData passes to the cache reader, so a query built with an empty tag reads the
        ''' cache with Nothing here.
        ''' </summary>
        Private _QueryID As String

        Public Event LogEvent As LogEventEventHandler
        Public Event LogDebug As LogDebugEventHandler
        Public Event NewData As NewDataEventHandler

        '==========================================================================
        'Privates
        '==========================================================================
        Private Const ccRetries As Integer = 3
        ''' <summary>
        ''' Set by almost every property setter and by Refresh, and read by GetData, which reloads
        ''' through OpenData while it is True. A cache hit in GetData resets it to False.
        ''' </summary>
        Private _NeedsRefresh As Boolean = False
        ''' <summary>
        ''' Compared with UTC time in Refresh. Its initial value lies far in the past, so the first
        ''' unforced check with continuous refresh on always flags a reload.
        ''' </summary>
        Private _LastRefresh As Date = #1/1/2000#
        Private _NewData As Boolean = False
        Private _ID As Double
        Private _Name As String
        Private _Level As enumConnectionLevel
        Private _Type As enumConnectionTypes
        Private _PresentationFilename As String = ""
        Private _ContinuousRefresh As Boolean = True
        Private _AutoRefresh As Boolean = False
        ''' <summary>
        ''' The loaded table, shared by Columns and GetData. Nothing means nothing has been loaded
        ''' or read from cache yet, and both methods treat that as a reason to load.
        ''' </summary>
        Private _Data As DataTable
        Private _QueryName As String = ""
        Private _Provider As Integer = 1
        Private _WeatherLocation As String = ""
        Private _CorF As String = ""
        Private _IorM As String = ""
        Private _Language As String = ""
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
        ''' The default is 30, and the QueryTimeOut getter also maps a stored 0 back to 30, which
        ''' covers a tag that carried 0.
        ''' </summary>
        Private _QueryTimeout As Integer = 30
        Private _UseDataCaching As Boolean
        Private _Variables As Specialized.NameValueCollection
        Private WeatherAPI As String = "https://api.worldweatheronline.com/premium/v1/weather.ashx?key=YOUR_API_KEY"
        ''' <summary>
        ''' Recreated each time AutoRefresh is switched on, with its interval derived from
        ''' RefreshRate.
        ''' </summary>
        Private WithEvents _tmrRefresh As Timers.Timer

        ''' <summary>
        ''' Stores the presentation's full path and the caching switch. Only a non-empty tag is
        ''' unpacked through TagString, so with an empty tag the field defaults above stay in place.
        ''' </summary>
        Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, UseDataCaching As Boolean, PresentationProperties As Specialized.NameValueCollection, Tag As String)
            Me._PresentationFilename = Presentation.FullName
            Me._UseDataCaching = UseDataCaching
            Me._Variables = PresentationProperties
            If Tag <> "" Then Me.TagString = Tag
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
        ''' Serialises and restores all settings as one line-feed-separated string, so the field
        ''' order is the contract between the getter, the setter and any stored string that is read
        ''' back.
        ''' </summary>
        Public Property TagString As String
            Get
                Dim strReturnValue As String
                ' Most Booleans are written through CType to Integer, which in Visual Basic gives
                ' -1 for True and 0 for False; for example, continuous refresh on becomes -1.
                ' _UseProxy is written directly, as the text True or False. The filter goes
                ' through EncodeSQLOneLine so that its own line breaks cannot split the record.
                strReturnValue = CType(_ContinuousRefresh, Integer) & vbLf & _QueryName & vbLf & _Provider & vbLf & _WeatherLocation & vbLf & _CorF & vbLf & _IorM & vbLf & _Language &
                    vbLf & _IconSet & vbLf & _DataTable & vbLf & CType(_AddRowNumbers, Integer) & vbLf & CType(_DoNotRefreshBetween, Integer) & vbLf &
                    _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CType(_RemoveHTML, Integer) & vbLf & _UseProxy & vbLf & _ProxyServer &
                    vbLf & _ProxyPort & vbLf & _ProxyUsername & vbLf & EncryptString(_ProxyPassword) & vbLf & CType(_SortData, Integer) & vbLf & _SortColumn1 & vbLf & _SortColumn2 &
                    vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CType(_SpecialRowSelection, Integer) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf &
                    CType(_RemoveLineFeeds, Integer) & vbLf & CType(_FilterData, Integer) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & Me.GUID & vbLf & CType(_SpecialColumnSelection, Integer) & vbLf &
                    _ColumnSelection & vbLf & CType(_ColumnsRightToLeft, Integer)
                Return strReturnValue
            End Get
            Set(value As String)
                Dim Temp() As String
                Dim intPosition As Integer

                ' Split keeps empty entries, so an empty setting still occupies its slot and later
                ' fields keep their positions.
                Temp = Split(value, vbLf)
                ' Slot 0 is taken as the query ID and slots 1 to 4 are skipped: intPosition starts
                ' at 4 and is incremented before the first read, so continuous refresh comes from
                ' slot 5.
                Me._QueryID = Temp(0)

                intPosition = 4
                intPosition = intPosition + 1
                ' Each read is guarded by the upper bound, so a shorter string stops assigning at
                ' its last slot and leaves the remaining fields at their current values. CType
                ' turns -1 or 0, and also True or False text, into a Boolean. Non-numeric text in
                ' a Boolean or numeric slot throws InvalidCastException and aborts the rest of the
                ' parse.
                If Temp.GetUpperBound(0) >= intPosition Then _ContinuousRefresh = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _QueryName = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _Provider = CType(Temp(intPosition), Integer)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _WeatherLocation = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _CorF = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _IorM = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _Language = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _IconSet = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _DataTable = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _AddRowNumbers = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _DoNotRefreshBetween = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _DoNotRefreshBetweenBegin = CType(Temp(intPosition), Double)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _DoNotRefreshBetweenEnd = CType(Temp(intPosition), Double)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _RemoveHTML = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _UseProxy = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ProxyServer = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ProxyPort = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ProxyUsername = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ProxyPassword = EncryptString(Temp(intPosition))
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortData = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortColumn1 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortColumn2 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortColumn3 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortAD1 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortAD2 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SortAD3 = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SpecialRowSelection = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _RowSelectionStartPosition = CType(Temp(intPosition), Double)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _RowSelectionNumberOfRows = CType(Temp(intPosition), Double)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _RemoveLineFeeds = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _FilterData = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                ' Applies DecodeSQLOneLine, the counterpart of the EncodeSQLOneLine call in the
                ' getter, to the filter slot.
                If Temp.GetUpperBound(0) >= intPosition Then _FilterString = DecodeSQLOneLine(Temp(intPosition))
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _QueryTimeout = CType(Temp(intPosition), Integer)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ServerSideFirstRows = CType(Temp(intPosition), Double)
                intPosition = intPosition + 1
                ' Writes the backing field directly, so a restored identifier replaces any
                ' generated one and the GUID getter will not create a new one.
                If Temp.GetUpperBound(0) >= intPosition Then Me._GUID = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _SpecialColumnSelection = CType(Temp(intPosition), Boolean)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ColumnSelection = Temp(intPosition)
                intPosition = intPosition + 1
                If Temp.GetUpperBound(0) >= intPosition Then _ColumnsRightToLeft = CType(Temp(intPosition), Boolean)

            End Set
        End Property

        Private _GUID As String

        ''' <summary>
        ''' Created lazily on first read, so a query whose tag carried no identifier gets a new
        ''' random one once and keeps it afterwards. It is written into TagString and used as a
        ''' cache key.
        ''' </summary>
        Public Property GUID As String
            Get
                If Me._GUID Is Nothing Then
                    Me._GUID = System.Guid.NewGuid.ToString
                End If
                Return _GUID
            End Get
            Set(ByVal value As String)
                Me._GUID = value
            End Set
        End Property


        Public Property QueryName As String
            Get

                Return _QueryName
            End Get
            Set(ByVal value As String)
                _QueryName = value
            End Set
        End Property

        Public Property PresentationFilename As String
            Get
                Return _PresentationFilename
            End Get
            Set(value As String)
                _PresentationFilename = value
            End Set
        End Property

        ''' <summary>
        ''' Besides flagging a reload, this switch gates both cache reads in GetData and time-based
        ''' reloads in Refresh.
        ''' </summary>
        Public Property RefreshContinuously As Boolean
            Get
                Return _ContinuousRefresh
            End Get
            Set(value As Boolean)
                _ContinuousRefresh = value
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' Always reports 10 seconds and discards assigned values. Refresh, the cache read in
        ''' GetData and the AutoRefresh timer all use this figure.
        ''' </summary>
        Public Property RefreshRate As Double
            Get
                Return 10
            End Get
            Set(value As Double)

            End Set
        End Property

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
        ''' The getter writes 30 back into the field when it finds 0, so reading it can change the
        ''' value that TagString later emits.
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


        Public Property UseProxy As Boolean
            Get
                Return _UseProxy
            End Get
            Set(ByVal value As Boolean)
                _UseProxy = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ProxyServer As String
            Get
                Return _ProxyServer
            End Get
            Set(ByVal value As String)
                _ProxyServer = value
                _NeedsRefresh = True
            End Set
        End Property
        Public Property ProxyPort As String
            Get
                Return _ProxyPort
            End Get
            Set(ByVal value As String)
                _ProxyPort = value
                _NeedsRefresh = True
            End Set
        End Property
        Public Property ProxyUsername As String
            Get
                Return _ProxyUsername
            End Get
            Set(ByVal value As String)
                _ProxyUsername = value
                _NeedsRefresh = True
            End Set
        End Property
        Public Property ProxyPassword As String
            Get
                Return _ProxyPassword
            End Get
            Set(ByVal value As String)
                _ProxyPassword = value
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' Switching on disposes any existing timer and starts a fresh one; with RefreshRate at 10,
        ''' the interval is 10 x 1000 = 10000 milliseconds. Switching off only stops the timer and
        ''' keeps it for the next switch-on to dispose.
        ''' </summary>
        Public Property AutoRefresh As Boolean
            Get
                Return _AutoRefresh
            End Get
            Set(ByVal value As Boolean)
                _AutoRefresh = value
                If _AutoRefresh Then
                    If Not _tmrRefresh Is Nothing Then _tmrRefresh.Dispose()
                    _tmrRefresh = New Timers.Timer
                    _tmrRefresh.Interval = Me.RefreshRate * 1000
                    _tmrRefresh.Start()
                Else
                    If Not _tmrRefresh Is Nothing Then _tmrRefresh.Stop()
                End If
            End Set
        End Property

        Public Property Provider As Integer
            Get
                Return _Provider
            End Get
            Set(ByVal value As Integer)
                _Provider = value
                _NeedsRefresh = True
            End Set

        End Property

        Public Property WeatherLocation As String
            Get
                Return _WeatherLocation
            End Get
            Set(ByVal value As String)
                _WeatherLocation = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property CelciusOrFahrenheit As String
            Get
                Return _CorF
            End Get
            Set(ByVal value As String)
                _CorF = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property ImperialOrMetric As String
            Get
                Return _IorM
            End Get
            Set(ByVal value As String)
                _IorM = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property Language As String
            Get
                Return _Language
            End Get
            Set(ByVal value As String)
                _Language = value
                _NeedsRefresh = True
            End Set
        End Property

        Public Property IconSet As String
            Get
                Return _IconSet
            End Get
            Set(ByVal value As String)
                _IconSet = value
                _NeedsRefresh = True
            End Set
        End Property

        ''' <summary>
        ''' True only when a location is set, so Nothing and an empty string both count as
        ''' incomplete, while whitespace-only text counts as complete.
        ''' </summary>
        Public Function Level1Completed() As Boolean
            Return _WeatherLocation IsNot Nothing AndAlso _WeatherLocation.Length > 0
        End Function

        ''' <summary>
        ''' Downloads from the address held in WeatherLocation, reads the XML into a DataSet and
        ''' returns its table names in DataSet order, each name once. It does not touch _Data, so it
        ''' neither uses nor fills the loaded table.
        ''' </summary>
        Public Function DataObjects() As List(Of String)
            Try
                Dim al As New List(Of String)
                Dim ds As New DataSet
                Dim wc As New WebClient

                ' ServicePointManager settings are process-wide, so every later request in the
                ' process also gets TLS 1.2 only and the 100-continue behaviour.
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Try
                    ' Without a specific proxy, the system default proxy is used with the current
                    ' user's default credentials.
                    If Me.UseProxy = False Then
                        LogMessageToFile("Using default proxy settings ")
                        wc.Proxy = WebProxy.GetDefaultProxy()
                        wc.Credentials = WebProxy.GetDefaultProxy.Credentials
                        wc.Proxy.Credentials = CredentialCache.DefaultCredentials
                    Else
                        LogMessageToFile("Using specific proxy settings ")
                        ' CInt runs before wc.Proxy is assigned, so a non-numeric or empty port
                        ' throws. The Catch below passes that error on, so the download does not
                        ' go ahead without the configured proxy.
                        wc.Proxy = New WebProxy(Me.ProxyServer, CInt(Me.ProxyPort))
                        wc.Proxy.Credentials = New NetworkCredential(Me.ProxyUsername, Me.ProxyPassword)
                        Dim wpnlc As New NetworkCredential(Me.ProxyUsername, Me.ProxyPassword)
                        wc.Proxy.Credentials = wpnlc

                    End If
                Catch
                    ' Only the specific-proxy branch rethrows. An error while setting up the
                    ' default proxy is swallowed, and the download still runs with whatever proxy
                    ' wc has by then.
                    If Me.UseProxy Then Throw
                End Try

                ' DownloadData returns the whole response in memory, and wrapping it in a
                ' MemoryStream lets ReadXml parse it. A failed download or malformed XML throws
                ' and ends up in the outer Catch.
                Dim stream As New MemoryStream((wc.DownloadData(_WeatherLocation)))

                ' ReadXml infers the schema and creates one table per repeated element, and these
                ' tables supply the names collected below.
                ds.ReadXml(stream)

                For Each dt As DataTable In ds.Tables
                    ' A DataSet can hold two tables with the same name in different namespaces,
                    ' and the Contains check keeps such a name from appearing twice in the list.
                    If al.Contains(dt.TableName) = False Then
                        al.Add(dt.TableName)
                    End If
                Next

                ' Disposal errors are ignored so that a result already built is still returned.
                Try
                    stream.Dispose()
                    wc.Dispose()
                Catch
                End Try

                Return al
            Catch ex As Exception
                ' Any failure is rethrown as a plain System.Exception that carries only the
                ' message, so callers see neither the original exception type nor an inner
                ' exception.
                Throw New System.Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Loads data through OpenData if nothing is loaded yet, bypassing the cache check in
        ''' GetData, and then returns the column names sorted with the default string comparer.
        ''' </summary>
        Public Function Columns() As List(Of String)
            Try
                Dim al As New List(Of String)

                If _Data Is Nothing Then OpenData()

                For Each dc As DataColumn In _Data.Columns
                    al.Add(dc.ColumnName)
                Next
                al.Sort()
                Return al

            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Takes one of two paths. It tries a cache read only when no table is held, caching is
        ''' enabled and continuous refresh is on. It then calls OpenData when there is still no
        ''' table or a reload has been flagged. Apart from a cache hit, this method does not clear
        ''' _NeedsRefresh itself.
        ''' </summary>
        Public Function GetData() As DataTable

            '#Have a Data Table to write to
            If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh = True Then 'Only cache if it's continuously refreshed
                Dim myCache As New Cache()
                ' The cache is keyed by the GUID, the presentation path, the query ID, the
                ' continuous flag and the ten-second rate. A Nothing result means no usable entry,
                ' and the code falls through to OpenData.
                Dim objData As DataTable = myCache.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, RefreshRate)
                If objData IsNot Nothing Then
                    _Data = objData
                    ' Clearing the flag keeps a cache hit from being reloaded straight away by the
                    ' check below, even if a setter flagged a change earlier.
                    _NeedsRefresh = False
                End If
            End If
            ' Or evaluates both sides, and either condition alone triggers the load.
            If _Data Is Nothing Or _NeedsRefresh Then
                OpenData()
            End If

            Return _Data
        End Function
        ''' <summary>
        ''' With continuous refresh on, a last refresh at 12:00:00 UTC and a current time of
        ''' 12:00:11 UTC give 12:00:10 &lt; 12:00:11, so a reload is flagged. At 12:00:05 no reload
        ''' is flagged. With continuous refresh off, only a forced call sets the flag here.
        ''' </summary>
        Public Sub Refresh(Forced As Boolean)
            ' The flag is not cleared here, so a change flagged earlier by a property setter still
            ' causes a reload even when the call is not forced and the interval has not passed.
            If Forced Then
                _NeedsRefresh = True
            ElseIf _ContinuousRefresh Then
                ' _LastRefresh is compared with UTC, so it has to be stored in UTC for the
                ' ten-second interval to hold.
                If _LastRefresh.AddSeconds(RefreshRate) < Now.ToUniversalTime Then _NeedsRefresh = True
            End If
            ' GetData runs on every call. With caching and continuous refresh on and no table
            ' held, even a forced refresh first tries the cache, and a hit clears the flag set
            ' above.
            GetData()
        End Sub

    End Class


End Namespace
