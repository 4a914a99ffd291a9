''' <summary>
''' A spinning ring of ticks that shows work in progress (the snapshot and inspect dialogs, and
''' each row of the refresh dialog). Start and Stop run it; the brightest tick moves one step every
''' Interval milliseconds in the Rotation direction, starting at StartAngle degrees.
''' </summary>
Public Class BusyIndicatorControl

    Public Enum Direction
        CLOCKWISE
        ANTICLOCKWISE
    End Enum

    Private _Position As Integer = 0
    Private _NumberOfTicks As Integer = 12
    Private _TickColor As Color = Color.FromArgb(58, 58, 58)
    Private _Rotation As Direction = Direction.CLOCKWISE
    Private _StartAngle As Single = 270

    Public Sub New()
        InitializeComponent()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    ''' <summary>
    ''' Milliseconds between two steps.
    ''' </summary>
    Public Property Interval() As Integer
        Get
            Return TimerTick.Interval
        End Get
        Set(value As Integer)
            TimerTick.Interval = Math.Max(1, value)
        End Set
    End Property

    Public Property TickColor() As Color
        Get
            Return _TickColor
        End Get
        Set(value As Color)
            _TickColor = value
            Invalidate()
        End Set
    End Property

    Public Property NumberOfTicks() As Integer
        Get
            Return _NumberOfTicks
        End Get
        Set(value As Integer)
            _NumberOfTicks = Math.Max(2, value)
            Invalidate()
        End Set
    End Property

    Public Property Rotation() As Direction
        Get
            Return _Rotation
        End Get
        Set(value As Direction)
            _Rotation = value
        End Set
    End Property

    ''' <summary>
    ''' Degrees, clockwise from the positive x axis, of the first tick; 270 is straight up.
    ''' </summary>
    Public Property StartAngle() As Single
        Get
            Return _StartAngle
        End Get
        Set(value As Single)
            _StartAngle = value
            Invalidate()
        End Set
    End Property

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return TimerTick.Enabled
        End Get
    End Property

    ''' <summary>
    ''' Shows the control and starts turning.
    ''' </summary>
    Public Sub Start()
        Visible = True
        TimerTick.Start()
    End Sub

    ''' <summary>
    ''' Stops turning; the control stays where it is until the caller hides it.
    ''' </summary>
    Public Sub [Stop]()
        TimerTick.Stop()
        _Position = 0
        Invalidate()
    End Sub

    Private Sub TimerTick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerTick.Tick
        If _Rotation = Direction.CLOCKWISE Then
            _Position = (_Position + 1) Mod _NumberOfTicks
        Else
            _Position = (_Position + _NumberOfTicks - 1) Mod _NumberOfTicks
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Draws the ticks from the inner third to the edge; each tick fades with its distance behind
    ''' the current one, so the ring appears to turn.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim Radius As Single = Math.Min(ClientSize.Width, ClientSize.Height) / 2.0F - 2
        If Radius <= 2 Then Exit Sub
        Dim Center As New PointF(ClientSize.Width / 2.0F, ClientSize.Height / 2.0F)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For i As Integer = 0 To _NumberOfTicks - 1
            Dim Angle As Double = (_StartAngle + 360.0 * i / _NumberOfTicks) * Math.PI / 180
            Dim Behind As Integer = If(_Rotation = Direction.CLOCKWISE, _Position - i, i - _Position)
            Behind = (Behind Mod _NumberOfTicks + _NumberOfTicks) Mod _NumberOfTicks
            Dim Alpha As Integer = If(TimerTick.Enabled, 255 - Behind * 200 \ _NumberOfTicks, 90)
            Using TickPen As New Pen(Color.FromArgb(Alpha, _TickColor), Math.Max(1.5F, Radius / 5))
                TickPen.StartCap = Drawing2D.LineCap.Round
                TickPen.EndCap = Drawing2D.LineCap.Round
                e.Graphics.DrawLine(TickPen,
                    CSng(Center.X + Radius / 2 * Math.Cos(Angle)), CSng(Center.Y + Radius / 2 * Math.Sin(Angle)),
                    CSng(Center.X + Radius * Math.Cos(Angle)), CSng(Center.Y + Radius * Math.Sin(Angle)))
            End Using
        Next
    End Sub

End Class
