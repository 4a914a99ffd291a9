' Runs a PowerPoint slide show whose shapes are bound to data connections. StartSlideShow wraps
' each recognized shape on the slide master and on every slide in a runtime object, registers it
' with the shared data Server, stores it in _SlideShowControls and starts the timers the
' presentation settings ask for. While the show runs, SlideShowNextSlide marks which controls
' belong to the current position, _tmrScroller steps those controls one record per second, and the
' System.Timers handlers check slide overtime, drain the audio queue, refresh links, autosave and
' move evaluation marks. StopSlideShow, called with the same presentation, stops the timers,
' detaches the controls, restores startup Hidden flags and removes the helper textboxes. Every
' System.Timers.Timer here runs with AutoReset off and re-arms itself in its Finally block, so
' each tick is timed from the end of the previous one and a handler never overlaps itself.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Timers
Imports DP2010.DataServer
Imports DP2010.Design
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Namespace Runtime
    Public Class Slideshow

        ''' <summary>
        ''' Shared data Server handed in by StartSlideShow. Runtime shapes and slides register their
        ''' connections on it during startup and are detached again in StopSlideShow; StopSlideShow
        ''' and SlideShowNextSlide only touch it when it is not Nothing.
        ''' </summary>
        Private _DataServer As Server
        ''' <summary>
        ''' Window of the running show. The timer handlers read the current show position and the
        ''' presentation through it, each runtime shape receives it, and AddSlideUpdateControl uses
        ''' its Width to place the helper textbox.
        ''' </summary>
        Private _SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        ''' <summary>
        ''' Every runtime control created at startup, keyed by "FullName | SlideNumber | shape Id",
        ''' with -1 as the slide number for master shapes. The scroller, SlideShowNextSlide and
        ''' StopSlideShow all iterate it, and UpdateAllLinks receives it as well.
        ''' </summary>
        Private _SlideShowControls As New Collection
        ''' <summary>
        ''' One SlideShowSlide per slide, added in slide order during startup, so the bound slide
        ''' objects stay referenced for the whole show.
        ''' </summary>
        Private _SlideShowSlides As New Collection
        ''' <summary>
        ''' Startup visibility of each slide, keyed by CStr(SlideIndex) and holding the inverse of
        ''' its Hidden flag. StopSlideShow applies Not to the stored value to get the original
        ''' Hidden flag back after data-driven hiding.
        ''' </summary>
        Private _SlidesVisible As Collection
        ''' <summary>
        ''' Per-slide flag indexed by SlideNumber. It is set once a shape on that slide has been
        ''' chosen as the first shape of the slide's master scrolling connection, so later shapes on
        ''' the same connection are not chosen too. ReDim with Slides.Count gives indexes 0 to
        ''' Count.
        ''' </summary>
        Private _SlideFirstShapeOfMasterScrollingConnectionTaken() As Boolean
        ''' <summary>
        ''' Set by the evaluation timer when it first adds its marks; StopSlideShow calls
        ''' RemoveEvaluationShapes only when this is True.
        ''' </summary>
        Private _EvaluationShapesCreated As Boolean = False
        ''' <summary>
        ''' True when the presentation had no unsaved changes as the show began. It is read before
        ''' startup adds helper shapes or hides slides, and StopSlideShow uses it to mark the
        ''' presentation saved again.
        ''' </summary>
        Private _PresentationSaved As Boolean = False
        ''' <summary>
        ''' Milliseconds spent on the current slide as counted by _tmrCheck, in steps of its
        ''' interval; SlideShowNextSlide resets it to 0 on each slide change.
        ''' </summary>
        Private _SlideElapsedTime As Double = 0

        ''' <summary>
        ''' A Windows Forms timer, so Tick runs on the UI thread that created it. Because the field
        ''' is declared WithEvents, assigning a new instance in StartSlideShow is what attaches
        ''' _tmrScroller_Tick.
        ''' </summary>
        Private WithEvents _tmrScroller As System.Windows.Forms.Timer
        ''' <summary>
        ''' A System.Timers.Timer, as are the four below: their Elapsed handlers run on thread-pool
        ''' threads and are attached through the Handles clauses when a new instance is assigned to
        ''' the WithEvents field.
        ''' </summary>
        Private WithEvents _tmrRefreshLinkedObjects As Timers.Timer
        ''' <summary>
        ''' First fires after 300000 ms to add the evaluation marks, then every 30000 ms to move
        ''' them.
        ''' </summary>
        Private WithEvents _tmrEvaluationCopy As Timers.Timer
        ''' <summary>
        ''' One-shot 60-minute timer that saves the presentation and re-arms itself.
        ''' </summary>
        Private WithEvents _tmrAutoSave As Timers.Timer
        ''' <summary>
        ''' One-shot 1000 ms timer that counts time on the current slide and forces an advance on
        ''' overtime.
        ''' </summary>
        Private WithEvents _tmrCheck As Timers.Timer
        ''' <summary>
        ''' One-shot 250 ms timer that drains AudioQueue.
        ''' </summary>
        Private WithEvents _tmrAudioQueue As Timers.Timer

        ''' <summary>
        ''' Worker whose DoWork loops forever removing old files from the Office cache folder;
        ''' StopSlideShow asks it to cancel when it supports cancellation.
        ''' </summary>
        Private WithEvents _bgwCleanUpFiles As New BackgroundWorker

        ''' <summary>
        ''' Sets up live data for one show window. Apart from logging and resetting the visibility
        ''' record, all work runs only when RefreshOnSlideShowStart is on: the data server refreshes
        ''' the presentation, master shapes and then each slide's shapes are wrapped, and the timers
        ''' are created. Each slide shape is handled in its own Try, so one failing shape is logged
        ''' and the rest continue; any other failure ends setup with a single log line, leaving
        ''' controls and timers created so far in place until StopSlideShow.
        ''' </summary>
        Public Sub StartSlideShow(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow, ByVal DataServer As Server)
            Dim RuntimeShape As SlideShowControl
            Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation
            Dim PresProps As DP2010.Presentation
            Try
                ' Read before anything below changes the presentation; only msoFalse counts as
                ' unsaved, so msoTrue and msoCTrue both give True.
                _PresentationSaved = (Wn.Presentation.Saved <> MsoTriState.msoFalse)
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                '++++++++++++++++++++++++++++++++ set dataserver   +++++++++++++++++++++++++++++++++++
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                _DataServer = DataServer
                _SlideShowWindow = Wn

                ' The start line is written while holding the PPLIB.Logging lock, and the matching
                ' "done" line below takes the same lock.
                SyncLock (PPLIB.Logging)
                    LogMessageToFile("SlideShowBegin " & Wn.Presentation.FullName)
                End SyncLock
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                '++++++++++++++++++++++++++++++++ set presentation properties +++++++++++++++++++++++++
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                Pres = Wn.Presentation
                ' Wraps the settings stored in the presentation (name, refresh, link, DataPoint
                ' and licensing options) together with the data server.
                PresProps = New DP2010.Presentation(Pres, _DataServer)

                ' A fresh array per show clears choices made in an earlier show, and its upper
                ' bound of Slides.Count lets each slide number index a flag.
                ReDim _SlideFirstShapeOfMasterScrollingConnectionTaken(Wn.Presentation.Slides.Count)

                ' Second read of the saved state, taken at the same point of startup; it only
                ' decides below whether the autosave timer is armed.
                Dim _PresSaved As Boolean = (Pres.Saved <> MsoTriState.msoFalse)

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                '++++++++++++++++++++++++ step 1 if visible slide is scrolling    +++++++++++++++++++++
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                Dim SlideProps As DP2010.Slide
                ' Recreated for each show, so visibility recorded in an earlier show is discarded.
                _SlidesVisible = New Collection
                ' Becomes True when any slide has a scrolling shape, and decides whether
                ' _tmrScroller is created.
                Dim IsScrolling As Boolean
                Dim SeenSomethingScrolling As Boolean
                Dim Slide As Microsoft.Office.Interop.PowerPoint.Slide
                ' The presentation is registered with the data server on its first show; later
                ' shows reuse the existing entry.
                If Not _DataServer.Exists(PresProps.Name) Then _DataServer.AddServer(PresProps)
                ' When this setting is off, no shapes are wrapped, no slide visibility is recorded
                ' and no timers start.
                If PresProps.RefreshOnSlideShowStart Then

                    ' Refreshes this presentation's data before any shape reads it through
                    ' GetData, then leaves auto refresh on for the rest of the show.
                    _DataServer.Refresh(PresProps.Name, True)
                    _DataServer.AutoRefresh(PresProps.Name) = True

                    Try
                        Dim SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape

                        ' Master shapes are processed before any slide's update control exists, so
                        ' the SlideUpdateControl passed here is still Nothing. Groups on the
                        ' master are skipped, and a failure ends only the master pass; slide
                        ' processing still runs.
                        For Each RuntimeShapeSlideMaster As Microsoft.Office.Interop.PowerPoint.Shape In Wn.Presentation.SlideMaster.Shapes
                            If RuntimeShapeSlideMaster.Type <> Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                StartSlideShowSlideMasterShape(Wn, RuntimeShape, RuntimeShapeSlideMaster, PresProps, SlideUpdateControl)
                            End If
                        Next
                    Catch ex As Exception
                        LogMessageToFile("Problem with processing slide master info: " & ex.Message)
                    End Try

                    ' Each slide in index order: record visibility, add the helper textbox, bind
                    ' the slide, wrap its shapes, then lock its advance settings if it scrolls.
                    For Each Slide In Wn.Presentation.Slides

                        ' Reset per slide so a scrolling shape on one slide does not make later
                        ' slides count as scrolling.
                        SeenSomethingScrolling = False
                        ' Records the visibility chosen by the author before Bind below may hide
                        ' the slide.
                        _SlidesVisible.Add(Not Slide.SlideShowTransition.Hidden, CStr(Slide.SlideIndex))

                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        '++++++++++++++++++++++++ set slide properties +++++++++++++++++++++++++++++++++++++++
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                        SlideProps = New DP2010.Slide(Pres, Slide.SlideIndex, "")
                        ' Passed ByRef to the shape helpers, which set it once any shape on this
                        ' slide scrolls.
                        Dim SlideIsScrolling As Boolean = False

                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        '++++++++++++++++++++++++ set slide update control  +++++++++++++++++++++++++++++++++++
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                        Dim SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape = AddSlideUpdateControl(Slide)

                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        '++++++++++++++++++++++++ set data for current slide        +++++++++++++++++++++++++++
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                        Dim SSSlide As New SlideShowSlide
                        ' The slide object receives the connections and the hide/show-when-no-data
                        ' options; Bind evaluates them and sets Visible, which is applied below.
                        With SSSlide
                            .DataServer = _DataServer
                            .Name = PresProps.Name
                            .Slide = Slide
                            .DataConnections = _DataServer.DataConnections(PresProps.Name)
                            .HideWhenNoDataAll = SlideProps.HideWhenNoDataAll
                            .HideWhenNoDataThisConnection = SlideProps.HideWhenNoDataThisConnection
                            .HideWhenNoDataConnectionID = SlideProps.HideWhenNoDataConnectionID
                            .ShowWhenNoDataThisConnection = SlideProps.ShowWhenNoDataThisConnection
                            .ShowWhenNoDataConnectionID = SlideProps.ShowWhenNoDataConnectionID
                            .IsSlideDataScrolling = SlideProps.IsDataScrolling
                            .Bind()

                            ' Only slides visible at startup can be hidden by data; a slide hidden
                            ' by the author stays hidden and is only logged. CInt(Not .Visible)
                            ' gives -1 (msoTrue) when Visible is False and 0 when it is True.
                            If Not Slide.SlideShowTransition.Hidden Then
                                Slide.SlideShowTransition.Hidden = CInt(Not .Visible)
                            Else
                                LogMessageToFile("Skipping slide " & CStr(Slide.SlideIndex) & " because slide is hidden at startup. ")
                            End If

                        End With

                        ' The same object is passed to each shape helper, so the data server can
                        ' reach the slide through AddConnectionRuntimeSlide.
                        _SlideShowSlides.Add(SSSlide)

                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        '++++++++++++++++++++++++ add normal shapes and data connected grouped shapes ++++++++
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++


                        Dim SlideShape As Microsoft.Office.Interop.PowerPoint.Shape
                        ' Each top-level shape gets its own Try. A non-group shape is wrapped
                        ' directly; a group is first offered to StartSlideShowGroup, which wraps
                        ' only group meters, and then each item inside it is wrapped as an
                        ' ordinary shape.
                        For Each SlideShape In Slide.Shapes
                            Try
                                If SlideShape.Type <> Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                    StartSlideShowShape(Wn, RuntimeShape, SlideShape, PresProps, SlideProps, Slide, SSSlide, SlideUpdateControl, SeenSomethingScrolling, SlideIsScrolling)
                                Else
                                    StartSlideShowGroup(Pres, RuntimeShape, SlideShape, PresProps, SlideProps, Slide, SSSlide, SlideUpdateControl, SeenSomethingScrolling, SlideIsScrolling)
                                    For Each RunTimeGroupItem As Microsoft.Office.Interop.PowerPoint.Shape In SlideShape.GroupItems
                                        StartSlideShowShape(Wn, RuntimeShape, RunTimeGroupItem, PresProps, SlideProps, Slide, SSSlide, SlideUpdateControl, SeenSomethingScrolling, SlideIsScrolling)
                                    Next
                                End If
                                ' The helpers only ever set SeenSomethingScrolling to True, so
                                ' once any slide scrolls IsScrolling stays True for the rest of
                                ' startup.
                                If SeenSomethingScrolling Then
                                    IsScrolling = True
                                End If
                            Catch ex As Exception
                                LogMessageToFile("Error on processing shape: " & SlideShape.Name & ": " & ex.Message)
                            End Try

                        Next

                        ' Both index and number are logged; control keys and the per-slide flags
                        ' use SlideNumber.
                        If SlideIsScrolling Then
                            LogMessageToFile("Slide " & CStr(Slide.SlideIndex) & "\" & CStr(Slide.SlideNumber) & " is scrolling. ")
                        Else
                            LogMessageToFile("Slide " & CStr(Slide.SlideIndex) & "\" & CStr(Slide.SlideNumber) & " is not scrolling. ")
                        End If

                        ' On a scrolling slide PowerPoint's own timed and click advance are
                        ' switched off, each written only when not already off. With AdvanceOnTime
                        ' off, _tmrCheck also leaves this slide alone.
                        If SlideIsScrolling Then
                            With Slide.SlideShowTransition
                                If .AdvanceOnTime <> MsoTriState.msoFalse Then .AdvanceOnTime = MsoTriState.msoFalse
                                If .AdvanceOnClick <> MsoTriState.msoFalse Then .AdvanceOnClick = MsoTriState.msoFalse
                            End With
                        End If
                    Next

                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    '++++++++++++++++++++++++ start refresh linked objects thread         +++++++++++++++++++++++++++
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                    Try
                        ' The first full link update runs on a new thread so startup does not wait
                        ' for it; a failure to start the thread is ignored.
                        ' _tmrRefreshLinkedObjects repeats the update later on its own schedule.
                        If PresProps.RefreshLinkedObjects Then
                            Dim UpdateAllLinks As New UpdateAllLinks
                            UpdateAllLinks.Presentation = Wn.Presentation
                            UpdateAllLinks.ShapesCollection = _SlideShowControls

                            Dim ThreadUpdateAllLinks As New System.Threading.Thread(AddressOf UpdateAllLinks.Start)
                            ThreadUpdateAllLinks.Priority = ThreadPriority.Normal
                            ThreadUpdateAllLinks.Start()
                        End If
                    Catch ex As Exception

                    End Try

                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    '++++++++++++++++++++++++ start timer and timer settings            +++++++++++++++++++++++++++
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    LogMessageToFile("StartScrollingTimer: " & CStr(IsScrolling))

                    ' Created only when some slide scrolls; with a 1000 ms interval the first Tick
                    ' arrives a second after Start.
                    If IsScrolling Then
                        _tmrScroller = New System.Windows.Forms.Timer
                        _tmrScroller.Interval = 1000
                        _tmrScroller.Start()
                    End If

                    ' The overtime check below, like the audio queue and autosave, exists only
                    ' when DataPointEnabled is set.
                    If PresProps.DataPointEnabled Then
                        _tmrCheck = New System.Timers.Timer(1000)
                        _tmrCheck.AutoReset = False
                        _tmrCheck.Start()
                    End If

                    If PresProps.DataPointEnabled Then
                        ' The queue is created before its timer starts, so the first tick finds a
                        ' queue to drain.
                        AudioQueue = New Queue
                        _tmrAudioQueue = New System.Timers.Timer(250)
                        _tmrAudioQueue.AutoReset = False
                        _tmrAudioQueue.Start()
                    End If

                    ' The 1000 passed to the constructor is replaced before Start. The default is
                    ' 10 s; a nonzero refreshLinkedObjectsInterval is read as seconds, so 30 gives
                    ' 30000 ms, while 0 keeps 10000.
                    If PresProps.RefreshLinkedObjects Then
                        _tmrRefreshLinkedObjects = New System.Timers.Timer(1000)
                        With _tmrRefreshLinkedObjects
                            .Interval = 10000
                            If PresProps.refreshLinkedObjectsInterval Then .Interval = PresProps.refreshLinkedObjectsInterval * 1000
                            .AutoReset = False
                            .Start()
                        End With
                    End If

                    ' Autosave is armed only if the file had no unsaved changes at start, so edits
                    ' pending before the show are never written by it.
                    If PresProps.DataPointEnabled Then
                        If _PresSaved Then
                            LogMessageToFile("Preparing auto save ")
                            ' TimeSpan(0, 60, 0) is 60 minutes, 3,600,000 ms.
                            _tmrAutoSave = New Timers.Timer(New TimeSpan(0, 60, 0).TotalMilliseconds)
                            With _tmrAutoSave
                                .AutoReset = False
                                .Start()
                            End With
                        Else
                            LogMessageToFile("Skipping auto save functionality because the presentation is not saved when starting the slideshow. ")
                        End If
                    End If

                    Try
                        _EvaluationShapesCreated = False
                        ' Armed only when DataPoint is used, the presentation has no licensed save
                        ' and PPLIB.Licensing reports no license; 300000 ms puts the first run
                        ' five minutes after startup. Any error here is ignored.
                        If (PresProps.DataPointUsed AndAlso PresProps.DataPointLicensedSave = False AndAlso PPLIB.Licensing.IsLicensed = False) Then
                            LogMessageToFile("Preparing _tmrEvaluationCopy")
                            _tmrEvaluationCopy = New Timers.Timer(300000)
                            With _tmrEvaluationCopy
                                .AutoReset = False
                                .Start()
                            End With
                        End If
                    Catch ex As Exception

                    End Try
                End If

                SyncLock (PPLIB.Logging)
                    LogMessageToFile("SlideShowBegin " & Wn.Presentation.FullName & " done. ")
                End SyncLock
            Catch e As Exception
                ' Catches any failure outside the per-shape and per-pass handlers; setup stops at
                ' that point.
                LogMessageToFile("Error when starting slide show: " & e.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps one non-group shape in the runtime class that matches its design type, stores it
        ''' in _SlideShowControls, registers it with the data server and updates the caller's
        ''' scrolling flags through the ByRef parameters. RuntimeShape is ByVal, so each branch
        ''' builds its own SlideShowControl and the caller's variable is not changed. A shape whose
        ''' type has no Case is ignored. Each data branch reads design settings through a Design
        ''' wrapper, passes the connection's current table from GetData and takes its refresh rate
        ''' from the slide's connection settings.
        ''' </summary>
        Private Sub StartSlideShowShape(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow, ByVal RuntimeShape As SlideShowControl, ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal presentationprops As DP2010.Presentation, ByVal slideprops As DP2010.Slide, ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SSSlide As SlideShowSlide, ByVal SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape, ByRef SeenSomethingScrolling As Boolean, ByRef SlideIsScrolling As Boolean)

            Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = Wn.Presentation
            Dim Shape As New Design.Shape(Pres, sh, "")
            ' At most one shape per slide whose connection ID equals this connection's ID is
            ' flagged as its first shape, guarded by
            ' _SlideFirstShapeOfMasterScrollingConnectionTaken.
            Dim MasterScrollingConnection As Design.SlideDataConnection = slideprops.MasterScrollingConnection

            Select Case (Shape.ShapeType())
                ' Clocks have no data connection, so they are neither registered with the data
                ' server nor tested for scrolling.
                Case DP2010.Design.Shape.enumShapeType.Clock

                    RuntimeShape = New SlideShowControl
                    Dim Clock As New Design.Clock(Pres, sh, "")
                    Dim ClockSlideShow As New Clock(False, sh, Clock.FormatCode, Clock.CustomFormat, Clock.ConvertToTimeZone, Clock.TimeZone)
                    ClockSlideShow.AutoRefresh = True
                    ClockSlideShow.SlideProperties = slideprops
                    ClockSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ClockSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    ' Example key: "Deck.pptx | 3 | 12" for shape Id 12 on slide number 3; because
                    ' FullName is included, the same slide in two open presentations gets distinct
                    ' keys.
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Add throws on a duplicate key; the caller's per-shape Catch logs it and
                    ' moves on.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                Case DP2010.Design.Shape.enumShapeType.Textbox

                    RuntimeShape = New SlideShowControl

                    Dim Textbox As New Design.Textbox(Pres, sh, "")
                    Dim Slide As New DP2010.Slide(Pres, sl.SlideIndex, "")
                    Dim Data As DataTable = _DataServer.GetData(presentationprops.Name, Textbox.DataConnectionID)
                    Dim TextboxSlideShow As New Textbox(False, sh, Textbox.DataConnectionID, Textbox.Column, Textbox.RowNumber, Textbox.NoRowText, Textbox.EmptyText, Textbox.PrefixText, Textbox.SuffixText, Textbox.Alternate, Textbox.AlternateInterval, Textbox.LimitTextLength, Textbox.LimitTextMaximumLength, Textbox.AutoAdjustFontSize, Textbox.DynamicFontSizeMinimumCharacters, Textbox.DynamicFontSizeMaximumCharacters, Textbox.DynamicFontSizeMinimumFont, Textbox.DynamicFontSizeMaximumFont, Textbox.IsTicker, Textbox.TickerDuration, Textbox.TickerDirection, Textbox.TickerRepeatText, Textbox.Formatting, Textbox.Rules, Data, Textbox.PlayNotification, Textbox.NotificationSound, Textbox.UseVoiceQueueNumbers, Textbox.UseTextToSpeech, Textbox.VoiceName, Textbox.VoiceText, Textbox.VoiceSayValue, Textbox.VoicePrefix, Textbox.VoiceSuffix)
                    ' The refresh rate comes from the slide's settings for this connection rather
                    ' than from the shape itself.
                    TextboxSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Textbox.DataConnectionID)
                    TextboxSlideShow.AutoRefresh = True
                    TextboxSlideShow.SlideProperties = slideprops
                    TextboxSlideShow.SlideShowWindow = _SlideShowWindow
                    TextboxSlideShow.Bind()

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = TextboxSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' A ticker records its designed Left on the design object before Apply and
                    ' SetTicker start the movement; StopSlideShow reads TickerInitialLeft back
                    ' through a new Design.Textbox to return the shape. GotoSlide(1, msoTrue) then
                    ' restarts the show at position 1.
                    If Textbox.IsTicker Then
                        Textbox.TickerInitialLeft = sh.Left
                        TextboxSlideShow.Apply()
                        TextboxSlideShow.SetTicker()
                        Wn.View.GotoSlide(1, MsoTriState.msoTrue)
                    End If
                    ' Checked first, so when the key already exists the control stored earlier
                    ' stays in the collection and this one is not added.
                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    ' The slide is attached to the connection only when one of its
                    ' hide/show-when-no-data options is on; a slide with none of them set is never
                    ' attached.
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Textbox.DataConnectionID, SSSlide)
                    ' Once a shape on this slide has been found scrolling, later shapes skip the
                    ' test. A ticker never counts as scrolling: with a ticker and then a table on
                    ' the same scroll-enabled connection, the ticker leaves the flag False and the
                    ' table sets it.
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(TextboxSlideShow.DataConnectionID, slideprops) And Textbox.IsTicker = False
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    ' Requires SlideIsScrolling to be True already, so a shape on the master
                    ' connection processed before the slide's first scrolling shape is passed
                    ' over; the first qualifying shape after that takes the flag and blocks every
                    ' later one on the slide.
                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Textbox.DataConnectionID Then
                                TextboxSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                                LogMessageToFile("FirstShapeOnSlideOfMasterScrollingConnection is text box: " & sh.Name)
                            End If
                        End If
                    End If

                    ' Registered on the data server under its connection ID; StopSlideShow
                    ' detaches it again by key.
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Textbox.DataConnectionID, RuntimeShape)

                ' Tables follow the textbox steps, without the ticker part, and also receive the
                ' slide's helper textbox as their update control.
                Case DP2010.Design.Shape.enumShapeType.Table

                    RuntimeShape = New SlideShowControl

                    Dim Table As New Design.Table(Pres, sh, "")
                    Dim TableSlideShow As New Table(False,
                                                      sh,
                                                      Table.DataConnectionID,
                                                      Table.CopyColumnNameInFirstRow,
                                                      Table.AdjustNumberOfRows,
                                                      Table.AdjustNumberOfColumns,
                                                      Table.StartFillingRowsAt,
                                                      Table.StartFillingColumnsAt,
                                                      Table.SpecialRowSelection,
                                                      Table.RowSelectionStartPosition,
                                                      Table.RowSelectionNumberOfRows,
                                                      Table.SpecialColumnSelection,
                                                      Table.ColumnSelection,
                                                      Table.TableFormatLayout,
                                                      Table.TableRulesLayout,
                                                      _DataServer.GetData(presentationprops.Name, Table.DataConnectionID))

                    ' Same per-connection refresh rate as the textbox; Bind runs after all
                    ' settings are in place and before the control is stored.
                    TableSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Table.DataConnectionID)
                    TableSlideShow.AutoRefresh = True
                    TableSlideShow.SlideProperties = slideprops
                    TableSlideShow.SlideShowWindow = _SlideShowWindow
                    TableSlideShow.SlideUpdateControl = SlideUpdateControl
                    TableSlideShow.Bind()

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = TableSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Same Contains check as the textbox branch.
                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Table.DataConnectionID, SSSlide)
                    If Not SeenSomethingScrolling Then
                        ' Tables count as scrolling whenever their connection is scroll-enabled on
                        ' this slide; there is no ticker exception here.
                        SeenSomethingScrolling = IsShapeScrolling(TableSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Table.DataConnectionID Then
                                TableSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Table.DataConnectionID, RuntimeShape)

                ' Charts follow the table pattern and also receive the update control; the last
                ' constructor argument is fixed to False here.
                Case DP2010.Design.Shape.enumShapeType.Chart

                    RuntimeShape = New SlideShowControl

                    Dim Chart As New Design.Chart(Pres, sh, "")
                    Dim ChartSlideShow As New Chart(False,
                                                       sh,
                                                       Chart.DataConnectionID, Chart.CopyColumnNameInFirstRow, Chart.AdjustNumberOfRows, Chart.AdjustNumberOfColumns, Chart.SwitchRowsColumns, Chart.StartFillingRowsAt, Chart.StartFillingColumnsAt, Chart.ActivateDataSheetWhenUpdating, Chart.ManualDataSelection, _DataServer.GetData(presentationprops.Name, Chart.DataConnectionID), Chart.PowerPointVersion, False)
                    ' Rate, properties, window and update control are set before the control is
                    ' stored and registered.
                    ChartSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Chart.DataConnectionID)
                    ChartSlideShow.AutoRefresh = True
                    ChartSlideShow.SlideProperties = slideprops
                    ChartSlideShow.SlideShowWindow = _SlideShowWindow
                    ChartSlideShow.SlideUpdateControl = SlideUpdateControl

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ChartSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Chart.DataConnectionID, SSSlide)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(ChartSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Chart.DataConnectionID Then
                                ChartSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Chart.DataConnectionID, RuntimeShape)

                ' Graphs follow the chart pattern, including the update control.
                Case DP2010.Design.Shape.enumShapeType.Graph

                    RuntimeShape = New SlideShowControl

                    Dim Graph As New Design.Graph(Pres, sh, "")
                    Dim GraphSlideShow As New Graph(False,
                                                       sh,
                                                       Graph.DataConnectionID, Graph.CopyColumnNameInFirstRow, Graph.AdjustNumberOfRows, Graph.AdjustNumberOfColumns, Graph.SwitchRowsColumns, Graph.StartFillingRowsAt, Graph.StartFillingColumnsAt, _DataServer.GetData(presentationprops.Name, Graph.DataConnectionID), Graph.PowerPointVersion)
                    GraphSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Graph.DataConnectionID)
                    GraphSlideShow.AutoRefresh = True
                    GraphSlideShow.SlideProperties = slideprops
                    GraphSlideShow.SlideShowWindow = _SlideShowWindow
                    GraphSlideShow.SlideUpdateControl = SlideUpdateControl

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = GraphSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Graph.DataConnectionID, SSSlide)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(GraphSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Graph.DataConnectionID Then
                                GraphSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Graph.DataConnectionID, RuntimeShape)

                ' Images use a different order: slide and shape are registered with the data
                ' server first, and the control is added to _SlideShowControls last without a
                ' Contains check, so a duplicate key throws there and the caller logs it.
                Case DP2010.Design.Shape.enumShapeType.Image

                    RuntimeShape = New SlideShowControl

                    Dim Image As New Design.Image(Pres, sh, "")
                    ' Besides the shape settings, the runtime image receives the presentation
                    ' FullName and the connection's current table.
                    Dim ImageSlideShow As New Image(False, Pres.FullName,
                                                        sh,
                                                        Image.DataConnectionID,
                                                        Image.Column,
                                                        Image.RowNumber,
                                                        Image.ImageColumnContains,
                                                        Image.ImageColumnContainsFolder,
                                                        Image.ImageColumnContainsExtension,
                                                        Image.ResizeAfterUpdate,
                                                        _DataServer.GetData(presentationprops.Name, Image.DataConnectionID),
                                                        Image.PlayNotification,
                                                        Image.NotificationSound)

                    ImageSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Image.DataConnectionID)
                    ImageSlideShow.AutoRefresh = True
                    ImageSlideShow.SlideProperties = slideprops
                    ImageSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ImageSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Same slide-attachment rule as the textbox branch, followed at once by the
                    ' shape registration.
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Image.DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Image.DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(ImageSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Image.DataConnectionID Then
                                ImageSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                                LogMessageToFile("FirstShapeOnSlideOfMasterScrollingConnection is image: " & sh.Name)
                            End If
                        End If
                    End If

                    ' Added last, after the scrolling and first-shape decisions.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                ' Website images are driven by their own URL and refresh settings instead of a
                ' data connection, so they get no AutoRefresh or refresh-rate setup here, are not
                ' registered with the data server and are never tested for scrolling.
                Case DP2010.Design.Shape.enumShapeType.WebsiteImage

                    RuntimeShape = New SlideShowControl

                    Dim WebsiteImage As New Design.WebsiteImage(Pres, sh, "")
                    Dim WebsiteImageSlideShow As New WebsiteImage(False, Pres.FullName,
                                                                    sh,
                                                                    WebsiteImage.URL,
                                                                    WebsiteImage.PictureFilename,
                                                                    WebsiteImage.FullSize,
                                                                    WebsiteImage.ImageWidth,
                                                                    WebsiteImage.ImageHeight,
                                                                    WebsiteImage.Timeout,
                                                                    WebsiteImage.Delay,
                                                                    WebsiteImage.EnableScripts,
                                                                    WebsiteImage.EnableJava,
                                                                    WebsiteImage.EnableActiveX,
                                                                    WebsiteImage.RefreshContinuously,
                                                                    WebsiteImage.RefreshRate)

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = WebsiteImageSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Add throws on a duplicate key, and the caller logs it.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                ' Objects follow the image order: data-server registration first, unchecked Add
                ' last.
                Case DP2010.Design.Shape.enumShapeType.[Object]

                    RuntimeShape = New SlideShowControl

                    Dim [Object] As New Design.Object(Pres, sh, "")
                    Dim ObjectSlideShow As New [Object](False, Pres.FullName,
                                                       sh,
                                                       [Object].DataConnectionID,
                                                       [Object].Column,
                                                       [Object].RowNumber,
                                                       [Object].ObjectColumnContains,
                                                       [Object].ObjectColumnContainsFolder,
                                                       [Object].ObjectColumnContainsExtension,
                                                       _DataServer.GetData(presentationprops.Name, [Object].DataConnectionID))

                    ' The per-connection refresh rate and slide properties are set before the
                    ' object is registered.
                    ObjectSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate([Object].DataConnectionID)
                    ObjectSlideShow.AutoRefresh = True
                    ObjectSlideShow.SlideProperties = slideprops
                    ObjectSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ObjectSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, [Object].DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, [Object].DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(ObjectSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = [Object].DataConnectionID Then
                                ObjectSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    ' Duplicate keys make this Add throw; the caller's Catch logs it.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                ' Meters follow the table pattern, with the Contains check before the data-server
                ' registration.
                Case DP2010.Design.Shape.enumShapeType.Meter

                    RuntimeShape = New SlideShowControl

                    Dim Meter As New Design.Meter(Pres, sh, "")
                    Dim MeterSlideShow As New Meter(False, Pres.FullName,
                                                       sh,
                                                       Meter.DataConnectionID,
                                                       Meter.Column,
                                                       Meter.RowNumber,
                                                       Meter.MinimumValue,
                                                       Meter.MaximumValue,
                                                       Meter.MeterSetProperty,
                                                       Meter.Multiplier,
                                                       Meter.SetCaption,
                                                       Meter.WidthMinimumValue,
                                                       Meter.WidthMaximumValue,
                                                       Meter.WidthMaximumSize,
                                                       Meter.WidthSetCaption,
                                                       Meter.HeightMinimumValue,
                                                       Meter.HeightMaximumValue,
                                                       Meter.HeightMaximumSize,
                                                       Meter.HeightSetCaption,
                                                       Meter.RotationMinimumValue,
                                                       Meter.RotationMaximumValue,
                                                       Meter.RotationMinimumRotation,
                                                       Meter.RotationMaximumRotation,
                                                       _DataServer.GetData(presentationprops.Name, Meter.DataConnectionID))

                    MeterSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Meter.DataConnectionID)
                    MeterSlideShow.AutoRefresh = True
                    MeterSlideShow.SlideProperties = slideprops
                    MeterSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = MeterSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Same Contains check as tables and textboxes.
                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Meter.DataConnectionID, SSSlide)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(MeterSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Meter.DataConnectionID Then
                                MeterSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Meter.DataConnectionID, RuntimeShape)

                ' Only pointers bound to row 1 are wrapped. For any other RowNumber the branch
                ' builds an empty SlideShowControl and registers nothing, so that pointer gets no
                ' runtime control.
                Case DP2010.Design.Shape.enumShapeType.Pointer
                    RuntimeShape = New SlideShowControl

                    Dim Pointer As New Design.Pointer(Pres, sh, "")

                    If Pointer.RowNumber = 1 Then

                        Dim PointerSlideShow As New Pointer(False, Pres.FullName,
                                                            sh,
                                                            Pointer.DataConnectionID,
                                                            Pointer.ColumnX,
                                                            Pointer.ColumnY,
                                                            Pointer.RowNumber,
                                                            Pointer.ScaleX,
                                                            Pointer.ScaleY,
                                                            Pointer.Rotation,
                                                            Pointer.FontColor,
                                                            Pointer.FillColor,
                                                            Pointer.Caption,
                                                            _DataServer.GetData(presentationprops.Name, Pointer.DataConnectionID))

                        ' Inside the row-1 branch the steps match the meter branch.
                        PointerSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Pointer.DataConnectionID)
                        PointerSlideShow.AutoRefresh = True
                        PointerSlideShow.SlideProperties = slideprops
                        PointerSlideShow.SlideShowWindow = _SlideShowWindow

                        RuntimeShape.PresentationName = Pres.FullName
                        RuntimeShape.ShapeType = Shape.ShapeType
                        RuntimeShape.Shape = PointerSlideShow
                        RuntimeShape.SlideNumber = sl.SlideNumber
                        RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                        If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                        If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Pointer.DataConnectionID, SSSlide)
                        If Not SeenSomethingScrolling Then
                            SeenSomethingScrolling = IsShapeScrolling(PointerSlideShow.DataConnectionID, slideprops)
                            If SeenSomethingScrolling Then
                                SlideIsScrolling = True
                            End If
                        End If

                        If SlideIsScrolling Then
                            If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                                If MasterScrollingConnection.ID = Pointer.DataConnectionID Then
                                    PointerSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                    _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                                End If
                            End If
                        End If

                        _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Pointer.DataConnectionID, RuntimeShape)
                    End If

                ' Audio shapes follow the image order: data-server registration first, then the
                ' scrolling test, unchecked Add last.
                Case DP2010.Design.Shape.enumShapeType.Audio
                    RuntimeShape = New SlideShowControl

                    Dim Audio As New Design.Audio(Pres, sh, "")

                    Dim AudioSlideShow As New Audio(False, Pres.FullName,
                                                        sh,
                                                        Audio.DataConnectionID,
                                                        Audio.Column,
                                                        Audio.RowNumber,
                                                        Audio.AudioColumnContains,
                                                        Audio.AudioColumnContainsFolder,
                                                        Audio.AudioColumnContainsExtension,
                                                        _DataServer.GetData(presentationprops.Name, Audio.DataConnectionID))

                    ' The runtime audio takes the connection's refresh rate like the other data
                    ' shapes.
                    AudioSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Audio.DataConnectionID)
                    AudioSlideShow.AutoRefresh = True
                    AudioSlideShow.SlideProperties = slideprops
                    AudioSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = AudioSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Audio.DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Audio.DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(AudioSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Audio.DataConnectionID Then
                                AudioSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    ' Added last; a duplicate key throws and is logged by the caller.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                ' Video shapes follow the same order as audio and image shapes.
                Case DP2010.Design.Shape.enumShapeType.Video
                    RuntimeShape = New SlideShowControl

                    Dim Video As New Design.Video(Pres, sh, "")

                    Dim VideoSlideShow As New Video(False, Pres.FullName,
                                                        sh,
                                                        Video.DataConnectionID,
                                                        Video.Column,
                                                        Video.RowNumber,
                                                        Video.VideoColumnContains,
                                                        Video.VideoColumnContainsFolder,
                                                        Video.VideoColumnContainsExtension,
                                                        _DataServer.GetData(presentationprops.Name, Video.DataConnectionID))

                    VideoSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Video.DataConnectionID)
                    VideoSlideShow.AutoRefresh = True
                    VideoSlideShow.SlideProperties = slideprops
                    VideoSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = VideoSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = Pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Video.DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Video.DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(VideoSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If

                    If SlideIsScrolling Then
                        If Not _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) Then
                            If MasterScrollingConnection.ID = Video.DataConnectionID Then
                                VideoSlideShow.FirstShapeOnSlideOfMasterScrollingConnection = True
                                _SlideFirstShapeOfMasterScrollingConnectionTaken(sl.SlideNumber) = True
                            End If
                        End If
                    End If

                    ' Added last without a Contains check.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
            End Select

        End Sub

        ''' <summary>
        ''' Handles a group shape as a whole. Only a group whose design type is Meter is wrapped;
        ''' any other group is left to the per-item pass in StartSlideShow. Unlike the single-shape
        ''' meter branch, it adds without a Contains check and does not pick a first shape for the
        ''' master scrolling connection.
        ''' </summary>
        Private Sub StartSlideShowGroup(ByVal pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal RuntimeShape As SlideShowControl, ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal presentationprops As DP2010.Presentation, ByVal slideprops As DP2010.Slide, ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SSSlide As SlideShowSlide, ByVal SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape, ByRef SeenSomethingScrolling As Boolean, ByRef SlideIsScrolling As Boolean)

            Dim Shape As New Design.Shape(pres, sh, "")

            Select Case (Shape.ShapeType())

                Case DP2010.Design.Shape.enumShapeType.Meter

                    RuntimeShape = New SlideShowControl

                    Dim Meter As New Design.Meter(pres, sh, "")
                    Dim MeterSlideShow As New Meter(False, pres.FullName, sh,
                                                        Meter.DataConnectionID,
                                                        Meter.Column,
                                                        Meter.RowNumber,
                                                        Meter.MinimumValue,
                                                        Meter.MaximumValue,
                                                        Meter.MeterSetProperty,
                                                        Meter.Multiplier,
                                                        Meter.SetCaption,
                                                        Meter.WidthMinimumValue,
                                                        Meter.WidthMaximumValue,
                                                        Meter.WidthMaximumSize,
                                                        Meter.WidthSetCaption,
                                                        Meter.HeightMinimumValue,
                                                        Meter.HeightMaximumValue,
                                                        Meter.HeightMaximumSize,
                                                        Meter.HeightSetCaption,
                                                        Meter.RotationMinimumValue,
                                                        Meter.RotationMaximumValue,
                                                        Meter.RotationMinimumRotation,
                                                        Meter.RotationMaximumRotation,
                                                        _DataServer.GetData(presentationprops.Name, Meter.DataConnectionID))

                    MeterSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Meter.DataConnectionID)
                    MeterSlideShow.AutoRefresh = True
                    MeterSlideShow.SlideProperties = slideprops
                    MeterSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = MeterSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    ' The key uses the group's own Id, so items inside the group get separate keys
                    ' when the caller wraps them individually.
                    RuntimeShape.Key = pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Added before the data-server registration; a duplicate key throws here,
                    ' before any registration happens.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                    ' Same slide-attachment rule and scrolling test as single shapes.
                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Meter.DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Meter.DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(MeterSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Wraps master shapes, which appear on every slide; only clocks, textboxes, tables and
        ''' images are handled. They take SlideNumber -1, which never equals a show position, so
        ''' _tmrScroller never steps them and SlideShowNextSlide sets them not alive. They get no
        ''' SlideProperties or refresh rate and are never attached to a SlideShowSlide, since there
        ''' is no single slide to take these from.
        ''' </summary>
        Private Sub StartSlideShowSlideMasterShape(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow, ByVal RuntimeShape As SlideShowControl, ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal presentationprops As DP2010.Presentation, ByVal SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape)

            Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = Wn.Presentation
            Dim Shape As New Design.Shape(Pres, sh, "")

            Select Case (Shape.ShapeType())

                Case DP2010.Design.Shape.enumShapeType.Clock

                    RuntimeShape = New SlideShowControl
                    Dim Clock As New Design.Clock(Pres, sh, "")
                    Dim ClockSlideShow As New Clock(False, sh, Clock.FormatCode, Clock.CustomFormat, Clock.ConvertToTimeZone, Clock.TimeZone)
                    ClockSlideShow.AutoRefresh = True
                    ClockSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ClockSlideShow
                    ' -1 keeps master keys apart from slide keys, e.g. "Deck.pptx | -1 | 5".
                    RuntimeShape.SlideNumber = -1
                    RuntimeShape.Key = Pres.FullName & " | " & RuntimeShape.SlideNumber & " | " & sh.Id

                    ' Add throws on a duplicate key; the caller's Try around the master loop then
                    ' ends the master pass.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                ' Master textboxes use the same constructor arguments as slide textboxes, with the
                ' data table fetched inline.
                Case DP2010.Design.Shape.enumShapeType.Textbox

                    RuntimeShape = New SlideShowControl

                    Dim Textbox As New Design.Textbox(Pres, sh, "")
                    Dim TextboxSlideShow As New Textbox(False, sh, Textbox.DataConnectionID, Textbox.Column, Textbox.RowNumber, Textbox.NoRowText, Textbox.EmptyText, Textbox.PrefixText, Textbox.SuffixText, Textbox.Alternate, Textbox.AlternateInterval, Textbox.LimitTextLength, Textbox.LimitTextMaximumLength, Textbox.AutoAdjustFontSize, Textbox.DynamicFontSizeMinimumCharacters, Textbox.DynamicFontSizeMaximumCharacters, Textbox.DynamicFontSizeMinimumFont, Textbox.DynamicFontSizeMaximumFont, Textbox.IsTicker, Textbox.TickerDuration, Textbox.TickerDirection, Textbox.TickerRepeatText, Textbox.Formatting, Textbox.Rules, _DataServer.GetData(presentationprops.Name, Textbox.DataConnectionID), Textbox.PlayNotification, Textbox.NotificationSound, Textbox.UseVoiceQueueNumbers, Textbox.UseTextToSpeech, Textbox.VoiceName, Textbox.VoiceText, Textbox.VoiceSayValue, Textbox.VoicePrefix, Textbox.VoiceSuffix)
                    TextboxSlideShow.AutoRefresh = True
                    TextboxSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = TextboxSlideShow
                    RuntimeShape.SlideNumber = -1
                    RuntimeShape.Key = Pres.FullName & " | " & RuntimeShape.SlideNumber & " | " & sh.Id

                    ' Same ticker setup as on slides, including the jump back to position 1.
                    If Textbox.IsTicker Then
                        Textbox.TickerInitialLeft = sh.Left
                        TextboxSlideShow.Apply()
                        TextboxSlideShow.SetTicker()
                        Wn.View.GotoSlide(1, MsoTriState.msoTrue)
                    End If
                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    ' Registered on the data server, but no slide is attached because master
                    ' shapes belong to none.
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Textbox.DataConnectionID, RuntimeShape)

                ' Master tables get the update control passed in by StartSlideShow, which is
                ' Nothing there because the master pass runs before any slide's helper textbox
                ' exists.
                Case DP2010.Design.Shape.enumShapeType.Table

                    RuntimeShape = New SlideShowControl

                    Dim Table As New Design.Table(Pres, sh, "")
                    Dim TableSlideShow As New Table(False,
                                                      sh,
                                                      Table.DataConnectionID,
                                                      Table.CopyColumnNameInFirstRow,
                                                      Table.AdjustNumberOfRows,
                                                      Table.AdjustNumberOfColumns,
                                                      Table.StartFillingRowsAt,
                                                      Table.StartFillingColumnsAt,
                                                      Table.SpecialRowSelection,
                                                      Table.RowSelectionStartPosition,
                                                      Table.RowSelectionNumberOfRows,
                                                      Table.SpecialColumnSelection,
                                                      Table.ColumnSelection,
                                                      Table.TableFormatLayout,
                                                      Table.TableRulesLayout,
                                                      _DataServer.GetData(presentationprops.Name, Table.DataConnectionID))

                    ' Only AutoRefresh, window and update control are set before Bind; there is no
                    ' slide refresh rate for a master shape.
                    TableSlideShow.AutoRefresh = True
                    TableSlideShow.SlideShowWindow = _SlideShowWindow
                    TableSlideShow.SlideUpdateControl = SlideUpdateControl
                    TableSlideShow.Bind()

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = TableSlideShow
                    RuntimeShape.SlideNumber = -1
                    RuntimeShape.Key = Pres.FullName & " | " & RuntimeShape.SlideNumber & " | " & sh.Id

                    If Not _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Table.DataConnectionID, RuntimeShape)

                ' Master images are registered on the data server before being added to the
                ' collection.
                Case DP2010.Design.Shape.enumShapeType.Image

                    RuntimeShape = New SlideShowControl

                    Dim Image As New Design.Image(Pres, sh, "")
                    Dim ImageSlideShow As New Image(False, Pres.FullName,
                                                        sh,
                                                        Image.DataConnectionID,
                                                        Image.Column,
                                                        Image.RowNumber,
                                                        Image.ImageColumnContains,
                                                        Image.ImageColumnContainsFolder,
                                                        Image.ImageColumnContainsExtension,
                                                        Image.ResizeAfterUpdate,
                                                        _DataServer.GetData(presentationprops.Name, Image.DataConnectionID),
                                                        Image.PlayNotification,
                                                        Image.NotificationSound)

                    ImageSlideShow.AutoRefresh = True
                    ImageSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = Pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = ImageSlideShow
                    RuntimeShape.SlideNumber = -1
                    RuntimeShape.Key = Pres.FullName & " | " & RuntimeShape.SlideNumber & " | " & sh.Id

                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Image.DataConnectionID, RuntimeShape)
                    ' Add throws on a duplicate key after the data-server registration above.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)
            End Select

        End Sub

        ''' <summary>
        ''' Wraps a group meter for a given slide using the same steps as StartSlideShowGroup: the
        ''' slide's refresh rate and properties, a key built from the slide number and the group Id,
        ''' the slide-attachment rule and the scrolling test.
        ''' </summary>
        Private Sub StartSlideShowSlideMasterGroup(ByVal pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal RuntimeShape As SlideShowControl, ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal presentationprops As DP2010.Presentation, ByVal slideprops As DP2010.Slide, ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SSSlide As SlideShowSlide, ByVal SlideUpdateControl As Microsoft.Office.Interop.PowerPoint.Shape, ByRef SeenSomethingScrolling As Boolean, ByRef SlideIsScrolling As Boolean)

            Dim Shape As New Design.Shape(pres, sh, "")

            Select Case (Shape.ShapeType())

                Case DP2010.Design.Shape.enumShapeType.Meter

                    RuntimeShape = New SlideShowControl

                    Dim Meter As New Design.Meter(pres, sh, "")
                    Dim MeterSlideShow As New Meter(False, pres.FullName, sh,
                                                        Meter.DataConnectionID,
                                                        Meter.Column,
                                                        Meter.RowNumber,
                                                        Meter.MinimumValue,
                                                        Meter.MaximumValue,
                                                        Meter.MeterSetProperty,
                                                        Meter.Multiplier,
                                                        Meter.SetCaption,
                                                        Meter.WidthMinimumValue,
                                                        Meter.WidthMaximumValue,
                                                        Meter.WidthMaximumSize,
                                                        Meter.WidthSetCaption,
                                                        Meter.HeightMinimumValue,
                                                        Meter.HeightMaximumValue,
                                                        Meter.HeightMaximumSize,
                                                        Meter.HeightSetCaption,
                                                        Meter.RotationMinimumValue,
                                                        Meter.RotationMaximumValue,
                                                        Meter.RotationMinimumRotation,
                                                        Meter.RotationMaximumRotation,
                                                        _DataServer.GetData(presentationprops.Name, Meter.DataConnectionID))

                    MeterSlideShow.AutoRefreshRate = SSSlide.DataConnectionRefreshRate(Meter.DataConnectionID)
                    MeterSlideShow.AutoRefresh = True
                    MeterSlideShow.SlideProperties = slideprops
                    MeterSlideShow.SlideShowWindow = _SlideShowWindow

                    RuntimeShape.PresentationName = pres.FullName
                    RuntimeShape.ShapeType = Shape.ShapeType
                    RuntimeShape.Shape = MeterSlideShow
                    RuntimeShape.SlideNumber = sl.SlideNumber
                    RuntimeShape.Key = pres.FullName & " | " & sl.SlideNumber & " | " & sh.Id

                    ' Added before registration; a duplicate key throws here.
                    _SlideShowControls.Add(RuntimeShape, RuntimeShape.Key)

                    If slideprops.HideWhenNoDataAll Or slideprops.HideWhenNoDataThisConnection Or slideprops.ShowWhenNoDataThisConnection Then _DataServer.AddConnectionRuntimeSlide(presentationprops.Name, Meter.DataConnectionID, SSSlide)
                    _DataServer.AddConnectionRuntimeShape(presentationprops.Name, Meter.DataConnectionID, RuntimeShape)
                    If Not SeenSomethingScrolling Then
                        SeenSomethingScrolling = IsShapeScrolling(MeterSlideShow.DataConnectionID, slideprops)
                        If SeenSomethingScrolling Then
                            SlideIsScrolling = True
                        End If
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Tears down the show for one presentation in separate steps (timers, runtime controls,
        ''' slide visibility, update controls, evaluation marks, saved flag and cleanup worker),
        ''' each in its own Try, so a failure is logged with its letter and later steps still run.
        ''' Nothing happens when Pres is Nothing. Only controls whose PresentationName equals
        ''' Pres.FullName are detached; controls of other presentations stay in _SlideShowControls.
        ''' </summary>
        Public Sub StopSlideShow(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
            Try
                LogMessageToFile("StopSlideShow initiated")
                If Not Pres Is Nothing Then

                    ' -1 means the control has no connection to detach; clocks and website images
                    ' keep this value.
                    Dim ConnectionID As Double = -1
                    LogMessageToFile("StopSlideShow stopping timers")

                    Try
                        ' Each timer is stopped and set to Nothing. The Elapsed handlers re-arm
                        ' only when their field is not Nothing, so a handler that reaches its
                        ' Finally after this point does not restart its timer.
                        If Not _tmrScroller Is Nothing Then
                            _tmrScroller.Stop()
                            _tmrScroller = Nothing
                        End If

                        If Not _tmrCheck Is Nothing Then
                            _tmrCheck.Stop()
                            _tmrCheck = Nothing
                        End If


                        If Not _tmrAudioQueue Is Nothing Then
                            ' Dropped before the timer stops; the audio handler drains the queue
                            ' only when it is not Nothing.
                            AudioQueue = Nothing
                            _tmrAudioQueue.Stop()
                            _tmrAudioQueue = Nothing
                        End If

                        If Not _tmrRefreshLinkedObjects Is Nothing Then
                            _tmrRefreshLinkedObjects.Stop()
                            _tmrRefreshLinkedObjects = Nothing
                        End If

                        If Not _tmrEvaluationCopy Is Nothing Then
                            _tmrEvaluationCopy.Stop()
                            _tmrEvaluationCopy = Nothing
                        End If


                    Catch e As Exception
                        LogMessageToFile("Error while stopping slide show (a): " & e.Message)
                    End Try

                    Try
                        LogMessageToFile("StopSlideShow stopping dataserver")
                        If Not _DataServer Is Nothing Then

                            ' Turns off the data server's auto refresh for this presentation,
                            ' keyed by FullName.
                            _DataServer.AutoRefresh(Pres.FullName) = False
                            Dim RuntimeShape As SlideShowControl

                            ' For each control of this presentation: auto refresh off, Alive off,
                            ' charts and graphs disposed, and the connection ID noted for the
                            ' detach below.
                            For Each RuntimeShape In _SlideShowControls
                                ConnectionID = -1
                                If (Pres.FullName = RuntimeShape.PresentationName) Then
                                    Select Case (RuntimeShape.ShapeType())
                                        Case DP2010.Design.Shape.enumShapeType.Clock
                                            Dim Clock As Clock = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Clock.Shape
                                            ' Clocks have no connection, so only their auto
                                            ' refresh is turned off.
                                            Clock.AutoRefresh = False
                                        Case DP2010.Design.Shape.enumShapeType.Textbox
                                            Dim Textbox As Textbox = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Textbox.Shape
                                            Textbox.AutoRefresh = False
                                            Textbox.Alive = False

                                            ConnectionID = Textbox.DataConnectionID
                                            ' A ticker is moved back to the Left recorded at
                                            ' startup, read through a new Design.Textbox on the
                                            ' same shape.
                                            If Textbox.IsTicker Then
                                                Dim Textb As Textbox
                                                Dim Text As New Design.Textbox(Pres, Textbox.Shape, "")
                                                ' With more than one repetition, a fresh runtime
                                                ' Textbox is built from the stored design settings
                                                ' and the current data and applied once, before Left
                                                ' is reset.
                                                If Text.TickerRepeatText > 1 Then
                                                    Textb = New Textbox(False, Textbox.Shape, Text.DataConnectionID, Text.Column, Text.RowNumber, Text.NoRowText, Text.EmptyText, Text.PrefixText, Text.SuffixText, Text.Alternate, Text.AlternateInterval, Text.LimitTextLength, Text.LimitTextMaximumLength, Text.AutoAdjustFontSize, Text.DynamicFontSizeMinimumCharacters, Text.DynamicFontSizeMaximumCharacters, Text.DynamicFontSizeMinimumFont, Text.DynamicFontSizeMaximumFont, Text.IsTicker, Text.TickerDuration, Text.TickerDirection, Text.TickerRepeatText, Text.Formatting, Text.Rules, _DataServer.GetData(Pres.FullName, Text.DataConnectionID), Text.PlayNotification, Text.NotificationSound, Text.UseVoiceQueueNumbers, Text.UseTextToSpeech, Text.VoiceName, Text.VoiceText, Text.VoiceSayValue, Text.VoicePrefix, Text.VoiceSuffix)
                                                    Textb.Apply()
                                                End If
                                                Textbox.Shape.Left = Text.TickerInitialLeft
                                            End If
                                        Case DP2010.Design.Shape.enumShapeType.Table
                                            Dim Table As Table = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Table.Shape
                                            Table.AutoRefresh = False
                                            Table.Alive = False
                                            ConnectionID = Table.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Chart
                                            Dim Chart As Chart = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Chart.Shape
                                            Chart.AutoRefresh = False
                                            Chart.Alive = False
                                            ' Charts and graphs are disposed here after being
                                            ' switched off; the other types are only switched off.
                                            Chart.Dispose()
                                            ConnectionID = Chart.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Graph
                                            Dim Graph As Graph = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Graph.Shape
                                            Graph.AutoRefresh = False
                                            Graph.Alive = False
                                            Graph.Dispose()
                                            ConnectionID = Graph.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Image
                                            Dim Image As Image = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Image.Shape
                                            Image.AutoRefresh = False
                                            Image.Alive = False
                                            ConnectionID = Image.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.WebsiteImage
                                            Dim WebsiteImage As WebsiteImage = RuntimeShape.Shape
                                            ' Website images have no connection, so ConnectionID
                                            ' stays -1 and no detach is made.
                                            WebsiteImage.Alive = False
                                        Case DP2010.Design.Shape.enumShapeType.[Object]
                                            Dim [Object] As [Object] = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = [Object].Shape
                                            [Object].AutoRefresh = False
                                            [Object].Alive = False
                                            ConnectionID = [Object].DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Meter
                                            Dim Meter As Meter = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Meter.Shape
                                            Meter.AutoRefresh = False
                                            Meter.Alive = False
                                            ConnectionID = Meter.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Pointer
                                            Dim Pointer As Pointer = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Pointer.Shape
                                            Pointer.AutoRefresh = False
                                            Pointer.Alive = False
                                            ConnectionID = Pointer.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Audio
                                            Dim Audio As Audio = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Audio.Shape
                                            Audio.AutoRefresh = False
                                            Audio.Alive = False
                                            ConnectionID = Audio.DataConnectionID
                                        Case DP2010.Design.Shape.enumShapeType.Video
                                            Dim Video As Video = RuntimeShape.Shape
                                            Dim Shape As Microsoft.Office.Interop.PowerPoint.Shape = Video.Shape
                                            Video.AutoRefresh = False
                                            Video.Alive = False
                                            ConnectionID = Video.DataConnectionID
                                    End Select
                                    ' The control is removed from the collection by key and, when
                                    ' it has a connection, detached from it on the data server by
                                    ' the same key.
                                    If _SlideShowControls.Contains(RuntimeShape.Key) Then _SlideShowControls.Remove(RuntimeShape.Key)
                                    If ConnectionID <> -1 Then _DataServer.RemoveConnectionRuntimeShape(Pres.FullName, ConnectionID, RuntimeShape.Key)
                                End If
                            Next
                        End If
                    Catch e As Exception
                        LogMessageToFile("Error while stopping slide show (b): " & e.Message)
                    End Try

                    Try
                        LogMessageToFile("StopSlideShow resetting slide visibility ")
                        ' Hidden is written only where it differs from the startup value, so
                        ' slides hidden by data become visible again and slides hidden by the
                        ' author stay hidden.
                        If Not _SlidesVisible Is Nothing Then
                            Dim Slide As Microsoft.Office.Interop.PowerPoint.Slide
                            For Each Slide In Pres.Slides
                                If Slide.SlideShowTransition.Hidden <> Not _SlidesVisible(CStr(Slide.SlideIndex)) Then
                                    Slide.SlideShowTransition.Hidden = CInt(Not _SlidesVisible(CStr(Slide.SlideIndex)))
                                End If
                            Next
                        End If

                    Catch ex As Exception
                        LogMessageToFile("Error while stopping slide show (c): " & ex.Message)
                    End Try

                    Try
                        LogMessageToFile("StopSlideShow removing update controllers ")
                        ' Deletes the tagged helper textbox that AddSlideUpdateControl put on each
                        ' slide.
                        For Each Slide As Microsoft.Office.Interop.PowerPoint.Slide In Pres.Slides
                            RemoveSlideUpdateControl(Slide)
                        Next
                    Catch ex As Exception
                        LogMessageToFile("Error while stopping slide show (d): " & ex.Message)
                    End Try

                    Try
                        ' Marks are removed only if the evaluation timer actually created them.
                        If _EvaluationShapesCreated Then
                            RemoveEvaluationShapes(Pres)
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Error while stopping slide show (e): " & ex.Message)
                    End Try

                    Try
                        LogMessageToFile("StopSlideShow handle save ")
                        ' Marking the presentation saved keeps PowerPoint from treating the helper
                        ' textboxes and Hidden changes as unsaved edits. This is done when the
                        ' product may exit unsaved presentations, or when the file had no unsaved
                        ' changes at start; otherwise the saved flag is left as it is.
                        If _ProductCapabilities_CanExitUnsavedPresentations = True Then
                            LogMessageToFile("Save correction to presentation. ")
                            Pres.Saved = MsoTriState.msoCTrue
                        ElseIf _PresentationSaved Then
                            LogMessageToFile("Save correction to presentation. ")
                            Pres.Saved = MsoTriState.msoCTrue
                        End If

                        Try
                            If Not _bgwCleanUpFiles Is Nothing Then
                                ' CancelAsync throws InvalidOperationException on a worker without
                                ' cancellation support, so it is called only when
                                ' WorkerSupportsCancellation is set.
                                If _bgwCleanUpFiles.WorkerSupportsCancellation Then
                                    LogMessageToFile("Cancel background worker ")
                                    _bgwCleanUpFiles.CancelAsync()
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        LogMessageToFile("Error while stopping slide show (f): " & ex.Message)
                    End Try
                End If
                ' Logged whenever no exception escaped the inner blocks, also when Pres was
                ' Nothing.
                LogMessageToFile("StopSlideShow completely done! ")

            Catch e As Exception
                LogMessageToFile("Error while stopping slide show: " & e.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Runs on each slide change. It resets the overtime counter, sets each control's Alive to
        ''' whether its SlideNumber equals the new show position, then asks the data server to
        ''' randomize this presentation's data. Clocks are not touched, and tickers are always set
        ''' to not alive. Errors in either part are swallowed without logging.
        ''' </summary>
        Public Sub SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
            Dim SlideNumber As Double

            Try
                ' The position after the change; each control's SlideNumber is compared against
                ' it.
                SlideNumber = Wn.View.CurrentShowPosition
                LogMessageToFile("Slide Show Next Slide event: " & SlideNumber)
                Dim RuntimeShape As SlideShowControl
                ' _tmrCheck counts from zero again for the new slide.
                _SlideElapsedTime = 0
                Try
                    For Each RuntimeShape In _SlideShowControls
                        Select Case (RuntimeShape.ShapeType())
                            Case DP2010.Design.Shape.enumShapeType.Textbox
                                Dim Textbox As Textbox = RuntimeShape.Shape
                                ' Example: on position 4 a textbox with SlideNumber 4 becomes
                                ' alive, while one on slide 3 or a master textbox with -1 is set
                                ' not alive.
                                Textbox.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                                ' Tickers are switched off whichever slide they are on.
                                If Textbox.IsTicker Then
                                    '+++ 20140212 do not scroll
                                    Textbox.Alive = False
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Table
                                Dim Table As Table = RuntimeShape.Shape
                                Table.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Chart
                                Dim Chart As Chart = RuntimeShape.Shape
                                Chart.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Graph
                                Dim Graph As Graph = RuntimeShape.Shape
                                Graph.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Image
                                Dim Image As Image = RuntimeShape.Shape
                                Image.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.WebsiteImage
                                Dim WebsiteImage As WebsiteImage = RuntimeShape.Shape
                                WebsiteImage.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.[Object]
                                Dim [Object] As [Object] = RuntimeShape.Shape
                                [Object].Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Meter
                                Dim Meter As Meter = RuntimeShape.Shape
                                Meter.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Pointer
                                Dim Pointer As Pointer = RuntimeShape.Shape
                                Pointer.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Audio
                                Dim Audio As Audio = RuntimeShape.Shape
                                Audio.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                            Case DP2010.Design.Shape.enumShapeType.Video
                                Dim Video As Video = RuntimeShape.Shape
                                Video.Alive = (RuntimeShape.SlideNumber = SlideNumber)
                        End Select
                    Next
                Catch ex As Exception
                End Try

            Catch ex As Exception
            End Try

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            ' randomize data
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            Try
                ' Randomize runs on every slide change, even when updating the controls above
                ' failed.
                If _DataServer IsNot Nothing Then
                    _DataServer.Randomize(Wn.Presentation.FullName)
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Scans the slide's data connections for the given ID and returns True as soon as a
        ''' matching entry has ScrollEnabled; no match, or only matches with scrolling off, gives
        ''' False. Example: with connection 1 scroll off and connection 2 scroll on, ID 2 gives
        ''' True, while ID 1 and ID 5 give False.
        ''' </summary>
        Private Function IsShapeScrolling(ByVal DataConnectionID As Double, ByVal SlideProps As DP2010.Slide) As Boolean
            Dim SlideDataConnection As Design.SlideDataConnection
            For Each SlideDataConnection In SlideProps.SlideDataConnections
                If DataConnectionID = SlideDataConnection.ID Then
                    If SlideDataConnection.ScrollEnabled Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Runs every second on the UI thread. It advances every runtime shape on the current show
        ''' position by one record. Images on the slide all advance in a first pass, before any
        ''' other shape type. Clocks and website images are never stepped. An error in one shape's
        ''' step is logged, and the other shapes on the slide still advance.
        ''' </summary>
        Private Sub _tmrScroller_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _tmrScroller.Tick
            Try
                ' Read once per tick, so both passes compare against the same position even if the
                ' show moves during the loop.
                Dim CurrentSlide As Integer = _SlideShowWindow.View.CurrentShowPosition
                Dim RuntimeShape As SlideShowControl
                For Each RuntimeShape In _SlideShowControls
                    ' Master controls with SlideNumber -1 never match a show position.
                    If RuntimeShape.SlideNumber = CurrentSlide Then
                        Select Case (RuntimeShape.ShapeType())
                            Case DP2010.Design.Shape.enumShapeType.Image
                                Try
                                ' A new ScrollRuntimeShape per control with only its image field
                                ' set, so Start calls the image's ScrollNext.
                                With New ScrollRuntimeShape
                                    .RunTimeShapeImage = RuntimeShape.Shape
                                    .Start()

                                End With
                                Catch ex As Exception
                                    LogMessageToFile("Error while scrolling shape: " & ex.Message)
                                End Try
                        End Select
                    End If
                Next

                ' Second pass over the same collection; image controls match no Case here, so they
                ' are not stepped twice.
                For Each RuntimeShape In _SlideShowControls
                    If RuntimeShape.SlideNumber = CurrentSlide Then
                        ' Per-control Try, so a failing step is logged and the loop continues with
                        ' the next control.
                        Try
                        Select Case (RuntimeShape.ShapeType())

                            Case DP2010.Design.Shape.enumShapeType.Textbox
                                With New ScrollRuntimeShape
                                    .RunTimeShapeTextbox = RuntimeShape.Shape

                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Table
                                With New ScrollRuntimeShape
                                    .RunTimeShapeTable = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Chart
                                With New ScrollRuntimeShape
                                    .RunTimeShapeChart = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Graph
                                With New ScrollRuntimeShape
                                    .RunTimeShapeGraph = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.[Object]
                                With New ScrollRuntimeShape
                                    .RunTimeShapeObject = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Meter
                                With New ScrollRuntimeShape
                                    .RunTimeShapeMeter = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Pointer
                                With New ScrollRuntimeShape
                                    .RunTimeShapePointer = RuntimeShape.Shape

                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Audio
                                With New ScrollRuntimeShape
                                    .RunTimeShapeAudio = RuntimeShape.Shape
                                    .Start()
                                End With
                            Case DP2010.Design.Shape.enumShapeType.Video
                                With New ScrollRuntimeShape
                                    .RunTimeShapeVideo = RuntimeShape.Shape
                                    .Start()
                                End With
                        End Select
                        Catch ex As Exception
                            LogMessageToFile("Error while scrolling shape: " & ex.Message)
                        End Try
                    End If


                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Ensures each slide has exactly one helper textbox: any tagged one left from an earlier
        ''' show is deleted first, then a 50 x 50 point textbox is added at top 0, 100 points beyond
        ''' the window width. The returned shape is passed to tables, charts and graphs as their
        ''' SlideUpdateControl, and the tag lets RemoveSlideUpdateControl find it when the show
        ''' stops.
        ''' </summary>
        Private Function AddSlideUpdateControl(ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide) As Microsoft.Office.Interop.PowerPoint.Shape
            RemoveSlideUpdateControl(sl)
            Dim UpdateControl As Microsoft.Office.Interop.PowerPoint.Shape = sl.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, _SlideShowWindow.Width + 100, 0, 50, 50)
            ' The tag, with value "1", is what marks this shape as the helper textbox for
            ' RemoveSlideUpdateControl.
            UpdateControl.Tags.Add("PRESENTATIONPOINT DATAPOINT SLIDEUPDATECONTROL", "1")
            Return UpdateControl
        End Function

        ''' <summary>
        ''' Deletes every shape on the slide that carries the update-control tag; a slide without
        ''' one is left unchanged.
        ''' </summary>
        Private Sub RemoveSlideUpdateControl(ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide)
            For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                If TagExists(sh, "PRESENTATIONPOINT DATAPOINT SLIDEUPDATECONTROL") Then
                    sh.Delete()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks the shape's tags by 1-based index and compares each name with the upper-cased
        ''' search name; PowerPoint keeps tag names in upper case, so callers may pass the name in
        ''' any case. A shape without tags gives False.
        ''' </summary>
        Private Function TagExists(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal TagName As String) As Boolean
            For i As Integer = 1 To shape.Tags.Count
                If shape.Tags.Name(i) = TagName.ToUpper Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Holds one runtime control in the field of its type and steps it once; the caller sets
        ''' exactly one field. Start checks the fields in declared order and calls ScrollNext on the
        ''' first one that is not Nothing, so with no field set it does nothing.
        ''' </summary>
        Friend Class ScrollRuntimeShape
            Friend RunTimeShapeTextbox As Textbox
            Friend RunTimeShapeTable As Table
            Friend RunTimeShapeChart As Chart
            Friend RunTimeShapeGraph As Graph
            Friend RunTimeShapeImage As Image
            Friend RunTimeShapeObject As [Object]
            Friend RunTimeShapeMeter As Meter
            Friend RunTimeShapePointer As Pointer
            Friend RunTimeShapeAudio As Audio
            Friend RunTimeShapeVideo As Video


            ''' <summary>
            ''' The If/ElseIf chain means only one ScrollNext runs per call, even if more than one
            ''' field were set.
            ''' </summary>
            Friend Sub Start()
                If RunTimeShapeTextbox IsNot Nothing Then
                    RunTimeShapeTextbox.ScrollNext()
                ElseIf RunTimeShapeTable IsNot Nothing Then
                    RunTimeShapeTable.ScrollNext()
                ElseIf RunTimeShapeChart IsNot Nothing Then
                    RunTimeShapeChart.ScrollNext()
                ElseIf RunTimeShapeGraph IsNot Nothing Then
                    RunTimeShapeGraph.ScrollNext()
                ElseIf RunTimeShapeImage IsNot Nothing Then
                    RunTimeShapeImage.ScrollNext()
                ElseIf RunTimeShapeObject IsNot Nothing Then
                    RunTimeShapeObject.ScrollNext()
                ElseIf RunTimeShapeMeter IsNot Nothing Then
                    RunTimeShapeMeter.ScrollNext()
                ElseIf RunTimeShapePointer IsNot Nothing Then
                    RunTimeShapePointer.ScrollNext()
                ElseIf RunTimeShapeAudio IsNot Nothing Then
                    RunTimeShapeAudio.ScrollNext()
                ElseIf RunTimeShapeVideo IsNot Nothing Then
                    RunTimeShapeVideo.ScrollNext()
                End If
            End Sub

        End Class


        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '++++++++++++++++++++++++        Refresh update all links         +++++++++++++++++++++++++++++++++++++++++++++
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Public Class UpdateAllLinks
            ''' <summary>
            ''' Presentation whose links are refreshed; it is set before Start is called, either on
            ''' a new thread at startup or directly from _tmrRefreshLinkedObjects.
            ''' </summary>
            Friend Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
            ''' <summary>
            ''' Receives _SlideShowControls from both callers.
            ''' </summary>
            Friend ShapesCollection As Collection

            ''' <summary>
            ''' Refreshes all links with Presentation.UpdateLinks, then updates each linked picture
            ''' one by one, including placeholders that contain a linked picture. Errors are nested:
            ''' a failing shape skips only that shape, a failing slide only that slide, and only a
            ''' failure of UpdateLinks or of the logging is written to the log.
            ''' </summary>
            Friend Sub Start()
                Try
                    LogMessageToFile("Updating links")

                    Presentation.UpdateLinks()

                    Try
                        Dim Slide As Microsoft.Office.Interop.PowerPoint.Slide
                        'for each slide update all linked pictures
                        For Each Slide In Presentation.Slides
                            Try
                                For Each sh2 As Microsoft.Office.Interop.PowerPoint.Shape In Slide.Shapes
                                    Try
                                        If sh2.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                                            sh2.LinkFormat.Update()
                                        End If
                                        ' A placeholder holding a linked picture reports
                                        ' msoPlaceholder as its type, so its contained type is
                                        ' checked separately.
                                        If sh2.Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
                                            If sh2.PlaceholderFormat.ContainedType = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                                                sh2.LinkFormat.Update()

                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    LogMessageToFile("Error while refreshing linked objects: " & ex.Message)
                End Try

            End Sub

        End Class

        ''' <summary>
        ''' Runs UpdateAllLinks synchronously on the timer's thread-pool thread, only while the show
        ''' window and its presentation exist. The one-shot timer is re-armed in Finally, so the
        ''' interval counts from the end of each update.
        ''' </summary>
        Private Sub _tmrRefreshLinkedObjects_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefreshLinkedObjects.Elapsed
            Try
                If Not _SlideShowWindow Is Nothing Then
                    If Not _SlideShowWindow.Presentation Is Nothing Then
                        With New UpdateAllLinks
                            .Presentation = _SlideShowWindow.Presentation
                            .ShapesCollection = _SlideShowControls
                            .Start()
                        End With
                    End If
                End If
            Catch ex As Exception
                LogMessageToFile("Error while refreshing linked objects: " & ex.Message)
            Finally
                ' The field is Nothing after StopSlideShow, which ends the cycle.
                If Not _tmrRefreshLinkedObjects Is Nothing Then
                    _tmrRefreshLinkedObjects.Start()
                End If
            End Try
        End Sub

#Region "EvaluationCopy"
        ''' <summary>
        ''' The first call adds the evaluation marks to the presentation; each later call moves and
        ''' recolours every tagged mark on the slide at the current show position. Finally sets the
        ''' interval to 30000 ms after the first 300000 ms wait and re-arms the timer.
        ''' </summary>
        Private Sub _tmrEvaluationCopy_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrEvaluationCopy.Elapsed
            Try
                ' A Static local in an instance method keeps its value per Slideshow instance
                ' across calls, so the marks are added only once per instance.
                Static StartTimer As Boolean = True
                If StartTimer Then
                    AddEvaluationShapes(_SlideShowWindow.Presentation, "Evaluation copy", False)
                    _EvaluationShapesCreated = True
                    StartTimer = False
                Else
                    If Not _SlideShowWindow Is Nothing Then
                        If Not _SlideShowWindow.Presentation Is Nothing Then

                            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                            '+++++++++++++++++++++++++ randomize position of watermark or logo! +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                            Dim Slide As Microsoft.Office.Interop.PowerPoint.Slide = _SlideShowWindow.Presentation.Slides(_SlideShowWindow.View.CurrentShowPosition)
                            If Not Slide Is Nothing Then
                                For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In Slide.Shapes
                                    For l As Integer = 1 To sh.Tags.Count
                                        If sh.Tags.Name(l) = "PRESENTATIONPOINT DATAPOINT EVALUATIONSHAPE" Then
                                            ' Randomize reseeds Rnd from the system timer before
                                            ' each mark is placed.
                                            Randomize()
                                            ' The mark is hidden while it is moved and recoloured,
                                            ' then shown again.
                                            sh.Visible = MsoTriState.msoFalse
                                            ' Example: a slide height of 540 and a mark height of
                                            ' 40 give Int(500 * Rnd() + 1), a Top from 1 to 500;
                                            ' Left is computed the same way from the widths.
                                            sh.Top = Int((_SlideShowWindow.Presentation.PageSetup.SlideHeight - sh.Height) * Rnd() + 1)
                                            sh.Left = Int((_SlideShowWindow.Presentation.PageSetup.SlideWidth - sh.Width) * Rnd() + 1)
                                            sh.TextFrame.TextRange.Font.Color.RGB = RGB(CInt((255) * Rnd() + 1), CInt((255) * Rnd() + 1), CInt((255) * Rnd() + 1))
                                            sh.Visible = MsoTriState.msoCTrue
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            Finally
                ' After the first run the interval drops from 300000 to 30000, so marks move every
                ' 30 seconds from then on.
                If Not _tmrEvaluationCopy Is Nothing Then
                    If _tmrEvaluationCopy.Interval <> 30000 Then
                        _tmrEvaluationCopy.Interval = 30000
                    End If
                    _tmrEvaluationCopy.Start()
                End If
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Saves the presentation through the show window, with SlideShowAutoSaving set to True for
        ''' the duration of the Save call. The flag is cleared in Finally even when Save fails, and
        ''' the timer re-arms for another 60 minutes.
        ''' </summary>
        Private Sub _tmrAutoSave_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrAutoSave.Elapsed
            Try
                If Not _SlideShowWindow Is Nothing Then
                    If Not _SlideShowWindow.Presentation Is Nothing Then
                        SlideShowAutoSaving = True
                        _SlideShowWindow.Presentation.Save()
                        LogMessageToFile("Presentation autosaved. ")
                    End If
                End If
            Catch ex As Exception
                LogMessageToFile("Error while auto saving presentation: " & ex.Message)
            Finally
                SlideShowAutoSaving = False
                If Not _tmrAutoSave Is Nothing Then
                    _tmrAutoSave.Start()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Advances a slide that has stayed more than five seconds past its timed advance. Each
        ''' tick adds the timer interval of 1000 ms to _SlideElapsedTime while the current slide has
        ''' AdvanceOnTime on; once the total exceeds AdvanceTime * 1000 + 5000 it calls View.Next.
        ''' Example: AdvanceTime 10 s gives a limit of 15000 ms, so the 16th tick reaches 16000 and
        ''' moves on. The count starts again whenever SlideShowNextSlide runs.
        ''' </summary>
        Private Sub _tmrCheck_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrCheck.Elapsed
            Try
                Dim TryAgain As Boolean = True
                ' Retries the whole check while PowerPoint is busy: an exception whose message
                ' contains RPC_E_SERVERCALL_RETRYLATER loops again immediately, and any other
                ' exception is rethrown to the outer handler and logged.
                While TryAgain
                    Try
                        If Not _SlideShowWindow Is Nothing Then
                            If Not _SlideShowWindow.Presentation Is Nothing Then
                                ' A presentation with a single slide is never advanced by this
                                ' check.
                                If _SlideShowWindow.Presentation.Slides.Count > 1 Then
                                    Dim CurrentSlideIndex As Integer = _SlideShowWindow.View.CurrentShowPosition
                                    ' Position 0 is skipped before it is used as a slide index.
                                    If CurrentSlideIndex > 0 Then
                                        Dim CurrentSlide As Microsoft.Office.Interop.PowerPoint.Slide = _SlideShowWindow.Presentation.Slides(CurrentSlideIndex)
                                        ' Scrolling slides had AdvanceOnTime turned off at
                                        ' startup, so they never accumulate time here.
                                        If (CurrentSlide.SlideShowTransition.AdvanceOnTime <> MsoTriState.msoFalse) Then
                                            _SlideElapsedTime += Me._tmrCheck.Interval
                                            If _SlideElapsedTime > ((CurrentSlide.SlideShowTransition.AdvanceTime * 1000) + 5000) Then
                                                Dim AdvanceTime As Double = CType(((CurrentSlide.SlideShowTransition.AdvanceTime * 1000) + 5000), Double)
                                                LogMessageToFile("AdvanceTime: " & (CurrentSlide.SlideShowTransition.AdvanceTime * 1000))
                                                LogMessageToFile("_SlideElapsedTime: " & _SlideElapsedTime)
                                                LogMessageToFile("_tmrCheck slide overtime!")
                                                _SlideShowWindow.View.Next()
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                        ' Reached only when the check ran without an exception, which ends the
                        ' retry loop.
                        TryAgain = False
                    Catch e2 As Exception
                        If e2.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                            'ignore, try again
                        Else
                            Throw (e2)
                        End If
                    End Try
                End While

            Catch ex As Exception
                LogMessageToFile("_tmrCheck_Elapsed error: " & ex.Message)
            Finally
                ' Re-armed after every run, including failed ones, until StopSlideShow sets the
                ' field to Nothing.
                If Not _tmrCheck Is Nothing Then
                    _tmrCheck.Start()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Drains AudioQueue in first-in, first-out order, running each job and waiting for it
        ''' before taking the next, so jobs from this queue never play at the same time. Nothing
        ''' entries are skipped. Jobs queued while draining are handled by the same loop, and later
        ''' ones within 250 ms after the timer is re-armed.
        ''' </summary>
        Private Sub _tmrAudioQueue_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrAudioQueue.Elapsed
            Try
                If Not AudioQueue Is Nothing Then
                    While AudioQueue.Count > 0
                        Dim Job As AudioQueueJob = AudioQueue.Dequeue
                        If Not Job Is Nothing Then

                            ' Wait blocks this thread-pool thread until the job finishes, which
                            ' holds back the next job and the timer's re-arm.
                            Job.Execute()
                            Job.Wait()

                        End If

                    End While
                End If

            Catch ex As Exception
                LogMessageToFile("_tmrAudioQueue_Elapsed error: " & ex.Message)
            Finally
                If Not _tmrAudioQueue Is Nothing Then
                    _tmrAudioQueue.Start()
                End If
            End Try
        End Sub


#Region "clean up files every 15 minutes cause powerpoint is not supported in a browser environment "


        ''' <summary>
        ''' Loops forever on the worker thread. Every 15 minutes it deletes files in the Office
        ''' cache folder under the parent of the temp folder whose last access is more than
        ''' My.Settings.CleanupPowerPointOlderThan minutes ago. Files that cannot be deleted are
        ''' skipped, and any exception outside the per-file and per-folder handlers ends the loop
        ''' with a log line.
        ''' </summary>
        Private Sub _bgwCleanUpFiles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bgwCleanUpFiles.DoWork
            Try
                While True
                    Dim DirectoryName As String = My.Computer.FileSystem.SpecialDirectories.Temp
                    ' GetDirectoryName gives the parent of the temp folder, e.g.
                    ' ...\AppData\Local\Temp becomes ...\AppData\Local.
                    DirectoryName = Path.GetDirectoryName(DirectoryName)
                    Dim DirectoryName1 As String = DirectoryName & "\Microsoft\Windows\INetCache\Content.MSO"
                    Dim DirectoryName2 As String = DirectoryName & "\Microsoft\Windows\Temporary Internet Files\Content.MSO"
                    DirectoryName = DirectoryName1
                    ' The Temporary Internet Files path is used when it exists; otherwise the
                    ' INetCache path is tried.
                    If IO.Directory.Exists(DirectoryName2) Then
                        DirectoryName = DirectoryName2
                    End If
                    LogMessageToFile("_bgwCleanUpFiles_DoWork " & DirectoryName)

                    ' When neither folder exists the pass only logs and sleeps.
                    If IO.Directory.Exists(DirectoryName) Then
                        Try
                            LogMessageToFile("Cleaning up folder " & DirectoryName)
                            For Each fileName In New IO.DirectoryInfo(DirectoryName).GetFiles()
                                ' Both times are in UTC. With a setting of 60, a file last
                                ' accessed 61 minutes ago is deleted and one accessed 59 minutes
                                ' ago is kept.
                                Dim Interval As TimeSpan = Now.ToUniversalTime.Subtract(fileName.LastAccessTimeUtc)
                                If Interval.TotalMinutes > My.Settings.CleanupPowerPointOlderThan Then
                                    'file is older than x minutes, so it is stall
                                    Try
                                        ' A failure to delete one file is ignored, and the scan
                                        ' continues with the next file.
                                        fileName.Delete()
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                            LogMessageToFile("Cleaning up folder " & DirectoryName & " done ")

                        Catch ex As Exception

                        End Try
                    Else
                        LogMessageToFile("Cleaning up folder " & DirectoryName & " does not exist. ")
                    End If
                    ' Sleeps 15 minutes between passes; the loop has no exit condition of its own.
                    System.Threading.Thread.Sleep(New TimeSpan(0, 15, 0))
                End While
            Catch ex As Exception
                LogMessageToFile("Error at cleanupfiles: " & ex.Message)
            End Try
        End Sub

#End Region
    End Class
End Namespace
