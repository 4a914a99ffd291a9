Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports DP2010.Modules
Imports Xunit
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The shape jobs of the ribbon (row +1, clear), the table and textbox rules, and the steps every
''' data provider applies to its table and to the settings it keeps in a tag.
''' </summary>
Public Class FunctionsTests

    Private Shared Function NewTextbox(ByRef Pres As PowerPoint.Presentation) As PowerPoint.Shape
        Pres = New PowerPoint.Application().Presentations.Add()
        Pres.Slides.Add(1)
        Return Pres.Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 40)
    End Function

    Private Shared Function Sales() As DataTable
        Dim t As New DataTable("Sales")
        t.Columns.Add("Region", GetType(String))
        t.Columns.Add("Amount", GetType(Double))
        t.Columns.Add("Note", GetType(String))
        t.Rows.Add("North", 50, "a")
        t.Rows.Add("South", 300, "b")
        t.Rows.Add("North", 120, "c")
        t.Rows.Add("North", 200, "d")
        t.Rows.Add("South", 90, "e")
        Return t
    End Function

    <Fact>
    Public Sub RowPlusOneAndClearFindTheDataTextbox()
        Dim Pres As PowerPoint.Presentation = Nothing
        Dim Shp As PowerPoint.Shape = NewTextbox(Pres)
        Dim Settings As New DP2010.Design.Textbox(Pres, Shp)
        Settings.Column = "Amount"
        Settings.RowNumber = 2

        Dim Shape As New DP2010.Design.Shape(Pres, Shp)
        Assert.Equal(DP2010.Design.Shape.enumShapeType.Textbox, Shape.ShapeType)
        Shape.RowNumberPlusOne()
        Assert.Equal(3.0, Settings.RowNumber)

        Shape.Clear()
        Assert.False(Shape.DataPointEnabled)
        Assert.Equal(0, Shp.Tags.Count)
    End Sub

    ''' <summary>
    ''' Slide scrolling: a slide scrolls when one of its data shapes is bound to a connection whose
    ''' scrolling is switched on in the slide's settings.
    ''' </summary>
    <Fact>
    Public Sub SlideScrollsThroughItsBoundTextbox()
        Dim Pres As PowerPoint.Presentation = Nothing
        Dim Shp As PowerPoint.Shape = NewTextbox(Pres)
        Dim Settings As New DP2010.Design.Textbox(Pres, Shp)
        Settings.DataConnectionID = 4
        Settings.RowNumber = 1

        Dim Slide As New DP2010.Slide(Pres, 1)
        Dim Scroll As New DP2010.Design.SlideDataConnection(Pres.Slides(1), 4)
        Scroll.ScrollEnabled = True
        Scroll.ScrollStep = 1
        Slide.SlideDataConnections = New List(Of DP2010.Design.SlideDataConnection) From {Scroll}
        Assert.Equal(4.0, Slide.MasterScrollingConnection.ID)
        Assert.True(Slide.IsDataScrolling)

        Settings.DataConnectionID = 5
        Assert.False(Slide.IsDataScrolling)
    End Sub

    <Fact>
    Public Sub NumericRuleLessThanColoursTheText()
        Dim Pres As PowerPoint.Presentation = Nothing
        Dim Shp As PowerPoint.Shape = NewTextbox(Pres)
        Dim Rule As New DP2010.Design.Rule
        Rule.Enabled = True
        Rule.RuleCondition.Column = "Amount"
        Rule.RuleCondition.Comparison = DP2010.Design.Rule.enumRuleComparison.LessThan
        Rule.RuleCondition.Value = "100"
        Rule.RuleAction.SetForeColor = True
        Rule.RuleAction.ForeColor = System.Drawing.Color.Red.ToArgb
        Dim Rules As New List(Of DP2010.Design.Rule) From {Rule}
        Dim Data As DataTable = Sales()

        ' Row 2 holds 300: not below 100, the text keeps its colour.
        DP2010.Runtime.Rules.Apply(False, DP2010.Runtime.Rules.enumRuleShapeType.Textbox, Shp, 0, 0, Rules, Nothing, Data, 2)
        Assert.NotEqual(RGB(255, 0, 0), Shp.TextFrame.TextRange.Font.Color.RGB)
        ' Row 1 holds 50.
        DP2010.Runtime.Rules.Apply(False, DP2010.Runtime.Rules.enumRuleShapeType.Textbox, Shp, 0, 0, Rules, Nothing, Data, 1)
        Assert.Equal(RGB(255, 0, 0), Shp.TextFrame.TextRange.Font.Color.RGB)
    End Sub

    <Fact>
    Public Sub PasswordsAndMultiLineSqlSurviveATag()
        Dim Password As String = "s3cr=t; ~!"
        Dim Stored As String = EncryptString(Password)
        Assert.NotEqual(Password, Stored)
        Assert.Equal(Password, EncryptString(Stored))

        Dim Sql As String = "SELECT *" & vbCrLf & "FROM [Sales]" & vbLf & "WHERE x = 'C:\new'"
        Dim OneLine As String = EncodeSQLOneLine(Sql)
        Assert.DoesNotContain(vbLf, OneLine)
        Assert.DoesNotContain(vbCr, OneLine)
        Assert.Equal(Sql, DecodeSQLOneLine(OneLine))
        Assert.Equal("SELECT 1", DecodeSQLOneLine("SELECT 1"))
    End Sub

    <Fact>
    Public Sub VariablesGoIntoSqlAndUrls()
        Dim Variables As New NameValueCollection From {{"Region", "North West"}}
        Assert.Equal("WHERE Region = 'North West' AND `Other` = 1",
                     SQLUseVariables("p.pptx", "WHERE Region = '`region`' AND `Other` = 1", Variables))
        Assert.Equal("https://h/x?r=North%20West", URLUseVariables("p.pptx", "https://h/x?r=`Region`", Variables))
        Assert.Equal("SELECT `a`", SQLUseVariables("p.pptx", "SELECT `a`", Nothing))
    End Sub

    ''' <summary>
    ''' The order the providers apply: filter, sort, row window, columns, row numbers.
    ''' </summary>
    <Fact>
    Public Sub ProviderStepsShapeTheTable()
        Dim Variables As New NameValueCollection From {{"Region", "North"}}
        Dim t As DataTable = FilterDataTable("p.pptx", Sales(), "Region = '`Region`'", Variables)
        Assert.Equal(3, t.Rows.Count)
        t = SortDataLocal(t, "Amount", "", "Missing", "D", "", "")
        Assert.Equal({200.0, 120.0, 50.0}, t.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Amount"))).ToArray)
        t = FilterSpecialRowSelection(t, 2, 5)
        Assert.Equal(2, t.Rows.Count)
        t = FilterSpecialColumnSelection(t, "3, 1-2, 9")
        Assert.Equal({"Note", "Region", "Amount"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        t = AddRowNumber(t)
        Assert.Equal("RowNumber", t.Columns(0).ColumnName)
        Assert.Equal({1, 2}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray)
        Assert.Equal("c", t.Rows(0)("Note"))

        Dim ds As New DataSet
        ds.Tables.Add(Sales())
        Assert.Equal(2, FilterSpecialRowSelection(ds, 4, 0).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub GroupingStartsEachScrollPageWithANewGroup()
        Dim Pres As PowerPoint.Presentation = Nothing
        NewTextbox(Pres)
        Dim Scroll As New DP2010.Design.SlideDataConnection(Pres.Slides(1), 4)
        Scroll.ScrollStep = 2
        Scroll.GroupBy = True
        Scroll.GroupByColumn = "Region"
        Dim t As DataTable = SortDataLocal(Sales(), "Region", "", "", "", "", "")

        Dim Grouped As DataTable = GroupByDataTable(4, t, Scroll)
        ' North x3 fills a page and a half, so one empty row ends it; South x2 fills the next page.
        Assert.Equal(6, Grouped.Rows.Count)
        Assert.True(IsDBNull(Grouped.Rows(3)("Region")))
        Assert.Equal("South", Grouped.Rows(4)("Region"))
        Assert.Equal(5, DataTableRemoveEmptyRows(Grouped).Rows.Count)
        Assert.Same(t, GroupByDataTable(5, t, Scroll))
    End Sub

    <Fact>
    Public Sub OnlyChangedDataCountsAsNew()
        Dim Old As DataTable = Sales()
        Assert.True(DataTableModified(Nothing, Old))
        Assert.False(DataTableModified(Old, Sales()))
        Dim Changed As DataTable = Sales()
        Changed.Rows(4)("Amount") = 91
        Assert.True(DataTableModified(Old, Changed))
    End Sub

    <Fact>
    Public Sub AnchorValuesBecomeHyperlinks()
        Dim Value As String = "<a href=""https://example.org/x?a=1"" title='More'>Sales <b>up</b></a>"
        Assert.True(IsHyperlink(Value))
        Assert.Equal("https://example.org/x?a=1", HyperlinkLink(Value))
        Assert.Equal("More", HyperlinkScreenTip(Value))
        Assert.Equal("Sales up", HyperlinkDisplayText(Value))
        Assert.False(IsHyperlink("Sales"))
        Assert.Equal("Sales", HyperlinkDisplayText("Sales"))
    End Sub

    ''' <summary>
    ''' A scrolling Graph fills its page from StartFillingRowsAt, one data row a sheet row.
    ''' </summary>
    <Fact>
    Public Sub AScrollingGraphFillsItsFirstPage()
        Dim Pres As PowerPoint.Presentation = Nothing
        NewTextbox(Pres)
        Dim GraphShape As PowerPoint.Shape = Pres.Slides(1).Shapes.AddOLEObject(ClassName:="MSGraph.Chart.8")
        Dim Scroll As New DP2010.Design.SlideDataConnection(Pres.Slides(1), 4)
        Scroll.ScrollEnabled = True
        Scroll.ScrollStep = 2
        Dim Slide As New DP2010.Slide(Pres, 1)
        Slide.SlideDataConnections = New List(Of DP2010.Design.SlideDataConnection) From {Scroll}
        Dim Graph As New DP2010.Runtime.Graph(False, GraphShape, 4, True, False, False, False, 2, 1, Sales(), 16)
        Graph.SlideProperties = Slide
        Graph.Apply()
        Dim DataSheet As Microsoft.Office.Interop.Graph.DataSheet = CType(GraphShape.OLEFormat.Object, Microsoft.Office.Interop.Graph.Chart).Application.DataSheet
        Assert.Equal({"Region", "North", "South", ""}, {DataSheet.Cells(1, 1).Value, DataSheet.Cells(2, 1).Value, DataSheet.Cells(3, 1).Value, DataSheet.Cells(4, 1).Value})
        Assert.Equal("300", CStr(DataSheet.Cells(3, 2).Value))
    End Sub

    ''' <summary>
    ''' A width meter maps its minimum to no width and its maximum to the maximum size.
    ''' </summary>
    <Fact>
    Public Sub AWidthMeterScalesFromItsMinimum()
        Dim Pres As PowerPoint.Presentation = Nothing
        Dim Shp As PowerPoint.Shape = NewTextbox(Pres)
        Dim Meter As New DP2010.Runtime.Meter(False, "", Shp, 4, "Amount", 3, 0, 0, DP2010.Design.Meter.enumMeterSetProperty.Width, 1, False,
                                              50, 150, 200, False, 0, 0, 0, False, 0, 0, 0, 0, Sales())
        Dim SetProperty As DP2010.Design.Meter.enumMeterSetProperty
        Dim Width As Double
        Meter.Apply(SetProperty, Width, 0)
        ' Row 3 holds 120: 70 of the 100 between 50 and 150.
        Assert.Equal(140.0, Width, 6)
    End Sub

    ''' <summary>
    ''' Text that is no number keeps its text under a number format, as under no format.
    ''' </summary>
    <Fact>
    Public Sub CellFormattingKeepsTextThatIsNoNumber()
        Dim Number As New DP2010.Design.Formatting.CellFormatting
        Number.Type = DP2010.Design.Formatting.enumCellFormatType.Number
        Assert.Equal("n/a", Number.FormatValue("n/a"))
        Assert.Equal("n/a", New DP2010.Design.Formatting.CellFormatting().FormatValue("n/a"))
    End Sub

End Class

''' <summary>
''' Every dialog in the build opens: InitializeComponent reads its icon and pictures from the
''' form's resources, and the dialogs take the product icon from My.Resources. Some dialogs read
''' the active presentation as they open, as their buttons need one.
''' </summary>
<Collection("Started add-in")>
Public Class FormResourcesTests
    Private ReadOnly _AddIn As StartedAddIn

    Public Sub New(AddIn As StartedAddIn)
        _AddIn = AddIn
    End Sub

    <Fact>
    Public Sub EveryDialogOpensWithItsResources()
        Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        Dim Forms = GetType(DP2010.FormTip).Assembly.GetTypes().Where(Function(t) GetType(Form).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).ToList
        Assert.NotEmpty(Forms)
        For Each FormType As Type In Forms
            Using Dialog As Form = CType(Activator.CreateInstance(FormType), Form)
                Assert.NotNull(Dialog.Icon)
            End Using
        Next
        Assert.Equal(16, Global.DP2010.My.Resources.ProductIcon.Width)
        Pres.Close()
    End Sub

    ''' <summary>
    ''' A new pointer has no scale stored, so its dialog offers the slide's height as the Y scale.
    ''' </summary>
    <Fact>
    Public Sub ANewPointerTakesTheSlideHeightAsItsYScale()
        Dim Pres As Microsoft.Office.Interop.PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        Using Dialog As New ShapePointer With {.ScaleX = 0, .ScaleY = 0}
            Dialog.Loaded()
            Assert.Equal(CDbl(Pres.PageSetup.SlideHeight), Dialog.ScaleY)
        End Using
        Pres.Close()
    End Sub

End Class
