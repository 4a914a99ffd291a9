' The Video class ties a PowerPoint media shape to one cell of a DataTable. When that cell's
' filename changes, it swaps the shape for a newly inserted linked media object at the same
' position. The constructor captures the shape, its slide index and the column settings. Callers
' then supply SlideProperties, SlideShowWindow and DataTable, and set Alive. Setting Alive true
' loads scroll settings for the matching slide data connection and runs Apply. Refreshes then come
' from the auto-refresh timer or from ScrollNext, which moves a row offset forward and wraps it.
' The last applied filename is kept in a shape tag, so Apply does nothing while the computed name
' is unchanged.
Imports System.Timers
Imports System.Threading
Imports Microsoft.Office.Interop

Namespace Runtime

Public Class Video
    ''' <summary>
    ''' Created by the AutoRefresh setter with AutoRefreshRate as its interval; the Alive setter may
    ''' later change its Interval to the scroll time.
    ''' </summary>
    Private WithEvents _tmr As System.Timers.Timer  'used for auto refresh rate
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Slide index captured once in the constructor and compared with the slide show's
    ''' CurrentShowPosition on each timer tick.
    ''' </summary>
    Private _SlideNumber As Double
    Private _Designing As Boolean
    Private _ActivePresentationFilename As String
    Private _SlideProperties As Slide
    Private _DataConnectionID As Double
    Private _Column As String
    Private _RowNumber As Double
    Private _VideoColumnContains As Design.Video.enumVideoColumnContains  'Possible DB values = "Folder\Filename.Extension", "Filename.Extension", "Folder\Filename"
    Private _VideoColumnContainsFolder As String 'Possible DB values = "Folder\", "", "" respectively
    Private _VideoColumnContainsExtension As String 'Possible DB values = "", "", ".Extension"
    Private _DataTable As DataTable
    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted by ScrollNextWorker since the last scroll step; it rises by 1000 per
    ''' call.
    ''' </summary>
    Private _ScrollWaited As Integer
    ''' <summary>
    ''' Scroll delay in milliseconds, taken from the connection's ScrollTime in seconds times 1000.
    ''' </summary>
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Row offset added to _RowNumber when Apply reads the cell; reset to 0 on wrap and when Alive
    ''' is set false.
    ''' </summary>
    Private _ScrollPosition As Double
    Private _ScrollSize As Double
    ''' <summary>
    ''' When true, wrapping the scroll position past the last row also advances the slide show to
    ''' the next slide.
    ''' </summary>
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As PowerPoint.SlideShowWindow
    ''' <summary>
    ''' Milliseconds; a value of 0 passed to AutoRefreshRate is replaced by this default.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
    Private _IntelligentRefreshing As Boolean = True

    Private _ScrollNextThread As Thread    'used for ScrollNext()
    ''' <summary>
    ''' Guards the timer handler so a tick that arrives while a previous Apply is still running is
    ''' skipped, not queued.
    ''' </summary>
    Private ReadOnly _TickLock As New Object

    Public Sub New(ByVal Designing As Boolean, _
                   ByVal PresentationFileName As String, _
                   ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, _
                   ByVal DataConnectionID As Double, _
                   ByVal Column As String, _
                   ByVal RowNumber As Double, _
                   ByVal VideoColumnContains As Design.Object.enumObjectColumnContains, _
                   ByVal VideoColumnContainsFolder As String, _
                   ByVal VideoColumnContainsExtension As String, _
                   ByVal DataTable As DataTable)

        'Initialise stuff
        _Designing = Designing
        _ActivePresentationFilename = PresentationFileName
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _Column = Column
        ' RowNumber arrives 1-based and is decremented just below to index DataTable.Rows, so row
        ' 1 reads Rows(0).
        _RowNumber = RowNumber
        _VideoColumnContains = VideoColumnContains
        _VideoColumnContainsFolder = VideoColumnContainsFolder
        _VideoColumnContainsExtension = VideoColumnContainsExtension
        _DataTable = DataTable

        'Fix row numbers
        _RowNumber -= 1

        Dim LSlide As PowerPoint.Slide = _Shape.Parent
        _SlideNumber = LSlide.SlideIndex

        ' The shape's parent is the slide and its grandparent the presentation, which is wrapped
        ' to read the IntelligentRefreshing setting used by the timer handler.
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = _Shape.Parent.parent
        Dim P As New Presentation(Presentation, Nothing)
        _IntelligentRefreshing = P.IntelligentRefreshing
    End Sub

    Public WriteOnly Property SlideProperties() As Slide
        Set(ByVal value As Slide)
            _SlideProperties = value
        End Set
    End Property

    Public WriteOnly Property SlideShowWindow() As PowerPoint.SlideShowWindow
        Set(ByVal value As PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    Public ReadOnly Property DataConnectionID() As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    Public WriteOnly Property DataTable() As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value
        End Set
    End Property

    Public Property Shape() As Microsoft.Office.Interop.PowerPoint.Shape
        Get
            Return _Shape
        End Get
        Set(ByVal Value As Microsoft.Office.Interop.PowerPoint.Shape)
            _Shape = Value
        End Set
    End Property

    Public Property AutoRefreshRate() As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(ByVal value As Double)
            _AutoRefreshRate = value
            ' Zero is mapped to 1000 because the value becomes a Timers.Timer interval, which must
            ' be positive.
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            ' True only while a timer exists and is running; turning AutoRefresh off sets _tmr to
            ' Nothing.
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                ' Any existing timer is disposed first, so enabling twice leaves only one timer
                ' firing. Set AutoRefreshRate before enabling, because the interval is read only
                ' here.
                If _tmr IsNot Nothing Then _tmr.Dispose()
                _tmr = New System.Timers.Timer(AutoRefreshRate)
                _tmr.AutoReset = True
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

    ''' <summary>
    ''' Reads the cell at _RowNumber plus _ScrollPosition, builds a full path according to the
    ''' column mode, and compares it with the tag. On a difference it inserts a replacement media
    ''' shape, copies tags and play settings, adds a play effect, deletes the old shape and stores
    ''' the new filename tag.
    ''' </summary>
    Public Sub Apply()
        If _Shape IsNot Nothing AndAlso _DataTable IsNot Nothing Then
            If _DataTable.Columns.Contains(_Column) Then
                'Calculate filename
                Dim newFilename As String = ""
                ' Index bounds check: with _RowNumber 0, _ScrollPosition 3 and 3 rows, 3 > 2, so
                ' the filename stays empty and is still compared with the tag.
                If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
                    ' Concatenating with an empty string turns a DBNull cell into an empty string.
                    newFilename = _DataTable.Rows(_RowNumber + _ScrollPosition).Item(_Column) & ""
                End If
                If newFilename <> "" Then
                    'Make sure folder and extension have the correct backslashes
                    If _VideoColumnContainsFolder IsNot Nothing AndAlso _VideoColumnContainsFolder <> "" AndAlso Not _VideoColumnContainsFolder.EndsWith("\") Then
                        ' Normalisation writes back to the fields, so "C:\Videos" becomes
                        ' "C:\Videos\" and "mp4" becomes ".mp4" for this and later calls.
                        _VideoColumnContainsFolder = _VideoColumnContainsFolder & "\"
                    End If
                    If _VideoColumnContainsExtension IsNot Nothing AndAlso _VideoColumnContainsExtension <> "" AndAlso Not _VideoColumnContainsExtension.StartsWith(".") Then
                        _VideoColumnContainsExtension = "." & _VideoColumnContainsExtension
                    End If
                    ' Example: in FilenameOnly mode, folder "C:\Videos\", cell "intro" and
                    ' extension ".mp4" give "C:\Videos\intro.mp4". FolderFilenameExtension uses
                    ' the cell as it is.
                    Select Case _VideoColumnContains
                        Case Design.Video.enumVideoColumnContains.FolderFilenameExtension
                            newFilename = newFilename
                        Case Design.Video.enumVideoColumnContains.FilenameExtension
                            newFilename = _VideoColumnContainsFolder & newFilename
                        Case Design.Video.enumVideoColumnContains.FilenameOnly
                            newFilename = _VideoColumnContainsFolder & newFilename & _VideoColumnContainsExtension
                        Case Design.Video.enumVideoColumnContains.FolderFilename
                            newFilename = newFilename & _VideoColumnContainsExtension
                    End Select
                    newFilename = ReplaceSystemFolders(newFilename, _ActivePresentationFilename)
                End If

                'See if filename has changed
                Dim FilenameInTag As String = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO VALUE")
                ' ReadTag returns Nothing when no tag exists. VB string comparison treats Nothing
                ' as equal to "", so an empty cell on an untagged shape triggers no replacement.
                If FilenameInTag <> newFilename Then
                    LogMessageToFile("Video " + _Shape.Name + " apply: " + FilenameInTag + " becomes " + newFilename)

                    'Update alt text and image file
                    Try
                        Dim mySlide As PowerPoint.Slide = _Shape.Parent
                        ' Position and size are captured before the old shape is deleted, so the
                        ' new shape takes the same place. Integer variables round the Single
                        ' values.
                        Dim myLeft As Integer = _Shape.Left
                        Dim myTop As Integer = _Shape.Top
                        Dim myWidth As Integer = _Shape.Width
                        Dim myHeight As Integer = _Shape.Height
                        Dim vidShape As Microsoft.Office.Interop.PowerPoint.Shape

                        LogMessageToFile("Inserting new video")
                        ' LinkToFile is msoTrue and SaveWithDocument is msoFalse, so the video is
                        ' linked to the file rather than embedded.
                        vidShape = mySlide.Shapes.AddMediaObject2(newFilename, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse, myLeft, myTop, myWidth, myHeight)
                        LogMessageToFile("New video inserted")

                        'Re-Add tags
                        For i As Integer = 1 To _Shape.Tags.Count
                            ' Tag collections are 1-based. All old tags are copied, including the
                            ' stale filename tag, which WriteTag replaces afterwards.
                            vidShape.Tags.Add(_Shape.Tags.Name(i), _Shape.Tags.Value(i))
                        Next

                        'Re-add animations
                        LogMessageToFile("Changing play settings")
                        ' Play settings are read from the old shape here because it still exists
                        ' until the Delete below.
                        With vidShape.AnimationSettings.PlaySettings
                            .PlayOnEntry = _Shape.AnimationSettings.PlaySettings.PlayOnEntry
                            .PauseAnimation = _Shape.AnimationSettings.PlaySettings.PauseAnimation
                        End With
                        ' Index -1 appends a MediaPlay effect to the end of the main sequence,
                        ' triggered with the previous effect, so the new clip starts playing
                        ' without a click.
                        mySlide.TimeLine.MainSequence.AddEffect(vidShape, _
                                            Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectMediaPlay, _
                                            Microsoft.Office.Interop.PowerPoint.MsoAnimateByLevel.msoAnimateLevelNone, _
                                            Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious, _
                                            -1)
                        LogMessageToFile("Play settings changed")

                        'Delete old shape
                        LogMessageToFile("Deleting current shape named " & _Shape.Name)
                        LogMessageToFile("New shape name " & vidShape.Name)
                        ' Deleting comes last because every earlier step reads tags and settings
                        ' from the old shape.
                        _Shape.Delete()
                        LogMessageToFile("Old video removed")

                        'Save reference to new video
                        _Shape = vidShape
                        ' The filename tag is written only after a successful swap. If any earlier
                        ' step throws, the old tag remains and the next Apply tries again.
                        WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO VALUE", newFilename)

                        'Select shape on screen
                        Try
                            ' Selection can fail, for example during a slide show; the failure is
                            ' ignored so the swap still counts as done.
                            _Shape.Select(Microsoft.Office.Core.MsoTriState.msoTrue)
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        ' Depending on where the exception occurred, _Shape may still be the old
                        ' shape or already the new one.
                        LogMessageToFile("Failed to update source of " & _Shape.Name & " apply: " & ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

    Public Sub BlankOnSave_Set()
        If _Shape IsNot Nothing AndAlso _DataTable IsNot Nothing Then
            ' Clears the media link path on the current shape, which requires that both a shape
            ' and a table are set.
            _Shape.LinkFormat.SourceFullName = ""
        End If
    End Sub

    Private Sub _tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        ' TryEnter with no wait makes overlapping timer ticks exit at once.
        If Not Monitor.TryEnter(_TickLock) Then Exit Sub
        Try
            'Dont refresh if slideshow not running
            If _SlideShowWindow IsNot Nothing Then
                ' Applies when this slide is showing. It also applies when this slide is the next
                ' visible one, or on every tick if intelligent refreshing is off. Example: showing
                ' slide 4 with slide 5 hidden refreshes a video on slide 6.
                If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                    Apply()
                Else
                    If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
                        Apply()
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            Monitor.Exit(_TickLock)
        End Try
    End Sub

    ''' <summary>
    ''' False clears the scroll offset. True resets scrolling, copies scroll settings from the
    ''' connection whose ID matches, and runs Apply, but only when SlideDataConnections is not
    ''' Nothing.
    ''' </summary>
    Public WriteOnly Property Alive() As Boolean
        Set(ByVal value As Boolean)
            _Alive = value
            'Reset auto scroll variables here, because if AutoRefresh = False then ScrollNext is never called to reset WillScroll
            _WillScroll = value
            If value = False Then
                _ScrollPosition = 0
            Else
                _WillScroll = False
                If _SlideProperties IsNot Nothing Then
                    'Get scrolling settings for this connection, and set _willscroll to true here
                    If _SlideProperties.SlideDataConnections IsNot Nothing Then
                        For Each SDC As Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = SDC.ID Then
                                If SDC.ScrollEnabled Then
                                    _WillScroll = True
                                    ' Example: a ScrollTime of 5 gives 5000 ms, which also becomes
                                    ' the timer interval, so auto refresh ticks at the scroll
                                    ' pace.
                                    _ScrollTime = SDC.ScrollTime * 1000
                                    _ScrollSize = SDC.ScrollStep
                                    _ScrollPosition = 0
                                    If _tmr IsNot Nothing Then
                                        _tmr.Interval = _ScrollTime
                                    End If
                                End If
                                ' Once a matching connection is found, the loop ends here; the
                                ' Apply below then runs in either case.
                                Exit For
                            End If
                        Next

                        'Only want to run ScrollNext if willscroll is true, but this is run anywhere so leave in apply
                        Apply()
                    End If
                End If
            End If
        End Set
    End Property

    'Video should be alive to scroll, will exit if not
    Public Sub ScrollNext()
        If _Alive = False Then Exit Sub
        ' The worker is also public and can be called directly to skip the Alive check.
        ScrollNextWorker()
    End Sub

    ''' <summary>
    ''' Each call counts as 1000 ms. With _ScrollTime 5000, every fifth call steps the offset by
    ''' _ScrollSize and applies. With a _ScrollTime of 0, every call steps.
    ''' </summary>
    Public Sub ScrollNextWorker()
        Try
            _ScrollWaited += 1000
            If _ScrollWaited >= _ScrollTime Then

                _ScrollWaited = 0
                _ScrollPosition = _ScrollPosition + _ScrollSize

                If _DataTable IsNot Nothing Then
                    ' Wraps past the last row index. Example: 10 rows and step 3 give offsets 0,
                    ' 3, 6, 9, then 12 > 9, so the offset returns to 0.
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0

                        If _FirstShapeOnSlideOfMasterScrollingConnection Then
                            Try
                                If _SlideShowWindow IsNot Nothing Then
                                    ' Errors moving the slide show are ignored so that Apply below
                                    ' still runs after the wrap.
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

                Apply()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Read a tag from the PowerPoint object
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns>The value of the tag. If the tag is not found, null is returned</returns>
    ''' <remarks></remarks>
    Private Function ReadTag(ByVal TagName As String) As Object
        Dim Success As Boolean = True
        ' Retries the whole scan immediately, with no limit, whenever the COM call fails with
        ' RPC_E_SERVERCALL_RETRYLATER, which PowerPoint raises while busy. Any other error returns
        ' Nothing.
        While Success
            Try
                Dim TagCount As Integer = _Shape.Tags.Count
                For i As Integer = 1 To TagCount
                    Dim CurrentKey As String = _Shape.Tags.Name(i)
                    Dim CurrentValue As String = _Shape.Tags.Value(i)
                    ' The requested name is uppercased before comparing with the names Tags.Name
                    ' returns, so callers may pass any case.
                    If CurrentKey = TagName.ToUpper Then
                        Return CurrentValue
                    End If
                Next
                Success = False
            Catch ex As Exception
                'RPC_E_SERVERCALL_RETRYLATER = Call was rejected by callee. Try again
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                    'Try again if you get an error
                Else
                    Return Nothing
                End If
            End Try
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' See if a tag is in the PowerPoint object
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TagExists(ByVal TagName As String) As Boolean
        ' Unlike ReadTag there is no retry here; COM errors propagate to WriteTag and then to the
        ' Try in Apply.
        Dim TagCount As Integer = _Shape.Tags.Count
        For i As Integer = 1 To TagCount
            Dim CurrentKey As String = _Shape.Tags.Name(i)
            Dim CurrentValue As String = _Shape.Tags.Value(i)
            If CurrentKey = TagName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Write a tag to the PowerPoint object
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <param name="TagValue"></param>
    ''' <remarks></remarks>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        LogMessageToFile("Video WriteTag " & _Shape.Name & " " & TagName & " " & TagValue)
        ' An existing tag is deleted before Add, so the shape keeps a single value for that name.
        If TagExists(TagName) Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)
    End Sub

End Class
End Namespace
