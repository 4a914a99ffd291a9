' Downloads an XML document through WebClient, loads it into a DataSet, picks one named table,
' reshapes it and keeps the result as `_Data` for a PowerPoint presentation. Settings are private
' fields that round-trip through the line-feed separated `TagString`, and most setters raise
' `_NeedsRefresh` so the next load rebuilds the table. `GetData`, `Refresh` and the optional timer
' all end in `OpenData`. `OpenData` honours a daily no-refresh window, calls `OpenDataWork` to
' download and run the processing pipeline, and replaces `_Data` only when `DataTableModified`
' reports a change. `_RefreshLock` serializes `GetData`, `Refresh`, `RandomizeRows` and timer
' ticks, and new tables are announced through the `NewData` event and the `HasNewData` flag.
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports System.Timers
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Imports Microsoft.Office.Interop
Imports System.Xml.XPath

Namespace DataProvider
Public Class XMLFile

  ''' <summary>
  ''' Filled from the first element of the string given to the `TagString` setter and passed as a
  ''' key to the cache read and write. The getter never writes it back.
  ''' </summary>
  Private _QueryID As String
  Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
  Public Event LogDebug(ByVal Message As String)
  Public Event NewData(ByVal Data As DataTable)

  Private _GUID As String
  ''' <summary>
  ''' Attempt count for the loop in `OpenData`. At 1 the loop body runs once, and any failure other
  ''' than a thread abort is rethrown at once.
  ''' </summary>
  Private Const ccRetries As Integer = 1


  'Background thread
  Private _NeedsRefresh As Boolean = False
  ''' <summary>
  ''' UTC time of the last completed load. Starting in the year 2000 makes the first interval check
  ''' in `Refresh` pass, because any current time is later than this value plus the refresh rate.
  ''' </summary>
  Private _LastRefresh As Date = New Date(2000, 1, 1, 0, 0, 0)
  ''' <summary>
  ''' A latch: `OpenData` sets it when the table changes, and only `ResetNewData` clears it.
  ''' </summary>
  Private _NewData As Boolean = False
  ''' <summary>
  ''' Monitor used by `GetData`, `Refresh`, `RandomizeRows` and the timer handler. SyncLock is
  ''' re-entrant on one thread, so `Refresh` can call `GetData` and the timer can call
  ''' `RandomizeRows` while already holding it.
  ''' </summary>
  Private ReadOnly _RefreshLock As New Object

  ' query settings
  Private _ID As Double
  Private _Name As String
  Private _Level As enumConnectionLevel
  Private _Type As enumConnectionTypes
  Private _PresentationFilename As String = ""

  Private _ContinuousRefresh As Boolean = True
  ''' <summary>
  ''' Seconds. Used both for the interval check in `Refresh` and for the timer interval, where 60
  ''' becomes 60000 ms.
  ''' </summary>
  Private _RefreshRate As Double = 60

  Private _AutoRefresh As Boolean = False

  Private _Data As DataTable
  Private _QueryName As String = ""
  Private _Filename As String = ""

  Private _DataTable As String = ""
  Private _UseProxy As Boolean = False
  Private _ProxyServer As String = ""
  Private _ProxyPort As String = ""
  Private _ProxyUsername As String = ""
  Private _ProxyPassword As String = ""
  Private _ServerSideFirstRows As Double

  'Data processing
  Private _AddRowNumbers As Boolean = False
  Private _DoNotRefreshBetween As Boolean = False
  ''' <summary>
  ''' Minutes after local midnight, as compared in `OpenData`. For example, 22:00 is 1320.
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
  Private _FilterData As Boolean
  Private _ColumnsRightToLeft As Boolean

  Private _FilterString As String
  ''' <summary>
  ''' Seconds by default. The `QueryTimeOut` getter turns a stored 0 back into 30.
  ''' </summary>
  Private _QueryTimeout As Integer = 30
  Private _UseDataCaching As Boolean
  Private _Randomize As Boolean

  ''' <summary>
  ''' Name/value pairs from the presentation, handed to `FilterDataTable` together with the filter
  ''' string.
  ''' </summary>
  Dim _Variables As System.Collections.Specialized.NameValueCollection

  ''' <summary>
  ''' An empty `Tag` skips the `TagString` setter, so the field defaults declared above stay in
  ''' effect.
  ''' </summary>
  Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, Tag As String)
    _PresentationFilename = Presentation.FullName
    _UseDataCaching = UseDataCaching
    _Variables = PresentationProperties

    If Tag <> "" Then Me.TagString = Tag
  End Sub
  Public Property Variables As System.Collections.Specialized.NameValueCollection
    Set(value As System.Collections.Specialized.NameValueCollection)
      Me._Variables = value
    End Set
    Get
      Return Me._Variables
    End Get
  End Property

  Public Property TagString() As String
    Get
      ' Joins the settings with line feeds in a fixed order. `CInt` turns True into -1 and False
      ' into 0, and `CBool` reads both back. `UseProxy` is written as "True"/"False", which
      ' `CBool` also accepts. Only the filter string passes through `EncodeSQLOneLine`; the other
      ' strings are written raw, so they must not contain a line feed or every later field would
      ' shift.
      TagString = CInt(_ContinuousRefresh) & _
        vbLf & _RefreshRate.ToString & vbLf & _
      _QueryName & vbLf & _
       _Filename & vbLf & _
       _DataTable & vbLf & _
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
       _UseProxy & vbLf & _
       _ProxyServer & vbLf & _
       _ProxyPort & vbLf & _
       _ProxyUsername & vbLf & _
       EncryptString(_ProxyPassword) & vbLf & _
       CInt(_SpecialRowSelection) & vbLf & _
       _RowSelectionStartPosition & vbLf & _
       _RowSelectionNumberOfRows & vbLf & _
       CInt(_RemoveLineFeeds) & vbLf & _
       CInt(_FilterData) & vbLf & _
       EncodeSQLOneLine(_FilterString) & vbLf & _
       _QueryTimeout & vbLf & _
       _ServerSideFirstRows & vbLf & _
       Me.GUID & vbLf & _
       CInt(_SpecialColumnSelection) & vbLf & _
       _ColumnSelection & vbLf & _
       CInt(_ColumnsRightToLeft) & vbLf & _
       CInt(_Randomize)
    End Get

    Set(ByVal Value As String)
      ' Takes the query ID from element 0 and reads settings from index 5 onward. Each read is
      ' guarded by an upper-bound check, so a shorter string leaves the remaining fields at their
      ' current values. For example, with 8 elements only indices 5 to 7 are applied: refresh
      ' rate, query name and filename.
      Dim s() As String = Split(Value, vbLf)
      Me._QueryID = s(0)

      ' The counter starts at 4 and is incremented before every read, so the first value read
      ' comes from index 5.
      Dim icount As Integer = 4
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ContinuousRefresh = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _RefreshRate = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _QueryName = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _Filename = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _DataTable = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _AddRowNumbers = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _DoNotRefreshBetween = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _DoNotRefreshBetweenBegin = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _DoNotRefreshBetweenEnd = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _RemoveHTML = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortData = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortColumn1 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortColumn2 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortColumn3 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortAD1 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortAD2 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SortAD3 = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _UseProxy = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ProxyServer = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ProxyPort = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ProxyUsername = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ProxyPassword = EncryptString(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SpecialRowSelection = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _RowSelectionStartPosition = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _RowSelectionNumberOfRows = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _RemoveLineFeeds = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _FilterData = CBool(s(icount))
      icount = icount + 1
      ' This must be the inverse of the `EncodeSQLOneLine` call in the getter so the filter
      ' survives the line-feed split.
      If s.GetUpperBound(0) >= icount Then _FilterString = DecodeSQLOneLine(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _QueryTimeout = CType(s(icount), Integer)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ServerSideFirstRows = CType(s(icount), Double)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then Me._GUID = s(icount)
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _SpecialColumnSelection = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ColumnSelection = s(icount)

      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _ColumnsRightToLeft = CBool(s(icount))
      icount = icount + 1
      If s.GetUpperBound(0) >= icount Then _Randomize = CBool(s(icount))

    End Set
  End Property

  Public Property GUID() As String
    Get
      ' Created on first read and stored, so the same value is written into `TagString` and used
      ' as the cache key from then on.
      If Me._GUID Is Nothing Then Me._GUID = System.Guid.NewGuid.ToString
      Return Me._GUID
    End Get
    Set(ByVal Value As String)
      Me._GUID = Value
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
      PresentationFilename = _PresentationFilename
    End Get
    Set(ByVal Value As String)
      _PresentationFilename = Value
    End Set
  End Property

  Public Property RefreshContinuously() As Boolean
    Get
      Return _ContinuousRefresh
    End Get
    Set(ByVal Value As Boolean)
      _ContinuousRefresh = Value
      ' Like the other settings setters, this only flags the change. The reload happens on the
      ' next `GetData`, `Refresh` or timer tick.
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
    Set(ByVal Value As Double)
      _ServerSideFirstRows = Value
      _NeedsRefresh = True
    End Set
  End Property


  Public Property AddRowNumbers() As Boolean
    Get
      AddRowNumbers = _AddRowNumbers
    End Get
    Set(ByVal Value As Boolean)
      _AddRowNumbers = Value
      _NeedsRefresh = True
    End Set
  End Property

  Public Property DoNotRefreshBetween() As Boolean
    Get
      DoNotRefreshBetween = _DoNotRefreshBetween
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
      ' Writes the default back into the field, so a zero timeout is never returned.
      If _QueryTimeout = 0 Then _QueryTimeout = 30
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

  '----------------------Proxy settings-------------------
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

  '----------------------Automatic refresh----------------

  Private WithEvents _tmrRefresh As System.Timers.Timer
  Public Property AutoRefresh() As Boolean
    Get
      Return _AutoRefresh
    End Get
    Set(ByVal Value As Boolean)
      _AutoRefresh = Value
      ' Each enable call replaces any existing timer, so repeated sets restart the countdown using
      ' the current `RefreshRate`.
      If _AutoRefresh = True Then

        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
        _tmrRefresh = New System.Timers.Timer
        ' One-shot timer. The `Elapsed` handler restarts it after a load finishes, so ticks cannot
        ' overlap even when a download takes longer than the interval.
        _tmrRefresh.AutoReset = False
        ' The interval is taken once when auto refresh is enabled, so changing `RefreshRate` later
        ' has no effect until `AutoRefresh` is set to True again. A rate of zero or less makes the
        ' `Interval` setter throw.
        _tmrRefresh.Interval = _RefreshRate * 1000
        _tmrRefresh.Start()
      Else
        ' Stopping keeps the timer object, and setting the property to True again disposes it and
        ' builds a new one.
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Stop()

      End If
    End Set
  End Property

  Public Property Filename() As String
    Get
      Return _Filename
    End Get
    Set(ByVal Value As String)
      _Filename = Value
      _NeedsRefresh = True
    End Set
  End Property

  Public Function Level1Completed() As Boolean
    ' Only checks that a source path is present. It does not check that it can be read.
    If (_Filename Is Nothing OrElse _Filename.Length <= 0) Then
      Level1Completed = False
    Else
      Return True
    End If
  End Function


  Public Property DataTable() As String
    Get
      Return _DataTable
    End Get
    Set(ByVal Value As String)
      ' Unlike the other settings, changing the table name does not flag a reload.
      _DataTable = Value
    End Set
  End Property

  ''' <summary>
  ''' Downloads the document and returns the distinct names of the tables `DataSet.ReadXml` inferred
  ''' from it. Callers can use these names to choose a `DataTable` value.
  ''' </summary>
  Public Function DataObjects() As List(Of String)
    Dim oClient As New WebClient()
    Try
      Dim objColumnList As New List(Of String)
      Dim oDataset As New DataSet()

      ' `ServicePointManager` settings are process-wide, so forcing TLS 1.2 here affects every
      ' later HTTP request in the process.
      Net.ServicePointManager.Expect100Continue = True
      Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

      Try
        If UseProxy = False Then
          'Default proxy settings
          LogMessageToFile("Using default proxy settings ")
          oClient.Proxy = System.Net.WebProxy.GetDefaultProxy
          oClient.Credentials = System.Net.WebProxy.GetDefaultProxy().Credentials
          oClient.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
        Else
          'Load proxy settings
          LogMessageToFile("Using specific proxy settings ")
          oClient.Proxy = New WebProxy(ProxyServer, CInt(ProxyPort))
          oClient.Proxy.Credentials = New System.Net.NetworkCredential(ProxyUsername, ProxyPassword)
          Dim Username As String = ProxyUsername
          Dim Password As String = ProxyPassword
          Dim prxCred As New Net.NetworkCredential(Username, Password)
          oClient.Proxy.Credentials = prxCred
        End If
      Catch ex As Exception
        ' With the default proxy a failure here is only logged and the download still runs.
        LogMessageToFile("Proxy error: " & ex.Message)
        If UseProxy Then Throw
      End Try
      ' Uses the raw `_Filename`, without the `ReplaceSystemFolders` step that `OpenData` and
      ' `OpenDataWork` apply.
      Dim st As New System.IO.MemoryStream(oClient.DownloadData(_Filename))
      'Read the data in the XML file
      oDataset.ReadXml(st)
      'Get the columns
      For Each oTable As DataTable In oDataset.Tables
        If objColumnList.Contains(oTable.TableName) = False Then
          objColumnList.Add(oTable.TableName)
        End If
      Next
      Try
        st.Dispose()
        oClient.Dispose()
      Catch
      End Try

       DataObjects = objColumnList
    Catch ex As Exception
      Throw New Exception(ex.Message)
    Finally
      oClient.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns the column names of the loaded table, sorted alphabetically rather than in table
  ''' order.
  ''' </summary>
  Public Function Columns() As List(Of String)
    Try
      Dim objColumnList As New List(Of String)

      'Get the columns

      If _Data Is Nothing Then
        ' Calls `OpenData` directly instead of going through `GetData`, so this path skips the
        ' cache read, randomizing and `_RefreshLock`.
        OpenData()
      End If

      For Each oColumn As DataColumn In _Data.Columns
        objColumnList.Add(oColumn.ColumnName)
      Next

      objColumnList.Sort()
      Columns = objColumnList
    Catch ex As Exception
      Throw New Exception(ex.Message)

    End Try

  End Function

  Public Function GetData() As DataTable
    SyncLock _RefreshLock

    ' The cache is read only for the first load, and only when both caching and continuous refresh
    ' are on. A cached table clears the flag so no download follows.
    If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
      ' no data from before
      Dim co As New DP2010.Cache
      Dim myData As DataTable = co.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
      If Not myData Is Nothing Then
        _Data = myData
        _NeedsRefresh = False
      End If

    End If

    ' A missing table or a pending change both trigger a load. The non-short-circuit `Or` still
    ' evaluates both sides, which is harmless here.
    If _Data Is Nothing Or _NeedsRefresh Then
      OpenData()
      ' `OpenData` holds back the `NewData` event when randomizing, so `RandomizeRows` raises it
      ' once with the shuffled table. It shuffles whatever `_Data` holds, even when `OpenData`
      ' kept the old table.
      If _Randomize = True Then RandomizeRows()
    End If

    Return _Data
    End SyncLock

  End Function

  Public Sub Refresh(ByVal Forced As Boolean)
    SyncLock _RefreshLock
    ' The flag is not cleared here, so a change flagged earlier by a property setter still
    ' causes a reload even when the call is not forced and the interval has not passed.
    If Forced = True Then
      _NeedsRefresh = True
    ElseIf _ContinuousRefresh = True Then
      ' Compares in UTC, to match how `OpenData` stores `_LastRefresh`. With a rate of 60 and a
      ' last load at 10:00:00, a call at 10:00:45 does not flag a reload, but one at 10:01:01
      ' does.
      If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
        ' it is more then refresh rate since last refresh
        _NeedsRefresh = True
      End If
    End If
    ' get the data. It will check if necessary to refresh
    Me.GetData()
    End SyncLock
  End Sub

  Public Sub RandomizeRows()
    SyncLock _RefreshLock
    Try
      ' Runs only when randomizing is enabled and a table exists. Failures are logged and not
      ' rethrown, so the previous `_Data` stays in place.
      If _Randomize = True AndAlso Not _Data Is Nothing Then
        _Data = RandomizeDataTable(_Data)
        RaiseEvent NewData(_Data)
      End If
    Catch ex As Exception
      LogMessageToFile("Randomize rows failed: " & ex.Message)
    End Try
    End SyncLock
  End Sub

  Public Sub OpenData()
    RaiseEvent LogDebug("OpenData " & _Filename)
    ' Resolves the path only for the log message. `OpenDataWork` repeats the same resolution for
    ' the actual download.
    Dim myFile As String = ReplaceSystemFolders(_Filename, _PresentationFilename)
  
    For retry = 1 To ccRetries
      Try
        ' The no-refresh window applies only once a table has been loaded, so the very first load
        ' always runs.
        If _DoNotRefreshBetween = True And Not _Data Is Nothing Then
          'Check if we're in between the end and start time
          Dim myNow As Double = (Now.Hour * 60) + Now.Minute
          Dim myStart As Double = DoNotRefreshBetweenBegin
          Dim myStop As Double = DoNotRefreshBetweenEnd

          ' A window that crosses midnight is unrolled into one range. With begin 1320 (22:00) and
          ' end 360 (06:00), the end becomes 1800. At 02:00, 120 becomes 1560 and falls inside the
          ' window, so no reload happens. At 12:00, 720 becomes 2160 and falls outside, so the
          ' reload runs.
          If myStop < myStart Then
            'Time roles over midnight
            myStop = myStop + 1440
            If myNow < myStart Then myNow = myNow + 1440
          End If

          ' Returns before `_NeedsRefresh` is cleared, so a pending change is applied on the first
          ' call after the window ends.
          If myStart <= myNow And myNow <= myStop Then
            'in between time to consider.. and this is not the initial load
            'do not reload
            LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
            Exit Sub
          End If

        End If

        LogMessageToFile("OpenData " & myFile & " " & _DataTable)
        Dim oldDT As DataTable = _Data
        ' `OpenDataWork` may return Nothing when the filename or table name is empty. That result
        ' goes to `DataTableModified` like any other table.
        Dim newDT As DataTable = OpenDataWork(_Filename, _DataTable)

        ' Only a detected change replaces `_Data`, writes the cache and raises `NewData`. An
        ' identical download leaves the existing table object in place.
        If DataTableModified(oldDT, newDT) = True Then
          LogMessageToFile("OpenData " & _Filename & " new data detected.")

          _NewData = True

          _Data = newDT

          ' The cache write uses the same GUID, presentation, query ID and refresh settings as the
          ' read in `GetData`.
          If _UseDataCaching = True Then
            Dim co As New DP2010.Cache
            co.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)

          End If

          ' When randomizing, the event is left to `RandomizeRows`, so subscribers are notified
          ' once with the shuffled table instead of twice.
          If _Randomize = False Then
            RaiseEvent NewData(_Data)
          End If
        Else
          LogMessageToFile("OpenData " & _Filename & " no updates found.")
        End If

        ' Cleared and timestamped whether or not the data changed, so the interval in `Refresh`
        ' counts from this attempt.
        _NeedsRefresh = False
        _LastRefresh = Now.ToUniversalTime

      Catch ex As Threading.ThreadAbortException
        ' do nothing
      Catch ex As Exception
        ' The runtime rethrows a `ThreadAbortException` at the end of its catch block unless
        ' `Thread.ResetAbort` is called, so the empty handler above does not keep an aborted
        ' thread alive.
        If (retry = 1) Then
          Throw ex
        End If
        System.Threading.Thread.Sleep(25)
        Continue For
      End Try

      Exit Sub

    Next retry


  End Sub
  ''' <summary>
  ''' Downloads the document, selects the named table and runs it through a fixed pipeline. The
  ''' order is text replacements, filter, sort, row selection, column selection, row numbers, HTML
  ''' removal and line-feed removal. Row selection therefore picks from sorted rows, and row numbers
  ''' are added after filtering and selection.
  ''' </summary>
  Private Function OpenDataWork(ByVal [file] As String, Datatable As String) As DataTable
    Try
      Dim oDataSet As New DataSet
      Dim myFile As String
      Dim oDataTable As New DataTable

      ' An empty filename or table name makes the function return Nothing without any download.
      If [file] <> "" Then
        If Datatable <> "" Then

          ' The download address comes from `_Filename` resolved against the presentation path,
          ' not from the `file` argument, which is used only for the endpoint check below.
          myFile = ReplaceSystemFolders(_Filename, _PresentationFilename)

          Dim oClient As New WebClient

          Dim st As IO.MemoryStream
          Net.ServicePointManager.Expect100Continue = True
          Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

          Try
            If UseProxy = False Then
              'Default proxy settings
              LogMessageToFile("Using default proxy settings ")
              oClient.Proxy = System.Net.WebProxy.GetDefaultProxy
              oClient.Credentials = System.Net.WebProxy.GetDefaultProxy().Credentials
              oClient.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
            Else
              'Load proxy settings
              LogMessageToFile("Using specific proxy settings ")
              ' CInt throws on an empty or non-numeric port. The error is logged and passed on, so
              ' nothing is downloaded without the configured proxy.
              oClient.Proxy = New WebProxy(ProxyServer, CInt(ProxyPort))
              oClient.Proxy.Credentials = New System.Net.NetworkCredential(ProxyUsername, ProxyPassword)
              Dim Username As String = ProxyUsername
              Dim Password As String = ProxyPassword
              Dim prxCred As New Net.NetworkCredential(Username, Password)
              oClient.Proxy.Credentials = prxCred
            End If
          Catch ex As Exception
            LogMessageToFile("Proxy error: " & ex.Message)
            If UseProxy Then Throw
          End Try
          LogMessageToFile("Proxy settings done")

          Try
          ' For this one endpoint the download is repeated up to 20 times, 3 seconds apart, until
          ' `ReadXml` yields more than one table. That can mean about a minute of waiting inside
          ' the refresh lock.
          If YahooWeather([file]) = True Then
            ' for yahoo weather try a multiple times.
            ' occasionally it will succeed but returns a weird xml formatted result"             
            ' I cannot find what the cause could be. Perhaps weather is calculated on the fly??
            '                         <query xmlns="urn:yahoo:wth" xmlns:yahoo="http://www.yahooapis.com/v1/base.rng" yahoo:count="1" yahoo:created="..." yahoo:lang="..."></query>
            For index = 1 To 20
              st = New System.IO.MemoryStream(oClient.DownloadData(myFile))

              'Read the data in the XML file
              oDataSet.ReadXml(st)
              If oDataSet.Tables.Count > 1 Then
                Exit For
              End If
              Threading.Thread.Sleep(3000) ' wait 3 seconds before trying again
            Next
          Else
            st = New System.IO.MemoryStream(oClient.DownloadData(myFile))

            'Read the data in the XML file
            oDataSet.ReadXml(st)
          End If

          ' A missing table name leaves the empty table created above, so the pipeline runs on an
          ' empty table instead of failing.
          If oDataSet.Tables.Contains(Datatable) Then
            oDataTable = oDataSet.Tables(Datatable)
          End If

          Finally
          Try
            If st IsNot Nothing Then st.Dispose()
            oClient.Dispose()
          Catch
          End Try
          End Try


          'Apply text replacements
          oDataTable = TextReplacements(oDataTable)

          'Filter data
          If _FilterData Then
            ' Filtering runs before sorting and row selection, so the row window counts only rows
            ' that passed the filter.
            oDataTable = FilterDataTable(_PresentationFilename, oDataTable, _FilterString, _Variables)
          End If

          'Sort data
          If _SortData = True Then
            oDataTable = SortDataLocal(oDataTable, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
          End If

          If _SpecialRowSelection Then
            ' The start position and row count are applied to the sorted order.
            oDataTable = FilterSpecialRowSelection(oDataTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
          End If

          'Select only specific columns
          If _SpecialColumnSelection Then
            oDataTable = FilterSpecialColumnSelection(oDataTable, _ColumnSelection)
          End If

          If _AddRowNumbers = True Then
            ' Numbering is added after filtering, sorting and selection.
            oDataTable = AddRowNumber(oDataTable)
          End If

          If _RemoveHTML Then
            oDataTable = RemoveHTMLTags(oDataTable)
          End If

          If _RemoveLineFeeds Then
            oDataTable = RemoveLineFeedTags(oDataTable)
          End If

          ' Committing marks every row as unchanged before the copy is returned.
          oDataTable.AcceptChanges()

          ' `Copy` returns a separate table, detached from the DataSet that was read above.
          OpenDataWork = oDataTable.Copy

          Exit Function
        End If

      End If
      ' Reached only when the filename or table name is empty.
      Return Nothing
    Catch myE As Threading.ThreadAbortException
      ' do nothing
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try


  End Function
  ''' <summary>
  ''' True only when the address, lower-cased, starts with a fixed query endpoint and contains a
  ''' forecast table name. A null argument throws inside the test and is caught, which yields False.
  ''' </summary>
  Private Function YahooWeather(ByVal [file] As String) As Boolean
    Try
      If ([file].ToLower().StartsWith("https://query.yahooapis.com/v1/public/yql?q=") And [file].ToLower.Contains("weather.forecast")) Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Runs on a thread-pool thread. It reloads under the lock, then restarts the one-shot timer in
  ''' `Finally` as long as auto refresh is still on, even when the load failed.
  ''' </summary>
  Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
    Try
      SyncLock _RefreshLock
        Dim oldDT As DataTable = _Data
        OpenData()
        ' Randomizes only when `OpenData` replaced the table object. A skipped or unchanged load
        ' keeps the old order.
        If _Randomize = True AndAlso Not oldDT Is _Data Then RandomizeRows()
      End SyncLock
    Catch ex As Exception
      Throw New Exception(ex.Message)
    Finally
      ' Checking `_AutoRefresh` here lets turning it off, or `Dispose`, stop the cycle even while
      ' a tick is running.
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
      ' Clearing the flag first prevents a handler that is already running from calling `Start` in
      ' its `Finally` block.
      _AutoRefresh = False
      If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
  End Sub

  Public Sub ResetNewData()
    ' Clears the latch that `OpenData` sets when the table changes. Callers check `HasNewData` and
    ' then reset it.
    _NewData = False
  End Sub

  Public Function HasNewData() As Boolean
    ' Stays True across any number of loads until `ResetNewData` is called.
    Return _NewData
  End Function

End Class
End Namespace
