Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The feed and OData providers read what a small server on this machine (127.0.0.1) serves into
''' the add-in's tables; the text file provider reads a file.
''' </summary>
Public Class ProviderTests

    ''' <summary>
    ''' There are two items. The first carries every optional field the test checks: an author, a
    ''' category with a domain, escaped markup in its description, an enclosure and a
    ''' media:thumbnail. The second has only a title, link, date and enclosure, so the thumbnail
    ''' rule can be seen both applying and falling back.
    ''' </summary>
    Private Const RssFeed As String =
        "<?xml version=""1.0""?>" &
        "<rss version=""2.0"" xmlns:media=""http://search.yahoo.com/mrss/""><channel><title>News</title>" &
        "<item><title>First item</title><link>http://127.0.0.1/1</link><author>ann@example.org</author>" &
        "<category domain=""http://127.0.0.1/cat"">Local</category><description>&lt;b&gt;Bold&lt;/b&gt; text</description>" &
        "<pubDate>Mon, 14 Dec 2026 10:00:00 GMT</pubDate><enclosure url=""http://127.0.0.1/1.jpg"" type=""image/jpeg""/>" &
        "<media:thumbnail url=""http://127.0.0.1/1-thumb.jpg""/></item>" &
        "<item><title>Second item</title><link>http://127.0.0.1/2</link>" &
        "<pubDate>Sun, 13 Dec 2026 08:30:00 GMT</pubDate><enclosure url=""http://127.0.0.1/2.jpg"" type=""image/jpeg""/></item>" &
        "</channel></rss>"

    ''' <summary>
    ''' This is an Atom feed, not RSS. The first entry has an alternate link, an author name, and a
    ''' category with both a term and a label. The second entry's link has no rel attribute, so the
    ''' reader must also accept a plain link.
    ''' </summary>
    Private Const AtomFeed As String =
        "<?xml version=""1.0""?>" &
        "<feed xmlns=""http://www.w3.org/2005/Atom""><title>Log</title><id>urn:log</id><updated>2026-12-14T10:00:00Z</updated>" &
        "<entry><title>Entry one</title><id>urn:1</id><link rel=""alternate"" href=""http://127.0.0.1/e1""/>" &
        "<author><name>Bea</name></author><category term=""t1"" label=""Topic one""/>" &
        "<published>2026-12-14T10:00:00Z</published><updated>2026-12-14T10:00:00Z</updated></entry>" &
        "<entry><title>Entry two</title><id>urn:2</id><link href=""http://127.0.0.1/e2""/><updated>2026-12-12T09:00:00Z</updated></entry>" &
        "</feed>"

    ''' <summary>
    ''' This EDMX schema declares ID as Edm.Int32 and Price as Edm.Double, and exposes the entity
    ''' type as the set "Products". The test expects the table's column types to come from these
    ''' declarations.
    ''' </summary>
    Private Const ODataMetadata As String =
        "<?xml version=""1.0""?>" &
        "<edmx:Edmx Version=""1.0"" xmlns:edmx=""http://schemas.microsoft.com/ado/2007/06/edmx""><edmx:DataServices>" &
        "<Schema Namespace=""Shop"" xmlns=""http://schemas.microsoft.com/ado/2008/09/edm"">" &
        "<EntityType Name=""Product""><Key><PropertyRef Name=""ID""/></Key>" &
        "<Property Name=""ID"" Type=""Edm.Int32"" Nullable=""false""/><Property Name=""Name"" Type=""Edm.String""/>" &
        "<Property Name=""Price"" Type=""Edm.Double""/></EntityType>" &
        "<EntityContainer Name=""Store""><EntitySet Name=""Products"" EntityType=""Shop.Product""/></EntityContainer>" &
        "</Schema></edmx:DataServices></edmx:Edmx>"

    ''' <summary>
    ''' There are two entries, whose values sit inside m:properties. The second Price is marked
    ''' m:null="true", which the test expects to read as DBNull.
    ''' </summary>
    Private Const ODataProducts As String =
        "<?xml version=""1.0""?>" &
        "<feed xmlns=""http://www.w3.org/2005/Atom"" xmlns:m=""http://schemas.microsoft.com/ado/2007/08/dataservices/metadata"" " &
        "xmlns:d=""http://schemas.microsoft.com/ado/2007/08/dataservices""><title>Products</title>" &
        "<entry><content type=""application/xml""><m:properties><d:ID m:type=""Edm.Int32"">1</d:ID><d:Name>Bread</d:Name>" &
        "<d:Price m:type=""Edm.Double"">2.5</d:Price></m:properties></content></entry>" &
        "<entry><content type=""application/xml""><m:properties><d:ID m:type=""Edm.Int32"">2</d:ID><d:Name>Milk</d:Name>" &
        "<d:Price m:type=""Edm.Double"" m:null=""true""/></m:properties></content></entry>" &
        "</feed>"

    ''' <summary>
    ''' Serves fixed documents by path until disposed. With a user set, a request without that
    ''' user's basic authorization is refused with 401.
    ''' </summary>
    Private Class LocalServer
        Implements IDisposable

        ''' <summary>
        ''' Serve only reads _Pages, and the constructor keeps the caller's dictionary itself, not a
        ''' copy. A test can therefore change a page while the server runs, and later requests get
        ''' the new text.
        ''' </summary>
        Private ReadOnly _Listener As New HttpListener
        Private ReadOnly _Pages As Dictionary(Of String, String)
        ''' <summary>
        ''' _Authorization stays Nothing when no user is given, and then every request skips the
        ''' authorization check.
        ''' </summary>
        Private ReadOnly _Authorization As String
        Public ReadOnly BaseURL As String

        Public Sub New(Pages As Dictionary(Of String, String), Optional User As String = Nothing, Optional Password As String = Nothing)
            _Pages = Pages
            ' The expected header value is "Basic " followed by the Base64 of the UTF-8 bytes of
            ' "user:password". Serve compares it to the request header character for character.
            If User IsNot Nothing Then _Authorization = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(User & ":" & Password))
            ' The probe frees its port at once, so the HttpListener below can bind that same port.
            Dim Probe As New TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
            Probe.Stop()
            BaseURL = "http://127.0.0.1:" & Port & "/"
            _Listener.Prefixes.Add(BaseURL)
            _Listener.Start()
            Dim Worker As New Thread(AddressOf Serve)
            Worker.IsBackground = True
            Worker.Start()
        End Sub

        ''' <summary>
        ''' Each request is handled in a fixed order: the authorization check, then the path lookup,
        ''' then the body. Closing the listener makes the blocking GetContext throw, which ends the
        ''' loop through the Catch.
        ''' </summary>
        Private Sub Serve()
            Try
                While _Listener.IsListening
                    Dim Context As HttpListenerContext = _Listener.GetContext()
                    Dim Body As String = Nothing
                    ' When the Authorization header is missing it comes back as Nothing, and VB's
                    ' string comparison treats Nothing as "". The check is then unequal, so an
                    ' unauthenticated request gets 401.
                    If _Authorization IsNot Nothing AndAlso Context.Request.Headers("Authorization") <> _Authorization Then
                        Context.Response.StatusCode = 401
                    ElseIf Not _Pages.TryGetValue(Context.Request.Url.AbsolutePath, Body) Then
                        Context.Response.StatusCode = 404
                    Else
                        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Body)
                        Context.Response.ContentType = "application/xml; charset=utf-8"
                        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                    End If
                    ' Every response is closed, including a 401 or 404 with an empty body, so the
                    ' client never waits for more data.
                    Context.Response.Close()
                End While
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener unblocks GetContext in the worker with an exception, which lets
            ' the worker thread end.
            _Listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Each call starts a separate PowerPoint application for a new presentation.
    ''' </summary>
    Private Shared Function NewPresentation() As PowerPoint.Presentation
        Return New PowerPoint.Application().Presentations.Add()
    End Function

    ''' <summary>
    ''' No Refresh is called here, so the tests that use this helper expect GetData alone to fetch
    ''' the feed.
    ''' </summary>
    Private Shared Function ReadFeed(URL As String) As DataTable
        Dim Feed As New DP2010.DataProvider.RSSFeed(NewPresentation(), False, Nothing, "")
        Feed.URL = URL
        Return Feed.GetData()
    End Function

    <Fact>
    Public Sub RssFeedIsReadIntoTheItemsTable()
        Using Server As New LocalServer(New Dictionary(Of String, String) From {{"/rss", RssFeed}})
            Dim Data As DataTable = ReadFeed(Server.BaseURL & "rss")

            Assert.Equal(2, Data.Rows.Count)
            ' Sequence numbers the items from 1 in the order they appear in the feed.
            Assert.Equal({1.0, 2.0}, Data.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Sequence"))).ToArray())
            Assert.Equal("First item", Data.Rows(0)("Title"))
            Assert.Equal("http://127.0.0.1/1", Data.Rows(0)("Link"))
            Assert.Equal("ann@example.org", Data.Rows(0)("Author"))
            Assert.Equal("Local", Data.Rows(0)("Category"))
            Assert.Equal("http://127.0.0.1/cat", Data.Rows(0)("CategoryDomain"))
            ' Markup is removed by default.
            Assert.Equal("Bold text", Data.Rows(0)("Description"))
            ' pubDate is given in GMT and compared after ToUniversalTime, so the assertion holds
            ' in any local time zone.
            Assert.Equal(New DateTime(2026, 12, 14, 10, 0, 0), CDate(Data.Rows(0)("PubDate")).ToUniversalTime())
            ' A media thumbnail replaces the enclosure; an item without one keeps its enclosure.
            Assert.Equal("http://127.0.0.1/1-thumb.jpg", Data.Rows(0)("EnclosureURL"))
            Assert.Equal("http://127.0.0.1/2.jpg", Data.Rows(1)("EnclosureURL"))
        End Using
    End Sub

    <Fact>
    Public Sub AtomFeedFallsBackToTheAtomReader()
        Using Server As New LocalServer(New Dictionary(Of String, String) From {{"/atom", AtomFeed}})
            Dim Data As DataTable = ReadFeed(Server.BaseURL & "atom")

            ' The Atom table has no Comments, Description or SourceURL columns.
            Assert.False(Data.Columns.Contains("Description"))
            Assert.Equal(2, Data.Rows.Count)
            Assert.Equal("Entry one", Data.Rows(0)("Title"))
            Assert.Equal("Bea", Data.Rows(0)("Author"))
            Assert.Equal("Topic one", Data.Rows(0)("Category"))
            ' The category's label becomes Category and its term becomes CategoryDomain.
            Assert.Equal("t1", Data.Rows(0)("CategoryDomain"))
            Assert.Equal("http://127.0.0.1/e1", Data.Rows(0)("Link"))
            Assert.Equal("http://127.0.0.1/e2", Data.Rows(1)("Link"))
            Assert.Equal(New DateTime(2026, 12, 14, 10, 0, 0), CDate(Data.Rows(0)("PubDate")).ToUniversalTime())
        End Using
    End Sub

    ''' <summary>
    ''' The server here requires Basic authorization, so the provider must send the credentials with
    ''' both requests, the one for $metadata and the one for the entity set.
    ''' </summary>
    <Fact>
    Public Sub ODataEntitySetIsReadWithTheSchemaTypes()
        Dim Pages As New Dictionary(Of String, String) From {{"/shop/$metadata", ODataMetadata}, {"/shop/Products", ODataProducts}}
        Using Server As New LocalServer(Pages, "reader", "secret")
            Dim Provider As New DP2010.DataProvider.oData(NewPresentation(), False, Nothing, "")
            ' URI is the service root with no trailing slash; the served paths are
            ' "/shop/$metadata" and "/shop/Products".
            Provider.URI = Server.BaseURL & "shop"
            ' The entity set is found whatever the letter case.
            Provider.DataTable = "products"
            Provider.AuthenticationScheme = "Basic"
            Provider.Username = "reader"
            Provider.Password = "secret"

            Dim Data As DataTable = Provider.GetData()

            Assert.Equal(GetType(Integer), Data.Columns("ID").DataType)
            Assert.Equal(GetType(Double), Data.Columns("Price").DataType)
            Assert.Equal(2, Data.Rows.Count)
            ' Comparing to the integer 1 only passes because the ID column takes Integer from the
            ' schema.
            Assert.Equal(1, Data.Rows(0)("ID"))
            Assert.Equal("Bread", Data.Rows(0)("Name"))
            Assert.Equal(2.5, Data.Rows(0)("Price"))
            ' An empty value leaves the cell empty.
            Assert.Equal(DBNull.Value, Data.Rows(1)("Price"))
        End Using
    End Sub

    ''' <summary>
    ''' The provider is created through Activator and used late-bound as Object. Each of the four
    ''' types must therefore take the same constructor arguments and expose SQL, GUID, GetData,
    ''' Refresh and the DoNotRefreshBetween members under these names.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DP2010.DataProvider.MicrosoftSQLServer))>
    <InlineData(GetType(DP2010.DataProvider.MySQL))>
    <InlineData(GetType(DP2010.DataProvider.ODBC))>
    <InlineData(GetType(DP2010.DataProvider.Oracle))>
    Public Sub ANoRefreshWindowPastMidnightKeepsTheDataAfterMidnight(ProviderType As Type)
        Dim Provider As Object = Activator.CreateInstance(ProviderType, NewPresentation(), True, Nothing, "")
        Provider.SQL = "Sales"
        Dim Cached As New DataTable
        Cached.Columns.Add("Region")
        Cached.Rows.Add("North")
        ' The cache entry is stored under the provider's GUID, so GetData can return this one-row
        ' table with no database present.
        Call New DP2010.Cache().WriteCache(Provider.GUID, "", "", True, 60, Cached)
        Assert.Equal(1, Provider.GetData().Rows.Count)
        ' The window runs from an hour from now round the clock to half an hour from now, so it
        ' crosses midnight and now lies in its part after midnight (before 23:00).
        Dim Minutes As Integer = Now.Hour * 60 + Now.Minute
        Provider.DoNotRefreshBetween = True
        ' As a worked example, at 10:15 Minutes is 615, Begin is 675 and End is 645. Because Begin
        ' is greater than End, the window wraps through midnight, and 615 lies below End, so now
        ' falls inside the window.
        Provider.DoNotRefreshBetweenBegin = (Minutes + 60) Mod 1440
        Provider.DoNotRefreshBetweenEnd = (Minutes + 30) Mod 1440

        ' No server is here: a query would fail, or leave no data.
        Provider.Refresh(True)

        ' After the forced refresh, the expected result is still the cached North row.
        Assert.Equal("North", Provider.GetData().Rows(0)("Region"))
    End Sub

    <Fact>
    Public Sub AnODBCPasswordWithASemicolonIsBracedInTheConnectionString()
        Dim Provider As New DP2010.DataProvider.ODBC(NewPresentation(), False, Nothing, "")
        Provider.Server = "Sales"
        Provider.Username = "ann"
        Provider.Password = "pa;ss"

        ' The whole connection string is compared, so the key order, the braces around the
        ' password and the trailing semicolon all matter.
        Assert.Equal("DSN=Sales;Uid=ann;Pwd={pa;ss};", Provider.ConnectionString())
    End Sub

    ''' <summary>
    ''' The file gets a GUID name in the temp folder. It is read with its first row as field names
    ''' and semicolons as separators.
    ''' </summary>
    Private Shared Function NewTextFile(Text As String) As DP2010.DataProvider.TextFile
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".csv")
        IO.File.WriteAllText(File, Text)
        Return New DP2010.DataProvider.TextFile(NewPresentation(), False, Nothing, "") With {.FileName = File, .FirstRowFieldNames = True, .Separator = ";"}
    End Function

    <Fact>
    Public Sub TextFileNumberColumnsSideBySideAllBecomeNumbersInTheirOrder()
        ' Amount, Count and Price hold only numbers (5, 2 and 7), while Region and Note hold text.
        Dim Data As DataTable = NewTextFile("Region;Amount;Count;Note;Price" & vbLf & "North;5;2;a;7" & vbLf).GetData()

        ' Number columns move behind the others, in the file's order.
        Assert.Equal({"Region", "Note", "Amount", "Count", "Price"}, Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({GetType(String), GetType(String), GetType(Double), GetType(Double), GetType(Double)}, Data.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType).ToArray())
    End Sub

    <Fact>
    Public Sub TextFileIsNotReadAgainInAQuietWindowThatCrossesMidnight()
        Dim Provider As DP2010.DataProvider.TextFile = NewTextFile("Region" & vbLf & "North" & vbLf)
        Assert.Equal("North", Provider.GetData().Rows(0)("Region"))
        ' The file now says South, so North can only come back if the refresh below skips reading
        ' the file.
        IO.File.WriteAllText(Provider.FileName, "Region" & vbLf & "South" & vbLf)

        ' From an hour after now to half an hour after now the next day, e.g. 11:00 to 10:30.
        Dim Minutes As Integer = Now.Hour * 60 + Now.Minute
        Provider.DoNotRefreshBetween = True
        ' At 23:50, for example, Minutes is 1430, Begin is 50 and End is 20. Begin is still
        ' greater than End, so the window wraps, and 1430 lies past Begin, which puts now inside
        ' the window.
        Provider.DoNotRefreshBetweenBegin = (Minutes + 60) Mod 1440
        Provider.DoNotRefreshBetweenEnd = (Minutes + 30) Mod 1440
        Provider.Refresh(True)

        Assert.Equal("North", Provider.GetData().Rows(0)("Region"))
    End Sub

    <Fact>
    Public Sub TextFileAutoRefreshWithRandomizeHandsOnTheChangedRows()
        Dim Provider As DP2010.DataProvider.TextFile = NewTextFile("Region" & vbLf & "North" & vbLf)
        Provider.Randomize = True
        ' This first load reads North, so the South written below differs from what the provider
        ' already holds.
        Provider.GetData()
        Dim Arrived As New ManualResetEventSlim()
        Dim Rows As DataTable = Nothing
        AddHandler Provider.NewData, Sub(Data)
                                         Rows = Data
                                         Arrived.Set()
                                     End Sub
        ' The file is rewritten before AutoRefresh is switched on, so the first automatic read
        ' already sees South.
        IO.File.WriteAllText(Provider.FileName, "Region" & vbLf & "South" & vbLf)
        Provider.RefreshRate = 0.1
        Provider.AutoRefresh = True
        Try
            ' The wait gives up after five seconds and returns False, which fails the test instead
            ' of blocking it.
            Assert.True(Arrived.Wait(5000))
            Assert.Equal("South", Rows.Rows(0)("Region"))
        Finally
            ' Dispose runs even when the wait or the assertion fails.
            Provider.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub TextFileWithAMalformedLineIsReleased()
        ' With EnclosedInQuotes set, text following the closing quote makes this line malformed,
        ' and GetData is expected to throw.
        Dim Provider As DP2010.DataProvider.TextFile = NewTextFile("Region" & vbLf & """North""x" & vbLf)
        Provider.EnclosedInQuotes = True
        Assert.ThrowsAny(Of Exception)(Function() Provider.GetData())
        ' The file is no longer held open, so it can be opened for writing alone.
        Using New IO.FileStream(Provider.FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
        End Using
    End Sub

    ''' <summary>
    ''' Quiet hours from two minutes from now round midnight to one minute from now hold back a
    ''' forced refresh: the cached table stays and nothing is fetched (the licence check would
    ''' refuse a fetch here).
    ''' </summary>
    <Fact>
    Public Sub QuietHoursAcrossMidnightHoldBackARefresh()
        Dim Minutes As Integer = Now.Hour * 60 + Now.Minute
        Dim Provider As New DP2010.DataProvider.GoogleCalendar(NewPresentation(), True)
        ' The GUID is set before the cache is written, because it is the key the cache entry is
        ' stored under.
        Provider.GUID = Guid.NewGuid.ToString
        Provider.Calendar = "Work"
        Dim Cached As New DataTable
        Cached.Columns.Add("Summary")
        Cached.Rows.Add("Stand-up")
        Call New DP2010.Cache().WriteCache(Provider.GUID, "", "", True, 600, Cached)
        Provider.DoNotRefreshBetween = True
        Provider.DoNotRefreshBetweenBegin = (Minutes + 2) Mod 1440
        ' At 09:00, for example, Minutes is 540, Begin is 542 and End is 541. The window wraps
        ' through midnight, and 540 lies below End, so now falls inside the window.
        Provider.DoNotRefreshBetweenEnd = (Minutes + 1) Mod 1440

        Assert.Equal("Stand-up", Provider.GetData().Rows(0)("Summary"))
        Provider.Refresh(True)
        ' The forced refresh inside the window is expected to leave the cached row in place.
        Assert.Equal("Stand-up", Provider.GetData().Rows(0)("Summary"))
    End Sub

    ''' <summary>
    ''' January 2026 begins on a Thursday; its first Monday is the 5th, not a day of December.
    ''' </summary>
    <Fact>
    Public Sub TheFirstMondayOfJanuaryIsInJanuary()
        ' The first date lies late in its month; the expected result depends only on its month,
        ' the number 1 and Monday.
        Assert.Equal(#1/5/2026#, DP2010.DataProvider.MicrosoftExchange.NthOf(#1/20/2026#, 1, DayOfWeek.Monday))
    End Sub

    ' The weather service's reply read into the weather table: 1013 mb now, 1000 mb today and
    ' 8.7 sun hours on each of the eleven days.
    Private Shared Function WeatherRow(ImperialOrMetric As String) As DataRow
        Dim Hour As String = "<hourly><tempC>5</tempC><tempF>41</tempF><FeelsLikeC>3</FeelsLikeC><FeelsLikeF>37</FeelsLikeF><windspeedKmph>10</windspeedKmph>" &
            "<windspeedMiles>6</windspeedMiles><winddirDegree>180</winddirDegree><winddir16Point>S</winddir16Point><weatherCode>113</weatherCode>" &
            "<weatherDesc>Sunny</weatherDesc><precipMM>0</precipMM><humidity>80</humidity><visibility>10</visibility><pressure>1000</pressure><uvIndex>1</uvIndex></hourly>"
        Dim Day As String = "<weather><date>2026-12-14</date><astronomy><sunrise>08:30</sunrise><sunset>16:30</sunset><moonrise>10:00</moonrise><moonset>18:00</moonset></astronomy>" &
            "<maxtempC>7</maxtempC><maxtempF>45</maxtempF><mintempC>1</mintempC><mintempF>34</mintempF><sunHour>8.7</sunHour><uvIndex>1</uvIndex>" & Hour & "</weather>"
        Dim Reply As New Xml.XmlDocument
        ' The current condition is built from the hourly fragment by renaming its element names
        ' and putting pressure 1013 in place of 1000. Eleven identical days follow it, giving
        ' today plus D1 to D10.
        Reply.LoadXml("<data>" & Hour.Replace("hourly>", "current_condition>").Replace("tempC>", "temp_C>").Replace("tempF>", "temp_F>").Replace("1000", "1013") &
                      String.Concat(Enumerable.Repeat(Day, 11)) & "</data>")
        ' The reply is turned into a table, and only its first row is returned for the assertions.
        Return New DP2010.DataProvider.DataPointWeather.WeatherInfo(Reply, "C", ImperialOrMetric, "en", "").ToDataTable().Rows(0)
    End Function

    <Fact>
    Public Sub AFeedThatCannotBeReadIsAnError()
        ' The server has no pages, so the request gets a 404, which the test expects to surface as
        ' an exception.
        Using Server As New LocalServer(New Dictionary(Of String, String))
            Assert.ThrowsAny(Of Exception)(Function() ReadFeed(Server.BaseURL & "missing"))
        End Using
    End Sub

    <Fact>
    Public Sub AFeedIsNotFetchedAgainInAQuietWindowPastMidnight()
        Dim Pages As New Dictionary(Of String, String) From {{"/rss", RssFeed}}
        Using Server As New LocalServer(Pages)
            Dim Feed As New DP2010.DataProvider.RSSFeed(NewPresentation(), False, Nothing, "")
            Feed.URL = Server.BaseURL & "rss"
            Assert.Equal(2, Feed.GetData().Rows.Count)

            ' The window begins two minutes from now and runs past midnight to a minute from now.
            Dim Minute As Integer = Now.Hour * 60 + Now.Minute
            Feed.DoNotRefreshBetween = True
            Feed.DoNotRefreshBetweenBegin = (Minute + 2) Mod 1440
            Feed.DoNotRefreshBetweenEnd = (Minute + 1) Mod 1440
            ' Pages is the dictionary the server reads from, so this inserts a third item into the
            ' served feed; any new fetch would return 3 rows.
            Pages("/rss") = RssFeed.Replace("<item><title>Second item", "<item><title>Third item</title></item><item><title>Second item")
            Feed.Refresh(True)

            ' Two rows means the forced refresh inside the window did not fetch the feed again.
            Assert.Equal(2, Feed.GetData().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AFeedWhoseAddressChangedIsReadOnTheNextRefresh()
        Dim Pages As New Dictionary(Of String, String) From {{"/rss", RssFeed}, {"/other", RssFeed.Replace("First item", "Other item")}}
        Using Server As New LocalServer(Pages)
            Dim Feed As New DP2010.DataProvider.RSSFeed(NewPresentation(), False, Nothing, "")
            Feed.URL = Server.BaseURL & "rss"
            Feed.GetData()

            Feed.URL = Server.BaseURL & "other"
            ' Refresh(False) is not forced, yet the changed URL is expected to be read.
            Feed.Refresh(False)

            Assert.Equal("Other item", Feed.GetData().Rows(0)("Title"))
        End Using
    End Sub

    <Fact>
    Public Sub WeatherPressureInImperialUnitsIsInInchesOfMercury()
        Dim Row As DataRow = WeatherRow("I")
        ' One millibar is about 0.02953 inches of mercury, so 1013 mb gives 29.91 and 1000 mb
        ' gives 29.53, checked to 2 decimals.
        Assert.Equal(29.91, CDbl(Row("NowPressure")), 2)
        Assert.Equal(29.53, CDbl(Row("TodayPressure")), 2)
    End Sub

    <Fact>
    Public Sub WeatherSunHoursKeepTheirDecimalsInACultureWithADecimalComma()
        Dim Culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        ' nl-NL uses a decimal comma, so reading "8.7" with the current culture would not give
        ' 8.7. The Finally restores the thread's original culture.
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("nl-NL")
        Try
            Dim Row As DataRow = WeatherRow("M")
            ' Day 0 is read from TodaySunHours and days 1 to 10 from D1SunHours to D10SunHours;
            ' all eleven must equal 8.7.
            Assert.Equal(Enumerable.Repeat(8.7, 11), Enumerable.Range(0, 11).Select(Function(d) CDbl(Row(If(d = 0, "TodaySunHours", "D" & d & "SunHours")))))
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

End Class
