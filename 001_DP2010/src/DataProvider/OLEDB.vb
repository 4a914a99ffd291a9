' Wraps one OLE DB query for a PowerPoint presentation: it holds the query and post-processing
' settings, loads the result into a DataTable and raises NewData when that table changes. Settings
' are saved and restored as one line-feed-separated string through TagString, and the query and
' processing setters flag a reload. Loading runs GetData or Refresh, then OpenData, then
' OpenDataWork; an optional cache is read before the first load and written after each changed
' load. When AutoRefresh is on, a one-shot timer that restarts itself drives OpenData. GetData,
' Refresh, OpenData, RandomizeRows and the timer handler all take the same _SyncRoot lock, so
' loads on the timer thread and on the caller's thread do not interleave.
Imports System.Data.OleDb

Namespace DataProvider
Public Class OLEDB
    ''' <summary>
    ''' Full path of the presentation, passed as context to the cache, to SQLUseVariables and to
    ''' FilterDataTable.
    ''' </summary>
    Dim _PresentationFilename As String = ""


    Public Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised after a changed table is stored, or after the rows are shuffled when Randomize is on.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)


    ''' <summary>
    ''' Taken from element 0 of the string given to TagString and used with GUID and the filename as
    ''' the cache key; the TagString getter does not write it back.
    ''' </summary>
    Dim _QueryID As String
    Dim _GUID As String
    ''' <summary>
    ''' Number of attempts OpenData makes; with 1 the loop body runs once and a failure is rethrown
    ''' at once.
    ''' </summary>
    Const ccRetries As Integer = 1   '  1 = no retry

    ''' <summary>
    ''' Set by the query and processing setters and by Refresh; GetData reloads while it is True,
    ''' and OpenData clears it only after a load that completed.
    ''' </summary>
    Dim _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' UTC time of the last completed load; the far-past start value makes the first non-forced
    ''' Refresh due at once.
    ''' </summary>
    Dim _LastRefresh As System.DateTime = New System.DateTime(2000, 1, 1)
    ''' <summary>
    ''' Set to True by each changed load and cleared only by ResetNewData, so it reports changes
    ''' since the last reset.
    ''' </summary>
    Dim _NewData As Boolean = False

    Dim _ID As Double
    Dim _Name As String
    Dim _Level As enumConnectionLevel
    Dim _Type As enumConnectionTypes


    Dim _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between reloads, used by Refresh's due check and, multiplied by 1000, as the timer
    ''' interval.
    ''' </summary>
    Dim _RefreshRate As Double = 60
    Dim _AutoRefresh As Boolean = False
    Dim _QueryName As String = ""

    Dim _Data As DataTable
    Dim _Provider As String = ""
    Dim _TableDirect As Boolean = True
    Dim _SQL As String = ""
    Dim _ServerSideFirstRows As Double
    Dim _AddRowNumbers As Boolean = False
    Dim _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Begin and end of the no-reload window in minutes after local midnight, for example 1320 for
    ''' 22:00; end may be smaller than begin for a window that crosses midnight.
    ''' </summary>
    Dim _DoNotRefreshBetweenBegin As Double
    Dim _DoNotRefreshBetweenEnd As Double
    Dim _RemoveHTML As Boolean = False
    Dim _RemoveLineFeeds As Boolean = False


    Dim _SortData As Boolean
    Dim _SortColumn1 As String
    Dim _SortColumn2 As String
    Dim _SortColumn3 As String
    Dim _SortAD1 As String
    Dim _SortAD2 As String
    Dim _SortAD3 As String
    Dim _SpecialRowSelection As Boolean
    Dim _RowSelectionStartPosition As Double
    Dim _RowSelectionNumberOfRows As Double
    Dim _SpecialColumnSelection As Boolean
    Dim _ColumnSelection As String
    Dim _ColumnsRightToLeft As Boolean
    Dim _FilterData As Boolean
    Dim _FilterString As String
    ''' <summary>
    ''' Seconds given to OleDbCommand.CommandTimeout; the QueryTimeOut getter turns a stored 0 into
    ''' 30.
    ''' </summary>
    Dim _QueryTimeout As Integer = 30
    Dim _UseDataCaching As Boolean

    Dim _Randomize As Boolean
    ''' <summary>
    ''' Name/value pairs from the presentation properties, handed to SQLUseVariables and
    ''' FilterDataTable.
    ''' </summary>
    Dim _Variables As System.Collections.Specialized.NameValueCollection


    ''' <summary>
    ''' Stores the presentation's full path first and then, if a tag is given, applies it through
    ''' TagString so its values override the field defaults; a Nothing tag equals "" in the VB
    ''' comparison and is skipped.
    ''' </summary>
    Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, UseDataCaching As Boolean, PresentationProperties As System.Collections.Specialized.NameValueCollection, Tag As String)
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        If Tag <> "" Then
            Me.TagString = Tag
        End If

    End Sub

    Public Property Variables As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    Public Property TagString As String
        Get
            ' Builds the settings with one value per line in a fixed order, and the setter reads
            ' the same order starting at element 5. Booleans are written with CInt, which gives -1
            ' for True and 0 for False, and CBool reads those back.
            Dim s As String
            s = CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString()          '3
            s = s & vbLf & _QueryName
            ' Line breaks are stripped from the provider, and the field itself is updated, because
            ' a vbLf inside it would shift every later value by one position when the string is
            ' split.
            _Provider = _Provider.Replace(vbCrLf, "")
            _Provider = _Provider.Replace(vbLf, "")
            s = s & vbLf & _Provider                        '5
            s = s & vbLf & CInt(_TableDirect)
            ' SQL and filter text can hold line breaks, so they pass through EncodeSQLOneLine here
            ' and through DecodeSQLOneLine in the setter.
            s = s & vbLf & EncodeSQLOneLine(_SQL)
            s = s & vbLf & CInt(_AddRowNumbers)
            s = s & vbLf & CInt(_DoNotRefreshBetween)       '9
            s = s & vbLf & _DoNotRefreshBetweenBegin
            s = s & vbLf & _DoNotRefreshBetweenEnd
            s = s & vbLf & CInt(_RemoveHTML)
            s = s & vbLf & CInt(_SortData)                  '13
            s = s & vbLf & _SortColumn1
            s = s & vbLf & _SortColumn2
            s = s & vbLf & _SortColumn3
            s = s & vbLf & _SortAD1                         '17
            s = s & vbLf & _SortAD2
            s = s & vbLf & _SortAD3
            s = s & vbLf & CInt(_SpecialRowSelection)
            s = s & vbLf & _RowSelectionStartPosition       '21
            s = s & vbLf & _RowSelectionNumberOfRows
            s = s & vbLf & CInt(_RemoveLineFeeds)
            s = s & vbLf & CInt(_FilterData)
            s = s & vbLf & EncodeSQLOneLine(_FilterString)  '25
            s = s & vbLf & _QueryTimeout
            s = s & vbLf & _ServerSideFirstRows
            ' Reading GUID here creates and keeps one if none exists, so saving the settings fixes
            ' the identity that the cache uses as its key.
            s = s & vbLf & GUID
            s = s & vbLf & CInt(_SpecialColumnSelection)    '29
            s = s & vbLf & _ColumnSelection
            s = s & vbLf & CInt(_ColumnsRightToLeft)
            s = s & vbLf & CInt(_Randomize)

            Return s
        End Get

        Set(ByVal value As String)
            ' Element 0 is the query id, elements 1 to 4 are skipped, and settings start at
            ' element 5. A field is read only if the array reaches its index, so a shorter string
            ' leaves the remaining fields as they were: 12 lines set fields through index 11
            ' (AddRowNumbers). Fields are assigned directly, so unlike the property setters this
            ' does not flag a reload.
            Dim sString As String() = Split(value, vbLf)

            Dim index As Integer = 0

            _QueryID = sString(index)
            index += 4

            index += 1
            If sString.GetUpperBound(0) >= index Then
                ' CBool and CDbl throw on text they cannot convert, which leaves the setter with
                ' the earlier fields already assigned.
                _ContinuousRefresh = CBool(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _RefreshRate = CDbl(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _QueryName = sString(index)
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _Provider = sString(index)
            End If
            index += 1
            ' Only 0, -1 or 1 are accepted here; any other text keeps TableDirect at its current
            ' value (True by default) instead of reaching CBool.
            If sString.GetUpperBound(0) >= index AndAlso (sString(index) = "0" Or sString(index) = "-1" Or sString(index) = "1") Then
                _TableDirect = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SQL = DecodeSQLOneLine(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _AddRowNumbers = CBool(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _DoNotRefreshBetween = CBool(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _DoNotRefreshBetweenBegin = CDbl(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _DoNotRefreshBetweenEnd = CDbl(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _RemoveHTML = CBool(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortData = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortColumn1 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortColumn2 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortColumn3 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortAD1 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortAD2 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SortAD3 = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SpecialRowSelection = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _RowSelectionStartPosition = CDbl(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _RowSelectionNumberOfRows = CDbl(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _RemoveLineFeeds = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _FilterData = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _FilterString = DecodeSQLOneLine(sString(index))
            End If

            index += 1
            If sString.GetUpperBound(0) >= index Then
                _QueryTimeout = CInt(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _ServerSideFirstRows = CDbl(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _GUID = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _SpecialColumnSelection = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _ColumnSelection = sString(index)
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _ColumnsRightToLeft = CBool(sString(index))
            End If
            index += 1
            If sString.GetUpperBound(0) >= index Then
                _Randomize = CBool(sString(index))
            End If
        End Set
    End Property


    Public Property GUID As String
        Get
            ' Created on first read, so an object with no stored GUID gets a new one that then
            ' stays fixed.
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If
            Return _GUID
        End Get
        Set(value As String)
            _GUID = value
        End Set
    End Property
    Public Property QueryName As String
        Get
            Return _QueryName
        End Get
        Set(value As String)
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
    Public Property RefreshContinuously As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(value As Boolean)
            _ContinuousRefresh = value
            ' Like the other query and processing setters, this only records the value and flags a
            ' reload for the next GetData.
            _NeedsRefresh = True
        End Set
    End Property
    Public Property RefreshRate As Double
        Get
            Return _RefreshRate
        End Get
        Set(value As Double)
            _RefreshRate = value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            _AutoRefresh = value
            ' Turning on replaces any existing timer with a new one-shot timer (AutoReset False)
            ' whose interval is RefreshRate seconds, so 60 gives 60000 ms, and the Elapsed handler
            ' restarts it. The interval is fixed when this is set, so a later RefreshRate change
            ' applies only after AutoRefresh is set again; a rate of 0 or less makes the Interval
            ' assignment throw.
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.AutoReset = False
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                ' Turning off only stops the timer; the Elapsed handler's Finally then sees
                ' _AutoRefresh False and does not start it again.
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property Provider As String
        Get
            Return _Provider
        End Get
        Set(value As String)
            _Provider = value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property TableDirect As Boolean
        Get
            Return _TableDirect
        End Get
        Set(value As Boolean)
            _TableDirect = value
            _NeedsRefresh = True
        End Set
    End Property
    Public Property SQL As String
        Get
            Return _SQL
        End Get
        Set(value As String)
            _SQL = value
            _NeedsRefresh = True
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
    Public Property QueryTimeOut As Integer
        Get
            ' A stored 0 is replaced by 30 and kept, so OpenDataWork never passes 0, which means
            ' no time limit, to CommandTimeout.
            If _QueryTimeout = 0 Then
                _QueryTimeout = 30
            End If
            Return _QueryTimeout
        End Get
        Set(value As Integer)
            _QueryTimeout = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize As Boolean
        Get
            Return _Randomize
        End Get
        Set(value As Boolean)
            _Randomize = value
            _NeedsRefresh = True
        End Set
    End Property

    Public Function ConnectionString() As String
        ' The provider string is used unchanged as the OLE DB connection string.
        ConnectionString = Provider
    End Function

    Public Function ConnectionStringForLogging() As String
        ''to remove passwords when logging
        Try
            ' Splits on ";" and replaces each part that starts with "password=", in any letter
            ' case, with a fixed marker while keeping the other parts in order. Example:
            ' "Provider=X;User ID=u;PASSWORD=p" gives "Provider=X;User
            ' ID=u;Password=###REMOVED###".
            Dim strConnection As String() = Provider.Split(CChar(";"))
            Dim sReturn As String = ""
            For Each s As String In strConnection
                If Not s.ToLower.StartsWith("password=") Then
                    If sReturn = "" Then
                        sReturn = s
                    Else
                        sReturn = sReturn & ";" & s
                    End If
                Else
                    If sReturn = "" Then
                        sReturn = "Password=###REMOVED###"
                    Else
                        sReturn = sReturn & ";Password=###REMOVED###"
                    End If
                End If
            Next

            Return sReturn
        Catch ex As Exception
            Return Provider
        End Try

    End Function

    Public Function Level1Completed() As Boolean
        ' True when a non-empty provider string is set, which DataObjects and OpenDataWork need
        ' before they can connect.
        If Not _Provider Is Nothing AndAlso _Provider.Length > 0 Then
            Level1Completed = True
        Else
            Level1Completed = False
        End If


    End Function

    Public Function DataObjects() As List(Of String)
        Dim oDBConnection As OleDbConnection = Nothing
        Try
            Dim odbcList As New System.Collections.Generic.List(Of String)
            Dim dSchema As New DataTable

            oDBConnection = New OleDbConnection(ConnectionString)
            oDBConnection.Open()

            ' All four restriction values are Nothing, so the schema table lists every table the
            ' provider reports; only rows whose table_type is TABLE, VIEW, PASS-THROUGH or LINK,
            ' compared in upper case, are kept.
            dSchema = oDBConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})


            Dim row As DataRow
            For Each row In dSchema.Rows
                If row("table_type").ToString.ToUpper = "TABLE" Or row("table_type").ToString.ToUpper = "PASS-THROUGH" Or row("table_type").ToString.ToUpper = "VIEW" _
                    Or row("table_type").ToString.ToUpper = "LINK" Then
                    odbcList.Add(row("Table_Name").ToString)
                End If
            Next

            oDBConnection.Close()
            Return odbcList
        Catch ex As Exception
            ' Rethrows as a new Exception carrying only the original message; the Finally still
            ' closes the connection, and closing an already closed connection does nothing.
            Throw New System.Exception(ex.Message)
        Finally
            If oDBConnection IsNot Nothing Then oDBConnection.Close()
        End Try

    End Function

    Public Function Columns() As List(Of String)
        Try
            Dim oList As New List(Of String)
            ' Loads the data once if none is loaded yet. If that load leaves _Data as Nothing,
            ' reading its columns throws and the caller gets an Exception with that message.
            If _Data Is Nothing Then
                OpenData()
            End If

            Dim c As DataColumn
            For Each c In _Data.Columns
                oList.Add(c.ColumnName)
            Next
            ' Names are returned in alphabetical order, not in the table's column order.
            oList.Sort()
            Return oList
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    Public Function GetData() As DataTable
        ' The lock can be re-entered on one thread, so the nested OpenData and RandomizeRows
        ' calls, which take the same lock, do not block.
        SyncLock _SyncRoot
        ' The cache is tried only before the first load and only when both caching and continuous
        ' refresh are on; a hit is keyed by GUID, filename and query id.
        If ((_Data Is Nothing) And _UseDataCaching And _ContinuousRefresh) Then
            Dim _Cache As New DP2010.Cache
            Dim dTable As DataTable = _Cache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If Not dTable Is Nothing Then
                _Data = dTable
                _NeedsRefresh = False ''To prevent a "forced" refresh of data as we just loaded it...
            End If
        End If
        ' Runs when no data is loaded or when a setter or Refresh flagged a reload. With Randomize
        ' on, rows are shuffled after each such load, changed or not, and RandomizeRows raises
        ' NewData; data taken from the cache skips both steps.
        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()

            If _Randomize = True Then
                RandomizeRows()
            End If
        End If

        Return _Data
        End SyncLock
    End Function
    Public Sub Refresh(Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced = True Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh = True Then
                ' A reload is due when the last completed load is more than RefreshRate seconds
                ' old in UTC: with rate 60 and a last load at 10:00:00, 10:00:30 is not due and
                ' 10:01:01 is. Without continuous refresh, only a forced call or a flag set
                ' earlier by a setter reloads.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If
        GetData()
        End SyncLock
    End Sub
    Public Sub RandomizeRows()
        SyncLock _SyncRoot
        Try
            ' Replaces _Data with the shuffled table from RandomizeDataTable and raises the
            ' NewData event that OpenData held back while Randomize is on; a failure is logged to
            ' file and not thrown.
            If _Randomize = True AndAlso _Data IsNot Nothing Then
                _Data = RandomizeDataTable(_Data)
                RaiseEvent NewData(_Data)
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
        End SyncLock
    End Sub


    Public Sub OpenData()
        ' Raised before the lock is taken, so it is reported even while another thread holds the
        ' lock.
        RaiseEvent LogDebug("OpenData " & ConnectionStringForLogging)
        SyncLock _SyncRoot
        For Retries As Integer = 1 To ccRetries
            Try
                Dim newDataTable As DataTable
                ' The no-reload window applies only once data exists, so the first load always
                ' runs. When end is before begin the window crosses midnight, so 1440 is added to
                ' end and to times before begin. Example: begin 1320 and end 360 give an end of
                ' 1800; 02:00 (120) becomes 1560 and is skipped, while 12:00 (720) becomes 2160
                ' and reloads.
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
                    Dim dTime As Double
                    dTime = Now.Hour * 60 + Now.Minute
                    Dim dStart As Double = DoNotRefreshBetweenBegin
                    Dim dEnd As Double = DoNotRefreshBetweenEnd
                    If dEnd < dStart Then
                        dEnd += 1440
                        If dTime < dStart Then dTime += 1440
                    End If
                    If dStart <= dTime And dTime <= dEnd Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here skips clearing _NeedsRefresh and stamping _LastRefresh, so
                        ' the reload stays pending for the next call; leaving the SyncLock block
                        ' releases the lock.
                        Exit Sub
                    End If
                End If
                LogMessageToFile("OpenData " & _SQL & " " & _TableDirect.ToString)
                ' The previous table is kept so DataTableModified can compare it with the new
                ' result; an unchanged result leaves _Data as it was.
                Dim oOldDataTable As DataTable = _Data
                newDataTable = OpenDataWork(ConnectionString, _SQL, _TableDirect)
                If DataTableModified(oOldDataTable, newDataTable) Then
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " new data detected.")
                    _NewData = True
                    _Data = newDataTable
                    ' Only changed results are written to the cache, under the same key that
                    ' GetData reads.
                    If _UseDataCaching Then
                        Dim _Cache As New DP2010.Cache
                        _Cache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, NewData is left to RandomizeRows so listeners receive the
                    ' shuffled table.
                    If _Randomize = False Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & ConnectionStringForLogging() & " no updates found.")
                End If
                ' Cleared and stamped for both changed and unchanged results, so Refresh measures
                ' its interval from this completed load.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                ' On the last attempt the exception goes back to the caller, and _NeedsRefresh
                ' stays True because the clearing step was not reached.
                If Retries = ccRetries Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25)
                End If
            End Try
            Exit For
        Next
        End SyncLock
    End Sub
    Private Function OpenDataWork(ByVal connectionstring As String, ByVal sql As String, TableDirect As Boolean) As DataTable
        Dim oConn As OleDbConnection = Nothing
        Try

            Dim ds As New DataSet
            ' Returns Nothing without connecting when the connection string or the SQL is empty.
            If connectionstring Is Nothing OrElse connectionstring = "" Then Return Nothing
            If sql Is Nothing OrElse sql = "" Then Return Nothing
            oConn = New OleDbConnection(connectionstring)
            oConn.Open()
            Dim oCmd As New OleDbCommand
            oCmd.Connection = oConn

            ' Read through the property so that a stored 0 becomes 30.
            oCmd.CommandTimeout = QueryTimeOut

            ' With TableDirect the command text is taken as a table name and the whole table is
            ' read; otherwise it runs as a text query.
            If TableDirect = False Then
                oCmd.CommandType = CommandType.Text
            Else
                oCmd.CommandType = CommandType.TableDirect
            End If
            ' The provider receives the SQL after SQLUseVariables has processed it with the
            ' presentation filename and _Variables.
            oCmd.CommandText = SQLUseVariables(_PresentationFilename, sql, _Variables)

            Dim _da As New OleDbDataAdapter(oCmd)
            _da.Fill(ds)

            ' Counts are logged inside their own Try, so a logging failure cannot stop the load.
            Try
                LogMessageToFile("KD: " & oCmd.CommandText)
                If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
                    LogMessageToFile("KD: " & ds.Tables(0).Rows.Count & " rows ")
                    LogMessageToFile("KD: " & ds.Tables(0).Columns.Count & " columns ")
                End If
            Catch ex As Exception

            End Try

            oConn.Close()
            ' Post-processing runs in a fixed order: text replacements, filter, sort, row
            ' selection, column selection, row numbers, HTML removal and line-feed removal. Row
            ' selection comes after filter and sort, so it picks from the filtered, sorted rows,
            ' and row numbers are added after all row selection. Only the first table is returned.
            If ds.Tables.Count > 0 Then
                ds = TextReplacements(ds)
                If _FilterData = True Then ds = FilterDataTable(_PresentationFilename, ds, _FilterString, _Variables)
                If _SortData = True Then ds = SortDataLocal(ds, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                If _SpecialRowSelection = True Then ds = FilterSpecialRowSelection(ds, _RowSelectionStartPosition, _RowSelectionNumberOfRows)

                If _SpecialColumnSelection = True Then ds = FilterSpecialColumnSelection(ds, _ColumnSelection)
                If _AddRowNumbers = True Then ds = AddRowNumber(ds)
                If _RemoveHTML = True Then ds = RemoveHTMLTags(ds)
                If _RemoveLineFeeds = True Then ds = RemoveLineFeedTags(ds)

                ' Marks all rows unchanged, so the returned table carries no pending edits from
                ' post-processing.
                ds.AcceptChanges()
                Return ds.Tables(0)
            Else
                Return Nothing
            End If

        Catch ex As System.Threading.ThreadAbortException
            'do nothing, happens on shutdown
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            If oConn IsNot Nothing Then oConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' The single lock shared by GetData, Refresh, RandomizeRows, OpenData and the timer handler.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the handler has to take the
    ''' lock.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer

    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed

        Try
            SyncLock _SyncRoot
                ' The previous reference is kept so rows are shuffled only when OpenData replaced
                ' _Data with a changed table; an unchanged result is not shuffled again.
                Dim oOldDataTable As DataTable = _Data
                OpenData()
                If _Randomize = True AndAlso oOldDataTable IsNot _Data Then
                    RandomizeRows()
                End If
            End SyncLock
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            ' Because the timer is one-shot, restarting it here after each load, including a
            ' failed one, starts the next wait only once the load has finished, so loads do not
            ' overlap.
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
        ' Cleared before disposal so a handler that is already running sees False in its Finally
        ' and does not restart the timer.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        ' Callers check HasNewData and call this once they have used the data; OpenData sets the
        ' flag again on the next changed load.
        _NewData = False
    End Sub
    Public Function HasNewData() As Boolean
        HasNewData = _NewData
    End Function
End Class
End Namespace
