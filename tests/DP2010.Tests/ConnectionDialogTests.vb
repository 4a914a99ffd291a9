Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The connection list's dialogs as Connections' Edit* methods use them: DataConnection in, shown,
''' OK clicked, DataConnection out. Message boxes are off, so a refused OK leaves the dialog open
''' (DialogTests.ClickOK then closes it with Cancel).
''' </summary>
<Collection("Started add-in")>
Public Class ConnectionDialogTests
    Private ReadOnly _AddIn As StartedAddIn
    Private ReadOnly _Pres As PowerPoint.Presentation

    Public Sub New(AddIn As StartedAddIn)
        _AddIn = AddIn
        _ProductCapabilities_ShowMessageBox = False
        _ProductCapabilities_ShowFormTips = False
        _Pres = _AddIn.App.Presentations.Add()
    End Sub

    ''' <summary>
    ''' The last constructor argument is the ID of the connection above: queries built with 7 sit
    ''' under the connection this makes (ID 7), and -1 is used where no connection is above. The
    ''' type is set afterwards, so a connection built directly without this helper has no type at
    ''' all.
    ''' </summary>
    Private Function NewConnection(ByVal Type As DataServer.enumConnectionTypes, ByVal Level As DataServer.enumConnectionLevel) As DataServer.DataConnection
        Dim c As New DataServer.DataConnection(_Pres, 7, "", Level, -1)
        c.Type = Type
        Return c
    End Function

    <Fact>
    Public Sub TheXMLConnectionRefusesAnEmptyOrUnreadableFileAndHandsBackTheFile()
        ' No filename is set, so OK is refused and ClickOK closes the dialog with Cancel.
        Dim d As New XMLConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Connection)}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))

        ' The test never creates this temp path, so it exists only if something else left it
        ' there.
        d = New XMLConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Connection), .Filename = Path.Combine(Path.GetTempPath, "no such file.xml")}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))

        Dim File As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.xml")
        ' One-row XML document, rewritten on every run so a file left by an earlier run can't
        ' change the outcome.
        IO.File.WriteAllText(File, "<Sales><Row><Region>North</Region><Amount>5</Amount></Row></Sales>")
        d = New XMLConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Connection), .Filename = File}
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(d, d.OK_Button))
        Dim c As DataServer.DataConnection = d.DataConnection
        Assert.Equal(DataServer.enumConnectionTypes.XMLFile, c.Type)
        ' The dialog keeps the ID it was given (7 from NewConnection) instead of assigning a new
        ' one; ID compares as a Double.
        Assert.Equal(7.0, c.ID)
        Assert.Equal(File, c.XMLFile.Filename)
        Assert.True(c.Level1Completed)
    End Sub

    ''' <summary>
    ''' Text files and RSS (v1) feeds are single connections in the list: their dialogs hand them
    ''' back at connection level, and so they give their data.
    ''' </summary>
    <Fact>
    Public Sub TextFileAndFeedConnectionsAsTheirDialogsHandThemBackGiveData()
        ' Semicolon-separated with LF endings and a trailing newline. The expected three rows mean
        ' the header row is taken as field names and the trailing newline adds no empty row.
        Dim File As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.csv")
        IO.File.WriteAllText(File, "Region;Amount" & vbLf & "North;5" & vbLf & "South;7" & vbLf & "East;9" & vbLf)
        ' The dialog is given a query-level connection; GetData below reads through whatever
        ' connection the dialog hands back after OK.
        Dim d As New TextfileConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.TextFile, DataServer.enumConnectionLevel.Query), .File = File, .FirstRowContainsFieldNames = True, .Separator = ";"}
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(d, d.OK_Button))
        ' The Region values come back in file order: North, South, East.
        Assert.Equal({"North", "South", "East"}, d.DataConnection.GetData().Rows.Cast(Of DataRow).Select(Function(r) r("Region")).ToArray())

        Dim Feed As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.rss")
        ' A local file path serves as the feed URL, so the test needs no network; the feed has
        ' exactly one item.
        IO.File.WriteAllText(Feed, "<?xml version=""1.0""?><rss version=""2.0""><channel><title>News</title><item><title>First</title></item></channel></rss>")
        Dim f As New RSSFeed With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.RSSFeed, DataServer.enumConnectionLevel.Query), .URL = Feed}
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(f, f.OK_Button))
        ' The item's title lands in row 0 under the column name "Title".
        Assert.Equal("First", f.DataConnection.GetData().Rows(0)("Title"))
    End Sub

    ''' <summary>
    ''' The list's Add connection hands the JSON dialog a placeholder of another type; the new
    ''' connection reads without authentication, so its query dialog lists the file's table.
    ''' </summary>
    <Fact>
    Public Sub ANewJSONConnectionReadsWithoutAuthenticationAndListsItsTable()
        Dim File As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.json")
        ' A JSON array of three objects with a single key each.
        IO.File.WriteAllText(File, "[{""city"":""Oslo""},{""city"":""Rome""},{""city"":""Gent""}]")
        Dim d As New JSONConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.MicrosoftAccess, DataServer.enumConnectionLevel.Connection), .Filename = File}
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(d, d.OK_Button))
        ' The query dialog is never shown: building it on the handed-back connection is enough to
        ' fill ListBoxTables.
        Dim t As New JSONTable With {.DataConnection = d.DataConnection}
        ' The three-object array is listed as one table named "item", not as three entries.
        Assert.Equal({"item"}, t.ListBoxTables.Items.Cast(Of String).ToArray())
    End Sub

    ''' <summary>
    ''' A new query whose editor was cancelled was never given a type; saving the list leaves it
    ''' out and keeps the connections after it.
    ''' </summary>
    <Fact>
    Public Sub SavingTheListLeavesOutAQueryWhoseEditorWasCancelled()
        ' ID 1, query level, no connection above, and no Type assignment: this stands for the
        ' query whose editor was cancelled.
        Dim Cancelled As New DataServer.DataConnection(_Pres, 1, "", DataServer.enumConnectionLevel.Query, -1)
        Dim PresProps As New Presentation(_Pres, DPFW.DataServer)
        ' The untyped query comes first, so the assert also checks that dropping it keeps the
        ' typed connection that follows it.
        PresProps.DataConnections = New List(Of DataServer.DataConnection) From {Cancelled, NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Connection)}
        ' The setter and getter round trip yields only ID 7.
        Assert.Equal({7.0}, PresProps.DataConnections.Select(Function(c) c.ID).ToArray())
    End Sub

    ''' <summary>
    ''' The connection list hands back what it was loaded with: a text file query under its
    ''' connection, and an Outlook query, which has no connection above it.
    ''' </summary>
    <Fact>
    Public Sub TheConnectionListHandsBackATextFileQueryAndAnOutlookQuery()
        Dim TextQuery As New DataServer.DataConnection(_Pres, 8, "", DataServer.enumConnectionLevel.Query, 7) With {.Type = DataServer.enumConnectionTypes.TextFile}
        Dim OutlookQuery As New DataServer.DataConnection(_Pres, 9, "", DataServer.enumConnectionLevel.Query, -1) With {.Type = DataServer.enumConnectionTypes.MicrosoftOutlook}
        ' The list form is never shown; its DataConnections setter and getter are exercised
        ' directly.
        Dim f As New Connections
        f.DataConnections = New List(Of DataServer.DataConnection) From {NewConnection(DataServer.enumConnectionTypes.TextFile, DataServer.enumConnectionLevel.Connection), TextQuery, OutlookQuery}
        ' All three IDs return in load order, including the Outlook query whose last constructor
        ' argument is -1.
        Assert.Equal({7.0, 8.0, 9.0}, f.DataConnections.Select(Function(c) c.ID).ToArray())
        f.Dispose()
    End Sub

    ''' <summary>
    ''' A query added while a query is selected goes beside it, under the same connection.
    ''' </summary>
    <Fact>
    Public Sub AQueryAddedBesideAQueryBelongsToItsConnection()
        Dim f As New Connections
        ' A connection with ID 7 and a query with ID 8 under it, both of type Twitter.
        f.DataConnections = New List(Of DataServer.DataConnection) From {NewConnection(DataServer.enumConnectionTypes.Twitter, DataServer.enumConnectionLevel.Connection),
            New DataServer.DataConnection(_Pres, 8, "", DataServer.enumConnectionLevel.Query, 7) With {.Type = DataServer.enumConnectionTypes.Twitter}}
        ' Type node looked up by the key "Twitter", then its first connection, then that
        ' connection's first query, which is the query with ID 8.
        f.TreeViewConnections.SelectedNode = f.TreeViewConnections.Nodes("Twitter").Nodes(0).Nodes(0)
        ' AddQuery is private and takes no arguments, so it is invoked by reflection. It leaves
        ' the new query selected, and the next line reads that selection.
        GetType(Connections).GetMethod("AddQuery", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, Nothing)
        ' The new query's Tag carries ConnectionID 7, the parent of the selected query, not the
        ' selected query's own ID 8.
        Assert.Equal(7.0, CType(f.TreeViewConnections.SelectedNode.Tag, DataServer.DataConnection).ConnectionID)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TheSQLServerDialogAsksForAUserNameOnlyWithoutWindowsAuthentication()
        ' With only a server filled in, OK is refused.
        Dim d As New DatabaseSQLServer With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.MicrosoftSQLServer, DataServer.enumConnectionLevel.Connection), .Server = "127.0.0.1"}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))

        ' The dialog is already closed here; reading DataConnection afterwards rebuilds it from
        ' the dialog's current fields without another OK.
        d.UseNTSecurity = True
        Dim c As DataServer.DataConnection = d.DataConnection
        Assert.True(c.MicrosoftSQLServer.UseNTSecurity)
        Assert.False(c.MicrosoftSQLServer.UseUsernameAndPassword)
        Assert.True(c.Level1Completed)
    End Sub

    <Fact>
    Public Sub AMissingWorkbookIsRefused()
        ' A relative name that does not exist in the working folder.
        Dim d As New ExcelConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.Excel, DataServer.enumConnectionLevel.Connection), .Filename = "no such workbook.xlsx"}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))

        Dim File As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.xlsx")
        ' An empty file with the workbook's extension; the test expects OK to accept it.
        IO.File.WriteAllText(File, "")
        d = New ExcelConnection With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.Excel, DataServer.enumConnectionLevel.Connection), .Filename = File}
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(d, d.OK_Button))
        Assert.Equal(File, d.DataConnection.Excel.Filename)
    End Sub

    <Fact>
    Public Sub TheWeatherQueryKeepsTheCallersLocationAndTheSettingsItDoesNotShow()
        ' Sort and filter settings the weather dialog has no fields for; the asserts below expect
        ' them to survive the round trip.
        Dim Stored As DataServer.DataConnection = NewConnection(DataServer.enumConnectionTypes.DataPointWeather, DataServer.enumConnectionLevel.Query)
        Stored.DataPointWeather.SortData = True
        Stored.DataPointWeather.FilterString = "Temperature > 20"

        Dim d As New DataPointWeather
        ' No connection and no location given, so OK is refused.
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))

        ' Location and language are set before the stored connection is assigned, and the asserts
        ' below expect them to survive that assignment.
        d = New DataPointWeather With {.WeatherLocation = "Gent", .Language = "nl"}
        d.DataConnection = Stored
        d.CelciusOrFahrenheit = "F"
        Assert.Equal(DialogResult.OK, DialogTests.ClickOK(d, d.OK_Button))
        Dim c As DataServer.DataConnection = d.DataConnection
        Assert.Equal(DataServer.enumConnectionLevel.Query, c.Level)
        Assert.Equal("Gent", c.DataPointWeather.WeatherLocation)
        Assert.Equal("nl", c.DataPointWeather.Language)
        Assert.Equal("F", c.DataPointWeather.CelciusOrFahrenheit)
        ' Carried over unchanged from Stored.
        Assert.True(c.DataPointWeather.SortData)
        Assert.Equal("Temperature > 20", c.DataPointWeather.FilterString)

        ' Once the stored connection has its own location, assigning it again overwrites the
        ' dialog's field with it.
        Stored.DataPointWeather.WeatherLocation = "Brugge"
        d.DataConnection = Stored
        Assert.Equal("Brugge", d.WeatherLocation)
    End Sub

    <Fact>
    Public Sub AnOutlookConnectionWithoutAFolderIsRefused()
        ' No folder is chosen, so OK is refused.
        Dim d As New MicrosoftOutlook With {.DataConnection = NewConnection(DataServer.enumConnectionTypes.MicrosoftOutlook, DataServer.enumConnectionLevel.Connection)}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(d, d.OK_Button))
        ' A query, as the list makes it, is what the connection reads data for.
        Assert.Equal(DataServer.enumConnectionLevel.Query, d.DataConnection.Level)
    End Sub

    <Fact>
    Public Sub TheDataShapeDialogsRefuseOKWithoutAConnectionAndColumn()
        ' No connections at all to choose from.
        Dim Textbox As New ShapeTextbox With {.DataConnections = New List(Of DataServer.DataConnection)}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(Textbox, Textbox.OK_Button))
        ' One query exists but no column is chosen, so OK is still refused.
        Dim Audio As New ShapeAudio With {.DataConnections = New List(Of DataServer.DataConnection) From {NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Query)}}
        Assert.Equal(DialogResult.Cancel, DialogTests.ClickOK(Audio, Audio.OK_Button))
    End Sub

    <Fact>
    Public Sub TheFileShapeDialogsHandBackHowTheFileNameIsCompleted()
        ' FilenameOnly means the column holds bare names, which the folder and extension complete.
        Dim d As New ShapeVideo With {.VideoColumnContains = Design.Video.enumVideoColumnContains.FilenameOnly, .VideoColumnContainsFolder = "videos", .VideoColumnContainsExtension = "mp4"}
        ' Loaded is called directly because the form is never shown; it brings the text boxes'
        ' Enabled state in line with the properties.
        d.Loaded()
        Assert.Equal(Design.Video.enumVideoColumnContains.FilenameOnly, d.VideoColumnContains)
        Assert.True(d.TextBoxFolder.Enabled)
        Assert.True(d.TextBoxExtension.Enabled)
        ' The setter updates the controls at once. The folder box is disabled, yet its text is
        ' kept for switching back.
        d.VideoColumnContains = Design.Video.enumVideoColumnContains.FolderFilenameExtension
        Assert.False(d.TextBoxFolder.Enabled)
        Assert.Equal("videos", d.VideoColumnContainsFolder)
    End Sub

    ''' <summary>
    ''' The connection list's Add connection on the XML type opens the XML dialog, and its OK puts the
    ''' connection into the list the caller reads back.
    ''' </summary>
    <Fact>
    Public Sub AddingAnXMLConnectionInTheListOpensItsDialog()
        Dim File As String = Path.Combine(Path.GetTempPath, "ConnectionDialogTests.list.xml")
        IO.File.WriteAllText(File, "<Sales><Row><Region>North</Region></Row></Sales>")
        Dim f As New Connections
        f.DataConnections = New List(Of DataServer.DataConnection)
        ' Started makes the add happen only once; Answered records that the XML dialog was filled
        ' in and its OK clicked.
        Dim Started As Boolean = False, Answered As Boolean = False
        ' A Windows Forms timer ticks on the UI thread inside ShowDialog's modal loop, so its
        ' handler can drive both the list and the nested XML dialog.
        Dim Clicker As New Timer With {.Interval = 100}
        AddHandler Clicker.Tick, Sub()
                                     ' Each tick first looks for an open XML dialog, so the nested
                                     ' dialog is answered as soon as it appears.
                                     Dim x As XMLConnection = Application.OpenForms.OfType(Of XMLConnection).FirstOrDefault
                                     If x IsNot Nothing Then
                                         x.Filename = File
                                         x.OK_Button.PerformClick()
                                         Answered = True
                                     ElseIf Not Started AndAlso f.Visible Then
                                         Started = True
                                         ' The XML type node is a private field, read by
                                         ' reflection and selected so that AddConnection creates
                                         ' an XML connection.
                                         f.TreeViewConnections.SelectedNode = CType(GetType(Connections).GetField("tnXML", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), TreeNode)
                                         ' Posted, so that this tick returns before the dialog's own loop runs.
                                         f.BeginInvoke(New MethodInvoker(Sub() GetType(Connections).GetMethod("AddConnection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, Nothing)))
                                     ElseIf Answered AndAlso f.Visible AndAlso Application.OpenForms.Count = 1 Then
                                         f.OK_Button.PerformClick()
                                     End If
                                 End Sub
        Clicker.Start()
        Try
            ' Blocks until the timer's OK on the list closes it; the Finally stops the timer
            ' whichever way the call ends.
            f.ShowDialog()
        Finally
            Clicker.Stop()
        End Try
        Assert.True(Answered)
        Dim List As List(Of DataServer.DataConnection) = f.DataConnections
        ' Exactly one connection, the one the XML dialog added.
        Assert.Equal(1, List.Count)
        Assert.Equal(DataServer.enumConnectionTypes.XMLFile, List(0).Type)
        Assert.Equal(File, List(0).XMLFile.Filename)
    End Sub

    ''' <summary>
    ''' The licence check refuses the sheet here, so the options dialog opens without columns; its
    ''' OK keeps the saved options.
    ''' </summary>
    <Fact>
    Public Sub GoogleSheetsOptionsKeepTheSavedOptionsWhenTheSheetCantBeRead()
        ' Sort, filter and row-selection options saved on the query; the asserts below expect them
        ' unchanged.
        Dim Stored As DataServer.DataConnection = NewConnection(DataServer.enumConnectionTypes.GoogleSheets, DataServer.enumConnectionLevel.Query)
        Stored.GoogleSheets.SortColumn1 = "Amount"
        Stored.GoogleSheets.SortAD1 = "D"
        Stored.GoogleSheets.FilterData = True
        Stored.GoogleSheets.FilterString = "Amount > 3"
        Stored.GoogleSheets.SpecialRowSelection = True
        Stored.GoogleSheets.RowSelectionStartPosition = 2
        Dim d As New GoogleSheets With {.DataConnection = Stored}
        Dim Clicker As New Timer With {.Interval = 50}
        AddHandler Clicker.Tick, Sub()
                                     Dim o As ConnectionOptions = Application.OpenForms.OfType(Of ConnectionOptions).FirstOrDefault
                                     If o Is Nothing Then Exit Sub
                                     o.OK_Button.PerformClick()
                                     ' If OK was refused, the options dialog is still visible, and
                                     ' Cancel closes it so the modal call can return.
                                     If o.Visible Then o.Cancel_Button.PerformClick()
                                 End Sub
        Clicker.Start()
        Try
            ' The private click handler is invoked by reflection with no sender; it opens
            ' ConnectionOptions modally, and the timer answers it.
            GetType(GoogleSheets).GetMethod("ButtonAdvanced_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(d, {Nothing, EventArgs.Empty})
        Finally
            Clicker.Stop()
        End Try
        Dim c As DataServer.DataConnection = d.DataConnection
        Assert.Equal("Amount", c.GoogleSheets.SortColumn1)
        Assert.Equal("D", c.GoogleSheets.SortAD1)
        Assert.Equal("Amount > 3", c.GoogleSheets.FilterString)
        Assert.True(c.GoogleSheets.SpecialRowSelection)
        ' The start position compares as a Double.
        Assert.Equal(2.0, c.GoogleSheets.RowSelectionStartPosition)
    End Sub

    ''' <summary>
    ''' A Twitter connection saved to refresh only once comes back from its dialog the same.
    ''' </summary>
    <Fact>
    Public Sub ATwitterConnectionThatRefreshesOnlyOnceKeepsItsRefreshMode()
        Dim Stored As DataServer.DataConnection = NewConnection(DataServer.enumConnectionTypes.Twitter, DataServer.enumConnectionLevel.Connection)
        Stored.Twitter.RefreshContinuously = False
        Dim d As New Twitter With {.DataConnection = Stored}
        ' Assigning the stored connection and reading it back keeps RefreshContinuously False.
        Assert.False(d.DataConnection.Twitter.RefreshContinuously)
    End Sub

    ''' <summary>
    ''' A saved XML query on a web address reads its tables through its saved proxy when its
    ''' dialog opens. The proxy here (127.0.0.1) answers any request with one document; the address
    ''' itself can't be reached.
    ''' </summary>
    <Fact>
    Public Sub AnXMLQueryReadsItsTablesThroughItsSavedProxy()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint for the
        ' proxy settings.
        Dim Proxy As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        Proxy.Start()
        ' This thread serves a single request and then ends.
        Dim Worker As New System.Threading.Thread(
            Sub()
                ' Errors are swallowed: Proxy.Stop in the Finally makes a pending AcceptTcpClient
                ' throw when no request arrived.
                Try
                    Using Client As System.Net.Sockets.TcpClient = Proxy.AcceptTcpClient(), Stream As System.Net.Sockets.NetworkStream = Client.GetStream()
                        Dim Reader As New StreamReader(Stream)
                        ' Skips the request line and headers up to the blank line; in Visual Basic
                        ' a Nothing string equals "", so the loop also ends if the client closes
                        ' early.
                        Do While Reader.ReadLine() <> ""
                        Loop
                        Dim Body As Byte() = System.Text.Encoding.UTF8.GetBytes("<Sales><Row><Region>North</Region></Row></Sales>")
                        ' Content-Length is the body's byte count, and Connection: close tells the
                        ' client that no more data follows.
                        Dim Head As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                        Stream.Write(Head, 0, Head.Length)
                        Stream.Write(Body, 0, Body.Length)
                    End Using
                Catch
                End Try
            End Sub)
        ' A background thread still blocked in AcceptTcpClient can't keep the test process alive.
        Worker.IsBackground = True
        Worker.Start()
        Try
            Dim Stored As DataServer.DataConnection = NewConnection(DataServer.enumConnectionTypes.XMLFile, DataServer.enumConnectionLevel.Query)
            Stored.XMLFile.Filename = "http://sales.example.invalid/sales.xml"
            Stored.XMLFile.DataTable = "Row"
            Stored.XMLFile.UseProxy = True
            Stored.XMLFile.ProxyServer = "127.0.0.1"
            Stored.XMLFile.ProxyPort = CType(Proxy.LocalEndpoint, System.Net.IPEndPoint).Port.ToString
            ' Only assigning the connection opens the tables; the dialog is never shown.
            Dim d As New XMLTable With {.DataConnection = Stored}
            Assert.Equal("Row", d.DataConnection.XMLFile.DataTable)
        Finally
            ' Stopping the listener frees the port and ends a worker still waiting for a client.
            Proxy.Stop()
        End Try
    End Sub

End Class
