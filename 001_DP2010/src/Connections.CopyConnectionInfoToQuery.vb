' Copies a connection's source-specific settings into a query's connection object, and opens the
' editor dialog for the query selected in the connections tree. The copy routine picks one
' provider block by a type code and copies that block field by field from one DataConnection to
' another. Each edit routine reads the DataConnection held in the selected tree node's Tag and
' hands it to a dialog. On OK it writes the dialog's DataConnection back into that Tag and
' refreshes the preview with ShowPreviewData. A Finally block then restores the cursor, so the
' pointer recovers even when an error ends the edit early.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports DP2010.DataServer
Imports DP2010.modFunctions

Partial Public Class Connections
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ParentType alone decides which provider block is copied; the Type stored on Connection is
    ''' not consulted here. Only the source's sub-object is tested for Nothing. Each matching Query
    ''' sub-object is written to directly, so it must already exist, or the assignment throws. Query
    ''' is passed ByRef, but only its members are changed, never the reference itself. A ParentType
    ''' that matches no Case copies nothing but the name.
    ''' </summary>
    Private Sub CopyConnectionInfoToQueryInfo(ParentType As String, Connection As DataServer.DataConnection, ByRef Query As DataServer.DataConnection)
        ' This is a second name for the same Connection object, not a copy, so all reads below
        ' come straight from the caller's source.
        Dim tConnectionInfo As DataServer.DataConnection = Connection

        ' The name is copied before the Select and outside it, so even Text, RSS, Twitter and
        ' unmatched type codes leave with the source's name.
        Query.Name = Connection.Name

        Select Case ParentType
            Case ccTypeCodeMicrosoftAccess
                ' When the source has no Access settings, the query's Access fields are left
                ' exactly as they were rather than cleared.
                If tConnectionInfo.MicrosoftAccess Is Nothing = False Then
                    Query.MicrosoftAccess.File = tConnectionInfo.MicrosoftAccess.File
                    Query.MicrosoftAccess.Username = tConnectionInfo.MicrosoftAccess.Username
                    Query.MicrosoftAccess.Password = tConnectionInfo.MicrosoftAccess.Password
                    Query.MicrosoftAccess.WorkgroupFile = tConnectionInfo.MicrosoftAccess.WorkgroupFile
                    Query.MicrosoftAccess.DatabasePassword = tConnectionInfo.MicrosoftAccess.DatabasePassword
                End If
            ' Both authentication flags are copied together with the credentials, so the query
            ' keeps the same choice between Windows and username/password login as its connection.
            Case ccTypeCodeMicrosoftSQLServer
                If tConnectionInfo.MicrosoftSQLServer Is Nothing = False Then
                    Query.MicrosoftSQLServer.Server = tConnectionInfo.MicrosoftSQLServer.Server
                    Query.MicrosoftSQLServer.UseNTSecurity = tConnectionInfo.MicrosoftSQLServer.UseNTSecurity
                    Query.MicrosoftSQLServer.UseUsernameAndPassword = tConnectionInfo.MicrosoftSQLServer.UseUsernameAndPassword
                    Query.MicrosoftSQLServer.Username = tConnectionInfo.MicrosoftSQLServer.Username
                    Query.MicrosoftSQLServer.Password = tConnectionInfo.MicrosoftSQLServer.Password
                    Query.MicrosoftSQLServer.Database = tConnectionInfo.MicrosoftSQLServer.Database
                End If
            ' PortNumber travels with the server address, so a MySQL server on a non-default port
            ' is reached the same way by the query.
            Case ccTypeCodeMySQL
                If tConnectionInfo.MySQL Is Nothing = False Then
                    Query.MySQL.Server = tConnectionInfo.MySQL.Server
                    Query.MySQL.Username = tConnectionInfo.MySQL.Username
                    Query.MySQL.Password = tConnectionInfo.MySQL.Password
                    Query.MySQL.Database = tConnectionInfo.MySQL.Database
                    Query.MySQL.PortNumber = tConnectionInfo.MySQL.PortNumber
                End If
            ' For Oracle, the data source and the credentials are the only fields copied.
            Case ccTypeCodeOracle
                If tConnectionInfo.Oracle Is Nothing = False Then
                    Query.Oracle.DataSource = tConnectionInfo.Oracle.DataSource
                    Query.Oracle.Username = tConnectionInfo.Oracle.Username
                    Query.Oracle.Password = tConnectionInfo.Oracle.Password
                End If
            ' ODBC copies the server and the credentials only.
            Case ccTypeCodeODBC
                If tConnectionInfo.ODBC Is Nothing = False Then
                    Query.ODBC.Server = tConnectionInfo.ODBC.Server
                    Query.ODBC.Username = tConnectionInfo.ODBC.Username
                    Query.ODBC.Password = tConnectionInfo.ODBC.Password
                End If
            ' Only the provider is carried over for OLE DB; any other OLE DB fields on the query
            ' keep their current values.
            Case ccTypeCodeOLEDB
                If tConnectionInfo.OLEDB Is Nothing = False Then
                    Query.OLEDB.Provider = tConnectionInfo.OLEDB.Provider
                End If
            ' Only the workbook filename is taken from the connection; any other Excel fields on
            ' the query stay as they are.
            Case ccTypeCodeExcel
                If tConnectionInfo.Excel Is Nothing = False Then
                    Query.Excel.Filename = tConnectionInfo.Excel.Filename
                End If
            ' A Visual Basic Case does not fall through, so Text, RSS and Twitter each run an
            ' empty body and copy nothing beyond Name. Text does not reach the XML block below.
            Case ccTypeCodeText
            Case ccTypeCodeRSS
            Case ccTypeCodeTwitter
            Case ccTypeCodeXML
                ' XML copies the file location and the complete proxy configuration, so the query
                ' fetches the file through the same proxy as its connection.
                If tConnectionInfo.XMLFile Is Nothing = False Then
                    Query.XMLFile.Filename = tConnectionInfo.XMLFile.Filename
                    Query.XMLFile.UseProxy = tConnectionInfo.XMLFile.UseProxy
                    Query.XMLFile.ProxyServer = tConnectionInfo.XMLFile.ProxyServer
                    Query.XMLFile.ProxyPort = tConnectionInfo.XMLFile.ProxyPort
                    Query.XMLFile.ProxyUsername = tConnectionInfo.XMLFile.ProxyUsername
                    Query.XMLFile.ProxyPassword = tConnectionInfo.XMLFile.ProxyPassword
                End If
            ' JSON carries the largest set of fields: post data, three fixed name/value header
            ' pairs, proxy settings, and both the log-on and the bearer-token authentication
            ' fields. All of them are copied whatever AuthenticationType holds.
            Case ccTypeCodeJSON
                If tConnectionInfo.JSONFile Is Nothing = False Then
                    Query.JSONFile.Filename = tConnectionInfo.JSONFile.Filename
                    Query.JSONFile.UseProxy = tConnectionInfo.JSONFile.UseProxy
                    Query.JSONFile.PostData = tConnectionInfo.JSONFile.PostData
                    Query.JSONFile.Header1Name = tConnectionInfo.JSONFile.Header1Name
                    Query.JSONFile.Header1Value = tConnectionInfo.JSONFile.Header1Value
                    Query.JSONFile.Header2Name = tConnectionInfo.JSONFile.Header2Name
                    Query.JSONFile.Header2Value = tConnectionInfo.JSONFile.Header2Value
                    Query.JSONFile.Header3Name = tConnectionInfo.JSONFile.Header3Name
                    Query.JSONFile.Header3Value = tConnectionInfo.JSONFile.Header3Value
                    Query.JSONFile.ProxyServer = tConnectionInfo.JSONFile.ProxyServer
                    Query.JSONFile.ProxyPort = tConnectionInfo.JSONFile.ProxyPort
                    Query.JSONFile.ProxyUsername = tConnectionInfo.JSONFile.ProxyUsername
                    Query.JSONFile.ProxyPassword = tConnectionInfo.JSONFile.ProxyPassword
                    ' AuthenticationType is copied next to both credential groups, so the query
                    ' keeps the connection's choice of scheme together with the values for every
                    ' scheme.
                    Query.JSONFile.AuthenticationType = tConnectionInfo.JSONFile.AuthenticationType
                    Query.JSONFile.Authentication_LogOn_Username = tConnectionInfo.JSONFile.Authentication_LogOn_Username
                    Query.JSONFile.Authentication_LogOn_Password = tConnectionInfo.JSONFile.Authentication_LogOn_Password
                    Query.JSONFile.Authentication_LogOn_SSLCertificationVerification = tConnectionInfo.JSONFile.Authentication_LogOn_SSLCertificationVerification
                    Query.JSONFile.Authentication_Bearer_AccessTokenURL = tConnectionInfo.JSONFile.Authentication_Bearer_AccessTokenURL
                    Query.JSONFile.Authentication_Bearer_Username = tConnectionInfo.JSONFile.Authentication_Bearer_Username
                    Query.JSONFile.Authentication_Bearer_Password = tConnectionInfo.JSONFile.Authentication_Bearer_Password
                    Query.JSONFile.Authentication_Bearer_Token = tConnectionInfo.JSONFile.Authentication_Bearer_Token
                End If
            ' oData copies the URI, the LogOn flag with its credentials, and the proxy settings.
            Case ccTypeCodeoData
                If tConnectionInfo.oData Is Nothing = False Then
                    Query.oData.URI = tConnectionInfo.oData.URI
                    Query.oData.LogOn = tConnectionInfo.oData.LogOn
                    Query.oData.Username = tConnectionInfo.oData.Username
                    Query.oData.Password = tConnectionInfo.oData.Password
                    Query.oData.UseProxy = tConnectionInfo.oData.UseProxy
                    Query.oData.ProxyServer = tConnectionInfo.oData.ProxyServer
                    Query.oData.ProxyPort = tConnectionInfo.oData.ProxyPort
                    Query.oData.ProxyUsername = tConnectionInfo.oData.ProxyUsername
                    Query.oData.ProxyPassword = tConnectionInfo.oData.ProxyPassword
                End If
            ' DynamicLikes copies the page URL plus the proxy settings.
            Case ccTypeCodeDynamicLikes
                If tConnectionInfo.DynamicLikes Is Nothing = False Then
                    Query.DynamicLikes.FacebookURL = tConnectionInfo.DynamicLikes.FacebookURL
                    Query.DynamicLikes.UseProxy = tConnectionInfo.DynamicLikes.UseProxy
                    Query.DynamicLikes.ProxyServer = tConnectionInfo.DynamicLikes.ProxyServer
                    Query.DynamicLikes.ProxyPort = tConnectionInfo.DynamicLikes.ProxyPort
                    Query.DynamicLikes.ProxyUsername = tConnectionInfo.DynamicLikes.ProxyUsername
                    Query.DynamicLikes.ProxyPassword = tConnectionInfo.DynamicLikes.ProxyPassword
                End If
            ' The news block copies the feed, the row limit (LimitRows and MaximumNumberOfRows),
            ' the image-handling flags and the proxy settings.
            Case ccTypeCodeDynamicNews
                If tConnectionInfo.DynamicNews Is Nothing = False Then
                    Query.DynamicNews.RSSFeed = tConnectionInfo.DynamicNews.RSSFeed
                    Query.DynamicNews.UseArticlesWithPicturesOnly = tConnectionInfo.DynamicNews.UseArticlesWithPicturesOnly
                    Query.DynamicNews.RemoveUnexistingImages = tConnectionInfo.DynamicNews.RemoveUnexistingImages
                    Query.DynamicNews.LimitRows = tConnectionInfo.DynamicNews.LimitRows
                    Query.DynamicNews.MaximumNumberOfRows = tConnectionInfo.DynamicNews.MaximumNumberOfRows
                    Query.DynamicNews.DownloadImagesLocally = tConnectionInfo.DynamicNews.DownloadImagesLocally
                    Query.DynamicNews.UseProxy = tConnectionInfo.DynamicNews.UseProxy
                    Query.DynamicNews.ProxyServer = tConnectionInfo.DynamicNews.ProxyServer
                    Query.DynamicNews.ProxyPort = tConnectionInfo.DynamicNews.ProxyPort
                    Query.DynamicNews.ProxyUsername = tConnectionInfo.DynamicNews.ProxyUsername
                    Query.DynamicNews.ProxyPassword = tConnectionInfo.DynamicNews.ProxyPassword
                End If
            ' Unlike the DynamicWeather block below, this one also copies ImperialOrMetric and
            ' Language.
            Case ccTypeCodeDataPointWeather
                If tConnectionInfo.DataPointWeather Is Nothing = False Then
                    Query.DataPointWeather.Provider = tConnectionInfo.DataPointWeather.Provider
                    Query.DataPointWeather.WeatherLocation = tConnectionInfo.DataPointWeather.WeatherLocation
                    Query.DataPointWeather.CelciusOrFahrenheit = tConnectionInfo.DataPointWeather.CelciusOrFahrenheit
                    Query.DataPointWeather.ImperialOrMetric = tConnectionInfo.DataPointWeather.ImperialOrMetric
                    Query.DataPointWeather.Language = tConnectionInfo.DataPointWeather.Language
                    Query.DataPointWeather.IconSet = tConnectionInfo.DataPointWeather.IconSet
                    Query.DataPointWeather.UseProxy = tConnectionInfo.DataPointWeather.UseProxy
                    Query.DataPointWeather.ProxyServer = tConnectionInfo.DataPointWeather.ProxyServer
                    Query.DataPointWeather.ProxyPort = tConnectionInfo.DataPointWeather.ProxyPort
                    Query.DataPointWeather.ProxyUsername = tConnectionInfo.DataPointWeather.ProxyUsername
                    Query.DataPointWeather.ProxyPassword = tConnectionInfo.DataPointWeather.ProxyPassword
                End If
            ' DynamicWeather copies provider, location, temperature unit, icon set and proxy
            ' settings, but no unit system or language.
            Case ccTypeCodeDynamicWeather
                If tConnectionInfo.DynamicWeather Is Nothing = False Then
                    Query.DynamicWeather.Provider = tConnectionInfo.DynamicWeather.Provider
                    Query.DynamicWeather.WeatherLocation = tConnectionInfo.DynamicWeather.WeatherLocation
                    Query.DynamicWeather.CelciusOrFahrenheit = tConnectionInfo.DynamicWeather.CelciusOrFahrenheit
                    Query.DynamicWeather.IconSet = tConnectionInfo.DynamicWeather.IconSet
                    Query.DynamicWeather.UseProxy = tConnectionInfo.DynamicWeather.UseProxy
                    Query.DynamicWeather.ProxyServer = tConnectionInfo.DynamicWeather.ProxyServer
                    Query.DynamicWeather.ProxyPort = tConnectionInfo.DynamicWeather.ProxyPort
                    Query.DynamicWeather.ProxyUsername = tConnectionInfo.DynamicWeather.ProxyUsername
                    Query.DynamicWeather.ProxyPassword = tConnectionInfo.DynamicWeather.ProxyPassword
                End If
            ' This block copies the API key, the coordinates, the three include-data flags for
            ' current, hourly and daily data, and the display and proxy settings.
            Case ccTypeCodeDynamicWeatherForecastIO
                If tConnectionInfo.DynamicWeatherForecastIO Is Nothing = False Then
                    Query.DynamicWeatherForecastIO.Provider = tConnectionInfo.DynamicWeatherForecastIO.Provider
                    Query.DynamicWeatherForecastIO.APIKey = tConnectionInfo.DynamicWeatherForecastIO.APIKey
                    ' Latitude and Longitude are copied as they are, with no conversion or range
                    ' check.
                    Query.DynamicWeatherForecastIO.Latitude = tConnectionInfo.DynamicWeatherForecastIO.Latitude
                    Query.DynamicWeatherForecastIO.Longitude = tConnectionInfo.DynamicWeatherForecastIO.Longitude
                    Query.DynamicWeatherForecastIO.IncludeDataCurrently = tConnectionInfo.DynamicWeatherForecastIO.IncludeDataCurrently
                    Query.DynamicWeatherForecastIO.IncludeDataHourly = tConnectionInfo.DynamicWeatherForecastIO.IncludeDataHourly
                    Query.DynamicWeatherForecastIO.IncludeDataDaily = tConnectionInfo.DynamicWeatherForecastIO.IncludeDataDaily
                    Query.DynamicWeatherForecastIO.Language = tConnectionInfo.DynamicWeatherForecastIO.Language
                    Query.DynamicWeatherForecastIO.CelciusOrFahrenheit = tConnectionInfo.DynamicWeatherForecastIO.CelciusOrFahrenheit
                    Query.DynamicWeatherForecastIO.IconSet = tConnectionInfo.DynamicWeatherForecastIO.IconSet
                    Query.DynamicWeatherForecastIO.UseProxy = tConnectionInfo.DynamicWeatherForecastIO.UseProxy
                    Query.DynamicWeatherForecastIO.ProxyServer = tConnectionInfo.DynamicWeatherForecastIO.ProxyServer
                    Query.DynamicWeatherForecastIO.ProxyPort = tConnectionInfo.DynamicWeatherForecastIO.ProxyPort
                    Query.DynamicWeatherForecastIO.ProxyUsername = tConnectionInfo.DynamicWeatherForecastIO.ProxyUsername
                    Query.DynamicWeatherForecastIO.ProxyPassword = tConnectionInfo.DynamicWeatherForecastIO.ProxyPassword
                End If
            ' The calendar is copied together with its MinDays and MaxDays window.
            Case ccTypeCodeGoogleCalendar
                If tConnectionInfo.GoogleCalendar Is Nothing = False Then
                    Query.GoogleCalendar.Calendar = tConnectionInfo.GoogleCalendar.Calendar
                    Query.GoogleCalendar.MinDays = tConnectionInfo.GoogleCalendar.MinDays
                    Query.GoogleCalendar.MaxDays = tConnectionInfo.GoogleCalendar.MaxDays
                End If
            ' FirstRowContainsFieldNames is copied with the range, so the query reads the first
            ' row of the sheet the same way its connection does.
            Case ccTypeCodeGoogleSheets
                If tConnectionInfo.GoogleSheets Is Nothing = False Then
                    Query.GoogleSheets.SpreadSheet = tConnectionInfo.GoogleSheets.SpreadSheet
                    Query.GoogleSheets.Sheet = tConnectionInfo.GoogleSheets.Sheet
                    Query.GoogleSheets.Range = tConnectionInfo.GoogleSheets.Range
                    Query.GoogleSheets.FirstRowContainsFieldNames = tConnectionInfo.GoogleSheets.FirstRowContainsFieldNames
                End If
            ' SharePointOnline is copied with the server and credentials, so the query targets the
            ' same kind of SharePoint host.
            Case ccTypeCodeMicrosoftSharePoint
                If tConnectionInfo.MicrosoftSharePoint Is Nothing = False Then
                    Query.MicrosoftSharePoint.Server = tConnectionInfo.MicrosoftSharePoint.Server
                    Query.MicrosoftSharePoint.Username = tConnectionInfo.MicrosoftSharePoint.Username
                    Query.MicrosoftSharePoint.Password = tConnectionInfo.MicrosoftSharePoint.Password
                    Query.MicrosoftSharePoint.SharePointOnline = tConnectionInfo.MicrosoftSharePoint.SharePointOnline
                End If
            ' Exchange copies the platform and authentication scheme as well as the IncludeBodies
            ' and IncludeRecurrences flags.
            Case ccTypeCodeMicrosoftExchange
                If tConnectionInfo.MicrosoftExchange Is Nothing = False Then
                    Query.MicrosoftExchange.Server = tConnectionInfo.MicrosoftExchange.Server
                    Query.MicrosoftExchange.Username = tConnectionInfo.MicrosoftExchange.Username
                    Query.MicrosoftExchange.Password = tConnectionInfo.MicrosoftExchange.Password
                    Query.MicrosoftExchange.Platform = tConnectionInfo.MicrosoftExchange.Platform
                    Query.MicrosoftExchange.AuthenticationScheme = tConnectionInfo.MicrosoftExchange.AuthenticationScheme
                    Query.MicrosoftExchange.IncludeBodies = tConnectionInfo.MicrosoftExchange.IncludeBodies
                    Query.MicrosoftExchange.IncludeRecurrences = tConnectionInfo.MicrosoftExchange.IncludeRecurrences
                End If
            ' Outlook copies the folder name, entry ID, store ID and item type; the source
            ' property is named Microsoftoutlook.
            Case ccTypeCodeMicrosoftOutlook
                If tConnectionInfo.Microsoftoutlook Is Nothing = False Then
                    Query.Microsoftoutlook.FolderName = tConnectionInfo.Microsoftoutlook.FolderName
                    Query.Microsoftoutlook.EntryID = tConnectionInfo.Microsoftoutlook.EntryID
                    Query.Microsoftoutlook.StoreID = tConnectionInfo.Microsoftoutlook.StoreID
                    Query.Microsoftoutlook.ItemType = tConnectionInfo.Microsoftoutlook.ItemType
                End If
            ' Yammer copies an access token next to the username and password, plus the group.
            Case ccTypeCodeMicrosoftYammer
                If tConnectionInfo.MicrosoftYammer Is Nothing = False Then
                    Query.MicrosoftYammer.Server = tConnectionInfo.MicrosoftYammer.Server
                    Query.MicrosoftYammer.Username = tConnectionInfo.MicrosoftYammer.Username
                    Query.MicrosoftYammer.Password = tConnectionInfo.MicrosoftYammer.Password
                    Query.MicrosoftYammer.AccessToken = tConnectionInfo.MicrosoftYammer.AccessToken
                    Query.MicrosoftYammer.Group = tConnectionInfo.MicrosoftYammer.Group
                End If
            ' ccTypeCodeDynamicNews2 is paired with the DynamicNewsV2 property; it copies the same
            ' field list as the DynamicNews block.
            Case ccTypeCodeDynamicNews2
                If tConnectionInfo.DynamicNewsV2 Is Nothing = False Then
                    Query.DynamicNewsV2.RSSFeed = tConnectionInfo.DynamicNewsV2.RSSFeed
                    Query.DynamicNewsV2.UseArticlesWithPicturesOnly = tConnectionInfo.DynamicNewsV2.UseArticlesWithPicturesOnly
                    Query.DynamicNewsV2.RemoveUnexistingImages = tConnectionInfo.DynamicNewsV2.RemoveUnexistingImages
                    Query.DynamicNewsV2.LimitRows = tConnectionInfo.DynamicNewsV2.LimitRows
                    Query.DynamicNewsV2.MaximumNumberOfRows = tConnectionInfo.DynamicNewsV2.MaximumNumberOfRows
                    Query.DynamicNewsV2.DownloadImagesLocally = tConnectionInfo.DynamicNewsV2.DownloadImagesLocally
                    Query.DynamicNewsV2.UseProxy = tConnectionInfo.DynamicNewsV2.UseProxy
                    Query.DynamicNewsV2.ProxyServer = tConnectionInfo.DynamicNewsV2.ProxyServer
                    Query.DynamicNewsV2.ProxyPort = tConnectionInfo.DynamicNewsV2.ProxyPort
                    Query.DynamicNewsV2.ProxyUsername = tConnectionInfo.DynamicNewsV2.ProxyUsername
                    Query.DynamicNewsV2.ProxyPassword = tConnectionInfo.DynamicNewsV2.ProxyPassword
                End If
            ' OPC copies the server, the UseSecurity flag, the path and the attribute.
            Case ccTypeCodeOPC
                If tConnectionInfo.OPC Is Nothing = False Then
                    Query.OPC.Server = tConnectionInfo.OPC.Server
                    Query.OPC.UseSecurity = tConnectionInfo.OPC.UseSecurity
                    Query.OPC.Path = tConnectionInfo.OPC.Path
                    Query.OPC.Attribute = tConnectionInfo.OPC.Attribute
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Opens the database query editor for the selected node. For Access queries it first checks
    ''' that the database file exists. Every other connection type opens the dialog directly. Any
    ''' exception is caught without a message, and the Finally block still restores the cursor.
    ''' </summary>
    Private Sub EditQueryDatabase()
        Try
            Dim f As New DatabaseObject

            With f
                ' The wait cursor is set inside the Try block, so the Finally block resets it on
                ' every exit path.
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True

                ' The dialog receives the same DataConnection object that the node holds, and the
                ' code relies on the Tag holding one. If no node is selected, the resulting
                ' exception ends the edit through the empty Catch.
                .DataConnection = TreeViewConnections.SelectedNode.Tag

                ' The choice depends on the Type stored on the connection, not on a type code
                ' passed in by the caller.
                Select Case .DataConnection.Type
                    Case enumConnectionTypes.MicrosoftAccess
                        ' The stored path is first passed through ReplaceSystemFolders with the
                        ' active presentation's full name, so the existence test uses the expanded
                        ' path. The message below shows the stored, unexpanded path.
                        If File.Exists(ReplaceSystemFolders(.DataConnection.MicrosoftAccess.File, Globals.DataPoint.Application.ActivePresentation.FullName)) = True Then
                            If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                ' The Tag is replaced with the dialog's DataConnection, so later
                                ' reads of this node see the edited settings. On Cancel the Tag is
                                ' left unchanged.
                                TreeViewConnections.SelectedNode.Tag = f.DataConnection
                                ' The preview is refreshed only after an OK, from the node whose
                                ' Tag was just updated.
                                ShowPreviewData(TreeViewConnections.SelectedNode)
                            End If
                        Else
                            ' When _ProductCapabilities_ShowMessageBox is False, a missing file
                            ' ends the edit silently and the dialog never opens.
                            If _ProductCapabilities_ShowMessageBox = True Then
                                MsgBox("File " & .DataConnection.MicrosoftAccess.File & " does not exist.", vbExclamation Or MsgBoxStyle.OkOnly, "DataPoint Standard")
                            End If
                        End If
                    ' Non-Access types are not checked for a file and go straight to the dialog.
                    Case Else
                        If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            TreeViewConnections.SelectedNode.Tag = f.DataConnection
                            ShowPreviewData(TreeViewConnections.SelectedNode)
                        End If
                End Select
                ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
                ' here explicitly.
                f.Dispose()

            End With
        Catch ex As Exception
        Finally
            ' Both the cursor and UseWaitCursor are reset, because both were set at the start.
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Excel sheet editor for the selected node, but only after checking that the
    ''' workbook file exists. It follows the same write-back and preview steps as the database
    ''' editor. Errors are caught without a message.
    ''' </summary>
    Private Sub EditQueryExcel()
        Try
            Dim f As New ExcelSheet

            With f
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True

                .DataConnection = TreeViewConnections.SelectedNode.Tag

                ' The workbook path is expanded through ReplaceSystemFolders with the active
                ' presentation's full name before the test. A missing file means the dialog is
                ' never shown.
                If File.Exists(ReplaceSystemFolders(.DataConnection.Excel.Filename, Globals.DataPoint.Application.ActivePresentation.FullName)) = True Then
                    If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' On OK the edited DataConnection becomes the node's Tag, and the preview
                        ' is redrawn from it.
                        TreeViewConnections.SelectedNode.Tag = f.DataConnection
                        ShowPreviewData(TreeViewConnections.SelectedNode)
                    End If
                    f.Dispose()
                Else
                    ' The message is shown only when the product capability flag allows message
                    ' boxes.
                    If _ProductCapabilities_ShowMessageBox = True Then
                        MsgBox("File " & .DataConnection.Excel.Filename & " does not exist.", vbExclamation Or MsgBoxStyle.OkOnly, "DataPoint Standard")
                    End If
                End If
            End With
        Catch ex As Exception
        Finally
            ' The cursor is restored here whether the dialog ran, the file was missing, or an
            ' exception occurred.
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the SharePoint list editor for the selected node without any pre-check. It writes the
    ''' result back on OK and refreshes the preview. Unlike the database and Excel editors, it logs
    ''' errors through LogMessageToFile.
    ''' </summary>
    Private Sub EditQueryMicrosoftSharePoint()
        Try
            Dim f As New MicrosoftSharePointList

            With f
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True

                ' The dialog starts from the DataConnection currently stored on the selected node.
                .DataConnection = TreeViewConnections.SelectedNode.Tag

                If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' After OK, the node's Tag is replaced and the preview refreshed. A cancelled
                    ' dialog leaves both untouched.
                    TreeViewConnections.SelectedNode.Tag = f.DataConnection
                    ShowPreviewData(TreeViewConnections.SelectedNode)
                End If
                f.Dispose()
            End With
        Catch ex As Exception
            ' The log line is prefixed with the method name, so failures can be told apart in the
            ' log file.
            LogMessageToFile("Error EditQueryMicrosoftSharePoint: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Yammer list editor for the selected node. It follows the same sequence as the
    ''' SharePoint editor: wait cursor, dialog, write-back on OK, preview, and a logged error.
    ''' </summary>
    Private Sub EditQueryMicrosoftYammer()
        Try
            Dim f As New MicrosoftYammerList

            With f
                Cursor.Current = Cursors.WaitCursor
                UseWaitCursor = True

                .DataConnection = TreeViewConnections.SelectedNode.Tag

                If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' The edited connection replaces the node's Tag only when the dialog returns
                    ' OK.
                    TreeViewConnections.SelectedNode.Tag = f.DataConnection
                    ShowPreviewData(TreeViewConnections.SelectedNode)
                End If
                f.Dispose()
            End With
        Catch ex As Exception
            ' Exceptions are written to the log file and are not shown to the user.
            LogMessageToFile("Error EditQueryMicrosoftYammer: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Outlook editor for the selected node. After OK it also calls
    ''' CurrentNodeCopyConnectionInfoToQueryInfo. Whatever the dialog result, it then updates the
    ''' Add Query menu item and refreshes the preview. It never sets the wait cursor, but the
    ''' Finally block still resets both cursor settings.
    ''' </summary>
    Private Sub EditQueryMicrosoftOutlook()
        Try
            Dim f As New MicrosoftOutlook


            ' The dialog receives the DataConnection held in the selected node's Tag.
            f.DataConnection = TreeViewConnections.SelectedNode.Tag

            If f.ShowDialog() = Windows.Forms.DialogResult.OK Then
                TreeViewConnections.SelectedNode.Tag = f.DataConnection
                ' This runs only on OK, after the Tag has been replaced, so it works from the
                ' edited connection.
                CurrentNodeCopyConnectionInfoToQueryInfo()
            End If
            f.Dispose()
            ' The Tag is read again after the dialog, so this sees the edited connection after OK
            ' and the original after Cancel. CType throws if the Tag is not a DataConnection, and
            ' that exception is caught and logged below.
            Dim oDataConnection = CType(TreeViewConnections.SelectedNode.Tag, DataConnection)
            If oDataConnection IsNot Nothing Then
                ' Add Query is enabled only when Level1Completed reports True for the node's
                ' connection. A Nothing Tag leaves the menu item as it was.
                ToolStripMenuItemAddQuery.Enabled = oDataConnection.Level1Completed()
            End If
            ' The preview is redrawn even after Cancel, unlike the other editors, which refresh
            ' only on OK.
            ShowPreviewData(TreeViewConnections.SelectedNode)

        Catch ex As Exception
            ' Errors are logged to the file and not shown to the user.
            LogMessageToFile("Error EditQueryMicrosoftYammer: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
        End Try
    End Sub


End Class
