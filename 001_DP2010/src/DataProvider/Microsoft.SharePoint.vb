' Connects a presentation to a SharePoint list, holds the connection and table-shaping settings,
' and loads the list into a DataTable that callers read through GetData. Settings travel as one
' line-feed separated string through TagString, and the setters of the fetch and shaping settings
' set _NeedsRefresh so the next GetData reloads. GetData, Refresh and the refresh timer lead into
' OpenData, which honours the quiet-time window and hands off to OpenDataWork. That method reads
' the list through an SQL-style provider with NTLM when SharePointOnline is off, or through the
' client object model when it is on, then filters, sorts, selects and cleans the table; only the
' online path also downloads images to a temp folder. GetData and OpenData share _OpenDataLock, so
' a timer tick and a caller never load at once, and a changed table is cached and announced
' through NewData.
Imports System.Data.CData.SharePoint
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Utilities
Imports Microsoft.SharePoint.Client.Taxonomy
Imports System.Security
Imports System.Timers
Imports System.Data.SqlClient
Imports System.IO

Namespace DataProvider

Public Class MicrosoftSharePoint
    ''' <summary>
    ''' Taken from field 0 of the string given to the TagString setter and used only as one of the
    ''' keys for the cache read in GetData and the cache write in OpenData.
    ''' </summary>
    Private _QueryID As String
    ''' <summary>
    ''' Filled lazily by the GUID getter or restored from the tag string; together with the
    ''' presentation filename and _QueryID it keys the cache entry.
    ''' </summary>
    Private _GUID As String

#Region " Events "
    Public Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised with the current table by OpenData when it replaces the table and Randomize is off,
    ''' and by RandomizeRows after each shuffle, so with Randomize on, handlers only ever receive
    ''' the shuffled table.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

#End Region

#Region " Attributes "

    ''' <summary>
    ''' The retry loop in OpenData runs ccRetries times; with 1 the first failure already equals
    ''' ccRetries and is rethrown, so the 25 ms pause between attempts is reached only with a larger
    ''' value.
    ''' </summary>
    Const ccRetries = 1
    ''' <summary>
    ''' Set by Refresh and by the setters of the fetch and shaping settings; cleared by a cache hit
    ''' in GetData and by a completed OpenData, but not when OpenData leaves early inside the
    ''' quiet-time window.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Held in UTC by OpenData; the early initial value makes the first non-forced Refresh with
    ''' continuous refresh always due.
    ''' </summary>
    Private _LastRefresh As Date = #1/1/2000#
    ''' <summary>
    ''' Set by OpenData when a changed table arrives and cleared only by ResetNewData, so HasNewData
    ''' stays true until a caller acknowledges it.
    ''' </summary>
    Private _NewData As Boolean = False
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    ''' <summary>
    ''' Handed to the DataConnection built in DataObjects; its FullName also seeds
    ''' _PresentationFilename in the constructor.
    ''' </summary>
    Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds. Refresh adds it to _LastRefresh, and AutoRefresh multiplies it by 1000 for the
    ''' timer interval, so 60 gives 60000 ms.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    ''' <summary>
    ''' The current table; Nothing until the first load or cache hit, then replaced only by a
    ''' changed load in OpenData or by RandomizeRows.
    ''' </summary>
    Private _Data As DataTable
    Private _QueryName As String = ""
    Private _Server As String = ""
    Private _Username As String = ""
    Private _Password As String = ""
    ''' <summary>
    ''' True selects the client object model path in DataObjects and OpenDataWork; False selects the
    ''' provider path with NTLM.
    ''' </summary>
    Private _SharePointOnline As Boolean = True
    Private _List As String = ""
    ''' <summary>
    ''' Written to the log by OpenData, while the query OpenDataWork sends is built from _List.
    ''' </summary>
    Private _SQL As String = ""
    ''' <summary>
    ''' Row cap applied while converting client object model items; 0 or less leaves the cap at
    ''' 999999999, so all returned items are kept.
    ''' </summary>
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes since local midnight, e.g. 22:00 is 1320; OpenData compares it with the current
    ''' local time.
    ''' </summary>
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean = False
    Private _RemoveLineFeeds As Boolean = False
    ''' <summary>
    ''' The sort flag and the three column and direction pairs below go together to SortDataLocal in
    ''' OpenDataWork.
    ''' </summary>
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    ''' <summary>
    ''' Start position and row count go to FilterSpecialRowSelection, which runs after filtering and
    ''' sorting, so they count rows of the already filtered and sorted table.
    ''' </summary>
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String
    ''' <summary>
    ''' Seconds; used directly as the provider command timeout and multiplied by 1000 for
    ''' ClientContext.RequestTimeout, and the QueryTimeOut getter turns 0 into 30.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    ''' <summary>
    ''' Set only by the constructor; enables the cache read in GetData and the cache write in
    ''' OpenData.
    ''' </summary>
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable with the filter string.
    ''' </summary>
    Private _Variables As Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' Taken by both GetData and OpenData. Monitor locks are re-entrant on the same thread, so
    ''' GetData can call OpenData while already holding it, while a timer tick on another thread
    ''' waits until the caller's load has finished.
    ''' </summary>
    Private ReadOnly _OpenDataLock As New Object

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on _tmrRefresh_Elapsed binds to whichever timer
    ''' object the field holds; assigning a new timer in AutoRefresh moves the handler to it.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer

#End Region

#Region " Constructor/Destructor "
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Without a presentation the filename stays empty, which then becomes part of the cache key. A
    ''' non-empty Tag goes through the TagString setter, so the stored settings are in place before
    ''' the first GetData.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)
        If Not Presentation Is Nothing Then _PresentationFilename = Presentation.FullName

        _Presentation = Presentation
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        If Tag <> "" Then Me.TagString = Tag
    End Sub
#End Region

#Region "Properties"
    Public Property Variables As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    ''' <summary>
    ''' Joins 33 settings with line feeds. CInt writes True as -1 and False as 0, and the VB
    ''' string-to-Boolean conversion in the setter reads those back. Reading GUID here creates the
    ''' id if none exists yet, so serializing fixes the cache key.
    ''' </summary>
    Public Property TagString() As String
        Get
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _Server & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & _List & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & CInt(_SharePointOnline) & vbLf & Me.GUID & vbLf & CInt(_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Value As String)
            ' The setter expects field 0 to be the query id, ignores fields 1 to 4, and reads the
            ' 33 settings from field 5 in the same order the getter writes them. Each read is
            ' guarded by the upper bound, so a shorter string leaves the later settings untouched:
            ' with 10 fields (upper bound 9) only ContinuousRefresh, RefreshRate, QueryName,
            ' Server and Username are set.
            Dim s() As String = Split(Value, vbLf)
            _QueryID = s(0)

            ' Starts at 4 because each line increments before reading, making index 5 the first
            ' setting.
            Dim i As Integer = 4
            ' Implicit conversions from String run here; a field that is not a number or Boolean
            ' text throws InvalidCastException, and the settings already read keep their new
            ' values.
            i += 1 : If s.GetUpperBound(0) >= i Then _ContinuousRefresh = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _RefreshRate = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _QueryName = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _Server = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _Username = s(i)
            ' The stored field passes through the same EncryptString call the getter uses before
            ' it lands in _Password.
            i += 1 : If s.GetUpperBound(0) >= i Then _Password = EncryptString(s(i))
            i += 1 : If s.GetUpperBound(0) >= i Then _List = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _AddRowNumbers = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _DoNotRefreshBetween = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _DoNotRefreshBetweenBegin = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _DoNotRefreshBetweenEnd = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _RemoveHTML = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortData = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortColumn1 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortColumn2 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortColumn3 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortAD1 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortAD2 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SortAD3 = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SpecialRowSelection = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _RowSelectionStartPosition = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _RowSelectionNumberOfRows = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _RemoveLineFeeds = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _FilterData = s(i)
            ' Pairs with EncodeSQLOneLine in the getter.
            i += 1 : If s.GetUpperBound(0) >= i Then _FilterString = DecodeSQLOneLine(s(i))
            i += 1 : If s.GetUpperBound(0) >= i Then _QueryTimeout = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _ServerSideFirstRows = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SharePointOnline = s(i)
            ' Restoring the id lets GetData find the cache entry that OpenData wrote under it in
            ' an earlier session.
            i += 1 : If s.GetUpperBound(0) >= i Then Me._GUID = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _SpecialColumnSelection = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _ColumnSelection = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _ColumnsRightToLeft = s(i)
            i += 1 : If s.GetUpperBound(0) >= i Then _Randomize = s(i)
        End Set
    End Property
    ''' <summary>
    ''' The first read creates a new Guid string and keeps it; later reads, the TagString getter and
    ''' the cache calls all see the same value.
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
    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the flag means the next GetData or Refresh reloads; QueryName,
            ' PresentationFilename, GUID, Variables and AutoRefresh are the setters that do not
            ' set it.
            _ContinuousRefresh = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal Value As Double)
            ' A running timer keeps its interval; the new rate reaches the timer only when
            ' AutoRefresh is next set to True.
            _RefreshRate = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            ' True throws away any old timer and starts a new one at RefreshRate seconds;
            ' Timer.Interval rejects values of 0 or less, so a RefreshRate of 0 makes this setter
            ' throw. False only stops the timer, and the Finally in the Elapsed handler then no
            ' longer restarts it.
            _AutoRefresh = Value
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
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
        Set(ByVal Value As String)
            _Server = Value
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
    Public Property SharePointOnline() As Boolean
        Get
            Return _SharePointOnline
        End Get
        Set(ByVal Value As Boolean)
            _SharePointOnline = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property List() As String
        Get
            Return _List
        End Get
        Set(ByVal Value As String)
            _List = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal Value As String)
            _SQL = Value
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

    ''' <summary>
    ''' The getter turns 0 into 30 and writes that back; negative values pass through unchanged.
    ''' </summary>
    Public Property QueryTimeOut() As Integer
        Get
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
        Set(ByVal value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Carries the password in plain text; the logging variant below replaces it with a marker and
    ''' is what OpenData writes to LogDebug and the log file.
    ''' </summary>
    Public Function ConnectionString() As String
        Return "Data Source=" & Me.Server & ";User=" & Me.Username & ";Password=" & Me.Password & ";"
    End Function
    Public Function ConnectionStringForLogging() As String
        Return "Data Source=" & Me.Server & ";User=" & Me.Username & ";Password=###REMOVED###;"
    End Function
    ''' <summary>
    ''' True only when server, user name and password are all non-empty, three of the four values
    ''' OpenDataWork needs before it connects.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If _Server IsNot Nothing AndAlso _Server.Length > 0 And Username.Length > 0 And Password.Length > 0 Then Return True Else Return False
    End Function

#End Region

#Region " MicrosoftSharePoint"
    ''' <summary>
    ''' Returns the titles of the site's lists in the order the server returns them. The provider
    ''' path selects from the Lists table, while the online path loads only Title and Id of each
    ''' list. Any failure is rethrown as a plain Exception carrying only the message, so callers
    ''' lose the original type.
    ''' </summary>
    Public Function DataObjects() As List(Of String)
        Try
            Dim listTables As New List(Of String)
            Dim ds As New DataSet()


            Dim DC As New DP2010.DataServer.DataConnection(_Presentation, -1, "", enumConnectionLevel.Connection, -1)
            DC.Type = enumConnectionTypes.MicrosoftSharePoint

            Dim sp = DC.MicrosoftSharePoint
            DC.MicrosoftSharePoint.Server = Server
            DC.MicrosoftSharePoint.Username = Username
            DC.MicrosoftSharePoint.Password = Password
            DC.MicrosoftSharePoint.SharePointOnline = SharePointOnline


            If Not SharePointOnline Then
                ' Uses the current user name and password with NTLM; the edition suffix depends on
                ' SharePointOnline.
                Dim connString As String = "User=" & Me.Username & ";Password=" & Me.Password & ";Auth Scheme=NTLM;URL=" & Server
                If SharePointOnline Then
                    connString &= ";Share Point Edition=SharePoint Online;"
                Else
                    connString &= ";Share Point Edition=SharePoint On-Premise;"
                End If

                LogMessageToFile("Logging on to sharepoint")

                ' Using disposes the connection once the reader loop ends, also when Read throws.
                Using connection As New SharePointConnection(connString)
                    connection.RuntimeLicense = "YOUR_CDATA_SHAREPOINT_RUNTIME_LICENSE"

                    Dim splistsCommand As New SharePointCommand("SELECT * FROM Lists", connection)
                    splistsCommand.CommandTimeout = QueryTimeOut
                    Dim oDataReader As SharePointDataReader = splistsCommand.ExecuteReader()

                    Do While oDataReader.Read
                        LogMessageToFile("Object seen: " & oDataReader("Title"))
                        listTables.Add(oDataReader("Title"))
                    Loop
                End Using
            Else
                ' SharePointOnlineCredentials takes a SecureString, so the password is copied into
                ' one character by character.
                Dim ctx As New ClientContext(Me.Server)
                Dim securePassword As New SecureString()

                For Each c As Char In Me.Password.ToCharArray()
                    securePassword.AppendChar(c)
                Next

                ctx.Credentials = New SharePointOnlineCredentials(Me.Username, securePassword)
                Dim sp_lists As ListCollection = ctx.Web.Lists
                ' LoadQuery with Include asks only for Title and Id; results stays empty until
                ' ExecuteQuery sends the batch, so the loop must come after that call.
                Dim results As IEnumerable(Of List) = ctx.LoadQuery(sp_lists.Include(Function(splist) splist.Title, Function(splist) splist.Id))

                LogMessageToFile("SP: execute list query")
                ' RequestTimeout is in milliseconds while QueryTimeOut is in seconds: 30 becomes
                ' 30000.
                ctx.RequestTimeout = Me.QueryTimeOut * 1000
                ctx.ExecuteQuery()
                LogMessageToFile("SP: execute list query done")

                For Each sp_list As List In results
                    LogMessageToFile("Object seen: " & sp_list.Title)
                    listTables.Add(sp_list.Title)
                Next
            End If

            Return listTables
        Catch ex As System.Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads the table when none is held, calling OpenData directly so the cache in GetData is not
    ''' consulted, and returns the column names sorted alphabetically; when the load yields no table
    ''' the list is empty.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim ColumnNames As New List(Of String)
            If _Data Is Nothing Then OpenData()
            If Me._Data IsNot Nothing Then
                For Each c As DataColumn In _Data.Columns
                    ColumnNames.Add(c.ColumnName)
                Next
                ColumnNames.Sort()
            End If
            Return ColumnNames
        Catch ex As System.Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' A cache read happens only for the first load, with caching on and continuous refresh; a hit
    ''' clears the flag so no server call follows. A load then runs when there is still no table or
    ''' a setting changed, and with Randomize on the new table is shuffled and announced by
    ''' RandomizeRows, since OpenData holds NewData back in that case.
    ''' </summary>
    Public Function GetData() As DataTable
        Dim C As Cache
        SyncLock _OpenDataLock

        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            C = New Cache
            Dim D As DataTable = C.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If D IsNot Nothing Then
                _Data = D
                _NeedsRefresh = False
            End If
        End If

        ' Or ensures a missing table loads even when nothing was flagged.
        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            ' Shuffles after every load here, changed or not; the timer path shuffles only a
            ' replaced table.
            If _Randomize Then RandomizeRows()
        End If

        Return _Data
        End SyncLock
    End Function
    ''' <summary>
    ''' Forced always reloads. Otherwise, with continuous refresh, a load is due once the rate has
    ''' passed since _LastRefresh in UTC: last load at 10:00:00 with rate 60 reloads from 10:01:00
    ''' on. Without continuous refresh only a flagged change or a missing table reloads.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced Then
            _NeedsRefresh = True
        ElseIf _ContinuousRefresh Then
            If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then _NeedsRefresh = True
        End If
        GetData()
    End Sub
    ''' <summary>
    ''' Shuffles the held table and announces it; a failure is only logged, leaving _Data as it was
    ''' and no event raised.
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
    ''' Loads the table under _OpenDataLock. The quiet-time window is checked only when a table
    ''' already exists, so a first load always runs. Exit Sub inside SyncLock still releases the
    ''' lock, and because _NeedsRefresh is left set then, the next GetData tries again.
    ''' </summary>
    Public Sub OpenData()
        RaiseEvent LogDebug("OpenData " & Me.ConnectionStringForLogging())

        Dim RetryCount As Integer
        SyncLock _OpenDataLock
        For RetryCount = 1 To ccRetries
            Try
                If _DoNotRefreshBetween And _Data IsNot Nothing Then
                    ' Local time, unlike _LastRefresh which is kept in UTC.
                    Dim MinutesNow As Double = Now.Hour * 60 + Now.Minute
                    Dim MinutesBegin As Double = Me.DoNotRefreshBetweenBegin
                    Dim MinutesEnd As Double = Me.DoNotRefreshBetweenEnd
                    ' An end earlier than the begin is moved into the next day so the range stays
                    ' ascending, and so is a time before the begin: 02:00 in 22:00-06:00 is inside.
                    If MinutesEnd < MinutesBegin And MinutesNow < MinutesBegin Then MinutesNow += 1440
                    ' With a 22:00-06:00 window (1320 to 360, end moved to 1800), 23:00 stays 1380
                    ' and is inside, while 07:00 becomes 1860 and is outside.
                    If MinutesEnd < MinutesBegin Then MinutesEnd += 1440

                    ' Both ends are inclusive, so a window with equal begin and end blocks that
                    ' one minute.
                    If MinutesBegin <= MinutesNow And MinutesNow <= MinutesEnd Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        Exit Sub
                    End If
                End If


                LogMessageToFile("OpenData " & Me._SQL)
                ' The old table is kept for comparison; the new one replaces it only when
                ' DataTableModified reports a difference, and only then are the cache written and
                ' NewData raised.
                Dim OldTable As DataTable = _Data
                Dim NewTable As DataTable = Me.OpenDataWork(_Server, _Username, Password, _List)

                If DataTableModified(OldTable, NewTable) Then
                    LogMessageToFile("OpenData " & Me.ConnectionStringForLogging() & " New data detected.")
                    _NewData = True
                    _Data = NewTable

                    If _UseDataCaching Then
                        Dim C As New Cache
                        ' Uses the same key values as the read in GetData, so a later session with
                        ' caching and continuous refresh starts from this table.
                        C.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, the event is left to RandomizeRows so handlers receive
                    ' the shuffled table rather than this one.
                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & Me.ConnectionStringForLogging() & " no updates found.")
                End If

                ' Updated even when nothing changed, so the Refresh interval counts from the last
                ' check, not from the last change.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
            Catch threadTrouble As System.Threading.ThreadAbortException
                ' Ignore
            Catch ex As Exception
                If RetryCount = ccRetries Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25)
                End If
            End Try
        Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns Nothing when any of the four values is empty or when the online path finds no list
    ''' with that title. OpenData passes the values held by the properties, which the connection
    ''' code reads again through Me, so the checks and the connection agree.
    ''' </summary>
    Private Function OpenDataWork(ByVal Server As String, ByVal Username As String, ByVal Password As String, ByVal List As String) As DataTable
        Try
            Dim ds As New DataSet()
            Dim table As New DataTable()

            If Server = "" Then Return Nothing
            If Username = "" Then Return Nothing
            If Password = "" Then Return Nothing
            If List = "" Then Return Nothing

            LogMessageToFile("SP: Logging on")


            If Not SharePointOnline Then
                Dim connString As String = "User=" & Me.Username & ";Password=" & Me.Password & ";Auth Scheme=NTLM;URL=" & Server
                If SharePointOnline Then
                    connString &= ";Share Point Edition=SharePoint Online;"
                Else
                    connString &= ";Share Point Edition=SharePoint On-Premise;"
                End If

                Using connection As New SharePointConnection(connString)
                    connection.RuntimeLicense = "YOUR_CDATA_SHAREPOINT_RUNTIME_LICENSE"

                    ' The list name is bracket-quoted with each "]" doubled, so a name such as
                    ' Sales ]Q1 becomes [Sales ]]Q1] and stays one identifier.
                    Dim spCommand As New SharePointCommand("SELECT * FROM [" & List.Replace("]", "]]") & "]", connection)
                    spCommand.CommandTimeout = QueryTimeOut
                    spCommand.CommandType = CommandType.Text

                    Dim adapter = New SharePointDataAdapter(spCommand)
                    adapter.Fill(table)
                    LogMessageToFile("SP: convert to datatable done")

                    ' The shaping helpers take and return DataSets, so the table is wrapped in one
                    ' and read back from Tables(0) at the end.
                    ds.Tables.Add(table)

                    If ds.Tables.Count > 0 Then
                        ' Each step works on the previous step's output, so for example row
                        ' selection sees the already filtered and sorted rows.
                        ds = TextReplacements(ds)
                        If _FilterData Then ds = FilterDataTable(PresentationFilename, ds, FilterString, _Variables)
                        If _SortData Then ds = SortDataLocal(ds, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                        If _SpecialRowSelection Then ds = FilterSpecialRowSelection(ds, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                        If _SpecialColumnSelection Then table = FilterSpecialColumnSelection(table, _ColumnSelection)
                        If _AddRowNumbers Then ds = AddRowNumber(ds)
                        If _RemoveHTML Then ds = RemoveHTMLTags(ds)
                        If _RemoveLineFeeds Then ds = RemoveLineFeedTags(ds)
                        Return ds.Tables(0)
                    End If
                End Using
            Else
                ' Loads the titles and ids of all lists, then compares titles case-insensitively;
                ' the first match is loaded and returned.
                Dim ctx As New ClientContext(Me.Server)
                Dim securePassword As New SecureString()

                For Each c As Char In Me.Password.ToCharArray()
                    securePassword.AppendChar(c)
                Next

                ctx.Credentials = New SharePointOnlineCredentials(Me.Username, securePassword)

                Dim sp_lists As ListCollection = ctx.Web.Lists
                Dim results As IEnumerable(Of List) = ctx.LoadQuery(sp_lists.Include(Function(splist) splist.Title, Function(splist) splist.Id))
                Dim sp_list As List
                Dim id As System.Guid
                Dim items As Microsoft.SharePoint.Client.ListItemCollection


                LogMessageToFile("SP: execute list query")
                ctx.RequestTimeout = Me.QueryTimeOut * 1000
                ctx.ExecuteQuery()
                LogMessageToFile("SP: execute list query done")

                For Each sp_list In results
                    If sp_list.Title.ToLower = List.ToLower Then
                        id = sp_list.Id
                        Dim SharePointList As Microsoft.SharePoint.Client.List = ctx.Web.Lists.GetById(id)
                        ' The row cap comes later, during conversion, so every item this query
                        ' returns is downloaded first.
                        Dim q As New Microsoft.SharePoint.Client.CamlQuery
                        items = SharePointList.GetItems(q)

                        ctx.Load(items)
                        LogMessageToFile("SP: execute  query")
                        ctx.RequestTimeout = Me.QueryTimeOut * 1000
                        ctx.ExecuteQuery()
                        LogMessageToFile("SP: execute  query done")

                        ' The typed conversion is tried first; on any error the string-only
                        ' conversion runs, and if that fails too its exception reaches the outer
                        ' handler and is rethrown with only its message.
                        Try
                            table = ConvertSPListToDataTable(ctx, items)
                        Catch ex As Exception
                            Try
                                table = SimpleConvertSPListToDataTable(items)
                            Catch ex2 As Exception
                                Throw ex2
                            End Try
                        End Try
                        LogMessageToFile("SP: convert to datatable done")

                        ds.Tables.Add(table)

                        If ds.Tables.Count > 0 Then
                            ds = TextReplacements(ds)
                            If _FilterData Then ds = FilterDataTable(PresentationFilename, ds, FilterString, _Variables)
                            If _SortData Then ds = SortDataLocal(ds, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                            If _SpecialRowSelection Then ds = FilterSpecialRowSelection(ds, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                            If _SpecialColumnSelection Then ds = FilterSpecialColumnSelection(ds, _ColumnSelection)

                            ' Runs after the row and column steps, so only images of the kept rows
                            ' are fetched, and before HTML removal, so img tags are still in the
                            ' text. The context is disposed only afterwards because the downloads
                            ' use its credentials.
                            ds = GetImagesLocally(ctx, ds)
                            ctx.Dispose()

                            If _AddRowNumbers Then ds = AddRowNumber(ds)
                            If _RemoveHTML Then ds = RemoveHTMLTags(ds)
                            If _RemoveLineFeeds Then ds = RemoveLineFeedTags(ds)

                            ' Marks all rows unchanged before the table is handed back.
                            ds.AcceptChanges()

                            Return ds.Tables(0)
                        End If
                    End If
                Next
            End If

            Return Nothing
        Catch threadTrouble As System.Threading.ThreadAbortException
            ' Ignore
        Catch ex As System.Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' String-only fallback: column names come from the first item's fields and every column has
    ''' the default String type, so it needs at least one item.
    ''' </summary>
    Private Function SimpleConvertSPListToDataTable(ByVal listItems As ListItemCollection) As DataTable
        Dim table As New DataTable()
        Dim ColumnCount As Integer = 0

        For Each fieldname As String In listItems(0).FieldValues.Keys

            table.Columns.Add(fieldname)
            ColumnCount += 1

        Next

        ' With ServerSideFirstRows 100 the loop stops once 100 rows are in the table; 0 keeps the
        ' 999999999 cap.
        Dim MaxItems As Double = 999999999
        If _ServerSideFirstRows > 0 Then MaxItems = _ServerSideFirstRows

        For Each listItem As ListItem In listItems
            If table.Rows.Count >= MaxItems Then Exit For

            Dim dr As DataRow = table.NewRow()
            For Each keyValue As KeyValuePair(Of String, Object) In listItem.FieldValues
                If keyValue.Value IsNot Nothing Then

                    Dim colname = keyValue.Key
                    Dim coltype = keyValue.Value.GetType.FullName

                    ' Dispatch is on the full type name of the value: lookup and user values
                    ' become their display text, and several users are appended one after another
                    ' without a separator.
                    If coltype = "Microsoft.SharePoint.Client.FieldLookupValue" Then
                        dr(keyValue.Key) = DirectCast(keyValue.Value, FieldLookupValue).LookupValue
                    ElseIf coltype = "Microsoft.SharePoint.Client.FieldUserValue" Then
                        dr(keyValue.Key) = DirectCast(keyValue.Value, FieldUserValue).LookupValue
                    ElseIf coltype = "Microsoft.SharePoint.Client.FieldUserValue[]" Then
                        For Each i In CType(keyValue.Value, Microsoft.SharePoint.Client.FieldUserValue())
                            dr(keyValue.Key) += DirectCast(i, FieldLookupValue).LookupValue
                        Next
                    ElseIf coltype = "System.DateTime" Then
                        ' Keeps only the text before the first space of the culture-formatted
                        ' value, which for formats that put the date first drops the time of day.
                        If keyValue.Value.ToString.Length > 0 Then
                            Dim d() As String = keyValue.Value.ToString.Split(" ")
                            If d(0).Length > 0 Then dr(keyValue.Key) = d(0)
                        End If
                    Else
                        dr(keyValue.Key) = keyValue.Value
                    End If
                Else
                    dr(keyValue.Key) = Nothing
                End If

            Next
            table.Rows.Add(dr)
        Next

        Return table
    End Function


    ''' <summary>
    ''' Column types come from the first item's values: DateTime, Int32, Boolean, Double and Guid
    ''' keep their type, while lookups, user values, strings, other types and empty first values
    ''' become String columns. An empty collection yields a table with no columns and no rows.
    ''' </summary>
    Private Function ConvertSPListToDataTable(ByVal cc As ClientContext, ByVal listItems As ListItemCollection) As DataTable
        Dim table As New DataTable()
        Dim ListOfPictures As New List(Of String)

        If listItems.Count > 0 Then
            LogMessageToFile("SP: convert datatable, add columns")
            ' Only the first item defines the columns, so a value of a field missing from it fails
            ' to find its column; any exception here makes OpenDataWork fall back to the
            ' string-only conversion.
            For Each keyValue As KeyValuePair(Of String, Object) In listItems(0).FieldValues
                Dim colname = keyValue.Key
                If keyValue.Value Is Nothing Then
                    table.Columns.Add(colname)
                Else
                    Dim coltype = keyValue.Value.GetType.FullName
                    Select Case coltype
                        Case "System.DateTime"
                            table.Columns.Add(colname, Type.GetType("System.DateTime"))
                        Case "System.Int32"
                            table.Columns.Add(colname, Type.GetType("System.Int32"))
                        Case "System.Boolean"
                            table.Columns.Add(colname, Type.GetType("System.Boolean"))
                        Case "System.Double"
                            table.Columns.Add(colname, Type.GetType("System.Double"))
                        Case "System.Guid"
                            table.Columns.Add(colname, Type.GetType("System.Guid"))
                        Case "Microsoft.SharePoint.Client.FieldLookupValue"
                            table.Columns.Add(colname, Type.GetType("System.String"))
                        Case "Microsoft.SharePoint.Client.FieldUserValue"
                            table.Columns.Add(colname, Type.GetType("System.String"))
                        Case "System.String"
                            table.Columns.Add(colname, Type.GetType("System.String"))
                        Case Else
                            table.Columns.Add(colname)
                    End Select

                End If
            Next
            LogMessageToFile("SP: convert datatable, add rows")
            Dim MaxItems As Double = 999999999
            If _ServerSideFirstRows > 0 Then MaxItems = _ServerSideFirstRows

            ' With ServerSideFirstRows 0 or less the cap stays at 999999999.
            For Each listItem As ListItem In listItems
                If table.Rows.Count >= MaxItems Then Exit For

                Dim dr As DataRow = table.NewRow()
                For Each keyValue As KeyValuePair(Of String, Object) In listItem.FieldValues
                    If keyValue.Value IsNot Nothing Then

                        Dim colname = keyValue.Key
                        Dim coltype = keyValue.Value.GetType.FullName

                        If coltype = "Microsoft.SharePoint.Client.FieldLookupValue" Then
                            dr(keyValue.Key) = DirectCast(keyValue.Value, FieldLookupValue).LookupValue
                        ElseIf coltype = "Microsoft.SharePoint.Client.FieldUserValue" Then
                            dr(keyValue.Key) = DirectCast(keyValue.Value, FieldUserValue).LookupValue
                        ElseIf coltype = "Microsoft.SharePoint.Client.FieldUserValue[]" Then
                            For Each i In CType(keyValue.Value, Microsoft.SharePoint.Client.FieldUserValue())
                                dr(keyValue.Key) += DirectCast(i, FieldLookupValue).LookupValue
                            Next

                        ElseIf coltype = "System.DateTime" Then
                            If keyValue.Value.ToString.Length > 0 Then
                                dr(keyValue.Key) = CType(keyValue.Value, DateTime)
                            End If
                        ElseIf coltype = "Microsoft.SharePoint.Client.FieldUrlValue" Then
                            ' The value is late-bound, so .url reads the link's Url property at
                            ' run time.
                            dr(keyValue.Key) = keyValue.Value.url
                        Else

                            ' A value that does not fit the type chosen from the first item is
                            ' dropped silently, leaving that cell DBNull.
                            Try
                                dr(keyValue.Key) = keyValue.Value
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' Of the column types created above, Int32 and Double get 0 for an empty
                        ' value, so a blank number shows as 0; DateTime, Boolean, Guid and String
                        ' columns get DBNull.
                        Try
                            Select Case Type.GetTypeCode(table.Columns(keyValue.Key).DataType)
                                Case TypeCode.Byte : dr(keyValue.Key) = 0
                                Case TypeCode.SByte : dr(keyValue.Key) = 0
                                Case TypeCode.Int16 : dr(keyValue.Key) = 0
                                Case TypeCode.UInt16 : dr(keyValue.Key) = 0
                                Case TypeCode.Int32 : dr(keyValue.Key) = 0
                                Case TypeCode.UInt32 : dr(keyValue.Key) = 0
                                Case TypeCode.Int64 : dr(keyValue.Key) = 0
                                Case TypeCode.UInt64 : dr(keyValue.Key) = 0
                                Case TypeCode.Single : dr(keyValue.Key) = 0
                                Case TypeCode.Double : dr(keyValue.Key) = 0
                                Case TypeCode.Decimal : dr(keyValue.Key) = 0
                                Case Else : dr(keyValue.Key) = DBNull.Value
                            End Select
                        Catch ex As Exception

                        End Try
                    End If

                Next
                table.Rows.Add(dr)
            Next
        End If

        Return table
    End Function

    ''' <summary>
    ''' Walks every String cell of the first table and swaps picture references for local file
    ''' paths: FileRef cells are downloaded as they are, cells starting with an img tag have their
    ''' src values extracted, and http or https text containing .jpg or .png is cut after the
    ''' extension. ListOfPictures is shared by all calls of one pass, so a picture referenced by
    ''' several rows is downloaded once. A failed download leaves the cell as it was and is only
    ''' logged.
    ''' </summary>
    Private Function GetImagesLocally(ByVal cc As ClientContext, ByVal ds As DataSet) As DataSet
        Try

            LogMessageToFile("SP: GetImagesLocally ")
            Dim table = ds.Tables(0)
            Dim ListOfPictures As New List(Of String)

            For Each dr As DataRow In table.Rows
                For Each dc As DataColumn In table.Columns
                    If dc.DataType Is GetType(System.String) Then

                        If dc.ColumnName.ToLower = "fileref" Then
                            Try
                                If Not IsDBNull(dr(dc.ColumnName)) Then
                                    LogMessageToFile("SP: convert datatable, getimagelocally: " & dr(dc.ColumnName).ToString)
                                    dr(dc.ColumnName) = GetImageLocally(cc, ListOfPictures, dr(dc.ColumnName).ToString)
                                End If
                            Catch ex As Exception
                                LogMessageToFile("Failed to download url: " & dr(dc.ColumnName).ToString & ". Error: " & ex.Message)
                            End Try
                        Else
                            If dr(dc.ColumnName).ToString.ToLower.StartsWith("<img ") Then
                                ' Trace for <img alt="x" src="/p/a.png?w=1">: splitting on "<img",
                                ' ">" and spaces leaves src="/p/a.png?w=1", splitting on src=
                                ' leaves the quoted value, the quotes and the query are stripped
                                ' to /p/a.png, and the cell is set to that before the download
                                ' replaces it with a local path. Each img in one cell overwrites
                                ' the cell again, so the last one wins; an unquoted src keeps its
                                ' query.
                                For Each s1 As String In dr(dc.ColumnName).ToString.Split(New String() {"<img"}, StringSplitOptions.None)
                                    If s1.Contains("src=") Then
                                        For Each s2 As String In s1.Split(New String() {">"}, StringSplitOptions.None)
                                            If s2.Contains("src=") Then
                                                For Each s3 As String In s2.Split(New String() {" "}, StringSplitOptions.None)
                                                    If s3.StartsWith("src=") Then
                                                        For Each s4 As String In s3.Split(New String() {"src="}, StringSplitOptions.None)
                                                            If s4.Trim <> String.Empty Then
                                                                If s4.StartsWith("""") And s4.EndsWith("""") Then
                                                                    s4 = s4.Substring(1, s4.Length - 2)
                                                                    If s4.Contains("?") Then
                                                                        s4 = s4.Split("?")(0)
                                                                    End If
                                                                End If
                                                                dr(dc.ColumnName) = s4
                                                                Try
                                                                    LogMessageToFile("SP: convert datatable, getimagelocally: " & s4)
                                                                    dr(dc.ColumnName) = GetImageLocally(cc, ListOfPictures, s4)
                                                                Catch ex As Exception
                                                                    LogMessageToFile("Failed to download url: " & s4 & ". Error: " & ex.Message)
                                                                End Try
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            ElseIf dr(dc.ColumnName).ToString.ToLower.StartsWith("http://") Or dr(dc.ColumnName).ToString.ToLower.StartsWith("https://") Then
                                If (dr(dc.ColumnName).ToString.ToLower.Contains(".jpg") Or dr(dc.ColumnName).ToString.ToLower.Contains(".png")) Then
                                    Dim url As String = dr(dc.ColumnName).ToString
                                    ' The .png position is preferred; .jpg is used only when no
                                    ' .png occurs, and 4 is the extension's length, so text ending
                                    ' in a.png?rev=2 is cut to end at a.png.
                                    Dim extensionPosition As Integer = url.ToLower.IndexOf(".png")
                                    If extensionPosition < 0 Then extensionPosition = url.ToLower.IndexOf(".jpg")
                                    Dim fullurl As String = url.Substring(0, extensionPosition + 4)
                                    Try
                                        LogMessageToFile("SP: convert datatable, getimagelocally: " & fullurl)
                                        dr(dc.ColumnName) = GetImageLocally(cc, ListOfPictures, fullurl)
                                    Catch ex As Exception
                                        LogMessageToFile("Failed to download url: " & fullurl & ". Error: " & ex.Message)
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' Cells were rewritten in place, so the changes are accepted before the DataSet is
            ' returned.
            table.AcceptChanges()

            ' Return the result DataSet
            Return ds
        Catch ex As Exception
            LogMessageToFile("Error GetImagesLocally: " & ex.Message)
            Return ds
        End Try
    End Function


    ''' <summary>
    ''' Downloads the file at url into a folder under the user's temp directory and returns the
    ''' local path, or returns url unchanged when the temp directory is missing or anything fails.
    ''' </summary>
    Private Function GetImageLocally(ByVal cc As ClientContext, ByRef ListOfPictures As List(Of String), ByVal url As String) As String
        Try
            ' Static locals in an instance method persist per instance across calls; the first
            ' cleanup is allowed one minute after this instance's first download, later ones every
            ' 60 minutes.
            Static ClearPictureDirectory As Date = Now.AddMinutes(1)
            Static Cleaning As Boolean = True

            Dim tempdir As String = My.Computer.FileSystem.SpecialDirectories.Temp

            If Directory.Exists(tempdir) Then

                tempdir = tempdir & "\" & My.Application.Info.Title & "\Microsoft SharePoint"

                Try
                    ' Delete files that are older than 12 hours
                    If Now > ClearPictureDirectory Then
                        ' Age is measured from last access time in UTC. If the folder does not
                        ' exist yet, GetFiles throws, the error is swallowed and the next time is
                        ' not advanced, so the next call tries again.
                        For Each f As FileInfo In New DirectoryInfo(tempdir).GetFiles
                            Dim ft As TimeSpan = Now.ToUniversalTime.Subtract(f.LastAccessTime.ToUniversalTime)
                            If ft.TotalHours >= 12 Then
                                Try
                                    f.Delete()
                                    LogMessageToFile("File info, deleted: " & f.Name)
                                Catch ex As Exception
                                    LogMessageToFile("Error at delete: " & ex.Message)
                                End Try
                            End If
                        Next
                        ClearPictureDirectory = Now.AddMinutes((60))
                    End If
                Catch ex As Exception
                End Try


                If Not Directory.Exists(tempdir) Then Directory.CreateDirectory(tempdir)

                If Directory.Exists(tempdir) Then
                    Dim randomfilename As String = IO.Path.GetRandomFileName()
                    Dim filename As String = Path.Combine(tempdir, Path.GetFileNameWithoutExtension(randomfilename) & Path.GetExtension(url))

                    Try
                        ' The name is the URL with every character that is invalid in a file name
                        ' removed, so /sites/team/Pics/a.png becomes sitesteamPicsa.png; different
                        ' URLs share a file only when they differ in removed characters alone.
                        filename = String.Join("", url.Split(Path.GetInvalidFileNameChars()))
                    Catch ex As Exception

                    End Try


                    ' Rebuilt inside the temp folder from that name without its extension plus the
                    ' URL's extension.
                    filename = tempdir & "\" & Path.GetFileNameWithoutExtension(filename) & Path.GetExtension(url)

                    ' A file left from an earlier load that this pass has not yet written is
                    ' deleted, so each load fetches a fresh copy; a failed delete is ignored
                    ' because FileMode.Create overwrites the file anyway.
                    If IO.File.Exists(filename) And Not ListOfPictures.Contains(filename) Then
                        Try
                            IO.File.Delete(filename)
                        Catch ex As Exception

                        End Try

                    End If

                    If Not ListOfPictures.Contains(filename) Then

                        ' OpenBinaryDirect reads the file with the context's credentials; each
                        ' Using closes its stream even when the copy throws.
                        Using fi As FileInformation = Microsoft.SharePoint.Client.File.OpenBinaryDirect(cc, url)
                            Using s As Stream = fi.Stream

                                Using fs As FileStream = New FileStream(filename, FileMode.Create)
                                    s.CopyTo(fs)
                                End Using

                            End Using
                        End Using
                        ' Recorded so later cells of this pass that point at the same file reuse
                        ' it instead of downloading again.
                        ListOfPictures.Add(filename)
                    Else
                        LogMessageToFile("Local file " & filename & " does already exist in this cycle.")
                    End If
                    Return filename
                End If
            End If

            Return url
        Catch ex As Exception
            LogMessageToFile("Error at GetImageLocally " & url & ": " & ex.Message)
            Return url
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, so NewData raised from here reaches handlers off the UI
    ''' thread, and Windows Forms handlers must marshal with Invoke. With Randomize on, a table
    ''' that OpenData replaced is shuffled here and announced by RandomizeRows. An exception
    ''' rethrown here is swallowed by System.Timers.Timer, so a failed timed load is only logged.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        ' OpenData replaces _Data only when the table changed, so a different reference afterwards
        ' means new data arrived.
        Try
            Dim previousData As DataTable = _Data
            OpenData()
            If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            ' Runs after success and after failure alike, so periodic loads go on while
            ' _AutoRefresh stays true.
            If Not _tmrRefresh Is Nothing Then
                If _AutoRefresh Then _tmrRefresh.Start()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Cleared first so a tick still inside the Elapsed handler skips the restart in its
        ' Finally.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Counterpart of HasNewData: OpenData only ever sets the flag to True, and it stays set until
    ''' this is called.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub
    Public Function HasNewData() As Boolean
        Return (_NewData)
    End Function

#End Region


End Class

End Namespace
