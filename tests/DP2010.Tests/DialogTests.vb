Imports System.Windows.Forms
Imports System.Data
Imports Xunit
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The dialogs as their callers use them: filled, shown, OK clicked, values read back. Message
''' boxes are off, so a refused OK leaves the dialog open, and it is then closed with Cancel.
''' </summary>
<Collection("Started add-in")>
Public Class DialogTests
    Private ReadOnly _AddIn As StartedAddIn

    Public Sub New(AddIn As StartedAddIn)
        _AddIn = AddIn
        ' xUnit runs the constructor before every test, so each test starts with message boxes and
        ' tips off.
        _ProductCapabilities_ShowMessageBox = False
        _ProductCapabilities_ShowFormTips = False
    End Sub

    ''' <summary>
    ''' Shows the dialog, clicks OK once it is up and returns what ShowDialog gives: OK when the
    ''' dialog accepted, Cancel when it stayed open.
    ''' </summary>
    Friend Shared Function ClickOK(ByVal Dialog As Form, ByVal OK As Button) As DialogResult
        ' Shown fires once the form is up inside ShowDialog's modal loop. Shown handlers a test
        ' added before calling this run first, so they can set up the dialog before the OK click.
        AddHandler Dialog.Shown, Sub()
                                     OK.PerformClick()
                                     ' If the OK handler left the form open without a result,
                                     ' setting DialogResult on the modal form closes it, and
                                     ' ShowDialog returns Cancel.
                                     If Dialog.Visible AndAlso Dialog.DialogResult = DialogResult.None Then Dialog.DialogResult = DialogResult.Cancel
                                 End Sub
        Return Dialog.ShowDialog()
    End Function

    <Fact>
    Public Sub ConnectionOptionsRefusesAnEmptyOrBrokenFilterAndHandsBackTheSort()
        Dim Sample As New DataTable
        Sample.Columns.Add("Name")
        ' Amount is typed Double, so a numeric filter on it can be checked.
        Sample.Columns.Add("Amount", GetType(Double))

        ' Filtering is switched on with an empty filter text, so OK is refused even though the
        ' sort is valid.
        Dim d As New ConnectionOptions With {.DataTable = Sample, .SortData = True, .Filter = True, .FilterText = ""}
        d.ComboBoxSortColumn1.SelectedItem = "Amount"
        ' Index 1 stands for descending and is handed back as "D".
        d.ComboBoxSortAD1.SelectedIndex = 1
        Assert.Equal(DialogResult.Cancel, ClickOK(d, d.OK_Button))

        ' The filter names a column the table doesn't have, so OK is refused.
        d = New ConnectionOptions With {.DataTable = Sample, .Filter = True, .FilterText = "Price > 3"}
        Assert.Equal(DialogResult.Cancel, ClickOK(d, d.OK_Button))

        d = New ConnectionOptions With {.DataTable = Sample, .SortData = True, .Filter = True, .FilterText = "Amount > 3", .DoNotRefreshBetweenBegin = 1200}
        d.ComboBoxSortColumn1.SelectedItem = "Amount"
        d.ComboBoxSortAD1.SelectedIndex = 1
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        Assert.Equal("Amount", d.SortColumn1)
        Assert.Equal("D", d.SortAD1)
        ' With no second sort column chosen, SortColumn2 comes back as "".
        Assert.Equal("", d.SortColumn2)
        Assert.Equal(1200.0, d.DoNotRefreshBetweenBegin)
    End Sub

    <Fact>
    Public Sub CopyPastesTheDataPointInformationOfOneShapeOverAnothers()
        Dim Pres As PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        Pres.Slides.Add(1)
        Dim Source As PowerPoint.Shape = Pres.Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 40)
        Dim Target As PowerPoint.Shape = Pres.Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 60, 200, 40)
        ' The source has a datapoint tag plus an unrelated tag, and the target has a different
        ' datapoint tag plus its own unrelated tag.
        Source.Tags.Add("PRESENTATIONPOINT DATAPOINT SHAPE TEXTBOX", "1")
        Source.Tags.Add("OTHER", "kept on the source")
        Target.Tags.Add("PRESENTATIONPOINT DATAPOINT SHAPE TABLE", "2")
        Target.Tags.Add("MINE", "kept on the target")

        Dim f As New Copy
        ' OK is refused while nothing has been copied.
        Assert.Equal(DialogResult.Cancel, ClickOK(f, f.OK_Button))
        f = New Copy
        f.CopyFrom(Source)
        Assert.Equal(DialogResult.OK, ClickOK(f, f.OK_Button))
        f.PasteTo(Target)

        ' PowerPoint's Tags returns "" for a missing name. The target gains the source's datapoint
        ' tag and loses its own, keeps MINE, and doesn't receive OTHER.
        Assert.Equal("1", Target.Tags("PRESENTATIONPOINT DATAPOINT SHAPE TEXTBOX"))
        Assert.Equal("", Target.Tags("PRESENTATIONPOINT DATAPOINT SHAPE TABLE"))
        Assert.Equal("kept on the target", Target.Tags("MINE"))
        Assert.Equal("", Target.Tags("OTHER"))
        Pres.Close()
    End Sub

    <Fact>
    Public Sub TheTableFormattingControlWritesTheChosenCategoryAndItsSettings()
        Dim c As New Formatting
        ' The list's index order follows the enum, so the enum value selects the Number entry.
        c.ListBoxType.SelectedIndex = Design.Formatting.enumCellFormatType.Number
        c.NumericUpDownDecimalPlaces.Value = 1
        c.CheckBoxUse1000Separator.Checked = False
        Dim Value As Object = 1234.56
        Assert.Equal(Design.Formatting.enumCellFormatType.Number, c.CellFormatting.Type)
        ' One decimal with no grouping: 1234.56 becomes 1234.6, with the current culture's decimal
        ' sign.
        Assert.Equal(FormatNumber(1234.56, 1, TriState.True, TriState.False, TriState.False), c.CellFormatting.FormatValue(Value))
        Dim Sample As Object = 12345.98
        ' The sample label shows 12345.98 formatted with the current settings.
        Assert.Equal(c.CellFormatting.FormatValue(Sample), c.LabelSample.Text)

        Dim Saved As New Design.Formatting.CellFormatting With {.Type = Design.Formatting.enumCellFormatType.Custom}
        Saved.CellFormattingCustom.Format = "0.000"
        ' Assigning a saved Custom formatting fills the custom format text box.
        c.CellFormatting = Saved
        Assert.Equal("0.000", c.TextBoxCustomFormat.Text)
    End Sub

    <Fact>
    Public Sub TheTableRulesControlEditsRulesInTheOrderTheyAreTested()
        Dim c As New Rules
        c.Columns = New List(Of DataColumn) From {New DataColumn("Name"), New DataColumn("Amount", GetType(Double))}
        ' Assigning Nothing leaves an empty list, so the two adds give exactly two rules.
        c.Rules = Nothing
        c.ButtonAdd.PerformClick()
        c.ButtonAdd.PerformClick()
        Assert.Equal(2, c.Rules.Count)
        ' The field edits below apply to the selected rule, the second one.
        c.ListBoxRules.SelectedIndex = 1
        c.TextBoxName.Text = "High"
        c.ComboBoxColumn.SelectedItem = "Amount"
        ' Index 2 maps to GreaterThan.
        c.ComboBoxComparison.SelectedIndex = 2
        c.TextBoxValue.Text = "100"
        ' Up moves the edited rule to the front, where it is tested first.
        c.ButtonUp.PerformClick()

        Dim First As Design.Rule = c.Rules(0)
        Assert.Equal("High", First.Name)
        Assert.Equal("Amount", First.RuleCondition.Column)
        Assert.Equal(CInt(Design.Rule.enumRuleComparison.GreaterThan), First.RuleCondition.Comparison)
        Assert.Equal("100", First.RuleCondition.Value)
        Assert.True(First.Enabled)
    End Sub

    <Fact>
    Public Sub TheFeedBrowserFindsTheFeedsAPageAnnounces()
        ' The stylesheet link is ignored. The other two links differ in attribute order and quote
        ' style.
        Dim Page As String = "<html><head><link rel=""stylesheet"" href=""a.css"">" &
            "<link rel=""alternate"" type=""application/rss+xml"" title=""News"" href=""/news/rss.xml"">" &
            "<link type='application/atom+xml' rel='alternate' href='https://feeds.example.org/atom?x=1&amp;y=2'></head></html>"
        ' The relative href is resolved against the page's address, and &amp; in the attribute is
        ' decoded to &.
        Assert.Equal(New List(Of String) From {"http://127.0.0.1/news/rss.xml", "https://feeds.example.org/atom?x=1&y=2"},
                     RSSFeedBrowser.FeedLinks("http://127.0.0.1/site/index.html", Page))
        ' A document that is itself a feed yields its own address.
        Assert.Equal(New List(Of String) From {"http://127.0.0.1/feed"},
                     RSSFeedBrowser.FeedLinks("http://127.0.0.1/feed", "<?xml version=""1.0""?><rss version=""2.0""></rss>"))
    End Sub

    ''' <summary>
    ''' A variable whose value cell was left empty comes back with an empty value.
    ''' </summary>
    <Fact>
    Public Sub TheVariablesDialogHandsBackAVariableWithAnEmptyValue()
        Dim d As New PresentationVariables
        d.Variables = New Specialized.NameValueCollection From {{"Region", "North"}}
        ' The grid's source is a DataTable with one row per variable; this row fills only the
        ' name, so its value cell stays empty.
        CType(d.DataGridViewVariables.DataSource, DataTable).Rows.Add("Year")
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        Assert.Equal({"North", ""}, {d.Variables("Region"), d.Variables("Year")})
        d.Dispose()
    End Sub

    <Fact>
    Public Sub SettingsTurnTheTipsOffAndShowThemAllAgain()
        ' These settings are saved here and restored in Finally, so the test leaves the user's
        ' settings as it found them.
        Dim Saved As Boolean() = {MySettings.Default.ShowTipShapeTable, MySettings.Default.ShowTipSlideScrolling, MySettings.Default.WriteToLogfile}
        Try
            MySettings.Default.ShowTipShapeTable = True
            MySettings.Default.ShowTipSlideScrolling = False
            Dim d As New Settings
            ' ShowTips reads True when one tip is on, even though another is off.
            Assert.True(d.ShowTips)
            d.ShowTips = False
            Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
            Assert.False(MySettings.Default.ShowTipShapeTable)

            ' The instance flag is cleared too; a new dialog then finds every tip off and reads
            ' False.
            modVariables.Instance_ShowTipShapeTable = False
            d = New Settings
            Assert.False(d.ShowTips)
            d.ShowTips = True
            ' Added before ClickOK adds its own handler, so "show all again" is clicked before OK.
            AddHandler d.Shown, Sub() d.ButtonShowAllTipsAgain.PerformClick()
            Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
            Assert.True(MySettings.Default.ShowTipShapeTable)
            Assert.True(MySettings.Default.ShowTipSlideScrolling)
            Assert.True(modVariables.Instance_ShowTipShapeTable)
            ' The logfile option is handed back as the stored setting, untouched by the tip
            ' changes.
            Assert.Equal(MySettings.Default.WriteToLogfile, d.WriteToLogfile)
        Finally
            MySettings.Default.ShowTipShapeTable = Saved(0)
            MySettings.Default.ShowTipSlideScrolling = Saved(1)
            MySettings.Default.WriteToLogfile = Saved(2)
        End Try
    End Sub

    <Fact>
    Public Sub TheClockRefusesAnEmptyCustomFormatAndHandsBackTheCodeTheRuntimeReads()
        ' Both the code and the custom format are empty, so OK is refused.
        Dim d As New ShapeClock With {.FormatCode = "", .CustomFormat = ""}
        Assert.Equal(DialogResult.Cancel, ClickOK(d, d.OK_Button))

        ' An empty code with a custom format is accepted, and both values are handed back as
        ' given.
        d = New ShapeClock With {.FormatCode = "", .CustomFormat = "HH:mm"}
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        Assert.Equal("", d.FormatCode)
        Assert.Equal("HH:mm", d.CustomFormat)

        d = New ShapeClock With {.FormatCode = "04"}
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        Assert.Equal("04", d.FormatCode)
        ' The code handed back is a key into DateTimeFormats, which the test expects to hold "T"
        ' for it.
        Assert.Equal("T", New Design.Formatting.DateTimeFormats().Formats(d.FormatCode))
    End Sub

    <Fact>
    Public Sub AQueryDialogsAdvancedOptionsAreTheProvidersOwnAndChangeOnlyOnOK()
        Dim Pres As PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        Dim Provider As New DataProvider.TextFile(Pres, False, Nothing, "")
        Provider.SortData = True
        Provider.SortColumn1 = "Amount"
        Provider.SortAD1 = "D"
        Provider.FilterData = True
        Provider.FilterString = "Amount > 3"
        Provider.RowSelectionStartPosition = 2

        ' Answers the options dialog once it is up: unchanged with Cancel, then a new filter with OK.
        Dim Answer As DialogResult
        Dim Clicker As New Timer With {.Interval = 50}
        AddHandler Clicker.Tick, Sub()
                                     Dim d As ConnectionOptions = Application.OpenForms.OfType(Of ConnectionOptions).FirstOrDefault
                                     If d Is Nothing Then Exit Sub
                                     Assert.Equal("Amount", d.SortColumn1)
                                     Assert.Equal("D", d.SortAD1)
                                     ' The filter is changed on both passes, so the Cancel pass
                                     ' shows that changes are discarded.
                                     d.FilterText = "Amount > 5"
                                     If Answer = DialogResult.OK Then d.OK_Button.PerformClick() Else d.Cancel_Button.PerformClick()
                                 End Sub
        Clicker.Start()
        Try
            Answer = DialogResult.Cancel
            ' Cancel returns False and leaves the provider's filter as it was.
            Assert.False(ConnectionOptions.EditProviderOptions(Provider, New List(Of String) From {"Region", "Amount"}))
            Assert.Equal("Amount > 3", Provider.FilterString)

            Answer = DialogResult.OK
            ' OK returns True and writes the new filter, while the sort and start row stay as they
            ' were.
            Assert.True(ConnectionOptions.EditProviderOptions(Provider, New List(Of String) From {"Region", "Amount"}))
            Assert.Equal("Amount > 5", Provider.FilterString)
            Assert.Equal("Amount", Provider.SortColumn1)
            Assert.Equal("D", Provider.SortAD1)
            Assert.Equal(2.0, Provider.RowSelectionStartPosition)
        Finally
            Clicker.Stop()
            Pres.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A table restored with column names in row 1 keeps its data from row 2: the start row can't be
    ''' lowered onto the names.
    ''' </summary>
    <Fact>
    Public Sub ATableRestoredWithColumnNamesCantStartItsDataOnTheNamesRow()
        ' Column names are in row 1 and data starts at row 2; the down click tries to move the
        ' start onto row 1.
        Dim d As New ShapeTable With {.DataConnections = New List(Of DataServer.DataConnection), .CopyColumnNameInFirstRow = True, .StartFillingRowsAt = 2}
        AddHandler d.Shown, Sub() d.NumericUpDownStartFillingRows.DownButton()
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        ' The down click had no effect: while names fill row 1, the start row can't go below 2.
        Assert.Equal(2.0, d.StartFillingRowsAt)
        d.Dispose()
    End Sub

    ''' <summary>
    ''' Once the column names are unticked again, data may start at row 1, also after the start
    ''' row was raised meanwhile.
    ''' </summary>
    <Fact>
    Public Sub AChartsDataCanStartAtRow1AgainOnceTheColumnNamesAreUnticked()
        Dim d As New ShapeChart With {.DataConnections = New List(Of DataServer.DataConnection)}
        ' The tick raises the minimum; after the untick, two down clicks from the raised value
        ' must reach row 1.
        AddHandler d.Shown, Sub()
                                d.CheckBoxCopyColumnNameInFirstRow.Checked = True
                                d.NumericUpDownStartFillingRows.UpButton()
                                d.CheckBoxCopyColumnNameInFirstRow.Checked = False
                                d.NumericUpDownStartFillingRows.DownButton()
                                d.NumericUpDownStartFillingRows.DownButton()
                            End Sub
        Assert.Equal(DialogResult.OK, ClickOK(d, d.OK_Button))
        Assert.Equal(1.0, d.StartFillingRowsAt)
        d.Dispose()
    End Sub

    ''' <summary>
    ''' The Yammer query dialog lists the groups the service gives in their order, and a row stands
    ''' for its own group: the saved group comes back selected, and the first row hands back the
    ''' first group's ID.
    ''' </summary>
    <Fact>
    Public Sub AYammerGroupChosenInTheListIsTheGroupOfThatRow()
        Dim Pres As PowerPoint.Presentation = _AddIn.App.Presentations.Add()
        ' The process-wide proxy and certificate check are saved here and restored in Finally.
        Dim Proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        Dim Check As Net.Security.RemoteCertificateValidationCallback = Net.ServicePointManager.ServerCertificateValidationCallback
        ' Requests ending in page=1 get three groups, and any other request gets an empty array.
        Using Service As New LocalTlsService(Function(Target) If(Target.EndsWith("page=1"), "[{""id"":10,""name"":""Alpha""},{""id"":20,""name"":""Beta""},{""id"":30,""name"":""Gamma""}]", "[]"))
            ' All web requests go through the local service's port.
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Service.Port)
            Net.ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
            Try
                ' Query ID 2 under connection 1.
                Dim Query As New DataServer.DataConnection(Pres, 2, "", DataServer.enumConnectionLevel.Query, 1)
                Query.Type = DataServer.enumConnectionTypes.MicrosoftYammer
                Query.MicrosoftYammer.Username = "ann"
                Query.MicrosoftYammer.Password = "secret"
                Query.MicrosoftYammer.AccessToken = "token"
                ' The saved group ID 20 belongs to the second group in the service's answer.
                Query.MicrosoftYammer.Group = "20"
                Using d As New MicrosoftYammerList
                    d.DataConnection = Query
                    Assert.Equal({"Alpha", "Beta", "Gamma"}, d.ListBoxGroups.Items.Cast(Of String).ToArray)
                    ' ToString gives the selected group's name, so the saved ID selected the Beta
                    ' row.
                    Assert.Equal("Beta", d.ToString)
                    d.ListBoxGroups.SelectedIndex = 0
                    ' Selecting row 0 stores that row's ID, 10, not the row index.
                    Assert.Equal("10", d.DataConnection.MicrosoftYammer.Group)
                End Using
            Finally
                Net.WebRequest.DefaultWebProxy = Proxy
                Net.ServicePointManager.ServerCertificateValidationCallback = Check
                Pres.Close()
            End Try
        End Using
    End Sub

End Class
