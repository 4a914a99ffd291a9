Imports System.IO
Imports Xunit
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The add-in started as the host starts it (tools runtime: constructor, Initialize, data
''' bindings, ribbons, FinishInitialization), once per test run, since its Globals are set once.
''' </summary>
Public Class StartedAddIn
    ''' <summary>
    ''' A single PowerPoint instance, created with the fixture and shared by every test in the
    ''' collection.
    ''' </summary>
    Public ReadOnly App As New PowerPoint.Application

    ''' <summary>
    ''' Gives the add-in the application object for any service type that App is an instance of, and
    ''' Nothing for any other type.
    ''' </summary>
    Private Class Services
        Implements IServiceProvider
        Private ReadOnly _App As PowerPoint.Application
        Public Sub New(App As PowerPoint.Application)
            _App = App
        End Sub
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType.IsInstanceOfType(_App), _App, Nothing)
        End Function
    End Class

    Public Sub New()
        ' Typed as IEntryPoint so that the runtime's entry calls can be made directly, each once,
        ' on this one object.
        Dim AddIn As Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint = New DataPoint(New Microsoft.Office.Tools.Factory, New Services(App))
        AddIn.Initialize()
        AddIn.InitializeDataBindings()
        AddIn.CreateRibbonObjects()
        AddIn.FinishInitialization()
    End Sub

    Public Function LogText() As String
        ' Takes the same Logging lock that tests hold to stall logging, so the file is read
        ' between writes; a missing log file gives "".
        SyncLock PPLIB.Logging
            Return If(File.Exists(PPLIB.Logging.LogFile), File.ReadAllText(PPLIB.Logging.LogFile), "")
        End SyncLock
    End Function
End Class

''' <summary>
''' xUnit creates one StartedAddIn for all classes tagged "Started add-in" and runs their tests one
''' after another, never in parallel with each other.
''' </summary>
<CollectionDefinition("Started add-in")>
Public Class StartedAddInCollection
    Implements ICollectionFixture(Of StartedAddIn)
End Class

<Collection("Started add-in")>
Public Class StartTests
    Private ReadOnly _AddIn As StartedAddIn

    Public Sub New(AddIn As StartedAddIn)
        _AddIn = AddIn
    End Sub

    ''' <summary>
    ''' The new text box is returned through Shp; the presentation has one slide holding only that
    ''' shape.
    ''' </summary>
    Private Function NewPresentationWithShape(ByRef Shp As PowerPoint.Shape) As PowerPoint.Presentation
        Dim Pres As PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        Pres.Slides.Add(1)
        Shp = Pres.Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 40)
        Return Pres
    End Function

    <Fact>
    Public Sub StartupCreatesTheFrameworkWithItsLibraryAndRibbon()
        Assert.NotNull(DPFW)
        Assert.NotNull(PPLIB)
        Assert.NotNull(Globals.Ribbons.Ribbon1)
        ' The add-in's startup writes this line to the log.
        Assert.Contains("Startup " & _ProgramName, _AddIn.LogText())
    End Sub

    <Fact>
    Public Sub SelectingADataPointShapeEnablesTheRowButtonsAndPlusOneStepsItsRow()
        Dim Shp As PowerPoint.Shape = Nothing
        Dim Pres As PowerPoint.Presentation = NewPresentationWithShape(Shp)
        Dim Textbox As New Design.Textbox(Pres, Shp, "")
        Textbox.RowNumber = 2
        Dim Ribbon As Ribbon = Globals.Ribbons.Ribbon1

        _AddIn.App.ActiveWindow.SelectShapes(Shp)
        Assert.True(Ribbon.ButtonShapesPlus1.Enabled)
        ' Plus 1 steps the row from 2 to 3; a fresh Textbox wrapper reads the stored row back from
        ' the shape.
        Ribbon.ButtonShapesPlus1.PerformClick()
        Assert.Equal(3.0, New Design.Textbox(Pres, Shp, "").RowNumber)

        ' Once Clear has run, the shape is no longer bound, so selecting it again leaves the row
        ' button disabled.
        Ribbon.ButtonShapesClear.PerformClick()
        _AddIn.App.ActiveWindow.SelectShapes(Shp)
        Assert.False(Ribbon.ButtonShapesPlus1.Enabled)
        Pres.Close()
    End Sub

    <Fact>
    Public Sub SavingADataPointPresentationSignsItUnlicensedAndTheSignatureSurvivesReopening()
        Dim Shp As PowerPoint.Shape = Nothing
        Dim Pres As PowerPoint.Presentation = NewPresentationWithShape(Shp)
        Dim Textbox As New Design.Textbox(Pres, Shp, "")
        Textbox.RowNumber = 1
        ' A GUID in the name keeps runs from colliding with files left behind.
        Dim FileName As String = Path.Combine(Path.GetTempPath(), "dp-start-" & Guid.NewGuid().ToString("N") & ".pptx")

        Pres.SaveAs(FileName)
        Pres.Close()
        Dim Reopened As PowerPoint.Presentation = _AddIn.App.Presentations.Open(FileName)

        ' The tags are read from the reopened file, so they must have been written by the save.
        Assert.Equal("0", Reopened.Tags("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE"))
        Assert.Equal("DP15STD", Reopened.Tags("PRESENTATIONPOINT DATAPOINT PRODUCTCODE"))
        Reopened.Close()
        File.Delete(FileName)
    End Sub

    <Fact>
    Public Sub ASlideShowBegunStepsAndEndsAndFillsATextboxFromItsXMLQuery()
        Dim Shp As PowerPoint.Shape = Nothing
        Dim Pres As PowerPoint.Presentation = NewPresentationWithShape(Shp)
        Dim File As String = Path.Combine(Path.GetTempPath(), "dp-start-" & Guid.NewGuid().ToString("N") & ".xml")
        IO.File.WriteAllText(File, "<Sales><Row><Region>North</Region></Row><Row><Region>South</Region></Row></Sales>")
        Dim Connection As New DataServer.DataConnection(Pres, 1, "", DataServer.enumConnectionLevel.Connection, -1)
        Connection.Type = DataServer.enumConnectionTypes.XMLFile
        Connection.Name = "Sales file"
        Connection.XMLFile.Filename = File
        Dim Query As New DataServer.DataConnection(Pres, 2, "", DataServer.enumConnectionLevel.Query, 1)
        Query.Type = DataServer.enumConnectionTypes.XMLFile
        Query.Name = "Sales"
        Query.XMLFile.Filename = File
        Query.XMLFile.DataTable = "Row"
        Dim PresProps As New Presentation(Pres, DPFW.DataServer)
        PresProps.DataConnections = New List(Of DataServer.DataConnection) From {Connection, Query}
        Dim Textbox As New Design.Textbox(Pres, Shp, "")
        Textbox.DataConnectionID = 2
        Textbox.Column = "Region"
        ' Row 2 of the query is South, the value the slide show must fill in.
        Textbox.RowNumber = 2
        Pres.Slides.Add(2)
        ' Only the log written after this point is checked, through Substring(LogBefore).
        Dim LogBefore As Integer = _AddIn.LogText().Length

        Pres.SlideShowSettings.Run()
        Assert.NotNull(DPFW.SlideShow)
        ' Read while the show is running, after its start has filled the text box.
        Dim Shown As String = Shp.TextFrame.TextRange.Text
        Pres.SlideShowWindow.View.Next()
        Pres.SlideShowWindow.View.Exit()

        Dim Log As String = _AddIn.LogText().Substring(LogBefore)
        Assert.Equal("South", Shown)
        Assert.Null(DPFW.SlideShow)
        Assert.Contains("SlideShowBegin " & Pres.FullName & " done.", Log)
        Assert.Contains("StopSlideShow completely done!", Log)
        ' The show's log, from begin to stop, must contain no "Error" anywhere.
        Assert.DoesNotContain("Error", Log)
        Pres.Close()
        IO.File.Delete(File)
    End Sub

End Class
