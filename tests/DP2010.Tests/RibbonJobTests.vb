Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The ribbon's connection, slide and shape buttons on a presentation with an XML connection and
''' query, and a text box on its first slide bound to the query.
''' </summary>
<Collection("Started add-in")>
Public Class RibbonJobTests
    Private ReadOnly _AddIn As StartedAddIn
    Private ReadOnly _Pres As PowerPoint.Presentation
    Private ReadOnly _Shp As PowerPoint.Shape
    ''' <summary>
    ''' One fixed temp path shared by every test; the constructor writes the two-row content into it
    ''' before each test, so a test that rewrites the file does not affect the next one.
    ''' </summary>
    Private ReadOnly _File As String = Path.Combine(Path.GetTempPath(), "RibbonJobTests.xml")

    Public Sub New(AddIn As StartedAddIn)
        _AddIn = AddIn
        _ProductCapabilities_ShowMessageBox = False
        _ProductCapabilities_ShowFormTips = False
        ' The two Row elements give query 2 two rows, North at row 1 and South at row 2, which the
        ' assertions below index into.
        IO.File.WriteAllText(_File, "<Sales><Row><Region>North</Region></Row><Row><Region>South</Region></Row></Sales>")
        _Pres = _AddIn.App.Presentations.Add()
        _Pres.Slides.Add(1)
        _Shp = _Pres.Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 40)
        ' The connection list is stored through the Presentation wrapper on DPFW.DataServer;
        ' XMLQuery(1, ...) yields connection 1 and query 2.
        Dim PresProps As New Presentation(_Pres, DPFW.DataServer)
        PresProps.DataConnections = XMLQuery(1, "Sales file", "Sales")
        ' Binds the text box to query 2, column Region, row 1, so it shows North until the file's
        ' data change.
        Dim Textbox As New Design.Textbox(_Pres, _Shp, "")
        Textbox.DataConnectionID = 2
        Textbox.Column = "Region"
        Textbox.RowNumber = 1
        ' Selecting the text box makes it the selection that the shape buttons act on.
        _AddIn.App.ActiveWindow.SelectShapes(_Shp)
    End Sub

    ''' <summary>
    ''' Builds a connection and a query beneath it that read the same file: the query gets ID + 1
    ''' and names ID as its parent, while the connection's parent is -1. For example, ID 1 gives
    ''' connections 1 and 2, and ID 3 gives 3 and 4.
    ''' </summary>
    Private Function XMLQuery(ByVal ID As Double, ByVal Name As String, ByVal QueryName As String) As List(Of DataServer.DataConnection)
        Dim Connection As New DataServer.DataConnection(_Pres, ID, "", DataServer.enumConnectionLevel.Connection, -1)
        Connection.Type = DataServer.enumConnectionTypes.XMLFile
        Connection.Name = Name
        Connection.XMLFile.Filename = _File
        Dim Query As New DataServer.DataConnection(_Pres, ID + 1, "", DataServer.enumConnectionLevel.Query, ID)
        Query.Type = DataServer.enumConnectionTypes.XMLFile
        Query.Name = QueryName
        Query.XMLFile.Filename = _File
        ' The Row elements of the file become the rows of the query's table.
        Query.XMLFile.DataTable = "Row"
        Return New List(Of DataServer.DataConnection) From {Connection, Query}
    End Function

    ''' <summary>
    ''' Clicks a ribbon button (or runs Open) and, once the dialog of type T it opens is up, runs
    ''' Answer on it and closes it if Answer left it open. Returns whether the dialog came up.
    ''' </summary>
    Private Shared Function Answer(Of T As Form)(ByVal Button As Microsoft.Office.Tools.Ribbon.RibbonButton, ByVal Answered As Action(Of T)) As Boolean
        ' Uses the button's click as the Open action of the overload below.
        Return Answer(Of T)(AddressOf Button.PerformClick, Answered)
    End Function

    ''' <summary>
    ''' Open shows a modal dialog and returns only when it closes, so the dialog is found from a
    ''' WinForms timer: its ticks run on this thread inside the dialog's message loop. Every 50 ms a
    ''' tick looks for an open, visible form of type T.
    ''' </summary>
    Private Shared Function Answer(Of T As Form)(ByVal Open As Action, ByVal Answered As Action(Of T)) As Boolean
        Dim Seen As Boolean = False
        Dim Clicker As New Timer With {.Interval = 50}
        AddHandler Clicker.Tick, Sub()
                                     Dim d As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                     ' Seen makes Answered run only once. This matters when Answer
                                     ' is nested: the outer timer keeps ticking inside the inner
                                     ' dialog's loop and must not answer its own dialog again.
                                     If d Is Nothing OrElse Not d.Visible OrElse Seen Then Exit Sub
                                     Seen = True
                                     Answered(d)
                                     ' Closes the dialog only if Answered left it open, so that
                                     ' Open can return.
                                     If d.Visible Then d.Close()
                                 End Sub
        Clicker.Start()
        Try
            Open()
        Finally
            ' Stopped in Finally so that a throwing Open leaves no timer ticking into later tests;
            ' if no T ever showed, Seen stays False.
            Clicker.Stop()
        End Try
        Return Seen
    End Function

    <Fact>
    Public Sub TheShapeAndSlideDialogsListTheConnectionsByName()
        Dim Ribbon As Ribbon = Globals.Ribbons.Ribbon1
        Dim Listed As New List(Of String)
        ' Each dialog lists entries as "connection name | query name", and there is one query, so
        ' each list adds exactly one entry.
        Assert.True(Answer(Of ShapeTextbox)(Ribbon.ButtonShapesTextbox, Sub(d) Listed.AddRange(d.ComboBoxConnections.Items.Cast(Of String))))
        Assert.True(Answer(Of SlideProperties)(Ribbon.ButtonSlideProperties, Sub(d) Listed.AddRange(d.ComboBoxConnectionObjects.Items.Cast(Of String))))
        Assert.Equal({"Sales file | Sales", "Sales file | Sales"}, Listed.ToArray())
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub SlideScrollingListsTheConnectionsInUseOnTheSlide()
        Dim Listed As New List(Of String)
        ' Only query 2 is in use on slide 1, through the text box, so a single entry is expected.
        Assert.True(Answer(Of SlideScrolling)(Globals.Ribbons.Ribbon1.ButtonSlideScrolling, Sub(d) Listed.AddRange(d.ListBoxAvailableConnections.Items.Cast(Of String))))
        Assert.Equal({"Sales file | Sales"}, Listed.ToArray())
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub AConnectionSavedInTheListIsOfferedToTheShapesAtOnce()
        ' Registers the presentation with the data server so that DataConnections(_Pres.FullName)
        ' can be read after the dialog closes.
        DPFW.DataServer.AddServer(New Presentation(_Pres, DPFW.DataServer))
        Assert.True(Answer(Of Connections)(Globals.Ribbons.Ribbon1.ButtonConnections,
                                           Sub(d)
                                               ' The list is replaced with connection 3 and query 4
                                               ' and saved with OK.
                                               d.DataConnections = XMLQuery(3, "More sales", "More")
                                               d.OK_Button.PerformClick()
                                           End Sub))
        ' The expected IDs are 2, the constructor's query, and 4, the query just saved; the
        ' connection IDs 1 and 3 are not expected.
        Assert.Equal({2.0, 4.0}, DPFW.DataServer.DataConnections(_Pres.FullName).Select(Function(c) c.ID).OrderBy(Function(i) i).ToArray())
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub RefreshReadsTheDataAgainAndOKUpdatesTheShapes()
        DPFW.DataServer.AddServer(New Presentation(_Pres, DPFW.DataServer))
        ' Before the file changes, row 0 of query 2 reads North.
        Assert.Equal("North", DPFW.DataServer.GetData(_Pres.FullName, 2).Rows(0)("Region"))
        ' Same structure with new values, so a shape that shows Nord can only come from reading
        ' the file again.
        IO.File.WriteAllText(_File, "<Sales><Row><Region>Nord</Region></Row><Row><Region>Zuid</Region></Row></Sales>")
        ' Spinning starts True, so the assertion on it fails if the dialog is never answered.
        Dim Status As String = Nothing, Spinning As Boolean = True
        Assert.True(Answer(Of OpenConnections)(Globals.Ribbons.Ribbon1.ButtonConnectionsRefreshData,
                                               Sub(d)
                                                   ' Row 1 of the dialog's table is the first
                                                   ' connection: column 2 holds its status text and
                                                   ' column 1 a control that should be hidden once
                                                   ' loading is done.
                                                   Status = d.TableLayoutPanelDataConnections.GetControlFromPosition(2, 1).Text
                                                   Spinning = d.TableLayoutPanelDataConnections.GetControlFromPosition(1, 1).Visible
                                                   d.OK_Button.PerformClick()
                                               End Sub))
        ' "2 record(s)" matches the file's two Row elements.
        Assert.StartsWith("2 record(s)", Status)
        Assert.False(Spinning)
        ' After OK, the text box bound to row 1 shows the new first row.
        Assert.Equal("Nord", _Shp.TextFrame.TextRange.Text)
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub RefreshFillsTheChartsWorkbookAndTheGraphsDataSheetWithTheQuerysRows()
        ' Adds a numeric Total column. North's 12.5 and South's 7 are compared as strings below,
        ' because the sheet cells return numbers.
        IO.File.WriteAllText(_File, "<Sales><Row><Region>North</Region><Total>12.5</Total></Row><Row><Region>South</Region><Total>7</Total></Row></Sales>")
        Dim ChartShape As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddChart2()
        Dim GraphShape As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddOLEObject(ClassName:="MSGraph.Chart.8")
        Dim Chart As New Design.Chart(_Pres, ChartShape, "")
        Chart.DataConnectionID = 2
        ' The asserts show the chart's workbook starting data at row 2 under a header cell "Total"
        ' in B1. The graph's data sheet also gets the column names Region and Total in row 1.
        Chart.StartFillingRowsAt = 2
        Dim Graph As New Design.Graph(_Pres, GraphShape, "")
        Graph.DataConnectionID = 2
        Graph.CopyColumnNameInFirstRow = True
        Graph.StartFillingRowsAt = 2
        DPFW.DataServer.AddServer(New Presentation(_Pres, DPFW.DataServer))
        Assert.True(Answer(Of OpenConnections)(Globals.Ribbons.Ribbon1.ButtonConnectionsRefreshData, Sub(d) d.OK_Button.PerformClick()))
        Dim Sheet As Object = ChartShape.Chart.ChartData.Workbook.Worksheets(1)
        Dim DataSheet As Microsoft.Office.Interop.Graph.DataSheet = CType(GraphShape.OLEFormat.Object, Microsoft.Office.Interop.Graph.Chart).Application.DataSheet
        Assert.Equal({"Total", "North", "12.5", "South", "7"}, {Sheet.Cells(1, 2).Value, Sheet.Cells(2, 1).Value, CStr(Sheet.Cells(2, 2).Value), Sheet.Cells(3, 1).Value, CStr(Sheet.Cells(3, 2).Value)})
        ' A1:B3 covers the header row plus the two data rows in two columns.
        Assert.Equal("Sheet1!$A$1:$B$3", ChartShape.Chart.SourceData)
        Assert.Equal({"Region", "Total", "North", "12.5", "South", "7"}, {DataSheet.Cells(1, 1).Value, DataSheet.Cells(1, 2).Value, DataSheet.Cells(2, 1).Value, CStr(DataSheet.Cells(2, 2).Value), DataSheet.Cells(3, 1).Value, CStr(DataSheet.Cells(3, 2).Value)})
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' Three rows, with Total typed as Double; the table goes straight into Runtime.Chart, so no
    ''' connection is read.
    ''' </summary>
    Private Function ChartTable() As DataTable
        Dim Table As New DataTable()
        Table.Columns.Add("Region")
        Table.Columns.Add("Total", GetType(Double))
        Table.Rows.Add("North", 12.5)
        Table.Rows.Add("South", 7)
        Table.Rows.Add("East", 3)
        Return Table
    End Function

    <Fact>
    Public Sub ScrollingPastTheLastRowBlanksTheRowsOfTheEarlierPage()
        Dim ChartShape As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddChart2()
        Dim SlideProps As New Slide(_Pres, 1)
        ' ScrollStep 2 pages the three rows as North, South and then East alone.
        SlideProps.SlideDataConnections = New List(Of Design.SlideDataConnection) From {New Design.SlideDataConnection(_Pres.Slides(1), 2) With {.ScrollEnabled = True, .ScrollStep = 2, .ScrollTime = 1}}
        Dim Chart As New Runtime.Chart(False, ChartShape, 2, False, False, False, False, 2, 1, False, False, ChartTable(), 16, False)
        Chart.SlideProperties = SlideProps
        Chart.Apply()
        ' After one scroll the second page holds only East, so row 3 must be blanked rather than
        ' keep South from the first page.
        Chart.ScrollNextWorker()
        Dim Sheet As Object = ChartShape.Chart.ChartData.Workbook.Worksheets(1)
        Assert.Equal({"East", "3", "", ""}, {CStr(Sheet.Cells(2, 1).Value), CStr(Sheet.Cells(2, 2).Value), CStr(Sheet.Cells(3, 1).Value), CStr(Sheet.Cells(3, 2).Value)})
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub BlankOnSaveEmptiesEveryColumnTheChartFilled()
        Dim ChartShape As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddChart2()
        Dim Chart As New Runtime.Chart(False, ChartShape, 2, False, False, False, False, 2, 1, False, False, ChartTable(), 16, False)
        Chart.Apply()
        ' The assertion checks rows 2 and 4, the first and last of the three data rows, in both
        ' columns.
        Chart.BlankOnSave_Set()
        Dim Sheet As Object = ChartShape.Chart.ChartData.Workbook.Worksheets(1)
        Assert.Equal({"", "", "", ""}, {CStr(Sheet.Cells(2, 1).Value), CStr(Sheet.Cells(2, 2).Value), CStr(Sheet.Cells(4, 1).Value), CStr(Sheet.Cells(4, 2).Value)})
        _Pres.Close()
    End Sub

    <Fact>
    Public Sub AChartAlreadyQueuedLeavesTheOtherChartsBusyFlagAndQueueEntry()
        Dim ChartShape As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddChart2()
        Dim Chart As New Runtime.Chart(False, ChartShape, 2, False, False, False, False, 2, 1, False, False, ChartTable(), 16, False)
        ' Puts this chart's name in the shared queue and sets the busy flag, as if another run
        ' already held it; Apply must leave both as they were.
        ChartProcessingList.Add(Nothing, ChartShape.Name)
        ChartProcessingBusy = True
        Try
            Chart.Apply()
            Assert.True(ChartProcessingBusy)
            Assert.True(ChartProcessingList.Contains(ChartShape.Name))
        Finally
            ' Restored in Finally because both are shared state that later tests in the collection
            ' see.
            ChartProcessingBusy = False
            ChartProcessingList.Remove(ChartShape.Name)
        End Try
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' Inspect marks the message of a text box bound to a column the table lacks as an error.
    ''' </summary>
    <Fact>
    Public Sub InspectShowsAMissingColumnAsAnError()
        ' The Sales query's table has only a Region column, so Country is missing.
        Dim Textbox As New Design.Textbox(_Pres, _Shp, "") With {.Column = "Country"}
        DPFW.DataServer.AddServer(New Presentation(_Pres, DPFW.DataServer))
        Dim f As New PresentationInspect
        f.Inspect(_Pres, DPFW.DataServer)
        ' ShowDialog is modal; closing the form on Shown lets it return after the form that
        ' Inspect filled has been shown once.
        AddHandler f.Shown, Sub() f.Close()
        f.ShowDialog()
        ' The messages are the third level of the tree: the root nodes, their children, then the
        ' children of those.
        Dim Messages = f.TreeViewInspectOutput.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode))
        ' Single also requires this message to appear exactly once.
        Assert.Equal(Drawing.Color.Red, Messages.Single(Function(n) n.Text = "Table does not contains column Country").BackColor)
        f.Dispose()
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' The list and an editor it opened are disposed once closed: left to the finalizer, a dialog
    ''' that owned a message box was laid out on its thread, its fonts gone, and the host died.
    ''' </summary>
    <Fact>
    Public Sub TheConnectionListAndACancelledEditorAreDisposedOnceClosed()
        Dim List As Connections = Nothing, Editor As XMLConnection = Nothing
        Assert.True(Answer(Of Connections)(Globals.Ribbons.Ribbon1.ButtonConnections,
                                           Sub(d)
                                               List = d
                                               ' Selects the first connection under the XML node,
                                               ' the Sales file, so that Edit opens the XML editor.
                                               d.TreeViewConnections.SelectedNode = d.TreeViewConnections.Nodes("XML").Nodes(0)
                                               ' A nested Answer: Answered only captures the
                                               ' editor, so the inner Answer closes it, which
                                               ' counts as cancelling. The outer Answer then closes
                                               ' the list.
                                               Answer(Of XMLConnection)(AddressOf d.ButtonEditConnection.PerformClick, Sub(x) Editor = x)
                                           End Sub))
        Assert.True(Editor.IsDisposed)
        Assert.True(List.IsDisposed)
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' A snapshot repeats a two-slide scroll-over block once for each further page of its data.
    ''' </summary>
    <Fact>
    Public Sub ASnapshotRepeatsAScrollOverBlockForEachPage()
        ' A second slide makes slides 1 and 2 one two-slide block.
        _Pres.Slides.Add(2)
        ' Saved so the presentation has a file path as its FullName.
        _Pres.SaveAs(Path.Combine(Path.GetTempPath(), "RibbonJobTests.pptx"))
        Dim Scroll As New Design.SlideDataConnection(_Pres.Slides(1), 2)
        Scroll.ScrollEnabled = True
        Scroll.ScrollStep = 1
        ' With ScrollStep 1 the two rows make two pages; two pages of a two-slide block give four
        ' slides, with North on slide 1 and South on slide 3.
        Scroll.ScrollOverPages = 2
        Dim Slide As New Slide(_Pres, 1)
        Slide.SlideDataConnections = New List(Of Design.SlideDataConnection) From {Scroll}
        DPFW.DataServer.AddServer(New Presentation(_Pres, DPFW.DataServer))
        Dim Snapshot As PowerPoint.Presentation = New Runtime.Snapshot().GenerateSnapshot(_AddIn.App, _Pres, DPFW.DataServer, False, False)
        Assert.Equal(4, Snapshot.Slides.Count)
        Assert.Equal({"North", "South"}, {Snapshot.Slides(1).Shapes(1).TextFrame.TextRange.Text, Snapshot.Slides(3).Shapes(1).TextFrame.TextRange.Text})
        Snapshot.Close()
        ' The snapshot is a separate file, so it is deleted once closed.
        IO.File.Delete(Snapshot.FullName)
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' A web image with no picture file name is captured into a temporary picture that replaces
    ''' the shape on its slide.
    ''' </summary>
    <Fact>
    Public Sub AWebImageWithoutAPictureFileIsCapturedIntoATemporaryPicture()
        Dim Pic As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddPicture(_File, MsoTriState.msoFalse, MsoTriState.msoTrue, 10, 60, 100, 80)
        ' The fifth argument, the picture file name, is empty here; that is the case under test.
        Dim Web As New Runtime.WebsiteImage(False, _Pres.FullName, Pic, "http://localhost/", "", False, 800, 600, 30, 1, True, False, False, False, 0)
        Web.Apply()
        ' Apply puts a new shape in place of the original one.
        Assert.NotSame(Pic, Web.Shape)
        Assert.True(File.Exists(Web.Shape.LinkFormat.SourceFullName))
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' Snapshot Save As on the ribbon writes one file per row of the slide's scrolling connection,
    ''' each named from the column chosen in its dialog.
    ''' </summary>
    <Fact>
    Public Sub SnapshotSaveAsWritesAFileNamedFromTheColumnForEachRow()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "RibbonJobTests.SaveAs")
        ' The folder is emptied and recreated so that only the files written by this run are
        ' counted.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        _Pres.SaveAs(Path.Combine(Path.GetTempPath(), "RibbonJobTests.pptx"))
        Dim Slide As New Slide(_Pres, 1)
        Slide.SlideDataConnections = New List(Of Design.SlideDataConnection) From {New Design.SlideDataConnection(_Pres.Slides(1), 2) With {.ScrollEnabled = True, .ScrollStep = 1}}
        Dim Done As New Timer With {.Interval = 50}
        ' Closes any form whose type is named MessageBoxForm while the save runs, so that a
        ' message shown at the end cannot block the click.
        AddHandler Done.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(m) m.GetType.Name = "MessageBoxForm").ToList.ForEach(Sub(m) m.Close())
        Done.Start()
        Assert.True(Answer(Of SnapshotGenerationSaveAs)(Globals.Ribbons.Ribbon1.ButtonPresentationSnapshotSaveAs,
                                                        Sub(d)
                                                            d.TextBoxTargetFolder.Text = Folder
                                                            d.OK_Button.PerformClick()
                                                        End Sub))
        Done.Stop()
        ' ScrollStep 1 makes one file per row, named from the row's Region value.
        Assert.Equal({"North.pptx", "South.pptx"}, Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        _Pres.Close()
    End Sub

    ''' <summary>The captures of the picture file that the add-in's log shows.</summary>
    Private Function CaptureCount(ByVal Picture As String) As Integer
        ' Counts whole log lines that mention this picture's capture; callers compare the count
        ' before and after a run.
        Return _AddIn.LogText().Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains("CaptureWebpageThread saving as " & Picture))
    End Function

    ''' <summary>
    ''' A web image refreshing every 50 ms whose capture takes longer (held here at its first log
    ''' line) is captured once, not once a tick: one picture replaces the shape.
    ''' </summary>
    <Fact>
    Public Sub AWebImageCaptureLongerThanItsRefreshIsNotStartedAgainMeanwhile()
        Dim Pic As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddPicture(_File, MsoTriState.msoFalse, MsoTriState.msoTrue, 10, 60, 100, 80)
        Dim Picture As String = Path.Combine(Path.GetTempPath(), "RibbonJobTests.jpg")
        ' The picture file exists, empty, before the capture writes to it.
        File.WriteAllText(Picture, "")
        ' A refresh rate of 0.05 is the 50 ms interval in the summary above.
        Dim Web As New Runtime.WebsiteImage(False, _Pres.FullName, Pic, "http://localhost/", Picture, False, 800, 600, 30, 0, True, False, False, True, 0.05)
        Dim Before As Integer = CaptureCount(Picture)
        ' While this lock is held, the capture's logging waits on it, so a capture that has
        ' started stays in progress. During the 600 ms that Alive is True, about twelve 50 ms
        ' refresh ticks pass.
        SyncLock PPLIB.Logging
            Web.Alive = True
            Threading.Thread.Sleep(600)
            Web.Alive = False
        End SyncLock
        ' Polls for up to 100 × 50 ms = 5 s until the shape has been replaced.
        For i As Integer = 1 To 100
            If Web.Shape IsNot Pic Then Exit For
            Threading.Thread.Sleep(50)
        Next
        ' A further second lets any second capture reach the log before it is counted.
        Threading.Thread.Sleep(1000)
        Assert.Equal(Before + 1, CaptureCount(Picture))
        ' The single replacement picture takes the next shape ID, and the slide keeps two shapes:
        ' the text box and the picture.
        Assert.Equal(Pic.Id + 1, Web.Shape.Id)
        Assert.Equal(2, _Pres.Slides(1).Shapes.Count)
        _Pres.Close()
    End Sub

    ''' <summary>
    ''' A web image refreshing during a slide show stops refreshing when the show ends.
    ''' </summary>
    <Fact>
    Public Sub AWebImageStopsRefreshingWhenTheSlideShowEnds()
        Dim Picture As String = Path.Combine(Path.GetTempPath(), "RibbonJobTests.Show.jpg")
        File.WriteAllText(Picture, "")
        Dim Pic As PowerPoint.Shape = _Pres.Slides(1).Shapes.AddPicture(Picture, MsoTriState.msoTrue, MsoTriState.msoFalse, 10, 60, 100, 80)
        ' The image is bound through its design properties, so the slide show itself starts the
        ' refreshing.
        Dim Web As New Design.WebsiteImage(_Pres, Pic, "") With {.URL = "http://localhost/", .PictureFilename = Picture, .RefreshContinuously = True, .RefreshRate = 0.05}
        Dim Before As Integer = CaptureCount(Picture)
        _Pres.SlideShowSettings.Run()
        Threading.Thread.Sleep(500)
        ' The show runs with 50 ms refreshes for 500 ms, and 300 ms after the exit the count is
        ' taken.
        _Pres.SlideShowWindow.View.Exit()
        Threading.Thread.Sleep(300)
        Dim Ended As Integer = CaptureCount(Picture)
        Threading.Thread.Sleep(500)
        Assert.True(Ended > Before)
        ' No further capture may be logged in the 500 ms after the count.
        Assert.Equal(Ended, CaptureCount(Picture))
        _Pres.Close()
    End Sub

End Class
