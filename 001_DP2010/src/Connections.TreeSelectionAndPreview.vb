' When a node in the connections tree is selected, TreeViewConnections_AfterSelect calls
' TreeViewConnectionsSetControls. That method cancels any running preview, disables every add,
' edit and remove command, and re-enables only those that fit the node's provider type code and
' tree depth. It then copies those states onto the matching buttons. For connection and query
' nodes it calls ShowPreviewData, which loads the node's DataConnection data into DataGridView1
' when the preview check box is ticked. _PreviewThread and _PreviewData are shared between
' ShowPreviewData's threaded branch and CancelPreviewData, and the remaining helpers flatten or
' sort tree nodes and list ODBC data sources.
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class Connections

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks exactly two levels below n and builds a flat list: each child's DataConnection, then
    ''' that child's own children, then the next child. For example, a provider with connections A
    ''' (queries q1, q2) and B yields A, q1, q2, B. The Tag objects themselves are updated with the
    ''' node text, so renames made in the tree reach the returned items. A child whose Tag is
    ''' Nothing makes the assignment to cc.Name throw.
    ''' </summary>
    Private Sub GetDataConnectionNode(ByRef n As TreeNode, ByRef retlist As List(Of DataServer.DataConnection))

        For Each c As TreeNode In n.Nodes
            Dim cc As DataServer.DataConnection = c.Tag
            cc.Name = c.Text
            retlist.Add(cc)
            For Each s As TreeNode In c.Nodes
                Dim ss As DataServer.DataConnection = s.Tag
                ' Links each query to its parent connection by the parent's ID, which is already
                ' set on cc before its children are visited.
                ss.ConnectionID = cc.ID
                ss.Name = s.Text
                retlist.Add(ss)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Sorts only the direct children of n with TreeNodeComparer and does not recurse into deeper
    ''' levels. With no children, the array bounds 0 To -1 give an empty array and the collection is
    ''' simply cleared and refilled with nothing.
    ''' </summary>
    Private Sub SortNodes(ByVal n As Windows.Forms.TreeNode)

        Dim l As TreeNodeCollection = n.Nodes
        Dim a(0 To l.Count - 1) As TreeNode
        l.CopyTo(a, 0)
        Array.Sort(a, New TreeNodeComparer)
        ' The same node objects are re-added, so they must first be removed from the collection
        ' before AddRange puts them back in sorted order.
        l.Clear()
        l.AddRange(a)

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The caller of ShowDialog reads this result after the form closes.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the value names under the machine-wide ODBC Data Sources registry key, one per data
    ''' source name. Only the LocalMachine hive is read. A missing key gives an empty list, and the
    ''' Finally block closes the key even if reading throws.
    ''' </summary>
    Private Function GetODBCDataSources() As List(Of String)

        Dim mr As Microsoft.Win32.RegistryKey = Nothing
        Try
            Dim l As New List(Of String)

            mr = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
            If Not mr Is Nothing Then
                For Each v In mr.GetValueNames
                    l.Add(v)
                Next
            End If
            Return l
        Finally
            If Not mr Is Nothing Then mr.Close()
        End Try


    End Function

    ''' <summary>
    ''' Clears the grid, restores the cursor and, if a preview thread was ever started, aborts it.
    ''' Any exception raised while doing so is swallowed, so callers can run this before every new
    ''' selection without guarding it.
    ''' </summary>
    Private Sub CancelPreviewData()

        Try
            DataGridView1.DataSource = Nothing
            DataGridView1.Refresh()
            DataGridView1.Cursor = Cursors.Default
            If Not _PreviewThread Is Nothing Then
                _PreviewThread.Abort()
                ' Blocks the calling thread in 25 ms steps until the aborted thread has really
                ' ended, so no preview work is still running when the grid is reused or a new
                ' preview starts.
                While _PreviewThread.IsAlive
                    Threading.Thread.Sleep(25)
                End While
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ShowPreviewData(ByVal SelectedNode As TreeNode)

        Try

            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            ' The old preview is removed even when the check box is unticked, so the grid never
            ' shows data from a previously selected node.
            CancelPreviewData()

            If CheckBoxPreviewData.Checked Then

                Dim d As New PreviewDataWorker
                d.Parent = Me
                d.DataGrid = DataGridView1
                d.Connection = CType(SelectedNode.Tag, DataServer.DataConnection)

                ' With DiagDebug False, the first branch runs: the data is fetched on the calling
                ' thread straight from d.Connection.GetData, and the worker object only carries
                ' the grid and connection references.
                Dim DiagDebug As Boolean = False
                If Not DiagDebug Then
                    If Not d.DataGrid Is Nothing AndAlso Not d.Connection Is Nothing Then


                        Dim dt As DataTable = d.Connection.GetData
                        'now, since 15.0, make the datatable match column count
                        'LAME, but I need the time to port to EF

                        If Not dt Is Nothing Then
                            ' Wide tables are trimmed from the last column backwards. For 503
                            ' columns, the loop removes indexes 502, 501, 500 and 499 and stops
                            ' when colcout reaches 499, leaving 499 columns. A table with exactly
                            ' 500 columns fails the outer test and keeps all 500.
                            If dt.Columns.Count > 500 Then
                                Dim colcout As Integer = dt.Columns.Count
                                Do While colcout >= 500
                                    dt.Columns.Remove(dt.Columns(colcout - 1).ColumnName)
                                    colcout -= 1
                                Loop
                            End If
                            ' Layout direction comes from the connection's ColumnsRightToLeft and
                            ' is set before binding, so the grid is drawn in the right direction
                            ' from the start.
                            If IsNodeRightToLeft(SelectedNode) Then
                                d.DataGrid.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                            Else
                                d.DataGrid.RightToLeft = System.Windows.Forms.RightToLeft.No
                            End If
                            d.DataGrid.DataSource = dt
                        End If
                    End If
                Else
                    ' Threaded branch: _PreviewData is cleared, the worker's Start runs on a
                    ' below-normal priority thread, and the method still waits for that thread to
                    ' finish before binding _PreviewData to the grid. A binding failure leaves the
                    ' grid empty instead of raising an error.
                    _PreviewData = Nothing
                    _PreviewThread = New System.Threading.Thread(AddressOf d.Start)
                    _PreviewThread.Priority = System.Threading.ThreadPriority.BelowNormal
                    _PreviewThread.Start()
                    While _PreviewThread.IsAlive
                        Threading.Thread.Sleep(25)
                    End While
                    Try
                        If IsNodeRightToLeft(SelectedNode) Then
                            DataGridView1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                        Else
                            DataGridView1.RightToLeft = System.Windows.Forms.RightToLeft.No
                        End If
                        DataGridView1.DataSource = _PreviewData
                    Catch exgrid As Exception
                        DataGridView1.DataSource = Nothing
                    End Try

                End If
            End If

        Catch e As Exception
            ' Any failure while loading the preview restores the cursors and reports the message
            ' to the user. The Finally block resets the cursors again on every path.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox("Error: " & e.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
        End Try

    End Sub

    ''' <summary>
    ''' Returns False for a Nothing node, a node without a Tag, or a Tag that cannot be cast to
    ''' DataConnection, because CType throws and the Catch returns False.
    ''' </summary>
    Private Function IsNodeRightToLeft(ByVal SelectedNode As TreeNode) As Boolean

        Try
            If SelectedNode Is Nothing OrElse SelectedNode.Tag Is Nothing Then
                Return False

            Else
                Return CType(SelectedNode.Tag, DataServer.DataConnection).ColumnsRightToLeft
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function

    Private Sub CheckBoxPreviewData_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxPreviewData.CheckedChanged
        ' Unticking the box clears and stops the preview at once, while ticking it has no effect
        ' until the next node selection calls ShowPreviewData.
        If Not CheckBoxPreviewData.Checked Then
            CancelPreviewData()
        End If
    End Sub

    ''' <summary>
    ''' Turning label editing off and disabling every command first means each case below switches
    ''' on only what applies. A type code that matches no case leaves everything disabled and shows
    ''' no preview.
    ''' </summary>
    Private Sub TreeViewConnectionsSetControls(ByVal node As TreeNode)

        Try

            CancelPreviewData()

            'without this guy is may randomly not change back after edit
            TreeViewConnections.LabelEdit = False
            ToolStripMenuItemAddConnection.Enabled = False
            ToolStripMenuItemEditConnection.Enabled = False
            ToolStripMenuItemRemoveConnection.Enabled = False
            ToolStripMenuItemAddQuery.Enabled = False
            ToolStripMenuItemEditQuery.Enabled = False
            ToolStripMenuItemRemoveQuery.Enabled = False

            Dim providercode As String
            ' The node's provider type code picks one of the groups below, and node.Level then
            ' separates provider, connection and query nodes within that group.
            providercode = DataProviderNodeType(node)
            Select Case providercode
                ' These providers have no connection layer: the provider sits at level 1 and its
                ' queries at level 2, so only the query commands are offered.
                Case ccTypeCodeDynamicLikes, ccTypeCodeDynamicNews, ccTypeCodeDataPointWeather, ccTypeCodeDynamicWeather, ccTypeCodeDynamicWeatherForecastIO, ccTypeCodeDynamicNews2 'no subtypes
                    Select Case node.Level
                        Case 1 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddQuery.Enabled = True
                        Case 2 'Query
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            ShowPreviewData(node)
                    End Select
                ' Three-level providers: provider at level 1, connection at level 2, query at
                ' level 3.
                Case ccTypeCodeMicrosoftAccess, ccTypeCodeMicrosoftSQLServer, ccTypeCodeExcel, ccTypeCodeMicrosoftSharePoint, ccTypeCodeMicrosoftExchange, ccTypeCodeMicrosoftYammer
                    Select Case node.Level
                        Case 1 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddConnection.Enabled = True
                        Case 2 'Connection
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddConnection.Enabled = True
                            ToolStripMenuItemEditConnection.Enabled = True
                            ToolStripMenuItemRemoveConnection.Enabled = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            Dim cd As DataServer.DataConnection = CType(node.Tag, DataServer.DataConnection)
                            ' Add Query is first enabled and then overridden by Level1Completed,
                            ' so a connection whose Level1Completed is False cannot get queries
                            ' yet. A connection node with no Tag keeps Add Query enabled.
                            If Not cd Is Nothing Then
                                ToolStripMenuItemAddQuery.Enabled = cd.Level1Completed
                            End If
                            ShowPreviewData(node)
                        Case 3 'Query
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            ShowPreviewData(node)
                    End Select

                ' Nodes at level 2 here are treated like queries: they can be renamed, edited,
                ' removed and previewed.
                Case ccTypeCodeGoogleCalendar, ccTypeCodeGoogleSheets, ccTypeCodeMicrosoftOutlook
                    Select Case node.Level
                        Case 1 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddQuery.Enabled = True
                        Case 2 'GoogleAccount
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            ShowPreviewData(node)
                    End Select
                Case ccTypeCodeOPC
                    ' Without the industrial capability, leaving the Select keeps all commands
                    ' disabled for OPC nodes. In this group the provider is a root node at level
                    ' 0.
                    If Not _ProductCapabilities_Industrial Then Exit Select

                    Select Case node.Level
                        Case 0 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddConnection.Enabled = True
                        Case 1 'Server
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddConnection.Enabled = True
                            ToolStripMenuItemEditConnection.Enabled = True
                            ToolStripMenuItemRemoveConnection.Enabled = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            Dim cd As DataServer.DataConnection = CType(node.Tag, DataServer.DataConnection)
                            If Not cd Is Nothing Then
                                ToolStripMenuItemAddQuery.Enabled = cd.Level1Completed
                            End If
                            ShowPreviewData(node)
                        Case 2  'Query
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            ShowPreviewData(node)
                    End Select

                ' Root-level providers: provider at level 0, connection at level 1, query at level
                ' 2, with the same Level1Completed rule for Add Query.
                Case ccTypeCodeMySQL, ccTypeCodeOracle, ccTypeCodeODBC, ccTypeCodeOLEDB, ccTypeCodeXML, ccTypeCodeJSON, ccTypeCodeoData
                    Select Case node.Level
                        Case 0 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddConnection.Enabled = True
                        Case 1 'Conection
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddConnection.Enabled = True
                            ToolStripMenuItemEditConnection.Enabled = True
                            ToolStripMenuItemRemoveConnection.Enabled = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            Dim cd As DataServer.DataConnection = CType(node.Tag, DataServer.DataConnection)
                            If Not cd Is Nothing Then
                                ToolStripMenuItemAddQuery.Enabled = cd.Level1Completed
                            End If
                            ShowPreviewData(node)
                        Case 2 'Query
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            ShowPreviewData(node)
                    End Select

                ' The provider is a root node here, and its level 1 children get query commands
                ' and a preview.
                Case ccTypeCodeText, ccTypeCodeTwitter
                    Select Case node.Level
                        Case 0 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddQuery.Enabled = True
                        Case 1 'Conection
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            'June 2020
                            ShowPreviewData(node)

                    End Select
                ' RSS follows the same layout as the first group, with the provider at level 1 and
                ' its items at level 2.
                Case ccTypeCodeRSS

                    Select Case node.Level
                        Case 1 'provider
                            TreeViewConnections.LabelEdit = False
                            ToolStripMenuItemAddQuery.Enabled = True
                        Case 2 'Conection
                            TreeViewConnections.LabelEdit = True
                            ToolStripMenuItemAddQuery.Enabled = True
                            ToolStripMenuItemEditQuery.Enabled = True
                            ToolStripMenuItemRemoveQuery.Enabled = True
                            'June 2020
                            ShowPreviewData(node)

                    End Select

            End Select

            ' The buttons copy the menu item states, so both stay in step. Rename is enabled
            ' exactly when label editing was switched on, which happens only for non-provider
            ' nodes of a matched type.
            ButtonAddConnection.Enabled = ToolStripMenuItemAddConnection.Enabled
            ButtonEditConnection.Enabled = ToolStripMenuItemEditConnection.Enabled
            ButtonRemoveConnection.Enabled = ToolStripMenuItemRemoveConnection.Enabled
            ButtonAddQuery.Enabled = ToolStripMenuItemAddQuery.Enabled
            ButtonEditQuery.Enabled = ToolStripMenuItemEditQuery.Enabled
            ButtonRemoveQuery.Enabled = ToolStripMenuItemRemoveQuery.Enabled
            ButtonRename.Enabled = TreeViewConnections.LabelEdit

        Catch ex1 As Exception

        Finally

        End Try

    End Sub

    Private Sub TreeViewConnections_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewConnections.AfterSelect

        Try

            ' Exceptions from updating the controls are swallowed here, as they already are inside
            ' TreeViewConnectionsSetControls.
            TreeViewConnectionsSetControls(e.Node)

        Catch ex As Exception

        End Try

    End Sub


    Private Sub TreeViewConnections_Click(sender As Object, e As EventArgs) Handles TreeViewConnections.Click


    End Sub

End Class
