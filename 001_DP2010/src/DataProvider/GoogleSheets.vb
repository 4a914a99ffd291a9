Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Microsoft.Office.Interop

Namespace DataProvider

''' <summary>
''' Provides the data of one spreadsheet range in a presentation, read through the Google Sheets
''' provider (System.Data.CData.GoogleSheets). Settings travel in TagString, data is fetched on
''' demand or by timer, and changed tables are announced through NewData.
''' </summary>
Public Class GoogleSheets

    Private _QueryID As String
    Private _GUID As String

#Region "Events"
    ' Used to raise an event to the client when data changes

    Public Event LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String)
    Public Event LogDebug(ByVal Message As String)
    Public Event NewData(ByVal Data As DataTable)

#End Region

    Const ccRetries = 1

    Private _NeedsRefresh As Boolean = False
    Private _LastRefresh As Date = #1/1/2000#
    Private _NewData As Boolean = False

    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes

#Region "Connection Properties"

    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds between refreshes, used both with AddSeconds and as a timer interval.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    Private _Data As DataTable
    Private _QueryName As String = ""

    ''' <summary>
    ''' The provider's table name of the sheet (spreadsheet_sheet) and the A1 range read from it.
    ''' </summary>
    Private _Spreadsheet As String
    Private _Sheet As String
    Private _Range As String
    Private _FirstRowContainsFieldNames As Boolean = True

    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Begin and end are minutes since midnight, compared with Hour * 60 + Minute.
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

#End Region

    Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal UseDataCaching As Boolean, Optional ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection = Nothing, Optional ByVal Tag As String = "")
        'Since TagString is used for settings, pass the complete thing to ensure properties are initialized.
        _PresentationFilename = Presentation.FullName
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties
        'Needs to be set after _UseDataCaching and _Variables because _Variables is being used during that set when filtering data.
        If Tag <> "" Then TagString = Tag
    End Sub

#Region "General properties"

    Private _Variables As System.Collections.Specialized.NameValueCollection
    ''' <summary>
    ''' WithEvents lets the Handles clause follow whichever timer instance is assigned.
    ''' </summary>
    Private WithEvents _tmrRefresh As Timers.Timer
    Private ReadOnly _SyncRoot As New Object

    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    Public Property TagString() As String

        Get
            Dim sRet As String
            ' Booleans are written with CInt, which gives "-1" for True and "0" for False. CType
            ' reads "-1" back as True and "0" as False.
            sRet = CInt(_ContinuousRefresh) & Chr(10) & _RefreshRate.ToString
            sRet = sRet & Chr(10) & _QueryName
            sRet = sRet & Chr(10) & _Spreadsheet
            sRet = sRet & Chr(10) & _Range
            sRet = sRet & Chr(10) & CInt(_AddRowNumbers)
            sRet = sRet & Chr(10) & CInt(_DoNotRefreshBetween)
            sRet = sRet & Chr(10) & _DoNotRefreshBetweenBegin
            sRet = sRet & Chr(10) & _DoNotRefreshBetweenEnd
            sRet = sRet & Chr(10) & CInt(_RemoveHTML)
            sRet = sRet & Chr(10) & CInt(_SortData)
            sRet = sRet & Chr(10) & _SortColumn1
            sRet = sRet & Chr(10) & _SortColumn2
            sRet = sRet & Chr(10) & _SortColumn3
            sRet = sRet & Chr(10) & _SortAD1
            sRet = sRet & Chr(10) & _SortAD2
            sRet = sRet & Chr(10) & _SortAD3
            sRet = sRet & Chr(10) & CInt(_SpecialRowSelection)
            sRet = sRet & Chr(10) & _RowSelectionStartPosition
            sRet = sRet & Chr(10) & _RowSelectionNumberOfRows
            sRet = sRet & Chr(10) & CInt(_RemoveLineFeeds)
            sRet = sRet & Chr(10) & CInt(_FilterData)
            ' The filter is encoded onto one line because Chr(10) separates the fields. The other
            ' text fields are written as they are, so a line feed in the query name, spreadsheet or
            ' column selection would shift every later field.
            sRet = sRet & Chr(10) & EncodeSQLOneLine(_FilterString)
            sRet = sRet & Chr(10) & CInt(_FirstRowContainsFieldNames)
            sRet = sRet & Chr(10) & _QueryTimeout
            sRet = sRet & Chr(10) & _ServerSideFirstRows
            ' Reading GUID creates and keeps a new one if none was set, so the cache key stays
            ' fixed once the tag has been built.
            sRet = sRet & Chr(10) & Me.GUID
            sRet = sRet & Chr(10) & CInt(_SpecialColumnSelection)
            sRet = sRet & Chr(10) & _ColumnSelection
            sRet = sRet & Chr(10) & CInt(_ColumnsRightToLeft)
            sRet = sRet & Chr(10) & CInt(_Randomize)
            sRet = sRet & Chr(10) & _Sheet
            Return sRet
        End Get

        Set(ByVal Value As String)
            Dim vsplit As String()
            vsplit = Split(Value, Chr(10))
            _QueryID = vsplit(0)
            ' Field 0 holds the query ID and fields 1 to 4 are not read. Settings start at field
            ' 5, so iIndex begins at 4 and is incremented before each read.
            Dim iIndex As Integer = 4
            iIndex += 1
            ' Each field is read only if the tag is long enough, so a shorter tag leaves later
            ' settings at their current values. New settings belong at the end, in both the getter
            ' and the setter.
            If vsplit.GetUpperBound(0) >= iIndex Then _ContinuousRefresh = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _RefreshRate = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _QueryName = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _Spreadsheet = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _Range = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _AddRowNumbers = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _DoNotRefreshBetween = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _DoNotRefreshBetweenBegin = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _DoNotRefreshBetweenEnd = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _RemoveHTML = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortData = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortColumn1 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortColumn2 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortColumn3 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortAD1 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortAD2 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SortAD3 = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SpecialRowSelection = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _RowSelectionStartPosition = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _RowSelectionNumberOfRows = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _RemoveLineFeeds = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _FilterData = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _FilterString = DecodeSQLOneLine(vsplit(iIndex))
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _FirstRowContainsFieldNames = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _QueryTimeout = CType(vsplit(iIndex), Integer)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _ServerSideFirstRows = CType(vsplit(iIndex), Double)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _GUID = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _SpecialColumnSelection = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _ColumnSelection = vsplit(iIndex)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _ColumnsRightToLeft = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _Randomize = CType(vsplit(iIndex), Boolean)
            iIndex += 1
            If vsplit.GetUpperBound(0) >= iIndex Then _Sheet = vsplit(iIndex)
        End Set
    End Property

    Public Property GUID() As String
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

        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value
            ' Every setting setter marks the data stale, so the next GetData fetches again.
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

        Set(ByVal value As Boolean)

            _AutoRefresh = value
            If _AutoRefresh Then
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New Timers.Timer
                ' RefreshRate is in seconds, so 60 becomes 60000 ms. The interval is set only
                ' here, so a later RefreshRate change does not reach a running timer.
                _tmrRefresh.Interval = _RefreshRate * 1000.0
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Stop()
            End If

        End Set
    End Property

#End Region

#Region "Spreadsheet properties"

    Public Property Spreadsheet() As String
        Get
            Return _Spreadsheet
        End Get

        Set(ByVal Value As String)
            _Spreadsheet = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Sheet() As String
        Get
            Return _Sheet
        End Get

        Set(ByVal Value As String)
            _Sheet = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Range() As String
        Get
            Return _Range
        End Get

        Set(ByVal Value As String)
            _Range = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FirstRowContainsFieldNames() As Boolean
        Get
            Return _FirstRowContainsFieldNames
        End Get

        Set(ByVal Value As Boolean)
            _FirstRowContainsFieldNames = Value
            _NeedsRefresh = True
        End Set
    End Property
#End Region

#Region "Shared Properties"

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
            ' A stored timeout of 0 is replaced with 30 on read and saved back.
            If _QueryTimeout = 0 Then _QueryTimeout = 30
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

        Set(ByVal Value As Boolean)
            _Randomize = Value
            _NeedsRefresh = True
        End Set
    End Property

#End Region

    'Used to determine if the Configuration Wizard has completed all of the required settings
    Public Function Level1Completed() As Boolean
        ' No setting is checked; this always returns True.
        Dim bRet = True

        Return bRet
    End Function

    'returns the list of columns in the range
    Public Function Columns() As List(Of String)

        Try

            Dim myRetList As New List(Of String)
            ' Columns may trigger a live query here, and the names come back in alphabetical
            ' order, not table order.
            If _Data Is Nothing Then OpenData()
            For Each myColumn As System.Data.DataColumn In _Data.Columns
                myRetList.Add(myColumn.ColumnName)
            Next

            'Sort the columns
            myRetList.Sort()

            Return myRetList

        Catch ex As Exception
            ' Rethrowing as a plain Exception keeps only the message; the original type and stack
            ' are lost.
            Throw New Exception(ex.Message)
        End Try

    End Function

    'Used by a presentation to retreive the data from the data source (Triggered automaticly by a timer or manualy)
    Public Function GetData() As DataTable
        SyncLock _SyncRoot

        ' The cache is read only while no data is held, and only when caching and continuous
        ' refresh are both on. A cache hit clears _NeedsRefresh, so no fetch follows.
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
            Dim mCache As New Cache
            Dim myDataTable As DataTable = mCache.ReadCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate)
            If myDataTable IsNot Nothing Then
                _Data = myDataTable
                _NeedsRefresh = False
            End If
        End If

        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()
            ' With Randomize on, OpenData does not raise NewData. RandomizeRows raises it instead,
            ' on every fetch here, even when the data did not change.
            If _Randomize = True Then RandomizeRows()
        End If

        Return _Data

        End SyncLock
    End Function

    Public Sub Refresh(ByVal Forced As Boolean)
        SyncLock _SyncRoot
        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced = True Then
            _NeedsRefresh = True
        Else
            If _ContinuousRefresh = True Then
                ' Both sides are UTC. With RefreshRate 60 and a last refresh at 10:00:00, the next
                ' refresh runs after 10:01:00. The initial _LastRefresh value lies far in the
                ' past, so the first call refreshes.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime Then
                    _NeedsRefresh = True
                End If
            End If
        End If
        GetData()
        End SyncLock
    End Sub

    Public Sub RandomizeRows()
        Try
            If _Randomize = True Then
                If _Data Is Nothing = False Then
                    _Data = RandomizeDataTable(_Data)
                    RaiseEvent NewData(_Data)
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try
    End Sub

    'Used by a presentation to refresh the data from the data source
    Public Sub OpenData()

        RaiseEvent LogDebug("OpenData ")

        ' With ccRetries = 1 the loop runs once, so the first failure is rethrown and the sleep is
        ' never reached.
        For i = 1 To ccRetries
            Try
                ' The check applies only once data exists, so the first load always runs, even
                ' inside the quiet hours.
                If _DoNotRefreshBetween = True And _Data Is Nothing = False Then
                    ' Quiet hours are compared in minutes since local midnight, so 14:30 is 870.
                    Dim iMinutesNow As Double = (Now.Hour * 60) + Now.Minute
                    Dim iDoNotRefreshBetweenBegin As Double = _DoNotRefreshBetweenBegin
                    Dim iDoNotRefreshBetweenEnd As Double = _DoNotRefreshBetweenEnd
                    ' A window that crosses midnight is unrolled. A begin of 1320 (22:00) and an
                    ' end of 360 (06:00) become 1320 to 1800, so 23:00 (1380) is skipped, and so is
                    ' 02:00, moved from 120 to 1560.
                    If iDoNotRefreshBetweenEnd < iDoNotRefreshBetweenBegin And iMinutesNow < iDoNotRefreshBetweenBegin Then iMinutesNow += 1440
                    If iDoNotRefreshBetweenEnd < iDoNotRefreshBetweenBegin Then iDoNotRefreshBetweenEnd += 1440
                    If iDoNotRefreshBetweenBegin <= iMinutesNow And iMinutesNow <= iDoNotRefreshBetweenEnd Then
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Leaving here keeps _LastRefresh and _NeedsRefresh unchanged, so the next
                        ' refresh tries again.
                        Exit Try
                    End If
                End If

                LogMessageToFile("OpenData " & _Spreadsheet & " " & _Range)

                Dim oFromData As DataTable
                oFromData = _Data
                Dim myNewData As DataTable = OpenDataWork()

                ' Only a changed table is stored, cached and announced. _LastRefresh is updated
                ' even when nothing changed.
                If DataTableModified(oFromData, myNewData) = True Then
                    LogMessageToFile("OpenData new data detected.")
                    ' _NewData stays True until ResetNewData is called.
                    _NewData = True

                    _Data = myNewData
                    If _UseDataCaching = True Then
                        Dim mCache As New Cache
                        mCache.WriteCache(Me.GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, _RefreshRate, _Data)
                    End If

                    If _Randomize = False Then RaiseEvent NewData(_Data)
                Else
                    LogMessageToFile("OpenData no updates found.")
                End If

                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime

            Catch ex As System.Threading.ThreadAbortException
            Catch ex As Exception
                If i = ccRetries Then
                    Throw ex
                Else
                    System.Threading.Thread.Sleep(25)
                End If
            End Try

        Next

    End Sub

    Private Function OpenDataWork() As DataTable
        Dim myConnection As CData.GoogleSheets.GoogleSheetsConnection = Nothing
        Try

            LogMessageToFile("Google Sheets OpenDataWork ")

            ' Header tells the provider whether the range's first row names the columns.
            myConnection = New CData.GoogleSheets.GoogleSheetsConnection(GoogleSheetsConnectionString() & ";Header=" & _FirstRowContainsFieldNames.ToString & ";Timeout=" & QueryTimeOut)
            myConnection.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            myConnection.Open()

            Dim myCommand As CData.GoogleSheets.GoogleSheetsCommand = myConnection.CreateCommand()
            ' A table name of the form sheet#A1:Z100 reads that range of the sheet; without a range
            ' the whole sheet is read.
            If _Range <> "" Then
                myCommand.CommandText = "SELECT * FROM [" & _Spreadsheet & "#" & _Range & "]"
            Else
                myCommand.CommandText = "SELECT * FROM [" & _Spreadsheet & "]"
            End If
            myCommand.CommandType = CommandType.Text
            Dim myAdapter As New CData.GoogleSheets.GoogleSheetsDataAdapter(myCommand)

            Dim myOriginalDataTable As New DataTable
            myAdapter.Fill(myOriginalDataTable)
            myConnection.Close()

            'textreplacements should be done after the sheet has been filtered.
            myOriginalDataTable = TextReplacements(myOriginalDataTable)

            ' Filtering runs before column selection, so the filter can test columns that are
            ' dropped later.
            If _FilterData Then
                myOriginalDataTable = FilterDataTable(_PresentationFilename, myOriginalDataTable, _FilterString, _Variables)
            End If

            If _SortData Then
                myOriginalDataTable = SortDataLocal(myOriginalDataTable, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
            End If

            ' Rows are picked after sorting, so the start position counts in sorted order.
            If _SpecialRowSelection Then
                myOriginalDataTable = FilterSpecialRowSelection(myOriginalDataTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
            End If

            If _SpecialColumnSelection Then
                myOriginalDataTable = FilterSpecialColumnSelection(myOriginalDataTable, _ColumnSelection)
            End If

            ' Numbers are added after row and column selection, so they count only the rows that
            ' are shown.
            If _AddRowNumbers = True Then
                myOriginalDataTable = AddRowNumber(myOriginalDataTable)
            End If

            If _RemoveHTML = True Then
                myOriginalDataTable = RemoveHTMLTags(myOriginalDataTable)
            End If

            If _RemoveLineFeeds = True Then
                myOriginalDataTable = RemoveLineFeedTags(myOriginalDataTable)
            End If

            'all filters, etc are applied, row status can be accepted.
            myOriginalDataTable.AcceptChanges()
            Return myOriginalDataTable

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogMessageToFile("Google Sheets OpenDataWork " & ex.Message)
            ' The message is logged first, then callers get a plain Exception that carries only
            ' that message.
            Throw New Exception(ex.Message)
        Finally
            If myConnection IsNot Nothing Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so OpenData and any LogDebug or NewData handlers run
    ''' off the UI thread.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
        Try
            ' With Randomize on, new data is shuffled here and RandomizeRows raises NewData.
            SyncLock _SyncRoot
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            If _tmrRefresh IsNot Nothing Then
                If _AutoRefresh Then _tmrRefresh.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

End Class
End Namespace
