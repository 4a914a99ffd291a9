' Reads one live value from an OPC UA server and exposes it as a one-row DataTable for a
' presentation, with optional caching, post-processing and timed refresh. Settings arrive through
' properties or through a newline-separated tag string, and most setters flag the object so that
' the next GetData or Refresh reloads. OpenData creates the session, subscription and monitored
' item once and seeds the value with a direct read. After that, the subscription's notification
' handler keeps the value, quality and timestamp fields current, and OpenDataWork turns them into
' a table. GetData, OpenData and the refresh timer share one lock, and OpenData raises NewData
' only when the rebuilt table differs from the previous one.
Imports System.Timers

Imports System.Device.Location
Imports System.IO
Imports System.Security.Cryptography

Imports System.Data.CData.Exchange
Imports System.Data.CData.RSS
Imports System.Data.CData.Facebook
Imports System.Data.CData.Twitter
Imports System.Data.CData.SharePoint
Imports System.Data.CData.MySQL
Imports System.Data.CData.GoogleCalendar
Imports System.Data.CData.GoogleSheets

Imports System.Data.OracleClient
Imports Newtonsoft.Json

Imports DP2010.DataProvider

Imports System.Threading.Tasks
Imports System.Threading


Imports Opc.Ua
Imports Opc.Ua.Client
Imports Opc.Ua.Configuration

Namespace DataProvider
Public Class OPCDatabase

	Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
	Public Event LogDebug(ByVal Message As String)
	Public Event NewData(ByVal Data As DataTable)

	''' <summary>
	''' Filled only by the TagString setter from the first tag entry, and passed as a key to the
	''' cache read and write.
	''' </summary>
	Private _QueryID As String
	Private _GUID As String

	''' <summary>
	''' Number of OpenData attempts. At 1 the loop body runs once, and the first failure is
	''' rethrown.
	''' </summary>
	Private Const ccRetries As Integer = 1
	''' <summary>
	''' Set by almost every property setter and by Refresh, and cleared by OpenData after a
	''' successful load. GetData reloads whenever this is set.
	''' </summary>
	Private _NeedsRefresh As Boolean = False
	''' <summary>
	''' Kept in UTC and compared against Now.ToUniversalTime in Refresh. The early default makes the
	''' first non-forced Refresh with continuous refresh on trigger a load.
	''' </summary>
	Private _LastRefresh As Date = #1/1/2000#
	''' <summary>
	''' Set when OpenData stores a changed table. Only ResetNewData clears it, so callers read it
	''' through HasNewData and then reset it.
	''' </summary>
	Private _NewData As Boolean = False
	Private _ID As Double
	Private _Name As String
	Private _Level As enumConnectionLevel
	Private _Type As enumConnectionTypes
	Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
	Private _PresentationFilename As String = ""

	Private _ContinuousRefresh As Boolean = True
	''' <summary>
	''' Seconds. It is multiplied by 1000 for both the timer interval and the subscription
	''' publishing interval, so 5 gives 5000 ms.
	''' </summary>
	Private _RefreshRate As Double = 5
	Private _AutoRefresh As Boolean = False
	Private _Data As DataTable
	Private _QueryName As String = ""
	Private _Server As String = ""
	Private _UseSecurity As Boolean = False
	Private _Path As String = ""
	Private _Attribute As String = ""

	Private _ServerSideFirstRows As Double
	Private _AddRowNumbers As Boolean = False

	Private _DoNotRefreshBetween As Boolean = False
	''' <summary>
	''' Begin and end of the quiet period, in minutes after midnight, as compared in OpenData.
	''' </summary>
	Private _DoNotRefreshBetweenBegin As Double
	Private _DoNotRefreshBetweenEnd As Double
	Private _RemoveHTML As Boolean = False
	Private _RemoveLineFeeds As Boolean = False
	Private _SortData As Boolean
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
	Private _QueryTimeout As Integer = 30
	Private _UseDataCaching As Boolean
	Private _Randomize As Boolean
	''' <summary>
	''' Presentation properties handed to FilterDataTable along with the filter string.
	''' </summary>
	Private _Variables As Specialized.NameValueCollection


	' OPC stuff 
	Private m_session As Session
	Private m_subscription As Subscription
	Private m_monitoredItem As MonitoredItem
	''' <summary>
	''' Assigned in the constructor unless it exits early. OpenData attaches the notification
	''' handler with its own AddressOf.
	''' </summary>
	Private m_MonitoredItem_Notification As MonitoredItemNotificationEventHandler

	''' <summary>
	''' Latest value, timestamp and quality of the monitored node. Getvalue seeds them and
	''' MonitoredItem_Notification overwrites them. OpenDataWork copies them into the row.
	''' </summary>
	Private _opc_value As Object
	Private _opc_timestamp As Date
	Private _opc_quality As String


	Private WithEvents _tmrRefresh As System.Timers.Timer
	''' <summary>
	''' Held by GetData, OpenData and the timer handler. Monitor locks are reentrant, so OpenData's
	''' own SyncLock inside an outer one on the same thread does not deadlock.
	''' </summary>
	Private ReadOnly _OpenDataLock As New Object

	Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Specialized.NameValueCollection, ByVal Tag As String)
		MyBase.New()
		' When the industrial capability flag is off, the object is left with defaults: no
		' presentation, variables, tag settings or notification delegate. GetData then returns
		' Nothing.
		If _ProductCapabilities_Industrial = False Then Exit Sub
		If Presentation IsNot Nothing Then _PresentationFilename = Presentation.FullName
		_Presentation = Presentation
		_UseDataCaching = UseDataCaching
		_Variables = PresentationProperties
		' An empty tag leaves every setting at its field default. Otherwise the TagString setter
		' overwrites whichever settings the tag contains.
		If Tag <> "" Then TagString = Tag

		m_MonitoredItem_Notification = AddressOf MonitoredItem_Notification
	End Sub
	Public Property Variables() As Specialized.NameValueCollection
		Get
			Return _Variables
		End Get
		Set(ByVal value As Specialized.NameValueCollection)
			_Variables = value
		End Set
	End Property

	Public Property TagString() As String
		Get
			' Serialises the settings as newline-separated entries in a fixed order. Booleans go
			' through CInt, so True is written as -1 and False as 0. The filter string is encoded
			' onto one line so its own line breaks cannot split the list.
			TagString = CInt(_ContinuousRefresh) & vbLf & _
						_RefreshRate.ToString & vbLf & _
						_QueryName & vbLf & _
						_Server & vbLf & _
						CInt(_UseSecurity) & vbLf & _
						_Path & vbLf & _
						_Attribute & vbLf & _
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
								CInt(_SpecialRowSelection) & vbLf & _
								_RowSelectionStartPosition & vbLf & _
								_RowSelectionNumberOfRows & vbLf & _
							   CInt(_RemoveLineFeeds) & vbLf & _
								CInt(_FilterData) & vbLf & _
								modFunctions.EncodeSQLOneLine(_FilterString) & vbLf & _
								_QueryTimeout & vbLf & _
								_ServerSideFirstRows & vbLf & _
								GUID & vbLf & _
								CInt(_SpecialColumnSelection) & vbLf & _
								_ColumnSelection & vbLf & _
								CInt(_ColumnsRightToLeft) & vbLf & _
								CInt(_Randomize)
		End Get
		Set(ByVal value As String)
			' Entry 0 becomes the query id, and entries 1 to 4 are not read. Settings start at
			' entry 5 and follow in a fixed order. Each read is guarded by the array's upper
			' bound, so a shorter tag only sets the leading settings. For example, a tag with
			' eight entries (upper bound 7) sets only continuous refresh, refresh rate and query
			' name, and the rest keep their current values.
			Dim Row As Integer
			Dim Tags() As String
			Tags = Split(value, vbLf)
			_QueryID = Tags(0)
			Row = 4
			Row += 1
			' CBool accepts the numeric strings the getter writes, so "-1" gives True and "0"
			' gives False. A non-numeric, non-boolean entry throws and stops the parse at that
			' point.
			If Tags.GetUpperBound(0) >= Row Then _ContinuousRefresh = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _RefreshRate = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _QueryName = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _Server = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _UseSecurity = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _Path = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _Attribute = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _AddRowNumbers = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _DoNotRefreshBetween = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _DoNotRefreshBetweenBegin = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _DoNotRefreshBetweenEnd = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _RemoveHTML = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortData = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortColumn1 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortColumn2 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortColumn3 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortAD1 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortAD2 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SortAD3 = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SpecialRowSelection = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _RowSelectionStartPosition = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _RowSelectionNumberOfRows = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _RemoveLineFeeds = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _FilterData = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _FilterString = modFunctions.DecodeSQLOneLine(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _QueryTimeout = CInt(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _ServerSideFirstRows = CDbl(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then Me._GUID = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _SpecialColumnSelection = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _ColumnSelection = Tags(Row)
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _ColumnsRightToLeft = CBool(Tags(Row))
			Row += 1
			If Tags.GetUpperBound(0) >= Row Then _Randomize = CBool(Tags(Row))
		End Set
	End Property

	Public Property GUID() As String
		Get
			' Created on first read and then kept, so the cache key stays stable for this object
			' unless the setter or a tag overwrites it.
			If Me._GUID Is Nothing Then Me._GUID = System.Guid.NewGuid.ToString
			Return Me._GUID
		End Get
		Set(value As String)
			Me._GUID = value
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

	Public Property RefreshContinuously() As Boolean
		Get
			Return _ContinuousRefresh
		End Get
		Set(ByVal value As Boolean)
			_ContinuousRefresh = value
			' Changing how often to refresh marks the data stale. The running timer's interval is
			' only recomputed when AutoRefresh is set to True again.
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
			_AutoRefresh = value
			' Each enable disposes any previous timer and builds a new one from the current rate,
			' e.g. a rate of 2.5 gives a 2500 ms interval. Disabling only stops the timer, and
			' Dispose releases it.
			If _AutoRefresh = True Then
				If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
				_tmrRefresh = New System.Timers.Timer()
				_tmrRefresh.Interval = (_RefreshRate * 1000)
				_tmrRefresh.Start()
			Else
				If _tmrRefresh IsNot Nothing Then _tmrRefresh.Stop()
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
	Public Property UseSecurity() As Boolean
		Get
			Return _UseSecurity
		End Get
		Set(ByVal value As Boolean)
			_UseSecurity = value
			_NeedsRefresh = True
		End Set
	End Property
	Public Property Path() As String
		Get
			Return _Path
		End Get
		Set(ByVal value As String)
			_Path = value
			_NeedsRefresh = True
		End Set
	End Property
	Public Property Attribute() As String
		Get
			Return _Attribute
		End Get
		Set(ByVal value As String)
			_Attribute = value
			_NeedsRefresh = True
		End Set
	End Property

	Public Property ServerSideFirstRows() As Double
		Get
			Return _ServerSideFirstRows
		End Get
		Set(value As Double)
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
			' An Integer compared with Nothing is compared with 0, so a zero timeout reads back as
			' 30 and is stored as 30.
			If _QueryTimeout = Nothing Then _QueryTimeout = 30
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

	Function ConnectionString() As String
		' Also used as the Exchange connection string in DataObjects. The empty segment produces a
		' double semicolon between Path and Attribute.
		Return "server=" & Server & ";" & _
			"UseSecurity=" & UseSecurity.ToString & ";" & _
			"Path=" & Path & ";" & _
			";" & _
			"Attribute=" & Attribute & ";"
	End Function

	''' <summary>
	''' Same text as ConnectionString. It goes into the debug event and the log file messages in
	''' OpenData.
	''' </summary>
	Function ConnectionStringForLogging() As String
		Return "server=" & Server & ";" & _
			"UseSecurity=" & UseSecurity.ToString & ";" & _
			"Path=" & Path & ";" & _
			";" & _
			"Attribute=" & Attribute & ";"
	End Function

	''' <summary>
	''' True once a server address is set, whatever the other settings are.
	''' </summary>
	Public Function Level1Completed() As Boolean
		If _Server IsNot Nothing AndAlso _Server.Length > 0 Then
			Return True
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Opens a connection with ConnectionString, lists its base tables without duplicates, and
	''' closes it in Finally even if listing fails. Any failure is rethrown as a plain Exception
	''' carrying only the message, so the original type and stack are not passed on.
	''' </summary>
	Public Function DataObjects() As List(Of String)
		Try

			Dim ReturnVal As New List(Of String)

			Dim Connection As ExchangeConnection

			Dim DS As New DataSet

			Connection = New ExchangeConnection(ConnectionString)
			Connection.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
			Connection.Open()
			Try
				Dim SourceList As List(Of String) = GetTablesName(Connection, "BASE TABLE")

				For Each Item As String In SourceList
					If ReturnVal.Contains(Item) = False Then ReturnVal.Add(Item)
				Next Item
			Finally
				Connection.Close()
			End Try

			Return ReturnVal
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Reads the TABLES schema, keeps rows whose TABLE_TYPE equals the given type, and returns
	''' their TABLE_NAME values in schema order without duplicates. The type is placed inside quotes
	''' in the filter expression, so a quote inside it would break the expression.
	''' </summary>
	Private Function GetTablesName(ByVal conn As ExchangeConnection, ByVal type As String) As List(Of String)
		Dim Returnvalue As New List(Of String)

		Dim tables As DataTable = conn.GetSchema("TABLES", Nothing)
		Dim tableRows As DataRow() = tables.[Select]("TABLE_TYPE='" & type & "'")
		Dim indexTn As Int32 = tables.Columns.IndexOf("TABLE_NAME")
		Dim tableNames As String() = New String(tableRows.Length - 1) {}
		For i As Int32 = 0 To tableRows.Length - 1
			tableNames(i) = DirectCast(tableRows(i).ItemArray(indexTn), String)
			If Returnvalue.Contains(tableNames(i)) = False Then Returnvalue.Add(tableNames(i))
		Next
		Return Returnvalue
	End Function

	Public Function Columns() As List(Of String)

		Try
			Dim Returnvalue As New List(Of String)

			' Loads data first when none is held, so calling this can connect to the server. If
			' loading produces no table, an empty list is returned.
			If _Data Is Nothing Then OpenData()
			If _Data IsNot Nothing Then
				For Each Column As DataColumn In _Data.Columns
					Returnvalue.Add(Column.ColumnName)
				Next
				' Column names are returned alphabetically, not in table order.
				Returnvalue.Sort()
			End If
			Columns = Returnvalue
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function


	Public Function GetData() As DataTable
		' Returns Nothing outright when the industrial capability flag is off.
		If _ProductCapabilities_Industrial = False Then Return Nothing
		'---- If no data or it needs to be refreshed

		If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh = True Then
			' The cache is consulted only when nothing is loaded yet, caching is on and continuous
			' refresh is on. A cache hit counts as fresh and clears the refresh flag, so no server
			' call follows.
			Dim ReadCache As New Cache
			Dim Dt As DataTable = ReadCache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
			If Dt IsNot Nothing Then
				_Data = Dt
				_NeedsRefresh = False
			End If
		End If
		' The lock keeps a timer-driven OpenData from running at the same time. Rows are
		' randomized again on every reload here, as OpenData holds back its NewData event while
		' Randomize is on and RandomizeRows raises it.
		If _Data Is Nothing Or _NeedsRefresh = True Then
			SyncLock _OpenDataLock
			OpenData()
			If _Randomize = True Then RandomizeRows()
			End SyncLock
		End If
		Return _Data
	End Function

	Public Sub Refresh(ByVal Forced As Boolean)
		' The flag is not cleared here, so a change flagged earlier by a property setter still
		' causes a reload even when the call is not forced and the interval has not passed.
		If Forced = True Then
			' A forced call always reloads. Otherwise the reload happens only with continuous
			' refresh on and once the rate has passed since the last load. For example, with a
			' rate of 5, a last load at 12:00:00 UTC and a call at 12:00:06, 12:00:05 is earlier
			' than now, so the data reloads.
			_NeedsRefresh = True
		Else
			If _ContinuousRefresh = True Then
				If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
					_NeedsRefresh = True
				End If
			End If
		End If
		GetData()
	End Sub

	Public Sub RandomizeRows()
		Try
			' Replaces the held table with a shuffled one and raises NewData with it. A failure is
			' only logged, and the unshuffled table stays.
			If _Randomize = True AndAlso _Data IsNot Nothing Then
				_Data = RandomizeDataTable(_Data)
				RaiseEvent NewData(_Data)
			End If
		Catch ex As Exception
			LogMessageToFile("Randomize rows failed: " & ex.Message)
		End Try
	End Sub

	Public Sub OpenData()

		RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging)
		SyncLock _OpenDataLock
		For Counter As Integer = 1 To ccRetries
			Try
				' The quiet period applies only once some data is held, so the first load always
				' happens. Times are minutes after midnight in local time. When the end is before
				' the begin, the period crosses midnight. For example, begin 1320 (22:00) and end
				' 360 (06:00) give end 1800, and at 02:00 now is 120, below 1320, so it becomes
				' 1560. That lies between 1320 and 1800, so the load is skipped.
				If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
					Dim NowHour As Double = Now.Hour * 60 + Now.Minute
					Dim BeginTime As Double = DoNotRefreshBetweenBegin
					Dim EndTime As Double = DoNotRefreshBetweenEnd
					If EndTime < BeginTime Then
						EndTime = EndTime + (24 * 60)
						If NowHour < BeginTime Then NowHour = NowHour + (24 * 60)
					End If
					If BeginTime <= NowHour And NowHour <= EndTime Then
						LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
						' Leaving here releases the lock and keeps the refresh flag and the last
						' refresh time unchanged, so later calls keep retrying until the period
						' ends.
						Exit Sub
					End If
				End If

				' connect to the server if we are not connected.
				If m_session Is Nothing Then
					' The session, subscription and monitored item are each built only when
					' missing and are then reused across loads. Changing Server, Path or Attribute
					' later does not rebuild them.
					m_session = Me.Connect()
				End If

				If m_subscription Is Nothing Then
					m_subscription = New Subscription(m_session.DefaultSubscription)

					m_subscription.PublishingEnabled = True
					' Publishing follows the refresh rate, e.g. 5 seconds gives 5000 ms. The
					' subscription is registered with the session before Create, which creates it
					' on the server.
					m_subscription.PublishingInterval = CInt(_RefreshRate * 1000)
					m_subscription.KeepAliveCount = 10
					m_subscription.LifetimeCount = 10
					m_subscription.MaxNotificationsPerPublish = 1000
					m_subscription.Priority = 100

					m_session.AddSubscription(m_subscription)

					m_subscription.Create()
				End If

				If m_monitoredItem Is Nothing Then
					m_monitoredItem = New MonitoredItem(m_subscription.DefaultItem)

					' Path is the node id string of the monitored node. Attribute is only the
					' display name here, and the Value attribute is always monitored.
					m_monitoredItem.StartNodeId = Me.Path
					m_monitoredItem.AttributeId = Attributes.Value
					m_monitoredItem.DisplayName = Me.Attribute
					m_monitoredItem.MonitoringMode = MonitoringMode.Reporting
					m_monitoredItem.SamplingInterval = 1000
					m_monitoredItem.QueueSize = 0
					m_monitoredItem.DiscardOldest = True

					' Notifications arrive on the client library's threads and update the three
					' value fields without taking the lock.
					AddHandler m_monitoredItem.Notification, AddressOf MonitoredItem_Notification

					m_subscription.AddItem(m_monitoredItem)
					' The item must be added before ApplyChanges sends it to the server. The
					' handle is set from the client handle the item was given.
					m_monitoredItem.Handle = m_monitoredItem.ClientHandle.ToString()

					m_subscription.ApplyChanges()

					' A direct read seeds the value so the first table has data before any
					' notification arrives. The timestamp is the local time of this read, not the
					' server's timestamp. If the read finds nothing, the fields keep their
					' previous values.
					Dim temp As OPCRecord = Getvalue(m_session, Me.Path, Me.Attribute)
					If temp IsNot Nothing Then
						Me._opc_value = temp.Value
						Me._opc_timestamp = Now
						Me._opc_quality = temp.Quality
					End If

				End If

				LogMessageToFile("OpenData " & Me._Path & " - " & Me._Attribute)
				Dim OldData As DataTable = _Data
				' Builds a fresh table from the value fields. Only a table that DataTableModified
				' reports as different from the held one replaces it, is written to the cache and
				' raises NewData. An unchanged table leaves _NewData as it was.
				Dim NewData As DataTable = OpenDataWork(Server, UseSecurity, Path, Attribute)
				If DataTableModified(OldData, NewData) Then
					LogMessageToFile("OpenData " & ConnectionStringForLogging() & " New data detected.")
					_NewData = True
					_Data = NewData
					If _UseDataCaching = True Then
						Dim WriteCache As New Cache
						WriteCache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
					End If
					If _Randomize = False Then RaiseEvent NewData(_Data)
				Else
					LogMessageToFile("OpenData " & ConnectionStringForLogging() & " no updates found.")
				End If

				' Reached whether or not the data changed, so an unchanged result still counts as
				' a completed refresh for Refresh's interval check.
				_NeedsRefresh = False
				_LastRefresh = Now.ToUniversalTime

				Exit For
			Catch Ex As ThreadAbortException
				' A thread abort ends the attempt quietly, leaving the refresh flag set for the
				' next call.
				Exit For
			Catch ex As Exception
				If Counter = 1 Then
					Throw ex
				End If
				Threading.Thread.Sleep(25)
			End Try
		Next Counter
		End SyncLock
	End Sub

	''' <summary>
	''' Returns a table only when server, path and attribute are all non-empty and the monitored
	''' item exists. Otherwise it reaches the end and returns Nothing, and so does a thread abort.
	''' Other errors are rethrown with their message only.
	''' </summary>
	Private Function OpenDataWork(ByVal Server As String, ByVal UseSecurity As Boolean, ByVal Path As String, ByVal Attribute As String) As DataTable
		Try

			Dim Dt As New DataTable("OPCData")

			If If(Server, "") <> "" Then
				If If(Path, "") <> "" Then
					If If(Attribute, "") <> "" Then
						If Me.m_monitoredItem IsNot Nothing Then
							Dt.Columns.Add(New DataColumn("_Path", System.Type.GetType("System.String")))
							Dt.Columns.Add(New DataColumn("_Attribute", System.Type.GetType("System.String")))

							' The value column type follows the current value. The fields hold
							' formatted text, so "23.5" gives a Double column and a date-like
							' string gives a DateTime column. A later value of a different kind
							' changes the column type on the next load.
							If IsDate(_opc_value) Then
								Dt.Columns.Add(New DataColumn(Attribute, System.Type.GetType("System.DateTime")))
							ElseIf IsNumeric(_opc_value) Then
								Dt.Columns.Add(New DataColumn(Attribute, System.Type.GetType("System.Double")))
							Else
								Dt.Columns.Add(New DataColumn(Attribute, System.Type.GetType("System.String")))
							End If

							Dt.Columns.Add(New DataColumn("Timestamp", System.Type.GetType("System.DateTime")))
							Dt.Columns.Add(New DataColumn("Quality", System.Type.GetType("System.String")))

							Dim row As DataRow
							row = Dt.NewRow()
							row("_Path") = Path
							row("_Attribute") = Attribute

							' The column is named after the Attribute setting, so an attribute
							' equal to _Path, _Attribute, Timestamp or Quality would collide with
							' the fixed columns.
							row(Attribute) = Me._opc_value
							row("Timestamp") = Me._opc_timestamp
							row("Quality") = Me._opc_quality

							Dt.Rows.Add(row)

							' The steps run in a fixed order: text replacement, filter, sort, row
							' selection, column selection, row numbering, HTML and line feed
							' removal. Row numbers therefore count only the rows left after
							' filtering and selection.
							Dt = TextReplacements(Dt)
							If _FilterData = True Then Dt = FilterDataTable(_PresentationFilename, Dt, _FilterString, Me._Variables)
							If _SortData = True Then Dt = SortDataLocal(Dt, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
							If _SpecialRowSelection = True Then Dt = FilterSpecialRowSelection(Dt, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
							If _SpecialColumnSelection = True Then Dt = FilterSpecialColumnSelection(Dt, _ColumnSelection)

							If _AddRowNumbers Then Dt = AddRowNumber(Dt)
							If _RemoveHTML Then Dt = RemoveHTMLTags(Dt)
							If _RemoveLineFeeds Then Dt = RemoveLineFeedTags(Dt)
							' Marks all rows unchanged so the returned table carries no pending
							' row states.
							Dt.AcceptChanges()
							Return Dt
						End If
					End If
				End If
			End If

		Catch Ex As ThreadAbortException
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

	End Function

	Public Function TestConnection() As Boolean
		' Opens a full session with the current settings and closes it. It returns True on
		' success. Any connection failure propagates as an exception instead of returning False.
		Dim testSession As Session = Me.Connect()
		testSession.Close()
		Return True
	End Function

	' connect to the server.
	Private Function Connect() As Session

		' Blocks on the async configuration load and certificate check, so the caller's thread
		' waits. The certificate check does not suppress prompts and uses no minimum key size.
		Dim configFileName = modFunctions.OPCClientConfigFile

		' load the application configuration.
		Dim application As New ApplicationInstance
		application.ApplicationType = ApplicationType.Client

		Dim loadConfigTask = application.LoadApplicationConfiguration(configFileName, False)
		loadConfigTask.Wait()

		' check the application certificate.
		Dim checkCertificateTask = application.CheckApplicationInstanceCertificate(False, 0)
		checkCertificateTask.Wait()

		Dim config As ApplicationConfiguration = application.ApplicationConfiguration

		' get the endpoint by connecting to the server.
		Dim selectedEndpoint As EndpointDescription = CoreClientUtils.SelectEndpoint(Me.Server, Me.UseSecurity, 5000)

		' create the endpoint configuration (use the application configuration to provide default values).
		config.ApplicationName = "ValneRio-IOT-Client"
		Dim endpointConfig As EndpointConfiguration = EndpointConfiguration.Create(config)

		' create the endpoint.
		Dim endpoint As ConfiguredEndpoint = New ConfiguredEndpoint(Nothing, selectedEndpoint, endpointConfig)

		Dim preferredLocales As List(Of String) = New List(Of String)()
		' The only preferred locale requested is the current culture's name.
		preferredLocales.Add(System.Globalization.CultureInfo.CurrentCulture.Name)

		' build the user identity to use.
		Dim identity As New UserIdentity()

		' The identity has no user name or token given, so the session connects without user
		' credentials.
		Dim connectTask = Me.ConnectOPC(Me.Server, Me.UseSecurity, 5000, config, identity, preferredLocales)
		' ConnectOPC logs errors and rethrows them, so a failed connect surfaces here with the
		' original exception.
		Dim sessionTemp As Session = connectTask.GetAwaiter().GetResult()

		Dim Count As Integer = sessionTemp.SubscriptionCount

		Return sessionTemp

	End Function
	''' <summary>
	''' Logs the error and rethrows it; the inner exception is logged too when present.
	''' </summary>
	Private Async Function ConnectOPC(serverUrl As String, usSecure As Boolean, timeOut As Integer, config As ApplicationConfiguration, identity As UserIdentity, locales As List(Of String)) As Task(Of Session)
		Try

			' The session name is the product name and the requested session timeout is 60000 ms.
			' The two flags passed are updateBeforeConnect, off, and checkDomain, on.
			Dim selectedEndpoint As EndpointDescription = CoreClientUtils.SelectEndpoint(serverUrl, usSecure, timeOut)
			Dim endpointConfig As EndpointConfiguration = EndpointConfiguration.Create(config)
			Dim endpoint As ConfiguredEndpoint = New ConfiguredEndpoint(Nothing, selectedEndpoint, endpointConfig)

			Return Await Session.Create(config, endpoint, False, True, My.Application.Info.ProductName, 60000, identity, locales)

		Catch ex As Exception
			' Inner exception details go to the log before the outer message, which helps because
			' the connect errors that come out of the library are often wrapped.
			If ex.InnerException IsNot Nothing Then
				modFunctions.LogMessageToFile("OPC Connect error: " & ex.InnerException.ToString)
			End If

			modFunctions.LogMessageToFile("OPC Connect error: " & ex.Message)
			Throw

		End Try
	End Function

	''' <summary>
	''' Runs on a thread-pool thread; OpenData takes a lock so it does not overlap with calls from
	''' the presentation thread.
	''' </summary>
	Private Sub _tmrRefresh_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
		Try
			' Takes the shared lock so a timer refresh cannot overlap GetData.
			SyncLock _OpenDataLock
				Dim OldData As DataTable = _Data
				' Calling OpenData directly skips GetData's capability check, cache read and
				' refresh-flag test, so every timer tick contacts the server unless the quiet
				' period applies.
				OpenData()
				' OpenData leaves NewData to RandomizeRows when Randomize is on.
				If _Randomize AndAlso OldData IsNot _Data Then RandomizeRows()
			End SyncLock
		Catch ex As Exception
			' Rethrows with the message only, and the Finally block still runs.
			Throw New Exception(ex.Message)
		Finally
			'-- restart timer
			If _tmrRefresh IsNot Nothing Then
				' The timer is restarted only while AutoRefresh is on, so Dispose or disabling
				' AutoRefresh prevents it from being rearmed after a tick in progress.
				If _AutoRefresh Then _tmrRefresh.Start()
			End If
		End Try
	End Sub

	''' <summary>
	''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
	''' </summary>
	Public Sub Dispose()
		' Cleared before the timer is disposed so a handler running at that moment sees
		' AutoRefresh off and does not restart the timer.
		_AutoRefresh = False
		If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
	End Sub

	Public Sub ResetNewData()
		_NewData = False
	End Sub
	Public Function HasNewData() As Boolean
		Return _NewData
	End Function

	' browse the node.
	Public Shared Function Browse(session As Session, nodesToBrowse As BrowseDescriptionCollection, throwOnError As Boolean) As ReferenceDescriptionCollection
		Try

			Dim references As ReferenceDescriptionCollection = New ReferenceDescriptionCollection()
			Dim unprocessedOperations As BrowseDescriptionCollection = New BrowseDescriptionCollection()

			While nodesToBrowse.Count > 0

				Dim results As BrowseResultCollection = Nothing
				Dim diagnosticInfos As DiagnosticInfoCollection = Nothing

				' No view and a result limit of 0, so the server chooses how many references to
				' return per node before handing back a continuation point.
				session.Browse(Nothing, Nothing, 0, nodesToBrowse, results, diagnosticInfos)

				ClientBase.ValidateResponse(results, nodesToBrowse)
				ClientBase.ValidateDiagnosticInfos(diagnosticInfos, nodesToBrowse)

				Dim continuationPoints As ByteStringCollection = New ByteStringCollection()

				' check for error.
				For ii As Integer = 0 To nodesToBrowse.Count - 1

					' check for errors.
					If StatusCode.IsBad(results(ii).StatusCode) Then

						' this error indicates that the server does not have enough simultaneously active 
						' continuation points. This request will need to be issued again.
						If results(ii).StatusCode = StatusCodes.BadNoContinuationPoints Then
							' Only this status is retried. Other bad statuses drop that node
							' silently.
							unprocessedOperations.Add(nodesToBrowse(ii))
						End If

						Continue For
					End If

					' check if all references have been fetched.
					If results(ii).References.Count = 0 Then
						Continue For
					End If

					' save results.
					references.AddRange(results(ii).References)

					' check for continuation point.
					If results(ii).ContinuationPoint IsNot Nothing Then
						continuationPoints.Add(results(ii).ContinuationPoint)
					End If
				Next

				' process continuation points.
				Dim previousList As ByteStringCollection = New ByteStringCollection()

				While continuationPoints.Count > 0

					' continue browse operation.
					session.BrowseNext(Nothing, False, continuationPoints, results, diagnosticInfos)

					ClientBase.ValidateResponse(results, continuationPoints)
					ClientBase.ValidateDiagnosticInfos(diagnosticInfos, continuationPoints)

					' check for error.
					For ii As Integer = 0 To continuationPoints.Count - 1

						' check for errors.
						If StatusCode.IsBad(results(ii).StatusCode) Then
							Continue For
						End If

						' check if all references have been fetched.
						If results(ii).References.Count = 0 Then
							Continue For
						End If

						' save results.
						references.AddRange(results(ii).References)

						' check for continuation point.
						If results(ii).ContinuationPoint IsNot Nothing Then
							previousList.Add(results(ii).ContinuationPoint)
						End If
					Next

					' check if browsing must be continued.
					continuationPoints = previousList
					previousList = New ByteStringCollection()
				End While

				nodesToBrowse = unprocessedOperations
				unprocessedOperations = New BrowseDescriptionCollection()
			End While

			Return references

		Catch ex As Exception
			If throwOnError Then
				Throw New ServiceResultException(ex, StatusCodes.BadUnexpectedError)
			End If
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads every standard attribute of the node plus the values of its HasProperty children in
	''' one request. It returns the first entry whose name equals Attribute. Attribute entries are
	''' matched by browse name, e.g. "Value", and properties by the formatted text of their
	''' reference. A bad status gives a record whose Value is the status text. No match or an error
	''' gives Nothing, with a message box shown first on error when enabled.
	''' </summary>
	Private Function Getvalue(ByVal m_session As Session, ByVal sourceId As NodeId, ByVal Attribute As String) As OPCRecord

		Try


			Dim nodesToRead As ReadValueIdCollection = New ReadValueIdCollection()

			' attributes to read for variables.
			For ii As UInt32 = Attributes.NodeClass To Attributes.UserExecutable

				Dim nodeToRead As ReadValueId = New ReadValueId()
				nodeToRead.NodeId = sourceId
				nodeToRead.AttributeId = ii
				nodesToRead.Add(nodeToRead)
			Next

			' Entries below this index are attribute reads and the rest are property reads, so
			' index ii minus previousCount maps a property result back to its browse reference.
			Dim previousCount As Integer = nodesToRead.Count

			Dim nodeToBrowse As BrowseDescription = New BrowseDescription()
			nodeToBrowse.NodeId = sourceId
			nodeToBrowse.BrowseDirection = BrowseDirection.Forward
			nodeToBrowse.ReferenceTypeId = ReferenceTypeIds.HasProperty
			nodeToBrowse.IncludeSubtypes = True
			nodeToBrowse.NodeClassMask = 0
			nodeToBrowse.ResultMask = CUInt(BrowseResultMask.All)

			Dim nodesToBrowse As BrowseDescriptionCollection = New BrowseDescriptionCollection()
			nodesToBrowse.Add(nodeToBrowse)

			' Property browsing uses the non-throwing mode, so a failed browse makes the whole
			' lookup return Nothing even though the attribute reads could have succeeded.
			Dim response As ReferenceDescriptionCollection = Browse(m_session, nodesToBrowse, False)

			' do nothing if the browse failed.
			If response Is Nothing Then
				Return Nothing
			End If

			' add nodes to read.
			For ii As Integer = 0 To response.Count - 1

				' ignore remote properties - not supported by SDK.
				If Not response(ii).NodeId.IsAbsolute Then

					Dim nodeToRead As ReadValueId = New ReadValueId()
					nodeToRead.NodeId = CType(response(ii).NodeId, NodeId)
					nodeToRead.AttributeId = Attributes.Value

					nodesToRead.Add(nodeToRead)
				End If
			Next

			' read all values.
			Dim values As DataValueCollection = Nothing
			Dim diagnosticInfos As DiagnosticInfoCollection = Nothing

			' No timestamps are requested. The timestamps copied below come from whatever the
			' returned values carry.
			m_session.Read(Nothing, 0, TimestampsToReturn.Neither, nodesToRead, values, diagnosticInfos)
			ClientBase.ValidateResponse(values, nodesToRead)
			ClientBase.ValidateDiagnosticInfos(diagnosticInfos, nodesToRead)

			' process results.
			For ii As Integer = 0 To values.Count - 1

				Dim result As String = Nothing
				Dim record As New OPCRecord
				record.Value = Nothing


				' process attribute value.
				If ii < previousCount Then

					' ignore attributes which are invalid for the node.
					If values(ii).StatusCode = StatusCodes.BadAttributeIdInvalid Then
						Continue For
					End If

					' get the name of the attribute.
					Dim attributeName As String = Attributes.GetBrowseName(nodesToRead(ii).AttributeId)

					If attributeName <> Attribute Then
						Continue For
					End If

					' For a bad status only the status text is returned as the value, and Quality
					' and the timestamps stay unset.
					If StatusCode.IsBad(values(ii).StatusCode) Then
						result = Utils.Format("{0}", Attributes.GetDataTypeId(nodesToRead(ii).AttributeId))
						record.Value = Utils.Format("{0}", values(ii).StatusCode)
						Return record
					End If

					' display the value.
					Dim valueTypeInfo As TypeInfo = TypeInfo.Construct(values(ii).Value)

					result = valueTypeInfo.BuiltInType.ToString()

					If valueTypeInfo.ValueRank >= 0 Then
						result += "[]"
					End If

					' Value, quality and both timestamps are stored as formatted text, and the
					' timestamps are parsed back into dates with CDate. That parse depends on the
					' current culture reading the formatted text.
					record.Value = Utils.Format("{0}", values(ii).Value)
					record.Quality = Utils.Format("{0}", values(ii).StatusCode)
					record.ServerTimestamp = CDate(Utils.Format("{0}", values(ii).ServerTimestamp))
					record.SourceTimestamp = CDate(Utils.Format("{0}", values(ii).SourceTimestamp))

					Return record
				Else
					' process property value.
					Dim propertyName As String = Utils.Format("{0}", response(ii - previousCount))

					' ignore attributes which are invalid for the node.
					If values(ii).StatusCode = StatusCodes.BadNodeIdUnknown Then
						Continue For
					End If

					If propertyName = Attribute Then

						Dim datatype As String
						If StatusCode.IsBad(values(ii).StatusCode) Then
							datatype = String.Empty
							record.Value = Utils.Format("{0}", values(ii).StatusCode)
						Else
							Dim valueTypeInfo As TypeInfo = TypeInfo.Construct(values(ii).Value)

							datatype = valueTypeInfo.BuiltInType.ToString()

							If valueTypeInfo.ValueRank >= 0 Then
								datatype += "[]"
							End If

							record.Value = Utils.Format("{0}", values(ii).Value)
							record.Quality = Utils.Format("{0}", values(ii).StatusCode)
							record.ServerTimestamp = CDate(Utils.Format("{0}", values(ii).ServerTimestamp))
							record.SourceTimestamp = CDate(Utils.Format("{0}", values(ii).SourceTimestamp))
						End If
						Return record
					End If
				End If

			Next

		Catch ex As Exception
			If _ProductCapabilities_ShowMessageBox = True Then MsgBox("Error: " & ex.Message, vbExclamation, "DataPoint Standard")
		End Try

	End Function

	''' <summary>
	''' Runs for every data change of the monitored item and overwrites the shared value fields with
	''' formatted text and a local source timestamp. It ignores calls without a session or with
	''' another kind of notification, and it discards any exception.
	''' </summary>
	Private Sub MonitoredItem_Notification(item As MonitoredItem, e As MonitoredItemNotificationEventArgs)
		Try
			If (Me.m_session Is Nothing) Then
				Return
			End If

			' find the matching value.
			Dim notification As MonitoredItemNotification = TryCast(e.NotificationValue, MonitoredItemNotification)

			If (notification Is Nothing) Then
				Return
			End If

			Me._opc_value = Utils.Format("{0}", notification.Value.WrappedValue)
			Me._opc_quality = Utils.Format("{0}", notification.Value.StatusCode)
			Me._opc_timestamp = notification.Value.SourceTimestamp.ToLocalTime

		Catch e1 As Exception
		End Try
	End Sub

	''' <summary>
	''' Plain holder for one read result. Getvalue fills it, and OpenData copies its Value and
	''' Quality into the shared fields.
	''' </summary>
	Public Class OPCRecord
		Public Value As Object
		Public ServerTimestamp As Date
		Public SourceTimestamp As Date
		Public Quality As String
	End Class

End Class
End Namespace
