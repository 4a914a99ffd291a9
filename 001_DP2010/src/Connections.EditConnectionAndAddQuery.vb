' Edits and adds entries in the Connections form's tree, where each node's Tag holds a
' DP2010.DataServer.DataConnection and the untagged ancestor node's Name holds the provider type
' code. Each EditQuery routine follows the same order: it fills a provider dialog from the
' selected node's Tag (and sometimes from My.Settings), shows it modally, and on OK writes the
' returned DataConnection back to the Tag. It then pushes the connection details down to the child
' queries and refreshes the preview. EditConnection picks an editor from the node level and the
' parent's type code. AddQuery creates a query node, selects it and hands it to EditQuery, so
' TreeViewConnections.SelectedNode is the state shared by every step.
Imports System.Windows.Forms

Partial Public Class Connections

    Inherits System.Windows.Forms.Form





#Region "Edit query"

    ''' <summary>
    ''' Round-trips the selected node's DataConnection through the DynamicWeather dialog, also
    ''' restoring and saving the last weather location. The preview is refreshed whether the user
    ''' pressed OK or cancelled. Any exception is swallowed without a message, and Finally always
    ''' clears both wait-cursor settings.
    ''' </summary>
    Private Sub EditQueryDynamicWeather()
        Try

            Dim fDynamicWeather As New DynamicWeather

            With fDynamicWeather


                'Load weather location
                Cursor.Current = Cursors.WaitCursor
                ' The cursor is set both for the current call and for the form, and both are reset
                ' in Finally.
                Me.UseWaitCursor = True

                Try
                    ' This read has its own Try, so a failing setting only leaves the dialog's own
                    ' location in place and the connection below is still loaded.
                    .WeatherLocation = My.Settings.LastUsedWeatherLocation
                Catch
                    'Table doesn't exist.
                End Try

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            ' The dialog's values are read only on OK, so Cancel leaves the node's Tag and the
            ' saved settings untouched.
            If fDynamicWeather.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save weather location
                Try
                    My.Settings.LastUsedWeatherLocation = fDynamicWeather.WeatherLocation
                    My.Settings.Save()
                Catch
                End Try

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fDynamicWeather.DataConnection
                ' This must come after the Tag assignment, because it copies from SelectedNode.Tag
                ' into the child query nodes.
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fDynamicWeather.Dispose()

            ' This runs on both OK and Cancel, so the preview always shows the node's current Tag.
            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the weather editor, but it restores and saves an API key plus longitude and
    ''' latitude for the ForecastIO dialog.
    ''' </summary>
    Private Sub EditQueryDynamicWeatherForecastIO()
        Try

            Dim fDynamicWeather As New DynamicWeatherForecastIO

            With fDynamicWeather


                'Load weather location
                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                Try
                    .APIKey = My.Settings.LastUsedForecastIOAPISecretKey
                    ' Coordinates are copied only when the saved value is non-empty, so an unset
                    ' setting leaves the dialog's own values in place.
                    If Not My.Settings.LastUsedForecastIOLongitude = "" Then
                        .Longitude = My.Settings.LastUsedForecastIOLongitude
                    End If
                    If Not My.Settings.LastUsedForecastIOLatitude = "" Then
                        .Latitude = My.Settings.LastUsedForecastIOLatitude
                    End If
                Catch
                    'Table doesn't exist.
                End Try

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            If fDynamicWeather.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save weather location
                Try
                    ' All three values are written before a single Save; if any assignment throws,
                    ' Save is skipped and the error is ignored.
                    My.Settings.LastUsedForecastIOAPISecretKey = fDynamicWeather.APIKey
                    My.Settings.LastUsedForecastIOLongitude = fDynamicWeather.Longitude
                    My.Settings.LastUsedForecastIOLatitude = fDynamicWeather.Latitude
                    My.Settings.Save()
                Catch
                End Try

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fDynamicWeather.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fDynamicWeather.Dispose()

            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Google Calendar edit: it uses no My.Settings, only the load, show, write-back and propagate
    ''' cycle on the selected node's DataConnection.
    ''' </summary>
    Private Sub EditQueryGoogleCalendar()
        Try

            Dim fGoogleCalendar As New GoogleCalendar

            With fGoogleCalendar

                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            If fGoogleCalendar.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fGoogleCalendar.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fGoogleCalendar.Dispose()

            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Same cycle for Google Sheets, but an exception is written to the log file with the method
    ''' name instead of being silently dropped.
    ''' </summary>
    Private Sub EditQueryGoogleSheets()
        Try

            Dim fGoogleSheets As New GoogleSheets
            With fGoogleSheets

                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            If fGoogleSheets.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fGoogleSheets.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fGoogleSheets.Dispose()

            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch ex As Exception
            Call LogMessageToFile("EditQueryGoogleSheets: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Same cycle for the OPC property dialog, with errors logged under the method name.
    ''' </summary>
    Private Sub EditQueryOPC()
        Try


            Dim fOPC As New OPCProperty

            With fOPC

                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            If fOPC.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fOPC.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fOPC.Dispose()

            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch ex As Exception
            Call LogMessageToFile("EditQueryOPC: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try

    End Sub


    ''' <summary>
    ''' News feed edit for the V2 dialog: it restores the last RSS URL before the dialog opens and
    ''' saves it again after OK, alongside the usual connection write-back.
    ''' </summary>
    Private Sub EditQueryDynamicNewsv2()
        Try


            Dim fDynamicNews As New DynamicNewsV2

            With fDynamicNews


                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                Try
                    .RSSFeed = My.Settings.LastUsedRSSURL
                Catch
                    'Table doesn't exist.
                End Try

                'Load data connection information
                .DataConnection = TreeViewConnections.SelectedNode.Tag

            End With

            If fDynamicNews.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                Try


                    ' Only the feed URL is remembered, and a settings failure is ignored so the
                    ' connection is still saved below.
                    My.Settings.LastUsedRSSURL = fDynamicNews.RSSFeed
                    My.Settings.Save()
                Catch
                End Try

                'Save data connection 
                TreeViewConnections.SelectedNode.Tag = fDynamicNews.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()

            End If
            fDynamicNews.Dispose()

            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub


#End Region

#Region "Editores"

    ''' <summary>
    ''' The menu item only delegates to EditConnection, which works on whatever node is selected at
    ''' the time.
    ''' </summary>
    Private Sub ToolStripMenuItemEditConnection_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItemEditConnection.Click
        EditConnection()
    End Sub

    ''' <summary>
    ''' Chooses a provider editor from the selected node's depth and its parent's Name, which holds
    ''' the provider type code. At level 1 the parent is the provider node, so every listed provider
    ''' can be edited. At level 2 only the seven Microsoft-family codes are matched against the
    ''' level-1 parent's Name. Outlook always goes to its query editor rather than a connection
    ''' editor. Level 0, other levels and unmatched names edit nothing.
    ''' </summary>
    Private Sub EditConnection()
        Try

            Dim lNodeLevel As Integer = TreeViewConnections.SelectedNode.Level

            Select Case lNodeLevel
                Case 1
                    LogMessageToFile("Edit connection " & TreeViewConnections.SelectedNode.Parent.Name)
                    Select Case TreeViewConnections.SelectedNode.Parent.Name
                        Case ccTypeCodeMicrosoftAccess
                            Call EditConnectionMicrosoftAccess()
                        Case ccTypeCodeExcel
                            Call EditConnectionExcel()
                        Case ccTypeCodeMicrosoftSQLServer
                            Call EditConnectionMicrosoftSQLServer()

                        Case ccTypeCodeMicrosoftSharePoint
                            Call EditConnectionMicrosoftSharePoint()
                        Case ccTypeCodeMicrosoftExchange
                            Call EditConnectionMicrosoftExchange()
                        Case ccTypeCodeMicrosoftOutlook
                            Call EditQueryMicrosoftOutlook()
                        Case ccTypeCodeMicrosoftYammer
                            Call EditConnectionMicrosoftYammer()

                        Case ccTypeCodeMySQL
                            Call EditConnectionMySQL()
                        Case ccTypeCodeOracle
                            Call EditConnectionOracle()
                        Case ccTypeCodeODBC
                            Call EditConnectionODBC()
                        Case ccTypeCodeOLEDB
                            Call EditConnectionOLEDB()
                        Case ccTypeCodeText
                            Call EditConnectionText()
                        Case ccTypeCodeXML
                            Call EditConnectionXML()
                        Case ccTypeCodeRSS
                            Call EditConnectionRSSFeed()
                        Case ccTypeCodeTwitter
                            Call EditConnectionTwitter()
                        Case ccTypeCodeJSON
                            Call EditConnectionJSON()
                        Case ccTypeCodeoData
                            Call EditConnectionoData()
                        Case ccTypeCodeOPC
                            Call EditConnectionOPC()
                    End Select


                Case 2
                    LogMessageToFile("Edit connection " & TreeViewConnections.SelectedNode.Parent.Name)
                    Select Case TreeViewConnections.SelectedNode.Parent.Name
                        Case ccTypeCodeMicrosoftAccess
                            Call EditConnectionMicrosoftAccess()
                        Case ccTypeCodeExcel
                            Call EditConnectionExcel()
                        Case ccTypeCodeMicrosoftSQLServer
                            Call EditConnectionMicrosoftSQLServer()

                        Case ccTypeCodeMicrosoftSharePoint
                            Call EditConnectionMicrosoftSharePoint()
                        Case ccTypeCodeMicrosoftExchange
                            Call EditConnectionMicrosoftExchange()
                        Case ccTypeCodeMicrosoftOutlook
                            Call EditQueryMicrosoftOutlook()
                        Case ccTypeCodeMicrosoftYammer
                            Call EditConnectionMicrosoftYammer()
                    End Select

            End Select

            ' This runs after every branch, including when no editor matched, so the toolbar and
            ' menu state always follow the current selection.
            Call TreeViewConnectionsSetControls(TreeViewConnections.SelectedNode)

        Catch ex As Exception
            ' Errors from any editor end up here as a message box, and the controls refresh above
            ' is skipped.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try


    End Sub

#End Region

#Region "Adding connections"

    ''' <summary>
    ''' The menu item only delegates; AddQuery decides where the new node goes from the current
    ''' selection.
    ''' </summary>
    Private Sub ToolStripMenuItemAddQuery_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItemAddQuery.Click
        AddQuery()
    End Sub

    ''' <summary>
    ''' Starts at TreeViewConnections.SelectedNode and climbs Parent links until it reaches a node
    ''' whose Tag is Nothing, then returns that node's Name. Example: a query (tagged) under a
    ''' connection (tagged) under an untagged "XML" provider node gives the provider node's Name. If
    ''' the selected node is itself untagged, its own Name is returned. If every ancestor is tagged,
    ''' Node becomes Nothing and reading Tag throws.
    ''' </summary>
    Private Function DataProviderNodeType(ByRef tn As TreeNode) As String

        Dim Node As TreeNode

        Node = TreeViewConnections.SelectedNode

        While Node.Tag IsNot Nothing
            Node = Node.Parent
        End While

        Return Node.Name
    End Function

    ''' <summary>
    ''' Adds a query by one of three routes: directly under the selected node for the listed web and
    ''' Outlook providers, under an untagged root provider node, or next to or beneath a tagged
    ''' connection node. Each route creates a query-level DataConnection, puts it in the new node's
    ''' Tag, selects the node and calls EditQuery, so the new query opens straight in its editor.
    ''' </summary>
    Private Sub AddQuery()
        Dim CurrentDataConnection As DP2010.DataServer.DataConnection
        Try

            Dim tnDP As TreeNode = TreeViewConnections.SelectedNode
            Dim tnNew As TreeNode
            Dim nc As DP2010.DataServer.DataConnection


            ' This matches on the selected node's own Name, so it applies when a node named with
            ' one of these codes is selected. The new query gets no Type here and is named from
            ' the selected node's existing children.
            Select Case tnDP.Name
                Case ccTypeCodeDynamicLikes, ccTypeCodeDynamicNews, ccTypeCodeDataPointWeather, ccTypeCodeDynamicWeather, ccTypeCodeDynamicWeatherForecastIO, ccTypeCodeMicrosoftOutlook, ccTypeCodeGoogleCalendar, ccTypeCodeGoogleSheets, ccTypeCodeRSS, ccTypeCodeDynamicNews2 'Must add at the bottom of table
                    'Note different from an other connection!
                    'Add new node below root
                    tnNew = New TreeNode(NewQueryName(TreeViewConnections.SelectedNode, TreeViewConnections.SelectedNode.Name))
                    tnDP.Nodes.Add(tnNew)

                    'Add new connection
                    nc = New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, NewConnectionNumber, "", enumConnectionLevel.Query, -1)

                    LogMessageToFile("Added query " & nc.Type.ToString & " " & nc.DisplayName)
                    'Selected new connection
                    tnNew.Tag = nc

                    'Set node as selected node.
                    TreeViewConnections.SelectedNode = tnNew

                    'Edit XML
                    EditQuery()

                    ' Exit Sub stops this route from also running the generic code below.
                    Exit Sub

                Case Else

            End Select

            'Copy settings from previous node
            Dim strConnectionTypeCode As String = ""

            Dim tnDPParent As TreeNode = tnDP.Parent

            ' The type code comes from the nearest untagged ancestor, not from tnDP.Name, so it
            ' also works when a connection or query is selected.
            strConnectionTypeCode = DataProviderNodeType(TreeViewConnections.SelectedNode)
            ' A node with no parent is a provider node, so the new query goes directly beneath it.
            ' Only the Text, XML, RSS and Twitter codes get an explicit Type; any other code keeps
            ' whatever Type the constructor set.
            If tnDP.Parent Is Nothing Then 'Root object
                ' An empty code adds nothing; control falls to the end of the method without
                ' opening an editor.
                If strConnectionTypeCode <> "" Then
                    'Add new node below root
                    tnNew = New TreeNode(NewQueryName(TreeViewConnections.SelectedNode, tnDP.Name))
                    tnDP.Nodes.Add(tnNew)

                    'Add new connection
                    nc = New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, NewConnectionNumber, "", enumConnectionLevel.Query, -1)

                    Select Case strConnectionTypeCode
                        Case ccTypeCodeText
                            nc.Type = enumConnectionTypes.TextFile
                        Case ccTypeCodeXML
                            nc.Type = enumConnectionTypes.XMLFile
                        Case ccTypeCodeRSS
                            nc.Type = enumConnectionTypes.RSSFeed
                        Case ccTypeCodeTwitter
                            nc.Type = enumConnectionTypes.Twitter
                    End Select


                    LogMessageToFile("Added query " & nc.Type.ToString & " " & nc.DisplayName)
                    TreeViewConnections.SelectedNode = tnNew

                    'Selected new connection
                    tnNew.Tag = nc

                    'Edit XML
                    EditQuery()

                    Exit Sub
                End If
            ElseIf strConnectionTypeCode IsNot Nothing Then 'Sql nodes
                ' This route is for a selected node that has a parent, meaning a connection or a
                ' query under a provider.
                tnDPParent = tnDP.Parent

                'Get connection info from current node
                If tnDPParent IsNot Nothing AndAlso TreeViewConnections.SelectedNode.Tag IsNot Nothing Then
                    CurrentDataConnection = TreeViewConnections.SelectedNode.Tag
                End If

                ' If the selected node has no Tag, CurrentDataConnection stays Nothing and no node
                ' is added, but EditQuery below still runs on the unchanged selection.
                If CurrentDataConnection IsNot Nothing Then
                    ' With a connection selected, the new query becomes its child, except when the
                    ' parent's Text equals the Twitter code; then it is added beside the
                    ' connection. With a query selected, the new node becomes a sibling, named
                    ' from the parent's children.
                    If CurrentDataConnection.Level = enumConnectionLevel.Connection Then
                        tnNew = New TreeNode(NewQueryName(TreeViewConnections.SelectedNode, strConnectionTypeCode))
                        If tnDPParent.Text = ccTypeCodeTwitter Then
                            tnDP.Parent.Nodes.Add(tnNew)
                        Else
                            tnDP.Nodes.Add(tnNew)
                        End If
                    Else
                        tnNew = New TreeNode(NewQueryName(TreeViewConnections.SelectedNode.Parent, strConnectionTypeCode))
                        tnDP.Parent.Nodes.Add(tnNew)
                    End If

                    'Add new connection
                    nc = New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, NewConnectionNumber, "", enumConnectionLevel.Query, If(CurrentDataConnection.Level = enumConnectionLevel.Connection, CurrentDataConnection.ID, CurrentDataConnection.ConnectionID))

                    ' The constructor above received the selected connection's own ID, or the
                    ' selected query's ConnectionID, so a sibling query is attached to the same
                    ' connection. Here the type and connection details are copied from the
                    ' selected entry into the new query.
                    If Not CurrentDataConnection Is Nothing Then
                        nc.Type = CurrentDataConnection.Type
                        Call CopyConnectionInfoToQueryInfo(strConnectionTypeCode, CurrentDataConnection, nc)
                        LogMessageToFile("Added query " & nc.Type.ToString & " " & nc.DisplayName)
                    End If

                    ' The new node is selected before EditQuery runs, because EditQuery works on
                    ' TreeViewConnections.SelectedNode.
                    TreeViewConnections.SelectedNode = tnNew

                    'Selected new connection
                    tnNew.Tag = nc
                End If

                'Edit XML
                EditQuery()

                Exit Sub
            End If
            ' This is reached only when a provider node with an empty type code was selected.
            tnDP = Nothing

        Catch ex As Exception
            ' Any failure while building the node or opening the editor is shown to the user. A
            ' node already added to the tree stays there.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' This assumes that Node.Parent is the root node.
    ''' </summary>
    Private Sub CurrentNodeCopyConnectionInfoToQueryInfo()

        ' Pushes the selected node's DataConnection down into each child query's DataConnection
        ' through CopyConnectionInfoToQueryInfo, using the parent's Name as the provider code. The
        ' editors call it after writing the Tag back, so existing queries pick up changed
        ' connection details. It does nothing when the selected node has no parent or no Tag, and
        ' child nodes without a Tag are skipped.
        Dim tnNode As TreeNode
        Dim dcConnection As DP2010.DataServer.DataConnection
        Dim dcQueryNode As DP2010.DataServer.DataConnection

        tnNode = TreeViewConnections.SelectedNode.Parent

        If Not tnNode Is Nothing AndAlso
            Not Me.TreeViewConnections.SelectedNode.Tag Is Nothing Then

            dcConnection = CType(Me.TreeViewConnections.SelectedNode.Tag, DataServer.DataConnection)

            'Check for child node
            For Each nc As TreeNode In Me.TreeViewConnections.SelectedNode.Nodes

                dcQueryNode = nc.Tag

                If Not dcQueryNode Is Nothing Then
                    CopyConnectionInfoToQueryInfo(tnNode.Name, dcConnection, dcQueryNode)
                End If

                nc.Tag = dcQueryNode

            Next nc

        End If

    End Sub

#End Region


End Class
