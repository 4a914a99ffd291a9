' Wraps one SQL Server query for a PowerPoint presentation: it holds connection and query
' settings, loads the result into a DataTable, reshapes it, and tells subscribers through NewData
' when the rows change. Settings arrive through the constructor's tag string or the property
' setters, and most setters raise the _NeedsRefresh flag. GetData, Refresh and the timer's Elapsed
' handler all share _SyncRoot and lead to OpenData, which checks the quiet-hours window, calls
' OpenDataWork and keeps the new table only when it differs from the previous one. When caching is
' enabled, a first GetData can read the table from Cache instead, and each changed load is written
' back there.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Timers
Imports System.Threading


Namespace DataProvider
Public Class MicrosoftSQLServer
    ''' <summary>
    ''' Not raised anywhere in this class; logging goes through LogDebug and
    ''' modFunctions.LogMessageToFile instead.
    ''' </summary>
    Public Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised by OpenData for changed data when rows are not randomized, otherwise by RandomizeRows
    ''' after the shuffle, so each change leads to one event from one of the two.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

    ''' <summary>
    ''' Set only from element 0 of a tag string; also used as a key for the data cache.
    ''' </summary>
    Private _QueryID As String
    Private _GUID As String
    ''' <summary>
    ''' The retry loop in OpenData runs from 1 to this value, so with 1 it makes a single attempt
    ''' and any failure is rethrown.
    ''' </summary>
    Private Const ccRetries As Integer = 1

    ' Variables used for refresh
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Compared in UTC. The early default makes the first timed check in Refresh always overdue.
    ''' </summary>
    Private _LastRefresh As Date = #1/1/2000#
    ''' <summary>
    ''' Raised when OpenData stores changed rows and stays raised until ResetNewData is called;
    ''' HasNewData only reads it.
    ''' </summary>
    Private _NewData As Boolean = False

    ' Defining variables
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes

    ' Manageable variables
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds: Refresh adds it with AddSeconds and AutoRefresh multiplies it by 1000 for the timer
    ''' interval.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    Private _Data As DataTable
    Private _QueryName As String = ""
    Private _Server As String = ""
    Private _UseNTSecurity As Boolean
    Private _UseUsernameAndPassword As Boolean
    Private _Username As String = ""
    Private _Password As String = ""
    Private _Database As String = ""
    Private _TableDirect As Boolean = True
    Private _SQL As String = ""
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes since local midnight, as used by the quiet-hours window in OpenData;
    ''' _DoNotRefreshBetweenEnd uses the same unit.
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
    ''' <summary>
    ''' Seconds handed to SqlCommand.CommandTimeout; a stored 0 is changed back to 30 by the
    ''' QueryTimeOut getter.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean
    ''' <summary>
    ''' The presentation's name/value properties, passed to SQL variable substitution and to the
    ''' filter step.
    ''' </summary>
    Private _Variables As Specialized.NameValueCollection

#Region " Timer Init"
    ' Timer
    Private WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' Serializes GetData, Refresh and the timer handler, so a timed load and a caller's load never
    ''' run OpenData together.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object
#End Region

#Region " Variables"
    Public Property Variables() As Specialized.NameValueCollection
        Get
            Return Me._Variables
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property
#End Region

#Region " New"
    ''' <summary>
    ''' The presentation is read only for its FullName. An empty tag leaves every setting at its
    ''' field default.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Specialized.NameValueCollection, ByVal Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        If Tag <> "" Then
            ' Applies the stored settings string; see the setter for its layout.
            Me.TagString() = Tag
        End If
    End Sub
#End Region

#Region " TagString"
    Public Property TagString() As String
        ' See GetNextTagString Below
        Get
            ' Joins the settings with line feeds in a fixed order. Booleans go through CInt, so
            ' True is written as -1 and False as 0. Reading Me.GUID here creates a GUID if none
            ' exists yet, so writing the tag fixes the identity.
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _Server & vbLf & CInt(_UseNTSecurity) & vbLf & CInt(_UseUsernameAndPassword) & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & _Database & vbLf & CInt(_TableDirect) & vbLf & EncodeSQLOneLine(_SQL) & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & Me.GUID & vbLf & CInt(_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Value As String)
            ' See GetNextTagString Below
            Dim Pos As Integer
            Dim Values() As String

            ' Binary comparison splits only on the exact line-feed character; a trailing carriage
            ' return would stay inside a value.
            Values = Split(Value, vbLf, -1, vbBinaryCompare)

            ' The first element becomes the query ID; elements 1 to 4 are skipped, and the
            ' settings are read from element 5 on.
            Me._QueryID = Values(0)
            ' Each later step adds 1 before it reads, so _ContinuousRefresh comes from index 5,
            ' _RefreshRate from 6, and so on.
            Pos = 4
            ' CONNECTION
            Pos += 1
            ' Each field is assigned only when the array reaches its index, so a shorter string
            ' leaves the remaining fields at their current values. CBool accepts the "-1"/"0" text
            ' that the getter writes.
            If Values.GetUpperBound(0) >= Pos Then _ContinuousRefresh = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _RefreshRate = CDbl(Values(Pos))
            ' QUERY
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _QueryName = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _Server = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _UseNTSecurity = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _UseUsernameAndPassword = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _Username = Values(Pos)
            Pos += 1
            ' The stored text goes through EncryptString before it is kept in _Password, which
            ' ConnectionString later uses as the password.
            If Values.GetUpperBound(0) >= Pos Then _Password = EncryptString(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _Database = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _TableDirect = CBool(Values(Pos))
            Pos += 1
            ' Reverses EncodeSQLOneLine, which the getter applies so that a multi-line SQL
            ' statement fits into one line-feed-separated field.
            If Values.GetUpperBound(0) >= Pos Then _SQL = DecodeSQLOneLine(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _AddRowNumbers = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _DoNotRefreshBetween = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _DoNotRefreshBetweenBegin = CDbl(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _DoNotRefreshBetweenEnd = CDbl(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _RemoveHTML = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortData = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortColumn1 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortColumn2 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortColumn3 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortAD1 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortAD2 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SortAD3 = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _SpecialRowSelection = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _RowSelectionStartPosition = CDbl(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _RowSelectionNumberOfRows = CDbl(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _RemoveLineFeeds = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _FilterData = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _FilterString = DecodeSQLOneLine(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _QueryTimeout = CInt(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _ServerSideFirstRows = CDbl(Values(Pos))
            Pos += 1
            ' A GUID stored in the tag takes priority over the one the getter would otherwise
            ' create.
            If Values.GetUpperBound(0) >= Pos Then Me._GUID = Values(Pos)
            Pos += 1
            ' These three newer fields also skip an empty element, because CBool("") would throw.
            If Values.GetUpperBound(0) >= Pos AndAlso Values(Pos) <> "" Then _SpecialColumnSelection = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos Then _ColumnSelection = Values(Pos)
            Pos += 1
            If Values.GetUpperBound(0) >= Pos AndAlso Values(Pos) <> "" Then _ColumnsRightToLeft = CBool(Values(Pos))
            Pos += 1
            If Values.GetUpperBound(0) >= Pos AndAlso Values(Pos) <> "" Then _Randomize = CBool(Values(Pos))
        End Set
    End Property
#End Region

#Region " Properties"
    Public Property GUID() As String
        Get
            ' Created on first read and kept after that, so the cache key and the tag stay the
            ' same for this instance.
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
            Return _PresentationFilename
        End Get
        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property
#End Region

#Region " Manageable"
    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            ' Switching continuous refresh on or off flags a reload; when it is off,
            ' Refresh(False) never requests one.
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
            ' Changes the check in Refresh at once; a running auto-refresh timer keeps its old
            ' interval until AutoRefresh is set again.
            _NeedsRefresh = True
        End Set
    End Property
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value
            ' Start of stop the autorefresh
            If _AutoRefresh Then
                ' The old timer is disposed before a new one replaces it, so two timers never load
                ' in parallel. Because the field is WithEvents, the new timer is wired to
                ' _tmrRefresh_Elapsed when it is assigned.
                If Not _tmrRefresh Is Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                ' Converts seconds to milliseconds: a rate of 60 gives 60000.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If Not _tmrRefresh Is Nothing Then
                    ' Only stopped, not disposed, so setting the property to True later builds a
                    ' fresh timer anyway.
                    _tmrRefresh.Stop()
                End If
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
    Public Property UseNTSecurity() As Boolean
        Get
            Return _UseNTSecurity
        End Get
        Set(ByVal Value As Boolean)
            _UseNTSecurity = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property UseUsernameAndPassword() As Boolean
        Get
            Return _UseUsernameAndPassword
        End Get
        Set(ByVal Value As Boolean)
            _UseUsernameAndPassword = Value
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
    Public Property Database() As String
        Get
            Return _Database
        End Get
        Set(ByVal Value As String)
            _Database = Value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property TableDirect() As Boolean
        Get
            Return _TableDirect
        End Get
        Set(ByVal Value As Boolean)
            _TableDirect = Value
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
            ' A 0 from an old tag or a setter is replaced by 30 and stored back, so SqlCommand
            ' never gets an unlimited timeout from this path.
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
#End Region

#Region " ConnectionString"
    ''' <summary>
    ''' Builds the SqlClient connection string. For server "srv", user "u", password "p" and
    ''' database "db" it gives "Data Source=srv;User Id=u;Password=p;Initial Catalog=db;".
    ''' Integrated security is chosen whenever UseUsernameAndPassword is False; UseNTSecurity is not
    ''' consulted.
    ''' </summary>
    Public Function ConnectionString() As String
        Dim sReturn As String = ""

        If UseUsernameAndPassword Then
            sReturn = "Data Source=" & Server & ";User Id=" & Username & ";Password=" & Password & ";"
        Else
            sReturn = "Data Source=" & Server & ";Integrated Security=SSPI;"
        End If
        ' Initial Catalog is left out when the database is Nothing or empty, so the server's
        ' default database for the login is used.
        If Not Database Is Nothing Then
            If Database.Length > 0 Then sReturn = sReturn & "Initial Catalog=" & Database & ";"
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Same layout as ConnectionString with the password replaced by a marker, so it can go into
    ''' debug and file logs.
    ''' </summary>
    Public Function ConnectionStringForLogging() As String
        Dim sReturn As String = ""

        If UseUsernameAndPassword Then
            sReturn = "Data Source=" & Server & ";User Id=" & Username & ";Password=###REMOVED###;"
        Else
            sReturn = "Data Source=" & Server & ";Integrated Security=SSPI;"
        End If
        If Not Database Is Nothing Then
            If Database.Length > 0 Then sReturn = sReturn & "Initial Catalog=" & Database & ";"
        End If

        Return sReturn
    End Function
#End Region

#Region " Level Completed"
    ''' <summary>
    ''' True once a server is named and one of the two sign-in modes is chosen, and for
    ''' user/password only when a username is present; the database and query are not checked.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If Not _Server Is Nothing AndAlso _Server.Length > 0 Then
            If _UseNTSecurity Then Return True
            If _UseUsernameAndPassword AndAlso _Username.Length > 0 Then Return True
        End If

        Return False
    End Function
#End Region

#Region " DataObjects"
    ''' <summary>
    ''' Opens its own connection and lists the tables and views it can see, in the order the server
    ''' returns them; the loaded query data is not touched.
    ''' </summary>
    Public Function DataObjects() As List(Of String)
        Try
            Dim listReturnList As New List(Of String)

            Dim setData As New DataSet
            Dim sqlConnection As SqlClient.SqlConnection = Nothing
            sqlConnection = New SqlClient.SqlConnection(ConnectionString)
            Try
                sqlConnection.Open()

                Dim sqlCommand As New SqlClient.SqlCommand
                sqlCommand.Connection = sqlConnection
                sqlCommand.CommandType = System.Data.CommandType.Text
                sqlCommand.CommandText = "SELECT * FROM INFORMATION_SCHEMA.TABLES"

                Dim sqlAdapter As New SqlClient.SqlDataAdapter(sqlCommand)
                sqlAdapter.Fill(setData)
                sqlConnection.Close()
            Finally
                ' The connection is disposed even when Open or Fill throws, before the rows are
                ' read.
                sqlConnection.Dispose()
            End Try

            If setData.Tables.Count > 0 Then
                For Each rowData As DataRow In setData.Tables(0).Rows
                    ' Compares the type in upper case, so any casing of "BASE TABLE" or "VIEW"
                    ' matches; other types are left out.
                    If rowData("TABLE_TYPE").ToString.ToUpper = "BASE TABLE" Or rowData("TABLE_TYPE").ToString.ToUpper = "VIEW" Then listReturnList.Add(rowData("Table_Name").ToString)
                Next
            End If

            sqlConnection.Close()

            Return listReturnList
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the original message.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

#Region " Columns"
    Public Function Columns() As List(Of String)
        Try
            Dim asReturnColumns As New List(Of String)

            ' With no data loaded yet, this runs a full OpenData, including the database round
            ' trip and the events it raises.
            If _Data Is Nothing Then OpenData()

            For Each column As DataColumn In _Data.Columns
                asReturnColumns.Add(column.ColumnName)
            Next
            ' Alphabetical order, not the order of the columns in the result.
            asReturnColumns.Sort()

            Return asReturnColumns
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

#Region " OpenData"
    Public Function GetData() As DataTable
        SyncLock _SyncRoot
        ' Use the data cache?
        If _Data Is Nothing And _UseDataCaching And _ContinuousRefresh Then
            Dim cache As New Cache

            ' See if there is cache data
            Dim data As DataTable
            ' Keyed by GUID, file name and query ID; refresh mode and rate also go along, so the
            ' cache can judge whether the stored copy is still current.
            data = cache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not data Is Nothing Then
                ' Use cache data
                _Data = data
                ' A cache hit counts as fresh, so no database query follows in this call.
                _NeedsRefresh = False
            End If
        End If

        ' If there is no data yet, we need to retrieve it
        If _Data Is Nothing Or _NeedsRefresh Then
            OpenData()
            ' Runs after every reload made here, so a randomized query is reshuffled and NewData
            ' is raised even when OpenData found no change.
            If _Randomize Then RandomizeRows()
        End If

        Return _Data
        End SyncLock
    End Function

    ''' <summary>
    ''' Forced always asks for a reload. Otherwise, with continuous refresh, one is asked for only
    ''' after the rate has passed: last load 12:00:00 UTC with rate 60 gives no reload at 12:00:30
    ''' and a reload at 12:01:01. GetData is called in every case and decides.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.

        ' Load data if none loaded yet
        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            Else
                ' Refresh never
            End If
        End If

        ' Get that new data!
        GetData()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing unless randomizing is on and data exists; a failure is only logged, so callers
    ''' keep the unshuffled table.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
            If _Randomize AndAlso Not _Data Is Nothing Then
                ' Replaces _Data with the table RandomizeDataTable returns before subscribers are
                ' told.
                _Data = RandomizeDataTable(_Data)
                RaiseEvent NewData(_Data)
            End If
        Catch ex As Exception
            modFunctions.LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads fresh rows unless the quiet-hours window applies. On success it updates _LastRefresh
    ''' and clears _NeedsRefresh, even when the rows were unchanged; inside the window both are left
    ''' as they were, so a flagged reload stays pending.
    ''' </summary>
    Public Sub OpenData()
        RaiseEvent LogDebug("OpenData  " & ConnectionStringForLogging())

        Dim intRetry As Integer
        For intRetry = 1 To ccRetries
            Try

                ' Are we in the sleep time?
                If _DoNotRefreshBetween And Not _Data Is Nothing Then
                    Dim iNowInMinutes As Double
                    ' Uses local time, while _LastRefresh is kept in UTC.
                    iNowInMinutes = Now.Hour * 60 + Now.Minute
                    Dim iBetweenStartInMinutes As Double = DoNotRefreshBetweenBegin
                    Dim iBetweenEndInMinutes As Double = DoNotRefreshBetweenEnd
                    ' Times are minutes since local midnight. When the window crosses midnight,
                    ' 1440 is added to the end: begin 1320 and end 360 give a range of 1320 to
                    ' 1800, and a time before the begin, such as 120, is moved to 1560.
                    If iBetweenEndInMinutes < iBetweenStartInMinutes And iNowInMinutes < iBetweenStartInMinutes Then iNowInMinutes = iNowInMinutes + 1440
                    If iBetweenEndInMinutes < iBetweenStartInMinutes Then iBetweenEndInMinutes = iBetweenEndInMinutes + 1440

                    ' Both ends are inclusive. For a same-day window from 480 to 1020, a time of
                    ' 600 (10:00) is inside and 1021 is outside.
                    If iBetweenStartInMinutes <= iNowInMinutes And iNowInMinutes <= iBetweenEndInMinutes Then
                        ' We are in between
                        modFunctions.LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Do NOT refresh the data
                        Exit For
                    End If
                End If

                modFunctions.LogMessageToFile("OpenData " & _SQL & " " & _TableDirect.ToString)

                ' Load the new data
                Dim previousData As DataTable = _Data
                Dim data As DataTable = OpenDataWork(ConnectionString(), _SQL, _TableDirect)

                ' Compare the two tables
                If DataTableModified(previousData, data) Then
                    modFunctions.LogMessageToFile("OpenData " & ConnectionStringForLogging() & " new data detected.")
                    _NewData = True
                    _Data = data

                    ' Store in cache
                    If _UseDataCaching Then
                        Dim cache As New Cache
                        ' Written only for changed data; an unchanged load leaves the cached copy
                        ' as it was.
                        cache.WriteCache(GUID(), _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' Raise the newdata event
                    If Not _Randomize Then RaiseEvent NewData(_Data)
                Else
                    modFunctions.LogMessageToFile("OpenData " & ConnectionStringForLogging() & " no updates found.")
                End If

                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
                Exit For
            Catch tae As ThreadAbortException
                ' Do nothing
            Catch ex As Exception
                ' Failure
                modFunctions.LogMessageToFile("OpenData exception (" & 1 & ") " & _SQL & " " & _TableDirect.ToString & ": " & ex.Message)
                ' On the first attempt, which is the only one while ccRetries is 1, the error goes
                ' to the caller after it is logged.
                If intRetry = 1 Then Throw ex
                System.Threading.Thread.Sleep(25)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Runs the query and reshapes the result. It returns Nothing when the connection string or SQL
    ''' is Nothing or when the fill produced no table; otherwise it returns the first table of the
    ''' processed DataSet.
    ''' </summary>
    Private Function OpenDataWork(ByVal connectionstring As String, ByVal sql As String, ByVal TableDirect As Boolean) As DataTable
        Try

            Dim setData As New DataSet
            Dim sqlConnection As SqlClient.SqlConnection = Nothing
            If Not connectionstring Is Nothing Then
                If Not sql Is Nothing Then
                    sqlConnection = New SqlClient.SqlConnection(connectionstring)
                    Try
                        sqlConnection.Open()

                        Dim sqlCommand As New SqlClient.SqlCommand
                        sqlCommand.Connection = sqlConnection
                        ' Uses the property rather than the field, so a stored 0 becomes 30
                        ' seconds.
                        sqlCommand.CommandTimeout = QueryTimeOut
                        If Not TableDirect Then
                            sqlCommand.CommandType = System.Data.CommandType.Text
                            ' Free-form SQL is first passed through SQLUseVariables with the
                            ' presentation's file name and variables.
                            sqlCommand.CommandText = modFunctions.SQLUseVariables(_PresentationFilename, sql, _Variables, -1)
                        Else
                            sqlCommand.CommandType = System.Data.CommandType.Text
                            ' In table-direct mode the SQL field holds a table or view name, such
                            ' as one from DataObjects, and every column is read.
                            sqlCommand.CommandText = "SELECT * FROM " & sql
                        End If
                        Dim sqlAdapter As New SqlClient.SqlDataAdapter(sqlCommand)
                        ' The adapter opens no connection of its own here because the connection
                        ' is already open.
                        sqlAdapter.Fill(setData)
                        sqlConnection.Close()
                    Finally
                        sqlConnection.Dispose()
                    End Try

                    If setData.Tables.Count > 0 Then
                        ' Text replacements run first, so the filter, sort and later steps see the
                        ' replaced values.
                        setData = modFunctions.TextReplacements(setData)

                        ' The order of these steps matters: rows are filtered, then sorted, then a
                        ' start position and count are taken from the sorted rows, then columns
                        ' are picked, and only then are row numbers added, so the numbering
                        ' follows the rows that remain.
                        If _FilterData Then setData = FilterDataTable(_PresentationFilename, setData, _FilterString, _Variables)
                        If _SortData Then setData = modFunctions.SortDataLocal(setData, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                        If _SpecialRowSelection Then setData = modFunctions.FilterSpecialRowSelection(setData, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                        If _SpecialColumnSelection Then setData = modFunctions.FilterSpecialColumnSelection(setData, _ColumnSelection)
                        If _AddRowNumbers Then setData = AddRowNumber(setData)
                        If _RemoveHTML Then setData = RemoveHTMLTags(setData)
                        If _RemoveLineFeeds Then setData = RemoveLineFeedTags(setData)

                        ' Marks every row unchanged, so the returned table carries no pending
                        ' edits from the processing steps.
                        setData.AcceptChanges()
                        Return setData.Tables(0)
                    End If
                End If
            End If
            Return Nothing
        Catch tae As ThreadAbortException
            ' Do nothing
        Catch ex As Exception
            ' Like the other wrappers, it passes on only the message of the original error.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

#Region " Timer"
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread; the load holds _SyncRoot, so
    ''' GetData and Refresh on other threads wait for it. New data of a randomized query is
    ''' shuffled here, and RandomizeRows raises NewData for it.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            SyncLock _SyncRoot
                ' Kept so a shuffle happens only when OpenData replaced the table; unchanged data
                ' keeps its current order.
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            ' This runs on a thread-pool thread, so no caller of this class receives this
            ' exception.
            Throw New System.Exception(ex.Message)
        Finally
            If Not _tmrRefresh Is Nothing Then
                ' The timer is started again only while auto-refresh is on; Dispose clears the
                ' flag first, so a tick that is already running does not restart it.
                If _AutoRefresh Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub
#End Region

#Region " Function HasNewData"
    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Cleared before disposal so the Finally block of a running Elapsed handler does not start
        ' the timer again.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        ' The flag is not cleared by loads, so a caller checks HasNewData and then calls this once
        ' it has used the data.
        _NewData = False
    End Sub
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function
#End Region

End Class
End Namespace
