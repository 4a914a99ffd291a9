' Drives a PowerPoint shape as a meter: a numeric DataTable cell is clamped to a range and mapped
' linearly onto the shape's rotation, height or width. The cell is read at a fixed column and at a
' row shifted by a scroll offset. Apply(ByRef) only computes the target and reports which property
' should change. The parameterless Apply writes that target straight to the shape, while the timer
' handler passes height, width and wide-range rotation changes to a MeterUpdater run on a
' background thread. SlideProperties must be set before Alive is set True, because the Alive
' setter reads the slide's connection settings; ScrollNextWorker then steps the row offset and can
' advance the show when the rows wrap.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports DP2010.Design
Imports System.Timers
Imports System
Imports System.Threading
Imports System.Data

Namespace Runtime
Partial Public Class Meter

    ''' <summary>
    ''' Created and replaced by AutoRefresh; with no SynchronizingObject its Elapsed events arrive
    ''' on a thread-pool thread.
    ''' </summary>
    Private WithEvents _tmr As Timers.Timer
    Private _Shape As PowerPoint.Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Slide index captured in the constructor; compared with the show's current position to decide
    ''' whether a tick refreshes.
    ''' </summary>
    Private _SlideNumber As Double

    Private _Designing As Boolean
    Private _ActivePresentationFilename As String

    ''' <summary>
    ''' Supplies the data connections that the Alive setter searches for scroll settings, so it must
    ''' be set before Alive is set to True.
    ''' </summary>
    Private _SlideProperties As Slide
    Private _DataConnectionID As Double

    Private _Column As String
    ''' <summary>
    ''' Zero-based after the constructor subtracts one; the row actually read is this plus
    ''' _ScrollPosition.
    ''' </summary>
    Private _RowNumber As Double

    Private _MinimumValue As Double
    Private _MaximumValue As Double

    Private _SetProperty As DP2010.Design.Meter.enumMeterSetProperty
    Private _Multiplier As Double

    Private _SetCaption As Boolean

    Private _WidthMinimumValue As Double
    Private _WidthMaximumValue As Double
    Private _WidthMaximumSize As Double
    Private _WidthSetCaption As Boolean

    Private _HeightMinimumValue As Double
    Private _HeightMaximumValue As Double
    Private _HeightMaximumSize As Double
    Private _HeightSetCaption As Boolean

    Private _RotationMinimumValue As Double
    Private _RotationMaximumValue As Double
    Private _RotationMinimumRotation As Double
    Private _RotationMaximumRotation As Double

    ''' <summary>
    ''' Bottom edge of the shape at construction, handed to the updater as ZeroHeight for height
    ''' meters.
    ''' </summary>
    Private _ZeroHeightPosition As Double

    Private _DataTable As DataTable

    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted towards _ScrollTime, in steps of 1000 per ScrollNextWorker call.
    ''' </summary>
    Private _ScrollWaited As Integer
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Row offset added to _RowNumber when reading; reset to 0 on wrap, on Alive False and on
    ''' scroll setup.
    ''' </summary>
    Private _ScrollPosition As Double
    Private _ScrollSize As Double

    ''' <summary>
    ''' When True, this meter advances the slide show as its scrolling rows wrap, so only the
    ''' flagged shape triggers the move.
    ''' </summary>
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean

    Private _SlideShowWindow As PowerPoint.SlideShowWindow

    ''' <summary>
    ''' Timer interval in milliseconds, used whenever AutoRefresh is switched on.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
    ''' <summary>
    ''' Overwritten in the constructor from the presentation's settings; when False, ticks refresh
    ''' even when the slide is neither current nor next.
    ''' </summary>
    Private _IntelligentRefreshing As Boolean = True

    Public WriteOnly Property SlideProperties() As Slide
        Set(ByVal value As Slide)
            _SlideProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Used by the timer handler to find the showing slide and by ScrollNextWorker to advance the
    ''' show; while Nothing, ticks never refresh.
    ''' </summary>
    Public WriteOnly Property SlideShowWindow() As PowerPoint.SlideShowWindow
        Set(ByVal value As PowerPoint.SlideShowWindow)

            _SlideShowWindow = value

        End Set
    End Property

    Public Sub New( _
    ByVal Designing As Boolean, _
    ByVal PresentationFileName As String, _
    ByVal Shape As PowerPoint.Shape, _
    ByVal DataConnectionID As Double, _
    ByVal Column As String, _
    ByVal RowNumber As Double, _
    ByVal MinimumValue As Double, _
    ByVal MaximumValue As Double, _
    ByVal SetProperty As DP2010.Design.Meter.enumMeterSetProperty, _
    ByVal Multiplier As Double, _
    ByVal SetCaption As Boolean, _
    ByVal WidthMinimumValue As Double, _
    ByVal WidthMaximumValue As Double, _
    ByVal WidthMaximumSize As Double, _
    ByVal WidthSetCaption As Boolean, _
    ByVal HeightMinimumValue As Double, _
    ByVal HeightMaximumValue As Double, _
    ByVal HeightMaximumSize As Double, _
    ByVal HeightSetCaption As Boolean, _
    ByVal RotationMinimumValue As Double, _
    ByVal RotationMaximumValue As Double, _
    ByVal RotationMinimumRotation As Double, _
    ByVal RotationMaximumRotation As Double, _
    ByVal DataTable As DataTable)

        _Designing = Designing
        _ActivePresentationFilename = PresentationFileName
        _Shape = Shape
        _DataConnectionID = DataConnectionID

        _Column = Column
        _RowNumber = RowNumber

        _MinimumValue = MinimumValue
        _MaximumValue = MaximumValue

        _SetProperty = SetProperty
        _Multiplier = Multiplier

        _SetCaption = SetCaption

        _DataTable = DataTable

        _WidthMinimumValue = WidthMinimumValue
        _WidthMaximumValue = WidthMaximumValue
        _WidthMaximumSize = WidthMaximumSize
        _WidthSetCaption = WidthSetCaption

        _HeightMinimumValue = HeightMinimumValue
        _HeightMaximumValue = HeightMaximumValue
        _HeightMaximumSize = HeightMaximumSize
        _HeightSetCaption = HeightSetCaption

        _RotationMinimumValue = RotationMinimumValue
        _RotationMaximumValue = RotationMaximumValue
        _RotationMinimumRotation = RotationMinimumRotation
        _RotationMaximumRotation = RotationMaximumRotation

        ' Stored row numbers count from 1 and DataTable rows from 0, so row 1 becomes index 0.
        _RowNumber -= 1

        ' The shape's parent is its slide, so SlideIndex gives the slide this meter lives on.
        Dim oSlide As PowerPoint.Slide = _Shape.Parent
        _SlideNumber = oSlide.SlideIndex

        ' Starts the last-value record at the current rotation whatever property the meter drives.
        oMeterLastValue = _Shape.Rotation

        Dim oPresentation As PowerPoint.Presentation
        ' Late-bound walk from shape to slide to presentation.
        oPresentation = _Shape.Parent.parent

        ' Read once here, so a later change to the presentation's setting does not reach an
        ' existing meter.
        Dim oPresentationProperties As New Presentation(oPresentation, Nothing)
        _IntelligentRefreshing = oPresentationProperties.IntelligentRefreshing

        ' Bottom edge as Top + Height; Top 100 and Height 50 give 150.
        _ZeroHeightPosition = Shape.Top + Shape.Height

    End Sub

    Public ReadOnly Property DataConnectionID() As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    ''' <summary>
    ''' The replacement table is only read on the next Apply; nothing is recalculated at assignment.
    ''' </summary>
    Public WriteOnly Property DataTable() As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value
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
            ' A rate of 0 falls back to 1000 ms; a new rate only reaches the timer created by the
            ' next AutoRefresh = True.
            If _AutoRefreshRate = 0 Then
                _AutoRefreshRate = 1000
            End If
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            ' Disabling sets _tmr to Nothing, which reads as not refreshing.
            Return Not _tmr Is Nothing AndAlso _tmr.Enabled
        End Get
        Set(ByVal value As Boolean)
            ' Each enable stops and disposes any running timer before starting a fresh one, so
            ' enabling twice does not leave two timers firing.
            If value = True Then
                If Not _tmr Is Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                End If
                _tmr = New System.Timers.Timer(AutoRefreshRate)
                _tmr.AutoReset = True
                _tmr.Start()
            Else
                If Not _tmr Is Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    ' Clearing the field makes the getter report False and the next enable start
                    ' from scratch.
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

    ''' <summary>
    ''' Computes through Apply(ByRef) and writes the result to the shape on the calling thread,
    ''' without the background updater used by the timer.
    ''' </summary>
    Public Sub Apply()

        Dim SetProperty As DP2010.Design.Meter.enumMeterSetProperty
        Dim PropertyValue As Double
        Dim Caption As Double

        ' Apply(ByRef) sets SetProperty to Nothing first and leaves it there when there is nothing
        ' to change.
        Apply(SetProperty, PropertyValue, Caption)

        Select Case SetProperty
            Case DP2010.Design.Meter.enumMeterSetProperty.Height
                Dim iTop As Integer
                ' Keeps the bottom edge fixed while the height changes: Top 100, Height 50 and a
                ' new height 80 give Top 70. iTop is an Integer, so the position is rounded to
                ' whole points.
                iTop = _Shape.Top + _Shape.Height - PropertyValue
                _Shape.Height = PropertyValue
                _Shape.Top = iTop
                If _HeightSetCaption = True Then
                    If _Shape.HasTextFrame Then
                        ' The caption is the numeric cell value, written as text.
                        _Shape.TextFrame.TextRange.Text = Caption
                    End If
                End If
            Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                ' Written as computed, so an angle from a sweep wrapping past zero can exceed 360.
                _Shape.Rotation = PropertyValue
            Case DP2010.Design.Meter.enumMeterSetProperty.Width
                _Shape.Width = PropertyValue
                If _WidthSetCaption = True Then
                    If _Shape.HasTextFrame Then
                        _Shape.TextFrame.TextRange.Text = Caption
                    End If
                End If
            ' No change, so the last-value record below is left alone.
            Case DP2010.Design.Meter.enumMeterSetProperty.Nothing
                Exit Sub
        End Select

        oMeterLastValue = PropertyValue
    End Sub

    ''' <summary>
    ''' Puts the shape in its empty state for the configured property: minimum rotation, or zero
    ''' height or width. Caption text is not touched.
    ''' </summary>
    Public Sub BlankOnSave_Set()
        Dim SetProperty As DP2010.Design.Meter.enumMeterSetProperty = _SetProperty

        Select Case SetProperty
            Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                _Shape.Rotation = _RotationMinimumRotation
            Case DP2010.Design.Meter.enumMeterSetProperty.Height
                Dim iTop As Integer
                ' With height set to 0 the top moves to the old bottom edge, so the shape
                ' collapses onto its base; Top 100 and Height 50 give Top 150.
                iTop = _Shape.Top + _Shape.Height
                _Shape.Height = 0
                _Shape.Top = iTop
            Case DP2010.Design.Meter.enumMeterSetProperty.Width
                _Shape.Width = 0
            Case DP2010.Design.Meter.enumMeterSetProperty.Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Computes without touching the shape: SetProperty returns which property should change,
    ''' PropertyValue the target size or angle, Caption the raw number. Nothing is reported when the
    ''' shape or table is missing, the column is absent, the row is out of range or the cell is not
    ''' numeric.
    ''' </summary>
    Public Sub Apply(ByRef SetProperty As DP2010.Design.Meter.enumMeterSetProperty, ByRef PropertyValue As Double, ByRef Caption As Double)

        SetProperty = DP2010.Design.Meter.enumMeterSetProperty.Nothing

        If _Shape Is Nothing = False Then
            If _DataTable Is Nothing = False Then
                If _DataTable.Columns.Contains(_Column) Then
                    Dim sVal As String = ""
                    ' A row past the end leaves sVal empty, which is not numeric, so nothing is
                    ' reported.
                    If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
                        ' Concatenating with an empty string turns a DBNull cell into an empty
                        ' string rather than raising.
                        sVal = _DataTable.Rows(_RowNumber + _ScrollPosition).Item(_Column) & ""
                    End If

                    Dim ExistingValue As Double = 0
                    Dim NewValue As Double = 0

                    Dim ExistingCaption As String = ""

                    If IsNumeric(sVal) Then
                        NewValue = Convert.ToDouble(sVal)

                        ' Clamps to the range for the chosen property before mapping; 150 in a
                        ' 0..100 range becomes 100.
                        Select Case _SetProperty
                            Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                                If NewValue > _RotationMaximumValue Then NewValue = _RotationMaximumValue
                                If NewValue < _RotationMinimumValue Then NewValue = _RotationMinimumValue
                            Case DP2010.Design.Meter.enumMeterSetProperty.Height
                                If NewValue > _HeightMaximumValue Then NewValue = _HeightMaximumValue
                                If NewValue < _HeightMinimumValue Then NewValue = _HeightMinimumValue
                            Case DP2010.Design.Meter.enumMeterSetProperty.Width
                                If NewValue > _WidthMaximumValue Then NewValue = _WidthMaximumValue
                                If NewValue < _WidthMinimumValue Then NewValue = _WidthMinimumValue
                        End Select

                        Select Case _SetProperty
                            Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                                ExistingValue = Shape.Rotation
                                ' The clamped data value is compared with the shape's current
                                ' angle; only a difference leads to a computed target.
                                If NewValue <> ExistingValue Then
                                    LogMessageToFile("Meter " & _Shape.Name & " rotation apply: " & ExistingValue & " becomes " & NewValue)
                                    Try
                                        ' SetProperty is set before the calculation, so if a later
                                        ' step throws, the caller still sees Rotation with
                                        ' PropertyValue as it was passed in.
                                        SetProperty = DP2010.Design.Meter.enumMeterSetProperty.Rotation

                                        Dim StepSize As Double = 0
                                        Dim MinMaxRange As Double = _RotationMaximumValue - _RotationMinimumValue

                                        ' A start angle below the end angle sweeps directly
                                        ' between them; otherwise the sweep wraps through 0, so
                                        ' start 270 and end 90 give (360 - 270) + 90 = 180. Equal
                                        ' angles give a full 360 sweep.
                                        If _RotationMinimumRotation < _RotationMaximumRotation Then
                                            StepSize = _RotationMaximumRotation - _RotationMinimumRotation
                                        Else
                                            StepSize = (360 - _RotationMinimumRotation) + _RotationMaximumRotation
                                        End If
                                        If MinMaxRange <> 0 Then
                                            If (NewValue - _RotationMinimumValue) / MinMaxRange <> 0 Then
                                                ' The rotation is the start angle plus the sweep
                                                ' times (value - min) / (max - min). For example, a 0..100
                                                ' range, a 90 degree sweep and a value of 50 give
                                                ' min + 45. A zero-width range leaves the shape at
                                                ' the minimum rotation.
                                                PropertyValue = StepSize * ((NewValue - _RotationMinimumValue) / MinMaxRange)
                                            Else
                                                PropertyValue = 0
                                            End If
                                        Else
                                            PropertyValue = 0
                                        End If
                                        ' Offsets by the start angle: start 270, sweep 180 and a
                                        ' value halfway through the range give 360.
                                        PropertyValue = _RotationMinimumRotation + PropertyValue
                                    Catch ex As Exception
                                        LogMessageToFile("Failed to update rotation of shape " & _Shape.Name & " apply: " & ex.Message)
                                    End Try
                                End If
                            Case DP2010.Design.Meter.enumMeterSetProperty.Height
                                ExistingValue = Shape.Height
                                If _Shape.HasTextFrame Then ExistingCaption = _Shape.TextFrame.TextRange.Text
                                ' Compared as text: a change is reported when the clamped value's
                                ' text differs from the current height's text, or the incoming
                                ' Caption's text differs from the shape's text.
                                If NewValue.ToString <> ExistingValue.ToString Or Caption.ToString <> ExistingCaption.ToString Then
                                    LogMessageToFile("Meter " & _Shape.Name & " height apply: " & ExistingValue & " becomes " & NewValue)
                                    Try
                                        ' As with rotation, SetProperty is set before the
                                        ' calculation and stays set if it throws.
                                        SetProperty = DP2010.Design.Meter.enumMeterSetProperty.Height

                                        Dim MinMaxRange As Double = _HeightMaximumValue - _HeightMinimumValue

                                        If MinMaxRange <> 0 Then
                                            ' The height is MaximumSize * (value - min) / (max - min). For
                                            ' example, a 0..100 range, MaximumSize 200 and a value
                                            ' of 25 give 50. A zero-width range gives 0.
                                            PropertyValue = _HeightMaximumSize * ((NewValue - _HeightMinimumValue) / MinMaxRange)
                                        Else
                                            PropertyValue = 0
                                        End If

                                        If _HeightSetCaption = True Then
                                            ' Caption takes the unclamped cell value, so a value
                                            ' above the range still shows its own number.
                                            Caption = CDbl(sVal)
                                        End If

                                    Catch ex As Exception
                                        LogMessageToFile("Failed to update height of shape " & _Shape.Name & " apply: " & ex.Message)
                                    End Try
                                End If
                            Case DP2010.Design.Meter.enumMeterSetProperty.Width
                                ExistingValue = Shape.Width
                                If _Shape.HasTextFrame Then ExistingCaption = _Shape.TextFrame.TextRange.Text
                                ' Same text comparison as the height case, against the current
                                ' width.
                                If NewValue.ToString <> ExistingValue.ToString Or Caption.ToString <> ExistingCaption.ToString Then
                                    LogMessageToFile("Meter " & _Shape.Name & " width apply: " & ExistingValue & " becomes " & NewValue)
                                    Try
                                        SetProperty = DP2010.Design.Meter.enumMeterSetProperty.Width

                                        Dim MinMaxRange As Double = _WidthMaximumValue - _WidthMinimumValue

                                        If MinMaxRange <> 0 Then
                                            ' Scales like height: a 0..100 range, MaximumSize 300
                                            ' and a value of 40 give 120. A zero-width range gives
                                            ' 0.
                                            PropertyValue = _WidthMaximumSize * ((NewValue - _WidthMinimumValue) / MinMaxRange)
                                        Else
                                            PropertyValue = 0
                                        End If

                                        If _WidthSetCaption = True Then
                                            ' Unclamped cell value, as for height.
                                            Caption = CDbl(sVal)
                                        End If

                                    Catch ex As Exception
                                        LogMessageToFile("Failed to update width of shape " & _Shape.Name & " apply: " & ex.Message)
                                    End Try
                                End If
                        End Select

                    End If

                End If

            End If

        End If
    End Sub


    Partial Friend Class MeterUpdater
        ''' <summary>
        ''' Settings handed to oMeterUpdater.Start on a background thread: the shape, the property,
        ''' the target, the value it starts from and that property's range. Fields the chosen
        ''' property does not use keep their earlier values.
        ''' </summary>
        Friend Shape As PowerPoint.Shape
        Friend SetProperty As DP2010.Design.Meter.enumMeterSetProperty
        Friend PropertyValue As Double
        Friend LastValue As Double
        Friend MaximumSize As Double
        Friend SetCaption As Boolean
        Friend MinimumRotation As Double
        Friend MaximumRotation As Double
        Friend MinimumValue As Double
        Friend MaximumValue As Double
        Friend NumericValue As Double
        Friend ZeroHeight As Double

    End Class

    ''' <summary>
    ''' One instance is reused by every tick; its fields are overwritten before each new thread
    ''' starts.
    ''' </summary>
    Private oMeterUpdater As New MeterUpdater
    ''' <summary>
    ''' Keeps the last started updater thread so the next tick can abort it before starting another.
    ''' </summary>
    Private oMeterRefreshThread As Thread
    Private oMeterLastValue As Double = 0


    ''' <summary>
    ''' Each interval, decides whether this slide is showing, then computes the target and either
    ''' sets rotation directly or starts a background updater; any failure falls back to a direct
    ''' Apply.
    ''' </summary>
    Private Sub _tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed

        Dim blnShowing As Boolean = False

        Try

            If Not _SlideShowWindow Is Nothing Then
                ' The slide counts as showing when current, when it is the next visible slide
                ' after the current position, or at any position while intelligent refreshing is
                ' off.
                If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                    blnShowing = True
                Else
                    If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
                        blnShowing = True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' Any error in the check above leaves blnShowing False, so the tick does nothing.
        Try
            If blnShowing = True Then
                Dim SetProperty As DP2010.Design.Meter.enumMeterSetProperty
                Dim PropertyValue As Double
                Dim Caption As Double
                Apply(SetProperty, PropertyValue, Caption)

                If SetProperty <> DP2010.Design.Meter.enumMeterSetProperty.Nothing Then
                    Dim bApply As Boolean = False
                    Dim oVal As Double = _Shape.Rotation

                    Select Case SetProperty
                        Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                            ' The angle goes through ConvertTo360 and is rounded to a whole degree
                            ' with CInt before being compared with the shape's angle.
                            PropertyValue = CInt(ConvertTo360(PropertyValue))
                            If _Shape.Rotation <> PropertyValue Then

                                ' Data ranges wider than 1 go to the background updater; narrower
                                ' ranges set the angle at once.
                                If _RotationMaximumValue - _RotationMinimumValue > 1 Then
                                    bApply = True
                                Else
                                    _Shape.Rotation = PropertyValue
                                End If

                            End If
                        Case DP2010.Design.Meter.enumMeterSetProperty.Height
                            ' Height and width changes always go through the background updater
                            ' when they differ.
                            If Not _Shape.Height = PropertyValue Then
                                bApply = True
                            End If
                        Case DP2010.Design.Meter.enumMeterSetProperty.Width
                            If Not _Shape.Width = PropertyValue Then
                                bApply = True
                            End If
                    End Select

                    If bApply = True Then

                        With oMeterUpdater

                            .Shape = Shape
                            .SetProperty = SetProperty
                            .PropertyValue = PropertyValue


                            ' Any updater thread still running is aborted before the new one
                            ' starts.
                            If Not oMeterRefreshThread Is Nothing Then
                                oMeterRefreshThread.Abort()
                            End If

                            Select Case SetProperty
                                Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                                    .LastValue = _Shape.Rotation
                                    .SetCaption = False
                                    .MinimumRotation = _RotationMinimumRotation
                                    .MaximumRotation = _RotationMaximumRotation
                                    .MinimumValue = _RotationMinimumValue
                                    .MaximumValue = _RotationMaximumValue
                                Case DP2010.Design.Meter.enumMeterSetProperty.Height
                                    .LastValue = _Shape.Height
                                    .SetCaption = _HeightSetCaption
                                    .MinimumValue = _HeightMinimumValue
                                    .MaximumValue = _HeightMaximumValue
                                    .MaximumSize = _HeightMaximumSize
                                    ' NumericValue carries the caption number returned by
                                    ' Apply(ByRef).
                                    .NumericValue = Caption
                                    .ZeroHeight = _ZeroHeightPosition
                                Case DP2010.Design.Meter.enumMeterSetProperty.Width
                                    .LastValue = _Shape.Width
                                    .SetCaption = _WidthSetCaption
                                    .MinimumValue = _WidthMinimumValue
                                    .MaximumValue = _WidthMaximumValue
                                    .MaximumSize = _WidthMaximumSize
                                    .NumericValue = Caption
                            End Select

                            ' Runs Start on the shared oMeterUpdater at below-normal priority.
                            oMeterRefreshThread = New Thread(AddressOf oMeterUpdater.Start)
                            oMeterRefreshThread.Priority = ThreadPriority.BelowNormal
                            oMeterRefreshThread.Start()

                            ' Records the target, not the value the updater has reached.
                            oMeterLastValue = PropertyValue

                        End With

                    End If

                End If

            End If
        Catch ex As Exception
            ' On any error in the tick, a showing slide is refreshed by computing and writing
            ' directly; errors there are swallowed.
            Try
                If blnShowing = True Then
                    Apply()
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' True restarts scrolling from the first row using the slide's matching data connection and
    ''' then refreshes the shape; False only resets the scroll position.
    ''' </summary>
    Public WriteOnly Property Alive() As Boolean
        Set(ByVal value As Boolean)
            _Alive = value
            _WillScroll = value

            If value = False Then
                _ScrollPosition = 0
            Else
                ' Scrolling stays off unless a connection with this meter's ID is found with
                ' scrolling enabled.
                _WillScroll = False

                If Not _SlideProperties Is Nothing Then
                    If Not _SlideProperties.SlideDataConnections Is Nothing Then
                        For Each SDC As DP2010.Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = SDC.ID Then
                                If SDC.ScrollEnabled = True Then
                                    _WillScroll = True
                                    ' ScrollTime is in seconds; 2.5 becomes 2500 ms.
                                    _ScrollTime = CInt(SDC.ScrollTime * 1000)
                                    _ScrollSize = SDC.ScrollStep
                                    _ScrollPosition = 0
                                    ' The refresh timer then fires at the scroll pace instead of
                                    ' AutoRefreshRate.
                                    If Not _tmr Is Nothing AndAlso _ScrollTime > 0 Then
                                        _tmr.Interval = _ScrollTime
                                    End If
                                End If
                                ' The loop stops at the first connection whose ID matches, whether
                                ' or not it scrolls. The Apply below then runs in either case.
                                Exit For
                            End If
                        Next

                        ' Runs once SlideDataConnections exists, whether or not a match was found;
                        ' never runs when SlideProperties or its connections are Nothing.
                        Apply()
                    End If
                End If

            End If
        End Set
    End Property

    Dim _ScrollNextThread As Threading.Thread
    ''' <summary>
    ''' Does nothing until Alive has been set True.
    ''' </summary>
    Public Sub ScrollNext()
        If _Alive = True Then
            ScrollNextWorker()
        End If
    End Sub

    ''' <summary>
    ''' Each call counts as 1000 ms, so with a ScrollTime of 5000 the fifth call moves the rows on
    ''' by one step; a ScrollTime of 0 advances on every call.
    ''' </summary>
    Public Sub ScrollNextWorker()
        Try
            _ScrollWaited += 1000
            If _ScrollWaited >= _ScrollTime Then

                _ScrollWaited = 0
                _ScrollPosition += _ScrollSize
                If Not _DataTable Is Nothing Then
                    ' Wraps once the offset passes the last row index: 10 rows and step 3 give
                    ' offsets 0, 3, 6, 9, then 12 wraps to 0.
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0
                        ' Only the flagged meter advances the show, once per wrap; other meters on
                        ' the same connection just restart at the first row.
                        If _FirstShapeOnSlideOfMasterScrollingConnection = True Then
                            Try
                                If Not _SlideShowWindow Is Nothing Then
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

                ' Refreshes the shape directly with the new offset; any error in the step is
                ' swallowed.
                Apply()

            End If

        Catch
        End Try
    End Sub

End Class
End Namespace
