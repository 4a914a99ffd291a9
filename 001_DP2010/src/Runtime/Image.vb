' Binds a PowerPoint shape's picture fill to one cell of a DataTable: it turns the cell value into
' a file path or URL, loads it as the shape's fill, and hides the shape outside design mode when
' nothing resolves. Apply is the central step, and the Alive setter, the auto-refresh timer and
' ScrollNext all end in a call to it. Scrolling changes which row is read by adding a scroll
' offset to the zero-based row index. When the offset wraps past the last row, the shape flagged
' as first on the slide may move the slide show on. A lowercased filename and timestamp cache lets
' SetPicture skip unchanged pictures; its ValueChanged result decides whether a notification sound
' is queued. Timer ticks go through a lock, so a tick that overlaps a running Apply is dropped.
Imports DP2010.Design.utilities
Imports System.Threading


Namespace Runtime

Public Class Image
    ''' <summary>
    ''' Created, replaced and disposed only by the AutoRefresh setter. Because it is WithEvents,
    ''' each new instance is wired to _tmr_Elapsed automatically.
    ''' </summary>
    Dim WithEvents _tmr As System.Timers.Timer
    Private _Designing As Boolean
    ''' <summary>
    ''' SlideIndex of the host slide, or -1 when IsShapeOnSlide rejects the shape. With -1, every
    ''' timer tick applies, and _Shape.Apply is called after each change.
    ''' </summary>
    Private _SlideNumber As Double
    Private _ActivePresentationFilename As String
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    Private _Alive As Boolean
    Private _SlideProperties As DP2010.Slide
    Private _DataConnectionID As Double
    Private _Column As String
    ''' <summary>
    ''' Held zero-based because the constructor subtracts one from the value passed in.
    ''' </summary>
    Private _RowNumber As Double
    Private _ImageColumnContains As Design.Image.enumImageColumnContains
    Private _ImageColumnContainsFolder As String
    Private _ImageColumnContainsExtension As String
    Private _ResizeAfterUpdate As Boolean
    Private _DataTable As DataTable
    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted so far toward _ScrollTime, raised by 1000 on each ScrollNext call.
    ''' </summary>
    Private _ScrollWaited As Integer
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Row offset added to _RowNumber when Apply reads the table. It resets to 0 when it passes the
    ''' last row index.
    ''' </summary>
    Private _ScrollPosition As Double
    Private _ScrollSize As Double
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
    Private _PlayNotification As Boolean
    Private _NotificationSound As String
    Private _AutoRefreshRate As Double = 1000
    ''' <summary>
    ''' Lowercased path of the picture last loaded, plus its timestamp. Together they let SetPicture
    ''' skip reloading an unchanged picture.
    ''' </summary>
    Private _CachedFilename As String = ""
    Private _CachedTimeStamp As Date
    ''' <summary>
    ''' When True, ticks on another slide refresh only if the shape's slide is the next visible one.
    ''' </summary>
    Private _IntelligentRefreshing As Boolean = True
    Private _ScrollNextThread As Thread
    ''' <summary>
    ''' Guards _tmr_Elapsed through Monitor.TryEnter, so that ticks on timer threads never run Apply
    ''' in parallel.
    ''' </summary>
    Private _TimerApplyLock As New Object

    ''' <summary>
    ''' Takes the row as one-based. It also reads IntelligentRefreshing from the presentation
    ''' reached through the shape's parent's parent.
    ''' </summary>
    Public Sub New(ByVal Designing As Boolean, PresentationFileName As String, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ImageColumnContains As Design.Image.enumImageColumnContains, ImageColumnContainsFolder As String, _
                   ImageColumnContainsExtension As String, ResizeAfterUpdate As Boolean, DataTable As DataTable, PlayNotification As Boolean, NotificationSound As String)
        _Designing = Designing
        _ActivePresentationFilename = PresentationFileName
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _Column = Column
        _RowNumber = RowNumber
        _ImageColumnContains = ImageColumnContains
        _ImageColumnContainsFolder = ImageColumnContainsFolder
        _ImageColumnContainsExtension = ImageColumnContainsExtension
        _ResizeAfterUpdate = ResizeAfterUpdate
        _PlayNotification = PlayNotification
        _NotificationSound = NotificationSound
        _DataTable = DataTable
        ' Row 1 becomes index 0, so Apply reads DataTable.Rows(0) for it.
        _RowNumber = _RowNumber - 1

        If modFunctions.IsShapeOnSlide(_Shape) Then
            Dim _Slide As Microsoft.Office.Interop.PowerPoint.Slide = CType(_Shape.Parent, Microsoft.Office.Interop.PowerPoint.Slide)
            _SlideNumber = _Slide.SlideIndex
        Else
            _SlideNumber = -1
        End If

        Dim _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = CType(_Shape.Parent.parent, Microsoft.Office.Interop.PowerPoint.Presentation)
        Dim DPPresentation As New DP2010.Presentation(_Presentation)
        _IntelligentRefreshing = DPPresentation.IntelligentRefreshing

    End Sub

    ''' <summary>
    ''' Must be set before Alive is set True; otherwise no scroll settings are found and Alive only
    ''' applies once.
    ''' </summary>
    Public WriteOnly Property SlideProperties() As DP2010.Slide
        Set(value As DP2010.Slide)
            _SlideProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Without a window, timer ticks do nothing and the scroll wrap cannot move the show.
    ''' </summary>
    Public WriteOnly Property SlideShowWindow() As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Set(value As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    ReadOnly Property DataConnectionID() As Double
        Get
            DataConnectionID = _DataConnectionID
        End Get
    End Property

    WriteOnly Property DataTable As DataTable
        Set(value As DataTable)
            _DataTable = value
        End Set
    End Property

    Property Shape() As Microsoft.Office.Interop.PowerPoint.Shape
        Get
            Shape = _Shape
        End Get
        Set(value As Microsoft.Office.Interop.PowerPoint.Shape)
            _Shape = value
        End Set
    End Property

    Property AutoRefreshRate As Double
        Get
            AutoRefreshRate = _AutoRefreshRate
        End Get
        Set(value As Double)
            ' A rate of 0 falls back to 1000 ms, because a timer interval must be positive. The
            ' new rate only reaches a timer when AutoRefresh is next set True.
            _AutoRefreshRate = value
            If _AutoRefreshRate = 0 Then
                _AutoRefreshRate = 1000
            End If
        End Set
    End Property

    Property AutoRefresh As Boolean
        Get
            AutoRefresh = _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(value As Boolean)
            ' Any existing timer is disposed first, so setting True again restarts at
            ' AutoRefreshRate. This drops a scroll interval that Alive put on the old timer.
            If value Then
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                End If
                _tmr = New Timers.Timer(AutoRefreshRate)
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

    Public Property FirstShapeOnSlideOfMasterScrollingConnection As Boolean
        Get
            FirstShapeOnSlideOfMasterScrollingConnection = _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the picture source from the current row and column, hands it to SetPicture, and then
    ''' plays the follow-up steps only if SetPicture reports a change.
    ''' </summary>
    Sub Apply()
        Dim ValueChanged As Boolean = False

        If _Shape IsNot Nothing Then

            modFunctions.LogMessageToFile("Picture Apply")

            ' Keeps the shape visible in the editor even when the value is empty, since SetPicture
            ' only hides shapes while running or while generating a snapshot.
            If _Designing Then
                If _Shape.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then
                    _Shape.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                End If
            End If

            ' If the table or column is missing, nothing is loaded and ValueChanged stays False,
            ' so the notification block does nothing.
            If _DataTable IsNot Nothing AndAlso _DataTable.Columns.Contains(_Column) Then
                Dim _NewValue As String = ""
                ' An out-of-range row gives an empty value and so hides the shape. Example: with
                ' _RowNumber 2, scroll 3 and 5 rows, 5 > 4 gives "".
                If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
                    ' Concatenating with "" turns a DBNull cell into an empty string.
                    _NewValue = _DataTable.Rows(_RowNumber + _ScrollPosition).Item(_Column) & ""
                End If
                ' A separator is added only when neither side already has one, and the field keeps
                ' it for later calls. Example: "C:\Pics" and "a.png" join as "C:\Pics\a.png".
                If _ImageColumnContainsFolder IsNot Nothing AndAlso _ImageColumnContainsFolder <> "" Then
                    If (_ImageColumnContainsFolder.EndsWith("\") = False) And (_ImageColumnContainsFolder.EndsWith("/") = False) And (_NewValue.StartsWith("\") = False) And (_NewValue.StartsWith("/") = False) Then
                        _ImageColumnContainsFolder = _ImageColumnContainsFolder & "\"
                    End If
                End If
                If _ImageColumnContainsExtension IsNot Nothing AndAlso _ImageColumnContainsExtension <> "" Then
                    ' Example: "png" is stored as ".png", so later calls find the dot already
                    ' there.
                    If _ImageColumnContainsExtension.StartsWith(".") = False Then
                        _ImageColumnContainsExtension = "." & _ImageColumnContainsExtension
                    End If
                End If

                If modFunctions.IsHyperlink(_NewValue) = False Then

                    ' The enum value decides which of the stored folder and extension are wrapped
                    ' around the cell text. Example: FilenameOnly turns "logo" into "C:\Pics\" &
                    ' "logo" & ".png".
                    Select Case _ImageColumnContains
                        Case Design.Image.enumImageColumnContains.FolderFilenameExtension
                            _NewValue = _NewValue
                        Case Design.Image.enumImageColumnContains.FilenameExtension
                            _NewValue = _ImageColumnContainsFolder & _NewValue
                        Case Design.Image.enumImageColumnContains.FilenameOnly
                            _NewValue = _ImageColumnContainsFolder & _NewValue & _ImageColumnContainsExtension
                        Case Design.Image.enumImageColumnContains.FolderFilename
                            _NewValue = _NewValue & _ImageColumnContainsExtension
                    End Select

                    _NewValue = ReplaceSystemFolders(_NewValue, _ActivePresentationFilename)

                    Try
                        ' A local path that does not exist is blanked, so SetPicture hides the
                        ' shape. http and https sources are passed on unchecked.
                        If _NewValue <> "" Then
                            If (_NewValue.ToLower.StartsWith("http://") = False And _NewValue.ToLower.StartsWith("https://") = False) Then
                                If System.IO.File.Exists(_NewValue) = False Then
                                    modFunctions.LogMessageToFile("Picture Apply: " & _NewValue & " does not exist!!!")
                                    _NewValue = ""
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        modFunctions.LogMessageToFile("File " & _NewValue & " does not exist error ! " & ex.Message)
                    End Try

                    SetPicture(_NewValue, ValueChanged)

                Else
                    ' For hyperlink values, the picture comes from the display text, and the link
                    ' target and screen tip go to the shape's click action.
                    Dim _NewDisplayText As String
                    _NewDisplayText = modFunctions.HyperlinkDisplayText(_NewValue)

                    Select Case _ImageColumnContains
                        Case Design.Image.enumImageColumnContains.FolderFilenameExtension
                            _NewDisplayText = _NewDisplayText
                        Case Design.Image.enumImageColumnContains.FilenameExtension
                            _NewDisplayText = _ImageColumnContainsFolder & _NewDisplayText
                        Case Design.Image.enumImageColumnContains.FilenameOnly
                            _NewDisplayText = _ImageColumnContainsFolder & _NewDisplayText & _ImageColumnContainsExtension
                        Case Design.Image.enumImageColumnContains.FolderFilename
                            _NewDisplayText = _NewDisplayText & _ImageColumnContainsExtension
                    End Select

                    SetPicture(_NewDisplayText, ValueChanged)

                    ' The address is rewritten only when it differs, so the shape is moved only on
                    ' a real change, not on every tick.
                    If _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Address <> modFunctions.HyperlinkLink(_NewValue) Then
                        modFunctions.LogMessageToFile("Picture " & _Shape.Name & " apply (hyperlink): " & _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Address & " becomes " & HyperlinkLink(_NewValue))
                        _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Address = HyperlinkLink(_NewValue)
                        ' bug in PowerPoint, to update hyperlink horizontal mouse over position, need to move the shape
                        Dim LeftTemp As Double = _Shape.Left
                        _Shape.Left = LeftTemp - 1
                        _Shape.Left = LeftTemp + 1
                        ' end of bug fix
                        If modFunctions.HyperlinkLink(_NewValue) = "" Then
                            _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.Delete()
                        End If
                    End If
                    If _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.ScreenTip <> modFunctions.HyperlinkScreenTip(_NewValue) Then
                        _Shape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).Hyperlink.ScreenTip = modFunctions.HyperlinkScreenTip(_NewValue)
                    End If
                End If

            End If

            Try
                ' These follow-up steps run only after a picture was actually reloaded and only
                ' outside design mode, so an unchanged cache adds no extra work.
                If ValueChanged Then
                    If _Designing = False Then
                        If _SlideNumber = -1 Then
                            _Shape.Apply()
                        End If
                        If _PlayNotification Then
                            ' The sound is queued only if its path, after folder substitution,
                            ' exists and the shared queue has been created.
                            If (_NotificationSound Is Nothing OrElse _NotificationSound = "") = False AndAlso System.IO.File.Exists(ReplaceSystemFolders(_NotificationSound, _ActivePresentationFilename)) Then
                                If modVariables.AudioQueue IsNot Nothing Then
                                    Dim Item As New modVariables.AudioQueueJob
                                    Item.AddAudioFile(ReplaceSystemFolders(_NotificationSound, _ActivePresentationFilename))
                                    modVariables.AudioQueue.Enqueue(Item)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception ' When running image autoexecute at file open PowerPoint may still be busy and thows an error
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Sets ValueChanged to True only when the picture is reloaded. Example: the same file with an
    ''' unchanged write time matches the cache, so nothing is done and the flag stays False.
    ''' </summary>
    Private Sub SetPicture(ByVal NewValue As String, ByRef ValueChanged As Boolean)
        Try
            modFunctions.LogMessageToFile("Picture " & _Shape.Name & " apply:  becomes " & NewValue)
            ' An empty value clears the cache, so the next non-empty value always reloads even if
            ' it names the earlier file.
            If NewValue = "" Then
                If _Designing = False Or modVariables.GeneratingSnapShotPresentation = True Then
                    _Shape.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                End If
                _CachedFilename = ""
                _CachedTimeStamp = #1/1/2000#
            Else
                Dim _NewTimeStamp As Date = #1/1/2000#
                Try
                    ' URLs get the current UTC time as their stamp, which differs from the cached
                    ' one on practically every call, so they reload each time. Local files use
                    ' their last write time.
                    If NewValue.ToLower.StartsWith("http://") Or NewValue.ToLower.StartsWith("https://") Then
                        _NewTimeStamp = Now.ToUniversalTime
                    Else
                        _NewTimeStamp = IO.File.GetLastWriteTimeUtc(NewValue)
                    End If
                Catch ex As Exception
                    ' A failed time lookup gets a fixed stamp that differs from the cleared-cache
                    ' value of 2000, so a loaded file whose stamp cannot be read still differs
                    ' from a cleared cache.
                    _NewTimeStamp = #1/1/1999#
                End Try
                modFunctions.LogMessageToFile(NewValue.ToLower & " " & _CachedFilename & " " & _CachedTimeStamp.ToString & " " & _NewTimeStamp.ToString)
                ' Paths are compared lowercased, so a change of letter case alone does not reload
                ' the picture.
                If NewValue.ToLower <> _CachedFilename Or _CachedTimeStamp <> _NewTimeStamp Then
                    _Shape.Fill.UserPicture(NewValue)
                    _CachedFilename = NewValue.ToLower
                    _CachedTimeStamp = _NewTimeStamp
                    ValueChanged = True
                    Try
                        If _ResizeAfterUpdate Then
                            ' Scaling to 1 relative to the original size returns the new picture
                            ' to its native size around its centre. Errors here are ignored and do
                            ' not undo the load.
                            _Shape.ScaleHeight(1, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoScaleFrom.msoScaleFromMiddle)
                            _Shape.ScaleWidth(1, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoScaleFrom.msoScaleFromMiddle)
                        End If
                    Catch ex As Exception
                    End Try
                    If _Designing = False Then
                        If _Shape.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then
                            _Shape.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Outside design mode, a failed load hides the shape and clears the cache, so the next
            ' Apply tries again. In design mode, the shape and cache are left as they were.
            modFunctions.LogMessageToFile("Picture " & _Shape.Name & " error: " & ex.Message)
            If _Designing = False Then
                _Shape.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                _CachedFilename = ""
                _CachedTimeStamp = #1/1/2000#
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Any error from breaking the link is swallowed.
    ''' </summary>
    Public Sub BreakLink()
        ' Break link
        Try
            If _Shape IsNot Nothing Then
                _Shape.LinkFormat.BreakLink()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unlike BreakLink, this has no error handling, so exceptions reach the caller.
    ''' </summary>
    Public Sub BlankOnSave_Set()
        ' Alters the SourceFullName to null
        If _Shape IsNot Nothing Then
            _Shape.LinkFormat.SourceFullName = Nothing
            _Shape.LinkFormat.Update()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. If the previous tick still holds the lock, this tick is skipped
    ''' rather than queued.
    ''' </summary>
    Private Sub _tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        If Not Monitor.TryEnter(_TimerApplyLock) Then
            Exit Sub
        End If
        Try
            If _SlideShowWindow IsNot Nothing Then
                If _SlideNumber = -1 Then
                    Apply()
                Else
                    ' Example: during slide 3, a shape on slide 3 applies; a shape on slide 4
                    ' applies only if 4 is the next visible slide or intelligent refreshing is
                    ' off.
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
        Finally
            Monitor.Exit(_TimerApplyLock)
        End Try

    End Sub

    ''' <summary>
    ''' Setting False stops ScrollNext and resets the scroll state. Setting True loads the scroll
    ''' settings for this data connection and applies once.
    ''' </summary>
    WriteOnly Property Alive() As Boolean
        Set(value As Boolean)
            _Alive = value
            _WillScroll = value
            If value = False Then
                _ScrollPosition = 0
                _ScrollWaited = 0
            Else
                _WillScroll = False
                If _SlideProperties IsNot Nothing AndAlso _SlideProperties.SlideDataConnections IsNot Nothing Then
                    For Each DataConnection In _SlideProperties.SlideDataConnections
                        If _DataConnectionID = DataConnection.ID Then
                            If DataConnection.ScrollEnabled Then
                                _WillScroll = True
                                ' ScrollTime is taken in seconds; for example, 5 becomes 5000 ms.
                                _ScrollTime = DataConnection.ScrollTime * 1000
                                _ScrollSize = DataConnection.ScrollStep
                                _ScrollPosition = 0
                                If _tmr IsNot Nothing Then
                                    ' Only a timer that already exists is retimed. A timer created
                                    ' later by AutoRefresh uses AutoRefreshRate instead.
                                    _tmr.Interval = _ScrollTime
                                End If
                            End If
                            Apply()
                            Exit Property
                        End If
                    Next
                    ' Reached when no connection on the slide matches this ID, so the shape is
                    ' still filled once, without scrolling.
                    Apply()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does nothing unless Alive was last set True.
    ''' </summary>
    Public Sub ScrollNext()
        If _Alive = True Then
            ScrollNextWorker()
        End If
    End Sub

    ''' <summary>
    ''' Counts each call as 1000 ms. Example: with ScrollTime 5000, the fifth call moves by
    ''' _ScrollSize and applies. If _ScrollTime is 0, every call passes the threshold and applies.
    ''' </summary>
    Sub ScrollNextWorker()
        Try
            _ScrollWaited = _ScrollWaited + 1000.0
            If _ScrollWaited >= _ScrollTime Then
                _ScrollWaited = 0
                _ScrollPosition = _ScrollPosition + _ScrollSize
                ' Example: with 10 rows and step 3, the offset goes 3, 6, 9, 12, and 12 resets to
                ' 0. Near the end, _RowNumber plus the offset can pass the last row, and that
                ' Apply hides the shape.
                If _DataTable IsNot Nothing AndAlso _ScrollPosition > (_DataTable.Rows.Count - 1) Then
                    _ScrollPosition = 0
                    ' Only the shape flagged as first on the slide moves the show on after a full
                    ' cycle, so the other shapes on the slide only wrap.
                    If _FirstShapeOnSlideOfMasterScrollingConnection Then
                        Try
                            If _SlideShowWindow IsNot Nothing Then
                                Dim Count As Double = 0
                                Dim _pres As Microsoft.Office.Interop.PowerPoint.Presentation = CType(_Shape.Parent.parent, Microsoft.Office.Interop.PowerPoint.Presentation)
                                For Each _slide As Microsoft.Office.Interop.PowerPoint.Slide In _pres.Slides
                                    If Not _slide.SlideShowTransition.Hidden Then
                                        Count = Count + 1
                                    End If
                                Next
                                ' The show moves on only when more than one slide is not hidden;
                                ' with one visible slide it stays on the same slide.
                                If Count > 1 Then
                                    Dim _GotoPosition As Double = modFunctions.NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition)
                                    _SlideShowWindow.View.GotoSlide(_GotoPosition)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Apply()
            End If
        Catch
        End Try
    End Sub


End Class

End Namespace
