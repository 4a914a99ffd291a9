' Binds one PowerPoint chart shape to a DataTable and pushes the table into the chart on request.
' The constructor captures the fill options, the slide index and the presentation's refresh mode,
' and transposes the table up front when rows and columns are switched; the DataTable setter
' repeats that transposition for each new table. Apply serialises work across all Chart instances
' with a per-name processing list and a shared busy flag before it runs the update routine.
' Apply_MultipleProcessing instead picks a routine by PowerPoint version. AutoRefresh arms a
' one-shot timer whose interval comes from AutoRefreshRate.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Timers

Namespace Runtime
Partial Public Class Chart
    ''' <summary>
    ''' Replaced by a new timer each time AutoRefresh is set to True, and set to Nothing when
    ''' AutoRefresh is turned off.
    ''' </summary>
    Private WithEvents _tmr As Timers.Timer
    Private _Shape As PowerPoint.Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Position of the parent slide in the presentation, taken when the object is constructed.
    ''' </summary>
    Private _SlideNumber As Double
    Private _Designing As Boolean
    Private _SlideProperties As Slide
    Private _DataConnectionID As Double
    Private _CopyColumnNameInFirstRow As Boolean
    Private _AdjustNumberOfRows As Boolean
    Private _AdjustNumberOfColumns As Boolean
    Private _SwitchRowsColumns As Boolean
    Private _StartFillingRowsAt As Double
    Private _StartFillingColumnsAt As Double
    Private _ActivateDataSheetWhenUpdating As Boolean
    Private _ManualDataSelection As Boolean
    Private _DataTable As DataTable
    Private _WillScroll As Boolean = False
    Private _ScrollWaited As Integer
    Private _ScrollTime As Integer
    Private _ScrollPosition As Double
    Private _ScrollSize As Double
    Private _SlideUpdateControl As PowerPoint.Shape
    Private _PowerPointVersion As Integer
    Private _LastSourceRange As String
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As PowerPoint.SlideShowWindow
    Private _MakeDataSheetVisible As Boolean
    ''' <summary>
    ''' Timer interval in milliseconds; the setter also turns 0 back into this same 1000.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
    Private _ResetRange As Boolean
    ''' <summary>
    ''' Default that the constructor overwrites with the presentation's own setting.
    ''' </summary>
    Private _IntelligentRefreshing As Boolean = True
    ''' <summary>
    ''' Apply checks this before each update and calls CalculateScrollingInfo again for as long as
    ''' it stays False.
    ''' </summary>
    Private _ScrollingInfoCalculated As Boolean = False
    ''' <summary>
    ''' Stores the options, then transposes the table if requested, so _SwitchRowsColumns must be
    ''' assigned before that check. The shape's parent is treated as a slide and its grandparent as
    ''' a presentation, both through late binding.
    ''' </summary>
    Public Sub New(ByVal Designing As Boolean, ByVal Shape As PowerPoint.Shape, ByVal DataConnectionID As Double, ByVal CopyColumnNameInFirstRow As Boolean, ByVal AdjustNumberOfRows As Boolean, ByVal AdjustNumberOfColumns As Boolean, ByVal SwitchRowsColumns As Boolean, ByVal StartFillingRowsAt As Double, ByVal StartFillingColumnsAt As Double, ByVal ActivateDataSheetWhenUpdating As Boolean, ByVal ManualDataSelection As Boolean, ByVal DataTable As DataTable, ByVal PowerPointVersion As Integer, ByVal ResetRange As Boolean)
        _Designing = Designing
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _CopyColumnNameInFirstRow = CopyColumnNameInFirstRow
        _AdjustNumberOfRows = AdjustNumberOfRows
        _AdjustNumberOfColumns = AdjustNumberOfColumns
        _StartFillingRowsAt = StartFillingRowsAt
        _StartFillingColumnsAt = StartFillingColumnsAt
        _ActivateDataSheetWhenUpdating = ActivateDataSheetWhenUpdating
        _ManualDataSelection = ManualDataSelection
        _DataTable = DataTable
        _SwitchRowsColumns = SwitchRowsColumns
        _PowerPointVersion = PowerPointVersion
        _ResetRange = ResetRange
        ' Callers pass the table in its source layout; it is transposed here, just as in the
        ' DataTable setter.
        If _SwitchRowsColumns Then
            _DataTable = dtSwitchRowsColumns(_DataTable)
        End If
        Dim oSlide As PowerPoint.Slide = _Shape.Parent
        _SlideNumber = oSlide.SlideIndex
        Dim oPresentation As PowerPoint.Presentation = _Shape.Parent.parent
        ' The wrapper is built here to read IntelligentRefreshing, which replaces the field's
        ' default of True.
        Dim oPres As New Presentation(oPresentation, Nothing)
        _IntelligentRefreshing = oPres.IntelligentRefreshing
    End Sub
    ''' <summary>
    ''' Transposes a table. The first column's header stays as the first header, each source row's
    ''' first cell becomes a new column name, and each remaining source column becomes a row led by
    ''' its own header. For columns Name, Q1, Q2 with rows (A,1,2) and (A,3,4), the result has
    ''' columns Name, A, A (2) and rows (Q1,1,3) and (Q2,2,4). Columns are added by name alone, so
    ''' every cell comes back as a string.
    ''' </summary>
    Private Function dtSwitchRowsColumns(ByVal dt As DataTable) As DataTable
        Try
            Dim dtSwitched As New DataTable()
            dtSwitched.Columns.Add(dt.Columns(0).ColumnName.ToString)
            For Each oRow As DataRow In dt.Rows
                Dim sColumnName As String = oRow.Item(0).ToString
                Dim i As Integer = 1
                ' A duplicate name gets a counter that starts at 2, so a third A becomes A (3);
                ' the loop keeps counting until the name is free.
                While dtSwitched.Columns.Contains(sColumnName)
                    i = i + 1
                    sColumnName = oRow.Item(0).ToString & " (" & i & ")"
                End While
                dtSwitched.Columns.Add(sColumnName)
            Next
            ' Starts at 1 because source column 0 already supplied the new header names.
            For x As Integer = 1 To dt.Columns.Count - 1
                Dim rSwitched As DataRow = dtSwitched.NewRow
                rSwitched.Item(0) = dt.Columns(x).ColumnName.ToString
                For y As Integer = 0 To dt.Rows.Count - 1
                    Dim sData As String = dt.Rows(y).Item(x).ToString
                    ' Offset by one because cell 0 holds the source column's header.
                    rSwitched.Item(y + 1) = sData
                Next
                dtSwitched.Rows.Add(rSwitched)
            Next
            dtSwitchRowsColumns = dtSwitched
        Catch ex As Exception
            LogMessageToFile("Problem while switch rows and columns on chart: " & ex.Message)
            Throw ex
        End Try
    End Function
    Public WriteOnly Property SlideProperties() As DP2010.Slide
        Set(ByVal Value As DP2010.Slide)
            _SlideProperties = Value
        End Set
    End Property
    Public Property WillScroll() As Boolean
        Get
            Return _WillScroll
        End Get
        Set(ByVal value As Boolean)
            _WillScroll = value
        End Set
    End Property
    Public WriteOnly Property SlideShowWindow() As PowerPoint.SlideShowWindow
        Set(ByVal value As PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property
    Public WriteOnly Property SlideUpdateControl() As PowerPoint.Shape
        Set(ByVal value As PowerPoint.Shape)
            _SlideUpdateControl = value
        End Set
    End Property
    Public ReadOnly Property DataConnectionID() As Double
        Get
            Return _DataConnectionID
        End Get
    End Property
    ''' <summary>
    ''' Setting a new table repeats the transposition, so callers always supply the untransposed
    ''' layout.
    ''' </summary>
    Public WriteOnly Property DataTable() As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value
            If _SwitchRowsColumns Then
                _DataTable = dtSwitchRowsColumns(_DataTable)
            End If
        End Set
    End Property
    Public Property Shape() As PowerPoint.Shape
        Get
            Return _Shape
        End Get
        Set(ByVal value As PowerPoint.Shape)
            _Shape = value
        End Set
    End Property
    Public Property AutoRefreshRate() As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(ByVal value As Double)
            _AutoRefreshRate = value
            ' Zero falls back to 1000 ms. The new rate reaches a timer only when AutoRefresh is
            ' next set to True, because the running timer is not touched here.
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property
    Public Property AutoRefresh() As Boolean
        Get
            ' With AutoReset off, the timer disables itself after it elapses, so this reads False
            ' once its single tick has fired.
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                ' The earlier timer is disposed first, so it is not left running alongside the new
                ' one.
                If _tmr IsNot Nothing Then _tmr.Dispose()
                _tmr = New Timers.Timer(AutoRefreshRate)
                ' One-shot: the timer elapses once after AutoRefreshRate milliseconds and does not
                ' repeat by itself.
                _tmr.AutoReset = False
                _tmr.Start()
            Else
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property
    Public Property FirstShapeOnSlideOfMasterScrollingConnection() As Boolean
        Get
            Return _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(ByVal value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property
    Public Property MakeDataSheetVisible() As Boolean
        Get
            Return _MakeDataSheetVisible
        End Get
        Set(ByVal value As Boolean)
            _MakeDataSheetVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Locks on the shape and picks an update routine by PowerPoint major version. Version 14 uses
    ''' Apply_v50. Every other value, 15 and 16 included, uses Apply_v124 when the
    ''' LightWeightChartProcessing setting is on and Apply_v70 otherwise. Errors are logged and
    ''' swallowed, so callers get no signal of failure.
    ''' </summary>
    Public Sub Apply_MultipleProcessing()
        Try
            If _Shape IsNot Nothing Then
                SyncLock _Shape
                    LogMessageToFile("Chart Apply 3 " & _Shape.Name)
                    Select Case _PowerPointVersion
                        Case 14 'PP 2010
                            Apply_v50()
                        Case 15 'PP 2013
                            If My.Settings.LightWeightChartProcessing = True Then
                                Apply_v124()
                            Else
                                Apply_v70()
                            End If
                        Case 16 'PP 2016
                            If My.Settings.LightWeightChartProcessing = True Then
                                Apply_v124()
                            Else
                                Apply_v70()
                            End If
                        Case Else
                            If My.Settings.LightWeightChartProcessing = True Then
                                Apply_v124()
                            Else
                                Apply_v70()
                            End If
                    End Select
                    LogMessageToFile("Chart Apply 6 " & _Shape.Name)
                End SyncLock
            End If
        Catch ex As Exception
            LogMessageToFile("Chart Apply 7 " & _Shape.Name & " " & ex.Message)
            'silently fail
        Finally
            If _Shape IsNot Nothing Then LogMessageToFile("Chart Apply 8 " & _Shape.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Runs Apply_v130 for this chart while making sure no other Chart is mid-update. If the
    ''' shape's name is already in ChartProcessingList, a request for that shape is pending and this
    ''' call returns without doing work. Otherwise the name is added, and the shared busy flag is
    ''' awaited and taken. Both are released on every exit. Errors are logged and swallowed.
    ''' </summary>
    Public Sub Apply()
        Dim bOwnsEntry As Boolean = False
        Dim bOwnsBusy As Boolean = False
        Try
            If _Shape IsNot Nothing Then
                SyncLock _Shape
                    ' Scrolling info is computed before queueing, while the shape lock is held.
                    If Not _ScrollingInfoCalculated Then CalculateScrollingInfo()
                    If ChartProcessingList IsNot Nothing Then
                        SyncLock ChartProcessingList
                            ' The shape name is the key, so two Chart objects whose shapes share a
                            ' name count as one request. Exiting here leaves bOwnsEntry False, so
                            ' the Finally block does not remove the other caller's entry, and the
                            ' garbage collection at the end is skipped.
                            If ChartProcessingList.Contains(_Shape.Name) Then
                                LogMessageToFile("Chart is already in processing queue")
                                Exit Sub
                            Else
                                ChartProcessingList.Add(Nothing, _Shape.Name) 'mark that the chart is the processing queue
                                bOwnsEntry = True
                            End If
                        End SyncLock
                    End If
                    LogMessageToFile("Chart Apply 1 " & _Shape.Name & " " & ChartProcessingBusy.ToString)
                    SyncLock _ChartProcessingBusyLock
                        ' Polls every 10 ms while holding the shared lock. Other waiters therefore
                        ' queue on the lock itself, and the test and set of the flag cannot
                        ' interleave between them. The owner clears the flag without taking this
                        ' lock.
                        While ChartProcessingBusy = True
                            LogMessageToFile("Chart Apply 2 " & _Shape.Name & " " & ChartProcessingBusy.ToString)
                            Thread.Sleep(10)
                        End While
                        ChartProcessingBusy = True
                        bOwnsBusy = True
                    End SyncLock
                    LogMessageToFile("Chart Apply " & _Shape.Name & " ")
                    Apply_v130()
                    ' bOwnsBusy is reset before the flag is cleared, so the Catch and Finally
                    ' blocks cannot clear a flag that another chart may already have taken.
                    bOwnsBusy = False
                    ChartProcessingBusy = False
                    LogMessageToFile("Chart Apply done " & _Shape.Name & " ")
                End SyncLock
            End If
            LogMessageToFile("Chart Apply normal exit ")
        Catch ex As Exception
            LogMessageToFile("Chart Apply ex ")
            ' The busy flag is cleared on every exit path that set it, including failure. Otherwise a chart
            ' that threw would leave every other chart waiting forever.
            If bOwnsBusy Then ChartProcessingBusy = False
            LogMessageToFile("Chart Apply error " & _Shape.Name & ": " & ex.Message)

            'silently fail
        Finally
            LogMessageToFile("Chart Apply finally ")
            If bOwnsBusy Then ChartProcessingBusy = False
            ' The name is taken off the list on every exit that added it, so the chart can be queued again
            ' later.
            If bOwnsEntry AndAlso ChartProcessingList IsNot Nothing Then
                SyncLock ChartProcessingList
                    If ChartProcessingList.Contains(_Shape.Name) Then
                        ChartProcessingList.Remove(_Shape.Name)
                    End If
                End SyncLock
            End If
        End Try

        ' Two collect-and-finalize passes run the finalizers of unreferenced objects, including
        ' COM wrappers from the update, and then reclaim what those finalizers freed.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    Private oChart As Microsoft.Office.Interop.PowerPoint.Chart
    Private wb As Object
    Private ws As Object

    Private _ScrollNextThread As Thread
    ''' <summary>
    ''' Shared by every Chart instance, so the busy-flag check in Apply is serialised across all
    ''' charts rather than per shape.
    ''' </summary>
    Private Shared ReadOnly _ChartProcessingBusyLock As New Object()
End Class
End Namespace
