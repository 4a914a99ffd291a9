' Handles the connections tree on the Connections form. Double-clicking a node opens the matching
' connection or query editor, and the Add Connection menu item inserts a new connection node under
' the right provider node and opens it for editing. The editor is chosen from the node's depth and
' the Name of its level-0 ancestor, which holds the provider type code. A new connection gets an
' ID one above the highest positive ID found in the first two child levels of any provider root.
' Its display name is made unique among that provider root's children by adding a number in
' brackets, and its DataConnection is stored in the node's Tag, where the ID scan later reads it
' back.
Imports DP2010.SharedFunctions

Partial Public Class Connections
  Inherits Form

#Region " Editing and adding connections etc. "

#Region " NEW "


  ''' <summary>
  ''' The depth of the selected node decides what is edited, and a level-0 node does nothing. At
  ''' every other depth the Name of the level-0 ancestor is the type code that picks the editor.
  ''' Which depth holds connections differs by provider: MySQL connections sit at level 1 with their
  ''' queries at level 2, while Microsoft SQL Server connections sit at level 2 with their queries
  ''' at level 3.
  ''' </summary>
  Private Sub TreeViewConnections_DoubleClick(sender As Object, e As EventArgs) Handles TreeViewConnections.DoubleClick
    Dim intLevel As Integer = TreeViewConnections.SelectedNode.Level
    Select Case intLevel
      Case 1
        If TreeViewConnections.SelectedNode.FirstNode Is Nothing Then 'Otherwise if it has children, user would always edit connection, never delve into
          ' The parent of a level-1 node is the provider root. Type codes not listed here, such as
          ' Microsoft Access, fall through without opening anything.
          Select Case TreeViewConnections.SelectedNode.Parent.Name
          Case ccTypeCodeMySQL                : Me.EditConnectionMySQL()
          Case ccTypeCodeOracle               : Me.EditConnectionOracle()
          Case ccTypeCodeODBC                 : Me.EditConnectionODBC()
          Case ccTypeCodeOLEDB                : Me.EditConnectionOLEDB()
          Case ccTypeCodeText                 : Me.EditConnectionText()
          Case ccTypeCodeXML                  : Me.EditConnectionXML()
          Case ccTypeCodeRSS                  : Me.EditConnectionRSSFeed()
          Case ccTypeCodeTwitter              : Me.EditConnectionTwitter()
          Case ccTypeCodeJSON                 : Me.EditConnectionJSON()
          Case ccTypeCodeoData                : Me.EditConnectionoData()
          End Select

        End If

      Case 2
        ' Level 2 is a connection for the Microsoft providers listed first, except Outlook, which
        ' is edited as a query. It is a query for the database, XML, JSON and oData providers and
        ' for the weather, news and Google sources.
        Select Case TreeViewConnections.SelectedNode.Parent.Parent.Name
        Case ccTypeCodeMicrosoftAccess      : Me.EditConnectionMicrosoftAccess()
        Case ccTypeCodeExcel                : Me.EditConnectionExcel()
        Case ccTypeCodeMicrosoftSQLServer   : Me.EditConnectionMicrosoftSQLServer()
        Case ccTypeCodeMicrosoftSharePoint  : Me.EditConnectionMicrosoftSharePoint()
        Case ccTypeCodeMicrosoftExchange    : Me.EditConnectionMicrosoftExchange()
        Case ccTypeCodeMicrosoftOutlook     : Me.EditQueryMicrosoftOutlook()
        Case ccTypeCodeMicrosoftYammer      : Me.EditConnectionMicrosoftYammer()
        ' MySQL, Oracle, ODBC and OLE DB all share the same database query editor.
        Case ccTypeCodeMySQL                : Me.EditQueryDatabase()
        Case ccTypeCodeOracle               : Me.EditQueryDatabase()
        Case ccTypeCodeODBC                 : Me.EditQueryDatabase()
        Case ccTypeCodeOLEDB                : Me.EditQueryDatabase()
        Case ccTypeCodeXML                  : Me.EditQueryXML()
        Case ccTypeCodeJSON                 : Me.EditQueryJSON()
        Case ccTypeCodeoData                : Me.EditQueryoData()
        Case ccTypeCodeDynamicLikes         : Me.EditQueryDynamicLikes()
        Case ccTypeCodeDynamicNews          : Me.EditQueryDynamicNews()
        Case ccTypeCodeDataPointWeather     : Me.EditQueryDataPointWeather()
        Case ccTypeCodeDynamicWeather       : Me.EditQueryDynamicWeather()
        Case ccTypeCodeDynamicWeatherForecastIO : Me.EditQueryDynamicWeatherForecastIO()
        Case ccTypeCodeGoogleCalendar       : Me.EditQueryGoogleCalendar()
        Case ccTypeCodeGoogleSheets         : Me.EditQueryGoogleSheets()
        Case ccTypeCodeDynamicNews2         : Me.EditQueryDynamicNewsv2()
        End Select

      Case 3
        'We need to know which type of connection it is
        Dim strTypeCode As String = TreeViewConnections.SelectedNode.Parent.Parent.Parent.Name     '3 Deep 
        Select Case strTypeCode
        Case ccTypeCodeMicrosoftAccess      : Me.EditQueryDatabase()
        Case ccTypeCodeMicrosoftSQLServer   : Me.EditQueryDatabase()
        Case ccTypeCodeExcel                : Me.EditQueryExcel()
        Case ccTypeCodeMicrosoftSharePoint  : Me.EditQueryMicrosoftSharePoint()
        Case ccTypeCodeMicrosoftOutlook     : Me.EditQueryDatabase()        'Don't do anything with Outlook now
        Case ccTypeCodeMicrosoftYammer      : Me.EditQueryDatabase()       'Don't do anything with Yammer now
        End Select

    End Select

  End Sub


  ''' <summary>
  ''' A right-click does not move SelectedNode in a WinForms TreeView. The clicked node is therefore
  ''' selected first, so that the context menu handlers, which read SelectedNode, act on it.
  ''' </summary>
  Private Sub TreeViewConnections_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeViewConnections.NodeMouseClick
    'context menu
    Me.TreeViewConnections.SelectedNode = e.Node
  End Sub

  Private Sub ToolStripMenuItemAddConnection_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemAddConnection.Click
    AddConnection()
  End Sub

  ''' <summary>
  ''' A connection is added only for the type codes listed in the two cases. Any other code from
  ''' DataProviderNodeType, such as text file, RSS or Twitter, leaves the tree unchanged. Errors are
  ''' shown in a message box rather than raised to the caller.
  ''' </summary>
  Private Sub AddConnection()
    Dim tn As TreeNode
    Try
      tn = TreeViewConnections.SelectedNode
      Dim strDataProviderNode As String = DataProviderNodeType(TreeViewConnections.SelectedNode)
      Select Case strDataProviderNode
      Case ccTypeCodeMicrosoftAccess, ccTypeCodeMicrosoftSQLServer, ccTypeCodeExcel, ccTypeCodeMicrosoftSharePoint, ccTypeCodeMicrosoftExchange, ccTypeCodeMicrosoftYammer
        Dim tnConnection As TreeNode
        tnConnection = TreeViewConnections.SelectedNode 'Will be a connection.
        ' For these providers, connections are added under a level-1 node, so a selected level-2
        ' connection is replaced by its parent. A level-0 or level-1 selection is used as it is.
        If tnConnection.Level = 2 Then tnConnection = tnConnection.Parent
        ' The name is built from the type code of the originally selected node.
        Dim tnNewConnection As New TreeNode(NewConnectionName(strDataProviderNode))
        'offline only support for now..
        Dim cdcConnection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, NewConnectionNumber, "", enumConnectionLevel.Connection, -1)
        cdcConnection.Type = enumConnectionTypes.MicrosoftAccess
        tnNewConnection.Tag = cdcConnection
        tnConnection.Nodes.Add(tnNewConnection)
        ' The new node becomes the selection before EditConnection is called, so the editor opens
        ' with it selected instead of the node the user clicked.
        TreeViewConnections.SelectedNode = tnNewConnection
        EditConnection()
      Case ccTypeCodeMySQL, ccTypeCodeOracle, ccTypeCodeODBC, ccTypeCodeOLEDB, ccTypeCodeXML, ccTypeCodeJSON, ccTypeCodeoData, ccTypeCodeOPC
        Dim tnConnection As TreeNode

        tnConnection = TreeViewConnections.SelectedNode 'Will be a connection.
        ' For these providers, connections sit directly under the level-0 provider node, so a
        ' selected level-1 connection climbs to its parent. A level-0 selection is used as it is.
        If tnConnection.Level = 1 Then tnConnection = tnConnection.Parent
        Dim tnNewConnection As New TreeNode(NewConnectionName(strDataProviderNode))
        'offline only support for now..
        Dim cdcConnection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, NewConnectionNumber, "", enumConnectionLevel.Connection, -1)
        cdcConnection.Type = enumConnectionTypes.MicrosoftAccess
        tnNewConnection.Tag = cdcConnection
        tnConnection.Nodes.Add(tnNewConnection)
        TreeViewConnections.SelectedNode = tnNewConnection
        EditConnection()
      End Select
      tn = Nothing

    Catch ex As Exception
      MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
    End Try
  End Sub


  ''' <summary>
  ''' Returns the larger of HighestIDSeen and every positive ID found on the DataConnection Tags of
  ''' tn's children and grandchildren. Deeper levels and nodes without a Tag are skipped. If
  ''' anything throws, for example a Tag of another type or tn being Nothing, control leaves the
  ''' empty Catch and the function returns 0, which replaces the maximum that was passed in.
  ''' </summary>
  Private Function NewConnectionNumber(tn As TreeNode, HighestIDSeen As Double) As Double
    Try
      Dim cdcCon As DataServer.DataConnection
      For Each tnL1 As TreeNode In tn.Nodes
        If Not tnL1 Is Nothing Then
          If Not tnL1.Tag Is Nothing Then
            cdcCon = CType(tnL1.Tag, DataServer.DataConnection)
            If cdcCon.ID > 0 Then
              If cdcCon.ID > HighestIDSeen Then HighestIDSeen = cdcCon.ID
            End If
          End If
        End If
        ' Second level: the children of each first-level node, scanned whether or not that node
        ' itself had a Tag.
        For Each tnL2 As TreeNode In tnL1.Nodes
          If Not tnL2 Is Nothing Then
            If Not tnL2.Tag Is Nothing Then
              cdcCon = CType(tnL2.Tag, DataServer.DataConnection)
              If cdcCon.ID > 0 Then
                If cdcCon.ID > HighestIDSeen Then HighestIDSeen = cdcCon.ID
              End If
            End If
          End If
        Next
      Next
      Return HighestIDSeen
    Catch ex As Exception

    End Try
  End Function

  ''' <summary>
  ''' Threads the running maximum through each provider root in turn, then adds one. Example: IDs 3
  ''' and 7 under Microsoft Access and 5 under MySQL give a maximum of 7, so the new ID is 8. A tree
  ''' with no positive IDs gives 1.
  ''' </summary>
  Private Function NewConnectionNumber() As Double
    Dim numHighest As Double = 0
    numHighest = NewConnectionNumber(tnMicrosoftAccess, numHighest)
    numHighest = NewConnectionNumber(tnMicrosoftSQLServer, numHighest)
    numHighest = NewConnectionNumber(tnMySQL, numHighest)
    numHighest = NewConnectionNumber(tnOracle, numHighest)
    numHighest = NewConnectionNumber(tnODBC, numHighest)
    numHighest = NewConnectionNumber(tnOLEDB, numHighest)
    numHighest = NewConnectionNumber(tnExcel, numHighest)
    numHighest = NewConnectionNumber(tnTextfile, numHighest)
    numHighest = NewConnectionNumber(tnXML, numHighest)
    numHighest = NewConnectionNumber(tnRSSFeed, numHighest)
    numHighest = NewConnectionNumber(tnTwitter, numHighest)
    numHighest = NewConnectionNumber(tnJSON, numHighest)
    numHighest = NewConnectionNumber(tnoData, numHighest)
    numHighest = NewConnectionNumber(tnDynamicLikes, numHighest)
    numHighest = NewConnectionNumber(tnDynamicNews, numHighest)
    numHighest = NewConnectionNumber(tnDataPointWeather, numHighest)
    numHighest = NewConnectionNumber(tnDynamicWeather, numHighest)
    numHighest = NewConnectionNumber(tnDynamicWeatherForecastIO, numHighest)
    numHighest = NewConnectionNumber(tnGoogleCalendar, numHighest)
    numHighest = NewConnectionNumber(tnGoogleSheets, numHighest)
    numHighest = NewConnectionNumber(tnMicrosoftSharePoint, numHighest)
    numHighest = NewConnectionNumber(tnMicrosoftExchange, numHighest)
    numHighest = NewConnectionNumber(tnMicrosoftYammer, numHighest)
    numHighest = NewConnectionNumber(tnDynamicNews2, numHighest)
    numHighest = NewConnectionNumber(tnMicrosoftOutlook, numHighest)
    ' The OPC root is scanned only when it exists; every other root is passed in as it is.
    If Not tnOPC Is Nothing Then
      numHighest = NewConnectionNumber(tnOPC, numHighest)
    End If
    Return numHighest + 1
  End Function

  ''' <summary>
  ''' Returns txt if no direct child of tn has that exact text. Otherwise it returns the first free
  ''' name in the series "txt (2)", "txt (3)" and so on. Example: with "New XML connection" and "New
  ''' XML connection (2)" present, the result is "New XML connection (3)". Only one level of tn is
  ''' checked.
  ''' </summary>
  Private Function NewConnectionName(tn As TreeNode, txt As String) As String
    Dim exists As Boolean
    Dim strNewConnectionName As String = txt
    For Each tnCon As TreeNode In tn.Nodes
      If tnCon.Text = strNewConnectionName Then
        exists = True
        Exit For
      End If
    Next
    If exists = False Then
      Return strNewConnectionName
    Else
      'It does exist - keep going until it doesn't.
      Dim strTest As String
      ' The suffix search starts at 2, because the bare name counts as the first.
      For i = 2 To 1000000
        exists = False
        strTest = strNewConnectionName & " (" & i & ")" 'This is the test name.
        For Each tnCon As TreeNode In tn.Nodes
          If tnCon.Text = strTest Then
            exists = True
            Exit For
          End If
        Next
        If exists = False Then
          Return strTest
        End If
      Next
      ' If every suffix up to 1000000 is taken, the plain name is returned even though it is
      ' already in use.
      Return strNewConnectionName  'Otherwise
    End If
  End Function

  'Return the name For the New connection.
  Private Function NewConnectionName(Name As String) As String
    ' Maps a type code to its provider root node and base name, and the uniqueness check runs only
    ' against that root's direct children. Any code not listed gets "New connection" with no
    ' uniqueness check.
    Select Case Name
    Case ccTypeCodeMicrosoftAccess
      Return NewConnectionName(tnMicrosoftAccess, "New Microsoft Access connection")
    Case ccTypeCodeMicrosoftSQLServer
      Return NewConnectionName(tnMicrosoftSQLServer, "New Microsoft SQL server connection")
    Case ccTypeCodeMySQL
      Return NewConnectionName(tnMySQL, "New MySQL connection")
    Case ccTypeCodeOracle
      Return NewConnectionName(tnOracle, "New Oracle connection")
    Case ccTypeCodeODBC
      Return NewConnectionName(tnODBC, "New ODBC connection")
    Case ccTypeCodeOLEDB
      Return NewConnectionName(tnOLEDB, "New OLE DB connection")
    Case ccTypeCodeExcel
      Return NewConnectionName(tnExcel, "New Microsoft Excel connection")
    Case ccTypeCodeText
      Return NewConnectionName(tnTextfile, "New text file connection")
    Case ccTypeCodeXML
      Return NewConnectionName(tnXML, "New XML connection")
    Case ccTypeCodeRSS
      Return NewConnectionName(tnRSSFeed, "New RSS feed")
    Case ccTypeCodeTwitter
      Return NewConnectionName(tnTwitter, "New Twitter feed")
    Case ccTypeCodeJSON
      Return NewConnectionName(tnJSON, "New JSON connection")
    Case ccTypeCodeoData
      Return NewConnectionName(tnoData, "New oData connection")
    Case ccTypeCodeMicrosoftSharePoint
      Return NewConnectionName(tnMicrosoftSharePoint, "New Microsoft SharePoint connection")
    Case ccTypeCodeMicrosoftExchange
      Return NewConnectionName(tnMicrosoftExchange, "New Microsoft Exchange connection")
    Case ccTypeCodeMicrosoftOutlook
      Return NewConnectionName(tnMicrosoftOutlook, "New Microsoft Outlook connection")
    Case ccTypeCodeMicrosoftYammer
      Return NewConnectionName(tnMicrosoftYammer, "New Microsoft Yammer connection")
    Case ccTypeCodeOPC
      Return NewConnectionName(tnOPC, "New OPC connection")
    Case Else
      Return "New connection"
    End Select
  End Function

#End Region


#End Region

End Class
