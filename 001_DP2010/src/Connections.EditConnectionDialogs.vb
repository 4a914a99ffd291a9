' Lets the user edit the data connection on the selected tree node, with one method per source
' type. Each editor seeds its dialog from the DataConnection held in the selected node's Tag and
' shows it modally. Only on OK does it write the dialog's connection back into the Tag and then
' call CurrentNodeCopyConnectionInfoToQueryInfo, so the copy sees the new value. It then disposes
' the dialog and, in most editors, enables Add Query from Level1Completed before refreshing the
' preview. Some editors show a wait cursor inside Try/Finally, and some prefill and persist
' last-used values through My.Settings; NewQueryName separately picks a unique default query name
' among a node's children.
Imports System.Data.Common
Imports System.Data.CData.Facebook
Imports System.Windows.Forms
Imports DP2010.DataServer

Partial Public Class Connections
    Inherits Form

    ''' <summary>
    ''' Returns "New query", or the first free "New query (n)" among node's direct children, for the
    ''' listed type codes; any other code yields an empty string. For example, children "New query"
    ''' and "New query (2)" give "New query (3)". Only the children's Text values are compared, not
    ''' deeper descendants.
    ''' </summary>
    Private Function NewQueryName(ByVal node As TreeNode,
                                  ByVal Name As String) As String
        Dim TryAgain As Boolean
        Dim Candidate As String
        ' Name is matched against the connection type codes, not against existing query names; the
        ' type code only decides whether a name is generated at all.
        Select Case Name
            Case ccTypeCodeMicrosoftAccess, ccTypeCodeMicrosoftSQLServer, ccTypeCodeMySQL, ccTypeCodeOracle, ccTypeCodeODBC, ccTypeCodeOLEDB,
                 ccTypeCodeExcel, ccTypeCodeText, ccTypeCodeXML, ccTypeCodeRSS, ccTypeCodeTwitter, ccTypeCodeJSON,
                 ccTypeCodeoData, ccTypeCodeDynamicLikes, ccTypeCodeDynamicNews, ccTypeCodeDataPointWeather, ccTypeCodeDynamicWeather,
                 ccTypeCodeDynamicWeatherForecastIO, ccTypeCodeGoogleCalendar, ccTypeCodeGoogleSheets, ccTypeCodeMicrosoftSharePoint, ccTypeCodeMicrosoftExchange,
                 ccTypeCodeMicrosoftOutlook, ccTypeCodeMicrosoftYammer, ccTypeCodeDynamicNews2, ccTypeCodeOPC
                'Ahh, generate a new query name...
                Dim BaseName As String = "New query"
                'Start by seeing if the shiny new name works...
                For Each n As TreeNode In node.Nodes
                    ' A single exact match with the unnumbered base name is enough to switch to
                    ' numbered names; the loop stops at the first hit.
                    If n.Text = BaseName Then
                        TryAgain = True
                        Exit For
                    End If
                Next
                'If the name is taken, get whatever number it's up to...
                If TryAgain Then
                    Dim ProposedName As String
                    ' Numbering starts at 2 because the unnumbered base name already counts as the
                    ' first query.
                    Dim Index As Integer = 2
                    Do
                        ' Reset on every pass so a hit on the previous candidate does not carry
                        ' over to the next number.
                        TryAgain = False
                        ProposedName = BaseName & " (" & CStr(Index) & ")"
                        ' Every candidate rescans all children, so each increment of Index costs
                        ' one full pass over node.Nodes.
                        For Each n As TreeNode In node.Nodes
                            If n.Text = ProposedName Then
                                TryAgain = True
                                Exit For
                            End If
                        Next
                        ' The first number that matches no child is returned at once, so gaps are
                        ' reused: children "New query" and "New query (3)" give "New query (2)".
                        If TryAgain = False Then
                            Return ProposedName
                        End If
                        Index += 1
                    Loop While Index <= 1000000
                    ' Reached only when every numbered candidate up to the cap is taken; the plain
                    ' base name is returned even though a child already uses it.
                    Candidate = BaseName
                Else
                    Candidate = BaseName
                End If
            Case Else
                ' Unlisted type codes get an empty name, which the caller receives unchanged.
                Candidate = ""
        End Select
        Return Candidate
    End Function

    ''' <summary>
    ''' Edits an Access connection; the Tag must hold a DataConnection or Nothing, otherwise the
    ''' CType cast throws.
    ''' </summary>
    Private Sub EditConnectionMicrosoftAccess()
        Dim da As New DatabaseAccess
        ' The dialog starts from the node's current connection so its fields show the existing
        ' settings.
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            ' Cancel or any other result leaves the Tag as it was; only OK replaces it with the
            ' dialog's connection.
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            ' Runs after the Tag is replaced so the query info is copied from the edited
            ' connection.
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        ' Forms shown with ShowDialog are not disposed when closed, so the dialog is disposed
        ' explicitly once its connection has been read.
        da.Dispose()
        ' Re-read from the Tag so the menu state reflects whichever connection is now stored,
        ' whether or not the user pressed OK.
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ' Queries can only be added once the connection reports Level1Completed; a Nothing Tag
            ' leaves the menu item's state unchanged.
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ' The preview is refreshed after every edit, including cancelled ones.
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the SQL Server dialog.
    ''' </summary>
    Private Sub EditConnectionMicrosoftSQLServer()
        Dim da As New DatabaseSQLServer
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        da.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the SharePoint dialog.
    ''' </summary>
    Private Sub EditConnectionMicrosoftSharePoint()
        Dim dt As New MicrosoftSharePoint
        dt.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dt.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = dt.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        dt.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the Exchange dialog.
    ''' </summary>
    Private Sub EditConnectionMicrosoftExchange()
        Dim dt As New MicrosoftExchange
        dt.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dt.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = dt.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        dt.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Like the Access editor, but the access token field is prefilled from, and saved back to, the
    ''' user settings.
    ''' </summary>
    Private Sub EditConnectionMicrosoftYammer()
        Dim dt As New MicrosoftYammer
        dt.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        Try
            ' Any failure while reading the saved token is ignored, so the dialog simply opens
            ' with its default text.
            dt.TextBoxAccessToken.Text = My.Settings.LastUsedMicrosoftYammerToken
        Catch ex As Exception

        End Try
        If dt.ShowDialog = DialogResult.OK Then
            Try
                ' Appending "" treats Nothing and empty alike, so a blank token never overwrites
                ' the saved one.
                If dt.TextBoxAccessToken.Text & "" <> "" Then
                    My.Settings.LastUsedMicrosoftYammerToken = dt.TextBoxAccessToken.Text
                    ' Save persists the new token so the next edit session is prefilled with it.
                    My.Settings.Save()
                End If
            Catch ex As Exception

            End Try
            ' The Tag is updated only after the settings step, and a settings failure is swallowed
            ' so it cannot block the update.
            TreeViewConnections.SelectedNode.Tag = dt.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        dt.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the MySQL dialog.
    ''' </summary>
    Private Sub EditConnectionMySQL()
        Dim da As New DatabaseMySQL
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        da.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the Oracle dialog.
    ''' </summary>
    Private Sub EditConnectionOracle()
        Dim da As New DatabaseOracle
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        da.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the OLE DB dialog.
    ''' </summary>
    Private Sub EditConnectionOLEDB()
        Dim da As New DatabaseOLEDB
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        da.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, except the dialog first receives the data source list.
    ''' </summary>
    Private Sub EditConnectionODBC()
        Dim da As New DatabaseODBC
        ' The list from PopulateODBCs is handed over before the connection is assigned and the
        ' dialog is shown.
        da.DataSources = PopulateODBCs()
        da.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If da.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = da.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        da.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Same flow as the Access editor, using the Excel dialog.
    ''' </summary>
    Private Sub EditConnectionExcel()
        Dim de As New ExcelConnection
        de.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If de.ShowDialog = DialogResult.OK Then
            TreeViewConnections.SelectedNode.Tag = de.DataConnection
            CurrentNodeCopyConnectionInfoToQueryInfo()
        End If
        de.Dispose()
        Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
        If dataconnection IsNot Nothing Then
            ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
        End If
        ShowPreviewData(TreeViewConnections.SelectedNode)
    End Sub

    ''' <summary>
    ''' Edits a text file connection under a wait cursor; unlike most editors, it does not update
    ''' the Add Query menu item.
    ''' </summary>
    Private Sub EditConnectionText()
        ' Any exception in the edit or preview is swallowed by the empty Catch, and Finally always
        ' restores the cursor.
        Try
            Dim dt As New TextfileConnection
            With dt
                Cursor.Current = Cursors.WaitCursor
                ' UseWaitCursor covers this form's controls, while Cursor.Current sets the cursor
                ' immediately.
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                If dt.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                End If
                dt.Dispose()
            End With
            ' Preview refresh sits inside the Try, so a preview failure is also swallowed.
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            ' Restoring both cursor settings here ensures the wait cursor is cleared on success,
            ' cancel or exception.
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits an XML connection with the Access-style flow wrapped in the wait-cursor Try/Finally
    ''' pattern.
    ''' </summary>
    Private Sub EditConnectionXML()
        Try
            Dim dx As New XMLConnection
            With dx
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                If dx.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dx.DataConnection
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                End If
                dx.Dispose()
            End With
            ' The Tag is re-read after the dialog is disposed; the dialog is not consulted again.
            Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If dataconnection IsNot Nothing Then
                ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
            End If
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits an RSS connection; the wait cursor is set before the dialog is even created, and Add
    ''' Query is not updated.
    ''' </summary>
    Private Sub EditConnectionRSSFeed()
        Try

            Cursor.Current = Cursors.WaitCursor
            UseWaitCursor = True
            Dim dt As New RSSFeed
            dt.DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If dt.ShowDialog = DialogResult.OK Then
                TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()
            End If
            dt.Dispose()
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits a Twitter connection under the wait cursor, without updating Add Query.
    ''' </summary>
    Private Sub EditConnectionTwitter()
        Try

            Dim dt As New Twitter
            With dt
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                If dt.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                End If
                dt.Dispose()
            End With
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits a JSON connection with the same wait-cursor pattern as the XML editor, including the
    ''' Add Query update.
    ''' </summary>
    Private Sub EditConnectionJSON()
        Try

            Dim dt As New JSONConnection
            With dt
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                If dt.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                End If
                dt.Dispose()
            End With
            Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If dataconnection IsNot Nothing Then
                ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
            End If
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits an oData connection with the same wait-cursor pattern as the XML editor.
    ''' </summary>
    Private Sub EditConnectionoData()
        Try
            Dim dt As New oDataConnection
            With dt
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                If dt.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                End If
                dt.Dispose()
            End With
            Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If dataconnection IsNot Nothing Then
                ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
            End If
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits an OPC connection, prefilling the server from settings and saving it back after OK.
    ''' </summary>
    Private Sub EditConnectionOPC()
        Try
            Dim dt As New OPCConnection
            With dt
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
                'Should we show the last-used server?
                Try
                    ' Server is set after DataConnection has been assigned, so the saved server is
                    ' what the dialog shows at open; a failed settings read leaves the server as
                    ' the dialog set it.
                    dt.Server = My.Settings.LastUsedOPCServer
                Catch ex As Exception

                End Try
                If dt.ShowDialog = DialogResult.OK Then
                    TreeViewConnections.SelectedNode.Tag = dt.DataConnection
                    ' Query info is copied before the server is saved, so a settings failure
                    ' cannot affect the stored connection.
                    CurrentNodeCopyConnectionInfoToQueryInfo()
                    Try
                        ' Only a non-empty server is remembered; Nothing and "" both fail this
                        ' test.
                        If dt.Server & "" <> "" Then
                            My.Settings.LastUsedOPCServer = dt.Server
                            My.Settings.Save()
                        End If
                    Catch ex As Exception

                    End Try
                End If
                dt.Dispose()
            End With
            Dim dataconnection As DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If dataconnection IsNot Nothing Then
                ToolStripMenuItemAddQuery.Enabled = dataconnection.Level1Completed
            End If
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits a likes query, prefilling the ID from settings before the connection is assigned, and
    ''' does not update Add Query.
    ''' </summary>
    Private Sub EditQueryDynamicLikes()
        Try
            Dim dn As New DynamicLikes
            With dn
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                Try
                    ' Set before DataConnection, so the dialog's handling of the assigned
                    ' connection follows this prefill.
                    dn.FacebookID = My.Settings.LastUsedFacebookURL
                Catch ex As Exception

                End Try
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            End With
            If dn.ShowDialog = DialogResult.OK Then
                Try
                    ' Unlike the Yammer and OPC editors, the value is saved on OK even when it is
                    ' empty.
                    My.Settings.LastUsedFacebookURL = dn.FacebookID
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                ' The Tag is replaced after the settings save, and a settings failure is swallowed
                ' so it does not stop the update.
                TreeViewConnections.SelectedNode.Tag = dn.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()
            End If
            dn.Dispose()
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits a news query using the same flow as the likes editor, with the RSS URL as the
    ''' remembered setting.
    ''' </summary>
    Private Sub EditQueryDynamicNews()
        Try
            Dim dn As New DynamicNews
            With dn
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                Try
                    ' A failed settings read leaves the dialog's own default feed in place.
                    dn.RSSFeed = My.Settings.LastUsedRSSURL
                Catch ex As Exception

                End Try
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            End With
            If dn.ShowDialog = DialogResult.OK Then
                Try
                    ' Saved on OK regardless of content, so an empty feed replaces the remembered
                    ' one.
                    My.Settings.LastUsedRSSURL = dn.RSSFeed
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                TreeViewConnections.SelectedNode.Tag = dn.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()
            End If
            dn.Dispose()
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits a weather query, remembering both location and language across sessions.
    ''' </summary>
    Private Sub EditQueryDataPointWeather()
        Try
            Dim dn As New DataPointWeather
            With dn
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True
                Try
                    ' Both values share one Try, so a failure reading the location also skips
                    ' prefilling the language.
                    dn.WeatherLocation = My.Settings.LastUsedWeatherLocation
                    dn.Language = My.Settings.LastUsedWeatherLanguage
                Catch ex As Exception

                End Try
                .DataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            End With
            If dn.ShowDialog = DialogResult.OK Then
                Try
                    ' Location and language are saved together on OK; if either assignment fails,
                    ' Save is skipped for both.
                    My.Settings.LastUsedWeatherLocation = dn.WeatherLocation
                    My.Settings.LastUsedWeatherLanguage = dn.Language
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                TreeViewConnections.SelectedNode.Tag = dn.DataConnection
                CurrentNodeCopyConnectionInfoToQueryInfo()
            End If
            dn.Dispose()
            ' The preview refresh follows, even when the dialog was cancelled.
            ShowPreviewData(TreeViewConnections.SelectedNode)
        Catch ex As Exception
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

End Class
