' Loads an RSS or Atom feed into a DataTable for a PowerPoint presentation and keeps it current.
' Settings arrive as a line-feed separated tag string or through properties, and many setters mark
' the table as stale. GetData is the entry point: under one lock it may first take a cached table,
' then calls OpenData, which fetches through OpenDataWork. The RSS or Atom reader builds the rows
' and runs the shared filter, sort and selection steps, and OpenData swaps in the new table only
' when it differs from the old one. Refresh and a timer switched on by AutoRefresh drive later
' fetches. Changes reach callers through the NewData event and the HasNewData flag.
Imports System.Globalization
Imports System.Timers
Imports DP2010.DataProvider.modFunctions

Namespace DataProvider

Public Class RSSFeed

    ''' <summary>
    ''' Taken from the first field of the tag string and passed, with GUID and the presentation
    ''' filename, to every cache read and write.
    ''' </summary>
    Private _QueryID As String
    ''' <summary>
    ''' Backing field for GUID. It stays Nothing until the GUID getter creates a value or the tag or
    ''' setter supplies one.
    ''' </summary>
    Private _GUID As String

    Public Event LogEvent(Type As EventLogEntryType, Message As String)
    Public Event LogDebug(Message As String)
    Public Event NewData(Data As System.Data.DataTable)

    ''' <summary>
    ''' Number of passes through the fetch loop in OpenData. With 1, the first failure is rethrown
    ''' and the pause between attempts is never reached.
    ''' </summary>
    Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by setters that change what is fetched or how it is shaped, and by Refresh. It is
    ''' cleared by OpenData after a completed fetch and by GetData on a cache hit.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' UTC time of the last completed fetch, which Refresh compares against RefreshRate. OpenData
    ''' updates it both when the data changed and when it did not.
    ''' </summary>
    Private _LastRefresh As DateTime = New DateTime(630822816000000000)
    ''' <summary>
    ''' Set to True by OpenData when a fetch returns different data, and kept until ResetNewData.
    ''' </summary>
    Private _NewData As Boolean = False
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between fetches, used by the Refresh interval check and, when AutoRefresh is
    ''' switched on, for the timer interval.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False
    ''' <summary>
    ''' Once an Atom read succeeds, OpenDataWork skips the RSS attempt. Setting URL clears it.
    ''' </summary>
    Private _ConfirmedATOMFeed As Boolean = False

    ''' <summary>
    ''' The current table. OpenData, GetData and RandomizeRows replace it by assignment, so a caller
    ''' holding an earlier reference keeps the rows it already had.
    ''' </summary>
    Private _Data As System.Data.DataTable

    Private _QueryName As String = ""
    Private _URL As String = ""
    Private _RemoveHTML As Boolean = True
    Private _RemoveLineFeeds As Boolean = False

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

    Private _QueryTimeout As Integer = 30

    Private _UseDataCaching As Boolean

    'random row settings
    Private _Randomize As Boolean

    ''' <summary>
    ''' Presentation properties, handed to FilterDataTable together with the filter string.
    ''' </summary>
    Private _Variables As Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Created on first use by the AutoRefresh setter. Its Elapsed handler runs OpenData.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer

    ''' <summary>
    ''' Guards GetData and OpenData. GetData calls OpenData while holding it, which works because
    ''' SyncLock lets the same thread enter again.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Collections.Specialized.NameValueCollection, ByVal Tag As String)
        MyBase.New()

        ' Only the presentation's full name is kept, not the presentation object.
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        ' An empty tag leaves every setting at its field default. Otherwise the TagString setter
        ' applies the stored values.
        If Tag <> "" Then
            Me.TagString = Tag
        End If

    End Sub

    Public Property Variables As Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property


    Public Property TagString() As String
        Get

            ' Fields are joined with line feeds in a fixed order. Most Booleans go through CInt,
            ' giving -1 for True and 0 for False, while UseProxy is written as its text. Reading
            ' GUID here creates one if none exists yet, so the tag always carries an identifier.
            ' The filter string passes through EncodeSQLOneLine, and the setter reads it back with
            ' DecodeSQLOneLine.
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _URL & vbLf & CInt(_RemoveHTML) _
                & vbLf & _UseProxy & vbLf & _ProxyServer & vbLf & _ProxyPort & vbLf & _ProxyUsername _
                & vbLf & EncryptString(_ProxyPassword) & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) _
                & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_SortData) _
                & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 _
                & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows _
                & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) _
                & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CInt(_SpecialColumnSelection) _
                & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Tag As String)

            ' The first element becomes the query ID. Elements 1 to 4 are not read, and settings
            ' start at index 5.
            Dim strSplit() As String = Split(Tag, vbLf)

            _QueryID = strSplit(0)

            ' Each step increments first and then reads, so the first setting read is at index 5.
            ' A field is assigned only when its index exists, so a short tag leaves the later
            ' fields unchanged. For example, a tag with eight elements (upper bound 7) sets
            ' ContinuousRefresh, RefreshRate and QueryName from indices 5 to 7 and nothing else.
            Dim intCount As Integer = 4 '5th item in array (index 4)

            intCount += 1
            ' Text is converted to the field type implicitly, so "-1", "0", "True" or "False"
            ' become Booleans. Text that is neither a number nor a Boolean makes the assignment
            ' throw and stops the rest of the tag from being applied.
            If strSplit.GetUpperBound(0) >= intCount Then _ContinuousRefresh = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RefreshRate = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _QueryName = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _URL = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RemoveHTML = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _UseProxy = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ProxyServer = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ProxyPort = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ProxyUsername = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ProxyPassword = EncryptString(strSplit(intCount))

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _AddRowNumbers = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _DoNotRefreshBetween = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _DoNotRefreshBetweenBegin = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _DoNotRefreshBetweenEnd = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortData = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortColumn1 = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortColumn2 = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortColumn3 = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortAD1 = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortAD2 = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SortAD3 = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SpecialRowSelection = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RowSelectionStartPosition = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RowSelectionNumberOfRows = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RemoveLineFeeds = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _FilterData = strSplit(intCount)

            intCount += 1
            ' Read with DecodeSQLOneLine, the counterpart of the EncodeSQLOneLine call the getter
            ' uses for this position.
            If strSplit.GetUpperBound(0) >= intCount Then _FilterString = DecodeSQLOneLine(strSplit(intCount))

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _QueryTimeout = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ServerSideFirstRows = strSplit(intCount)
            intCount += 1
            ' Restores the stored identifier, so cache reads and writes use the value kept in the
            ' tag rather than a newly made one.
            If strSplit.GetUpperBound(0) >= intCount Then _GUID = strSplit(intCount)

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SpecialColumnSelection = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ColumnSelection = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ColumnsRightToLeft = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _Randomize = strSplit(intCount)

        End Set
    End Property

    Public Property GUID As String
        Get

            ' Created on first read and kept, so every later read, including those by the tag
            ' getter and the cache calls, returns the same value until the setter replaces it.
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If

            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
        End Set
    End Property

    ' LEVEL 1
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
            _ContinuousRefresh = Value
            ' Marks the table stale so the next GetData fetches again, even within the refresh
            ' interval.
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

    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value

            ' The interval is taken from RefreshRate only here, so a later RefreshRate change does
            ' not reach a running timer until AutoRefresh is set again. For example, RefreshRate
            ' 60 gives 60000 ms. System.Timers.Timer rejects an interval of zero or less, so a
            ' RefreshRate of 0 makes enabling throw.
            If _AutoRefresh Then
                If _tmrRefresh Is Nothing Then _tmrRefresh = New Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                ' Stopping keeps the timer object, so turning AutoRefresh back on reuses it.
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal Value As String)
            _URL = Value
            ' A new address may be in either format, so the next fetch probes it as RSS again.
            _ConfirmedATOMFeed = False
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

    ' LEVEL 2
    Public Property UseProxy() As Boolean
        Get
            Return _UseProxy
        End Get
        Set(ByVal Value As Boolean)
            _UseProxy = Value
        End Set
    End Property

    Public Property ProxyServer() As String
        Get
            Return _ProxyServer
        End Get
        Set(ByVal Value As String)
            _ProxyServer = Value
            ' Both readers read the proxy details at fetch time, so marking the table stale makes
            ' the next GetData use the new values.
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

    ' LEVEL 3
    Public Function Level1Completed() As Boolean
        ' True once an address is set. A URL made only of spaces still counts.
        If _URL IsNot Nothing AndAlso _URL.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function [Columns]() As List(Of String)
        Try
            Dim colColumns As New List(Of String)

            ' Loads the table only when none is loaded yet. An already loaded table is listed as
            ' it is, even if it is marked stale.
            If _Data Is Nothing Then
                OpenData()
            End If

            For Each col As System.Data.DataColumn In _Data.Columns
                colColumns.Add(col.ColumnName)
            Next

            ' Sorted alphabetically, so the list does not follow the table's own column order.
            colColumns.Sort()

            Return colColumns

        Catch ex As Exception
            ' Only the message is carried over, so the original exception type and stack trace are
            ' not kept. This also covers the case where _Data is still Nothing after OpenData and
            ' the loop fails.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ' LEVEL 4
    Public Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(ByVal value As Double)
            ' This setter, the row number, quiet window, sort, row selection and filter setters
            ' only store the value and do not mark the table stale, so the change shows once a
            ' fetch happens for another reason.
            _ServerSideFirstRows = value
        End Set
    End Property

    Public Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal Value As Boolean)
            _DoNotRefreshBetween = Value
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            ' Minutes since local midnight, as compared in OpenData's quiet window check. For
            ' example, 1320 is 22:00.
            _DoNotRefreshBetweenBegin = Value
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
        End Set
    End Property

    ' LEVEL 5
    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal Value As String)
            ' SortColumn1 to SortColumn3 are passed to SortDataLocal in order, with SortAD1 to
            ' SortAD3 as their matching directions.
            _SortColumn1 = Value
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
        End Set
    End Property

    ' LEVEL 6
    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            ' Passed with RowSelectionNumberOfRows to FilterSpecialRowSelection, which runs after
            ' filtering and sorting.
            _RowSelectionStartPosition = Value
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            ' Column selection is applied while a fetch builds the table, so a change needs a new
            ' fetch to show.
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
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' Zero is treated as unset and replaced by 30, which is also written back. Negative
            ' values are returned unchanged.
            If _QueryTimeout = 0 Then _QueryTimeout = 30
            Return _QueryTimeout
        End Get
        Set(ByVal value As Integer)
            _QueryTimeout = value
        End Set
    End Property

    Public Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal Value As Boolean)
            _Randomize = Value
            ' Marks the table stale so the next GetData fetches and, with randomizing on,
            ' reshuffles the rows.
            _NeedsRefresh = True
        End Set
    End Property

    Public Function GetData() As System.Data.DataTable
        SyncLock _SyncRoot

        ' The cache is read only when nothing is loaded yet, caching is on and continuous refresh
        ' is on. A hit clears the stale flag, so the cached table is served without a fetch, even
        ' if a setter had marked it stale before.
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then

            Dim objCache As Cache = New Cache

            Dim dt As System.Data.DataTable = objCache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)

            If dt IsNot Nothing Then
                _Data = dt
                _NeedsRefresh = False
            End If

        End If

        ' Fetches when no table exists (no cache, or a cache miss) or when the table is marked
        ' stale. Randomizing runs after every such fetch, so the rows are reshuffled even when
        ' OpenData found no change.
        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()

            If _Randomize Then
                RandomizeRows()
            End If

        End If

        ' Stays Nothing if no table could be loaded. An empty URL, for example, makes the reader
        ' return Nothing.
        Return _Data
        End SyncLock
    End Function

    Public Sub Refresh(Forced As Boolean)
        ' The flag is not cleared first, so a pending change made through a property setter still
        ' causes a fetch here, as do Forced and an elapsed interval. GetData also fetches when no
        ' table is loaded.

        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                ' For example, with a last fetch at 12:00:00 UTC and a rate of 60, a call before
                ' 12:01:00 leaves the flag alone and a later call sets it. Without continuous
                ' refresh the interval is ignored.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        GetData()
    End Sub

    Public Sub RandomizeRows()
        Try
            ' Does nothing unless randomizing is on and a table is loaded. The shuffled table
            ' replaces _Data and NewData announces it, so listeners get one NewData for each
            ' shuffle.
            If _Randomize Then
                If _Data IsNot Nothing Then
                    _Data = RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged, leaving the previous table in place.
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub

    Public Sub OpenData()
        ' Logged before the lock is taken, so this message can appear while another fetch still
        ' holds the lock.
        RaiseEvent LogDebug("OpenData " & _URL)
        SyncLock _SyncRoot

        For retries As Integer = 1 To ccRetries
            Try
                ' The quiet window applies only once data exists, so the first load always
                ' fetches. Times are minutes since local midnight, and both ends are inclusive.
                ' When End is below Begin, End gets 1440 added, and so does a current time before
                ' Begin. For example, Begin 1320 and End 360 become 1320 to 1800, so 23:00 (1380)
                ' and 03:00 (1620) are skipped.
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
                    ' check the current time to see if we can refresh at this time
                    Dim nowTime As Double = (Now.Hour * 60) + Now.Minute

                    Dim startTime As Double = DoNotRefreshBetweenBegin
                    Dim endTime As Double = DoNotRefreshBetweenEnd

                    If endTime < startTime Then
                        endTime += 1440
                        If nowTime < startTime Then nowTime += 1440
                    End If

                    If startTime <= nowTime And nowTime <= endTime Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here keeps the stale flag and last refresh time as they were, so
                        ' the next call checks the window again.
                        Exit Sub
                    End If
                End If

                ' The old reference is kept so DataTableModified can compare it with the fresh
                ' result. When nothing changed, the old table stays and the new one is dropped.
                Dim dtOld As System.Data.DataTable = _Data
                Dim dtNew As System.Data.DataTable = OpenDataWork(_URL)

                If DataTableModified(dtOld, dtNew) Then

                    LogMessageToFile("OpenData " & _URL & " new data detected.")

                    ' Stays True until ResetNewData, so a caller that polls HasNewData sees the
                    ' change even if it did not handle the event.
                    _NewData = True
                    _Data = dtNew

                    If _UseDataCaching Then
                        ' Write to cache
                        Dim objCache As New Cache
                        ' Only changed data is written, keyed by GUID, filename, query ID and the
                        ' refresh settings, the same values GetData passes when reading.
                        objCache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With randomizing on, NewData is held back here. When OpenData runs from
                    ' GetData, RandomizeRows then raises NewData for the shuffled table, and so
                    ' does the timer for new data.
                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If

                Else
                    LogMessageToFile("OpenData " & _URL & " no updates found.")
                End If

                ' Reached on both branches, so an unchanged result still counts as a completed
                ' fetch for the Refresh interval. An exception skips these lines and leaves the
                ' table marked stale.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime

            Catch ex As Threading.ThreadAbortException
                ' just ignore this exception
            Catch ex As Exception
                ' With ccRetries at 1 this branch always rethrows. The pause and later attempts
                ' apply only when ccRetries is greater than 1.
                If retries = 1 Then
                    Throw ex
                Else
                    Threading.Thread.Sleep(25)
                End If
            End Try
        Next
        End SyncLock

    End Sub

    Private Function OpenDataWork(ByVal RSSFeed As String) As System.Data.DataTable

        Try
            ' Until a read has confirmed Atom, each fetch tries RSS first.
            If _ConfirmedATOMFeed = False Then

                Return OpenDataWorkRSS(RSSFeed)

            Else

                Return OpenDataWorkATOM(RSSFeed)

            End If
        Catch ex As Exception

            ' A failure whose message contains "atom" in any letter case falls back to the Atom
            ' reader, and that reader's own errors reach the caller. Any other failure is
            ' rethrown to the caller.
            If ex.Message.ToLower.Contains("atom") Then
                Return OpenDataWorkATOM(RSSFeed)
            End If
            Throw

        End Try

        Return Nothing

    End Function

    Private Function OpenDataWorkRSS(ByVal RSSFeed As String) As System.Data.DataTable

        Try
            Dim dt As New System.Data.DataTable

            ' A new component is created for every fetch, so no feed object carries over between
            ' calls.
            Dim RSS As New nsoftware.IPWorksSSL.Rsss()
            RSS.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            ' QueryTimeOut turns an unset timeout of 0 into 30 before it is passed on.
            RSS.Timeout = QueryTimeOut

            ' An empty address gives Nothing rather than an error and skips the column setup.
            If RSSFeed <> "" Then
                Try
                    ' A port that is not an integer makes Integer.Parse throw. The Catch passes
                    ' that on, so the feed is not fetched without the configured proxy.
                    If _UseProxy Then
                        RaiseEvent LogDebug("Using proxy " & _ProxyServer & ":" & _ProxyPort)
                        RSS.Proxy.Server = _ProxyServer
                        RSS.Proxy.Port = Integer.Parse(_ProxyPort)
                        RSS.Proxy.User = _ProxyUsername
                        RSS.Proxy.Password = _ProxyPassword
                    End If
                Catch
                    If _UseProxy Then Throw
                End Try

                ' Optionally set the UserAgent property to the name of the application.
                RSS.Config("UserAgent=" & My.Application.Info.ProductName)
                ' Network and parse errors from the fetch reach the outer Catch and are rethrown
                ' with their message, which OpenDataWork then checks for the word atom.
                RSS.GetFeed(RSSFeed)

                ' Replaces the empty table made at the start. Sequence and PubDate are typed, and
                ' the other columns hold strings.
                dt = New System.Data.DataTable("items")

                With dt
                    .Columns.Add("Sequence", Type.GetType("System.Double"))
                    .Columns.Add("Author")
                    .Columns.Add("Category")
                    .Columns.Add("CategoryDomain")
                    .Columns.Add("Comments")
                    .Columns.Add("Description")
                    .Columns.Add("Link")
                    .Columns.Add("PubDate", Type.GetType("System.DateTime"))
                    .Columns.Add("Source")
                    .Columns.Add("SourceURL")
                    .Columns.Add("Title")
                    .Columns.Add("EnclosureURL")
                End With


                For intPos As Integer = 0 To RSS.Items.Count - 1

                    ' StripTags receives the RemoveHTML flag, so it decides whether tags are
                    ' removed. The cleaned values are written back into the component's items and
                    ' then copied into the row.
                    RSS.Items(intPos).Author = StripTags(_RemoveHTML, RSS.Items(intPos).Author)
                    RSS.Items(intPos).Category = StripTags(_RemoveHTML, RSS.Items(intPos).Category)
                    RSS.Items(intPos).CategoryDomain = StripTags(_RemoveHTML, RSS.Items(intPos).CategoryDomain)
                    RSS.Items(intPos).Comments = StripTags(_RemoveHTML, RSS.Items(intPos).Comments)
                    RSS.Items(intPos).Description = StripTags(_RemoveHTML, RSS.Items(intPos).Description)
                    RSS.Items(intPos).Link = StripTags(_RemoveHTML, RSS.Items(intPos).Link)
                    RSS.Items(intPos).Source = StripTags(_RemoveHTML, RSS.Items(intPos).Source)
                    RSS.Items(intPos).Title = StripTags(_RemoveHTML, RSS.Items(intPos).Title)

                    Dim strEnclosureURL As String = ""
                    ' The standard enclosure is the starting value. Each media lookup below that
                    ' returns without throwing replaces it, so a thumbnail URL wins over a content
                    ' URL, which wins over the enclosure.
                    strEnclosureURL = RSS.Items(intPos).EnclosureUrl

                    ' PURPOSE is just to get to enclosure URL
                    ' everything else accomplished by standard code now

                    Try
                        ' Paths use a 1-based item index, so the item at intPos 0 is queried as
                        ' item[1]. A lookup that throws is ignored and keeps the earlier value.
                        strEnclosureURL = RSS.GetProperty("item[" & intPos + 1 & "]/media:content@url")
                    Catch ex As Exception

                    End Try

                    Try
                        strEnclosureURL = RSS.GetProperty("item[" & intPos + 1 & "]/media:thumbnail@url")
                    Catch ex As Exception

                    End Try

                    RSS.Items(intPos).EnclosureUrl = StripTags(_RemoveHTML, strEnclosureURL)

                    If _RemoveLineFeeds = True Then
                        RSS.Items(intPos).Author = StripLineFeeds(RSS.Items(intPos).Author)
                        RSS.Items(intPos).Category = StripLineFeeds(RSS.Items(intPos).Category)
                        RSS.Items(intPos).CategoryDomain = StripLineFeeds(RSS.Items(intPos).CategoryDomain)
                        RSS.Items(intPos).Comments = StripLineFeeds(RSS.Items(intPos).Comments)
                        RSS.Items(intPos).Description = StripLineFeeds(RSS.Items(intPos).Description)
                        RSS.Items(intPos).Link = StripLineFeeds(RSS.Items(intPos).Link)
                        RSS.Items(intPos).Source = StripLineFeeds(RSS.Items(intPos).Source)
                        RSS.Items(intPos).Title = StripLineFeeds(RSS.Items(intPos).Title)
                        RSS.Items(intPos).EnclosureUrl = StripLineFeeds(strEnclosureURL)
                    End If

                    Dim dr As System.Data.DataRow = dt.NewRow

                    ' Sequence records feed order starting at 1, so it still holds the original
                    ' position after sorting.
                    dr("Sequence") = intPos + 1
                    dr("Author") = RSS.Items(intPos).Author
                    dr("Category") = RSS.Items(intPos).Category
                    dr("CategoryDomain") = RSS.Items(intPos).CategoryDomain
                    dr("Comments") = RSS.Items(intPos).Comments
                    dr("Description") = RSS.Items(intPos).Description
                    dr("Link") = RSS.Items(intPos).Link

                    ' Dates that IsDate accepts are parsed with en-US rules. Others go through
                    ' ConvertDateTime, and anything it cannot parse becomes DBNull instead of
                    ' failing the whole feed.
                    If IsDate(RSS.Items(intPos).PubDate) Then
                        dr("PubDate") = ConvertDateToLocalCulture(RSS.Items(intPos).PubDate)
                    Else
                        Try
                            dr("PubDate") = ConvertDateTime(RSS.Items(intPos).PubDate)
                        Catch ex As Exception
                            dr("PubDate") = DBNull.Value
                        End Try
                    End If

                    dr("Source") = RSS.Items(intPos).Source
                    dr("SourceURL") = RSS.Items(intPos).SourceURL
                    dr("Title") = RSS.Items(intPos).Title

                    dr("EnclosureUrl") = RSS.Items(intPos).EnclosureUrl

                    dt.Rows.Add(dr)

                Next

                ' Marks the built rows as unchanged before the shared steps run on the table.
                dt.AcceptChanges()

                ' The later steps run in a fixed order, each on the previous result: text
                ' replacement, filter, sort, row selection, column selection, row numbers, then
                ' HTML and line feed removal. Row selection therefore picks from rows that are
                ' already filtered and sorted.
                dt = TextReplacements(dt)

                If _FilterData Then dt = FilterDataTable(_PresentationFilename, dt, _FilterString, _Variables)
                If _SortData Then dt = SortDataLocal(dt, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                If _SpecialRowSelection Then dt = FilterSpecialRowSelection(dt, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                If _SpecialColumnSelection Then dt = FilterSpecialColumnSelection(dt, _ColumnSelection)
                If _AddRowNumbers Then dt = AddRowNumber(dt)
                ' Runs over the finished table, in addition to the per-field StripTags calls
                ' above.
                If _RemoveHTML Then dt = RemoveHTMLTags(dt)
                If _RemoveLineFeeds Then dt = RemoveLineFeedTags(dt)

                dt.AcceptChanges()

                Return dt

            Else

                Return Nothing

            End If

        Catch ex As Threading.ThreadAbortException
            ' just ignore this exception
        Catch ex As Exception
            ' Only the message is kept, and OpenDataWork searches that message for the word atom.
            Throw New Exception(ex.Message)
        End Try

        Return Nothing

    End Function

    Private Function OpenDataWorkATOM(ByVal RSSFeed As String) As System.Data.DataTable

        Try
            Dim dt As New System.Data.DataTable

            Dim ATOM As New nsoftware.IPWorksSSL.Atoms()
            ATOM.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
            ATOM.Timeout = QueryTimeOut

            If RSSFeed <> "" Then

                Try
                    If _UseProxy Then
                        RaiseEvent LogDebug("Using proxy " & _ProxyServer & ":" & _ProxyPort)
                        ATOM.Proxy.Server = _ProxyServer
                        ATOM.Proxy.Port = Integer.Parse(_ProxyPort)
                        ATOM.Proxy.User = _ProxyUsername
                        ATOM.Proxy.Password = _ProxyPassword
                    End If
                Catch
                    If _UseProxy Then Throw
                End Try

                ' Optionally set the UserAgent property to the name of the application.
                ATOM.Config("UserAgent=" & My.Application.Info.ProductName)
                ATOM.GetFeed(RSSFeed)

                ' The Atom table has nine columns and lacks Comments, Description and SourceURL,
                ' so Columns lists a different set depending on which reader succeeded.
                dt = New System.Data.DataTable("items")

                With dt
                    .Columns.Add("Sequence", Type.GetType("System.Double"))
                    .Columns.Add("Author")
                    .Columns.Add("Category")
                    .Columns.Add("CategoryDomain")
                    .Columns.Add("Link")
                    .Columns.Add("PubDate", Type.GetType("System.DateTime"))
                    .Columns.Add("Source")
                    .Columns.Add("Title")
                    .Columns.Add("EnclosureURL")
                End With

                ' Entry fields are mapped onto the RSS column names: AuthorName to Author,
                ' CategoryLabel to Category, CategoryTerm to CategoryDomain, LinkHref to Link and
                ' Published to PubDate.
                For intPos As Integer = 0 To ATOM.Entries.Count - 1

                    ATOM.Entries(intPos).AuthorName = StripTags(_RemoveHTML, ATOM.Entries(intPos).AuthorName)
                    ATOM.Entries(intPos).CategoryLabel = StripTags(_RemoveHTML, ATOM.Entries(intPos).CategoryLabel)
                    ATOM.Entries(intPos).CategoryTerm = StripTags(_RemoveHTML, ATOM.Entries(intPos).CategoryTerm)
                    ATOM.Entries(intPos).LinkHref = StripTags(_RemoveHTML, ATOM.Entries(intPos).LinkHref)
                    ATOM.Entries(intPos).Source = StripTags(_RemoveHTML, ATOM.Entries(intPos).Source)
                    ATOM.Entries(intPos).Title = StripTags(_RemoveHTML, ATOM.Entries(intPos).Title)

                    ' There is no standard enclosure to start from, so the URL stays empty unless
                    ' a media lookup succeeds. A thumbnail lookup that returns without throwing
                    ' wins over a content lookup.
                    Dim strEnclosureURL As String = ""

                    Try
                        strEnclosureURL = ATOM.GetProperty("item[" & intPos + 1 & "]/media:content@url")
                    Catch ex As Exception

                    End Try

                    Try
                        strEnclosureURL = ATOM.GetProperty("item[" & intPos + 1 & "]/media:thumbnail@url")
                    Catch ex As Exception

                    End Try

                    strEnclosureURL = StripTags(_RemoveHTML, strEnclosureURL)

                    If _RemoveLineFeeds Then
                        ATOM.Entries(intPos).AuthorName = StripLineFeeds(ATOM.Entries(intPos).AuthorName)
                        ATOM.Entries(intPos).CategoryLabel = StripLineFeeds(ATOM.Entries(intPos).CategoryLabel)
                        ATOM.Entries(intPos).CategoryTerm = StripLineFeeds(ATOM.Entries(intPos).CategoryTerm)
                        ATOM.Entries(intPos).LinkHref = StripLineFeeds(ATOM.Entries(intPos).LinkHref)
                        ATOM.Entries(intPos).Source = StripLineFeeds(ATOM.Entries(intPos).Source)
                        ATOM.Entries(intPos).Title = StripLineFeeds(ATOM.Entries(intPos).Title)
                        strEnclosureURL = StripLineFeeds(strEnclosureURL)
                    End If

                    Dim dr As System.Data.DataRow = dt.NewRow

                    dr("Sequence") = intPos + 1
                    dr("Author") = ATOM.Entries(intPos).AuthorName
                    dr("Category") = ATOM.Entries(intPos).CategoryLabel
                    dr("CategoryDomain") = ATOM.Entries(intPos).CategoryTerm
                    dr("Link") = ATOM.Entries(intPos).LinkHref
                    If IsDate(ATOM.Entries(intPos).Published) Then
                        dr("PubDate") = ConvertDateToLocalCulture(ATOM.Entries(intPos).Published)
                    Else
                        Try
                            dr("PubDate") = ConvertDateTime(ATOM.Entries(intPos).Published)
                        Catch ex As Exception
                            dr("PubDate") = DBNull.Value
                        End Try
                    End If

                    dr("Source") = ATOM.Entries(intPos).Source
                    dr("Title") = ATOM.Entries(intPos).Title
                    dr("EnclosureUrl") = strEnclosureURL

                    dt.Rows.Add(dr)

                Next

                dt.AcceptChanges()

                ' Nine columns were added above, so reaching this point confirms Atom. Later
                ' fetches then skip the RSS attempt until URL is set again.
                If dt.Columns.Count > 0 Then
                    _ConfirmedATOMFeed = True
                End If

                ' Uses the same post-processing steps, in the same order, as the RSS reader.
                dt = TextReplacements(dt)

                If _FilterData Then dt = FilterDataTable(_PresentationFilename, dt, _FilterString, _Variables)
                If _SortData Then dt = SortDataLocal(dt, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                If _SpecialRowSelection Then dt = FilterSpecialRowSelection(dt, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                If _SpecialColumnSelection Then dt = FilterSpecialColumnSelection(dt, _ColumnSelection)
                If _AddRowNumbers Then dt = AddRowNumber(dt)
                If _RemoveHTML Then dt = RemoveHTMLTags(dt)
                If _RemoveLineFeeds Then dt = RemoveLineFeedTags(dt)

                dt.AcceptChanges()

                Return dt

            Else

                Return Nothing

            End If

        Catch ex As Threading.ThreadAbortException
            ' just ignore this exception
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Nothing

    End Function

#Region "Date functions"
    Private Shared Function ConvertDateTime(ByVal inputValue As String) As DateTime
        Dim parsedDateTime As DateTime

        If inputValue Is Nothing Then
            Return DateTime.MinValue
        End If

        ' The last three characters are cut before parsing, so a value ending in a zone label such
        ' as " EST" is parsed without it, and the remaining time is treated as UTC. A value of
        ' three characters or fewer gives MinValue.
        If inputValue.Length > 3 Then
            inputValue = inputValue.Substring(0, inputValue.Length - 3)
        Else
            Return DateTime.MinValue
        End If

        ' AssumeUniversal plus SpecifyKind(Utc) make the parsed value a UTC time, which
        ' ToLocalTime shifts to the machine's zone. A failed parse throws, and both readers turn
        ' that into DBNull.
        If DateTime.TryParse(inputValue, CultureInfo.CurrentCulture, DateTimeStyles.AssumeUniversal, parsedDateTime) Then
            parsedDateTime = DateTime.SpecifyKind(parsedDateTime, DateTimeKind.Utc)
            Return parsedDateTime.ToLocalTime()
        Else
            Throw New ArgumentException("Invalid date was provided!")
        End If
    End Function
#End Region

#Region " Refresh Timer "
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, _
                                   ByVal e As System.Timers.ElapsedEventArgs) _
                                   Handles _tmrRefresh.Elapsed

        Try
            ' The reference is compared after the fetch. OpenData swaps _Data only when the data
            ' changed, so rows are reshuffled, and NewData raised for them, only for new data.
            Dim OldData As DataTable = _Data
            OpenData()
            If _Randomize AndAlso OldData IsNot _Data Then RandomizeRows()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Restarts the timer after a success or a failure, as long as AutoRefresh is still on.
            If Not _tmrRefresh Is Nothing Then
                If _AutoRefresh Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try

    End Sub
#End Region

    Private Function ConvertDateToLocalCulture(ByVal d As String) As DateTime
        ' Parses with en-US rules whatever the current culture, so a numeric date such as 03/04 is
        ' read as month then day.
        Dim ci As CultureInfo = New CultureInfo("en-US")
        Return Convert.ToDateTime(d, ci)
    End Function


    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Cleared before disposing, so an Elapsed handler that reaches its Finally afterward does
        ' not start the timer again.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the flag set by OpenData. Call it after handling a change so that HasNewData reports
    ''' only later changes.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

End Class

End Namespace
