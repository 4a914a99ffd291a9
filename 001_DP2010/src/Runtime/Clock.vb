' Shows the current date and time in the text of a PowerPoint shape and can refresh it once a
' second during a slide show. The constructor resolves the format code through the DateTimeFormats
' table, finds an optional time zone, records the shape's slide index (-1 when it is not on a
' slide) and reads the presentation's intelligent refreshing setting. Turning AutoRefresh on
' creates a Windows Forms timer whose Tick calls Apply, which formats the time and writes it only
' when the text changes. BlankOnSave_Set empties the text.
Imports System.Windows.Forms

Namespace Runtime
    Public Class Clock
        Private WithEvents _tmr As System.Windows.Forms.Timer
        Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
        Private _SlideNumber As Double
        Private _Designing As Boolean
        Private _SlideProperties As Slide
        Private _FormatCode As String
        Private _FormatCode_Value As String
        Private _CustomFormat As String
        Private _ConvertToTimeZone As Boolean
        Private _TimeZone As TimeZoneInfo
        Private _SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Private _IntelligentRefreshing As Boolean = True

        Public Sub New(ByVal Designing As Boolean, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal FormatCode As String, ByVal CustomFormat As String, ByVal ConvertToTimeZone As Boolean, ByVal TimeZone As String)
            _Designing = Designing
            _Shape = Shape
            _FormatCode = FormatCode
            _CustomFormat = CustomFormat
            _ConvertToTimeZone = ConvertToTimeZone
            Dim dtfs As New DP2010.Design.Formatting.DateTimeFormats
            Dim sDictionaryEntry As DictionaryEntry
            ' Scans every entry and keeps the value of the last key equal to FormatCode; with no
            ' match _FormatCode_Value stays Nothing and Apply falls back to the custom format.
            For Each s In dtfs.Formats
                sDictionaryEntry = s
                If sDictionaryEntry.Key = _FormatCode Then
                    _FormatCode_Value = sDictionaryEntry.Value
                End If
            Next

            If ConvertToTimeZone = True Then
                Try
                    ' Matches the time zone by Id; an unknown Id or a lookup error leaves
                    ' _TimeZone as Nothing, and Translate then uses local time.
                    For Each sTimeZoneInfo As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones
                        If sTimeZoneInfo.Id = TimeZone Then
                            _TimeZone = sTimeZoneInfo
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    LogMessageToFile("GetSystemTimeZones error: " & ex.Message)
                End Try

            End If

            Dim pSlide As Microsoft.Office.Interop.PowerPoint.Slide
            ' A slide number of -1 marks a shape that is not on a slide; Tick then refreshes it
            ' whichever slide is showing.
            If IsShapeOnSlide(_Shape) = True Then
                pSlide = _Shape.Parent
                _SlideNumber = pSlide.SlideIndex
            Else
                _SlideNumber = -1
            End If
            Dim pPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
            Dim pParent As Object = _Shape.Parent
            ' Walks up the Parent chain until it reaches the Presentation, whatever depth the
            ' shape sits at.
            Do While Not TypeOf pParent Is Microsoft.Office.Interop.PowerPoint.Presentation
                pParent = pParent.Parent
            Loop
            pPresentation = pParent
            Dim pres As New Presentation(pPresentation, Nothing)
            _IntelligentRefreshing = pres.IntelligentRefreshing
        End Sub

        Public WriteOnly Property SlideProperties() As Slide
            Set(ByVal value As Slide)
                _SlideProperties = value
            End Set
        End Property

        Public WriteOnly Property SlideShowWindow() As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
            Set(ByVal value As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
                _SlideShowWindow = value
            End Set
        End Property

        Public Property Shape() As Microsoft.Office.Interop.PowerPoint.Shape
            Get
                Return _Shape
            End Get
            Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Shape)
                _Shape = value
            End Set
        End Property

        Public Property AutoRefresh() As Boolean
            Get
                Return _tmr IsNot Nothing AndAlso _tmr.Enabled
            End Get
            Set(ByVal value As Boolean)
                ' Turning it on always replaces any existing timer with a new 1000 ms one; as _tmr
                ' is WithEvents, the new timer's Tick is wired to _tmr_Tick by assigning it.
                If value = True Then
                    If Not _tmr Is Nothing Then _tmr.Dispose()
                    _tmr = New System.Windows.Forms.Timer
                    _tmr.Interval = 1000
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

        ''' <summary>
        ''' Format precedence: a non-empty looked-up format, then a non-empty custom format,
        ''' otherwise Now.ToString in the current culture.
        ''' </summary>
        Public Sub Apply()
            If _Shape Is Nothing Then Exit Sub
            If _Shape.HasTextFrame = 0 Then Exit Sub
            Dim s As String
            If _FormatCode_Value IsNot Nothing Then
                If _FormatCode_Value <> "" Then
                    s = Translate(_FormatCode_Value)
                Else
                    If _CustomFormat IsNot Nothing Then
                        If _CustomFormat <> "" Then
                            s = Translate(_CustomFormat)
                        Else
                            s = Now.ToString
                        End If
                    Else
                        s = Now.ToString
                    End If
                End If
            Else
                If _CustomFormat IsNot Nothing Then
                    If _CustomFormat <> "" Then
                        s = Translate(_CustomFormat)
                    Else
                        s = Now.ToString
                    End If
                Else
                    s = Now.ToString
                End If
            End If
            ' Comparing first avoids rewriting and logging the text on every tick when the shown
            ' value has not changed.
            If _Shape.TextFrame.TextRange.Text <> s Then
                LogMessageToFile("Clock " & _Shape.Name & " apply: " & _Shape.TextFrame.TextRange.Text & " becomes " & s)
                _Shape.TextFrame.TextRange.Text = s
                If _SlideNumber = -1 Then _Shape.Apply()
            End If
        End Sub

        Public Sub BlankOnSave_Set()
            If _Shape Is Nothing Then Exit Sub
            If _Shape.HasTextFrame = 0 Then Exit Sub
            _Shape.TextFrame.TextRange.Text = ""
        End Sub

        ''' <summary>
        ''' Formats Now with the VB Format function, first converting it from local time to
        ''' _TimeZone when one was found; a format that throws yields Nothing.
        ''' </summary>
        Private Function Translate(ByVal f As String) As String
            Try
                If _TimeZone Is Nothing Then
                    Return Format(Now, f)
                Else
                    Return Format(TimeZoneInfo.ConvertTime(Now, _TimeZone), f)
                End If
            Catch ex As Exception
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Same slide test as the chart refresh: the current slide, the slide just before it, or
        ''' any slide when intelligent refreshing is off; errors are swallowed so one failed tick
        ''' does not stop the timer.
        ''' </summary>
        Private Sub _tmr_Tick(sender As Object, e As EventArgs) Handles _tmr.Tick
            Try
                If Not _SlideShowWindow Is Nothing Then
                    If _SlideNumber = -1 Then
                        Apply()
                    Else
                        If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                            Apply()
                        Else
                            If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
                                Apply()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                'do nothing
            End Try
        End Sub

    End Class
End Namespace
