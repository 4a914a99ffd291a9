' Converts a presentation that still carries "TAKE-OFF" tags into the newer data objects. A
' presentation-level tag name beginning "TAKE-OFF PRODUCTNAME" marks it for upgrade. The upgrade
' first turns each "TAKE-OFF CONNECTION<n>" presentation tag into one or two DataConnection
' objects, recording in a sorted map which new connection ID stands for each old number <n>. Slide
' scroll tags and shape tags are then converted, and every reference they make to an old
' connection number is resolved through that map, so connections must be built first. Once every
' tag has been read, all "TAKE-OFF " tags are deleted.
Imports System.Windows.Forms
Imports DP2010.DataProvider
Imports DP2010.DataServer
Imports DP2010.Design.DesignFunctions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace Design
''' <summary>
''' Holds one presentation and the old-number-to-new-ID map that the steps of an upgrade share, so
''' each instance should run one upgrade.
''' </summary>
Public Class Upgrades

    ''' <summary>
    ''' Presentation given to the constructor; every tag is read from and deleted on this object.
    ''' </summary>
    Private _Presentation As PowerPoint.Presentation

    ''' <summary>
    ''' Maps an old connection number, as a five-digit zero-padded string, to the ID of the new
    ''' connection that replaces it. For example, tag "TAKE-OFF CONNECTION3" gives the key "00003".
    ''' SortedList.Add throws on a duplicate key, so each old number can be registered once only.
    ''' </summary>
    Private ConnectionNumberPointer As New SortedList

    Public Sub New(ByVal Presentation As PowerPoint.Presentation)
        ' Only stores the reference; no tags are read until a method is called.
        _Presentation = Presentation
    End Sub

    ''' <summary>
    ''' Tells whether UpgradePresentation2DOT0 still has work to do. It checks only the
    ''' presentation's own tags, not those on slides or shapes.
    ''' </summary>
    Public Function UpgradingNeeded() As Boolean
        'presentation has to be upgraded if we find a TAKE-OFF PRODUCTNAME tag
        For i = 1 To _Presentation.Tags.Count
            ' The match is a prefix match, so a name with any suffix after "TAKE-OFF PRODUCTNAME"
            ' also counts. PowerPoint tag collections are 1-based.
            If _Presentation.Tags.Name(i).StartsWith("TAKE-OFF PRODUCTNAME") Then
                Return True
            End If
        Next
        ' The upgrade's cleanup deletes every presentation tag starting "TAKE-OFF ", so this
        ' returns False after a completed upgrade.
        Return False
    End Function

    ''' <summary>
    ''' Runs the whole conversion in a fixed order: connections, then slide scroll settings, then
    ''' shapes, then the user notice, then tag deletion. The scroll and shape steps look up keys
    ''' that only the connection step adds, and deletion has to come last because the earlier steps
    ''' read the tags it removes. The Pres argument only feeds the Presentation wrapper that
    ''' receives the new connection list; all tags come from the constructor's presentation.
    ''' </summary>
    Public Sub UpgradePresentation2DOT0(ByVal Pres As PowerPoint.Presentation)
        'add a connection to the presentation

        'step 1. create data connections
        Dim ExtendedPresentationInfo As String = ""
        ' VB Collection keyed by the old connection number string; adding a second entry with the
        ' same key raises an error.
        Dim ConnectionsCollection As New Collection

        ' Wrapper whose DataConnections property receives the finished list once every connection
        ' tag has been converted.
        Dim Presentation As New Presentation(Pres, Nothing)

        ' Running counter for new connection IDs. It is incremented before each DataConnection is
        ' created, so IDs start at 1 and each one is used once, for template and query connections
        ' alike.
        Dim conID As Double = 0
        ' Collects every connection built in step 1. It doubles as the lookup list for reusing a
        ' template connection when several old connections point at the same file or server.
        Dim DataConnections As New System.Collections.Generic.List(Of DataServer.DataConnection)

        Dim ExtractedConnection As String
        Dim ExtractedName As String
        ' Connection tags are handled in tag-collection order, which sets the order in which new
        ' IDs are handed out.
        For j = 1 To _Presentation.Tags.Count
            ExtractedName = _Presentation.Tags.Name(j)
            ExtractedConnection = _Presentation.Tags.Value(j)
            ' The rest of the name after this prefix is the old connection number and must parse
            ' as an integer, because CInt is applied to it later.
            If ExtractedName.StartsWith("TAKE-OFF CONNECTION") Then
                'Debug Text message
                LogMessageToFile("Connection found: " & ExtractedName & " | " & ExtractedConnection)
                ' Example: "TAKE-OFF CONNECTION12" leaves "12", which becomes the map key "00012".
                Dim ConnectionNumberFound = ExtractedName.Replace("TAKE-OFF CONNECTION", "")
                ConnectionsCollection.Add(ExtractedConnection, ConnectionNumberFound, Nothing, Nothing)

                Dim LinesFound() As String = ExtractedConnection.Split(vbLf)
                ' A string is compared with integer cases here, so the text is converted to a
                ' number. "0", "1" and "2" pick the branches below, any other number does nothing,
                ' and non-numeric text raises a conversion error.
                Select Case LinesFound(0)
                    ' Text-file connections become a single top-level connection with no separate
                    ' query level, and their own ID goes into the map.
                    Case 0

                        'it's a textfile
                        'name, filename, attributenames, refreshrate, separator (tab by default)

                        conID += 1

                        ' Level Connection with parent -1 marks a top-level connection.
                        Dim cc As New DataConnection(_Presentation, conID, "", enumConnectionLevel.Connection, -1)
                        With cc
                            .Type = enumConnectionTypes.TextFile
                            .Name = LinesFound(1)
                            .TextFile.FileName = LinesFound(2)
                            .TextFile.FirstRowFieldNames = LinesFound(3)
                            ' The refresh rate and separator are fixed here rather than read from
                            ' the tag, which only supplies the name, file and first-row flag.
                            .TextFile.RefreshRate = 5
                            .TextFile.Separator = vbTab

                        End With
                        ' The connection is registered both in the list and in the map, so shapes
                        ' that used old number <n> now point at this connection's ID.
                        DataConnections.Add(cc)
                        ConnectionNumberPointer.Add(Format(CInt(ConnectionNumberFound), "00000"), cc.ID)

                    Case 1

                        'it's an ADO connection
                        'provider statement will be important in order to construct the new connection
                        Dim GeneratedConnection = LinesFound(2)
                        ' The connection string is split on every semicolon, and the first segment
                        ' is taken to be the "Provider=" entry.
                        Dim colDBLine() As String = GeneratedConnection.Split(";")
                        ' VB Replace here is case-sensitive, so the provider text has to match the
                        ' cases below exactly.
                        Dim DBType = Replace(colDBLine(0), "Provider=", "")
                        Dim DBNameOrStream As String = ""
                        Dim ServerNameOrStream As String = ""

                        ' Works out the key used to match an existing template: the database file
                        ' for Jet/ACE, and the Data Source value for the SQL Server OLE DB and
                        ' ODBC providers.
                        Select Case DBType
                            ' For these providers the Data Source is assumed to be the second
                            ' segment of the connection string.
                            Case "Microsoft.Jet.OLEDB.4.0", "Microsoft.ACE.OLEDB.12.0"
                                'this is Microsoft Access
                                DBNameOrStream = Replace(colDBLine(1), "Data Source=", "")
                            ' Here the Data Source segment is searched for anywhere in the string,
                            ' with a case-insensitive prefix match.
                            Case "SQLOLEDB.1"
                                'this is Microsoft SQL Server
                                For Each line In colDBLine
                                    If line.ToUpper.StartsWith("DATA SOURCE=") Then
                                        ServerNameOrStream = Replace(line, "Data Source=", "")
                                        Exit For
                                    End If
                                Next
                            ' ODBC strings are searched the same way as SQL Server strings.
                            Case "MSDASQL", "MSDASQL.1"
                                'this is an ODBC connection
                                For Each line In colDBLine
                                    If line.ToUpper.StartsWith("DATA SOURCE=") Then
                                        ServerNameOrStream = Replace(line, "Data Source=", "")
                                        Exit For
                                    End If
                                Next
                                'in this case, connection type will have to be assumed from the defined parameters
                        End Select

                        'now, look through the list of pre-defined connections to see if we have already one that fits
                        Dim PredefinedConnectionFound As Boolean = False
                        ' Stays Nothing unless an existing top-level connection of the same type
                        ' and the same name (ignoring case) is found.
                        Dim TemplateConnection As DataConnection = Nothing
                        Dim newCon As DataConnection

                        ' Only connections built from earlier tags in this same run are searched.
                        ' Example: two old connections to the same database file give template ID
                        ' 1 with queries 2 and 3, instead of two templates.
                        For Each Con As DataConnection In DataConnections
                            ' Query-level entries are skipped, so only templates can be reused.
                            If Con.Level = enumConnectionLevel.Connection Then
                                Select Case DBType
                                    Case "Microsoft.Jet.OLEDB.4.0", "Microsoft.ACE.OLEDB.12.0"
                                        'this is Microsoft Access
                                        If Con.Type = enumConnectionTypes.MicrosoftAccess AndAlso Con.Name.ToUpper = DBNameOrStream.ToUpper Then
                                            TemplateConnection = Con
                                            Exit For
                                        End If
                                    Case "SQLOLEDB.1"
                                        'this is Microsoft SQL Server
                                        If Con.Type = enumConnectionTypes.MicrosoftSQLServer AndAlso Con.Name.ToUpper = ServerNameOrStream.ToUpper Then
                                            TemplateConnection = Con
                                            Exit For
                                        End If
                                    Case "MSDASQL", "MSDASQL.1"
                                        'this is an ODBC connection
                                        If Con.Type = enumConnectionTypes.ODBC AndAlso Con.Name.ToUpper = ServerNameOrStream.ToUpper Then
                                            TemplateConnection = Con
                                            Exit For
                                        End If
                                End Select

                            End If
                        Next

                        ' With a provider that matches none of the cases, no template is ever
                        ' found, so a new one is made here.
                        If (TemplateConnection Is Nothing) Then
                            'Template Connection was not found in previous assigned connections so we need to create a new connection
                            conID += 1

                            ' A blank template is created here; its type and settings are filled
                            ' in further down, inside the provider branch.
                            TemplateConnection = New DataConnection(_Presentation, conID, "", enumConnectionLevel.Connection, -1)
                            ' This flag becomes True exactly when a new template was just created.
                            ' It controls both filling in the template's settings and adding it to
                            ' the list, so a reused template is neither changed nor added a second
                            ' time.
                            PredefinedConnectionFound = True
                        End If

                        'create the second level connection
                        conID += 1
                        ' The query connection's parent is the template's ID, which links the two
                        ' levels.
                        newCon = New DataConnection(_Presentation, conID, "", enumConnectionLevel.Query, TemplateConnection.ID)


                        ' For a provider that matches none of these cases, the IDs taken above are
                        ' used up, but neither connection is added to the list and no map entry is
                        ' made.
                        Select Case DBType
                            Case "Microsoft.Jet.OLEDB.4.0", "Microsoft.ACE.OLEDB.12.0"
                                'this is Microsoft Access
                                If PredefinedConnectionFound Then
                                    ' Both Name and File take the database path, so the template
                                    ' search above can later match it by name.
                                    TemplateConnection.Type = enumConnectionTypes.MicrosoftAccess
                                    TemplateConnection.Name = DBNameOrStream
                                    TemplateConnection.MicrosoftAccess.File = DBNameOrStream
                                End If
                                'add query
                                newCon.Type = enumConnectionTypes.MicrosoftAccess
                                ' The old connection's display name goes on the query, not on the
                                ' shared template.
                                newCon.Name = LinesFound(1)
                                newCon.MicrosoftAccess.File = TemplateConnection.MicrosoftAccess.File
                                newCon.MicrosoftAccess.TableDirect = True

                                'modification, it seems that the query can be a SQL Statement only when it starts by "SELECT "
                                If LinesFound(3).ToUpper.StartsWith("SELECT ") Then newCon.MicrosoftAccess.TableDirect = False
                                ' "EXECUTE " needs its own check because its fifth character is
                                ' "U", not the space that "EXEC " requires.
                                If LinesFound(3).ToUpper.StartsWith("EXEC ") Then newCon.MicrosoftAccess.TableDirect = False
                                If LinesFound(3).ToUpper.StartsWith("EXECUTE ") Then newCon.MicrosoftAccess.TableDirect = False
                                newCon.MicrosoftAccess.SQL = LinesFound(3)

                                ' The stored rate is in milliseconds and is turned into seconds:
                                ' "5000" becomes 5. Because of CDbl, a non-numeric value raises an
                                ' error.
                                newCon.MicrosoftAccess.RefreshRate = CDbl(LinesFound(5)) / 1000
                                ' The template is added before the query so that it appears
                                ' earlier in the list. A later tag for the same database can then
                                ' find it.
                                If PredefinedConnectionFound Then DataConnections.Add(TemplateConnection)
                                DataConnections.Add(newCon)

                                ' The old number maps to the query's ID, not the template's, so
                                ' shapes bind to the query.
                                ConnectionNumberPointer.Add(Format(CInt(ConnectionNumberFound), "00000"), newCon.ID)

                            ' SQL Server: the template takes its server, user, password, catalog
                            ' and security mode from the connection string segments. The query
                            ' copies those values.
                            Case "SQLOLEDB.1"
                                'this is Microsoft SQL Server
                                If PredefinedConnectionFound Then
                                    ' The template name is the Data Source value that the reuse
                                    ' search above compares against.
                                    TemplateConnection.Type = enumConnectionTypes.MicrosoftSQLServer
                                    TemplateConnection.Name = ServerNameOrStream
                                    '"Server Name", "Database Name", "User", "Password", "UseNTSecurity"

                                    For Each line In GeneratedConnection.Split(";")
                                        ' The prefix tests ignore case, but Substring keeps the
                                        ' value exactly as written after the "=".
                                        If line.ToUpper.StartsWith("DATA SOURCE=") Then TemplateConnection.MicrosoftSQLServer.Server = line.Substring(Len("DATA SOURCE="))
                                        If line.ToUpper.StartsWith("USER ID=") Then TemplateConnection.MicrosoftSQLServer.Username = line.Substring(Len("USER ID="))
                                        If line.ToUpper.StartsWith("PASSWORD=") Then TemplateConnection.MicrosoftSQLServer.Password = line.Substring(Len("PASSWORD="))
                                        ' Only an explicit "Persist Security Info=True" turns
                                        ' integrated security off; any other value turns it on. If
                                        ' the segment is missing, both security fields keep
                                        ' whatever the DataConnection already held.
                                        If line.ToUpper.StartsWith("PERSIST SECURITY INFO=") Then
                                            If line.Substring(Len("PERSIST SECURITY INFO=")).ToUpper = "TRUE" Then
                                                'persist security info is True, this indicates that we do not use NT Security
                                                TemplateConnection.MicrosoftSQLServer.UseNTSecurity = False
                                            Else
                                                TemplateConnection.MicrosoftSQLServer.UseNTSecurity = True
                                            End If

                                            ' The two authentication flags are kept as exact
                                            ' opposites.
                                            TemplateConnection.MicrosoftSQLServer.UseUsernameAndPassword = Not TemplateConnection.MicrosoftSQLServer.UseNTSecurity
                                        End If

                                        If line.ToUpper.StartsWith("INITIAL CATALOG=") Then TemplateConnection.MicrosoftSQLServer.Database = line.Substring(Len("INITIAL CATALOG="))

                                    Next
                                End If

                                ' The query copies every server setting from the template, whether
                                ' the template was just built or reused.
                                newCon.Type = enumConnectionTypes.MicrosoftSQLServer
                                newCon.Name = LinesFound(1)
                                newCon.MicrosoftSQLServer.Server = TemplateConnection.MicrosoftSQLServer.Server
                                newCon.MicrosoftSQLServer.Username = TemplateConnection.MicrosoftSQLServer.Username
                                newCon.MicrosoftSQLServer.Password = TemplateConnection.MicrosoftSQLServer.Password
                                newCon.MicrosoftSQLServer.Database = TemplateConnection.MicrosoftSQLServer.Database
                                newCon.MicrosoftSQLServer.UseNTSecurity = TemplateConnection.MicrosoftSQLServer.UseNTSecurity
                                newCon.MicrosoftSQLServer.UseUsernameAndPassword = TemplateConnection.MicrosoftSQLServer.UseUsernameAndPassword

                                newCon.MicrosoftSQLServer.TableDirect = True
                                If LinesFound(3).ToUpper.StartsWith("SELECT ") Then newCon.MicrosoftSQLServer.TableDirect = False
                                If LinesFound(3).ToUpper.StartsWith("EXEC ") Then newCon.MicrosoftSQLServer.TableDirect = False
                                If LinesFound(3).ToUpper.StartsWith("EXECUTE ") Then newCon.MicrosoftSQLServer.TableDirect = False
                                newCon.MicrosoftSQLServer.SQL = LinesFound(3)

                                ' Converts milliseconds to seconds, as in the Access branch.
                                newCon.MicrosoftSQLServer.RefreshRate = CDbl(LinesFound(5)) / 1000
                                If PredefinedConnectionFound Then DataConnections.Add(TemplateConnection)
                                DataConnections.Add(newCon)

                                ConnectionNumberPointer.Add(Format(CInt(ConnectionNumberFound), "00000"), newCon.ID)

                            ' ODBC: segments are split with FullSplit instead of String.Split, so
                            ' a semicolon inside a double-quoted value does not end the segment.
                            Case "MSDASQL", "MSDASQL.1"
                                'this is an ODBC connection
                                If PredefinedConnectionFound Then
                                    ' As with SQL Server, the template name is the Data Source
                                    ' value that the reuse search compares against.
                                    TemplateConnection.Type = enumConnectionTypes.ODBC
                                    TemplateConnection.Name = ServerNameOrStream
                                    '"Server Name", "Database Name", "User", "Password"

                                    For Each line In FullSplit(GeneratedConnection, ";", """", True)
                                        ' Only server, user and password are taken from the
                                        ' string; other segments are ignored.
                                        If line.ToUpper.StartsWith("DATA SOURCE=") Then TemplateConnection.ODBC.Server = line.Substring(Len("DATA SOURCE="))
                                        If line.ToUpper.StartsWith("USER ID=") Then TemplateConnection.ODBC.Username = line.Substring(Len("USER ID="))
                                        ' Example: the segment Password="a;b" stays whole because
                                        ' of the quote-aware split. The value "a;b" keeps its
                                        ' quotes until the two Substring calls below remove the
                                        ' first and last character.
                                        If line.ToUpper.StartsWith("PASSWORD=") Then
                                            TemplateConnection.ODBC.Password = line.Substring(Len("PASSWORD="))
                                            ' Both ends have to be quotes before anything is
                                            ' stripped; a value quoted on one side only is kept as
                                            ' it is.
                                            If TemplateConnection.ODBC.Password.StartsWith("""") And TemplateConnection.ODBC.Password.EndsWith("""") Then
                                                TemplateConnection.ODBC.Password = TemplateConnection.ODBC.Password.Substring(1)
                                                TemplateConnection.ODBC.Password = TemplateConnection.ODBC.Password.Substring(0, TemplateConnection.ODBC.Password.Length - 1)
                                            End If
                                        End If
                                    Next

                                End If

                                ' The ODBC query copies only server, user and password from the
                                ' template.
                                newCon.Type = enumConnectionTypes.ODBC
                                newCon.Name = LinesFound(1)
                                newCon.ODBC.Server = TemplateConnection.ODBC.Server
                                newCon.ODBC.Username = TemplateConnection.ODBC.Username
                                newCon.ODBC.Password = TemplateConnection.ODBC.Password

                                newCon.ODBC.TableDirect = False
                                newCon.ODBC.SQL = LinesFound(3)

                                ' Converts milliseconds to seconds, as in the other ADO branches.
                                newCon.ODBC.RefreshRate = CDbl(LinesFound(5)) / 1000
                                If PredefinedConnectionFound Then DataConnections.Add(TemplateConnection)
                                DataConnections.Add(newCon)

                                ConnectionNumberPointer.Add(Format(CInt(ConnectionNumberFound), "00000"), newCon.ID)

                        End Select

                    Case 2

                        'it's an Excel file
                        'name, filename, sheet, firstrownames, range, refreshrate

                        Dim PredefinedConnectionFound As Boolean = False
                        ' These two names are declared again in this Case block because they are
                        ' local to it and separate from the ADO branch's variables.
                        Dim TemplateConnection As DataConnection = Nothing

                        'now, look through the list of pre-defined connections to see if we have already one that fits
                        For Each Con As DataConnection In DataConnections
                            ' A workbook template is matched by file name, ignoring case, so
                            ' several old connections to the same workbook share one template.
                            If Con.Level = enumConnectionLevel.Connection AndAlso Con.Type = enumConnectionTypes.Excel AndAlso Con.Name.ToUpper = LinesFound(2).ToUpper Then
                                TemplateConnection = Con
                                Exit For
                            End If
                        Next

                        If (TemplateConnection Is Nothing) Then
                            'Template Connection was not found in previous assigned connections so we need to create a new connection
                            conID += 1

                            ' A new template is named after the workbook file, which is the key
                            ' the search above uses.
                            TemplateConnection = New DataConnection(_Presentation, conID, "", enumConnectionLevel.Connection, -1)
                            PredefinedConnectionFound = True
                            With TemplateConnection
                                .Type = enumConnectionTypes.Excel

                                ' Name and Filename both hold the file path.
                                .Name = LinesFound(2)
                                .Excel.Filename = LinesFound(2)

                            End With
                        End If

                        ' The query ID is always allocated after any new template ID, so a
                        ' template's ID is lower than that of its first query.
                        conID += 1
                        ' Parented to the template's ID, the same way as the ADO queries.
                        Dim newCon As New DataConnection(_Presentation, conID, "", enumConnectionLevel.Query, TemplateConnection.ID)
                        With newCon
                            .Type = enumConnectionTypes.Excel

                            .Name = LinesFound(1)
                            .Excel.Filename = TemplateConnection.Excel.Filename

                            ' Sheet names stored by the old format may carry quotes and "$", which
                            ' are stripped next.
                            .Excel.Sheet = LinesFound(3)
                            'fix the sheet
                            With .Excel
                                ' Every "$" is removed, not only a trailing one. Example: "'Sales
                                ' Q1$'" becomes "'Sales Q1'" here, and then "Sales Q1" after the
                                ' two quote checks.
                                If .Sheet.Contains("$") Then .Sheet = .Sheet.Replace("$", "")
                                ' Removes one leading single quote, if there is one.
                                If .Sheet.StartsWith("'") Then .Sheet = .Sheet.Substring(1, .Sheet.Length - 1)
                                If .Sheet.EndsWith("'") Then .Sheet = .Sheet.Substring(0, .Sheet.Length - 1)
                            End With

                            .Excel.FirstRowFieldNames = LinesFound(4)
                            .Excel.Range = LinesFound(5)
                            .Excel.RefreshRate = 5
                        End With
                        ' The template is added before the query, as in the ADO branches.
                        If PredefinedConnectionFound Then DataConnections.Add(TemplateConnection)
                        DataConnections.Add(newCon)

                        ' Maps the old number to the Excel query's ID, so shapes that used it bind
                        ' to the query.
                        ConnectionNumberPointer.Add(Format(CInt(ConnectionNumberFound), "00000"), newCon.ID)

                End Select

            End If
        Next

        ' The list is handed over only after every connection tag has been processed; steps 2 and
        ' 3 use only the IDs in the map.
        Presentation.DataConnections = DataConnections

        'step 2. fix scroll info
        For Each Slide As PowerPoint.Slide In _Presentation.Slides
            ' A Slide wrapper for each slide, which receives the converted scroll settings below.
            Dim NewsSlide As New Slide(_Presentation, Slide.SlideIndex, "")

            ' Collects the converted scroll settings for this slide; they are assigned to the
            ' wrapper only if there is at least one.
            Dim NewSlideDataConnections As New System.Collections.Generic.List(Of SlideDataConnection)
            For j = 1 To Slide.Tags.Count
                Dim StoredName = Slide.Tags.Name(j)
                Dim StoredValue = Slide.Tags.Value(j)

                ' Value lines: 0 is the enabled flag, 1 the step, 2 the time in milliseconds, and
                ' optionally 3 is the master flag and 4 the page count. The number after the
                ' prefix is an old connection number.
                If StoredName.StartsWith("TAKE-OFF SCROLLSTEP") Then

                    'Debug Text message
                    LogMessageToFile("Scrolling info found: " & StoredName & " | " & StoredValue)

                    ' This suffix has to match a "TAKE-OFF CONNECTION" number converted in step 1,
                    ' because it is looked up in the map below.
                    Dim ConnectionNumberFound = StoredName.Replace("TAKE-OFF SCROLLSTEP", "")
                    ' The scroll settings are line-feed-separated, the same layout as the
                    ' connection tags.
                    Dim LinesFound() As String = StoredValue.Split(vbLf)
                    ' The text is converted to Boolean, so it has to read as True/False or as a
                    ' number; anything else raises a conversion error.
                    Dim ScrollEnabled As Boolean = LinesFound(0)

                    ' Disabled entries are dropped completely, so no SlideDataConnection is
                    ' created for them.
                    If ScrollEnabled Then
                        'time to convert

                        Dim ScrollStep = CInt(LinesFound(1))
                        ' Both the step and the time must be integers.
                        Dim ScrollTime = CInt(LinesFound(2))
                        Dim MasterScroll As Boolean = False
                        Dim ScrollOverPages = 1

                        If LinesFound.GetUpperBound(0) > 2 Then
                            Select Case LinesFound(3).ToUpper
                                Case "TRUE"
                                    MasterScroll = True
                                Case "FALSE"
                                    MasterScroll = False
                            End Select
                        End If

                        ' An upper bound above 3 means a fifth line exists. Without it, scrolling
                        ' covers 1 page.
                        If LinesFound.GetUpperBound(0) > 3 Then
                            ScrollOverPages = CInt(LinesFound(4))
                        End If

                        ' The old number is padded to five digits to form the key. SortedList
                        ' returns Nothing for a key that is not there.
                        Dim sdc As New SlideDataConnection(Slide, ConnectionNumberPointer.Item(Format(CInt(ConnectionNumberFound), "00000")))

                        With sdc
                            .ScrollEnabled = ScrollEnabled
                            .ScrollStep = ScrollStep
                            ' Here "/" divides as floating point, so 2500 ms becomes 2.5 seconds.
                            .ScrollTime = ScrollTime / 1000
                            .MasterScroll = MasterScroll
                            .ScrollOverPages = ScrollOverPages
                            .AdvanceSlideAfter = True
                            .AdvanceSlideOnMouseClick = False
                            ' The settings are written back to the slide through WriteTag before
                            ' the list is assigned to the slide wrapper.
                            .WriteTag()
                        End With
                        NewSlideDataConnections.Add(sdc)

                    End If
                End If
            Next

            ' Slides with no enabled scroll tag are left unchanged.
            If NewSlideDataConnections.Count > 0 Then
                NewsSlide.SlideDataConnections = NewSlideDataConnections
            End If
        Next


        'step 3. fix all shapes
        For Each s As PowerPoint.Slide In _Presentation.Slides
            ' Each slide is logged so that the log shows which slide was being processed if
            ' something fails.
            LogMessageToFile("Processing shapes of slide " & s.SlideIndex)

            ' The shape kind comes from one tag, and the shape's other tags are then read again
            ' inside the branch for that kind.
            For Each sh As PowerPoint.Shape In s.Shapes
                ' If a shape has no type tag it keeps 0, which matches no case below, and the
                ' shape is skipped.
                Dim TypeFound As Integer = 0
                ' Stops at the first "TAKE-OFF COLUMN TYPE" tag; other tags are handled later.
                For j = 1 To sh.Tags.Count
                    Dim StoredName = sh.Tags.Name(j)
                    Dim StoredValue = sh.Tags.Value(j)
                    If StoredName.StartsWith("TAKE-OFF ") Then
                        Select Case StoredName
                            Case "TAKE-OFF COLUMN TYPE"
                                ' Assigning the tag text to an Integer converts it, so the value
                                ' must be numeric.
                                TypeFound = StoredValue
                                Exit For
                        End Select
                    End If
                Next

                ' 1 is a clock, 2 a data text, 3 an image, 4 a chart and 5 a table. Any other
                ' value leaves the shape unconverted.
                Select Case TypeFound
                    Case 1 'clock
                        ' The clock has no data connection; only the date/time format is carried
                        ' over.
                        Dim NewClock As New Clock(_Presentation, sh, "")
                        For j = 1 To sh.Tags.Count
                            Dim StoredName = sh.Tags.Name(j)
                            Dim StoredValue = sh.Tags.Value(j)
                            If StoredName.StartsWith("TAKE-OFF ") Then
                                Select Case StoredName
                                    Case "TAKE-OFF COLUMN DATE FORMAT"
                                        ' Each known format name becomes a two-character code,
                                        ' ignoring case. For a name not listed here, FormatCode is
                                        ' not set.
                                        Select Case StoredValue.ToUpper
                                            Case "GENERAL DATE"
                                                NewClock.FormatCode = "08"
                                            Case "LONG DATE"
                                                NewClock.FormatCode = "02"
                                            Case "SHORT DATE"
                                                NewClock.FormatCode = "01"
                                            Case "LONG TIME"
                                                NewClock.FormatCode = "04"
                                            Case "SHORT TIME"
                                                NewClock.FormatCode = "03"
                                        End Select
                                End Select

                            End If
                        Next

                    ' A text shape is bound to a connection, a column and a row, and can also take
                    ' a cell format.
                    Case 2 'Data String
                        Dim newtextbox As New Textbox(_Presentation, sh, "")

                        For j = 1 To sh.Tags.Count
                            Dim StoredName = sh.Tags.Name(j)
                            Dim StoredValue = sh.Tags.Value(j)
                            If StoredName.StartsWith("TAKE-OFF ") Then
                                Select Case StoredName
                                    Case "TAKE-OFF COLUMN TAG"
                                        ' Example: the value "7" becomes "00007", which is the key
                                        ' step 1 stored for "TAKE-OFF CONNECTION7".
                                        StoredValue = Format(CInt(StoredValue), "00000")
                                        ' If the old number was never converted in step 1, the map
                                        ' lookup returns Nothing.
                                        newtextbox.DataConnectionID = ConnectionNumberPointer.Item(StoredValue)
                                    Case "TAKE-OFF COLUMN COLUMNNAME"
                                        newtextbox.Column = StoredValue
                                    Case "TAKE-OFF COLUMN ROW"
                                        newtextbox.RowNumber = CDbl(StoredValue)
                                    Case "TAKE-OFF FORMAT"
                                        ' An error anywhere in parsing this tag, such as a missing
                                        ' line or a non-numeric field, skips both the assignment
                                        ' and WriteTag for this tag. The loop then goes on with
                                        ' the next tag.
                                        Try

                                            ' The format starts as General, so any format type not
                                            ' handled below ends up as General.
                                            Dim cs As New Formatting.CellFormatting
                                            cs.Type = Formatting.enumCellFormatType.General
                                            Dim setupstring() As String = StoredValue.Split(vbLf)
                                            '0 - Format Type
                                            '1 - Number: Number of decimal places
                                            '   Currency: Number of Decimal Places
                                            '   Percentage:  Number of Decimal Places
                                            '2 - Number: Number of decimal places
                                            '   Currency: Culture
                                            '   Date: Default Long, Default Short, Long Time, Short Time

                                            Select Case setupstring(0)
                                                Case 0
                                                    'general
                                                    cs.Type = Formatting.enumCellFormatType.General
                                                Case 1
                                                    'number
                                                    cs.Type = Formatting.enumCellFormatType.Number
                                                    cs.CellFormattingNumber.DecimalPlaces = CInt(setupstring(1))
                                                    ' CBool reads both True/False and numeric text,
                                                    ' where any nonzero number means True.
                                                    cs.CellFormattingNumber.Use1000Separator = CBool(setupstring(2))
                                                Case 2
                                                    'currency
                                                    cs.Type = Formatting.enumCellFormatType.Currency
                                                    cs.CellFormattingCurrency.DecimalPlaces = CInt(setupstring(1))
                                                    cs.CellFormattingCurrency.SymbolCulture = setupstring(2)
                                                ' The date kinds 3, 4 and 6 set nothing, so the
                                                ' format stays General.
                                                Case 3, 4
                                                    'date, with custom code...
                                                Case 5
                                                    'percentage
                                                    cs.Type = Formatting.enumCellFormatType.Percentage
                                                    cs.CellFormattingPercentage.DecimalPlaces = CInt(setupstring(1))
                                                Case 6
                                                    'date
                                            End Select
                                            ' The format is assigned before WriteTag is called on
                                            ' it, so WriteTag writes the settings parsed above.
                                            newtextbox.Formatting = cs
                                            newtextbox.Formatting.WriteTag()

                                        Catch ex As Exception

                                        End Try

                                End Select
                            End If
                        Next

                    ' An image shape is converted only when it is a linked picture; any other
                    ' shape with type 3 is skipped.
                    Case 3 'Image

                        'make sure it's an image shape
                        If sh.Type = MsoShapeType.msoLinkedPicture Then
                            ' A linked picture is bound to a connection, a column and a row, plus
                            ' optional folder and extension values.
                            Dim NewImage As New Image(_Presentation, sh, "")

                            For j = 1 To sh.Tags.Count
                                Dim StoredName = sh.Tags.Name(j)
                                Dim StoredValue = sh.Tags.Value(j)
                                If StoredName.StartsWith("TAKE-OFF ") Then
                                    Select Case StoredName
                                        Case "TAKE-OFF COLUMN TAG"
                                            ' The old number is padded to five digits, the same
                                            ' way as for text shapes.
                                            StoredValue = Format(CInt(StoredValue), "00000")
                                            NewImage.DataConnectionID = ConnectionNumberPointer.Item(StoredValue)
                                        Case "TAKE-OFF COLUMN OBJECT FOLDER"
                                            NewImage.ImageColumnContainsFolder = StoredValue
                                        ' The tag name is matched exactly as it is stored,
                                        ' spelling included.
                                        Case "TAKE-OFF COLUMN OBJECT EXTESION"
                                            NewImage.ImageColumnContainsExtension = StoredValue
                                        Case "TAKE-OFF COLUMN COLUMNNAME"
                                            NewImage.Column = StoredValue
                                        Case "TAKE-OFF COLUMN ROW"
                                            NewImage.RowNumber = CDbl(StoredValue)
                                    End Select
                                End If
                            Next

                            ' Which of the folder and extension values are set decides
                            ' ImageColumnContains: both gives FolderFilenameExtension, folder only
                            ' gives FilenameExtension, extension only gives FolderFilename, and
                            ' neither gives FolderFilenameExtension. Len of Nothing is 0, so a
                            ' missing tag counts as empty.
                            If Len(NewImage.ImageColumnContainsFolder) > 0 And Len(NewImage.ImageColumnContainsExtension) > 0 Then
                                NewImage.ImageColumnContains = Image.enumImageColumnContains.FolderFilenameExtension
                            ElseIf Len(NewImage.ImageColumnContainsFolder) > 0 And Len(NewImage.ImageColumnContainsExtension) = 0 Then
                                NewImage.ImageColumnContains = Image.enumImageColumnContains.FilenameExtension
                            ElseIf Len(NewImage.ImageColumnContainsFolder) = 0 And Len(NewImage.ImageColumnContainsExtension) > 0 Then
                                NewImage.ImageColumnContains = Image.enumImageColumnContains.FolderFilename
                            Else
                                NewImage.ImageColumnContains = Image.enumImageColumnContains.FolderFilenameExtension
                            End If

                        End If

                    ' Only shapes that hold a native chart are converted. Any other shape tagged
                    ' as a graph adds a line to the report shown at the end.
                    Case 4 'Graph
                        'Format Changed between 11 and 12. 

                        If sh.HasChart Then
                            ' A native chart is bound to a connection, and its row and column
                            ' settings get defaults before the tags are read.
                            Dim NewChart As New Chart(_Presentation, sh, "")

                            ' Rows and columns start at 1 and row adjustment is off. Only the
                            ' column-name and column-expansion tags are read from the old tags.
                            NewChart.StartFillingRowsAt = 1
                            NewChart.StartFillingColumnsAt = 1
                            NewChart.AdjustNumberOfRows = False
                            'NOTE: AdjustNumberOfColumns can not exist with this shape in PowerPoint 2007 so we don't modify it

                            For j = 1 To sh.Tags.Count
                                Dim StoredName = sh.Tags.Name(j)
                                Dim StoredValue = sh.Tags.Value(j)
                                If StoredName.StartsWith("TAKE-OFF ") Then
                                    Select Case StoredName
                                        Case "TAKE-OFF COLUMN TAG"
                                            StoredValue = Format(CInt(StoredValue), "00000")
                                            NewChart.DataConnectionID = ConnectionNumberPointer.Item(StoredValue)
                                        Case "TAKE-OFF COPYFIELDNAMES"
                                            NewChart.CopyColumnNameInFirstRow = StoredValue
                                        Case "TAKE-OFF EXPANDCOLUMNS"
                                            NewChart.AdjustNumberOfColumns = StoredValue

                                    End Select
                                End If
                            Next

                        Else
                            ' Names the shape and the slide number so the user can find the chart
                            ' that needs setting up again.
                            Dim strMessage As String = "Graph (Microsoft Graph)" & sh.Name & " of slide " & s.SlideIndex & " could not be upgraded to the new graph object. Please set its properties again on a new Microsoft PowerPoint chart. "
                            ' Messages are joined with one newline each; this string also decides
                            ' which kind of notice is shown at the end.
                            If ExtendedPresentationInfo.Length = 0 Then
                                ExtendedPresentationInfo = strMessage
                            Else
                                ExtendedPresentationInfo &= vbNewLine & strMessage
                            End If
                        End If


                    ' A table is bound to a connection, and its fill start and expansion settings
                    ' all come from its tags.
                    Case 5 'Table

                        ' Table settings not present among the tags are not set here.
                        Dim NewTable As New Table(_Presentation, sh, "")

                        For j = 1 To sh.Tags.Count
                            Dim StoredName = sh.Tags.Name(j)
                            Dim StoredValue = sh.Tags.Value(j)
                            If StoredName.StartsWith("TAKE-OFF ") Then
                                Select Case StoredName
                                    Case "TAKE-OFF COLUMN TAG"
                                        StoredValue = Format(CInt(StoredValue), "00000")
                                        NewTable.DataConnectionID = ConnectionNumberPointer.Item(StoredValue)
                                    Case "TAKE-OFF COPYFIELDNAMES"
                                        NewTable.CopyColumnNameInFirstRow = StoredValue
                                    ' The start row and column must be numeric text, because of
                                    ' CDbl.
                                    Case "TAKE-OFF STARTFILLINGROWAT"
                                        NewTable.StartFillingRowsAt = CDbl(StoredValue)
                                    Case "TAKE-OFF STARTFILLINGCOLUMNAT"
                                        NewTable.StartFillingColumnsAt = CDbl(StoredValue)
                                    Case "TAKE-OFF EXPANDROWS"
                                        NewTable.AdjustNumberOfRows = StoredValue
                                    Case "TAKE-OFF EXPANDCOLUMNS"
                                        NewTable.AdjustNumberOfColumns = StoredValue

                                End Select
                            End If
                        Next

                End Select
            Next
        Next


        'notify user that presentation has been upgraded
        Dim strUpgraded As String = "This presentation is now upgraded to the new DataPoint functionality. "

        ' With no chart problems only the short notice is shown. Otherwise the chart messages come
        ' first, followed by a blank line and the notice.
        If ExtendedPresentationInfo.Length = 0 Then
            'if no extended presentation info has been launched
            ExtendedPresentationInfo = strUpgraded
            ' A flag decides whether the user sees a dialog or the text only goes to the log.
            If _ProductCapabilities_ShowMessageBox Then

                MsgBox(ExtendedPresentationInfo, MsgBoxStyle.Information, "DataPoint Standard")
            Else
                LogMessageToFile(ExtendedPresentationInfo)
            End If
        Else
            ' The accumulated messages can be long, so they are shown in a LargeMessageBox rather
            ' than MsgBox.
            ExtendedPresentationInfo &= vbNewLine & vbNewLine & strUpgraded
            If _ProductCapabilities_ShowMessageBox Then
                ' ShowDialog is modal, so the cleanup below runs only after the user closes the
                ' dialog.
                Dim lmsb As New LargeMessageBox
                lmsb.Message("DataPoint", ExtendedPresentationInfo)
                lmsb.ShowDialog()
            Else
                LogMessageToFile(ExtendedPresentationInfo)
            End If
        End If


        'delete any leftover TAKE-OFF tag
        Dim TakeOffTag As String
        ' Deleting a tag shifts the indexes of the tags after it, so the loop counts down and
        ' deletes by name. That keeps the indexes still to be visited valid.
        For i = _Presentation.Tags.Count To 1 Step -1
            TakeOffTag = _Presentation.Tags.Name(i)
            ' Removes the PRODUCTNAME marker along with every other "TAKE-OFF " tag, so
            ' UpgradingNeeded returns False afterwards.
            If TakeOffTag.StartsWith("TAKE-OFF ") Then _Presentation.Tags.Delete(TakeOffTag)
        Next
        ' Tags on the slide master's shapes are cleared as well.
        If _Presentation.SlideMaster IsNot Nothing Then
            ' Each master shape's tags are read with the same downward loop used for the
            ' presentation tags.
            For Each s As PowerPoint.Shape In _Presentation.SlideMaster.Shapes
                ' Counts down for the same index-shifting reason as above.
                For i = s.Tags.Count To 1 Step -1
                    TakeOffTag = s.Tags.Name(i)
                    If TakeOffTag.StartsWith("TAKE-OFF ") Then s.Tags.Delete(TakeOffTag)
                Next
            Next
        End If
        ' Slide tags and then each slide's shape tags are cleared, counting down in the same way.
        For Each Sl As PowerPoint.Slide In _Presentation.Slides
            For i = Sl.Tags.Count To 1 Step -1
                TakeOffTag = Sl.Tags.Name(i)
                If TakeOffTag.StartsWith("TAKE-OFF ") Then Sl.Tags.Delete(TakeOffTag)
            Next

            ' Shape tags here are deleted only after step 3 has finished reading them.
            For Each sh As PowerPoint.Shape In Sl.Shapes
                For i = sh.Tags.Count To 1 Step -1
                    TakeOffTag = sh.Tags.Name(i)
                    If TakeOffTag.StartsWith("TAKE-OFF ") Then sh.Tags.Delete(TakeOffTag)
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Splits a string on a delimiter, except inside qualifier-enclosed spans; the qualifier
    ''' characters stay in the tokens. Example: A=1;Pwd="x;y";B=2 split on ";" with a double-quote
    ''' qualifier gives A=1, then Pwd="x;y", then B=2. A trailing delimiter adds no empty last
    ''' token, a leading delimiter gives an empty first token, and an empty string returns a
    ''' zero-length array.
    ''' </summary>
    Public Function FullSplit(ByVal expression As String, ByVal delimiter As String, ByVal qualifier As String, ByVal ignoreCase As Boolean) As String()

        ' True between an opening qualifier and its closing one; delimiters are ignored while it
        ' is set.
        Dim bInString As Boolean = False

        ' Start index of the token currently being built.
        Dim pos As Integer = 0
        ' An ArrayList is used because the number of tokens is not known until the scan ends.
        Dim tokens As New ArrayList()

        'Scan the expression a single character at a time.
        For i As Integer = 0 To expression.Length - 1

            'If this is a qualifier, then toggle the inString value.
            If qualifier IsNot Nothing AndAlso String.Compare(expression.Substring(i, qualifier.Length), qualifier, ignoreCase) = 0 Then
                ' Each qualifier occurrence toggles the state, so an unmatched opening qualifier
                ' makes the rest of the string one token.
                bInString = Not bInString

                'Otherwise, see if this is a delimiter.
            ElseIf Not bInString AndAlso delimiter IsNot Nothing AndAlso String.Compare(expression.Substring(i, delimiter.Length), delimiter, ignoreCase) = 0 Then

                'If it is, then create a new token.
                tokens.Add(expression.Substring(pos, i - pos))
                ' The next token starts one character after the delimiter, which assumes the
                ' delimiter is one character long, like the ";" used above.
                pos = i + 1
            End If
        Next

        'Make sure to add the token at the current position, in case there is no
        'trailing delimiter.
        If pos < expression.Length Then tokens.Add(expression.Substring(pos, expression.Length - pos))

        'Dump the tokens to a string array.
        Dim stringArray(tokens.Count - 1) As String
        ' With no tokens the array bound is -1, which gives a zero-length array.
        tokens.CopyTo(stringArray)

        ' The tokens are not trimmed, so any spaces around a segment stay in it.
        Return stringArray
    End Function

End Class
End Namespace
