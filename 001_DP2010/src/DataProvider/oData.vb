' Loads one table from an OData service through the IPWorks Odatas component and reshapes it with
' optional filtering, sorting, row and column selection and text clean-up. The result is kept in
' _Data for callers of GetData. Settings arrive as a line-feed separated tag string and through
' properties whose setters mostly raise a refresh flag. GetData, Refresh and the timer handler
' then call OpenData, which fetches through OpenDataWork and ConvertToDataTable and replaces _Data
' only when the new table differs. Those three entry points share one lock object, and a changed
' table may also be written to, and later read back from, a Cache keyed by GUID, presentation file
' and query identifier. DataObjects separately downloads the service URI as XML to list the table
' names it contains.
Imports System.Collections.Specialized
Imports System.Net
Imports System.IO
Imports nsoftware

Namespace DataProvider
''' <summary>
''' Each instance keeps one query's settings and its last loaded table between refreshes, so reads
''' after the first return the held table until something marks it stale.
''' </summary>
Public Class oData

    ''' <summary>
    ''' Taken from the first tag field and passed, with GUID and the presentation file, to every
    ''' Cache read and write.
    ''' </summary>
    Private _QueryID As String
    ''' <summary>
    ''' Created on the first read of the GUID property while still Nothing, then kept, so the cache
    ''' key and the serialized tag carry the same identifier.
    ''' </summary>
    Private _GUID As String

    Public Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of each OpenData call with the URI.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised with _Data after OpenData stores a changed table, or after RandomizeRows reorders
    ''' rows; with Randomize on, only RandomizeRows raises it.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

    ''' <summary>
    ''' Attempt count for OpenData's loop; at 1 a failure is rethrown on the first pass and the 25
    ''' ms pause is never reached.
    ''' </summary>
    Const ccRetries = 1

    ''' <summary>
    ''' Set by most settings setters and by Refresh, and cleared after a completed OpenData pass or
    ''' a cache hit in GetData; GetData reloads while it is True.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Stored in UTC by OpenData; the old starting value makes the first interval check in Refresh
    ''' find the data overdue.
    ''' </summary>
    Private _LastRefresh As System.DateTime = #1/1/2000#

    ''' <summary>
    ''' Set when OpenData stores a changed table and cleared only by ResetNewData, so it reports any
    ''' change since the caller last reset it.
    ''' </summary>
    Private _NewData As Boolean = False

    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String = ""

    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds: Refresh adds it with AddSeconds, and the timer interval is this value times 1000,
    ''' so the default 60 gives a 60000 ms timer.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    ''' <summary>
    ''' Replaced only by OpenData when the fetched table differs, by a cache hit in GetData, or by
    ''' RandomizeRows.
    ''' </summary>
    Private _Data As DataTable  'cached data returned by this data source

    Private _QueryName As String = ""


    Private _URI As String = ""
    Private _DataTable As String = ""

    Private _LogOn As Boolean = False
    Private _Username As String = ""
    Private _Password As String = ""
    Private _AuthenticationScheme As String = ""

    Private _UseProxy As Boolean = False
    Private _ProxyServer As String = ""
    Private _ProxyPort As String = ""
    Private _ProxyUsername As String = ""
    Private _ProxyPassword As String = ""

    Private _ServerSideFirstRows As Double

    Private _AddRowNumbers As Boolean = False

    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes after midnight, compared in OpenData with Now.Hour * 60 + Now.Minute; 22:30 is 1350.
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
    ''' Handed to the component's Timeout; the QueryTimeOut getter turns a 0 back into 30.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean
    ''' <summary>
    ''' Holds the same collection object the constructor received, not a copy, and is passed to
    ''' FilterDataTable.
    ''' </summary>
    Private _Variables As NameValueCollection

    ''' <summary>
    ''' The presentation supplies only its full path, which is used for folder replacement,
    ''' filtering and the cache key. A non-empty Tag is applied last, so its fields override the
    ''' field defaults above; an empty Tag leaves every default in place.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As NameValueCollection, ByVal Tag As String)

        MyBase.New()

        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching

        _Variables = PresentationProperties

        If Tag <> "" Then
            Me.TagString = Tag
        End If
    End Sub

    Public Property Variables() As NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As NameValueCollection)
            _Variables = value
        End Set
    End Property

    ''' <summary>
    ''' The getter joins the settings with line feeds. Booleans passed through CInt become -1 or 0,
    ''' while _LogOn and _UseProxy are written as True or False text; both forms convert back to
    ''' Boolean on assignment. Reading GUID here creates an identifier if none exists yet.
    ''' </summary>
    Public Property TagString() As String
        Get
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _URI & vbLf & _DataTable & vbLf & _LogOn & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & _UseProxy & vbLf & _ProxyServer & vbLf & _ProxyPort & vbLf & _ProxyUsername & vbLf & EncryptString(_ProxyPassword) & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CInt(_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize) & vbLf & _AuthenticationScheme
        End Get
        Set(ByVal value As String)
            ' Field 0 becomes the query identifier, and the settings are read from fixed
            ' positions. Each read is guarded by the upper bound, so a shorter tag leaves the
            ' remaining settings at their current values; with seven fields, only
            ' _ContinuousRefresh and _RefreshRate are set.
            Dim TagStringPartArray() As String
            TagStringPartArray = Split(value, vbLf)

            Me._QueryID = TagStringPartArray(0)

            ' Starting at 4 and incrementing before each read puts the first setting at field 5;
            ' fields 1 to 4 are not read.
            Dim NextProperty As Integer = 4

            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                ' The conversion from text to Boolean relies on Visual Basic's implicit
                ' conversion. -1, 0, True and False all work, and any other text throws
                ' InvalidCastException, which ends the whole assignment with the later fields
                ' unset.
                Me._ContinuousRefresh = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                ' Numeric fields convert the same way; empty text here throws instead of keeping
                ' the default.
                Me._RefreshRate = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._QueryName = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._URI = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._DataTable = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._LogOn = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._Username = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                ' Both password fields pass through EncryptString on the way in as well as on the
                ' way out.
                Me._Password = EncryptString(TagStringPartArray(NextProperty))
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._AddRowNumbers = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._DoNotRefreshBetween = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._DoNotRefreshBetweenBegin = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._DoNotRefreshBetweenEnd = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._RemoveHTML = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortData = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortColumn1 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortColumn2 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortColumn3 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortAD1 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortAD2 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SortAD3 = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._UseProxy = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ProxyServer = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ProxyPort = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ProxyUsername = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ProxyPassword = EncryptString(TagStringPartArray(NextProperty))
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SpecialRowSelection = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._RowSelectionStartPosition = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._RowSelectionNumberOfRows = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._RemoveLineFeeds = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._FilterData = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._FilterString = DecodeSQLOneLine(TagStringPartArray(NextProperty))
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._QueryTimeout = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ServerSideFirstRows = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                ' A stored identifier replaces the lazily created one, which keeps the cache key
                ' the same each time the same tag is loaded.
                Me._GUID = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._SpecialColumnSelection = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ColumnSelection = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._ColumnsRightToLeft = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._Randomize = TagStringPartArray(NextProperty)
            End If
            NextProperty = NextProperty + 1
            If TagStringPartArray.GetUpperBound(0) >= NextProperty Then
                Me._AuthenticationScheme = TagStringPartArray(NextProperty)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Setting Nothing makes the next read generate a fresh identifier, which sends later cache
    ''' reads and writes to a different entry.
    ''' </summary>
    Public Property GUID As String
        Get
            If Me._GUID Is Nothing Then Me._GUID = System.Guid.NewGuid.ToString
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
        Set(ByVal Value As String)
            _QueryName = Value
        End Set
    End Property

    Public Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property

    ''' <summary>
    ''' This setter and the ones below mark the data stale, so the next GetData reloads. Writing the
    ''' value already held still forces that reload.
    ''' </summary>
    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal Value As Double)
            _RefreshRate = Value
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
        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal Value As Boolean)
            _DoNotRefreshBetween = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(ByVal Value As Boolean)
            _RemoveHTML = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' Zero is taken as unset: it is replaced by 30 and stored, so a tag carrying 0 still
            ' gives the component a timeout of 30.
            If _QueryTimeout = 0 Then
                _QueryTimeout = 30
            End If
            Return _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal Value As Boolean)
            _Randomize = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property LogOn() As Boolean
        Get
            Return _LogOn
        End Get
        Set(ByVal Value As Boolean)
            _LogOn = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AuthenticationScheme() As String
        Get
            Return _AuthenticationScheme
        End Get
        Set(ByVal Value As String)
            _AuthenticationScheme = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property UseProxy() As Boolean
        Get
            Return _UseProxy
        End Get
        Set(ByVal Value As Boolean)
            _UseProxy = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyServer() As String
        Get
            Return _ProxyServer
        End Get
        Set(ByVal Value As String)
            _ProxyServer = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            Return _ProxyPort
        End Get
        Set(ByVal Value As String)
            _ProxyPort = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return _ProxyUsername
        End Get
        Set(ByVal Value As String)
            _ProxyUsername = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return _ProxyPassword
        End Get
        Set(ByVal Value As String)
            _ProxyPassword = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value
            If _AutoRefresh Then
                ' Each enable disposes the old timer and creates a new one, and WithEvents moves
                ' the Elapsed handler to it. Disabling stops the timer but keeps the object.
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New Timers.Timer
                ' Interval is in milliseconds. A RefreshRate of 0 or less makes this assignment
                ' throw ArgumentException after _AutoRefresh has already been set True.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property URI() As String
        Get
            Return _URI
        End Get
        Set(ByVal Value As String)
            _URI = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Function Level1Completed() As Boolean
        ' True exactly when a non-empty URI is set; no other setting is checked.
        If _URI IsNot Nothing AndAlso _URI.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Unlike most settings, changing the entity name does not mark the data stale. The held table
    ''' stays until another setting changes, a Refresh interval passes or a refresh is forced.
    ''' </summary>
    Public Property DataTable() As String
        Get
            Return _DataTable
        End Get
        Set(ByVal Value As String)
            _DataTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Lists the distinct table names found when the URI's response is read as XML into a DataSet.
    ''' It runs outside the shared lock and does not touch _Data. Any failure reaches the caller as
    ''' a plain Exception carrying only the original message.
    ''' </summary>
    Public Function DataObjects() As List(Of String)

        Try
            Dim ObjectList As New List(Of String)
            Dim Ds As New DataSet
            Dim TempF As MemoryStream
            Dim Wc As New WebClient

            ' These ServicePointManager settings are process-wide, so they also apply to every
            ' later WebClient request in the process.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Try
                If UseProxy = False Then
                    LogMessageToFile("Using default proxy settings ")
                    ' The filter on the Catch below swallows default-proxy setup errors, and the
                    ' download then runs with whatever proxy state had been reached.
                    Wc.Proxy = System.Net.WebProxy.GetDefaultProxy()
                    Wc.Credentials = System.Net.WebProxy.GetDefaultProxy.Credentials
                    Wc.Proxy.Credentials = CredentialCache.DefaultCredentials
                Else
                    LogMessageToFile("Using specific proxy settings ")
                    ' CInt throws on an empty or non-numeric port before Proxy is assigned. The
                    ' Catch below passes that on, so the download does not run without the proxy.
                    Wc.Proxy = New WebProxy(ProxyServer, CInt(ProxyPort))
                    Wc.Proxy.Credentials = New NetworkCredential(ProxyUsername, ProxyPassword)
                    Dim credential As NetworkCredential
                    credential = New NetworkCredential(ProxyUsername, ProxyPassword)
                    Wc.Proxy.Credentials = credential
                End If

            Catch When Not UseProxy : End Try
            ' The whole response is held in memory before ReadXml parses it; a response that is
            ' not XML throws and ends the call.
            TempF = New MemoryStream(Wc.DownloadData(_URI))
            Ds.ReadXml(TempF)

            For Each Dt As DataTable In Ds.Tables
                ' A DataSet can hold several tables, and the Contains check keeps each name once
                ' even if tables share a name.
                If ObjectList.Contains(Dt.TableName) = False Then
                    ObjectList.Add(Dt.TableName)
                End If
            Next
            Try
                TempF.Dispose()
                Wc.Dispose()
            Catch
            End Try

            Return ObjectList
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the data first when none is held, then returns the column names sorted with the
    ''' default string comparison rather than in table order. OpenData is called here without taking
    ''' the shared lock.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim ColumnList As New List(Of String)

            If _Data Is Nothing Then

                OpenData()
            End If

            For Each DC As DataColumn In _Data.Columns

                ColumnList.Add(DC.ColumnName)

            Next


            ColumnList.Sort()

            Return ColumnList
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the held table, filling or reloading it first when needed. The cache is consulted
    ''' only when nothing is loaded yet, caching is on and continuous refresh is on. A cache hit
    ''' clears the stale flag, so that call returns the cached table without contacting the service,
    ''' even if a setter had asked for a reload.
    ''' </summary>
    Public Function GetData() As DataTable
        SyncLock _SyncRoot


        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim DataCache As New Cache
            Dim Dt As DataTable = DataCache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)

            ' A Nothing result falls through to the live load below.
            If Not Dt Is Nothing Then
                _Data = Dt
                _NeedsRefresh = False
            End If

        End If


        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()

            ' With Randomize on, rows are reordered after every reload attempt, even when OpenData
            ' kept the old table or skipped the fetch, and RandomizeRows raises NewData each time.
            If _Randomize Then
                RandomizeRows()
            End If
        End If

        Return _Data

        End SyncLock
    End Function

    ''' <summary>
    ''' Decides whether a reload is due, then lets GetData perform it under the same lock. A thread
    ''' may re-enter a SyncLock it already holds, so GetData's own lock does not block here. For
    ''' example, with RefreshRate 60 and a last load at 10:00:00 UTC, a call at 10:00:30 leaves the
    ''' flag alone and a call at 10:01:01 sets it.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot

        ' The flag is not cleared, so a pending reload requested by a property setter is kept;
        ' Forced and an elapsed refresh interval also set it.

        If Forced Then
            _NeedsRefresh = True
        ElseIf _ContinuousRefresh Then
            ' Both sides are in UTC, matching how OpenData stores _LastRefresh. With continuous
            ' refresh off and Forced False, only a flag already set by a setter causes a reload.
            If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                _NeedsRefresh = True
            End If
        End If

        GetData()

        End SyncLock
    End Sub

    ''' <summary>
    ''' It does nothing unless Randomize is on and data is held. RandomizeDataTable's result
    ''' replaces _Data; a failure inside RandomizeDataTable is only logged and leaves the previous
    ''' table in place.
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
    ''' Fetches once per loop pass and stores the result only if DataTableModified reports a
    ''' difference from the held table. It takes no lock itself: GetData, Refresh and the timer
    ''' handler call it inside the shared lock, while Columns calls it outside.
    ''' </summary>
    Public Sub OpenData()

        RaiseEvent LogDebug("OpenData " & _URI)
        ' The folder-substituted path is only written to the log; the fetch below uses _URI
        ' unchanged.
        Dim File As String = ReplaceSystemFolders(_URI, _PresentationFilename)
        Dim i As Integer
        For i = 1 To ccRetries
            Try
                Dim NewTable As DataTable

                ' The quiet window applies only once data is held, so a first load always runs. It
                ' uses local clock time, while the interval check in Refresh uses UTC.
                If _DoNotRefreshBetween And Not _Data Is Nothing Then
                    Dim NowMinutes As Double = Now.Hour * 60 + Now.Minute
                    Dim Begin As Double = DoNotRefreshBetweenBegin
                    Dim Stop_Renamed As Double = DoNotRefreshBetweenEnd
                    ' An end before the begin is moved into the next day. For example, 22:00 to
                    ' 06:00 becomes 1320 to 1800, and 02:00 then counts as 1560. Both ends of the
                    ' window are inclusive.
                    If Stop_Renamed < Begin Then
                        Stop_Renamed = Stop_Renamed + 24 * 60
                        If NowMinutes < Begin Then NowMinutes = NowMinutes + 24 * 60
                    End If
                    If Begin <= NowMinutes And NowMinutes <= Stop_Renamed Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here skips the flag reset and the timestamp update, so a pending
                        ' reload stays pending and GetData tries again on its next call.
                        Exit For
                    End If
                End If

                LogMessageToFile("OpenData " & File & " " & _DataTable)

                ' Keeps a reference to the current table for the comparison, since _Data may be
                ' replaced below.
                Dim OriData As DataTable = _Data

                NewTable = OpenDataWork(_URI, _DataTable)

                If DataTableModified(OriData, NewTable) Then
                    ' New data detected
                    LogMessageToFile("OpenData " & _URI & " new data detected.")
                    _NewData = True
                    _Data = NewTable

                    ' Only changed tables are written to the cache, so the cache holds the last
                    ' table that differed.
                    If _UseDataCaching Then
                        Dim DataCache As New Cache()
                        DataCache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, NewData is left to RandomizeRows, which GetData and the
                    ' timer handler call after this returns, so listeners receive the reordered
                    ' table.
                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & _URI & " no updates found.")
                End If

                ' Reached on both the changed and the unchanged path, so an identical result still
                ' resets the interval clock.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime

            Catch exc As Threading.ThreadAbortException
            Catch ex As Exception
                ' On the last pass the exception is rethrown to the caller, leaving _NeedsRefresh
                ' and _LastRefresh as they were.
                If i = ccRetries Then
                    Throw ex
                Else
                    ' we're going to retry in a moment.
                    Threading.Thread.Sleep(25)
                    Continue For
                End If
            End Try
            Exit For
        Next i
    End Sub

    ''' <summary>
    ''' Both arguments must be non-empty, or the function returns Nothing without contacting the
    ''' service. The component's root is set from _URI and the entity search matches _DataTable, so
    ''' the parameters only gate the call.
    ''' </summary>
    Private Function OpenDataWork(ByVal file As String, ByVal Datatable As String) As DataTable
        Try
            Dim returnTable As New DataTable

            If Not file = "" Then
                If Not Datatable = "" Then
                    Dim xPort As New nsoftware.IPWorksSSL.Odatas
                    xPort.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
                    xPort.ServiceRootURI = _URI
                    xPort.Config("Encoding=UTF-8")
                    xPort.Timeout = QueryTimeOut

                    ' Set up authentication - we need to support basic and NTLM. 
                    Select Case AuthenticationScheme.ToLower

                        ' Matching is case-insensitive. Any other scheme, including an empty one,
                        ' sets no credentials and leaves the component's default scheme.
                        Case "basic"
                            xPort.AuthScheme = IPWorksSSL.OdatasAuthSchemes.authBasic
                            xPort.User = _Username
                            xPort.Password = _Password
                        Case "ntlm"
                            xPort.AuthScheme = IPWorksSSL.OdatasAuthSchemes.authNtlm
                            xPort.User = _Username
                            xPort.Password = _Password

                    End Select

                    '  Try to set up any proxy information
                    Try
                        If _UseProxy = True Then
                            xPort.Proxy.Server = _ProxyServer
                            ' Integer.Parse throws on an empty or non-numeric port. The Catch
                            ' passes that on, so no request is made without the configured proxy.
                            xPort.Proxy.Port = Integer.Parse(_ProxyPort)
                            xPort.Proxy.User = _ProxyUsername
                            xPort.Proxy.Password = _ProxyPassword
                        End If
                    Catch
                        If _UseProxy Then Throw
                    End Try

                    ' Check the schema to see if we have the right case
                    xPort.GetSchema()

                    ' Entity names are matched without regard to case, and the server's own
                    ' spelling becomes the resource path, so a configured customers can query an
                    ' entity named Customers. The loop stops at the first match.
                    For i As Integer = 0 To xPort.SchemaEntityCount - 1
                        xPort.SchemaEntityIndex = i
                        If xPort.SchemaEntity.Name.ToLower() = _DataTable.ToLower Then
                            xPort.ResourcePath = xPort.SchemaEntity.Name
                            xPort.QueryService()
                            returnTable = Me.ConvertToDataTable(xPort, _DataTable)
                            Exit For
                        End If
                    Next i

                    ' The table kept is built here from the component's state after the search,
                    ' replacing the one built inside the loop.
                    returnTable = ConvertToDataTable(xPort, _DataTable)

                    ' From here on, all work is on the DataTable alone.
                    xPort.Dispose()

                    ' The steps below run in a fixed order. The row window is taken from the
                    ' filtered and sorted table, and row numbering, HTML removal and line-feed
                    ' removal see only the rows and columns that survived selection.
                    returnTable = TextReplacements(returnTable)

                    If _FilterData Then
                        returnTable = FilterDataTable(_PresentationFilename, returnTable, _FilterString, _Variables)
                    End If
                    If _SortData Then
                        returnTable = SortDataLocal(returnTable, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                    End If
                    If _SpecialRowSelection Then
                        returnTable = FilterSpecialRowSelection(returnTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                    End If
                    If _SpecialColumnSelection Then
                        returnTable = FilterSpecialColumnSelection(returnTable, _ColumnSelection)
                    End If
                    If _AddRowNumbers Then
                        returnTable = AddRowNumber(returnTable)
                    End If
                    If _RemoveHTML Then
                        returnTable = RemoveHTMLTags(returnTable)
                    End If
                    If _RemoveLineFeeds Then
                        returnTable = RemoveLineFeedTags(returnTable)
                    End If

                    ' AcceptChanges marks every row unchanged before a copy is returned, so the
                    ' table handed to OpenData carries no pending row states.
                    returnTable.AcceptChanges()

                    Return returnTable.Copy

                End If
            End If
            Return Nothing
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Callers receive a plain Exception with only the message; the original exception type
            ' and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Columns come from the properties of the component's current entry, and rows come from every
    ''' entry. Column i takes its type from schema property i, so the code relies on both lists
    ''' giving the fields in the same order.
    ''' </summary>
    Private Function ConvertToDataTable(ByVal odata As IPWorksSSL.Odatas, ByVal entityname As String) As DataTable
        Dim source As New DataTable
        source.TableName = entityname

        '  Set up the structure of the datatable based upon the schema information
        For i As Integer = 0 To odata.EntryProperties.Count - 1
            Dim Prop As IPWorksSSL.ODataEntryProperty = odata.EntryProperties(i)
            Dim edmTypeString As String
            odata.SchemaPropertyIndex = i
            edmTypeString = odata.SchemaProperty.Attributes
            Dim ColumnType As Type = Me.EdmType(edmTypeString)
            If ColumnType IsNot Nothing Then
                source.Columns.Add(Prop.Name, ColumnType)
            End If
        Next

        For i As Integer = 0 To odata.EntryCount - 1
            odata.EntryIndex = i
            Dim Row As DataRow
            Row = source.NewRow

            ' Set up the values of each column

            For j As Integer = 0 To odata.EntryProperties.Count - 1
                ' Check for values
                If Not odata.EntryProperties(j).Value = "" Then
                    ' Empty values are skipped and the cell stays DBNull, and properties without a
                    ' matching column are ignored. Other values are assigned as the component's
                    ' text into the typed column.
                    If source.Columns.Contains(odata.EntryProperties(j).Name) Then
                        Row(odata.EntryProperties(j).Name) = odata.EntryProperties(j).Value
                    End If
                End If
            Next

            source.Rows.Add(Row)
        Next

        Return source
    End Function

    ''' <summary>
    ''' Splits the schema attribute text on spaces into name=value pairs and returns the type for
    ''' the first pair named type whose value is recognised. For example, Type="Edm.Int32"
    ''' Nullable="false" yields Integer. An unrecognised value is logged and the search goes on.
    ''' </summary>
    Private Function EdmType(ByVal props As String) As Type

        'parse string props and return the first recognised type
        Dim nameValues As String() = props.Split(" ")
        For Each nameValue As String In nameValues
            Dim name As String = Me.NameValue_Name(nameValue)
            If name.ToLower() = "type" Then
                Dim value As String = Me.NameValue_Value(nameValue)
                Select Case value.ToLower
                    Case "edm.binary"
                        Return GetType(String)
                    Case "edm.boolean"
                        Return GetType(Boolean)
                    Case "edm.byte"
                        Return GetType(Byte)
                    Case "edm.dateTime"
                        Return GetType(DateTime)
                    Case "edm.dateTimeOffset"
                        Return GetType(DateTimeOffset)
                    Case "edm.decimal"
                        Return GetType(Decimal)
                    Case "edm.double"
                        Return GetType(Double)
                    Case "edm.float"
                        Return GetType(Double)
                    Case "edm.guid"
                        Return GetType(System.Guid)
                    Case "edm.int16"
                        Return GetType(Short)
                    Case "edm.int32"
                        Return GetType(Integer)
                    Case "edm.int64"
                        Return GetType(Long)
                    Case "edm.sbyte"
                        Return GetType(SByte)
                    Case "edm.string"
                        Return GetType(String)
                    Case "edm.time"
                        Return GetType(DateTime)
                    Case Else
                        LogMessageToFile("Unknown EDM type encountered: " + Me.NameValue_Value(nameValue))
                End Select
            End If
        Next
        ' Reached when no type pair is recognised, including attribute text that has no type pair
        ' at all.
        Return GetType(String)
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the equals sign only when the token has exactly one equals
    ''' sign. Type="Edm.String" gives Type, while a=b=c, or a token with no equals sign, gives
    ''' Nothing.
    ''' </summary>
    Private Function NameValue_Name(ByVal s As String) As String
        Try
            Dim NameValues As String()

            NameValues = s.Split("=")

            If NameValues.GetUpperBound(0) = 1 Then
                NameValue_Name = NameValues(0).ToString.Trim()
            Else
                NameValue_Name = Nothing
            End If
        Catch ex As Exception
            NameValue_Name = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same rule of exactly one equals sign as NameValue_Name. The right side is trimmed
    ''' of spaces and then of leading and trailing double quotes, so "Edm.String" with surrounding
    ''' spaces becomes Edm.String.
    ''' </summary>
    Private Function NameValue_Value(ByVal s As String) As String
        Try
            Dim NameValues As String()

            NameValues = s.Split("=")

            If NameValues.GetUpperBound(0) = 1 Then
                NameValue_Value = NameValues(1).ToString.Trim().TrimStart(New Char() {""""}).TrimEnd(New Char() {""""})
            Else
                NameValue_Value = Nothing
            End If
        Catch ex As Exception
            NameValue_Value = Nothing
        End Try
    End Function


    'Event on timer elapsed: reloads the data and restarts the timer.
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        ' tmrRefresh_Elapsed runs on another thread, exceptions don't propagate
        Try
            SyncLock _SyncRoot
                ' The reference is remembered so that rows are reordered only when OpenData
                ' actually replaced the table; an unchanged reload leaves the existing order.
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock

        Catch ex As Exception
            LogMessageToFile("Timer refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)

        Finally
            If _tmrRefresh IsNot Nothing Then
                ' The timer restarts only while AutoRefresh is still on, so Dispose, or turning
                ' AutoRefresh off, ends the cycle after the current run.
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
        ' The flag is cleared before the timer is disposed, so a handler finishing afterwards does
        ' not restart it.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Works with HasNewData: a caller polls HasNewData and calls this after using the change;
    ''' without the call, the flag stays True.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function


    ''' <summary>
    ''' Stays Nothing until AutoRefresh is first set True, so no timer exists for a data source that
    ''' never enables it.
    ''' </summary>
    Private WithEvents _tmrRefresh As Timers.Timer
    ''' <summary>
    ''' Shared by GetData, Refresh and the timer handler, so their reloads and their reads of _Data
    ''' do not interleave.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

End Class

End Namespace
