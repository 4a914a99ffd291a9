' Walks a PowerPoint presentation and builds a tree report of what it finds. The report covers
' presentation settings, each data connection's configuration and the data it returns, each
' slide's hide and scrolling settings, and each shape's kind. Text boxes are also checked against
' the data they reference. Inspect must store the presentation and data server before the form is
' shown, because the Shown handler runs InspectWorker directly on the UI thread and reads those
' fields. Every message is written to the log file under a lock and, unless its level is Empty,
' added as a node under a keyed parent in TreeViewInspectOutput. Errors are counted and the first
' is remembered, so the finished tree can select it and a message box can report the total.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel

''' <summary>
''' The error count and first error node are only ever added to or set once in this class, so they
''' accumulate over every message the instance logs.
''' </summary>
Public Class PresentationInspect

#Region "Declarations"

    ''' <summary>
    ''' Picks where LogMessage puts a message: Empty goes to the log file only, Presentation becomes
    ''' a root node, and Slide goes under that slide's group node; connection and shape messages use
    ''' their own logging methods instead.
    ''' </summary>
    Private Enum enumLevel
        [Empty]
        [Presentation]
        [DataConnection]
        [Slide]
        [Shape]
    End Enum

    ''' <summary>
    ''' Error paints the node red and is counted, Warning paints it orange, and Information leaves
    ''' the colour as the node's default until a parent's colour is copied onto it.
    ''' </summary>
    Private Enum enumType
        [Information]
        [Error]
        [Warning]
    End Enum

    ''' <summary>
    ''' Incremented once for every Error-type message passed to any of the three logging methods;
    ''' InspectWorker's Finally block reads it to decide whether to show the summary box and whether
    ''' to use the singular or plural wording.
    ''' </summary>
    Private _ErrorCount As Double = 0
    ''' <summary>
    ''' Holds the first Error node created; later errors leave it unchanged because of the Is
    ''' Nothing test, and InspectWorker selects it when the run ends so the user lands on the first
    ''' problem.
    ''' </summary>
    Private _FirstErrorNode As TreeNode

    ''' <summary>
    ''' Set by Inspect and read by InspectWorker; both must be in place before the form's Shown
    ''' event fires.
    ''' </summary>
    Private _Presentation As PowerPoint.Presentation
    Private _DataServer As DataServer.Server

#End Region

    ''' <summary>
    ''' Both buttons only set the dialog result and close the form; nothing here stops or waits for
    ''' an inspection in progress.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only stores the two references for the Shown handler to use; no inspection happens here. If
    ''' Presentation is Nothing, the failure appears later, when InspectPresentation reads FullName
    ''' and InspectWorker's Catch logs it as an inspection error.
    ''' </summary>
    Public Sub Inspect(ByVal Presentation As PowerPoint.Presentation, ByVal DataServer As DataServer.Server)

        Try

            _Presentation = Presentation
            _DataServer = DataServer

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Common path for presentation-level and slide-level messages. The text is written to the file
    ''' first, then a coloured node is built and attached either at the root or under the slide's
    ''' group node, which is created on first use.
    ''' </summary>
    Private Sub LogMessage(ByVal Level As enumLevel, ByVal SlideIndex As Double, ByVal Type As enumType, ByVal s As String)

        Try
            ' Locking on PPLIB.Logging serialises the file writes with any other code that locks
            ' the same object; a failure inside is swallowed so it never blocks the tree update
            ' below.
            SyncLock PPLIB.Logging
                LogMessageToFile(s)
            End SyncLock
        Catch ex As Exception
        End Try

        ' Empty-level messages, such as the headings and blank separator lines, stop here, so they
        ' reach the log file but add nothing to the tree.
        If Level = enumLevel.Empty Then

        Else

            Try

                Dim pptn As New TreeNode

                pptn.Text = s

                ' The error counter and first error node are updated before the node is attached
                ' anywhere, so an error counts even if attaching fails later in this Try.
                Select Case Type
                    Case enumType.Error
                        pptn.BackColor = Color.Red
                        _ErrorCount = _ErrorCount + 1
                        If _FirstErrorNode Is Nothing Then _FirstErrorNode = pptn
                    Case enumType.Warning
                        pptn.BackColor = Color.Orange
                End Select

                Select Case Level
                    Case enumLevel.[Presentation]
                        Me.TreeViewInspectOutput.Nodes.Add(pptn)
                    Case enumLevel.Slide
                        ' The key is built from the Double index; slide 3 gives "SLIDE 3". The
                        ' Name-based lookup returns Nothing until a node with that key has been
                        ' added.
                        Dim sKey As String = "SLIDE " & SlideIndex
                        Dim sndSlide As TreeNode = Me.TreeViewInspectOutput.Nodes(sKey)
                        ' The first slide-level message for a slide creates its green root group
                        ' node; later messages for the same index find it by key and add to it.
                        If sndSlide Is Nothing Then
                            Me.TreeViewInspectOutput.Nodes.Add(sKey, "Slide " & SlideIndex)
                            sndSlide = Me.TreeViewInspectOutput.Nodes(sKey)
                            sndSlide.ForeColor = Color.Green
                        End If

                        If sndSlide IsNot Nothing Then
                            ' The child copies both colours of the slide node, so slide-level
                            ' messages show the group's colours whatever their type, while an
                            ' Error is still counted above.
                            pptn.BackColor = sndSlide.BackColor
                            pptn.ForeColor = sndSlide.ForeColor
                            sndSlide.Nodes.Add(pptn)
                        End If
                End Select

            Catch ex As Exception
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Logs a message under a shape node nested in its slide's group node. Shape nodes are keyed
    ''' "SHAPE " plus the shape name and are created blue on first use. Two shapes with the same
    ''' name on one slide share a node.
    ''' </summary>
    Private Sub LogMessageShape(ByVal SlideIndex As Double, ByVal Shape As String, ByVal Type As enumType, ByVal s As String)

        Try

            SyncLock PPLIB.Logging

                LogMessageToFile(s)

            End SyncLock
            

        Catch ex As Exception

        End Try

        Try

            Dim pptn As New TreeNode

            pptn.Text = s

            Select Case Type
                Case enumType.Error
                    pptn.BackColor = Color.Red
                    _ErrorCount = _ErrorCount + 1
                    If _FirstErrorNode Is Nothing Then _FirstErrorNode = pptn
                Case enumType.Warning
                    pptn.BackColor = Color.Orange
            End Select

            Dim slideKey As String = "SLIDE " & SlideIndex
            Dim sndSlide As TreeNode = Me.TreeViewInspectOutput.Nodes(slideKey)
            Dim shapeKey As String = "SHAPE " & Shape

            ' The shape node is attached only when the slide group already exists. InspectWorker
            ' ensures this by calling InspectSlide, which always logs slide-level lines, before
            ' InspectShape for that slide.
            If sndSlide IsNot Nothing Then

                Dim sndShape As TreeNode = sndSlide.Nodes(shapeKey)

                If sndShape Is Nothing Then
                    sndSlide.Nodes.Add(shapeKey, Shape)
                    sndShape = sndSlide.Nodes(shapeKey)
                    sndShape.ForeColor = Color.Blue
                End If

                If sndShape IsNot Nothing Then
                    ' Only Information messages take the shape node's back colour; red errors and
                    ' orange warnings keep their colour so they stand out inside the group.
                    If Type = enumType.Information Then pptn.BackColor = sndShape.BackColor
                    pptn.ForeColor = sndShape.ForeColor
                    sndShape.Nodes.Add(pptn)
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as LogMessageShape, but the group node sits at the root and is keyed by
    ''' connection ID, with the display-name argument unused for placement.
    ''' </summary>
    Private Sub LogMessageDataConnection(ByVal DataConnectionID As Double, ByVal DataConnection As String, ByVal Type As enumType, ByVal s As String)

        Try

            SyncLock PPLIB.Logging

                LogMessageToFile(s)

            End SyncLock


        Catch ex As Exception

        End Try

        Try

            Dim pptn As New TreeNode

            pptn.Text = s

            Select Case Type
                Case enumType.Error
                    pptn.BackColor = Color.Red
                    _ErrorCount = _ErrorCount + 1
                    If _FirstErrorNode Is Nothing Then _FirstErrorNode = pptn
                Case enumType.Warning
                    pptn.BackColor = Color.Orange
            End Select

            ' Connection ID 2 gives key "DATACONNECTION 2" and label "Data connection 2"; the
            ' group is created in MidnightBlue on the first message for that ID.
            Dim sDataConnectionKey As String = "DATACONNECTION " & DataConnectionID
            Dim sndDataConnection As TreeNode = Me.TreeViewInspectOutput.Nodes(sDataConnectionKey)
            If sndDataConnection Is Nothing Then
                Me.TreeViewInspectOutput.Nodes.Add(sDataConnectionKey, "Data connection " & DataConnectionID)
                sndDataConnection = Me.TreeViewInspectOutput.Nodes(sDataConnectionKey)
                sndDataConnection.ForeColor = Color.MidnightBlue
            End If

            If sndDataConnection IsNot Nothing Then
                If Type = enumType.Information Then pptn.BackColor = sndDataConnection.BackColor
                pptn.ForeColor = sndDataConnection.ForeColor
                sndDataConnection.Nodes.Add(pptn)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Logs presentation-wide settings as root nodes, then inspects every data connection in turn;
    ''' blank and heading lines at Empty level go only to the log file.
    ''' </summary>
    Private Sub InspectPresentation(ByVal Presentation As PowerPoint.Presentation, ByVal DataServer As DataServer.Server)

        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Inspecting presentation " + Presentation.FullName)
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")
        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Microsoft PowerPoint: " + Globals.DataPoint.Application.Version.ToString)

        ' The settings and the connection list come from the application's active presentation,
        ' while the name and slide count come from the Presentation argument.
        Dim ppt As New Presentation(Globals.DataPoint.Application.ActivePresentation, DataServer)

        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Number of slides: " + Presentation.Slides.Count.ToString())

        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "DataPoint enabled: " + ppt.DataPointEnabled().ToString)
        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Show open dialog: " + ppt.ShowOpenDialog.ToString)
        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Refresh after opening: " + ppt.RefreshAfterOpening.ToString)
        LogMessage(enumLevel.Presentation, 0, enumType.[Information], "Show errors at slideshow end: " + ppt.ShowErrorsAtSlideShowEnd.ToString)
        
        ' Each connection is inspected in the order DataQueries returns it, and each gets its own
        ' group node through LogMessageDataConnection.
        For Each dpConn As DataServer.DataConnection In ppt.DataQueries()
            InspectDataConnection(Presentation, dpConn, DataServer)
        Next

    End Sub

    ''' <summary>
    ''' Logs the stored configuration of one connection according to its type, then fetches its data
    ''' and reports row count, column count and column names, or an error when no table comes back.
    ''' </summary>
    Private Sub InspectDataConnection(ByVal Presentation As PowerPoint.Presentation, ByVal DataConnection As DataServer.DataConnection, ByVal DataServer As DataServer.Server)

        ' These two lines are Empty level, so the heading and spacer reach the log file but not
        ' the tree.
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "Inspecting data connection " + DataConnection.DisplayName)
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")


        ' A connection type with no matching Case logs no configuration lines, but the data fetch
        ' below still runs for it.
        Select Case DataConnection.Type

            Case enumConnectionTypes.MicrosoftAccess

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Microsoft Access")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Filename: " + DataConnection.MicrosoftAccess.File)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Workgroup file: " + DataConnection.MicrosoftAccess.WorkgroupFile)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Username: " + DataConnection.MicrosoftAccess.Username)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Database Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Table direct: " + DataConnection.MicrosoftAccess.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.MicrosoftAccess.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.MicrosoftAccess.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.MicrosoftAccess.RefreshRate.ToString)

            Case enumConnectionTypes.MicrosoftSQLServer

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Microsoft SQL Server")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Server: " + DataConnection.MicrosoftSQLServer.Server)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Database: " + DataConnection.MicrosoftSQLServer.Database)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "UseNTSecurity: " + DataConnection.MicrosoftSQLServer.UseNTSecurity.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "UseUsernameAndPassword: " + DataConnection.MicrosoftSQLServer.UseUsernameAndPassword.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Username: " + DataConnection.MicrosoftSQLServer.Username)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "TableDirect: " + DataConnection.MicrosoftSQLServer.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.MicrosoftSQLServer.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.MicrosoftSQLServer.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.MicrosoftSQLServer.RefreshRate.ToString)

            Case enumConnectionTypes.MySQL

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: MySQL")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Server: " + DataConnection.MySQL.Server)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Database: " + DataConnection.MySQL.Database)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Username: " + DataConnection.MySQL.Username)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Port: " & DataConnection.MySQL.PortNumber)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "TableDirect: " + DataConnection.MySQL.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.MySQL.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.MySQL.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.MySQL.RefreshRate.ToString)

            Case enumConnectionTypes.ODBC

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Microsoft ODBC")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Server: " + DataConnection.ODBC.Server)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Username: " + DataConnection.ODBC.Username)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "TableDirect: " + DataConnection.ODBC.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.ODBC.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.ODBC.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.ODBC.RefreshRate.ToString)

            Case enumConnectionTypes.OLEDB

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Microsoft OLEDB")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Provider: " + DataConnection.OLEDB.Provider)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "TableDirect: " + DataConnection.OLEDB.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.OLEDB.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.OLEDB.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.OLEDB.RefreshRate.ToString)

            Case enumConnectionTypes.Excel

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Microsoft Excel")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Filename: " + DataConnection.Excel.Filename)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Sheet: " + DataConnection.Excel.Sheet)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Range: " + DataConnection.Excel.Range)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "First row contains field names: " + DataConnection.Excel.FirstRowFieldNames.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.Excel.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.Excel.RefreshRate.ToString)

            Case enumConnectionTypes.Oracle

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Oracle")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Server: " + DataConnection.Oracle.DataSource)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Database: " + DataConnection.Oracle.DataSource)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Username: " + DataConnection.Oracle.Username)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Password: ###REMOVED###")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "TableDirect: " + DataConnection.Oracle.TableDirect.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "SQL: " + DataConnection.Oracle.SQL)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.Oracle.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.Oracle.RefreshRate.ToString)

                Case enumConnectionTypes.RSSFeed

                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: RSS feed")
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Filename: " + DataConnection.RSSFeed.URL)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Use proxy: " + DataConnection.RSSFeed.UseProxy.ToString)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Proxy server: " + DataConnection.RSSFeed.ProxyServer.ToString)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Proxy port: " + DataConnection.RSSFeed.ProxyPort.ToString)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Proxy username: " + DataConnection.RSSFeed.ProxyUsername.ToString)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Proxy Password: ###REMOVED###")
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.RSSFeed.RefreshContinuously.ToString)
                    LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.RSSFeed.RefreshRate.ToString)

            Case enumConnectionTypes.TextFile

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: Text file")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Filename: " + DataConnection.TextFile.FileName)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "First row contains field names: " + DataConnection.TextFile.FirstRowFieldNames.ToString)

                ' A tab is written out as the word Tab so it is readable in the tree and the log;
                ' any other separator is printed as is.
                Select Case DataConnection.TextFile.Separator
                    Case vbTab
                        LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Separator: Tab")
                    Case ","
                        LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Separator: ,")
                    Case Else
                        LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Separator: " + DataConnection.TextFile.Separator)
                End Select

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.TextFile.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.TextFile.RefreshRate.ToString)

            Case enumConnectionTypes.XMLFile

                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Type: XML file")
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Filename: " + DataConnection.XMLFile.Filename)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh continuously: " + DataConnection.XMLFile.RefreshContinuously.ToString)
                LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Refresh rate: " + DataConnection.XMLFile.RefreshRate.ToString)

        End Select

        ' The data is fetched through the stored server field, keyed by the presentation's full
        ' name and the connection ID.
        Dim dt As DataTable = _DataServer.GetData(Presentation.FullName, DataConnection.ID)

        ' A Nothing table counts as an error under the connection's group, and the jump skips the
        ' row, column and column-name lines.
        If dt Is Nothing Then
            LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Error], "Data table is empty")
            GoTo exitError
        Else
            LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Data table contains " & dt.Rows.Count & " row(s)")
            LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Data table contains " & dt.Columns.Count & " column(s)")

            Dim sColumns As String = ""

            ' Names are joined with ", " and no leading separator; columns A, B and C give "A, B,
            ' C". A table with no columns leaves the string empty, and "Columns: " is logged with
            ' nothing after it.
            For Each col As DataColumn In dt.Columns
                If sColumns.Length = 0 Then
                    sColumns = col.ColumnName
                Else
                    sColumns = sColumns & ", " & col.ColumnName
                End If
            Next

            LogMessageDataConnection(DataConnection.ID, DataConnection.DisplayName, enumType.[Information], "Columns: " & sColumns)

        End If

' Target of the jump when no table was returned; both paths end here with nothing more to do.
exitError:

    End Sub

    ''' <summary>
    ''' Logs one slide's hide and data-scrolling settings at Slide level, which also creates the
    ''' slide's green group node that later shape messages need.
    ''' </summary>
    Private Sub InspectSlide(ByVal Presentation As PowerPoint.Presentation, ByVal Slide As PowerPoint.Slide, ByVal DataServer As DataServer.Server)

        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "Inspecting slide " + Slide.SlideIndex.ToString)
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")

        ' The settings wrapper is built from the active presentation and this slide's index, with
        ' Nothing for its third argument.
        Dim ppt As Slide = New Slide(Globals.DataPoint.Application.ActivePresentation, Slide.SlideIndex, Nothing)

        LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Hide when no data at all: " + ppt.HideWhenNoDataAll().ToString)
        LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Hide when no data from connection: " + ppt.HideWhenNoDataThisConnection().ToString)
        ' The connection ID is only worth showing when hiding depends on a specific connection, so
        ' it is logged only in that case.
        If ppt.HideWhenNoDataThisConnection Then
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Hide when no data from connection id: " + ppt.HideWhenNoDataConnectionID().ToString)
        End If
        LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Slide is data scrolling: " + ppt.IsDataScrolling.ToString)
        ' The master connection and shape details are read only for scrolling slides, so
        ' non-scrolling slides never touch MasterScrollingConnection or MasterShape.
        If ppt.IsDataScrolling Then
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Master data scrolling connection id: " + ppt.MasterScrollingConnection.ID.ToString)
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Master shape: " + ppt.MasterShape.Name)
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Scroll step: " + ppt.MasterScrollingConnection.ScrollStep.ToString)
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Scroll time: " + ppt.MasterScrollingConnection.ScrollTime.ToString)
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Data scrolling enabled: " + ppt.MasterScrollingConnection.ScrollEnabled.ToString)
            LogMessage(enumLevel.Slide, Slide.SlideIndex, enumType.[Information], "Scroll over pages: " + ppt.MasterScrollingConnection.ScrollOverPages.ToString)
        End If

        ' Two Empty-level spacers end the slide's block in the log file; they add nothing to the
        ' tree.
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")

    End Sub

    ''' <summary>
    ''' Logs one shape's enabled state and kind under its shape node. Clocks also log their format
    ''' settings. Text boxes also log their binding settings and are checked against the table their
    ''' connection returns.
    ''' </summary>
    Private Sub InspectShape(ByVal Presentation As PowerPoint.Presentation, ByVal Slide As PowerPoint.Slide, ByVal Shape As PowerPoint.Shape, ByVal DataServer As DataServer.Server)

        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "Inspecting shape " + Shape.Name)
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")

        ' The generic wrapper is what exposes ShapeType, which selects the kind-specific wrapper
        ' below.
        Dim ppt As New DP2010.Design.Shape(Globals.DataPoint.Application.ActivePresentation, Shape, Nothing)

        LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "DataPoint enabled: " + ppt.DataPointEnabled().ToString)

        ' Shape types with no matching Case log only the enabled line above.
        Select Case ppt.ShapeType

            Case DP2010.Design.Shape.enumShapeType.Clock
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Clock")

                ' Creating the kind-specific wrapper is how the clock's format settings are read
                ' for logging.
                Dim clock As New DP2010.Design.Clock(Presentation, Shape, "")
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Format code: " + clock.FormatCode.ToString)
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Custom format code: " + clock.CustomFormat.ToString)



            Case DP2010.Design.Shape.enumShapeType.Textbox
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Textbox")

                Dim TextBox As New DP2010.Design.Textbox(Presentation, Shape, "")
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Dataconnection id: " + TextBox.DataConnectionID.ToString)
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Column: " + TextBox.Column & "")
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Row number: " + TextBox.RowNumber.ToString)
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Text in case of empty: " + TextBox.EmptyText & "")
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Prefix text: " + TextBox.PrefixText & "")
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Suffix text: " + TextBox.SuffixText & "")

                ' Unlike InspectDataConnection, this fetch goes through the DataServer argument,
                ' using the text box's own connection ID.
                Dim dt As DataTable = DataServer.GetData(Presentation.FullName, TextBox.DataConnectionID)

                If dt Is Nothing Then
                    LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Error], "Dataconnection ID " & TextBox.DataConnectionID & " does not exist")
                Else
                    ' A column not in the table is an Error, shown red and counted.
                    If dt.Columns.Contains(TextBox.Column) = False Then LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Error], "Table does not contains column " & TextBox.Column & "")
                    ' The check flags only a row number above the row count; with 3 rows, row
                    ' number 5 gives a Warning while row number 3 passes.
                    If TextBox.RowNumber > dt.Rows.Count Then LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Warning], "Table does not hold row number " & TextBox.RowNumber)
                End If


            Case DP2010.Design.Shape.enumShapeType.Table
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Table")

                ' For tables, images, charts, graphs, objects, meters, pointers, audio and video,
                ' the wrapper is created but only the type line is logged.
                Dim Table As New DP2010.Design.Table(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Image
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Image")

                Dim Image As New DP2010.Design.Image(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Chart
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Chart")

                Dim Chart As New DP2010.Design.Chart(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Graph
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Graph")

                Dim Graph As New DP2010.Design.Graph(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Object
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Object")

                Dim [Object] As New DP2010.Design.[Object](Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Meter
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Meter")

                Dim MetObject As New DP2010.Design.Meter(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Pointer
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Pointer")

                Dim pt As New DP2010.Design.Pointer(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Audio
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Audio")

                Dim sat As New DP2010.Design.Audio(Presentation, Shape, "")

            Case DP2010.Design.Shape.enumShapeType.Video
                LogMessageShape(Slide.SlideIndex, Shape.Name, enumType.[Information], "Type: Video")

                Dim sat As New DP2010.Design.Video(Presentation, Shape, "")

        End Select

        ' Empty-level spacers ending the shape's block in the log file.
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")
        LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")

    End Sub

    Private _InspectThread As Thread


    ''' <summary>
    ''' Only sets the window icon; the inspection itself starts from the Shown handler.
    ''' </summary>
    Private Sub PresentationInspect_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Icon = My.Resources.ProductIcon

    End Sub

    ''' <summary>
    ''' Shown fires after the form is first displayed, so the empty tree is on screen while
    ''' InspectWorker fills it. The worker runs synchronously here, and the wait cursor stays on
    ''' until its Finally block clears it.
    ''' </summary>
    Private Sub PresentationInspect_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Try

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            MyBase.UseWaitCursor = True

            InspectWorker()


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Drives the full run: first the presentation and its connections, then for each slide the
    ''' slide settings followed by every shape on it. Finally it restores the cursor, expands the
    ''' tree, selects a node and optionally shows an error summary.
    ''' </summary>
    Private Sub InspectWorker()

        Try

            ' Because the work runs on the UI thread, these DoEvents calls let the form repaint
            ' and handle input between items; button clicks can therefore be processed in the
            ' middle of the loops.
            Application.DoEvents()

            InspectPresentation(_Presentation, _DataServer)

            ' InspectSlide must run before that slide's shapes, since LogMessageShape attaches
            ' shape nodes only under an existing slide group node.
            For Each ppt As PowerPoint.Slide In _Presentation.Slides

                Application.DoEvents()
                InspectSlide(_Presentation, ppt, _DataServer)

                For Each pptShape As PowerPoint.Shape In ppt.Shapes

                    Application.DoEvents()
                    InspectShape(_Presentation, ppt, pptShape, _DataServer)

                Next

            Next


            ' Both closing lines are Empty level, so "Inspection done." is written only to the log
            ' file.
            LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")
            LogMessage(enumLevel.[Empty], 0, enumType.[Information], "Inspection done.")

        Catch abort As Threading.ThreadAbortException
            ' A thread abort leaves without logging an error line, but the Finally block below
            ' still runs.
            Exit Sub
        Catch ex As Exception
            ' Any other exception ends the walk at the current item. Its message becomes a red
            ' Presentation-level root node, counts as an error and becomes the first error if none
            ' came before.
            Me.Cursor = Cursors.[Default]
            Me.TreeViewInspectOutput.Visible = True
            LogMessage(enumLevel.[Empty], 0, enumType.[Information], "")
            LogMessage(enumLevel.[Presentation], 0, enumType.[Error], "Inspection error: " & ex.Message)
        Finally

            ' The cursor is reset through the form, the global Cursor and UseWaitCursor, so none
            ' of them keeps the wait cursor after the run.
            Me.Cursor = Cursors.[Default]

            System.Windows.Forms.Cursor.Current = Cursors.Default
            MyBase.UseWaitCursor = False

            ' Expanding everything before selecting means the chosen node is already visible
            ' inside its group.
            Me.TreeViewInspectOutput.ExpandAll()
            ' The first error wins the selection; with no errors, the first root node is selected,
            ' usually the "Inspecting presentation" line, and scrolled into view.
            If _FirstErrorNode IsNot Nothing Then
                Me.TreeViewInspectOutput.SelectedNode = _FirstErrorNode
            Else
                If Me.TreeViewInspectOutput.Nodes.Count > 0 Then
                    Me.TreeViewInspectOutput.SelectedNode = Me.TreeViewInspectOutput.Nodes(0)
                    Me.TreeViewInspectOutput.SelectedNode.EnsureVisible()
                End If
            End If

            Me.Cursor = Cursors.[Default]

            ' The summary box appears only when the capability flag is set and at least one error
            ' was counted; a count of 1 uses the singular sentence, and 3 gives "There were 3
            ' errors detected in this presentation."
            If _ProductCapabilities_ShowMessageBox = True Then
                If _ErrorCount <> 0 Then
                    If _ErrorCount = 1 Then
                        MsgBox("There was 1 error detected in this presentation!", MsgBoxStyle.Critical, "DataPoint Standard")
                    Else
                        MsgBox("There were " & _ErrorCount & " errors detected in this presentation.", MsgBoxStyle.Critical, "DataPoint Standard")
                    End If
                End If
            End If

        End Try

    End Sub


End Class
