Namespace DataServer

    ''' <summary>
    ''' The kind of data source a connection reads. The numbers are written into presentation tags
    ''' (DataConnection.WriteTag), so each value keeps its number; new kinds go at the end. -1 means
    ''' no kind, for calls that are not tied to a connection.
    ''' </summary>
    Public Enum enumConnectionTypes
        None = -1
        Excel = 0
        MicrosoftAccess = 1
        MicrosoftSQLServer = 2
        MySQL = 3
        Oracle = 4
        ODBC = 5
        OLEDB = 6
        TextFile = 7
        XMLFile = 8
        RSSFeed = 9
        Twitter = 10
        JSONFile = 11
        oData = 12
        DynamicLikes = 13
        DynamicNews = 14
        DynamicWeather = 15
        GoogleCalendar = 16
        GoogleSheets = 17
        MicrosoftSharePoint = 18
        DynamicWeatherForecastIO = 19
        MicrosoftExchange = 20
        MicrosoftOutlook = 21
        MicrosoftYammer = 22
        DynamicNewsV2 = 23
        OPC = 24
        DataPointWeather = 25
    End Enum

    ''' <summary>
    ''' A connection (level 0) holds the server or file; a query (level 1) reads one table through
    ''' it. Stored as a number in the connection's tag.
    ''' </summary>
    Public Enum enumConnectionLevel
        Connection = 0
        Query = 1
    End Enum

End Namespace
