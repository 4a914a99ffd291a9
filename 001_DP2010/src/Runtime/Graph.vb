' Drives a chart embedded in a PowerPoint shape as a Microsoft Graph OLE object, copying a
' DataTable into the chart's datasheet and optionally switching datasheet rows and columns on or
' off to match the data's size. The constructor stores the settings, transposes the table when
' rows and columns are switched, and records the shape's slide index and the presentation's
' intelligent-refreshing flag. Apply does the writing and is reached directly, from the
' auto-refresh timer, from setting Alive and from ScrollNextWorker, each caller locking on the
' shape. When the matching slide data connection has scrolling enabled, Apply writes only a window
' of ScrollSize rows, and ScrollNextWorker moves that window forward.
Namespace Runtime
Public Class Graph
    ''' <summary>
    ''' Declared WithEvents so _tmr_Elapsed handles its Elapsed event; it is created and destroyed
    ''' only by the AutoRefresh setter.
    ''' </summary>
    Dim WithEvents _tmr As Timers.Timer

    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Index of the slide that holds the shape, compared with the slide show's current and next
    ''' positions in the timer handler.
    ''' </summary>
    Private _SlideNumber As Double
    Private _Designing As Boolean
    Private _SlideProperties As DP2010.Slide
    Private _DataConnectionID As Double
    Private _CopyColumnNameInFirstRow As Boolean
    Private _AdjustNumberOfRows As Boolean
    Private _AdjustNumberOfColumns As Boolean
    Private _SwitchRowsColumns As Boolean
    ''' <summary>
    ''' One-based datasheet row and column at which writing starts.
    ''' </summary>
    Private _StartFillingRowsAt As Double
    Private _StartFillingColumnsAt As Double
    Private _DataTable As DataTable
    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted toward _ScrollTime by ScrollNextWorker; _ScrollPosition is the
    ''' zero-based table row shown first, and _ScrollSize is the number of rows shown per window.
    ''' </summary>
    Private _ScrollWaited As Integer
    Private _ScrollTime As Integer
    Private _ScrollPosition As Double
    Private _ScrollSize As Double
    Private _SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape
    Private _PowerPointVersion As Integer
    Private _LastSourceRange As String
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
    Private _MakeDataSheetVisible As Boolean
    Private _AutoRefreshRate As Double = 1000
    Private _IntelligentRefreshing As Boolean = True
    ''' <summary>
    ''' Set by CalculateScrollingInfo so the scroll settings are read only on the first Apply.
    ''' </summary>
    Private _ScrollingInfoCalculated As Boolean = False

    ''' <summary>
    ''' Separate from the locals of the same name in Apply and BlankOnSave_Set; Dispose releases
    ''' this field.
    ''' </summary>
    Private oGraph As Microsoft.Office.Interop.Graph.Chart

    Public Sub New(ByVal Designing As Boolean, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal DataConnectionID As Double, ByVal CopyColumnNameInFirstRow As Boolean, ByVal AdjustNumberOfRows As Boolean, ByVal AdjustNumberOfColumns As Boolean, ByVal SwitchRowsColumns As Boolean, ByVal StartFillingRowsAt As Double, ByVal StartFillingColumnsAt As Double, ByVal DataTable As DataTable, ByVal PowerPointVersion As Integer)
        _Designing = Designing
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _CopyColumnNameInFirstRow = CopyColumnNameInFirstRow
        _AdjustNumberOfRows = AdjustNumberOfRows
        _AdjustNumberOfColumns = AdjustNumberOfColumns
        _SwitchRowsColumns = SwitchRowsColumns
        _StartFillingRowsAt = StartFillingRowsAt
        _StartFillingColumnsAt = StartFillingColumnsAt
        _DataTable = DataTable
        _PowerPointVersion = PowerPointVersion

        ' The DataTable setter repeats this transpose, so replacement data keeps the same
        ' orientation.
        If _SwitchRowsColumns Then
            _DataTable = dtSwitchRowsColumns(_DataTable)
        End If

        Dim s As Microsoft.Office.Interop.PowerPoint.Slide
        ' The shape's Parent is its slide, and the slide's Parent is the presentation.
        s = _Shape.Parent
        _SlideNumber = s.SlideIndex

        Dim pp As Microsoft.Office.Interop.PowerPoint.Presentation
        pp = _Shape.Parent.parent

        ' The wrapper is used here only to read its IntelligentRefreshing setting.
        Dim p = New Presentation(pp, Nothing)
        _IntelligentRefreshing = p.IntelligentRefreshing

    End Sub

    ''' <summary>
    ''' Transposes the table: the first result column keeps the original first column's name, each
    ''' original row becomes a column named after its first cell, and each other original column
    ''' becomes a row labelled with that column's name. Example: columns Name, Q1, Q2 with rows
    ''' (A,1,2) and (B,3,4) become columns Name, A, B with rows (Q1,1,3) and (Q2,2,4). Every value
    ''' becomes a string; on any exception the input table is returned unchanged.
    ''' </summary>
    Private Function dtSwitchRowsColumns(ByVal dt As DataTable) As DataTable
        Try
            Dim dtReversed As New DataTable
            Dim colName As String
            Dim dr As DataRow

            ' First column like with original 
            colName = dt.Columns(0).ColumnName.ToString
            dtReversed.Columns.Add(colName)

            ' Other columns like with original rowname 
            Dim nLoop As Integer, fnName As Integer

            For Each dr In dt.Rows
                colName = dr(0).ToString
                fnName = 1
                ' Repeated labels get a numbered suffix, so two rows starting with A give columns
                ' A and A (2); a label equal to the first column's name is suffixed the same way.
                Do While dtReversed.Columns.Contains(colName)
                    fnName += 1
                    colName = (dr(0).ToString & " (" & fnName & ")")
                Loop
                dtReversed.Columns.Add(colName)
            Next

            ' Arrange columns by rows 
            Dim drNew As DataRow, value As String
            For nColumn As Integer = 1 To (dt.Columns.Count - 1)
                drNew = dtReversed.NewRow
                drNew(0) = dt.Columns(nColumn).ColumnName.ToString
                For nLoop = 0 To (dt.Rows.Count - 1)
                    value = dt.Rows(nLoop)(nColumn).ToString
                    ' Shifted by one because column zero holds the row label.
                    drNew(nLoop + 1) = value
                Next
                dtReversed.Rows.Add(drNew)
            Next

            Return dtReversed
        Catch ex As Exception
            LogMessageToFile("Problem while switch rows and columns on graph: " & ex.Message)
            Return dt
        End Try
    End Function

    Public WriteOnly Property SlideProperties As DP2010.Slide
        Set(ByVal value As DP2010.Slide)
            _SlideProperties = value
        End Set
    End Property

    Public WriteOnly Property SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Set(ByVal value As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    Public WriteOnly Property SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape
        Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Shape)
            _SlideUpdateControl = value
        End Set
    End Property

    Public ReadOnly Property DataConnectionID As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    Public WriteOnly Property DataTable As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value

            If _SwitchRowsColumns Then
                _DataTable = dtSwitchRowsColumns(_DataTable)
            End If
        End Set
    End Property

    Public Property Shape As Microsoft.Office.Interop.PowerPoint.Shape
        Get
            Return _Shape
        End Get
        Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Shape)
            _Shape = value
        End Set
    End Property

    ''' <summary>
    ''' Refresh rate (in ms) when using auto refresh
    ''' </summary>
    Public Property AutoRefreshRate As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(value As Double)
            _AutoRefreshRate = value
            ' Zero is replaced by the 1000 ms default. The rate is read only when AutoRefresh is
            ' set to True, so it must be set before enabling.
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property

    Public Property AutoRefresh As Boolean
        Get
            ' Because the timer is one-shot, Enabled is False between a tick firing and its
            ' restart in the handler's Finally block, so this can briefly read False while refresh
            ' is on.
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(value As Boolean)
            If value Then
                ' Setting True again replaces any existing timer, which restarts the interval.
                If Not _tmr Is Nothing Then _tmr.Dispose()
                _tmr = New Timers.Timer(AutoRefreshRate)
                ' One-shot; the Elapsed handler restarts it when done, so ticks never overlap even
                ' when Apply takes longer than the interval.
                _tmr.AutoReset = False
                _tmr.Start()
            Else
                If Not _tmr Is Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property

    Public Property FirstShapeOnSlideOfMasterScrollingConnection As Boolean
        Get
            Return _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property

    Public Property MakeDataSheetVisible As Boolean
        Get
            Return _MakeDataSheetVisible
        End Get
        Set(value As Boolean)
            _MakeDataSheetVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the current data into the chart's datasheet, either all rows or the current scroll
    ''' window, then sets row and column include flags, updates the chart and nudges the slide
    ''' update control. Nothing happens unless both a shape and a table are set; errors are logged
    ''' rather than thrown.
    ''' </summary>
    Public Sub Apply()
        Try
            If Not _Shape Is Nothing AndAlso Not _DataTable Is Nothing Then

                ' Monitor locks are reentrant on one thread, so callers that already hold this
                ' lock can call Apply without deadlock.
                SyncLock (_Shape)
                    LogMessageToFile("Graph Apply " & _Shape.Name)

                    If Not _ScrollingInfoCalculated Then CalculateScrollingInfo()

                    Dim iRowSource As Integer
                    Dim iRowStart As Integer
                    ' Destination rows are the table's row count, or the window size when
                    ' scrolling, plus 100 spare rows; the columns get the same 100 spare.
                    Dim iRowDestination As Integer = _DataTable.Rows.Count

                    If _WillScroll Then iRowDestination = _ScrollSize
                    iRowDestination += 100
                    Dim iColumnSource As Integer

                    Dim iColumnDestination As Integer = _DataTable.Columns.Count + 100

                    ' The chart is the shape's OLE object, and its datasheet is reached through
                    ' the chart's application.
                    Dim oGraph As Microsoft.Office.Interop.Graph.Chart = CType(_Shape.OLEFormat.Object, Microsoft.Office.Interop.Graph.Chart)
                    Dim oGraphDataSheet As Microsoft.Office.Interop.Graph.DataSheet = oGraph.Application.DataSheet
                    Dim rg As Microsoft.Office.Interop.Graph.Range

                    Dim toIncludeRows(Math.Max(iRowDestination, _DataTable.Rows.Count + 100)) As Integer
                    Dim toIncludeColumns(iColumnDestination) As Integer


                    If _AdjustNumberOfRows Then
                        rg = oGraphDataSheet.Rows

                        For iRowDestination = CInt(_StartFillingRowsAt) To _DataTable.Rows.Count + 100
                            toIncludeRows(iRowDestination) = CType(rg.Item(iRowDestination).include, Integer)
                        Next
                    End If

                    If _AdjustNumberOfColumns Then
                        rg = oGraphDataSheet.Columns
                        ' Columns from the start column through the last data column are marked -1
                        ' (COM true) and the spare columns after them 0. Example: start column 2
                        ' and three data columns give columns 2 to 4 at -1 and 5 to 103 at 0;
                        ' column 1 keeps the array default of 0.
                        For iColumnDestination = CInt(_StartFillingColumnsAt) To CInt(_StartFillingColumnsAt - 1 + _DataTable.Columns.Count)
                            toIncludeColumns(iColumnDestination) = -1
                        Next
                        For iColumnDestination = CInt(_StartFillingColumnsAt - 1 + _DataTable.Columns.Count + 1) To _DataTable.Columns.Count + 100
                            toIncludeColumns(iColumnDestination) = 0
                        Next
                    End If

                    iRowSource = CInt(_StartFillingRowsAt)
                    iRowStart = iRowSource
                    iColumnSource = CInt(_StartFillingColumnsAt)
                    ' Column names always go to datasheet row 1; data starts at
                    ' _StartFillingRowsAt, so with a start row of 1 the first data row lands on
                    ' the names.
                    If _CopyColumnNameInFirstRow Then
                        iColumnDestination = CInt(_StartFillingColumnsAt)
                        For Each DcX As DataColumn In _DataTable.Columns
                            oGraphDataSheet.cells.item(1, iColumnDestination).value = DcX.ColumnName
                            iColumnDestination += 1
                        Next
                    End If

                    If Not _WillScroll Then
                        LogMessageToFile("Chart Apply not scrolling ")
                        For Each dr As DataRow In _DataTable.Rows
                            Try
                                iColumnDestination = CInt(_StartFillingColumnsAt)
                                ApplyData(dr, oGraphDataSheet, iRowSource, iColumnDestination)
                                iRowSource += 1
                            Catch ex As Exception
                                LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                            End Try
                        Next
                    Else
                        LogMessageToFile("Chart Apply scrolling ")

                        ' Datasheet row r shows table row r minus iRowStart plus _ScrollPosition.
                        ' Example: start row 2, window 5, position 10, 12 table rows: rows 2 and 3
                        ' show table rows 10 and 11, and rows 4 to 6 are blanked.
                        For iRowDestination = iRowStart To CInt(iRowStart + _ScrollSize - 1)
                            If iRowDestination - iRowStart + 1 + _ScrollPosition <= _DataTable.Rows.Count Then

                                Dim dr As DataRow = _DataTable.Rows(CInt(iRowDestination - iRowStart + _ScrollPosition))

                                Try
                                    iColumnDestination = iColumnSource
                                    ApplyData(dr, oGraphDataSheet, iRowDestination, iColumnDestination)
                                Catch ex As Exception
                                    LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                                End Try
                            Else
                                ' Past the end of the table, the window's cells are blanked, each
                                ' written only when not already empty.
                                iColumnDestination = iColumnSource
                                For Each DcX As DataColumn In _DataTable.Columns
                                    If CStr(oGraphDataSheet.cells.item(iRowDestination, iColumnDestination).value) <> "" Then
                                        oGraphDataSheet.cells.item(iRowDestination, iColumnDestination).value = ""
                                    End If
                                    iColumnDestination += 1
                                Next
                            End If
                        Next
                    End If

                    ' Rows 1 through row count plus start row minus one are included and the rest
                    ' excluded. Example: 5 rows from row 2 include rows 1 to 6 and exclude 7 to
                    ' 105. The full row count is used even when scrolling.
                    If _AdjustNumberOfRows Then
                        Dim rngIncl As Microsoft.Office.Interop.Graph.Range = oGraphDataSheet.Rows
                        For iRowDestination = 1 To _DataTable.Rows.Count + 100
                            rngIncl.item(iRowDestination).include = iRowDestination <= _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                        Next
                    End If

                    If _AdjustNumberOfColumns Then
                        Dim rngIncl As Microsoft.Office.Interop.Graph.Range = oGraphDataSheet.Columns
                        For iColumnDestination = 1 To _DataTable.Columns.Count + 100
                            rngIncl.item(iColumnDestination).include = toIncludeColumns(iColumnDestination)
                        Next
                    End If

                    ' Pushes the datasheet changes to the chart.
                    oGraph.Application.Update()

                    Try
                        If Not _SlideUpdateControl Is Nothing Then
                            ' Moves the update control one point left and back, so its position
                            ' ends unchanged; any error here is swallowed so it cannot fail the
                            ' update.
                            _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                            _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
                        End If
                    Catch ex As Exception

                    End Try

                End SyncLock
            End If
        Catch ex As Exception
            LogMessageToFile("Chart Apply error: " & _Shape.Name & " " & ex.Message)
        End Try

        ' Two collect-and-finalize passes let the runtime wrappers for the COM objects fetched
        ' above (chart, datasheet, ranges) be finalized and released.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Writes one row's values left to right from iLoopColumn, which is passed ByRef and ends one
    ''' past the last column written. A cell is rewritten only when its text differs; DBNull becomes
    ''' an empty string, DateTime values are written as they are, numeric values as Double (so
    ''' strings from a transposed table are plotted as numbers), and anything else, or a failed
    ''' conversion, as text.
    ''' </summary>
    Private Sub ApplyData(ByVal dr As DataRow, ByRef ds As Microsoft.Office.Interop.Graph.DataSheet, ByRef iLoopRow As Integer, ByRef iLoopColumn As Integer)
        For Each dc As DataColumn In _DataTable.Columns
            Dim strData As String = ""
            If Not IsDBNull(dr(dc.ColumnName)) Then strData = dr(dc.ColumnName).ToString

            If CStr(ds.cells.item(iLoopRow, iLoopColumn).value) <> strData Then
                If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                    If IsDBNull(dr(dc.ColumnName)) Then
                        ds.cells.item(iLoopRow, iLoopColumn).value = ""
                    Else
                        ds.cells.item(iLoopRow, iLoopColumn).value = dr(dc.ColumnName)
                    End If
                Else
                    If IsDBNull(dr(dc.ColumnName)) Then
                        ds.cells.item(iLoopRow, iLoopColumn).value = ""
                    Else
                        Try
                            If IsNumeric(dr(dc.ColumnName)) Then
                                ds.cells.item(iLoopRow, iLoopColumn).value = CDbl(dr(dc.ColumnName))
                            Else
                                ds.cells.item(iLoopRow, iLoopColumn).value = dr(dc.ColumnName).ToString
                            End If
                        Catch ex As Exception
                            ds.cells.item(iLoopRow, iLoopColumn).value = dr(dc.ColumnName).ToString
                        End Try
                    End If
                End If
            End If
            iLoopColumn += 1
        Next
    End Sub

    ''' <summary>
    ''' Empties every cell of the chart's datasheet; it does nothing unless both a shape and a table
    ''' are set.
    ''' </summary>
    Public Sub BlankOnSave_Set()
        If Not _Shape Is Nothing AndAlso Not _DataTable Is Nothing Then
            Dim oGraph As Microsoft.Office.Interop.Graph.Chart = _Shape.OLEFormat.Object
            If Not oGraph Is Nothing Then
                Dim oGraphDataSheet As Microsoft.Office.Interop.Graph.DataSheet = oGraph.Application.DataSheet
                If Not oGraphDataSheet Is Nothing Then
                    oGraphDataSheet.Cells.Clear()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies when the slide show is on this shape's slide or its next visible slide is this one,
    ''' or on every tick when intelligent refreshing is off; without a slide show window nothing
    ''' runs. Errors are swallowed, and Finally restarts the one-shot timer while it exists, so
    ''' turning AutoRefresh off, which clears _tmr, ends the cycle.
    ''' </summary>
    Private Sub _tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        Try
            SyncLock (_Shape)

                If Not _SlideShowWindow Is Nothing Then
                    If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                        Apply()
                    ElseIf NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or Not _IntelligentRefreshing Then
                        Apply()
                    End If
                End If
            End SyncLock
        Catch ex As Exception

        Finally
            If Not _tmr Is Nothing Then
                _tmr.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' False resets the scroll position and wait counter. True rereads the scroll settings from the
    ''' first connection whose ID matches, then applies at once, but only when slide properties and
    ''' their connection list are present.
    ''' </summary>
    Public WriteOnly Property Alive As Boolean
        Set(ByVal value As Boolean)
            _Alive = value

            _WillScroll = value
            If Not _WillScroll Then
                _ScrollPosition = 0
                _ScrollWaited = 0
            Else
                _WillScroll = False
                If Not _SlideProperties Is Nothing Then
                    If Not _SlideProperties.SlideDataConnections Is Nothing Then
                        For Each sdc As Design.SlideDataConnection In _SlideProperties.SlideDataConnections

                            ' Exit For leaves the loop as soon as this connection's entry is found;
                            ' the Apply below then runs in either case.
                            If _DataConnectionID = sdc.ID Then
                                If sdc.ScrollEnabled Then
                                    _WillScroll = True
                                    ' Seconds become milliseconds: a scroll time of 2.5 gives
                                    ' 2500, which also becomes the timer interval if one exists.
                                    _ScrollTime = CInt(sdc.ScrollTime * 1000)
                                    _ScrollSize = sdc.ScrollStep
                                    _ScrollPosition = 0
                                    If Not _tmr Is Nothing Then
                                        _tmr.Interval = _ScrollTime
                                    End If
                                End If
                                Exit For
                            End If
                        Next

                        SyncLock (_Shape)
                            Apply()
                        End SyncLock
                    End If
                End If
            End If
        End Set
    End Property

    Private _ScrollNextThread As System.Threading.Thread

    ''' <summary>
    ''' Does nothing unless Alive was last set to True.
    ''' </summary>
    Public Sub ScrollNext()
        If _Alive Then
            ScrollNextWorker()
        End If
    End Sub

    ''' <summary>
    ''' Each call counts as 1000 ms, so with a scroll time of 3000 every third call moves the
    ''' window. The position wraps to 0 once it passes the last row index: 12 rows with a step of 5
    ''' go 0, 5, 10, then 15 wraps to 0. On a wrap the first shape of the scrolling connection also
    ''' advances the slide show. While _ScrollTime is still 0, every call passes the check.
    ''' </summary>
    Public Sub ScrollNextWorker()
        Try
            _ScrollWaited += 1000

            If _ScrollWaited >= _ScrollTime Then
                _ScrollWaited = 0

                _ScrollPosition += _ScrollSize
                If Not _DataTable Is Nothing Then
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0
                        If _FirstShapeOnSlideOfMasterScrollingConnection Then
                            Try
                                If Not _SlideShowWindow Is Nothing Then
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                End If

                SyncLock (_Shape)
                    Apply()
                End SyncLock
            End If
        Catch
            '** Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Alive setter, this does not stop at the first match, so the last matching
    ''' connection's settings win, and it never sets _WillScroll back to False. The flag is set even
    ''' when no slide properties were available, so later Apply calls do not try again.
    ''' </summary>
    Private Sub CalculateScrollingInfo()
        If Not _SlideProperties Is Nothing Then
            If Not _SlideProperties.SlideDataConnections Is Nothing Then
                For Each sdc As Design.SlideDataConnection In _SlideProperties.SlideDataConnections

                    If _DataConnectionID = sdc.ID Then
                        If sdc.ScrollEnabled Then
                            _WillScroll = True
                            _ScrollTime = CInt(sdc.ScrollTime * 1000)
                            _ScrollSize = sdc.ScrollStep

                            LogMessageToFile("_ScrollPosition = 0 CalculateScrollingInfo")
                            _ScrollPosition = 0

                            If Not _tmr Is Nothing Then
                                _tmr.Interval = _ScrollTime
                            End If
                        End If
                    End If
                Next
            End If
        End If

        _ScrollingInfoCalculated = True
    End Sub
    ''' <summary>
    ''' Releases the COM reference in the oGraph field if there is one, ignoring errors, then runs
    ''' the same two collection passes as Apply.
    ''' </summary>
    Public Sub Dispose()
        Try
            If oGraph IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oGraph)
                oGraph = Nothing
            End If
        Catch ex As Exception
        End Try
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
End Class
End Namespace
