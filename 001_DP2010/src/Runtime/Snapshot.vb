' Builds static copies of a data-driven PowerPoint presentation in two ways. GenerateSnapshot
' refreshes the base presentation, saves a temporary copy, opens it and expands every
' data-scrolling slide into one slide per page of rows. GenerateSnapshotSaveAs writes one output
' file per page of the master connection's rows, each a copy of the base file refreshed at its own
' row offset. Both store the base presentation, data server and event flag in fields that the
' helpers read, so a run must set them before any helper is called. On copied slides, row-based
' shapes shift their row number by the scroll step, while tables, charts and graphs receive a
' window of rows cut by ScrollingDataTable.
Imports DP2010.DataServer.Variables.ReturnType
Imports DP2010.Design
Imports DP2010.DataServer
Imports PresentationPoint.Library.COM.Utilities
Imports Microsoft.Office.Core

Namespace Runtime
''' <summary>
''' This class contains the snapshot runtime and automation behavior. It generates a snapshot of the base presentation
''' </summary>
Public Class Snapshot

    ''' <summary>
    ''' Presentation whose settings and data drive both generation paths. The refresh and
    ''' duplication helpers build their Design objects against it, even when they read shapes on the
    ''' snapshot. Its FullName is the key every GetData call passes to the data server.
    ''' GenerateSnapshot assigns it from its argument and GenerateSnapshotSaveAs from pres, before
    ''' any helper runs.
    ''' </summary>
    Private _BasePresentation As Microsoft.Office.Interop.PowerPoint.Presentation
    ''' <summary>
    ''' Copy being filled. GenerateSnapshot opens it from a temporary file and returns it. The Save
    ''' As path opens one per output file and resets it to Nothing after each close, so its Catch
    ''' only closes a copy that is still open. Slide indexes used by DuplicateSlide and the
    ''' scrolling routines refer to this presentation.
    ''' </summary>
    Private _SnapshotPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
    ''' <summary>
    ''' Data server used for the refresh and for every GetData lookup; set together with
    ''' _BasePresentation at the start of each run.
    ''' </summary>
    Private _DataServer As DP2010.DataServer.Server
    ''' <summary>
    ''' Gates every RaiseEvent in the class, including the per-slide progress event raised by
    ''' DuplicateSlide and DuplicateSlideRange. Both public generate methods copy it from their
    ''' RaiseEvents argument.
    ''' </summary>
    Private _RaiseEvents As Boolean = False
    ''' <summary>
    ''' Number of slides that ProcessSlideDataScrolling and ProcessSlideDataScrollingOLD have
    ''' inserted into the snapshot so far. Adding it to a base slide index gives that slide's
    ''' position in the snapshot: after one base slide gains two copies, base slide 5 sits at
    ''' snapshot index 7. GenerateSnapshot resets it to 0. NewSnapShotPreparePresentation keeps its
    ''' own local offset instead.
    ''' </summary>
    Private _SnapshotSlideOffset As Double

#Region "EVENTS"
    ''' <summary>
    ''' When RaiseEvents is True, GenerateSnapshot raises these in this order: Start,
    ''' ConnectionsRefreshed, ShapesPopulated, AddSteps (only when the computed work is positive),
    ''' SavedAsTemporaryPresentation, BringToFront, OpenedTemporaryPresentation,
    ''' DataScrollingCompleted, DataPointSettingsRemoved and Completed. Completed carries False when
    ''' the run fails.
    ''' </summary>
    Public Event Start()
    Public Event ConnectionsRefreshed()
    Public Event ShapesPopulated()
    Public Event SavedAsTemporaryPresentation()
    Public Event OpenedTemporaryPresentation()
    ''' <summary>
    ''' Steps is CalculateWork's count of extra slides plus one. It is raised before any slide is
    ''' duplicated, ahead of the per-slide DataScrollingWorkProgressReported events that
    ''' DuplicateSlide and DuplicateSlideRange raise.
    ''' </summary>
    Public Event AddSteps(ByVal Steps As Double)
    Public Event DataScrollingWorkProgressReported()
    Public Event DataScrollingCompleted()
    Public Event DataPointSettingsRemoved()
    Public Event Completed(ByVal Success As Boolean)
    Public Event BringToFront()
#End Region

    ''' <summary>
    ''' Typed as Object and read straight from the field. It is Nothing until GenerateSnapshot or
    ''' GenerateSnapshotSaveAs has stored a presentation.
    ''' </summary>
    Public ReadOnly Property BasePresentation As Object
        Get
            Return _BasePresentation
        End Get
    End Property

    '''<summary>
    'Deletes a generated test presentation if it exists.
    '''</summary>
    Public Function DeleteGeneratedPresentation()
        ' Wraps the last base presentation in a Presentation and asks it to remove the
        ' generated-presentation marker that GenerateSnapshot sets before copying the file. With
        ' no base yet it does nothing. Any error from the wrapper is swallowed, so callers get no
        ' signal of failure. The function declares no return type and returns Nothing.
        Try
            If _BasePresentation IsNot Nothing Then
                Dim oPresentation As New Presentation(_BasePresentation, _DataServer)
                Call oPresentation.DeleteGeneratedPresentation()
            End If
        Catch ex As Exception
        End Try
    End Function

    '''<summary>
    'Generates a new snapshot from the reference presentation. 
    '''</summary>
    Public Function GenerateSnapshot(ByVal PPTApplication As Microsoft.Office.Interop.PowerPoint.Application, ByVal BasePresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal DataServer As DP2010.DataServer.Server, ByVal RaiseEvents As Boolean, ByVal ReopenAtFinish As Boolean) As Microsoft.Office.Interop.PowerPoint.Presentation
        ' Defaults to True, so if BasePresentation is Nothing the restore at the end writes True.
        ' Otherwise it holds the base's Saved state from before the refresh, marker and copy steps
        ' below, so the base ends a successful run with the state it had on entry even if those
        ' steps mark it changed.
        Dim sourceSaved As Microsoft.VisualBasic.TriState = Microsoft.VisualBasic.TriState.True

        ' Declared outside the Try so the Catch can reach it and remove the generated-presentation
        ' marker from the base when a later step fails.
        Dim currentSavedPresentation As DP2010.Presentation

        Try
            ' Cleared first because the Catch saves and closes whatever this field holds. Without
            ' this, a failure before the copy is opened would act on the snapshot from an earlier
            ' run.
            _SnapshotPresentation = Nothing
            If BasePresentation IsNot Nothing Then
                sourceSaved = BasePresentation.Saved
            End If

            LogMessageToFile("Generating snapshot of presentation " & BasePresentation.FullName)

            _SnapshotSlideOffset = 0
            ' CalculateWork, NewSnapShotPreparePresentation and DuplicateSlide read these fields
            ' rather than taking parameters, so they must be assigned before any of those is
            ' called.
            _BasePresentation = BasePresentation
            _DataServer = DataServer
            _RaiseEvents = RaiseEvents

            If _RaiseEvents Then RaiseEvent Start()

            ' A presentation that has never been saved has a FullName with no extension. The
            ' temporary copy below takes its extension from this name, and the data server is
            ' keyed by it, so the run stops here with an error.
            If System.IO.Path.GetExtension(_BasePresentation.FullName).Length = 0 Then Throw New System.Exception("Presentation is not saved. Cannot continue. ")

            LogMessageToFile("Snapshot: updating data connections")
            ' Connections are refreshed first because the shape refresh, CalculateWork and the
            ' slide expansion all read row counts and values from the data server under this file
            ' name.
            Call _DataServer.Refresh(_BasePresentation.FullName, False)
            If _RaiseEvents Then RaiseEvent ConnectionsRefreshed()

            LogMessageToFile("Snapshot: updating base slides")
            currentSavedPresentation = New Presentation(_BasePresentation, _DataServer)
            ' Fills the base slides with current data before the copy is saved. The snapshot
            ' therefore starts with the first page of every scrolling slide already in place, and
            ' the copies made during expansion start from that content.
            Call currentSavedPresentation.Refresh()
            If _RaiseEvents Then RaiseEvent ShapesPopulated()
            LogMessageToFile("Snapshot: updating base slides and shapes done. ")

            ' work stays 0 unless events are raised, because it only feeds the AddSteps event. One
            ' is added to CalculateWork's count. For one scrolling slide of 25 rows, scroll step
            ' 10 and 2 scroll-over pages, CalculateWork gives 3 × 2 − 1 = 5, so AddSteps receives
            ' 6.
            Dim work As Double = 0
            If _RaiseEvents Then
                LogMessageToFile("Snapshot: calculating number of extra slides")
                work += CalculateWork() + 1
                If work > 0 Then
                    If _RaiseEvents Then RaiseEvent AddSteps(work)
                    LogMessageToFile("Snapshot: Adding " & work & " slides for data scrolling. ")
                End If
                LogMessageToFile("Snapshot: calculating done. Extra slides are " & work)
            End If

            ' GetTempFileName creates an empty .tmp file to reserve a unique name. That file is
            ' deleted and only its name is reused with the base's extension, so tmpXXXX.tmp
            ' becomes tmpXXXX.pptx in the same temp folder. Any leftover file with the new name is
            ' deleted so SaveCopyAs writes a fresh file.
            Dim fname As String = System.IO.Path.GetTempFileName()
            Dim ext As String = System.IO.Path.GetExtension(_BasePresentation.FullName)
            System.IO.File.Delete(fname)
            fname = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fname), System.IO.Path.GetFileNameWithoutExtension(fname)) & ext
            If System.IO.File.Exists(fname) Then
                System.IO.File.Delete(fname)
            End If

            LogMessageToFile("Save file as " & fname)
            ' Guards the case where the wrapper was not created above. In the normal flow it was
            ' built at the refresh step and is reused here.
            If currentSavedPresentation Is Nothing Then currentSavedPresentation = New Presentation(_BasePresentation, _DataServer)
            ' The marker is set on the base before SaveCopyAs so the saved copy carries it. The
            ' base loses it again through DeleteGeneratedPresentation when the run reopens the
            ' copy or fails.
            currentSavedPresentation.SetGeneratedPresentation()
            ' SaveCopyAs writes the file without changing the base's FullName. The base stays the
            ' open document, and its name remains the data server key used by every later GetData
            ' call.
            Call _BasePresentation.SaveCopyAs(fname)
            If _RaiseEvents Then RaiseEvent SavedAsTemporaryPresentation()

            LogMessageToFile("Opening presentation " & fname)
            LogMessageToFile("Snapshot 1 ")
            ' Opens the copy read-write, titled and without a window (arguments ReadOnly,
            ' Untitled, WithWindow), so the expansion below edits slides without showing them.
            _SnapshotPresentation = PPTApplication.Presentations.Open(fname, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
            LogMessageToFile("Snapshot 2 ")
            If _RaiseEvents Then RaiseEvent BringToFront()
            If _RaiseEvents Then RaiseEvent OpenedTemporaryPresentation()
            Dim snapshotSavedPresentation = New Presentation(_SnapshotPresentation, _DataServer)

            ' Expands every data-scrolling slide of the copy into one slide per page of rows. It
            ' walks the base slides and maps each index into the copy, so it runs before the link,
            ' tag and evaluation steps that follow.
            Call NewSnapShotPreparePresentation()
            If _RaiseEvents Then RaiseEvent DataScrollingCompleted()

            ' Image links are broken only on the copy; the base keeps its links. ClearTags then
            ' removes presentation-level tags whose names begin with the prefix it tests.
            Call BreakAllLinks(_SnapshotPresentation)

            LogMessageToFile("Snapshot: Clearing tags")
            Call ClearTags(_SnapshotPresentation)
            If _RaiseEvents Then RaiseEvent DataPointSettingsRemoved()
            LogMessageToFile("Snapshot: Clearing tags done")

            ' Evaluation shapes are added only when the capability flag is set, the licensing
            ' check reports no licence, and the exception check on this line returns False.
            ' AndAlso stops at the first condition that fails.
            If _ProductCapabilities_ShowEvaluationCopyTextInNonLicensedMode AndAlso Not PPLIB.Licensing.IsLicensed() AndAlso Not ExceptionForDataPointViewerSnapshot() Then
                Call AddEvaluationShapes(_SnapshotPresentation, "Evaluation copy", True)
            End If


            ' We had an issue with videos that would not play for filled slides.
            ' There is a bug in PowerPoint VBA where the movie size parameters are not properly set when VBA moves shapes which would be fixed by autoplaying a movie
            ' The code block below moves the first shape on a filled scrolled slideby one point which will trick PowerPoint into setting the proper movie size parameters
            Try
                For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In _SnapshotPresentation.Slides
                    If sl.Shapes.Count > 0 Then
                        ' Shapes(1) is the first shape in z-order. Shifting it left one point and
                        ' straight back leaves its position unchanged. Any error ends the loop for
                        ' the remaining slides and is ignored.
                        Dim sh As Microsoft.Office.Interop.PowerPoint.Shape = sl.Shapes(1)
                        Dim left As Single = sh.Left
                        sh.Left = left - 1
                        sh.Left = left
                    End If
                Next
            Catch ex2 As Exception
            End Try

            ' With ReopenAtFinish, the windowless copy is saved and closed, Completed is raised,
            ' and the same file is opened again with a window. The returned object is then the
            ' reopened presentation. Without ReopenAtFinish, the windowless copy is returned still
            ' open.
            If ReopenAtFinish Then
                LogMessageToFile("Snapshot: Saving and opening presentation")
                Call currentSavedPresentation.DeleteGeneratedPresentation()
                Call _SnapshotPresentation.Save()
                Call _SnapshotPresentation.Close()
                If _RaiseEvents Then RaiseEvent Completed(True)
                ' The fourth argument msoTrue opens the file with a window, unlike the first
                ' windowless open.
                _SnapshotPresentation = PPTApplication.Presentations.Open(fname, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                ' Marks the reopened copy as having unsaved changes, so PowerPoint treats it as
                ' modified even though it was just saved.
                _SnapshotPresentation.Saved = MsoTriState.msoFalse
            Else
                LogMessageToFile("Snapshot: Skip reopening of presentation")
                If _RaiseEvents Then RaiseEvent Completed(True)
            End If
            ' Restores the entry value captured in sourceSaved, on the success path only; the
            ' Catch below does not restore it.
            BasePresentation.Saved = sourceSaved
            LogMessageToFile("Snapshot done")
            Return _SnapshotPresentation

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' On any other failure the run reports Completed(False), removes the marker from the
            ' base, then saves and closes the partly built copy. The save and the close each have
            ' their own Try, so a failing save still lets the close run. The new exception carries
            ' only the message text, so callers lose the original type and stack trace.
            LogMessageToFile("Snapshot error: " & ex.Message)
            If _RaiseEvents Then RaiseEvent Completed(False)
            If currentSavedPresentation IsNot Nothing Then
                Call currentSavedPresentation.DeleteGeneratedPresentation()
            End If

            Try
                If _SnapshotPresentation IsNot Nothing Then
                    Call _SnapshotPresentation.Save()
                    LogMessageToFile("Auto-saved file as " & _SnapshotPresentation.FullName)
                End If
            Catch ex2 As Exception
            End Try

            Try
                If _SnapshotPresentation IsNot Nothing Then _SnapshotPresentation.Close()
            Catch ex3 As Exception
            End Try

            Throw New System.Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Writes one output file per page of rows of the master scrolling connection into
    ''' workingfolder, each a copy of pres's file refreshed at its own row offset. It finds the
    ''' master connection and master shape across all slides, optionally empties the folder, and
    ''' saves pres if it has unsaved changes. It then hands off to
    ''' NewSnapShotSaveAsPreparePresentation, with hoster supplying the progress bar.
    ''' </summary>
    Public Sub GenerateSnapshotSaveAs(ByVal hoster As SnapshotGenerationSaveAs, ByVal PPTApplication As Microsoft.Office.Interop.PowerPoint.Application, ByVal pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal DataServer As DP2010.DataServer.Server, ByVal RaiseEvents As Boolean, ByVal DeleteFiles As Boolean, ByVal filenamecolumnname As String, ByVal workingfolder As String, ByVal fileformat As Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType, ByVal prefixtext As String, ByVal suffixtext As String)
        Dim snapshotconnection As SlideDataConnection = Nothing
        Dim snapshotshape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Try
            LogMessageToFile("Snapshot Save As: start")
            ' Global flag held True for the whole run; the Finally resets it to False even when an
            ' exception or thread abort leaves early. NewSnapShotSaveAsPreparePresentation also
            ' toggles it around each output file, so it is briefly False between files.
            GeneratingSnapShotPresentation = True

            'INTRO GENERIC CODE TO CHECK SNAPSHOT READY AS COPY OF SNAPSHOT METHOD

            Dim reffilename = pres.FullName
            _BasePresentation = BasePresentation
            _DataServer = DataServer
            _RaiseEvents = RaiseEvents

            ' Later code builds names as WorkingFolder & PrefixText & name. The trailing backslash
            ' keeps that name inside the folder instead of joining it to the folder's last
            ' segment: a folder ending in out with prefix Report yields out\Report…, not
            ' outReport….
            If Not workingfolder.EndsWith("\") Then
                workingfolder &= "\"
            End If

            ' With DeleteFiles set, every file in the folder and its subfolders is deleted
            ' permanently, bypassing the recycle bin, and each subfolder is then removed with its
            ' contents. Error dialogs can still appear for files that cannot be deleted. Nothing
            ' happens when the folder does not exist.
            If DeleteFiles AndAlso System.IO.Directory.Exists(workingfolder) Then
                For Each foundFile As String In My.Computer.FileSystem.GetFiles(workingfolder, FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    My.Computer.FileSystem.DeleteFile(foundFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                Next

                For Each foundSubFolder As String In My.Computer.FileSystem.GetDirectories(workingfolder)
                    My.Computer.FileSystem.DeleteDirectory(foundSubFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Next
            End If

            ' Each slide with a master scrolling connection or a master shape overwrites the
            ' previous find, so the last such slide supplies each value. The two values are
            ' tracked separately.
            _BasePresentation = pres
            For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In _BasePresentation.Slides
                Dim slprop As DP2010.Slide = New DP2010.Slide(_BasePresentation, sl.SlideIndex)
                If slprop.MasterScrollingConnection IsNot Nothing Then
                    snapshotconnection = slprop.MasterScrollingConnection
                End If

                If slprop.MasterShape IsNot Nothing Then
                    snapshotshape = slprop.MasterShape
                End If
            Next

            ' Each output file is made by File.Copy of pres.FullName on disk, so unsaved changes
            ' are saved first; otherwise the copies would not contain them.
            If _BasePresentation.Saved <> MsoTriState.msoTrue Then
                _BasePresentation.Save()
            End If

            'END OF GENERIC SNAPSHOT INTRO TO CHECK SNAPSHOT READY

            If (snapshotconnection IsNot Nothing) And (snapshotshape IsNot Nothing) Then

                ' Runs only when both a master connection and a master shape were found. Otherwise
                ' the method ends with no files written and no error.
                NewSnapShotSaveAsPreparePresentation(hoster, PPTApplication, pres.FullName, snapshotconnection, snapshotshape, workingfolder, filenamecolumnname, fileformat, prefixtext, suffixtext)

            End If
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Aborts are caught separately above and are not wrapped. Other errors are re-thrown
            ' with the message text only, and the Finally still clears the global flag.
            Throw New System.Exception(ex.Message)
        Finally
            GeneratingSnapShotPresentation = False
        End Try
    End Sub

    ''' <summary>
    ''' Prepare the presentation for movie generation by adding a 10 seconds timer on each slide if no timer is present
    ''' </summary>
    Private Sub PrepareForVideo(ByVal pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        ' Gives every slide that does not already advance on time an automatic advance after 10
        ' seconds. Slides with their own timing keep it, and the click setting is not touched.
        For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In pres.Slides
            If sl.SlideShowTransition.AdvanceOnTime <> MsoTriState.msoTrue Then
                sl.SlideShowTransition.AdvanceOnTime = MsoTriState.msoTrue
                sl.SlideShowTransition.AdvanceTime = 10
            End If
        Next
    End Sub

    ''' <summary>
    ''' The attribute marks the method as non-user code, so under Just My Code the debugger does not
    ''' stop on the exception this method uses to detect a locked file. A missing file counts as not
    ''' in use. An existing file is in use when opening it for shared append with write access
    ''' throws; when the open succeeds, the handle is closed at once.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Function FileIsInUse(ByVal sFile As String) As Boolean
        If IO.File.Exists(sFile) = True Then
            Try
                Dim iFileNumber As Short = FreeFile()
                FileOpen(iFileNumber, sFile, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                FileClose(iFileNumber)
            Catch
                Return True
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies slides startpoint to startpoint + numberofslides − 1 of pres (1-based) into a
    ''' presentation opened from emptypresentation, saves that as PDF under fname and closes it. For
    ''' startpoint 5 and numberofslides 3 it copies slides 5, 6 and 7 in that order. Any existing
    ''' file at fname is deleted first. Copy and Paste go through the clipboard.
    ''' </summary>
    Private Sub SnapShotSaveAsPart(ByVal PPTApplication As Microsoft.Office.Interop.PowerPoint.Application, ByVal emptypresentation As String, ByVal fname As String, ByVal pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal startpoint As Double, ByVal numberofslides As Double)
        If System.IO.File.Exists(fname) Then
            System.IO.File.Delete(fname)
        End If

        Dim partpresentation As Microsoft.Office.Interop.PowerPoint.Presentation

        ' Opened read-write, titled and with a window (fourth argument msoTrue). Its own slides
        ' are removed next, so only the pasted slides end up in the PDF.
        partpresentation = PPTApplication.Presentations.Open(emptypresentation, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

        Dim count As Double

        ' Always deletes slide 1 until none remain, because each delete renumbers the slides after
        ' it.
        Do While partpresentation.Slides.Count > 0
            partpresentation.Slides(1).Delete()
        Loop

        count = pres.Slides.Count

        ' The loop counter is a Double used directly as a 1-based slide index into pres.
        For i As Double = startpoint To startpoint + numberofslides - 1
            pres.Slides(i).Copy()
            partpresentation.Slides.Paste()
        Next

        Call ClearTags(partpresentation)

        ' The third SaveAs argument is the embed-fonts setting. The format is always PDF, whatever
        ' extension fname has.
        partpresentation.SaveAs(fname, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsPDF, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
        partpresentation.Close()

    End Sub


    ''' <summary>
    ''' Returns a table with dt's schema holding at most StepSize rows, starting at the 1-based
    ''' StartRow. For 25 rows, StartRow 11 and StepSize 10 it imports rows 11 to 20. With StartRow
    ''' 21 it imports 21 to 25 and stops at the end. With StartRow above the row count, or StepSize
    ''' 0 or less, the result has no rows. dt itself is not changed, and AcceptChanges leaves every
    ''' imported row Unchanged.
    ''' </summary>
    Private Function ScrollingDataTable(ByVal dt As DataTable, ByVal StartRow As Double, ByVal StepSize As Double, ByVal Offset As Double, ByVal CleanUpEmptryRows As Boolean) As DataTable
        Dim new_dt As DataTable = dt.Clone
        For i As Double = StartRow To StartRow + (StepSize - 1)
            ' i is 1-based, so dt.Rows(i − 1) is the matching zero-based row. The loop stops at
            ' the first row number beyond the table.
            If i <= dt.Rows.Count Then
                new_dt.ImportRow(dt.Rows(CInt(i - 1)))
            Else
                Exit For
            End If
        Next
        ' Empty-row removal happens after the window is cut, so a window can end up with fewer
        ' than StepSize rows.
        If CleanUpEmptryRows Then new_dt = DataTableRemoveEmptyRows(new_dt)
        new_dt.AcceptChanges()
        Return new_dt

    End Function

    ''' <summary>
    ''' Removes snapshot tags from presentation
    ''' </summary>
    Private Sub ClearTags(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation)
        ' Walks the presentation's tags from last to first because deleting a tag renumbers those
        ' after it; a forward walk would skip the tag after each deletion. Only presentation-level
        ' tags with the prefix tested below are removed. Any error stops the walk silently and
        ' leaves the remaining tags.
        Try
            Dim tagname As String
            Dim i As Integer = Presentation.Tags.Count
            While i >= 1
                tagname = Presentation.Tags.Name(i)
                If tagname.StartsWith("PRESENTATIONPOINT DATAPOINT ") Then
                    Presentation.Tags.Delete(tagname)
                End If
                i = i - 1
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of slides needed for a snapshot. Currently we only count duplicated scroll-over slides. We do not take automatic resizing of shapes into account
    ''' </summary>
    Private Function CalculateWork() As Double
        ' Counts the extra slides GenerateSnapshot will add, for the AddSteps event only. For each
        ' data-scrolling base slide it scans top-level shapes and the items of groups one level
        ' down. It stops at the first shape bound to the slide's master scrolling connection, so
        ' each slide contributes at most once.
        Dim work As Double = 0

        For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In _BasePresentation.Slides
            Dim slprop As New DP2010.Slide(_BasePresentation, sl.SlideIndex)
            Dim firstpagefound As Boolean = False
            If slprop.IsDataScrolling Then
                For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                    If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                            CalculateWorkShape(subsh, slprop, firstpagefound, work)
                        Next
                    Else
                        CalculateWorkShape(sh, slprop, firstpagefound, work)
                    End If

                    ' firstpagefound is set by CalculateWorkShape once a shape on the master
                    ' connection is seen. Breaking here skips the rest of this slide's shapes.
                    If firstpagefound Then Exit For
                Next
            End If
        Next

        Return work
    End Function


    ''' <summary>
    ''' Adds to Slides the extra slides one data-scrolling slide needs, using the row count of
    ''' BaseShape's connection. The Select only fetches data for the listed shape types; for any
    ''' other type _dt stays Nothing and the ID stays −1, so nothing is added. The flag is set for
    ''' the first shape on the master connection even when its data is missing, so later shapes on
    ''' that slide are not counted.
    ''' </summary>
    Private Sub CalculateWorkShape(ByVal BaseShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal _BaseSlideProperties As DP2010.Slide, ByRef _SlideAlreadyDuplicated As Boolean, ByRef Slides As Double)
        Dim param As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, BaseShape)
        Dim _dt As DataTable

        If param.DataPointEnabled Then
            Dim _DataConnectionID As Double = -1

            Select Case param.ShapeType
                Case DP2010.Design.Shape.enumShapeType.Textbox
                    Dim t As New DP2010.Design.Textbox(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Table
                    Dim t As New DP2010.Design.Table(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Chart
                    Dim t As New DP2010.Design.Chart(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Graph
                    Dim t As New DP2010.Design.Graph(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Image
                    Dim t As New DP2010.Design.Image(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Object
                    Dim t As New DP2010.Design.Object(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Meter
                    Dim t As New DP2010.Design.Meter(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Pointer
                    Dim t As New DP2010.Design.Pointer(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Audio
                    Dim t As New DP2010.Design.Audio(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
                Case DP2010.Design.Shape.enumShapeType.Video
                    Dim t As New DP2010.Design.Video(Me._BasePresentation, BaseShape)
                    _dt = Me._DataServer.GetData(Me._BasePresentation.FullName, t.DataConnectionID)
                    _DataConnectionID = t.DataConnectionID
            End Select

            Dim _Prop As DP2010.Design.SlideDataConnection = _BaseSlideProperties.MasterScrollingConnection

            If (_Prop IsNot Nothing) AndAlso (_Prop.ID = _DataConnectionID) Then
                If (Not _SlideAlreadyDuplicated And (_dt IsNot Nothing) And (_Prop IsNot Nothing)) Then
                    ' Pages of rows, rounded up by adding 0.99 before truncating: 25 rows with
                    ' scroll step 10 gives Int(2.5 + 0.99) = 3, while 20 rows gives Int(2.99) = 2.
                    ' The page count is multiplied by ScrollOverPages and one is subtracted, so 3
                    ' pages of 2 slides adds 5.
                    Dim steps As Double = Int(_dt.Rows.Count / _Prop.ScrollStep + 0.99)
                    Dim pages As Double = _Prop.ScrollOverPages
                    Slides += steps * pages - 1
                End If
                _SlideAlreadyDuplicated = True
            End If

        End If
    End Sub


    ''' <summary>
    ''' Expands one data-scrolling slide of the snapshot into one slide per page of the master
    ''' shape's rows. Each copy is filled with its window of data, and its other shapes are
    ''' refreshed through ProcessOtherShapes. The first page stays on the original snapshot slide;
    ''' copies are made only for pages 2 and up. Positions come from _SnapshotSlideOffset plus the
    ''' base index, and the offset grows by the number of copies at the end.
    ''' </summary>
    Private Sub ProcessSlideDataScrollingOLD(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SlideProperties As DP2010.Slide)
        Dim masterconn As DP2010.Design.SlideDataConnection = SlideProperties.MasterScrollingConnection
        Dim mastershape As Microsoft.Office.Interop.PowerPoint.Shape = SlideProperties.MasterShape
        Dim slidecount As Double = 0

        If mastershape IsNot Nothing Then

            LogMessageToFile("Snapshot: Processing data scrolling slide " & Slide.SlideIndex)
            LogMessageToFile("Snapshot: Master scrolling connection is " & masterconn.ID)

            Dim snapshotslide As Microsoft.Office.Interop.PowerPoint.Slide
            Dim snapshotslideShape As Microsoft.Office.Interop.PowerPoint.Shape
            Dim masterrownumber As Double
            Dim dt As DataTable

            ' The original slide also gets the connection's click and timing settings, the same
            ' ones DuplicateSlide gives each copy, so every page of the run advances alike.
            With _SnapshotPresentation.Slides(_SnapshotSlideOffset + Slide.SlideIndex)
                .SlideShowTransition.AdvanceOnClick = CInt(masterconn.AdvanceSlideOnMouseClick)
                .SlideShowTransition.AdvanceOnTime = CInt(masterconn.AdvanceSlideAfter)
                .SlideShowTransition.AdvanceTime = CSng(masterconn.ScrollTime)
            End With

            Dim _param As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, mastershape)

            Select Case _param.ShapeType
                Case DP2010.Design.Shape.enumShapeType.Textbox
                    Dim _mastershape As DP2010.Design.Textbox = New DP2010.Design.Textbox(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    For i As Integer = 0 To CInt(masterconn.ScrollOverPages - 1)

                        ' Pages are created from last to first. DuplicateSlide inserts each copy
                        ' right after its source slide, so duplicating page 3 first and page 2
                        ' second leaves the order original, page 2, page 3. For 25 rows and scroll
                        ' step 10 the loop runs for subslide 3, then 2.
                        For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex + i), masterconn)
                            snapshotslideShape = snapshotslide.Shapes(mastershape.Name)
                            ' First 1-based row of this page. With design RowNumber 1 and scroll
                            ' step 10, page 3 starts at row 21 and page 2 at row 11.
                            masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            PopulateTextbox(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next

                    Next

                Case DP2010.Design.Shape.enumShapeType.Table


                    Dim _mastershape As DP2010.Design.Table = New DP2010.Design.Table(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    ' Grouping is applied only when the table has rows and the slide lists a
                    ' connection with the master shape's ID. The row count that drives the page
                    ' loop is taken after grouping.
                    If (_DataTable.Rows.Count > 0) Then
                        If SlideProperties.SlideDataConnections IsNot Nothing Then
                            For Each slp As DP2010.Design.SlideDataConnection In SlideProperties.SlideDataConnections
                                If _mastershape.DataConnectionID = slp.ID Then
                                    _DataTable = GroupByDataTable(_mastershape.DataConnectionID, _DataTable, slp)
                                End If
                            Next
                        End If
                    End If

                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)
                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)
                        ' Tables page from row 1 rather than from a design row number, so page 2
                        ' with scroll step 10 covers rows 11 to 20.
                        masterrownumber = 1 + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, False)

                        PopulateTable(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Chart


                    Dim _mastershape As DP2010.Design.Chart = New DP2010.Design.Chart(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = 1 + (subslide - 1) * masterconn.ScrollStep

                        ' Charts and graphs pass True, so empty rows are removed from each window
                        ' before the chart is filled.
                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, True)

                        PopulateChart(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Graph


                    Dim _mastershape As DP2010.Design.Graph = New DP2010.Design.Graph(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = 1 + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, True)

                        PopulateGraph(snapshotslide, snapshotslideShape, _mastershape, dt)

                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Image


                    Dim _mastershape As DP2010.Design.Image = New DP2010.Design.Image(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulateImage(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Object


                    Dim _mastershape As DP2010.Design.Object = New DP2010.Design.Object(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulateObject(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Meter


                    Dim _mastershape As DP2010.Design.Meter = New DP2010.Design.Meter(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulateMeter(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Pointer


                    Dim _mastershape As DP2010.Design.Pointer = New DP2010.Design.Pointer(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulatePointer(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Audio


                    Dim _mastershape As DP2010.Design.Audio = New DP2010.Design.Audio(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulateAudio(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

                Case DP2010.Design.Shape.enumShapeType.Video


                    Dim _mastershape As DP2010.Design.Video = New DP2010.Design.Video(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)
                    For subslide As Integer = CInt(Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99)) To 2 Step -1
                        snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + Slide.SlideIndex), masterconn)

                        snapshotslideShape = snapshotslide.Shapes(mastershape.Name)

                        masterrownumber = _mastershape.RowNumber + (subslide - 1) * masterconn.ScrollStep

                        dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                        PopulateVideo(snapshotslide, snapshotslideShape, _mastershape, dt)
                        ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                        slidecount += 1
                    Next

            End Select

            ' Shifts later base slides by the copies added here, so their snapshot index stays
            ' correct.
            _SnapshotSlideOffset += slidecount

        End If
    End Sub

    ''' <summary>
    ''' Reads column col of the 1-based row from dt as text. Returns the empty string when dt is
    ''' Nothing, the column is missing, row is beyond the last row or the value is empty.
    ''' Concatenating with an empty string turns a Nothing value into text as well.
    ''' </summary>
    Private Function GetFilenameTag(ByVal dt As DataTable, ByVal col As String, ByVal row As Double) As String

        Dim filenametag As String = ""

        If dt IsNot Nothing Then
            If dt.Columns.Contains(col) Then
                If row <= dt.Rows.Count Then
                    filenametag = dt.Rows(row - 1).Item(col) & ""
                    If filenametag <> "" Then
                        Return filenametag
                    End If
                End If
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Unlike GetFilenameTag, row here is zero-based: it must be at most Rows.Count − 1 and is used
    ''' directly as the index. A non-empty value is written to the slide tag named below. Empty
    ''' values, missing columns and out-of-range rows leave the slide untouched.
    ''' </summary>
    Private Sub SetFilenameTag(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal dt As DataTable, ByVal col As String, ByVal row As Double)

        Dim filenametag As String = ""

        If dt IsNot Nothing Then
            If dt.Columns.Contains(col) Then
                If row <= dt.Rows.Count - 1 Then
                    filenametag = dt.Rows(row).Item(col) & ""
                    If filenametag <> "" Then
                        If (Not TagExists(slide, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME")) Then
                            Call TagDelete(slide, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME")
                        End If
                        slide.Tags.Add("PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME", filenametag.ToString)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes s to the same slide tag as the table-based overload; an empty string writes nothing.
    ''' </summary>
    Private Sub SetFilenameTag(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal s As String)
        If s <> "" Then
            If (Not TagExists(slide, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME")) Then
                Call TagDelete(slide, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME")
            End If
            slide.Tags.Add("PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME", s.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Returns the value of the first slide tag whose name equals tagname upper-cased, or Nothing
    ''' when none matches. Upper-casing the argument lets callers pass any case and still match
    ''' names as PowerPoint stores them.
    ''' </summary>
    Private Function ReadTag(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal tagname As String) As String
        For i As Integer = 1 To slide.Tags.Count
            Dim name As String = slide.Tags.Name(i)
            Dim val As String = slide.Tags.Value(i)

            If name = tagname.ToUpper Then
                Return val
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same name comparison as ReadTag, but it only reports whether a matching tag exists.
    ''' </summary>
    Private Function TagExists(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal TagName As String) As Boolean
        For i As Integer = 1 To slide.Tags.Count
            Dim name As String = slide.Tags.Name(i)
            Dim val As String = slide.Tags.Value(i)

            If name = TagName.ToUpper Then
                Return True
            End If

        Next
        Return False
    End Function


    ''' <summary>
    ''' Deletes the first tag matching TagName and returns at once, so the loop never reads the
    ''' collection after it has been renumbered. With no match it does nothing.
    ''' </summary>
    Private Sub TagDelete(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal TagName As String)
        For i As Integer = 1 To slide.Tags.Count
            Dim name As String
            name = slide.Tags.Name(i)
            If name = TagName.ToUpper Then
                slide.Tags.Delete(TagName)
                Exit Sub
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns the first data row of a textbox master shape: its design RowNumber, rounded to an
    ''' integer. The sibling Prepare functions do the same for images, objects, meters, pointers,
    ''' audio and video, while tables, charts and graphs start at row 1.
    ''' NewSnapShotPreparePresentation and NewSnapShotSaveAsPreparePresentation subtract this row
    ''' from the row count before paging.
    ''' </summary>
    Private Function PrepareTextbox(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Textbox(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PrepareImage(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Image(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PrepareObject(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Object(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PrepareMeter(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Meter(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PreparePointer(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Pointer(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PrepareAudio(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Audio(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    Private Function PrepareVideo(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim dp As New DP2010.Design.Video(_BasePresentation, MasterShape)

        Return CInt(dp.RowNumber)

    End Function

    ''' <summary>
    ''' Tables, charts and graphs page from row 1, so the start row is fixed and MasterShape is not
    ''' read.
    ''' </summary>
    Private Function PrepareTable(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Return 1

    End Function

    Private Function PrepareChart(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Return 1

    End Function

    Private Function PrepareGraph(ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Return 1

    End Function

    ''' <summary>
    ''' Expands the snapshot in place, walking base slides in order. A data-scrolling slide with
    ''' more than one scroll-over page has its whole block duplicated once per extra page of data.
    ''' Other data-scrolling slides at or after the end of the last block are duplicated one at a
    ''' time. Shapes on each copy are then shifted through IncrementDuplicatedScrollOverSlide or
    ''' IncrementDuplicatedSlide.
    ''' </summary>
    Private Sub NewSnapShotPreparePresentation()

        ' Number of slides inserted so far. Adding it to a base slide
        ' index gives that slide's position in the snapshot.
        Dim newpresentationoffset As Integer = 0
        ' Base index just past the last scroll-over block seen. It starts at 0, so single-page
        ' scrolling slides before any block qualify. Slides inside a block, whose index is below
        ' this value, are not duplicated on their own because the block copy already carried them.
        ' For a block starting at slide 4 with 3 pages the value is 7, so slides 5 and 6 are
        ' skipped.
        Dim endscrolloverpageslidenumber As Integer

        For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In _BasePresentation.Slides
            Dim slprop As New DP2010.Slide(_BasePresentation, sl.SlideIndex)
            Dim sc As DP2010.Design.SlideDataConnection = slprop.MasterScrollingConnection
            Dim mastershape As Microsoft.Office.Interop.PowerPoint.Shape = slprop.MasterShape
            ' Only slides with both a master connection and a master shape take part; other slides
            ' are copied only as part of a block that contains them.
            If slprop.IsDataScrolling AndAlso ((sc IsNot Nothing) And (mastershape IsNot Nothing)) Then
                If sc.ScrollOverPages > 1 Then
                    endscrolloverpageslidenumber = CInt(sl.SlideIndex + sc.ScrollOverPages)
                    Dim DataTableStartRow As Integer = 1

                    Select Case New DP2010.Design.Shape(Me._BasePresentation, mastershape).ShapeType

                        Case DP2010.Design.Shape.enumShapeType.Textbox
                            DataTableStartRow = PrepareTextbox(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Image
                            DataTableStartRow = PrepareImage(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Object
                            DataTableStartRow = PrepareObject(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Meter
                            DataTableStartRow = PrepareMeter(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Pointer
                            DataTableStartRow = PreparePointer(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Audio
                            DataTableStartRow = PrepareAudio(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Video
                            DataTableStartRow = PrepareVideo(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Table
                            DataTableStartRow = PrepareTable(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Chart
                            DataTableStartRow = PrepareChart(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Graph
                            DataTableStartRow = PrepareGraph(mastershape)
                    End Select

                    ' Pages of data after the start row. For 25 rows, a master shape starting at
                    ' row 6 and scroll step 10, Ceiling((25 − 5) / 10) = 2, so the block is copied
                    ' once. Rows before the start row are not counted, and a result of 1 or less
                    ' makes no copies.
                    Dim NumberOfStreetSlides As Double = Math.Ceiling((Me._DataServer.GetData(Me._BasePresentation.FullName, sc.ID).Rows.Count - (DataTableStartRow - 1)) / sc.ScrollStep)
                    ' Dim with bound n gives elements 0 to n. Elements 0 to ScrollOverPages - 1
                    ' are filled below, and they hold the slide indexes of the block to duplicate.
                    Dim NumberOfPagesPerSlide(CInt(sc.ScrollOverPages) - 1) As Object

                    ' For a block starting at base slide 4, with 3 pages and no earlier inserts,
                    ' the array holds 4, 5 and 6.
                    For i As Integer = 1 To CInt(sc.ScrollOverPages)
                        NumberOfPagesPerSlide(i - 1) = sl.SlideIndex + newpresentationoffset + (i - 1)
                    Next
                    For v As Integer = 2 To CInt(NumberOfStreetSlides)
                        ' Duplicates the whole block in one call. The indexes are then advanced by
                        ' ScrollOverPages, which expects the copies to sit right after the block,
                        ' so the next pass duplicates the copies just made: 4, 5, 6 becomes 7, 8,
                        ' 9. The offset grows by the number of slides copied, so later base slides
                        ' still map correctly.
                        Dim mySlideRange As Microsoft.Office.Interop.PowerPoint.SlideRange = Me._SnapshotPresentation.Slides.Range(NumberOfPagesPerSlide).Duplicate()
                        newpresentationoffset += mySlideRange.Count
                        For Each orig As Microsoft.Office.Interop.PowerPoint.Slide In mySlideRange
                            ' v is the 1-based page number of this copy. Tables, charts and graphs
                            ' use it to compute their window; row-based shapes shift by one scroll
                            ' step from the row read off the copied shape.
                            Call Me.IncrementDuplicatedScrollOverSlide(orig, v)
                        Next
                        For i As Integer = 1 To CInt(sc.ScrollOverPages)
                            NumberOfPagesPerSlide(i - 1) = NumberOfPagesPerSlide(i - 1) + sc.ScrollOverPages
                        Next
                    Next
                ElseIf sl.SlideIndex >= endscrolloverpageslidenumber Then
                    ' Single-page branch. Each copy is made from the slide added just before it:
                    ' DuplicateSlide inserts right after its source, and translatetoindex moves
                    ' the source forward by one each time. The copies therefore follow the
                    ' original in page order 2, 3 and so on.
                    Dim DataTableStartRow As Integer = 1

                    Select Case New DP2010.Design.Shape(Me._BasePresentation, mastershape).ShapeType

                        Case DP2010.Design.Shape.enumShapeType.Textbox
                            DataTableStartRow = PrepareTextbox(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Image
                            DataTableStartRow = PrepareImage(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Object
                            DataTableStartRow = PrepareObject(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Meter
                            DataTableStartRow = PrepareMeter(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Pointer
                            DataTableStartRow = PreparePointer(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Audio
                            DataTableStartRow = PrepareAudio(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Video
                            DataTableStartRow = PrepareVideo(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Table
                            DataTableStartRow = PrepareTable(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Chart
                            DataTableStartRow = PrepareChart(mastershape)
                        Case DP2010.Design.Shape.enumShapeType.Graph
                            DataTableStartRow = PrepareGraph(mastershape)

                    End Select

                    Dim NumberOfStreetSlides As Double = Math.Ceiling((Me._DataServer.GetData(Me._BasePresentation.FullName, sc.ID).Rows.Count - (DataTableStartRow - 1)) / sc.ScrollStep)

                    Dim translatetoindex As Integer = 0
                    For v As Integer = 2 To CInt(NumberOfStreetSlides)
                        Dim orig As Microsoft.Office.Interop.PowerPoint.Slide
                        orig = DuplicateSlide(sl.SlideIndex + newpresentationoffset + translatetoindex, sc)
                        translatetoindex += 1
                        ' Shape settings for the copy come from the base slide sl, and v selects
                        ' the page.
                        Call Me.IncrementDuplicatedSlide(sl, orig, v)

                    Next
                    ' Adds the copies made for this slide, so later base slides map to their new
                    ' positions.
                    newpresentationoffset += translatetoindex

                End If
            End If

        Next

    End Sub


    ''' <summary>
    ''' Creates the output files for GenerateSnapshotSaveAs. It refreshes the base once, works out
    ''' the first data row and the page count, and records per slide and connection where each page
    ''' starts. Then, for each page, it copies the source file, opens it, refreshes every slide at
    ''' that page's rows, clears tags, breaks links and saves. On failure it closes any open output,
    ''' removes the base's marker and re-throws the message.
    ''' </summary>
    Private Sub NewSnapShotSaveAsPreparePresentation(ByVal hoster As SnapshotGenerationSaveAs, ByVal PPTApplication As Microsoft.Office.Interop.PowerPoint.Application, ByVal SourcePresFullName As String, ByVal MasterConnection As DP2010.Design.SlideDataConnection, ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal WorkingFolder As String, ByVal FileNameColumnName As String, ByVal FileFormat As Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType, ByVal PrefixText As String, ByVal SuffixText As String)

        Dim temporarypresentation As Presentation

        Try
            _SnapshotPresentation = Nothing

            Dim masterrownumber As Integer = 1
            Dim param As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, MasterShape)

            ' temporarypresentation is a local with no initial value, so it is Nothing here and a
            ' new wrapper is built. That wrapper refreshes the base and sets the
            ' generated-presentation marker, which is removed after the last file or on failure.
            If temporarypresentation Is Nothing Then temporarypresentation = New Presentation(Me._BasePresentation, Me._DataServer)
            Me._DataServer.AddServer(temporarypresentation)

            temporarypresentation.Refresh()
            temporarypresentation.SetGeneratedPresentation()

            ' The master shape's type decides the first data row: the design row for row-based
            ' shapes, 1 for tables, charts and graphs. For any other type it stays 1.
            Select Case param.ShapeType
                Case DP2010.Design.Shape.enumShapeType.Textbox
                    masterrownumber = PrepareTextbox(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Image
                    masterrownumber = PrepareImage(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Object
                    masterrownumber = PrepareObject(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Meter
                    masterrownumber = PrepareMeter(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Pointer
                    masterrownumber = PreparePointer(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Audio
                    masterrownumber = PrepareAudio(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Video
                    masterrownumber = PrepareVideo(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Table
                    masterrownumber = PrepareTable(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Chart
                    masterrownumber = PrepareChart(MasterShape)
                Case DP2010.Design.Shape.enumShapeType.Graph
                    masterrownumber = PrepareGraph(MasterShape)
            End Select

            Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, MasterConnection.ID)
            ' The progress bar counts output files. For 25 rows, start row 1 and scroll step 10
            ' the maximum is Ceiling(25 / 10) = 3, matching the three passes of the file loop.
            ' hoster.Refresh repaints the form between the long PowerPoint calls.
            hoster.ProgressBar1.Minimum = 0
            hoster.ProgressBar1.Value = hoster.ProgressBar1.Minimum
            hoster.ProgressBar1.Maximum = CInt(Math.Ceiling((dt.Rows.Count - (masterrownumber - 1)) / MasterConnection.ScrollStep))
            hoster.Refresh()

            ' One entry per slide and connection, keyed as slide index | connection ID, so a
            ' connection listed twice on a slide is stored once. LastValue is the 1-based row
            ' where the current file's page starts, beginning at 1. The entries are objects, so
            ' raising LastValue through the For Each below changes the stored entry.
            Dim ssssconninfo As Microsoft.VisualBasic.Collection
            ssssconninfo = New Microsoft.VisualBasic.Collection
            For Each l As Microsoft.Office.Interop.PowerPoint.Slide In _BasePresentation.Slides
                Dim sldprop As DP2010.Slide = New DP2010.Slide(_BasePresentation, l.SlideIndex)
                For Each mc As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                    Dim ssssconn As Snapshot.SnapShotSaveSlideConnectionInfo = New Snapshot.SnapShotSaveSlideConnectionInfo
                    ssssconn.SlideIndex = l.SlideIndex
                    ssssconn.ConnectiondID = mc.ID
                    ssssconn.ScrollStep = CInt(mc.ScrollStep)
                    ssssconn.LastValue = 1
                    Dim sskey As String = l.SlideIndex & "|" & mc.ID
                    If Not ssssconninfo.Contains(sskey) Then ssssconninfo.Add(ssssconn, sskey)
                Next
            Next

            ' One pass per output file, with i the first row of the page: 25 rows, start row 1 and
            ' scroll step 10 give passes at rows 1, 11 and 21. The file name comes from
            ' FileNameColumnName in row i, wrapped in PrefixText and SuffixText and placed in
            ' WorkingFolder.
            For i As Double = masterrownumber To dt.Rows.Count Step MasterConnection.ScrollStep
                Dim filename As String = GetFilenameTag(dt, FileNameColumnName, i)
                filename = WorkingFolder & PrefixText & filename & SuffixText
                filename = filename.Trim
                ' The name comes from data, so a value containing .. or a rooted path could
                ' resolve outside the folder. In that case the whole run stops instead of writing
                ' there.
                If Not IsPathInsideFolder(filename, WorkingFolder) Then
                    Throw New System.Exception("File name " & filename & " is not inside folder " & WorkingFolder)
                End If
                ' An existing file is never overwritten: if Report.pptx exists, the next try is
                ' Report (1).pptx, then Report (2).pptx, and so on.
                Dim realfilename As String = filename & ".pptx"
                Dim j As Integer = 0
                While (System.IO.File.Exists(realfilename))
                    j += 1
                    realfilename = filename & " (" & j.ToString & ")" & ".pptx"
                End While

                LogMessageToFile("Snapshot Save As: Copying " & SourcePresFullName & " as " & realfilename)
                ' The output starts as a byte copy of the saved source file, so its slide indexes
                ' match the base slide indexes recorded in ssssconninfo.
                System.IO.File.Copy(SourcePresFullName, realfilename)
                ' The global flag is True while this output is open and refreshed, and it is reset
                ' once the file is saved and closed.
                GeneratingSnapShotPresentation = True

                LogMessageToFile("Snapshot Save As: Opening " & realfilename)
                ' Opened read-write without a window. It stays in _SnapshotPresentation until
                ' closed, so the Catch can close it.
                _SnapshotPresentation = PPTApplication.Presentations.Open(realfilename, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)

                ' Each slide is refreshed at the current LastValue of its entries, and then those
                ' entries advance by their scroll step. Every slide is visited once per file, so
                ' file k uses LastValue 1 + (k − 1) × ScrollStep, for example 11 for the second
                ' file with step 10.
                For Each l As Microsoft.Office.Interop.PowerPoint.Slide In _SnapshotPresentation.Slides
                    Call RefreshSnapShotSaveAsSlide(l, ssssconninfo)
                    For Each ss As Snapshot.SnapShotSaveSlideConnectionInfo In ssssconninfo
                        If ss.SlideIndex = l.SlideIndex Then
                            ss.LastValue += ss.ScrollStep
                        End If
                    Next
                Next

                ' Tags are cleared and image links broken on each output before saving; the source
                ' file on disk is not touched.
                Call ClearTags(_SnapshotPresentation)
                Call BreakAllLinks(_SnapshotPresentation)

                If _ProductCapabilities_ShowEvaluationCopyTextInNonLicensedMode AndAlso Not PPLIB.Licensing.IsLicensed() Then
                    Call AddEvaluationShapes(_SnapshotPresentation, "Evaluation copy", True)
                End If

                ' The presentation format keeps the .pptx copy and saves it in place. Any other
                ' format is written with SaveAs under filename, which lacks the .pptx ending and
                ' any (n) suffix, and the .pptx working copy is deleted afterwards.
                Select Case FileFormat
                    Case Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsPresentation
                        LogMessageToFile("Snapshot Save As: Saving")
                        _SnapshotPresentation.Save()
                    Case Else
                        LogMessageToFile("Snapshot Save As: Saving as  " & filename & " - " & FileFormat.ToString)
                        _SnapshotPresentation.SaveAs(filename, FileFormat, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
                End Select

                _SnapshotPresentation.Close()
                ' Cleared after closing, so the Catch does not try to close a presentation that is
                ' already closed.
                _SnapshotPresentation = Nothing

                If FileFormat <> Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsPresentation Then
                    LogMessageToFile("Snapshot Save As: Deleting " & realfilename)
                    System.IO.File.Delete(realfilename)
                End If

                GeneratingSnapShotPresentation = False

                ' One step per file written, matching the maximum set before the loop.
                hoster.ProgressBar1.Value += 1
                hoster.Refresh()

            Next

            ' Removes the marker set on the base, once all files are written.
            Call temporarypresentation.DeleteGeneratedPresentation()

        Catch ex As Exception
            ' Closing may itself fail, so it is wrapped. The marker is removed only when the
            ' wrapper exists, and the error is re-raised with its message alone.
            Try
                If _SnapshotPresentation IsNot Nothing Then _SnapshotPresentation.Close()
            Catch ex2 As Exception
            End Try
            If temporarypresentation IsNot Nothing Then
                Call temporarypresentation.DeleteGeneratedPresentation()
            End If
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Normalises both paths with GetFullPath, which resolves .. and relative parts, then tests for
    ''' a case-insensitive prefix. The separator added to the folder stops a sibling such as out2
    ''' from passing for out: with folder C:\out the prefix is C:\out\, which C:\out2\a.pptx does
    ''' not start with.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal filePath As String, ByVal folder As String) As Boolean
        Dim fullFile As String = System.IO.Path.GetFullPath(filePath)
        Dim fullFolder As String = System.IO.Path.GetFullPath(folder)
        If Not fullFolder.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            fullFolder &= System.IO.Path.DirectorySeparatorChar
        End If
        Return fullFile.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Refreshes every data-bound shape on one output slide, including items of groups one level
    ''' down, at the rows stored for this slide in SSSSConnInfo. The slide wrapper is built over the
    ''' open output. An error stops the remaining shapes on this slide and is only logged.
    ''' </summary>
    Private Sub RefreshSnapShotSaveAsSlide(ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SSSSConnInfo As Microsoft.VisualBasic.Collection)
        Try
            Dim sldprop As DP2010.Slide = New DP2010.Slide(_SnapshotPresentation, sl.SlideIndex)
            For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                        Call RefreshSnapShotSaveAsShape(subsh, sldprop, sl.SlideIndex, SSSSConnInfo)
                    Next
                Else
                    Call RefreshSnapShotSaveAsShape(sh, sldprop, sl.SlideIndex, SSSSConnInfo)
                End If
            Next

        Catch ex As Exception
            LogMessageToFile("IncrementDuplicatedScrollOverSlide error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up sh's connection ID for the ten bound shape types, then takes LastValue from the
    ''' entry for this slide and connection; when no entry matches, −1 is passed on. The second
    ''' Select hands the shape to the matching ProcessSnapShotSaveAs routine, which turns that value
    ''' into a row number or a window.
    ''' </summary>
    Private Sub RefreshSnapShotSaveAsShape(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal SlideIndex As Integer, ByVal SSSSConnInfo As Microsoft.VisualBasic.Collection)
        Dim DataConnectionID As Integer = -1
        Dim IncrementedScrollStep As Integer = -1
        Dim param As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, sh)

        Select Case param.ShapeType
            Case DP2010.Design.Shape.enumShapeType.Textbox
                Dim p As New DP2010.Design.Textbox(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Image
                Dim p As New DP2010.Design.Image(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Object
                Dim p As New DP2010.Design.Object(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Meter
                Dim p As New DP2010.Design.Meter(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Pointer
                Dim p As New DP2010.Design.Pointer(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Audio
                Dim p As New DP2010.Design.Audio(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Video
                Dim p As New DP2010.Design.Video(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Table
                Dim p As New DP2010.Design.Table(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Chart
                Dim p As New DP2010.Design.Chart(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
            Case DP2010.Design.Shape.enumShapeType.Graph
                Dim p As New DP2010.Design.Graph(Me._BasePresentation, sh)
                DataConnectionID = CInt(p.DataConnectionID)
        End Select

        ' Shapes of other types keep −1 and are not looked up. The stored ID is text and is
        ' converted for the comparison.
        If DataConnectionID <> -1 Then
            For Each ss As Snapshot.SnapShotSaveSlideConnectionInfo In SSSSConnInfo
                If (SlideIndex = ss.SlideIndex) AndAlso (DataConnectionID = ss.ConnectiondID) Then
                    IncrementedScrollStep = ss.LastValue
                End If
            Next
        End If

        Select Case param.ShapeType
            Case DP2010.Design.Shape.enumShapeType.Textbox
                ProcessSnapShotSaveAsTextbox(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Image
                ProcessSnapShotSaveAsImage(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Object
                ProcessSnapShotSaveAsObject(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Meter
                ProcessSnapShotSaveAsMeter(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Pointer
                ProcessSnapShotSaveAsPointer(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Audio
                ProcessSnapShotSaveAsAudio(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Video
                ProcessSnapShotSaveAsVideo(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Table
                ProcessSnapShotSaveAsTable(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Chart
                ProcessSnapShotSaveAsChart(sh, sldprop, IncrementedScrollStep)
            Case DP2010.Design.Shape.enumShapeType.Graph
                ProcessSnapShotSaveAsGraph(sh, sldprop, IncrementedScrollStep)
        End Select
    End Sub

    ''' <summary>
    ''' Shifts the textbox's design row by the page start less one: design row 3 with LastValue 11
    ''' reads row 13 in the second file. The shifted row is passed to the runtime textbox together
    ''' with the full connection table.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsTextbox(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the textbox properties
        Dim p As New DP2010.Design.Textbox(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new textbox object and set its properties
        Dim o As New DP2010.Runtime.Textbox(False, sh, p.DataConnectionID, p.Column, p.RowNumber, p.NoRowText, p.EmptyText, p.PrefixText, p.SuffixText, p.Alternate, p.AlternateInterval, p.LimitTextLength, p.LimitTextMaximumLength, p.AutoAdjustFontSize, p.DynamicFontSizeMinimumCharacters, p.DynamicFontSizeMaximumCharacters, p.DynamicFontSizeMinimumFont, p.DynamicFontSizeMaximumFont, p.IsTicker, p.TickerDuration, p.TickerDirection, p.TickerRepeatText, p.Formatting, p.Rules, dt, p.PlayNotification, p.NotificationSound, CStr(p.UseVoiceQueueNumbers), p.UseTextToSpeech, p.VoiceName, p.VoiceText, p.VoiceSayValue, p.VoicePrefix, p.VoiceSuffix)

        'apply the textbox properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Same shift as for textboxes: the image reads design row + LastValue − 1 from the full table,
    ''' with the base file name passed to the runtime image.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsImage(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the image properties
        Dim p As New DP2010.Design.Image(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new image object and set its properties
        Dim o As New DP2010.Runtime.Image(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.ImageColumnContains, p.ImageColumnContainsFolder, p.ImageColumnContainsExtension, p.ResizeAfterUpdate, dt, p.PlayNotification, p.NotificationSound)

        'apply the image properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' The object reads design row + LastValue − 1, so with LastValue 1 in the first file it keeps
    ''' its design row.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsObject(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the object properties
        Dim p As New DP2010.Design.Object(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new object object and set its properties
        Dim o As New DP2010.Runtime.Object(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.ObjectColumnContains, p.ObjectColumnContainsFolder, p.ObjectColumnContainsExtension, dt)

        'apply the object properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' The meter reads its value from design row + LastValue − 1. Its ranges, sizes and rotation
    ''' limits are passed through unchanged from the design settings.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsMeter(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the meter properties
        Dim p As New DP2010.Design.Meter(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new meter object and set its properties
        Dim o As New DP2010.Runtime.Meter(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.MinimumValue, p.MaximumValue, p.MeterSetProperty, p.Multiplier, p.SetCaption, p.WidthMinimumValue, p.WidthMaximumValue, p.WidthMaximumSize, p.WidthSetCaption, p.HeightMinimumValue, p.HeightMaximumValue, p.HeightMaximumSize, p.HeightSetCaption, p.RotationMinimumValue, p.RotationMaximumValue, p.RotationMinimumRotation, p.RotationMaximumRotation, dt)

        'apply the meter properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' The pointer reads both of its columns from the same shifted row, design row + LastValue − 1.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsPointer(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the pointer properties
        Dim p As New DP2010.Design.Pointer(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new pointer object and set its properties
        Dim o As New DP2010.Runtime.Pointer(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.ColumnX, p.ColumnY, p.RowNumber, p.ScaleX, p.ScaleY, p.Rotation, p.FontColor, p.FillColor, p.Caption, dt)
        o.ActivePresentation = Me._BasePresentation 'necessary for positioning

        'apply the pointer properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' The audio shape reads design row + LastValue − 1 from the full table.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsAudio(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the audio properties
        Dim p As New DP2010.Design.Audio(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new audio object and set its properties
        Dim o As New DP2010.Runtime.Audio(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.AudioColumnContains, p.AudioColumnContainsFolder, p.AudioColumnContainsExtension, dt)

        'apply the audio properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' The video shape reads design row + LastValue − 1 from the full table.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsVideo(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the video properties
        Dim p As New DP2010.Design.Video(Me._BasePresentation, sh)

        'scroll to the incremented scroll step
        p.RowNumber = p.RowNumber + IncrementedScrollStep - 1

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new video object and set its properties
        Dim o As New DP2010.Runtime.Video(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.VideoColumnContains, p.VideoColumnContainsFolder, p.VideoColumnContainsExtension, dt)

        'apply the video properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Tables get a window instead of a row: LastValue is the first 1-based row and
    ''' ScrollStepOfAShape gives the size, so with step 10 the second file shows rows 11 to 20. The
    ''' step comes from the slide's own connection list and is 1 when the table's connection is not
    ''' listed there.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsTable(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the table properties
        Dim p As New DP2010.Design.Table(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the table to the scrolled datatable
        dt = ScrollingDataTable(dt, IncrementedScrollStep, ScrollStep, 0, False)

        'clean up the scrolling datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a new table object and set its properties
        Dim o As New DP2010.Runtime.Table(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.SpecialRowSelection, p.RowSelectionStartPosition, p.RowSelectionNumberOfRows, p.SpecialColumnSelection, p.ColumnSelection, p.TableFormatLayout, p.TableRulesLayout, dt)

        'apply the table properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Same windowing as the table. AdjustNumberOfRows only controls removal of empty rows; the
    ''' window is cut either way.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsChart(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the chart properties
        Dim p As New DP2010.Design.Chart(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the datatable to the scrolled chart data
        dt = ScrollingDataTable(dt, IncrementedScrollStep, ScrollStep, 0, False)

        'clean up the scrolling datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a new chart object and set its properties
        Dim o As New DP2010.Runtime.Chart(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.ActivateDataSheetWhenUpdating, p.ManualDataSelection, dt, p.PowerPointVersion, False)

        'apply the chart properties
        Call o.Apply()

    End Sub


    ''' <summary>
    ''' Graphs page exactly like charts: a window starting at LastValue, one scroll step long.
    ''' </summary>
    Private Sub ProcessSnapShotSaveAsGraph(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal IncrementedScrollStep As Integer)

        'get the graph properties
        Dim p As New DP2010.Design.Graph(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the datatable to the scrolled chart data
        dt = ScrollingDataTable(dt, IncrementedScrollStep, ScrollStep, 0, False)

        'clean up the scrolling datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a new graph object and set its properties
        Dim o As New DP2010.Runtime.Graph(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, dt, p.PowerPointVersion)

        'apply the chart properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Increments all duplicated shapes on a scroll-over slide
    ''' </summary>
    Private Sub IncrementDuplicatedScrollOverSlide(ByVal sl As Microsoft.Office.Interop.PowerPoint.Slide, ByVal ScrollingIndex As Integer)
        ' Runs on a slide created by the block duplicate in NewSnapShotPreparePresentation. The
        ' slide wrapper is built over the snapshot slide itself, so connection lists and scroll
        ' steps come from the copy's settings. The first error ends the pass for the rest of the
        ' slide and is only logged.
        Try
            Dim sldprop As DP2010.Slide = New DP2010.Slide(_SnapshotPresentation, sl.SlideIndex)

            For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                        Call ProcessDuplicatedScrollOverShape(subsh, sldprop, ScrollingIndex)
                    Next
                Else
                    Call ProcessDuplicatedScrollOverShape(sh, sldprop, ScrollingIndex)
                End If
            Next

        Catch ex As Exception
            LogMessageToFile("IncrementDuplicatedScrollOverSlide error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches by shape type without a DataPointEnabled check. Row-based shapes shift by one
    ''' scroll step from the row read off the shape; tables, charts and graphs get the window for
    ''' page ScrollingIndex. Types not listed are left as copied.
    ''' </summary>
    Private Sub ProcessDuplicatedScrollOverShape(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal ScrollingIndex As Integer)
        Dim shProp As Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, sh)
        Select Case shProp.ShapeType
            Case DP2010.Design.Shape.enumShapeType.Textbox
                Call ProcessDuplicatedTextbox(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Image
                Call ProcessDuplicatedImage(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Object
                Call ProcessDuplicatedObject(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Meter
                Call ProcessDuplicatedMeter(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Pointer
                Call ProcessDuplicatedPointer(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Audio
                Call ProcessDuplicatedAudio(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Video
                Call ProcessDuplicatedVideo(sh, sldprop)
            Case DP2010.Design.Shape.enumShapeType.Table
                Call ProcessDuplicatedTable(sh, sldprop, ScrollingIndex)
            Case DP2010.Design.Shape.enumShapeType.Chart
                Call ProcessDuplicatedChart(sh, sldprop, ScrollingIndex)
            Case DP2010.Design.Shape.enumShapeType.Graph
                Call ProcessDuplicatedGraph(sh, sldprop, ScrollingIndex)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the scrollstep of a shape based on its dataconnectionid
    ''' </summary>
    Private Function ScrollStepOfAShape(ByVal DataConnectionID As Integer, ByVal sldprop As DP2010.Slide) As Integer
        ' Returns the scroll step of the first connection on the slide whose ID matches, rounded
        ' to an integer. It returns 1 when none matches, so a row-based shape on an unlisted
        ' connection moves one row per copy.
        For Each p As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
            If DataConnectionID = p.ID Then
                Return CInt(p.ScrollStep)
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Increments the properties of a duplicated textbox by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedTextbox(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the textbox properties
        Dim p As New DP2010.Design.Textbox(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new textbox object and set its properties
        Dim o As New DP2010.Runtime.Textbox(False, sh, p.DataConnectionID, p.Column, p.RowNumber, p.NoRowText, p.EmptyText, p.PrefixText, p.SuffixText, p.Alternate, p.AlternateInterval, p.LimitTextLength, p.LimitTextMaximumLength, p.AutoAdjustFontSize, p.DynamicFontSizeMinimumCharacters, p.DynamicFontSizeMaximumCharacters, p.DynamicFontSizeMinimumFont, p.DynamicFontSizeMaximumFont, p.IsTicker, p.TickerDuration, p.TickerDirection, p.TickerRepeatText, p.Formatting, p.Rules, dt, p.PlayNotification, p.NotificationSound, CStr(p.UseVoiceQueueNumbers), p.UseTextToSpeech, p.VoiceName, p.VoiceText, p.VoiceSayValue, p.VoicePrefix, p.VoiceSuffix)

        'apply the textbox properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated image by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedImage(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the image properties
        Dim p As New DP2010.Design.Image(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new image object and set its properties
        Dim o As New DP2010.Runtime.Image(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.ImageColumnContains, p.ImageColumnContainsFolder, p.ImageColumnContainsExtension, p.ResizeAfterUpdate, dt, p.PlayNotification, p.NotificationSound)

        'apply the image properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated object by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedObject(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the object properties
        Dim p As New DP2010.Design.Object(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new object object and set its properties
        Dim o As New DP2010.Runtime.Object(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.ObjectColumnContains, p.ObjectColumnContainsFolder, p.ObjectColumnContainsExtension, dt)

        'apply the object properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated meter by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedMeter(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the meter properties
        Dim p As New DP2010.Design.Meter(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new meter object and set its properties
        Dim o As New DP2010.Runtime.Meter(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.MinimumValue, p.MaximumValue, p.MeterSetProperty, p.Multiplier, p.SetCaption, p.WidthMinimumValue, p.WidthMaximumValue, p.WidthMaximumSize, p.WidthSetCaption, p.HeightMinimumValue, p.HeightMaximumValue, p.HeightMaximumSize, p.HeightSetCaption, p.RotationMinimumValue, p.RotationMaximumValue, p.RotationMinimumRotation, p.RotationMaximumRotation, dt)

        'apply the meter properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated pointer by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedPointer(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the pointer properties
        Dim p As New DP2010.Design.Pointer(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new pointer object and set its properties
        Dim o As New DP2010.Runtime.Pointer(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.ColumnX, p.ColumnY, p.RowNumber, p.ScaleX, p.ScaleY, p.Rotation, p.FontColor, p.FillColor, p.Caption, dt)
        ' The row-based ProcessDuplicated routines read the row from the copied shape, add the
        ' slide's scroll step and refresh from the full table, so design row 1 with step 10 reads
        ' row 11. The pointer also needs the base presentation set before Apply.
        o.ActivePresentation = Me._BasePresentation 'necessary for positioning

        'apply the pointer properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated audio by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedAudio(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the audio properties
        Dim p As New DP2010.Design.Audio(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new audio object and set its properties
        Dim o As New DP2010.Runtime.Audio(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.AudioColumnContains, p.AudioColumnContainsFolder, p.AudioColumnContainsExtension, dt)

        'apply the audio properties
        Call o.Apply()
    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated video by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedVideo(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide)

        'get the video properties
        Dim p As New DP2010.Design.Video(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'increment the row number with the scroll step
        p.RowNumber = p.RowNumber + ScrollStep

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'create a new video object and set its properties
        Dim o As New DP2010.Runtime.Video(False, Me._BasePresentation.FullName, sh, p.DataConnectionID, p.Column, p.RowNumber, p.VideoColumnContains, p.VideoColumnContainsFolder, p.VideoColumnContainsExtension, dt)

        'apply the video properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Increments the properties of a duplicated table by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedTable(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal ScrollingIndex As Integer)

        'get the table properties
        Dim p As New DP2010.Design.Table(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the datatable to the scrolled table data
        Dim NewStartRow As Integer = (ScrollingIndex - 1) * ScrollStep + 1
        ' Window for page ScrollingIndex: for the third page with step 10, (3 − 1) × 10 + 1 = 21,
        ' so the copy shows rows 21 to 30, or fewer at the end of the data.
        dt = ScrollingDataTable(dt, NewStartRow, ScrollStep, 0, False)

        'clean up the scrolling datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a new table object and set its properties
        Dim o As New DP2010.Runtime.Table(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.SpecialRowSelection, p.RowSelectionStartPosition, p.RowSelectionNumberOfRows, p.SpecialColumnSelection, p.ColumnSelection, p.TableFormatLayout, p.TableRulesLayout, dt)

        'apply the table properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Charts page the same way as tables, from the page number. AdjustNumberOfRows only controls
    ''' the empty-row clean-up of the window.
    ''' </summary>
    Private Sub ProcessDuplicatedChart(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal ScrollingIndex As Integer)

        'get the chart properties
        Dim p As New DP2010.Design.Chart(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the graph datatable to the scrolled chart data
        Dim NewStartRow As Integer = (ScrollingIndex - 1) * ScrollStep + 1
        dt = ScrollingDataTable(dt, NewStartRow, ScrollStep, 0, False)

        'clean up the scrolling graph datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a chart object and set its properties
        Dim o As New DP2010.Runtime.Chart(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.ActivateDataSheetWhenUpdating, p.ManualDataSelection, dt, p.PowerPointVersion, False)

        'apply the chart properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Graphs use the same page-number window as tables and charts: with step 10, page 2 shows rows
    ''' 11 to 20.
    ''' </summary>
    Private Sub ProcessDuplicatedGraph(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal ScrollingIndex As Integer)

        'get the graph properties
        Dim p As New DP2010.Design.Graph(Me._BasePresentation, sh)

        'get the scroll step
        Dim ScrollStep As Integer = Me.ScrollStepOfAShape(CInt(p.DataConnectionID), sldprop)

        'get the datatable
        Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)

        'reduce the graph datatable to the scrolled chart data
        Dim NewStartRow As Integer = (ScrollingIndex - 1) * ScrollStep + 1
        dt = ScrollingDataTable(dt, NewStartRow, ScrollStep, 0, False)

        'clean up the scrolling graph datatable using the empty rows adjustment
        If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

        'create a graph object and set its properties
        Dim o As New DP2010.Runtime.Graph(False, sh, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, dt, p.PowerPointVersion)

        'apply the chart properties
        Call o.Apply()

    End Sub

    ''' <summary>
    ''' Increments all duplicated shapes by the scrollstep
    ''' </summary>
    Private Sub ProcessDuplicatedShape(ByVal sh As Microsoft.Office.Interop.PowerPoint.Shape, ByVal sldprop As DP2010.Slide, ByVal ScrollingIndex As Integer)
        ' Unlike ProcessDuplicatedScrollOverShape, this skips shapes not enabled for data and
        ' catches errors per shape. One failing shape is logged and the rest of the slide is still
        ' processed.
        Try
            Dim shp As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, sh)
            If shp.DataPointEnabled Then
                Select Case shp.ShapeType
                    Case DP2010.Design.Shape.enumShapeType.Textbox
                        Call ProcessDuplicatedTextbox(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Image
                        Call ProcessDuplicatedImage(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Object
                        Call ProcessDuplicatedObject(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Meter
                        Call ProcessDuplicatedMeter(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Pointer
                        Call ProcessDuplicatedPointer(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Audio
                        Call ProcessDuplicatedAudio(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Video
                        Call ProcessDuplicatedVideo(sh, sldprop)
                    Case DP2010.Design.Shape.enumShapeType.Table
                        Call ProcessDuplicatedTable(sh, sldprop, ScrollingIndex)
                    Case DP2010.Design.Shape.enumShapeType.Chart
                        Call ProcessDuplicatedChart(sh, sldprop, ScrollingIndex)
                    Case DP2010.Design.Shape.enumShapeType.Graph
                        Call ProcessDuplicatedGraph(sh, sldprop, ScrollingIndex)
                End Select
            End If
        Catch ex As Exception
            LogMessageToFile("IncrementDuplicatedSlide shape error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Increments all duplicated shapes on a slide
    ''' </summary>
    Private Sub IncrementDuplicatedSlide(ByVal BaseSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal DuplicatedSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal ScrollingIndex As Integer)
        ' Used for single-page copies. Settings come from the base slide BaseSlide rather than the
        ' copy, so the scroll step and connection list are those of the original. Each shape,
        ' including items of groups one level down, goes through ProcessDuplicatedShape with the
        ' page number.
        Try
            Dim sldprop As DP2010.Slide = New DP2010.Slide(_BasePresentation, BaseSlide.SlideIndex)

            For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In DuplicatedSlide.Shapes
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                        Call ProcessDuplicatedShape(subsh, sldprop, ScrollingIndex)
                    Next
                Else
                    Call ProcessDuplicatedShape(sh, sldprop, ScrollingIndex)
                End If
            Next
        Catch ex As Exception
            LogMessageToFile("IncrementDuplicatedSlide error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Increments all duplicated shapes on a scrolled slide
    ''' </summary>
    Private Sub IncrementDuplicatedScrollOverSlides(ByVal BaseSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal DuplicatedSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal ScrollingIndex As Integer)
        ' Same walk as IncrementDuplicatedSlide: settings come from the base slide, and each shape
        ' is handled by ProcessDuplicatedShape.
        Try
            Dim sldprop As DP2010.Slide = New DP2010.Slide(_BasePresentation, BaseSlide.SlideIndex)

            For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In DuplicatedSlide.Shapes
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                        Call ProcessDuplicatedShape(subsh, sldprop, ScrollingIndex)
                    Next
                Else
                    Call ProcessDuplicatedShape(sh, sldprop, ScrollingIndex)
                End If
            Next
        Catch ex As Exception
            LogMessageToFile("IncrementDuplicatedSlide error: " & ex.Message)
        End Try
    End Sub

    Private Sub ProcessSlideDataScrolling2(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SlideProperties As DP2010.Slide)
        Dim masterconn As DP2010.Design.SlideDataConnection = SlideProperties.MasterScrollingConnection
        Dim mastershape As Microsoft.Office.Interop.PowerPoint.Shape = SlideProperties.MasterShape
    End Sub

    ''' <summary>
    ''' Expands one data-scrolling slide together with its scroll-over block. For each page after
    ''' the first, every slide of the block is duplicated, filled with that page's window and moved
    ''' in front of the base slides that follow the block. Copies are counted into
    ''' _SnapshotSlideOffset, so later slides map correctly.
    ''' </summary>
    Private Sub ProcessSlideDataScrolling(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SlideProperties As DP2010.Slide)
        Dim masterconn As DP2010.Design.SlideDataConnection = SlideProperties.MasterScrollingConnection
        Dim mastershape As Microsoft.Office.Interop.PowerPoint.Shape = SlideProperties.MasterShape
        Dim slidecount As Double = 0
        Dim hasgrouping As Boolean

        If mastershape IsNot Nothing Then

            LogMessageToFile("Snapshot: Processing data scrolling slide " & Slide.SlideIndex)
            LogMessageToFile("Snapshot: Master scrolling connection is " & masterconn.ID)

            Dim snapshotslide As Microsoft.Office.Interop.PowerPoint.Slide
            Dim snapshotslideShape As Microsoft.Office.Interop.PowerPoint.Shape
            Dim masterrownumber As Double
            Dim dt As DataTable


            ' The original slide gets the connection's click and timing settings as well, matching
            ' what DuplicateSlide gives each copy.
            With _SnapshotPresentation.Slides(_SnapshotSlideOffset + Slide.SlideIndex)
                .SlideShowTransition.AdvanceOnClick = CInt(masterconn.AdvanceSlideOnMouseClick)
                .SlideShowTransition.AdvanceOnTime = CInt(masterconn.AdvanceSlideAfter)
                .SlideShowTransition.AdvanceTime = CSng(masterconn.ScrollTime)
            End With


            'check edge case of scrollover slide length 
            If (masterconn IsNot Nothing) AndAlso (Slide.SlideNumber + masterconn.ScrollOverPages - 1 > _BasePresentation.Slides.Count) Then
                masterconn.ScrollOverPages = 1
            End If

            Dim _param As DP2010.Design.Shape = New DP2010.Design.Shape(Me._BasePresentation, mastershape)

            Select Case _param.ShapeType
                Case DP2010.Design.Shape.enumShapeType.Textbox
                    Dim _mastershape As DP2010.Design.Textbox = New DP2010.Design.Textbox(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    If _DataTable.Rows.Count > 0 Then
                        If SlideProperties.SlideDataConnections IsNot Nothing Then
                            For Each slp As DP2010.Design.SlideDataConnection In SlideProperties.SlideDataConnections
                                If _mastershape.DataConnectionID = slp.ID Then
                                    _DataTable = GroupByDataTable(_mastershape.DataConnectionID, _DataTable, slp)
                                End If
                            Next
                        End If
                    End If

                    ' moves counts the base slides after the block: 10 base slides and a block on
                    ' slides 4 and 5 give 5. MoveTo(Count − moves) then places each new copy just
                    ' in front of those 5, which holds while the slides after the block have not
                    ' yet been expanded.
                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    ' Pages after the first: 25 rows with scroll step 10 gives Int(2.5 + 0.99) − 1
                    ' = 2 passes, subslide 1 and 2. The first page stays on the original slides.
                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            ' subslide counts from 1 here, so page 2 starts at design row + scroll
                            ' step: row 1 with step 10 gives 11, then 21.
                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            ' GetSnapShotShape returns Nothing when the copy has no shape with the
                            ' master's name. The master fill is then skipped, but the other shapes
                            ' are still refreshed.
                            If snapshotslideShape IsNot Nothing Then PopulateTextbox(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, _mastershape.RowNumber + subslide)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Table


                    Dim _mastershape As DP2010.Design.Table = New DP2010.Design.Table(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    If (_DataTable.Rows.Count > 0) Then
                        If SlideProperties.SlideDataConnections IsNot Nothing Then
                            For Each slp As DP2010.Design.SlideDataConnection In SlideProperties.SlideDataConnections
                                If _mastershape.DataConnectionID = slp.ID Then
                                    _DataTable = GroupByDataTable(_mastershape.DataConnectionID, _DataTable, slp)
                                    ' hasgrouping records that the master table's data was
                                    ' grouped. Only then are empty rows stripped from each window,
                                    ' and only when AdjustNumberOfRows is set.
                                    hasgrouping = True
                                End If
                            Next
                        End If
                    End If


                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)
                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            ' Tables page from row 1: page 2 begins at 1 + 1 × 10 = 11 with step
                            ' 10.
                            masterrownumber = 1 + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, False)
                            If _mastershape.AdjustNumberOfRows And hasgrouping Then dt = DataTableRemoveEmptyRows(dt)

                            If snapshotslideShape IsNot Nothing Then PopulateTable(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Chart


                    Dim _mastershape As DP2010.Design.Chart = New DP2010.Design.Chart(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)
                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = 1 + subslide * masterconn.ScrollStep

                            ' Charts pass True, so empty rows are removed from each window.
                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, True)

                            If snapshotslideShape IsNot Nothing Then PopulateChart(snapshotslide, snapshotslideShape, _mastershape, dt)

                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, 1 + subslide)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Graph


                    Dim _mastershape As DP2010.Design.Graph = New DP2010.Design.Graph(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)
                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = 1 + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, 0, True)

                            If snapshotslideShape IsNot Nothing Then PopulateGraph(snapshotslide, snapshotslideShape, _mastershape, dt)

                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, 1 + subslide)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Image

                    Dim _mastershape As DP2010.Design.Image = New DP2010.Design.Image(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1


                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)
                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulateImage(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Object

                    Dim _mastershape As DP2010.Design.Object = New DP2010.Design.Object(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1


                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulateObject(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Meter


                    Dim _mastershape As DP2010.Design.Meter = New DP2010.Design.Meter(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulateMeter(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Pointer


                    Dim _mastershape As DP2010.Design.Pointer = New DP2010.Design.Pointer(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulatePointer(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Audio


                    Dim _mastershape As DP2010.Design.Audio = New DP2010.Design.Audio(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulateAudio(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

                Case DP2010.Design.Shape.enumShapeType.Video


                    Dim _mastershape As DP2010.Design.Video = New DP2010.Design.Video(Me._BasePresentation, mastershape)
                    Dim _DataTable As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, _mastershape.DataConnectionID)

                    Dim moves As Double = _BasePresentation.Slides.Count - (Slide.SlideIndex + masterconn.ScrollOverPages - 1)

                    For subslide As Double = 1 To Int(_DataTable.Rows.Count / masterconn.ScrollStep + 0.99) - 1

                        For i As Double = Slide.SlideIndex To Slide.SlideIndex + masterconn.ScrollOverPages - 1

                            snapshotslide = DuplicateSlide(CInt(_SnapshotSlideOffset + i), masterconn)
                            snapshotslideShape = GetSnapShotShape(snapshotslide, mastershape.Name)

                            snapshotslide.MoveTo(_SnapshotPresentation.Slides.Count - moves)

                            masterrownumber = _mastershape.RowNumber + subslide * masterconn.ScrollStep

                            dt = ScrollingDataTable(_DataTable, masterrownumber, masterconn.ScrollStep, _mastershape.RowNumber - 1, False)

                            If snapshotslideShape IsNot Nothing Then PopulateVideo(snapshotslide, snapshotslideShape, _mastershape, dt)
                            ProcessOtherShapes(Slide, snapshotslide, mastershape, masterconn, dt, masterrownumber)
                            slidecount += 1
                        Next
                    Next

            End Select

            _SnapshotSlideOffset += slidecount

        End If
    End Sub

    ''' <summary>
    ''' Duplicates snapshot slide SlideIndex; PowerPoint places the copy right after its source. The
    ''' copy receives the connection's click and timing settings, and a progress event is raised.
    ''' Media shapes whose play settings run across later slides (StopAfterSlides above 0) are
    ''' deleted from the copy, so only the original carries them. Returns the copy, fetched again by
    ''' its index.
    ''' </summary>
    Private Function DuplicateSlide(ByVal SlideIndex As Integer, ByVal ScrollingInfo As DP2010.Design.SlideDataConnection) As Microsoft.Office.Interop.PowerPoint.Slide
        LogMessageToFile("Snapshot: Duplicating slide")
        Dim slrange As Microsoft.Office.Interop.PowerPoint.SlideRange = _SnapshotPresentation.Slides(SlideIndex).Duplicate
        With _SnapshotPresentation.Slides(slrange.SlideIndex)
            .SlideShowTransition.AdvanceOnClick = CInt(ScrollingInfo.AdvanceSlideOnMouseClick)
            .SlideShowTransition.AdvanceOnTime = CInt(ScrollingInfo.AdvanceSlideAfter)
            .SlideShowTransition.AdvanceTime = CSng(ScrollingInfo.ScrollTime)
            If _RaiseEvents Then RaiseEvent DataScrollingWorkProgressReported()

            ' Walks shapes from last to first because each Delete renumbers the shapes after it.
            For i As Integer = .Shapes.Count To 1 Step -1
                Dim sh As Microsoft.Office.Interop.PowerPoint.Shape
                sh = .Shapes(i)
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoMedia Then
                    If sh.AnimationSettings.PlaySettings.StopAfterSlides > 0 Then
                        sh.Delete()
                    End If
                End If
            Next

            Return _SnapshotPresentation.Slides(slrange.SlideIndex)
        End With
    End Function


    ''' <summary>
    ''' Duplicates slides StartSlideIndex to StartSlideIndex + NumberOfSlides − 1 and moves each
    ''' copy behind the block, in source order. For start 4 and 3 slides, the copy of 4 lands at 5
    ''' and moves to 7, leaving the originals at 4 to 6; the copies of 5 and 6 then move to 8 and 9.
    ''' Each copy gets the connection's timing, a progress event and the same media removal as
    ''' DuplicateSlide.
    ''' </summary>
    Private Sub DuplicateSlideRange(ByVal StartSlideIndex As Integer, ByVal NumberOfSlides As Integer, ByVal ScrollingInfo As DP2010.Design.SlideDataConnection)
        LogMessageToFile("Snapshot: Duplicating slide range")
        Dim SlidesDuplicated As Integer = 0
        For i As Integer = StartSlideIndex To StartSlideIndex + NumberOfSlides - 1
            Dim slrange As Microsoft.Office.Interop.PowerPoint.SlideRange = _SnapshotPresentation.Slides(i).Duplicate
            slrange.MoveTo(StartSlideIndex + NumberOfSlides + SlidesDuplicated)

            With slrange
                .SlideShowTransition.AdvanceOnClick = CInt(ScrollingInfo.AdvanceSlideOnMouseClick)
                .SlideShowTransition.AdvanceOnTime = CInt(ScrollingInfo.AdvanceSlideAfter)
                .SlideShowTransition.AdvanceTime = CSng(ScrollingInfo.ScrollTime)
                If _RaiseEvents Then RaiseEvent DataScrollingWorkProgressReported()

                For v As Integer = .Shapes.Count To 1 Step -1
                    Dim sh As Microsoft.Office.Interop.PowerPoint.Shape
                    sh = .Shapes(v)
                    If sh.Type = Microsoft.Office.Core.MsoShapeType.msoMedia Then
                        If sh.AnimationSettings.PlaySettings.StopAfterSlides > 0 Then
                            sh.Delete()
                        End If
                    End If
                Next
                SlidesDuplicated += 1
            End With
        Next
    End Sub

    ''' <summary>
    ''' Finds a shape by name regardless of case. It searches a group's items before the group
    ''' itself and returns the first match. Only one level of grouping is searched, and Nothing is
    ''' returned when no shape matches.
    ''' </summary>
    Private Function GetSnapShotShape(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal shapename As String) As Microsoft.Office.Interop.PowerPoint.Shape

        For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In slide.Shapes
            If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                For Each lsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                    If lsh.Name.ToUpper = shapename.ToUpper Then
                        Return lsh
                    End If
                Next
            End If

            If sh.Name.ToUpper = shapename.ToUpper Then
                Return sh
            End If

        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Fills a snapshot textbox from its design settings and the window the caller cut, not the
    ''' full table, then applies it at once. The other Populate routines do the same for their shape
    ''' types.
    ''' </summary>
    Private Sub PopulateTextbox(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Textbox, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Textbox(False, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.NoRowText, props.EmptyText, props.PrefixText, props.SuffixText, props.Alternate, props.AlternateInterval, props.LimitTextLength, props.LimitTextMaximumLength, props.AutoAdjustFontSize, props.DynamicFontSizeMinimumCharacters, props.DynamicFontSizeMaximumCharacters, props.DynamicFontSizeMinimumFont, props.DynamicFontSizeMaximumFont, props.IsTicker, props.TickerDuration, props.TickerDirection, props.TickerRepeatText, props.Formatting, props.Rules, DataTable, props.PlayNotification, props.NotificationSound, CStr(props.UseVoiceQueueNumbers), props.UseTextToSpeech, props.VoiceName, props.VoiceText, props.VoiceSayValue, props.VoicePrefix, props.VoiceSuffix)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The table receives only the rows of its window, so its row count follows the window's size.
    ''' </summary>
    Private Sub PopulateTable(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Table, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Table(False, Shape, props.DataConnectionID, props.CopyColumnNameInFirstRow, props.AdjustNumberOfRows, props.AdjustNumberOfColumns, props.StartFillingRowsAt, props.StartFillingColumnsAt, props.SpecialRowSelection, props.RowSelectionStartPosition, props.RowSelectionNumberOfRows, props.SpecialColumnSelection, props.ColumnSelection, props.TableFormatLayout, props.TableRulesLayout, DataTable)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The image is built with the base file name as well as the window, and the row comes from the
    ''' design settings.
    ''' </summary>
    Private Sub PopulateImage(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Image, ByVal DataTable As DataTable)
        Dim FileOrFolderName As String = Me._BasePresentation.FullName
        Dim dp As New DP2010.Runtime.Image(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.ImageColumnContains, props.ImageColumnContainsFolder, props.ImageColumnContainsExtension, props.ResizeAfterUpdate, DataTable, props.PlayNotification, props.NotificationSound)

        dp.Apply()
    End Sub

    ''' <summary>
    ''' The chart is filled from the window; windows for charts are cut with empty rows already
    ''' removed.
    ''' </summary>
    Private Sub PopulateChart(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Chart, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Chart(False, Shape, props.DataConnectionID, props.CopyColumnNameInFirstRow, props.AdjustNumberOfRows, props.AdjustNumberOfColumns, props.SwitchRowsColumns, props.StartFillingRowsAt, props.StartFillingColumnsAt, props.ActivateDataSheetWhenUpdating, props.ManualDataSelection, DataTable, props.PowerPointVersion, False)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' Same as the chart fill, for graphs.
    ''' </summary>
    Private Sub PopulateGraph(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Graph, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Graph(False, Shape, props.DataConnectionID, props.CopyColumnNameInFirstRow, props.AdjustNumberOfRows, props.AdjustNumberOfColumns, props.SwitchRowsColumns, props.StartFillingRowsAt, props.StartFillingColumnsAt, DataTable, props.PowerPointVersion)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The object reads its design row from the window it is given.
    ''' </summary>
    Private Sub PopulateObject(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Object, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Object(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.ObjectColumnContains, props.ObjectColumnContainsFolder, props.ObjectColumnContainsExtension, DataTable)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The meter reads its design row from the window; the scale settings come from the design
    ''' object unchanged.
    ''' </summary>
    Private Sub PopulateMeter(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Meter, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Meter(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.MinimumValue, props.MaximumValue, props.MeterSetProperty, props.Multiplier, props.SetCaption, props.WidthMinimumValue, props.WidthMaximumValue, props.WidthMaximumSize, props.WidthSetCaption, props.HeightMinimumValue, props.HeightMaximumValue, props.HeightMaximumSize, props.HeightSetCaption, props.RotationMinimumValue, props.RotationMaximumValue, props.RotationMinimumRotation, props.RotationMaximumRotation, DataTable)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The pointer reads both of its columns from the window at its design row.
    ''' </summary>
    Private Sub PopulatePointer(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Pointer, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Pointer(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.ColumnX, props.ColumnY, props.RowNumber, props.ScaleX, props.ScaleY, props.Rotation, props.FontColor, props.FillColor, props.Caption, DataTable)
        dp.ActivePresentation = Me._BasePresentation 'necessary for positioning
        dp.Apply()
    End Sub


    ''' <summary>
    ''' The audio shape reads its design row from the window.
    ''' </summary>
    Private Sub PopulateAudio(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Audio, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Audio(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.AudioColumnContains, props.AudioColumnContainsFolder, props.AudioColumnContainsExtension, DataTable)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' The video shape reads its design row from the window.
    ''' </summary>
    Private Sub PopulateVideo(ByVal Slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal props As DP2010.Design.Video, ByVal DataTable As DataTable)
        Dim dp As New DP2010.Runtime.Video(False, Me._BasePresentation.FullName, Shape, props.DataConnectionID, props.Column, props.RowNumber, props.VideoColumnContains, props.VideoColumnContainsFolder, props.VideoColumnContainsExtension, DataTable)
        dp.Apply()
    End Sub

    ''' <summary>
    ''' Refreshes every shape on a copy except the master itself, including items of groups one
    ''' level down, by passing each to ProcessOtherShapesRealShape with the master's page
    ''' information. Settings come from the base slide BaseSlide.
    ''' </summary>
    Private Sub ProcessOtherShapes(ByVal BaseSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SnapshotSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal MasterConnection As DP2010.Design.SlideDataConnection, ByVal MasterDataTable As DataTable, ByVal MasterRowNumber As Double)

        Dim sldprop As DP2010.Slide = New DP2010.Slide(Me._BasePresentation, BaseSlide.SlideIndex)

        For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In SnapshotSlide.Shapes
            If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                For Each subsh As Microsoft.Office.Interop.PowerPoint.Shape In sh.GroupItems
                    ProcessOtherShapesRealShape(BaseSlide, SnapshotSlide, MasterShape, MasterConnection, MasterDataTable, MasterRowNumber, sldprop, subsh)
                Next
            Else
                ProcessOtherShapesRealShape(BaseSlide, SnapshotSlide, MasterShape, MasterConnection, MasterDataTable, MasterRowNumber, sldprop, sh)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Handles one non-master shape on a copy. Clocks are re-applied with auto refresh off. For
    ''' bound shapes, MasterRowNumber is rescaled by the scroll step of the shape's connection when
    ''' that connection is listed on the slide, and the first listed match wins. Because
    ''' MasterRowNumber is passed by value, the rescale affects only this call. Row-based shapes
    ''' then read p.RowNumber + MasterRowNumber − 1.
    ''' </summary>
    Private Sub ProcessOtherShapesRealShape(ByVal BaseSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal SnapshotSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal MasterShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal MasterConnection As DP2010.Design.SlideDataConnection, ByVal MasterDataTable As DataTable, ByVal MasterRowNumber As Double, ByVal sldprop As DP2010.Slide, ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape)

        Dim of_slide As Microsoft.Office.Interop.PowerPoint.Slide
        Dim tf_slide As Microsoft.Office.Interop.PowerPoint.Slide
        of_slide = MasterShape.Parent
        tf_slide = Shape.Parent

        Dim of_shape, tf_shape As String
        of_shape = MasterShape.Id
        tf_shape = Shape.Id


        Dim of_slide_index, tf_slide_index As String
        of_slide_index = of_slide.SlideNumber
        tf_slide_index = tf_slide.SlideNumber


        ' The master shape is skipped by comparing IDs, since the caller has already filled the
        ' copy's master.
        If MasterShape.Id <> Shape.Id Then
            Dim TypeOfShape As DP2010.Design.Shape.enumShapeType = New DP2010.Design.Shape(Me._BasePresentation, Shape).ShapeType

            Select Case TypeOfShape
                Case DP2010.Design.Shape.enumShapeType.Clock
                    Dim p As New DP2010.Design.Clock(Me._BasePresentation, Shape)
                    Dim o As New DP2010.Runtime.Clock(False, Shape, p.FormatCode, p.CustomFormat, p.ConvertToTimeZone, p.TimeZone)
                    o.AutoRefresh = False
                    o.Apply()


                Case DP2010.Design.Shape.enumShapeType.Textbox
                    Dim p As New DP2010.Design.Textbox(Me._BasePresentation, Shape)

                    Dim ScrollStep As Double = -1
                    Dim ShapeIsInDocumentScrolling As Boolean = False
                    For Each docscrollingconnection As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                        If p.DataConnectionID = docscrollingconnection.ID Then
                            ScrollStep = docscrollingconnection.ScrollStep
                            ' Textboxes multiply the page value by the step: 2 with step 10
                            ' becomes 20, read as row p.RowNumber + 19.
                            MasterRowNumber = MasterRowNumber * ScrollStep
                            Exit For
                        End If
                    Next
                    Dim dt As DataTable = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    ' Only data from the master connection is grouped, so a textbox on that
                    ' connection reads the same grouped rows as the master.
                    If p.DataConnectionID = MasterConnection.ID Then dt = GroupByDataTable(p.DataConnectionID, dt, MasterConnection)
                    Dim o As New DP2010.Runtime.Textbox(False, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.NoRowText, p.EmptyText, p.PrefixText, p.SuffixText, p.Alternate, p.AlternateInterval, p.LimitTextLength, p.LimitTextMaximumLength, p.AutoAdjustFontSize, p.DynamicFontSizeMinimumCharacters, p.DynamicFontSizeMaximumCharacters, p.DynamicFontSizeMinimumFont, p.DynamicFontSizeMaximumFont, p.IsTicker, p.TickerDuration, p.TickerDirection, p.TickerRepeatText, p.Formatting, p.Rules, dt, p.PlayNotification, p.NotificationSound, CStr(p.UseVoiceQueueNumbers), p.UseTextToSpeech, p.VoiceName, p.VoiceText, p.VoiceSayValue, p.VoicePrefix, p.VoiceSuffix)
                    Call o.Apply()

                Case DP2010.Design.Shape.enumShapeType.Table
                    Dim p As New DP2010.Design.Table(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If

                    If p.DataConnectionID = MasterConnection.ID Then dt = GroupByDataTable(p.DataConnectionID, dt, MasterConnection)

                    Dim ScrollStep As Double = -1
                    For Each docscrollingconnection As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                        If p.DataConnectionID = docscrollingconnection.ID Then
                            ScrollStep = docscrollingconnection.ScrollStep
                            ' Tables turn the page value into a first row: page 2 with step 10
                            ' gives (2 − 1) × 10 + 1 = 11.
                            MasterRowNumber = (MasterRowNumber - 1) * ScrollStep + 1
                            Exit For
                        End If
                    Next
                    dt = ScrollingDataTable(dt, MasterRowNumber, ScrollStep, 0, False)
                    If p.AdjustNumberOfRows Then dt = DataTableRemoveEmptyRows(dt)

                    Dim o As New DP2010.Runtime.Table(False, Shape, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.SpecialRowSelection, p.RowSelectionStartPosition, p.RowSelectionNumberOfRows, p.SpecialColumnSelection, p.ColumnSelection, p.TableFormatLayout, p.TableRulesLayout, dt)
                    Call o.Apply()


                Case DP2010.Design.Shape.enumShapeType.Chart
                    Dim p As New DP2010.Design.Chart(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If

                    Dim ScrollStep As Double = -1
                    For Each docscrollingconnection As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                        If p.DataConnectionID = docscrollingconnection.ID Then
                            ScrollStep = docscrollingconnection.ScrollStep
                            MasterRowNumber = MasterRowNumber * ScrollStep
                            Exit For
                        End If
                    Next

                    ' Charts are cut with the master connection's step, not the step found above,
                    ' and empty rows are removed from the window.
                    dt = ScrollingDataTable(dt, MasterRowNumber, MasterConnection.ScrollStep, 0, True)
                    Dim o As New DP2010.Runtime.Chart(False, Shape, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, p.ActivateDataSheetWhenUpdating, p.ManualDataSelection, dt, p.PowerPointVersion, False)
                    Call o.Apply()


                Case DP2010.Design.Shape.enumShapeType.Graph
                    Dim p As New DP2010.Design.Graph(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If

                    Dim ScrollStep As Double = -1
                    For Each docscrollingconnection As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                        If p.DataConnectionID = docscrollingconnection.ID Then
                            ScrollStep = docscrollingconnection.ScrollStep
                            MasterRowNumber = MasterRowNumber * ScrollStep
                            Exit For
                        End If
                    Next
                    ' For a graph that scrolls, the loop deletes rows up to MasterRowNumber − 1,
                    ' bounded by the row count, and AcceptChanges commits those deletions before
                    ' the window is cut.
                    If sldprop.IsDataScrolling(Shape) Then
                        For i As Integer = 1 To CInt(MasterRowNumber - 1)
                            If i <= dt.Rows.Count Then
                                dt.Rows(i - 1).Delete()
                            End If
                        Next
                        dt.AcceptChanges()
                    End If
                    dt = ScrollingDataTable(dt, MasterRowNumber, MasterConnection.ScrollStep, 0, True)
                    Dim o As New DP2010.Runtime.Graph(False, Shape, p.DataConnectionID, p.CopyColumnNameInFirstRow, p.AdjustNumberOfRows, p.AdjustNumberOfColumns, p.SwitchRowsColumns, p.StartFillingRowsAt, p.StartFillingColumnsAt, dt, p.PowerPointVersion)
                    Call o.Apply()


                Case DP2010.Design.Shape.enumShapeType.Image
                    Dim p As New DP2010.Design.Image(Me._BasePresentation, Shape)
                    Dim ScrollStep As Double = -1
                    For Each docscrollingconnection As DP2010.Design.SlideDataConnection In sldprop.SlideDataConnections
                        If p.DataConnectionID = docscrollingconnection.ID Then
                            ScrollStep = docscrollingconnection.ScrollStep
                            MasterRowNumber = MasterRowNumber * ScrollStep
                            Exit For
                        End If
                    Next
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Image(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.ImageColumnContains, p.ImageColumnContainsFolder, p.ImageColumnContainsExtension, p.ResizeAfterUpdate, dt, p.PlayNotification, p.NotificationSound)
                    Call o.Apply()


                Case DP2010.Design.Shape.enumShapeType.Object
                    Dim p As New DP2010.Design.Object(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Object(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.ObjectColumnContains, p.ObjectColumnContainsFolder, p.ObjectColumnContainsExtension, dt)
                    Call o.Apply()

                Case DP2010.Design.Shape.enumShapeType.Meter
                    Dim p As New DP2010.Design.Meter(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Meter(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.MinimumValue, p.MaximumValue, p.MeterSetProperty, p.Multiplier, p.SetCaption, p.WidthMinimumValue, p.WidthMaximumValue, p.WidthMaximumSize, p.WidthSetCaption, p.HeightMinimumValue, p.HeightMaximumValue, p.HeightMaximumSize, p.HeightSetCaption, p.RotationMinimumValue, p.RotationMaximumValue, p.RotationMinimumRotation, p.RotationMaximumRotation, dt)
                    Call o.Apply()

                Case DP2010.Design.Shape.enumShapeType.Pointer
                    Dim p As New DP2010.Design.Pointer(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Pointer(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.ColumnX, p.ColumnY, p.RowNumber + MasterRowNumber - 1, p.ScaleX, p.ScaleY, p.Rotation, p.FontColor, p.FillColor, p.Caption, dt)
                    o.ActivePresentation = Me._BasePresentation 'necessary for positioning
                    Call o.Apply()

                Case DP2010.Design.Shape.enumShapeType.Audio
                    Dim p As New DP2010.Design.Audio(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Audio(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.AudioColumnContains, p.AudioColumnContainsFolder, p.AudioColumnContainsExtension, dt)
                    Call o.Apply()

                Case DP2010.Design.Shape.enumShapeType.Video
                    Dim p As New DP2010.Design.Video(Me._BasePresentation, Shape)
                    Dim dt As DataTable
                    If p.DataConnectionID = MasterConnection.ID Then
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    Else
                        dt = Me._DataServer.GetData(Me._BasePresentation.FullName, p.DataConnectionID)
                    End If
                    Dim o As New DP2010.Runtime.Video(False, Me._BasePresentation.FullName, Shape, p.DataConnectionID, p.Column, p.RowNumber + MasterRowNumber - 1, p.VideoColumnContains, p.VideoColumnContainsFolder, p.VideoColumnContainsExtension, dt)
                    Call o.Apply()


            End Select
        End If

    End Sub

    ''' <summary>
    ''' Breaks the link of every top-level image shape on each slide of Presentation, logging the
    ''' shape name and source file first. A failure on one shape is logged and the loop moves on; a
    ''' failure outside the shape loop ends it silently. Images inside groups are not visited.
    ''' </summary>
    Public Sub BreakAllLinks(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation)

        Try
            ' Only this first log call is made under the lock on PPLIB.Logging; the later log
            ' calls here run without it.
            SyncLock PPLIB.Logging
                LogMessageToFile("Snapshot: Breaking links ")
            End SyncLock
            For Each sl As Microsoft.Office.Interop.PowerPoint.Slide In Presentation.Slides
                For Each sh As Microsoft.Office.Interop.PowerPoint.Shape In sl.Shapes
                    Try
                        Select Case New Design.Shape(Presentation, sh).ShapeType
                            Case Design.Shape.enumShapeType.Image
                                Dim filename As String = sh.LinkFormat.SourceFullName
                                LogMessageToFile("Snapshot: Breaking link on " & sh.Name & " with filename " & sh.LinkFormat.SourceFullName)
                                sh.LinkFormat.BreakLink()
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Error on breaking link: " & ex.Message)
                    End Try
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Per-slide, per-connection paging state for the Save As path. SlideIndex and ConnectiondID
    ''' identify the entry, and ScrollStep is the connection's step rounded to an integer. LastValue
    ''' is the first 1-based row for the file being written; it starts at 1 and advances by
    ''' ScrollStep after each file.
    ''' </summary>
    Friend Class SnapShotSaveSlideConnectionInfo
        Friend SlideIndex As Integer
        Friend ConnectiondID As String
        Friend ScrollStep As Integer
        Friend LastValue As Integer
    End Class

End Class
End Namespace
