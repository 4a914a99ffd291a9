Imports System.IO
Imports System.Timers

Namespace DataProvider

''' <summary>
''' Holds one Twitter query's settings and its last fetched table: the news feed, one user's
''' tweets or a search, read through the Twitter provider (System.Data.CData.Twitter). Fetches run
''' through OpenData, either on demand or from the refresh timer.
''' </summary>
Public Class Twitter

    Private _QueryID As String
    Private _GUID As String

    Public Event LogEvent(Type As EventLogEntryType, Message As String)
    Public Event LogDebug(Message As String)
    Public Event NewData(Data As System.Data.DataTable)

    Const ccRetries As Integer = 1

    Private _NeedsRefresh As Boolean = False
    Private _LastRefresh As DateTime = New DateTime(630822816000000000)
    Private _NewData As Boolean = False
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    Private _Data As System.Data.DataTable

    Private _QueryName As String = ""
    ''' <summary>
    ''' 0 is the user's news feed, 1 is the tweets of FromUser, 2 is a search for SearchTerm.
    ''' </summary>
    Private _Selection As Double = 0
    Private _FromUser As String = ""
    Private _SearchTerm As String = ""
    Private _ExcludeRetweets As Boolean = False
    Private _DownloadUserProfileImages As Boolean = False
    Private _DownloadFeaturedImages As Boolean = False
    Private _ForValidationOnly As Boolean = False
    Private _RemoveHTML As Boolean = True
    Private _RemoveLineFeeds As Boolean = False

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

    Private _Randomize As Boolean

    Private _Variables As Collections.Specialized.NameValueCollection

    Private WithEvents _tmrRefresh As System.Timers.Timer
    Private ReadOnly _SyncRoot As New Object

    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As Collections.Specialized.NameValueCollection, ByVal Tag As String)
        MyBase.New()

        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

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

    ''' <summary>
    ''' The getter writes each Boolean as CInt, so True becomes -1 and False 0. The setter turns
    ''' those numeric strings back into Booleans, where any non-zero value reads as True.
    ''' </summary>
    Public Property TagString() As String
        Get
            ' The same fixed order as the other providers: item 0 is the query ID, settings start
            ' at item 5. New fields go at the end, in both the getter and the setter.
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _Selection _
                & vbLf & _FromUser & vbLf & _SearchTerm & vbLf & CInt(_ExcludeRetweets) & vbLf & CInt(_DownloadUserProfileImages) _
                & vbLf & CInt(_DownloadFeaturedImages) & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) _
                & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_SortData) _
                & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 _
                & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows _
                & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) _
                & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CInt(_SpecialColumnSelection) _
                & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Tag As String)

            ' A tag split on vbLf yields one item per field. A shorter tag, for example one saved
            ' before later fields were appended, simply yields fewer items.
            Dim strSplit() As String = Split(Tag, vbLf)

            ' Item 0 is kept apart from the settings and is passed, together with GUID and the
            ' presentation file name, to every cache read and write.
            _QueryID = strSplit(0)

            Dim intCount As Integer = 4 '5th item in array (index 4)

            ' The counter is raised before each read, so the first setting comes from index 5 and
            ' each later field from the next index in getter order.
            intCount += 1
            ' Each read is guarded by the upper bound, so a missing item leaves that field at its
            ' current or default value instead of failing. An item that is present but not
            ' convertible still throws.
            If strSplit.GetUpperBound(0) >= intCount Then _ContinuousRefresh = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RefreshRate = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _QueryName = strSplit(intCount)

            intCount += 1
            ' Selection is stored as a Double, so the item "2" becomes 2.0, which the Case 2
            ' branches elsewhere match.
            If strSplit.GetUpperBound(0) >= intCount Then _Selection = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _FromUser = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _SearchTerm = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ExcludeRetweets = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _DownloadUserProfileImages = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _DownloadFeaturedImages = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _RemoveHTML = strSplit(intCount)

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
            ' The filter item is decoded with DecodeSQLOneLine, the counterpart of the
            ' EncodeSQLOneLine the getter applies to the same position.
            If strSplit.GetUpperBound(0) >= intCount Then _FilterString = DecodeSQLOneLine(strSplit(intCount))

            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _QueryTimeout = strSplit(intCount)
            intCount += 1
            If strSplit.GetUpperBound(0) >= intCount Then _ServerSideFirstRows = strSplit(intCount)
            intCount += 1
            ' Reading the GUID back keeps the cache key stable across save and load; without it
            ' the GUID getter would create a new one.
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

    ''' <summary>
    ''' The GUID is created on first read when none was loaded. Because the TagString getter reads
    ''' this property, the first serialization fixes the value that is then saved with the tag.
    ''' </summary>
    Public Property GUID As String
        Get
            If _GUID Is Nothing Then
                _GUID = System.Guid.NewGuid.ToString
            End If
            Return _GUID
        End Get
        Set(ByVal value As String)
            _GUID = value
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
    ''' This and most setters below raise _NeedsRefresh, so the next GetData or Refresh fetches
    ''' again instead of returning the held table.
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

    ''' <summary>
    ''' Turning this on replaces any existing timer with a new one that fires every RefreshRate
    ''' seconds. Turning it off only stops the timer, which is kept for a later restart.
    ''' </summary>
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value

            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New Timers.Timer
                ' The rate is in seconds and the timer interval in milliseconds, so the default
                ' rate of 60 gives an interval of 60000.
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    ' Stop is paired with the check of _AutoRefresh in the Elapsed handler's
                    ' Finally block, which does not restart a timer once this flag is False.
                    _tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

#Region "Twitter properties"

    Public Property Selection() As Double
        Get
            Return _Selection
        End Get
        Set(ByVal Value As Double)
            _Selection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FromUser() As String
        Get
            Return _FromUser
        End Get
        Set(ByVal Value As String)
            _FromUser = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SearchTerm() As String
        Get
            Return _SearchTerm
        End Get
        Set(ByVal Value As String)
            _SearchTerm = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ExcludeRetweets() As Boolean
        Get
            Return _ExcludeRetweets
        End Get
        Set(ByVal Value As Boolean)
            _ExcludeRetweets = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DownloadUserProfileImages() As Boolean
        Get
            Return _DownloadUserProfileImages
        End Get
        Set(ByVal Value As Boolean)
            _DownloadUserProfileImages = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DownloadFeaturedImages() As Boolean
        Get
            Return _DownloadFeaturedImages
        End Get
        Set(ByVal Value As Boolean)
            _DownloadFeaturedImages = Value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Set by the dialog for a connection check: the fetch asks for one tweet only. Not saved.
    ''' </summary>
    Public Property ForValidationOnly() As Boolean
        Get
            Return _ForValidationOnly
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the other setters, this one does not raise _NeedsRefresh. It only changes the
            ' command built by the next fetch.
            _ForValidationOnly = Value
        End Set
    End Property

#End Region

#Region "Shared Properties"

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

    ''' <summary>
    ''' A stored 0, which a tag item of "0" can produce, is read back as 30 seconds. The fix-up is
    ''' written into the field, so it sticks.
    ''' </summary>
    Public Property QueryTimeOut() As Integer
        Get
            If _QueryTimeout = 0 Then _QueryTimeout = 30
            Return _QueryTimeout
        End Get
        Set(ByVal value As Integer)
            ' The timeout is not part of the refresh flag; it takes effect when the next
            ' connection string is built.
            _QueryTimeout = value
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

    'Used to determine if the Configuration Wizard has completed all of the required settings
    Public Function Level1Completed() As Boolean
        ' The news feed needs nothing more; a user or search selection needs its text.
        Select Case _Selection
            ' These checks compare a Double with 1 and 2, so only those exact selection values
            ' need text. Any other value, including 0, counts as complete.
            Case 1
                Return _FromUser <> ""
            Case 2
                Return _SearchTerm <> ""
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The column names of the current data, sorted alphabetically. Loads the data on first use.
    ''' </summary>
    Public Function Columns() As List(Of String)
        ' Any failure is rethrown as a new Exception that carries only the message text.
        Try
            Dim myRetList As New List(Of String)
            ' When nothing is loaded yet, this calls OpenData directly, bypassing the cache read
            ' and the randomizing that GetData performs.
            If _Data Is Nothing Then OpenData()
            If _Data IsNot Nothing Then
                For Each myColumn As System.Data.DataColumn In _Data.Columns
                    myRetList.Add(myColumn.ColumnName)
                Next
            End If
            ' The names are sorted alphabetically, so the list order differs from the column order
            ' in the table, where Sequence is first.
            myRetList.Sort()
            Return myRetList
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This returns the held table. It fills the table from the cache or the provider only when
    ''' none is held or a refresh is pending.
    ''' </summary>
    Public Function GetData() As System.Data.DataTable
        ' The lock is shared with Refresh and the timer handler. Monitor locks are re-entrant, so
        ' Refresh can call GetData while already holding this lock.
        SyncLock _SyncRoot

        ' The cache is consulted only when nothing is loaded, caching is on and continuous refresh
        ' is on. A cache hit clears the refresh flag, so no fetch follows in this call.
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
            Dim objCache As Cache = New Cache
            Dim dt As System.Data.DataTable = objCache.ReadCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If dt IsNot Nothing Then
                _Data = dt
                _NeedsRefresh = False
            End If
        End If

        ' A fetch happens if the cache gave nothing or a refresh is pending. Randomizing comes
        ' after OpenData because OpenData leaves the NewData event to RandomizeRows when Randomize
        ' is set.
        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()
            If _Randomize Then
                RandomizeRows()
            End If
        End If

        Return _Data
        End SyncLock
    End Function

    ''' <summary>
    ''' Forced always flags a refresh. Otherwise the flag is raised only under continuous refresh
    ''' once RefreshRate seconds have passed since the last fetch, compared in UTC. A flag raised
    ''' earlier by a setter stays raised in either case.
    ''' </summary>
    Public Sub Refresh(Forced As Boolean)
        SyncLock _SyncRoot

        If Forced Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh Then
                ' For example, with a rate of 60 and a last refresh at 10:00:00 UTC, a call at
                ' 10:00:30 leaves the flag unchanged, and a call at 10:01:01 sets it.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If

        ' GetData does the actual work and clears the flag when the fetch completes, so repeated
        ' calls within the rate do not fetch again.
        GetData()
        End SyncLock
    End Sub

    ''' <summary>
    ''' This shuffles the held table through RandomizeDataTable and raises NewData with the result.
    ''' Errors are logged and swallowed, leaving the previous table in place.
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
    ''' This fetches through OpenDataWork and replaces _Data only when DataTableModified reports a
    ''' change. It then writes the cache and, unless Randomize is set, raises NewData.
    ''' </summary>
    Public Sub OpenData()
        ' The log line includes ToString, which names the selection, for example "All Tweets from
        ' user " followed by the user.
        RaiseEvent LogDebug("OpenData Twitter " & Me.ToString)

        ' The loop makes ccRetries attempts. On the last failed attempt the exception is rethrown,
        ' and earlier failures pause 25 ms before trying again.
        For retries As Integer = 1 To ccRetries
            Try
                ' The quiet window applies only once data is held, so the first load is never
                ' skipped by it.
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then
                    ' Times are minutes since midnight in local time; for example, 14:30 gives
                    ' 870.
                    Dim nowTime As Double = (Now.Hour * 60) + Now.Minute
                    Dim startTime As Double = DoNotRefreshBetweenBegin
                    Dim endTime As Double = DoNotRefreshBetweenEnd
                    ' A window that crosses midnight is unrolled onto a second day. For begin 1320
                    ' (22:00) and end 360 (06:00), end becomes 1800. At 02:00 the time 120 becomes
                    ' 1560, which lies inside, so the refresh is skipped; at 12:00 the time 720
                    ' becomes 2160, which lies outside, so it runs.
                    If endTime < startTime Then
                        endTime += 1440
                        If nowTime < startTime Then nowTime += 1440
                    End If
                    If startTime <= nowTime And nowTime <= endTime Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here does not clear _NeedsRefresh or update _LastRefresh, so the
                        ' refresh stays pending until a call outside the window.
                        Exit Sub
                    End If
                End If

                ' The old table is compared with the new one, so an unchanged fetch keeps the
                ' existing object. The timer handler relies on this when it decides whether to
                ' randomize.
                Dim dtOld As System.Data.DataTable = _Data
                Dim dtNew As System.Data.DataTable = OpenDataWork()

                If DataTableModified(dtOld, dtNew) Then
                    LogMessageToFile("OpenData Twitter new data detected.")
                    ' _NewData stays True until ResetNewData is called, even across later fetches
                    ' that find no change.
                    _NewData = True
                    _Data = dtNew

                    If _UseDataCaching Then
                        Dim objCache As New Cache
                        objCache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    If Not _Randomize Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData Twitter no updates found.")
                End If

                ' The flag is cleared and the time is stamped whether or not the data changed, so
                ' Refresh measures the next interval from this fetch.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime

            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                If retries = ccRetries Then
                    Throw ex
                Else
                    Threading.Thread.Sleep(25)
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' The provider keeps the account's tokens in a file beside the Google account files; it is
    ''' written at the first sign-in.
    ''' </summary>
    Private Function TwitterConnectionString() As String
        ' OAuth tokens are read from and refreshed into Twitter.txt in the folder of the Google
        ' Sheets authentication file. The timeout value comes from QueryTimeOut, so 0 becomes 30.
        Return "InitiateOAuth=GETANDREFRESH;OAuthSettingsLocation=" & Path.Combine(Path.GetDirectoryName(GoogleSheetsAuthenticationFile()), "Twitter.txt") & ";Timeout=" & QueryTimeOut
    End Function

    ''' <summary>
    ''' This builds one query from Selection, fills a raw table and copies it with a Sequence column
    ''' and a FeaturedImage column, applying the row cap, the retweet exclusion and the image
    ''' downloads. It then runs the shared post-processing steps in a fixed order.
    ''' </summary>
    Private Function OpenDataWork() As System.Data.DataTable
        Dim myConnection As CData.Twitter.TwitterConnection = Nothing
        Try
            ' The connection is declared outside the Try, so the Finally block can close it after
            ' a failure at any step.
            myConnection = New CData.Twitter.TwitterConnection(TwitterConnectionString)
            myConnection.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            myConnection.Open()

            Dim myCommand As CData.Twitter.TwitterCommand = myConnection.CreateCommand()
            ' Tweets is the home timeline; with a user or search terms it lists those tweets.
            Select Case _Selection
                Case 1
                    ' The user name and search terms go in as parameters, not as text spliced into
                    ' the SQL.
                    myCommand.CommandText = "SELECT * FROM Tweets WHERE From_User_Screen_Name = @FromUser"
                    myCommand.Parameters.Add(New CData.Twitter.TwitterParameter("@FromUser", _FromUser))
                Case 2
                    myCommand.CommandText = "SELECT * FROM Tweets WHERE SearchTerms = @SearchTerms"
                    myCommand.Parameters.Add(New CData.Twitter.TwitterParameter("@SearchTerms", _SearchTerm))
                Case Else
                    myCommand.CommandText = "SELECT * FROM Tweets"
            End Select
            ' A validation fetch asks the provider for one row only, after the WHERE clause for
            ' the chosen selection.
            If _ForValidationOnly Then myCommand.CommandText &= " LIMIT 1"
            myCommand.CommandType = CommandType.Text

            Dim dtTweets As New System.Data.DataTable("Tweets")
            Dim myAdapter As New CData.Twitter.TwitterDataAdapter(myCommand)
            myAdapter.Fill(dtTweets)
            ' The connection is closed once the fill is done, before the slower per-row copying
            ' and image downloads.
            myConnection.Close()

            ' Sequence keeps the order of the tweets as Twitter gave them, newest first.
            Dim dt As System.Data.DataTable = dtTweets.Clone()
            ' Clone copies the schema without rows. Sequence is inserted at position 0, so it is
            ' the first column in every result.
            dt.Columns.Add("Sequence", Type.GetType("System.Double")).SetOrdinal(0)
            ' FeaturedImage is added even when the provider returns no Media column, so later
            ' steps and the slide can always refer to it.
            If Not dt.Columns.Contains("FeaturedImage") Then dt.Columns.Add("FeaturedImage")

            ' A cap of 0 or less means no practical limit. Rows skipped as retweets do not count
            ' toward it, so a cap of 10 yields up to 10 kept tweets.
            Dim MaxRows As Double = 999999999
            If _ServerSideFirstRows > 0 Then MaxRows = _ServerSideFirstRows

            For Each drTweet As System.Data.DataRow In dtTweets.Rows
                ' The check runs before each source row, so the loop stops as soon as the output
                ' reaches the cap.
                If dt.Rows.Count >= MaxRows Then Exit For
                ' A retweet carries the id of the tweet it repeats.
                If _ExcludeRetweets AndAlso dtTweets.Columns.Contains("Retweeted_Status_Id") AndAlso drTweet("Retweeted_Status_Id") & "" <> "" Then Continue For

                ' Values are copied by column name, which works because dt was cloned from
                ' dtTweets and only had extra columns added.
                Dim dr As System.Data.DataRow = dt.NewRow
                For Each col As System.Data.DataColumn In dtTweets.Columns
                    dr(col.ColumnName) = drTweet(col)
                Next
                ' Sequence is the count of kept rows plus one, so kept tweets are numbered 1, 2, 3
                ' and the numbering has no gaps where retweets were dropped.
                dr("Sequence") = dt.Rows.Count + 1

                ' The featured image is the first media URL found in the tweet's Media JSON, or ""
                ' when there is none.
                If dtTweets.Columns.Contains("Media") Then dr("FeaturedImage") = MediaURL(drTweet("Media") & "")
                ' When downloading is on, the URL is replaced by a local file path, or left as the
                ' URL if the download fails.
                If _DownloadFeaturedImages AndAlso dr("FeaturedImage") & "" <> "" Then
                    dr("FeaturedImage") = GetImageLocally(dr("FeaturedImage"))
                End If
                ' Profile image URLs are replaced in place, in the provider's own column, rather
                ' than in a new column.
                If _DownloadUserProfileImages AndAlso dtTweets.Columns.Contains("From_User_Profile_Image_Url") AndAlso drTweet("From_User_Profile_Image_Url") & "" <> "" Then
                    dr("From_User_Profile_Image_Url") = GetImageLocally(drTweet("From_User_Profile_Image_Url"))
                End If

                dt.Rows.Add(dr)
            Next

            ' AcceptChanges marks the built rows as unchanged before the shared steps run.
            dt.AcceptChanges()

            ' The shared steps run in this order, each taking the table returned by the one
            ' before. For example, row selection picks from rows that are already filtered and
            ' sorted, and row numbers are added after row and column selection.
            dt = TextReplacements(dt)

            ' The filter also receives the presentation file name and the presentation properties.
            If _FilterData Then dt = FilterDataTable(_PresentationFilename, dt, _FilterString, _Variables)
            If _SortData Then dt = SortDataLocal(dt, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
            If _SpecialRowSelection Then dt = FilterSpecialRowSelection(dt, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
            If _SpecialColumnSelection Then dt = FilterSpecialColumnSelection(dt, _ColumnSelection)
            If _AddRowNumbers Then dt = AddRowNumber(dt)
            If _RemoveHTML Then dt = RemoveHTMLTags(dt)
            If _RemoveLineFeeds Then dt = RemoveLineFeedTags(dt)

            dt.AcceptChanges()

            Return dt

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogMessageToFile("Twitter OpenDataWork " & ex.Message)
            ' The error is logged with the message, then rethrown as a new Exception that carries
            ' only the message, which OpenData's retry loop receives.
            Throw New Exception(ex.Message)
        Finally
            If myConnection IsNot Nothing Then myConnection.Close()
        End Try

        ' This is reached only after the ThreadAbortException catch, which returns no table.
        Return Nothing
    End Function

    ''' <summary>
    ''' The first media URL of a tweet's Media aggregate (JSON), or "" when it has none.
    ''' </summary>
    Private Function MediaURL(ByVal Media As String) As String
        ' A blank Media string returns "" without parsing. A parse failure is logged and also
        ' returns "".
        Try
            If Media.Trim = "" Then Return ""
            Dim token As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(Media)
            ' The ".." path searches the whole JSON tree. The first https URL found wins; a plain
            ' media_url is used only when no https URL exists.
            For Each url As Newtonsoft.Json.Linq.JToken In token.SelectTokens("..media_url_https")
                Return url.ToString
            Next
            For Each url As Newtonsoft.Json.Linq.JToken In token.SelectTokens("..media_url")
                Return url.ToString
            Next
        Catch ex As Exception
            LogMessageToFile("Twitter media " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Downloads an image to %TEMP%\application title\Twitter and returns the local file name;
    ''' on failure the URL is returned as it is.
    ''' </summary>
    Private Function GetImageLocally(ByVal url As String) As String
        ' The target folder is created if needed. The file name is the last segment of the URL
        ' path, so an existing file of that name is reused without downloading, even when it came
        ' from another URL.
        Try
            Dim folder As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, My.Application.Info.Title, "Twitter")
            Directory.CreateDirectory(folder)
            Dim filename As String = Path.Combine(folder, Path.GetFileName(New Uri(url).LocalPath))
            If Not File.Exists(filename) Then
                Using client As New Net.WebClient
                    client.DownloadFile(url, filename)
                End Using
            End If
            Return filename
        Catch ex As Exception
            LogMessageToFile("Twitter image " & url & " " & ex.Message)
            ' On any failure, including a malformed URL, the original URL is returned so the cell
            ' still holds something usable.
            Return url
        End Try
    End Function

    ''' <summary>
    ''' The text depends only on Selection and is used in the OpenData debug log.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case _Selection
            Case 1
                Return "All Tweets from user " & _FromUser
            Case 2
                Return "All Tweets with search term " & _SearchTerm
        End Select
        Return "All Tweets"
    End Function

    ''' <summary>
    ''' This runs on a timer thread and takes the same lock as GetData and Refresh, so a timed fetch
    ''' never overlaps a manual one.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            SyncLock _SyncRoot
                ' OpenData keeps the same table object when nothing changed, so a reference
                ' comparison tells whether to shuffle and raise NewData again.
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            ' The failure is logged and rethrown as a new Exception with only the message; the
            ' Finally block still runs first.
            Throw New Exception(ex.Message)
        Finally
            ' The restart depends on _AutoRefresh, so the timer keeps firing only while auto
            ' refresh is on.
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
        ' The flag is cleared first, so an Elapsed handler that is still running does not call
        ' Start in its Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        _NewData = False
    End Sub

    ''' <summary>
    ''' This reports whether any fetch since the last ResetNewData found changed data.
    ''' </summary>
    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

End Class

End Namespace
