''' <summary>
''' Lets the user find and replace a piece of text across the string settings of a list of data
''' connections, then reports how many occurrences were replaced. The caller fills DataConnections
''' before the form is used. On load, the find and replace boxes are filled from values kept outside
''' the class, and on closing they are written back, so the next opening starts with them. The
''' Replace button checks for a non-empty find text and calls ReplaceStrings, which walks each
''' connection, picks its type-specific settings by Type and passes every listed field through
''' ReplaceText. ReplaceText counts occurrences with InstanceCount before replacing them and adds
''' that count to _ReplacementCount, the running total that ReplaceStrings returns and Replacements
''' exposes afterwards.
''' </summary>
Public Class ReplaceConnection

    ''' <summary>
    ''' Connections to edit, set by the caller through DataConnections; when it is Nothing,
    ''' ReplaceStrings changes nothing.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    ''' <summary>
    ''' Running total of occurrences for the current ReplaceStrings call: reset there, increased by
    ''' ReplaceText for each field, returned by ReplaceStrings and readable later through
    ''' Replacements.
    ''' </summary>
    Private _ReplacementCount As Integer

    ''' <summary>
    ''' Must be assigned before the Replace button is used; the getter hands back the list object
    ''' held in the field, so the caller reads the same list it assigned.
    ''' </summary>
    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of occurrences of find that were replaced across all connections.
    ''' ReplaceBy may be empty, which removes each occurrence. Matching is case-sensitive, because
    ''' ReplaceText relies on the default binary comparison of Split and Replace.
    ''' </summary>
    Private Function ReplaceStrings(ByVal find As String, ByVal ReplaceBy As String) As Integer
        ' If any field assignment throws, the message box below is shown and fields already
        ' processed keep their new values. The function then returns 0, because no Return runs on
        ' that path, while _ReplacementCount still holds the partial total.
        Try
            ' The count is reset only inside this check, so with a Nothing list the value left
            ' over from an earlier call is returned.
            If _DataConnections IsNot Nothing Then
                ' Used when counting the instances replaced
                _ReplacementCount = 0
                ' Loop through all connections
                For Each dc As DataServer.DataConnection In _DataConnections
                    ' Each connection carries one settings object per source type, and Type picks
                    ' which one holds this connection's values. Types without a Case below are
                    ' left unchanged and add nothing to the count.
                    With dc
                        ' Replace items by DS
                        Select Case .Type
                            ' Every case follows the same pattern: each listed string setting of
                            ' that source is read, passed through ReplaceText and written back.
                            ' This includes the query name, sort columns, sort directions and
                            ' filter. So finding 'Price' and replacing it with 'UnitPrice' also
                            ' updates SortColumn1 and FilterString when they mention it. Because
                            ' matching is by substring, the same run also turns 'PriceList' into
                            ' 'UnitPriceList'.
                            Case enumConnectionTypes.DynamicLikes
                                With .DynamicLikes
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .FacebookURL = ReplaceText(.FacebookURL, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    ' Credentials are passed through as well, so a find text
                                    ' occurring inside a password is replaced and counted like any
                                    ' other field.
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    ' Sort directions are ordinary strings here; a short find text
                                    ' that happens to occur in them is replaced too, since
                                    ' matching is by substring and not by whole field.
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Only the fields written out in a case are searched; a field added to
                            ' one of these settings objects is skipped until a line for it is
                            ' added to its case.
                            Case enumConnectionTypes.DynamicNews
                                With .DynamicNews
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .RSSFeed = ReplaceText(.RSSFeed, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Each case writes only to the settings object its Type selects; the
                            ' connection's other settings objects keep any text that matches.
                            Case enumConnectionTypes.DynamicWeather
                                With .DynamicWeather
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .WeatherLocation = ReplaceText(.WeatherLocation, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Latitude and Longitude go through ReplaceText like the text fields,
                            ' so part of a coordinate can match a find text and be replaced.
                            Case enumConnectionTypes.DynamicWeatherForecastIO
                                With .DynamicWeatherForecastIO
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .APIKey = ReplaceText(.APIKey, find, ReplaceBy)
                                    .Latitude = ReplaceText(.Latitude, find, ReplaceBy)
                                    .Longitude = ReplaceText(.Longitude, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' This source has no proxy fields, so only the file location, sheet,
                            ' range and the shared query, sort and filter fields are searched.
                            Case enumConnectionTypes.Excel
                                With .Excel
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Filename = ReplaceText(.Filename, find, ReplaceBy)
                                    .Sheet = ReplaceText(.Sheet, find, ReplaceBy)
                                    .Range = ReplaceText(.Range, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            Case enumConnectionTypes.GoogleCalendar
                                With .GoogleCalendar
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Calendar = ReplaceText(.Calendar, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Sheet and Range are searched as plain text, so a find text such as
                            ' 'A1' also matches inside 'A10' or 'BA1' and is replaced there.
                            Case enumConnectionTypes.GoogleSheets
                                With .GoogleSheets
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .SpreadSheet = ReplaceText(.SpreadSheet, find, ReplaceBy)
                                    .Sheet = ReplaceText(.Sheet, find, ReplaceBy)
                                    .Range = ReplaceText(.Range, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Header names and values are searched as three separate pairs;
                            ' replacing text in a name does not touch its paired value unless the
                            ' find text occurs there too.
                            Case enumConnectionTypes.JSONFile
                                With .JSONFile
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Filename = ReplaceText(.Filename, find, ReplaceBy)
                                    .PostData = ReplaceText(.PostData, find, ReplaceBy)
                                    .Header1Name = ReplaceText(.Header1Name, find, ReplaceBy)
                                    .Header1Value = ReplaceText(.Header1Value, find, ReplaceBy)
                                    .Header2Name = ReplaceText(.Header2Name, find, ReplaceBy)
                                    .Header2Value = ReplaceText(.Header2Value, find, ReplaceBy)
                                    .Header3Name = ReplaceText(.Header3Name, find, ReplaceBy)
                                    .Header3Value = ReplaceText(.Header3Value, find, ReplaceBy)
                                    .DataTable = ReplaceText(.DataTable, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' WorkgroupFile is searched alongside File. So finding 'C:\Old' and
                            ' replacing it with 'D:\New' moves both paths in one pass and adds two
                            ' to the count when each contains it once.
                            Case enumConnectionTypes.MicrosoftAccess
                                With .MicrosoftAccess
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .File = ReplaceText(.File, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .WorkgroupFile = ReplaceText(.WorkgroupFile, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' List and Server are searched separately from the query; a find text
                            ' in the Server value is counted once per occurrence in that field
                            ' alone.
                            Case enumConnectionTypes.MicrosoftSharePoint
                                With .MicrosoftSharePoint
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Server = ReplaceText(.Server, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .List = ReplaceText(.List, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' For database sources, the SQL text is searched together with the
                            ' server and database names, so a renamed table or database in a query
                            ' is updated in the same pass as its connection details.
                            Case enumConnectionTypes.MicrosoftSQLServer
                                With .MicrosoftSQLServer
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Server = ReplaceText(.Server, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .Database = ReplaceText(.Database, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' A find text present in Server, Database and SQL, such as a database
                            ' name used in both the Database field and the query, is replaced in
                            ' each and counted once per occurrence in every field.
                            Case enumConnectionTypes.MySQL
                                With .MySQL
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Server = ReplaceText(.Server, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .Database = ReplaceText(.Database, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' URI and DataTable are searched separately; a find text present in
                            ' both adds one to the count for each occurrence in each field.
                            Case enumConnectionTypes.oData
                                With .oData
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .URI = ReplaceText(.URI, find, ReplaceBy)
                                    .DataTable = ReplaceText(.DataTable, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' This source has no Database field here; a database name written
                            ' inside the SQL text is still replaced there.
                            Case enumConnectionTypes.ODBC
                                With .ODBC
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Server = ReplaceText(.Server, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Provider is the only connection setting searched besides SQL for
                            ' this source.
                            Case enumConnectionTypes.OLEDB
                                With .OLEDB
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Provider = ReplaceText(.Provider, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' DataSource takes the place of the Server field of the other database
                            ' cases and is searched the same way.
                            Case enumConnectionTypes.Oracle
                                With .Oracle
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .DataSource = ReplaceText(.DataSource, find, ReplaceBy)
                                    .Username = ReplaceText(.Username, find, ReplaceBy)
                                    .Password = ReplaceText(.Password, find, ReplaceBy)
                                    .SQL = ReplaceText(.SQL, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' A host name present in both URL and ProxyServer is replaced in both
                            ' during the same pass and counted for each.
                            Case enumConnectionTypes.RSSFeed
                                With .RSSFeed
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .URL = ReplaceText(.URL, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Only FileName and the shared query, sort and filter fields are
                            ' searched for this source.
                            Case enumConnectionTypes.TextFile
                                With .TextFile
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .FileName = ReplaceText(.FileName, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' FromUser and SearchTerm are the only source-specific fields
                            ' searched; the rest are the shared query, sort and filter fields.
                            Case enumConnectionTypes.Twitter
                                With .Twitter
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .FromUser = ReplaceText(.FromUser, find, ReplaceBy)
                                    .SearchTerm = ReplaceText(.SearchTerm, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                            ' Same fields as the JSONFile case, without the post data and header
                            ' fields.
                            Case enumConnectionTypes.XMLFile
                                With .XMLFile
                                    .QueryName = ReplaceText(.QueryName, find, ReplaceBy)
                                    .Filename = ReplaceText(.Filename, find, ReplaceBy)
                                    .DataTable = ReplaceText(.DataTable, find, ReplaceBy)
                                    .ProxyServer = ReplaceText(.ProxyServer, find, ReplaceBy)
                                    .ProxyUsername = ReplaceText(.ProxyUsername, find, ReplaceBy)
                                    .ProxyPassword = ReplaceText(.ProxyPassword, find, ReplaceBy)
                                    .SortColumn1 = ReplaceText(.SortColumn1, find, ReplaceBy)
                                    .SortColumn2 = ReplaceText(.SortColumn2, find, ReplaceBy)
                                    .SortColumn3 = ReplaceText(.SortColumn3, find, ReplaceBy)
                                    .SortAD1 = ReplaceText(.SortAD1, find, ReplaceBy)
                                    .SortAD2 = ReplaceText(.SortAD2, find, ReplaceBy)
                                    .SortAD3 = ReplaceText(.SortAD3, find, ReplaceBy)
                                    .FilterString = ReplaceText(.FilterString, find, ReplaceBy)
                                End With
                        End Select
                    End With
                Next
            End If
            ' Total of all occurrences replaced across every connection in this call.
            Return _ReplacementCount
        Catch ex As Exception
            ' Errors are shown to the user instead of being thrown, so ButtonReplace_Click
            ' receives 0 rather than an exception.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Function

    ''' <summary>
    ''' Counting must happen on the original string before Replace runs, because afterwards the find
    ''' text may be gone, or may appear more often if ReplaceBy contains it. For example, s 'a-b-c'
    ''' with find '-' and ReplaceBy '+' adds 2 to the total and returns 'a+b+c'.
    ''' </summary>
    Private Function ReplaceText(ByVal s As String, ByVal find As String, ReplaceBy As String) As String
        ' InstanceCount and Replace both scan left to right without overlap, so the amount added
        ' here equals the number of substitutions made on the next line.
        _ReplacementCount += InstanceCount(s, find)
        Return Replace(s, find, ReplaceBy)
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences by splitting on the find text: n occurrences give n + 1
    ''' pieces, so the upper bound of the array is n. For example, 'aaa' split on 'aa' gives an
    ''' empty piece and 'a', upper bound 1, which matches Replace turning 'aaa' into 'xa' with a
    ''' single substitution.
    ''' </summary>
    Function InstanceCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long
        ' With an empty find text, Len is 0 and converts to False, so the split is skipped and the
        ' function keeps its default result of 0.
        If Len(StringToFind) Then InstanceCount = UBound(Split(StringToSearch, StringToFind))
    End Function


    ''' <summary>
    ''' Validates the input, runs the replacement and reports the total with singular or plural
    ''' wording.
    ''' </summary>
    Private Sub ButtonReplace_Click(sender As System.Object, e As System.EventArgs) Handles ButtonReplace.Click
        Try
            ' An empty find text is rejected here before any connection is touched.
            If TextBoxFindString.Text.Length = 0 Then
                MsgBox("No find text set. ", MsgBoxStyle.Information, "DataPoint Standard")
                Exit Sub
            End If
            ' ReplaceBy is not checked, so an empty replacement text deletes every occurrence of
            ' the find text.
            Dim iReplacements As Integer = ReplaceStrings(TextBoxFindString.Text, TextBoxReplaceByString.Text)
            ' Only exactly 1 gets the singular wording; 0 and every other total read as plural,
            ' e.g. '0 replacements done.'
            If iReplacements = 1 Then
                MsgBox(iReplacements & " replacement done. ", MsgBoxStyle.Information, "DataPoint Standard")
            Else
                MsgBox(iReplacements & " replacements done. ", MsgBoxStyle.Information, "DataPoint Standard")
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' Saves both texts even when no replacement was run, so the next opening of the form shows
    ''' what was last typed. Any error here is ignored and does not stop the form from closing.
    ''' </summary>
    Private Sub ReplaceConnection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ReplaceConnectionsLastFind = TextBoxFindString.Text
            ReplaceConnectionsLastReplaceBy = TextBoxReplaceByString.Text
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restores the texts saved at the last closing, so repeated find and replace runs can reuse
    ''' them; errors are ignored so the form still opens.
    ''' </summary>
    Private Sub ReplaceConnection_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            TextBoxFindString.Text = ReplaceConnectionsLastFind
            TextBoxReplaceByString.Text = ReplaceConnectionsLastReplaceBy
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Total from the most recent ReplaceStrings call, readable after the dialog closes; if that
    ''' call stopped on an error, it is the partial total reached before the error.
    ''' </summary>
    Public ReadOnly Property Replacements As Integer
        Get
            Return _ReplacementCount
        End Get
    End Property
End Class
