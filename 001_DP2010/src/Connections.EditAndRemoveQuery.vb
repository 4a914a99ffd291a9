' Handles the query and connection actions of the connections form. Buttons and menu items route
' to methods that act on the selected tree node, whose Tag holds the DataConnection being edited.
' EditQuery picks an editor from the node's depth and its ancestors' names. The XML, JSON and
' oData editors copy the Tag into a dialog and check that a local source exists; on OK they write
' the edited connection back and refresh the preview. ODBC source names come from the machine and
' user registry hives, and a nested worker refreshes a connection to fill the shared preview data.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms

Partial Public Class Connections
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the XML query editor on the selected node's connection. Web addresses skip the
    ''' existence test. A local path is first resolved by ReplaceSystemFolders against the active
    ''' presentation's full name and then checked, while the warning shows the path as stored. The
    ''' dialog opens only when that check passes.
    ''' </summary>
    Private Sub EditQueryXML()
        Try
            Dim FormXML As New XMLTable
            Dim CanContinue As Boolean = False
            With FormXML
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Me.UseWaitCursor() = True
                'Test for File Existence
                .DataConnection = TreeViewConnections.SelectedNode.Tag
                If .DataConnection.XMLFile.Filename.ToLower.StartsWith("http://") Or .DataConnection.XMLFile.Filename.ToLower.StartsWith("https://") Then
                    Try
                        CanContinue = True
                    Catch ex As Exception
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("Problem while reading " & .DataConnection.XMLFile.Filename & ". " & ex.Message, MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End Try
                Else
                    If File.Exists(ReplaceSystemFolders(.DataConnection.XMLFile.Filename,
                                                              Globals.DataPoint.Application.ActivePresentation.FullName)) Then
                        CanContinue = True
                    Else
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("File " & .DataConnection.XMLFile.Filename & " does not exist.", MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End If
                End If
                If CanContinue Then
                    If FormXML.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' ShowPreviewData is given the node, so the Tag is replaced first and the
                        ' preview then shows the edited connection rather than the old one.
                        TreeViewConnections.SelectedNode.Tag = FormXML.DataConnection
                        ShowPreviewData(TreeViewConnections.SelectedNode)
                    End If
                    ' The dialog is disposed after either result, once it has been shown.
                    FormXML.Dispose()
                End If
            End With
        Catch
        Finally
            ' Runs even when the bare Catch has swallowed an error, so both the thread cursor and
            ' the form's wait cursor are reset on every exit.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor() = False
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as EditQueryXML for JSON sources. A local path goes to File.Exists as stored,
    ''' without ReplaceSystemFolders, so a relative path resolves against the process's current
    ''' directory.
    ''' </summary>
    Private Sub EditQueryJSON()
        Try
            Dim FormJSON As New JSONTable
            Dim CanContinue As Boolean = False
            ' Numbered log entries trace how far the method got, since the bare Catch below hides
            ' any error.
            LogMessageToFile("EditQueryJSON 1 ")
            With FormJSON
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Me.UseWaitCursor() = True
                'Test for File Existence
                .DataConnection = TreeViewConnections.SelectedNode.Tag
                LogMessageToFile("EditQueryJSON 2 ")
                If .DataConnection.JSONFile.Filename.ToLower.StartsWith("http://") Or .DataConnection.JSONFile.Filename.ToLower.StartsWith("https://") Then
                    LogMessageToFile("EditQueryJSON 3 ")
                    Try
                        CanContinue = True
                    Catch ex As Exception
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("Problem while reading " & .DataConnection.JSONFile.Filename & ". " & ex.Message, MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End Try
                Else
                    LogMessageToFile("EditQueryJSON 4 ")
                    If File.Exists(.DataConnection.JSONFile.Filename) Then
                        CanContinue = True
                    Else
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("File " & .DataConnection.JSONFile.Filename & " does not exist.", MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End If
                End If
                If CanContinue Then
                    LogMessageToFile("EditQueryJSON 5 ")
                    If FormJSON.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        TreeViewConnections.SelectedNode.Tag = FormJSON.DataConnection
                        ShowPreviewData(TreeViewConnections.SelectedNode)
                    End If
                    FormJSON.Dispose()
                End If
            End With
        Catch
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor() = False
        End Try
    End Sub
    Private Sub EditQueryoData()
        Try
            Dim FormoData As New oDataTable
            Dim CanContinue As Boolean = False
            With FormoData
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Me.UseWaitCursor() = True
                'Test for File Existence
                .DataConnection = TreeViewConnections.SelectedNode.Tag
                If .DataConnection.oData.URI.ToLower.StartsWith("http://") Or .DataConnection.oData.URI.ToLower.StartsWith("https://") Then
                    Try
                        CanContinue = True
                    Catch ex As Exception
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("Problem while reading " & .DataConnection.oData.URI & ". " & ex.Message, MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End Try
                Else
                    If File.Exists(ReplaceSystemFolders(.DataConnection.oData.URI,
                                                              Globals.DataPoint.Application.ActivePresentation.FullName)) Then
                        CanContinue = True
                    Else
                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox("File " & .DataConnection.oData.URI & " does not exist.", MsgBoxStyle.Exclamation,
                                   "DataPoint Standard")
                        End If
                    End If
                End If
                If CanContinue Then
                    If FormoData.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        TreeViewConnections.SelectedNode.Tag = FormoData.DataConnection
                        ShowPreviewData(TreeViewConnections.SelectedNode)
                    End If
                    FormoData.Dispose()
                End If
            End With
        Catch
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor() = False
        End Try
    End Sub
    Private Sub ToolStripMenuItemEditQuery_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItemEditQuery.Click
        EditQuery()
    End Sub
    ''' <summary>
    ''' Chooses the editor from the selected node's depth. At level 1 the parent's name is the
    ''' provider type code; at levels 2 and 3 the grandparent's name decides. For grouped roots
    ''' (Microsoft, dynamic elements, Google, obsolete providers) the parent's name then picks the
    ''' exact editor. A name matching no case opens nothing, and only the control refresh runs.
    ''' </summary>
    Private Sub EditQuery()
        Try
            Select Case TreeViewConnections.SelectedNode.Level
                Case 1
                    LogMessageToFile("Edit query (1) " & TreeViewConnections.SelectedNode.Parent.Name)
                    ' A level-1 node whose own name is the RSS type code opens the RSS editor
                    ' here, before the dispatch on the parent's name below runs.
                    Select Case TreeViewConnections.SelectedNode.Name
                        Case ccTypeCodeRSS
                            EditConnectionRSSFeed()
                    End Select
                    Select Case TreeViewConnections.SelectedNode.Parent.Name
                        Case ccTypeCodeText
                            EditConnectionText()
                        Case ccTypeCodeRSS
                            EditConnectionRSSFeed()
                        Case ccTypeCodeTwitter
                            EditConnectionTwitter()
                    End Select
                Case 2
                    LogMessageToFile("Edit query (2) " & TreeViewConnections.SelectedNode.Parent.Parent.Name)
                    Select Case TreeViewConnections.SelectedNode.Parent.Parent.Name
                        ' MySQL, Oracle, ODBC and OLE DB queries all share one editor,
                        ' EditQueryDatabase.
                        Case ccTypeCodeMySQL, ccTypeCodeOracle, ccTypeCodeODBC, ccTypeCodeOLEDB
                            EditQueryDatabase()
                        Case ccTypeCodeXML
                            EditQueryXML()
                        Case ccTypeCodeJSON
                            EditQueryJSON()
                        Case ccTypeCodeoData
                            EditQueryoData()
                        Case ccTypeCodeGroupMicrosoft
                            Select Case TreeViewConnections.SelectedNode.Parent.Name
                                Case ccTypeCodeMicrosoftOutlook
                                    EditQueryMicrosoftOutlook()
                            End Select
                        Case ccTypeCodeDynamicElements
                            Select Case TreeViewConnections.SelectedNode.Parent.Name
                                Case ccTypeCodeDynamicLikes
                                    EditQueryDynamicLikes()
                                Case ccTypeCodeDynamicNews2
                                    EditQueryDynamicNewsv2()
                                Case ccTypeCodeDataPointWeather
                                    EditQueryDataPointWeather()
                                Case ccTypeCodeDynamicWeather
                                    EditQueryDynamicWeather()
                                Case ccTypeCodeDynamicWeatherForecastIO
                                    EditQueryDynamicWeatherForecastIO()
                            End Select
                        Case ccTypeCodeGoogle
                            Select Case TreeViewConnections.SelectedNode.Parent.Name
                                Case ccTypeCodeGoogleCalendar
                                    EditQueryGoogleCalendar()
                                Case ccTypeCodeGoogleSheets
                                    EditQueryGoogleSheets()
                            End Select
                        Case ccTypeCodeObsoleteDataProviders
                            Select Case TreeViewConnections.SelectedNode.Parent.Name
                                Case ccTypeCodeRSS
                                    EditConnectionRSSFeed()
                                Case ccTypeCodeDynamicNews
                                    EditQueryDynamicNews()
                            End Select
                        Case ccTypeCodeOPC
                            EditQueryOPC()
                    End Select
                Case 3
                    LogMessageToFile("Edit query (3) " & TreeViewConnections.SelectedNode.Parent.Parent.Name)
                    ' At depth 3 the grandparent is itself a level-1 node, so these type codes
                    ' name providers nested one level below a root node. Access, SQL Server and
                    ' Exchange all reuse EditQueryDatabase.
                    Select Case TreeViewConnections.SelectedNode.Parent.Parent.Name
                        Case ccTypeCodeMicrosoftAccess
                            EditQueryDatabase()
                        Case ccTypeCodeExcel
                            EditQueryExcel()
                        Case ccTypeCodeMicrosoftSQLServer
                            EditQueryDatabase()
                        Case ccTypeCodeMicrosoftSharePoint
                            EditQueryMicrosoftSharePoint()
                        Case ccTypeCodeMicrosoftExchange
                            EditQueryDatabase()
                        Case ccTypeCodeMicrosoftYammer
                            EditQueryMicrosoftYammer()
                    End Select
            End Select
            ' Refreshes the form's controls for the selection after any editor returns, whether or
            ' not its dialog was confirmed.
            TreeViewConnectionsSetControls(TreeViewConnections.SelectedNode)
        Catch ex As Exception
            ' This message ignores _ProductCapabilities_ShowMessageBox, unlike the per-source
            ' editors. A missing selection surfaces here as a null reference error.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub DataGridView1_DataBindingComplete(sender As System.Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles DataGridView1.DataBindingComplete
    End Sub
    Private Sub ToolStripMenuItemRemoveQuery_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItemRemoveQuery.Click
        RemoveQuery()
    End Sub
    Private Sub RemoveQuery()
        ' TreeNode.Level is 0 for a root node and counts up from there, so this test passes for
        ' any selected node.
        If TreeViewConnections.SelectedNode.Level >= 0 Then
            ' OkCancel (1) plus AbortRetryIgnore (2) gives 3, which is YesNoCancel, so the box
            ' offers Yes, No and Cancel. Only Yes deletes, and Remove takes the node's children
            ' with it.
            If MsgBox("Are you sure to delete " & TreeViewConnections.SelectedNode.Text & "?", _
                      MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "DataPoint Standard") = MsgBoxResult.Yes Then
                TreeViewConnections.SelectedNode.Remove()
            End If
        End If
    End Sub
    Private Sub ToolStripMenuItemRemoveConnection_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItemRemoveConnection.Click
        RemoveConnection()
    End Sub
    ''' <summary>
    ''' The prompt is built from the node's text, adding " and all of its queries" when the node has
    ''' children, e.g. "Are you sure to delete Sales and all of its queries? ". The same
    ''' Yes/No/Cancel box is used and only Yes removes the subtree.
    ''' </summary>
    Private Sub RemoveConnection()
        If TreeViewConnections.SelectedNode.Level >= 0 Then
            Dim Message As String = "Are you sure to delete " & TreeViewConnections.SelectedNode.Text
            If TreeViewConnections.SelectedNode.Nodes.Count > 0 Then
                Message &= " and all of its queries"
            End If
            Message &= "? "
            If MsgBox(Message, MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "DataPoint Standard") = MsgBoxResult.Yes Then
                TreeViewConnections.SelectedNode.Remove()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Merges system and user DSN names into one list sorted with the default string comparer. A
    ''' name registered in both hives appears twice, since List keeps duplicates. Any exception
    ''' makes the function return Nothing instead of a partial list, so callers must handle Nothing.
    ''' </summary>
    Private Function PopulateODBCs() As List(Of String)
        Try
            Dim ODBCs As New List(Of String)
            Dim syshash As SortedList = GetSystemDataSourceNames()
            Dim usrhash As SortedList = GetUserDataSourceNames()
            Dim Enumerator As IDictionaryEnumerator = syshash.GetEnumerator
            Dim item As Object
            While Enumerator.MoveNext
                item = Enumerator.Current
                ODBCs.Add(item.key)
            End While
            Enumerator = usrhash.GetEnumerator
            While Enumerator.MoveNext
                item = Enumerator.Current
                ODBCs.Add(item.key)
            End While
            ODBCs.Sort()
            Return ODBCs
        Catch
        End Try
        Return Nothing
    End Function
    Private Enum DataSourceType
        System
        User
    End Enum
    ''' <summary>
    ''' Lists the value names under the machine-wide data source key, each mapped to
    ''' DataSourceType.System; an absent key gives an empty list.
    ''' </summary>
    Private Function GetSystemDataSourceNames() As SortedList
        Dim dataSources As New SortedList
        ' A 32-bit process reading HKLM\Software is redirected by Windows to the 32-bit
        ' registry view, so only DSNs registered for that bitness are listed.
        ' The key is opened by its full path, so no intermediate key is left open.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\" & ccTypeCodeODBC & "\ODBC.INI\ODBC Data Sources")
        If Not key Is Nothing Then
            Dim values As String() = key.GetValueNames()
            For Each name As String In values
                dataSources.Add(name, DataSourceType.System)
            Next name
            key.Close()
        End If
        Return dataSources
    End Function
    ''' <summary>
    ''' Per-user counterpart that reads the same subkey under HKEY_CURRENT_USER and tags each name
    ''' DataSourceType.User. Value names within one key are unique, so SortedList.Add meets no
    ''' duplicate key.
    ''' </summary>
    Private Function GetUserDataSourceNames() As SortedList
        Dim dataSources As New SortedList
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & ccTypeCodeODBC & "\ODBC.INI\ODBC Data Sources")
        If Not key Is Nothing Then
            Dim values As String() = key.GetValueNames()
            For Each name As String In values
                dataSources.Add(name, DataSourceType.User)
            Next name
            key.Close()
        End If
        Return dataSources
    End Function
    ''' <summary>
    ''' Holds the connection and grid for one preview refresh. Parent is used only to marshal the
    ''' error message onto its UI thread. The fetched data goes into the shared _PreviewData field,
    ''' not into the grid.
    ''' </summary>
    Private Class PreviewDataWorker
        Public Parent As Connections
        Public Connection As DP2010.DataServer.DataConnection
        Public DataGrid As DataGridView
        Friend Sub Start()
            Try
                Try
                    ' Each cursor change is wrapped on its own so a missing grid does not stop the
                    ' rest of the refresh.
                    DataGrid.Cursor = Cursors.WaitCursor
                Catch
                End Try
                DataGrid.DataSource = Nothing
                If DataGrid IsNot Nothing AndAlso Connection IsNot Nothing Then
                    ' Refresh(False) reloads the data before GetData is read; _PreviewData keeps
                    ' its previous value when GetData returns Nothing.
                    Connection.Refresh(False)
                    If Connection.GetData IsNot Nothing Then
                        _PreviewData = Connection.GetData
                    End If
                End If
                Try
                    DataGrid.Cursor = Cursors.Default
                Catch
                End Try
            Catch ex As Exception
                ' The prefix stays only when Connection is Nothing. With a connection, an
                ' ex.Message of "Timeout" is logged and shown as just "Timeout".
                Dim dm As String = "Error refresh: " & ex.Message
                Try    'Throws an Error if Connection is No Longer Valid
                    If Connection IsNot Nothing Then
                        dm = ex.Message
                    End If
                Catch
                End Try
                Try
                    LogMessageToFile(dm)
                Catch
                End Try
                Try
                    If DataGrid IsNot Nothing Then
                        Try
                            DataGrid.Cursor = Cursors.Default
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    ' The box needs a connection, so the prefixed text is logged but never
                    ' displayed. BeginInvoke queues the box on the thread owning Parent's handle
                    ' and returns at once, which lets Start run off the UI thread.
                    If _ProductCapabilities_ShowMessageBox AndAlso Not Connection Is Nothing Then
                        Parent.BeginInvoke(New Action(Sub() MessageBox.Show(dm, "DataPoint Standard", MessageBoxButtons.OK,
                                                                            MessageBoxIcon.Exclamation)))
                    End If
                Catch
                End Try
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Orders tree nodes by Text with an ordinal comparison and puts nulls first. Ordinal compares
    ''' character codes, so case matters: "Zeta" sorts before "alpha" because 'Z' (90) is below 'a'
    ''' (97).
    ''' </summary>
    Public Class TreeNodeComparer
        Implements System.Collections.Generic.IComparer(Of TreeNode)
        Function Compare(ByVal x As TreeNode, ByVal y As TreeNode) As Integer Implements IComparer(Of TreeNode).Compare
            If x Is Nothing Then
                If y Is Nothing Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                If y Is Nothing Then
                    Return 1
                Else
                    Return String.CompareOrdinal(x.Text, y.Text)
                End If
            End If
        End Function
    End Class
    ''' <summary>
    ''' The tip appears only when the capability flag, the saved setting and the instance flag are
    ''' all true, and the instance flag is cleared before the dialog opens. The saved setting is
    ''' turned off and persisted only when the tip closes with OK and its do-not-show box is
    ''' checked.
    ''' </summary>
    Private Sub Connections_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        If _ProductCapabilities_ShowFormTips AndAlso (My.Settings.ShowTipConnectionsList And Instance_ShowTipConnectionsList) Then
            Instance_ShowTipConnectionsList = False
            Dim FormTip As New FormTip
            FormTip.Tip = "A connection is based on a provider that is used to connect to a data source. " &
                " A Microsoft Access provider is used to connect to a Microsoft Access database (.mdb or .accdb database). " &
            " Most data connections consist of 2 levels. " & vbCrLf & vbCrLf &
"The first level contains the connection info with the name of the server or database, username and password to connect, and other properties, depending on the provider type. " & vbCrLf & vbCrLf &
"The second level typically contains one or multiple queries connecting directly to a database table, a query or view, and finally a full custom SQL statement. " & vbCrLf & vbCrLf &
"You can create connections and queries by right click the provider node and choose the appropriate action from the popup menu.  The name of a connection or query can be changed by clicking on the text of the node to give it the focus, and then another click on the text to edit it. " & vbCrLf & vbCrLf &
"At the bottom of this connection form you will always see the data return by the query.  Now you have set up the connections to your database.  Now you can start using this information by assigning these connections to your shapes. " & vbCrLf
            If FormTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK AndAlso
            FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipConnectionsList = False
                My.Settings.Save()
            End If
            FormTip.Dispose()
        End If
    End Sub

    Private Sub Connections_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    End Sub


    ''' <summary>
    ''' The buttons below route to the same methods as the context menu items, so both paths behave
    ''' the same way.
    ''' </summary>
    Private Sub ButtonAddConnection_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAddConnection.Click
        AddConnection()
    End Sub
    Private Sub ButtonEditConnection_Click(sender As System.Object, e As System.EventArgs) Handles ButtonEditConnection.Click
        EditConnection()
    End Sub
    Private Sub ButtonRemoveConnection_Click(sender As System.Object, e As System.EventArgs) Handles ButtonRemoveConnection.Click
        RemoveConnection()
    End Sub
    Private Sub ButtonAddQuery_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAddQuery.Click
        AddQuery()
    End Sub
    Private Sub ButtonEditQuery_Click(sender As System.Object, e As System.EventArgs) Handles ButtonEditQuery.Click
        EditQuery()
    End Sub
    Private Sub ButtonRemoveQuery_Click(sender As System.Object, e As System.EventArgs) Handles ButtonRemoveQuery.Click
        RemoveQuery()
    End Sub
    Private Sub ButtonRename_Click(sender As System.Object, e As System.EventArgs) Handles ButtonRename.Click
        ' Starts in-place label editing on the selection; nothing happens when no node is
        ' selected.
        If TreeViewConnections IsNot Nothing AndAlso TreeViewConnections.SelectedNode IsNot Nothing Then
            TreeViewConnections.SelectedNode.BeginEdit()
        End If
    End Sub
    ''' <summary>
    ''' Handling the event suppresses the grid's default error dialog for values it cannot format or
    ''' parse. Setting Cancel also keeps the exception from being rethrown.
    ''' </summary>
    Private Sub DataGridView1_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Hands the current connection list to the replace dialog. Only when it returns OK with at
    ''' least one replacement are every provider node's children cleared and DataConnections
    ''' assigned the dialog's list. The previous selection is captured first and reapplied
    ''' afterwards.
    ''' </summary>
    Private Sub ButtonReplace_Click(sender As System.Object, e As System.EventArgs) Handles ButtonReplace.Click
        Dim ReplaceConnection As New ReplaceConnection
        ReplaceConnection.DataConnections = DataConnections
        If ReplaceConnection.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If ReplaceConnection.Replacements > 0 Then
                Dim selected As TreeNode = TreeViewConnections.SelectedNode
                tnDynamicLikes.Nodes.Clear()
                tnDynamicNews.Nodes.Clear()
                tnDataPointWeather.Nodes.Clear()
                tnDynamicWeather.Nodes.Clear()
                tnDynamicWeatherForecastIO.Nodes.Clear()
                tnGoogleCalendar.Nodes.Clear()
                tnGoogleSheets.Nodes.Clear()
                tnMicrosoftAccess.Nodes.Clear()
                tnMicrosoftExchange.Nodes.Clear()
                tnMicrosoftOutlook.Nodes.Clear()
                tnMicrosoftYammer.Nodes.Clear()
                tnMicrosoftSharePoint.Nodes.Clear()
                tnMicrosoftSQLServer.Nodes.Clear()
                tnMySQL.Nodes.Clear()
                tnOracle.Nodes.Clear()
                tnODBC.Nodes.Clear()
                tnOLEDB.Nodes.Clear()
                tnExcel.Nodes.Clear()
                tnTextfile.Nodes.Clear()
                tnXML.Nodes.Clear()
                tnRSSFeed.Nodes.Clear()
                tnTwitter.Nodes.Clear()
                tnJSON.Nodes.Clear()
                tnoData.Nodes.Clear()
                tnDynamicNews2.Nodes.Clear()
                ' tnOPC is the only provider node checked for Nothing before clearing.
                If tnOPC IsNot Nothing Then tnOPC.Nodes.Clear()
                DataConnections = ReplaceConnection.DataConnections
                If selected IsNot Nothing Then TreeViewConnections.SelectedNode = selected
            End If
        End If
        ' The dialog is disposed whatever its result.
        ReplaceConnection.Dispose()
    End Sub
End Class
