' Loads a delimited text file into a DataTable for a PowerPoint presentation, runs it through a
' fixed chain of conversion, filtering, sorting and selection steps, and keeps the result until a
' reload is due. Settings arrive either through the properties, most of whose setters mark the
' data stale, or all at once through TagString, a line-feed separated string. GetData is the entry
' point: before the first load it may take a table from Cache, then it calls OpenData, which
' honours the quiet-time window, runs OpenDataWork and swaps in the new table only when
' DataTableModified reports a change. Refresh decides whether the refresh interval has passed, and
' an optional one-shot timer drives OpenData on its own. The loading paths all lock the same
' _SyncRoot object, and NewData is raised when a changed or reshuffled table replaces _Data.
Imports System.Net
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Timers

Namespace DataProvider

''' <summary>
''' One instance serves one text-file query. SyncLock is re-entrant on the same thread, so GetData
''' calling OpenData and RandomizeRows under the same lock does not block itself.
''' </summary>
Public Class TextFile

    Public Event LogEvent(ByVal [Type] As EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of each OpenData with the unresolved file name.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Carries the table now held in _Data; OpenData raises it on a changed load unless Randomize
    ''' is on, in which case RandomizeRows raises it after shuffling.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)
    Dim _QueryID As String          'QueryID as stored in rdf file
    Dim _GUID As String             'ID as stored in Cache Databases

    ''' <summary>
    ''' With a value of 1 the loop in OpenData runs once, so the first failure is rethrown and the
    ''' sleep-and-retry branch is never reached.
    ''' </summary>
    Private Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by most setters and by Refresh; cleared after a completed OpenData or a cache hit in
    ''' GetData.
    ''' </summary>
    Dim _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Held in UTC because OpenData stores Now.ToUniversalTime; the early default makes the first
    ''' non-forced Refresh with continuous refresh on always find the data overdue.
    ''' </summary>
    Dim _LastRefresh As Date = #1/1/2000#
    ''' <summary>
    ''' Set to True when OpenData swaps in a changed table and stays so until ResetNewData.
    ''' </summary>
    Dim _NewData As Boolean = False

    'Properties
    Dim _ID As Double
    Dim _Name As String
    Dim _Level As enumConnectionLevel
    Dim _Type As enumConnectionTypes
    Dim _PresentationFilename As String = ""
    Dim _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds: Refresh adds it with AddSeconds and AutoRefresh multiplies it by 1000 for the timer
    ''' interval in milliseconds.
    ''' </summary>
    Dim _RefreshRate As Double = 60

    Dim _AutoRefresh As Boolean = False

    Dim _Data As DataTable

    Dim _QueryName As String = ""
    Dim _Filename As String = ""
    Dim _FirstRowFieldNames As Boolean = False
    Dim _EnclosedInQuotes As Boolean = False
    ''' <summary>
    ''' Handed to TextFieldParser as its only delimiter; TagString writes a tab as the word TAB.
    ''' </summary>
    Dim _Separator As String = vbTab
    Dim _ServerSideFirstRows As Double      'not used only kept for legacy reasons
    Dim _AddRowNumbers As Boolean = False
    Dim _DoNotRefreshBetween As Boolean = False
    Dim _DoNotRefreshBetweenBegin As Double        ' Time in minutes after midnight (i.e. 8:00 pm = 20 * 60 = 1200)
    ''' <summary>
    ''' Same unit as the begin value; an end earlier than the begin means the window runs past
    ''' midnight.
    ''' </summary>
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
    Dim _QueryTimeout As Integer = 30
    Dim _UseDataCaching As Boolean
    Dim _Randomize As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable together with the filter string and the presentation path.
    ''' </summary>
    Dim _Variables As Specialized.NameValueCollection

    ''' <summary>
    ''' One-shot timer created by the AutoRefresh setter; WithEvents lets the Handles clause attach
    ''' the Elapsed handler to each new instance assigned here.
    ''' </summary>
    Dim WithEvents _tmrRefresh As System.Timers.Timer
    ''' <summary>
    ''' Single lock object shared by GetData, Refresh, RandomizeRows, OpenData and the timer
    ''' handler.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object


    ''' <summary>
    ''' Takes the presentation's full path, which is later passed to ReplaceSystemFolders, Cache and
    ''' FilterDataTable. Settings come from Tag only when it is non-empty; otherwise the field
    ''' defaults stay. Tag is applied last, but TagString never touches the presentation path, the
    ''' caching flag or the variables.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)
        MyBase.New()

        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        If Tag <> "" Then TagString = Tag
    End Sub

    Public Property Variables As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(value As Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    ''' <summary>
    ''' Serialises the settings as one value per line, joined with line feeds. Booleans are written
    ''' as 1 or 0 because a VB True is -1, so True * -1 gives 1 and False gives 0.
    ''' </summary>
    Public Property TagString() As String
        Get
            Dim Tag As String

            Tag = _ContinuousRefresh * -1
            Tag = Tag & vbLf & _RefreshRate.ToString
            Tag = Tag & vbLf & _QueryName
            Tag = Tag & vbLf & _Filename
            Tag = Tag & vbLf & _FirstRowFieldNames * -1
            If _Separator = vbTab Then
                Tag = Tag & vbLf & "TAB"
            Else
                Tag = Tag & vbLf & _Separator
            End If
            Tag = Tag & vbLf & _AddRowNumbers * -1
            Tag = Tag & vbLf & _DoNotRefreshBetween * -1
            Tag = Tag & vbLf & _DoNotRefreshBetweenBegin
            Tag = Tag & vbLf & _DoNotRefreshBetweenEnd
            Tag = Tag & vbLf & _RemoveHTML * -1
            Tag = Tag & vbLf & _SortData * -1
            Tag = Tag & vbLf & _SortColumn1
            Tag = Tag & vbLf & _SortColumn2
            Tag = Tag & vbLf & _SortColumn3
            Tag = Tag & vbLf & _SortAD1
            Tag = Tag & vbLf & _SortAD2
            Tag = Tag & vbLf & _SortAD3
            Tag = Tag & vbLf & _SpecialRowSelection * -1
            Tag = Tag & vbLf & _RowSelectionStartPosition
            Tag = Tag & vbLf & _RowSelectionNumberOfRows
            Tag = Tag & vbLf & _RemoveLineFeeds * -1
            Tag = Tag & vbLf & _EnclosedInQuotes * -1
            Tag = Tag & vbLf & _FilterData * -1
            ' The filter string goes through EncodeSQLOneLine before joining; the setter reads it
            ' back with DecodeSQLOneLine.
            Tag = Tag & vbLf & EncodeSQLOneLine(_FilterString)
            Tag = Tag & vbLf & _QueryTimeout
            Tag = Tag & vbLf & _ServerSideFirstRows
            ' Reading Me.GUID rather than the field means that serialising assigns a new GUID if
            ' none exists yet.
            Tag = Tag & vbLf & Me.GUID
            Tag = Tag & vbLf & _SpecialColumnSelection * -1
            Tag = Tag & vbLf & _ColumnSelection
            Tag = Tag & vbLf & _ColumnsRightToLeft * -1
            Tag = Tag & vbLf & _Randomize * -1

            Return Tag
        End Get
        Set(ByVal value As String)
            Dim Splitted As String()
            ' Fields are taken by position: index 0 is the query ID, indices 1 to 4 are skipped,
            ' and settings start at index 5.
            Splitted = Split(value, vbLf)

            'Format:
            ' _QueryID
            ' _QueryID
            ' _QueryID
            ' _QueryID
            ' _QueryID
            ' _ContinuousRefresh
            ' _RefreshRate
            ' _QueryName
            ' _Filename
            ' _FirstRowFieldNames
            ' _Separator
            ' _AddRowNumbers
            ' _DoNotRefreshBetween
            ' _DoNotRefreshBetweenBegin
            ' _DoNotRefreshBetweenEnd
            ' _RemoveHTML
            ' _SortData
            ' _SortColumn1
            ' _SortColumn2
            ' _SortColumn3
            ' _SortAD1
            ' _SortAD2
            ' _SortAD3
            ' _SpecialRowSelection
            ' _RowSelectionStartPosition
            ' _RowSelectionNumberOfRows
            ' _RemoveLineFeeds
            ' _EnclosedInQuotes
            ' _FilterData
            ' _FilterString
            ' _QueryTimeout
            ' _ServerSideFirstRows
            ' _GUID
            ' _SpecialColumnSelection
            ' _ColumnselectionString
            ' _ColumnSelectionRightToLeft
            ' _Randomize

            Dim I As Integer

            _QueryID = Splitted(0)

            I = 4

            ' Each step reads a slot only when the array reaches it, so a shorter string leaves
            ' the later fields at their current values. Values go through implicit VB conversion:
            ' 1 or True gives True for a Boolean, numbers parse with the current culture, and text
            ' that does not convert throws.
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _ContinuousRefresh = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _RefreshRate = Splitted(I)

            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _QueryName = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _Filename = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _FirstRowFieldNames = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then
                ' The literal TAB maps back to a tab character; anything else is used exactly as
                ' given.
                If Splitted(I) = "TAB" Then
                    _Separator = vbTab
                Else
                    _Separator = Splitted(I)
                End If
            End If
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _AddRowNumbers = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _DoNotRefreshBetween = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _DoNotRefreshBetweenBegin = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _DoNotRefreshBetweenEnd = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _RemoveHTML = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortData = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortColumn1 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortColumn2 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortColumn3 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortAD1 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortAD2 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SortAD3 = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SpecialRowSelection = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _RowSelectionStartPosition = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _RowSelectionNumberOfRows = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _RemoveLineFeeds = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _EnclosedInQuotes = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _FilterData = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _FilterString = DecodeSQLOneLine(Splitted(I))
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _QueryTimeout = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _ServerSideFirstRows = Splitted(I)
            I = I + 1
            ' Assigns the field directly, so no GUID is generated here when the slot is empty.
            If Splitted.GetUpperBound(0) >= I Then Me._GUID = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _SpecialColumnSelection = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _ColumnSelection = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _ColumnsRightToLeft = Splitted(I)
            I = I + 1
            If Splitted.GetUpperBound(0) >= I Then _Randomize = Splitted(I)
        End Set
    End Property

    ''' <summary>
    ''' Generated on first read and kept afterwards, so the instance reports the same ID to Cache
    ''' unless it is set explicitly.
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

    ''' <summary>
    ''' Unlike the setters further down, this one and PresentationFilename do not mark the data for
    ''' reload.
    ''' </summary>
    Public Property QueryName() As String
        Get
            QueryName = _QueryName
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
            RefreshContinuously = _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            ' Every setter from here down sets _NeedsRefresh, so the next GetData reloads the file
            ' even if the refresh interval has not passed.
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            RefreshRate = _RefreshRate
        End Get
        Set(ByVal Value As Double)
            ' The new rate does not reach a running auto-refresh timer; its interval is only set
            ' when AutoRefresh is turned on.
            _RefreshRate = Value
            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Turning it on replaces any existing timer with a fresh one due in RefreshRate seconds, e.g.
    ''' 60 gives 60000 ms. The Elapsed handler restarts it after each tick while this stays True.
    ''' Turning it off only stops the timer. A rate of 0 or less makes the Interval assignment
    ''' throw.
    ''' </summary>
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(value As Boolean)
            _AutoRefresh = value
            If _AutoRefresh Then
                If Not Me._tmrRefresh Is Nothing Then Me._tmrRefresh.Dispose()
                Me._tmrRefresh = New Timers.Timer
                ' AutoReset is off so a slow load cannot overlap the next tick; the handler
                ' restarts the timer in its Finally block.
                Me._tmrRefresh.AutoReset = False
                Me._tmrRefresh.Interval = _RefreshRate * 1000
                Me._tmrRefresh.Start()
            Else
                If Not Me._tmrRefresh Is Nothing Then
                    Me._tmrRefresh.Stop()
                End If
            End If
        End Set
    End Property

    Public Property FileName() As String
        Get
            FileName = _Filename
        End Get
        Set(ByVal Value As String)
            _Filename = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FirstRowFieldNames() As Boolean
        Get
            FirstRowFieldNames = _FirstRowFieldNames
        End Get
        Set(ByVal Value As Boolean)
            _FirstRowFieldNames = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property EnclosedInQuotes() As Boolean
        Get
            EnclosedInQuotes = _EnclosedInQuotes
        End Get
        Set(ByVal Value As Boolean)
            _EnclosedInQuotes = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Separator() As String
        Get
            Separator = _Separator
        End Get
        Set(ByVal Value As String)
            _Separator = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ServerSideFirstRows() As Double
        Get
            ServerSideFirstRows = _ServerSideFirstRows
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
            DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            RemoveHTML = _RemoveHTML
        End Get
        Set(ByVal Value As Boolean)
            _RemoveHTML = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            RemoveLineFeeds = _RemoveLineFeeds
        End Get
        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            SortData = _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            SortColumn1 = _SortColumn1
        End Get
        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            SortColumn2 = _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            SortColumn3 = _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            SortAD1 = _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            SortAD2 = _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            SortAD3 = _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            SpecialRowSelection = _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            RowSelectionStartPosition = _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            RowSelectionNumberOfRows = _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            SpecialColumnSelection = _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            ColumnSelection = _ColumnSelection
        End Get
        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            ColumnsRightToLeft = _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            FilterData = _FilterData
        End Get
        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            FilterString = _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' A stored 0 is read back as 30, and the correction is written into the field.
            If _QueryTimeout = 0 Then _QueryTimeout = 30
            QueryTimeOut = _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize() As Boolean
        Get
            Randomize = _Randomize
        End Get
        Set(ByVal Value As Boolean)
            _Randomize = Value
            _NeedsRefresh = True
        End Set
    End Property


    ''' <summary>
    ''' True only when a non-empty file name is set; no other setting is checked.
    ''' </summary>
    Public Function Level1Completed() As Boolean
        If _Filename IsNot Nothing AndAlso _Filename.Length > 0 Then
            Level1Completed = True
        Else
            Level1Completed = False
        End If
    End Function

    ''' <summary>
    ''' Returns the column names in alphabetical order rather than table order. Any failure is
    ''' rethrown as a plain Exception carrying only the message.
    ''' </summary>
    Public Function Columns() As List(Of String)
        Try
            Dim Result As New List(Of String)

            ' OpenData is called directly, so no cache read and no shuffle happen on this path.
            If _Data Is Nothing Then Call OpenData()

            For Each col As DataColumn In _Data.Columns
                Result.Add(col.ColumnName)
            Next

            Result.Sort()

            Return Result
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetData() As DataTable
        SyncLock _SyncRoot
        ' A cache read is tried only before the first load and only with caching and continuous
        ' refresh on; a hit clears the reload flag so the file is not read as well.
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
            Dim C As New Cache

            Dim DT As DataTable

            DT = C.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If DT IsNot Nothing Then
                _Data = DT
                _NeedsRefresh = False
            End If
        End If


        ' Each time the file is read the rows are reshuffled, even when OpenData kept the old
        ' table.
        If _Data Is Nothing Or _NeedsRefresh Then
            Call OpenData()

            If _Randomize Then Call RandomizeRows()
        End If

        GetData = _Data
        End SyncLock
    End Function

    ''' <summary>
    ''' Forced always reloads. Otherwise, with continuous refresh on, a reload is due once
    ''' RefreshRate seconds have passed since the last completed load, both times in UTC: a last
    ''' load at 12:00:00 with rate 60 reloads from just after 12:01:00. With continuous refresh off
    ''' and no force, GetData loads only if nothing is loaded or a setter flagged the data.
    ''' </summary>
    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot

        If Forced Then
            _NeedsRefresh = True
        ElseIf _ContinuousRefresh Then
            If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then _NeedsRefresh = True
        End If

        Call GetData()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces _Data with the shuffled table from RandomizeDataTable and raises NewData; does
    ''' nothing unless Randomize is on and data exists. Errors go to the log file and are not
    ''' rethrown.
    ''' </summary>
    Public Sub RandomizeRows()
        SyncLock _SyncRoot
        Try
            If _Randomize = True Then
                If _Data IsNot Nothing Then
                    _Data = modFunctions.RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads the file again and replaces _Data only when the result differs from the current table.
    ''' </summary>
    Public Sub OpenData()
        Dim File As String

        RaiseEvent LogDebug("OpenData " & _Filename)

        ' File is the resolved path used for reading and logging; _Filename itself is left
        ' unchanged.
        File = ReplaceSystemFolders(_Filename, _PresentationFilename)

        SyncLock _SyncRoot
        For I As Integer = 1 To ccRetries
            Try
                'Do not refresh if data is available and time is in between begin and end times
                If _DoNotRefreshBetween = True And _Data IsNot Nothing Then

                    Dim Minutes As Double
                    Dim BeginRestMinutes As Double
                    Dim EndRestMinutes As Double

                    Minutes = Now.Hour * 60 + Now.Minute
                    BeginRestMinutes = DoNotRefreshBetweenBegin
                    EndRestMinutes = DoNotRefreshBetweenEnd

                    If EndRestMinutes < BeginRestMinutes Then
                        EndRestMinutes = EndRestMinutes + 1440
                        If Minutes < BeginRestMinutes Then Minutes = Minutes + 1440
                    End If
                    If BeginRestMinutes <= Minutes And Minutes <= EndRestMinutes Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")

                        ' Leaving here releases the lock but skips clearing _NeedsRefresh and
                        ' updating _LastRefresh, so a flagged reload is tried again on the next
                        ' call.
                        Exit Sub
                    End If
                End If

                LogMessageToFile("OpenData " & File & " " & _FirstRowFieldNames.ToString & " " & _Separator.ToString)

                ' Kept so DataTableModified can compare against the table callers currently hold.
                Dim OldData As DataTable = _Data

                Dim NewData As DataTable = OpenDataWork(File, _FirstRowFieldNames, _Separator, _EnclosedInQuotes)

                ' Unchanged content leaves the existing table object in place, so no event fires
                ' and the timer handler sees the same reference.
                If DataTableModified(OldData, NewData) Then
                    LogMessageToFile("OpenData " & File & " new data detected.")
                    _NewData = True
                    _Data = NewData

                    ' The cache is written only on a change, keyed by GUID, presentation path and
                    ' query ID.
                    If _UseDataCaching Then
                        Dim C As New Cache

                        C.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    ' With Randomize on, the event is left to RandomizeRows, which GetData and the
                    ' timer handler call afterwards, so listeners receive the shuffled table.
                    If _Randomize = False Then
                        RaiseEvent NewData(_Data)
                    End If
                Else
                    LogMessageToFile("OpenData " & File & " no updates found.")
                End If

                ' Reached on both changed and unchanged results; this is what restarts the
                ' interval measured in Refresh.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime
                Exit For
            Catch tx As System.Threading.ThreadAbortException

            Catch ex As Exception
                ' Other errors are rethrown on the last attempt, which with ccRetries at 1 is the
                ' first.
                If I = ccRetries Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25) ' Yield the thread to other threads
                End If
            End Try
        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parses the file into a table of strings, converts columns that are numeric in every row to
    ''' Double, then applies the post-processing chain in a fixed order. Returns Nothing for a
    ''' missing or empty path without touching the file system.
    ''' </summary>
    Private Function OpenDataWork(ByVal [file] As String, ByVal firstrowfieldnames As Boolean, ByVal separator As String, ByVal EnclosedInQuotes As Boolean) As DataTable

        Dim dt As System.Data.DataTable
        Dim tmpStr As String
        Dim tmpCounter As Integer
        Dim fieldnames As String()
        Dim MyReader As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing

        Try
            dt = New DataTable
            fieldnames = New String() {}

            If [file] Is Nothing = False AndAlso [file] <> "" Then                                                                          ' Do we have a file name?
                ' Encoding.Default is the system's default code page.
                MyReader = New Microsoft.VisualBasic.FileIO.TextFieldParser([file], System.Text.Encoding.Default)                              ' Yes open the file for reading

                MyReader.TextFieldType = FieldType.Delimited                                                                                    ' Fields delimited
                MyReader.Delimiters = New String() {separator}                                                            ' Fields delimited by the separator
                MyReader.HasFieldsEnclosedInQuotes = EnclosedInQuotes

                ' An empty file skips reading and yields a table with no columns.
                If Not MyReader.EndOfData() Then
                    ' Here we read all rows
                    If firstrowfieldnames Then
                        ' The header row fixes the column names and count; every later row is
                        ' fitted to that count by ProcessLine. Two equal header names make
                        ' Columns.Add throw, which the outer catch rethrows as a plain Exception.
                        fieldnames = MyReader.ReadFields()
                        ' The first row represents fields
                        ' Now we add those fields to the table structure
                        For Each tmpStr In fieldnames
                            dt.Columns.Add(tmpStr, System.Type.GetType("System.String"))
                        Next
                    Else
                        ' Without a header the first row both names the columns F1, F2 and so on
                        ' and is added as data, e.g. three fields give F1, F2, F3.
                        tmpCounter = 0

                        fieldnames = MyReader.ReadFields()                                                       ' The next line represents data

                        For Each tmpStr In fieldnames
                            tmpCounter += 1

                            dt.Columns.Add("F" & tmpCounter, System.Type.GetType("System.String"))
                        Next
                        ' Now we add the data to the table
                        ProcessLine(dt, fieldnames)
                    End If

                    While Not MyReader.EndOfData()
                        fieldnames = MyReader.ReadFields()

                        ProcessLine(dt, fieldnames)                                                       ' The next line represents data
                    End While
                End If

                ' Do we need a duplicate column of formatted numbers?
                Try
                    ' Any error in this pass is ignored and the table is kept as far as the
                    ' conversion got.
                    Dim tmp As Boolean
                    Dim NewColName As String

                    ' The columns are copied to an array first because the loop adds and removes
                    ' columns; Col.Ordinal is read fresh each time since removals shift later
                    ' ordinals.
                    For Each Col As DataColumn In dt.Columns.Cast(Of DataColumn).ToArray()
                        Dim I As Integer = Col.Ordinal
                        ' A column converts only if IsNumeric holds for every row, both checks
                        ' using the current culture; a table with no rows converts every column to
                        ' Double.
                        tmp = True
                        For Each DR As DataRow In dt.Rows
                            If Not IsNumeric(DR(I)) Then
                                tmp = False
                                Exit For
                            End If
                        Next

                        If tmp = True Then
                            'We do have numeric data: duplicate values to avoid interferance with locating the original field
                            dt.Columns.Add("oiheoir3953562", System.Type.GetType("System.Double"))

                            For Each DR As DataRow In dt.Rows
                                DR("oiheoir3953562") = CDbl(DR(I))
                            Next

                            'Remove Original
                            NewColName = dt.Columns(I).ToString
                            dt.Columns.Remove(dt.Columns(I))

                            'Rename duplicate
                            dt.Columns("oiheoir3953562").ColumnName = NewColName
                        End If

                    Next
                Catch ex As Exception
                End Try

                ' The steps below run in this order: replacements, filter, sort, row selection,
                ' column selection, row numbers, HTML removal, line-feed removal. Row selection
                ' therefore picks from the sorted rows, and row numbers are added after both
                ' selections.
                dt = TextReplacements(dt)

                If _FilterData Then
                    dt = FilterDataTable(_PresentationFilename, dt, _FilterString, _Variables)
                End If

                ' Now do the sorting
                If _SortData Then dt = SortDataLocal(dt, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)

                ' Does the user want only the first n rows?
                If _SpecialRowSelection Then dt = modFunctions.FilterSpecialRowSelection(dt, _RowSelectionStartPosition, _RowSelectionNumberOfRows)

                ' Check if we need to filter the fields
                If _SpecialColumnSelection Then dt = modFunctions.FilterSpecialColumnSelection(dt, _ColumnSelection)

                ' Should we add row numbers?
                If _AddRowNumbers Then
                    dt = modFunctions.AddRowNumber(dt)
                End If

                ' Do we need to remove the HTML tags?
                If _RemoveHTML Then
                    dt = modFunctions.RemoveHTMLTags(dt)
                End If

                ' Do we need to remove the line feeds?
                If _RemoveLineFeeds Then
                    dt = modFunctions.RemoveLineFeedTags(dt)
                End If

                'Release File
                MyReader.Close()
                MyReader.Dispose()

                ' Marks every row unchanged, so row states left from the conversions do not show
                ' as pending edits.
                Call dt.AcceptChanges()

                OpenDataWork = dt

            Else
                OpenDataWork = Nothing
            End If

        Catch tx As System.Threading.ThreadAbortException

        Catch ex As Exception
            ' Only the message of the original error is carried into the new exception.
            Throw New Exception(ex.Message)
        Finally
            ' Runs on every path, so the file handle is released even after a failed parse.
            If MyReader IsNot Nothing Then MyReader.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fills one new row from the parsed fields in order. Fields beyond the column count are
    ''' dropped and missing ones stay DBNull, e.g. a four-field line in a three-column table loses
    ''' its last field.
    ''' </summary>
    Private Sub ProcessLine(ByRef dt As DataTable, ByVal currentrecord As String())

        Dim dr As DataRow
        Dim tmpInt, tmpIntBound As Integer
        Dim tmpStr As String

        dr = dt.NewRow
        tmpInt = 0
        tmpIntBound = dt.Columns.Count

        For Each tmpStr In currentrecord
            If tmpInt < tmpIntBound Then
                dr(tmpInt) = tmpStr
                tmpInt += 1
            End If
        Next

        dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread each time the one-shot timer fires.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            ' OpenData leaves NewData to RandomizeRows when Randomize is on, so a tick that loaded
            ' changed data shuffles it here.
            SyncLock _SyncRoot
                Dim OldData As DataTable = _Data
                Call Me.OpenData()
                ' The reference comparison works because OpenData reassigns _Data only when the
                ' content changed.
                If _Randomize AndAlso OldData IsNot _Data Then Call RandomizeRows()
            End SyncLock
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The timer is restarted here even after a failed load, as long as AutoRefresh is
            ' still on.
            If Not Me._tmrRefresh Is Nothing Then
                If Me._AutoRefresh Then
                    Me._tmrRefresh.Start()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        ' Clearing the flag first stops a tick that is already running from restarting the timer
        ' in its Finally block.
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' OpenData only ever sets this flag; clearing it is left to the caller.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        HasNewData = _NewData
    End Function

    ''' <summary>
    ''' Downloads the whole response at address and returns it as one string, not split into lines.
    ''' </summary>
    Private Function ReadAllLinesOfInternet(ByVal address As String) As String
        Dim client As WebClient = New WebClient()

        Dim stream As Stream

        Try
            'Set TLS 1.2 as security protocol
            System.Net.ServicePointManager.Expect100Continue = True
            ' These ServicePointManager settings are process-wide, so they also apply to every
            ' other connection the process opens afterwards.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            stream = client.OpenRead(address)
            Dim reader As StreamReader = New StreamReader(stream)
            Return reader.ReadToEnd()
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

End Class

End Namespace
