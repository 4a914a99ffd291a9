Imports System.Windows.Forms
Imports DP2010.DataProvider
Imports DP2010.Runtime
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports DP2010.BusinessRules
Imports DP2010.Design
Imports System.Net.WebRequestMethods


Namespace DataServer

    ''' <summary>
    ''' Wraps one data provider chosen by Type and stores its settings in a presentation tag. Every
    ''' public member forwards to the provider field that matches _Type. The provider fields are
    ''' WithEvents so that their log and data events are relayed through this class.
    ''' </summary>
    Public Class DataConnection
        ''' <summary>
        ''' The presentation passed to the constructor. WriteTag stores this connection in its Tags
        ''' collection, and each provider receives it when it is built. The Type setter wraps it
        ''' again to read the caching flag and variables, and pointer shapes are given it in
        ''' DataConnection_NewData. No member reassigns it after the constructor, so every tag this
        ''' object writes lands in the presentation it was read from.
        ''' </summary>
        Private _Presentation As PowerPoint.Presentation
        ''' <summary>
        ''' Serves as the connection's identity in two places: the suffix of the tag name built in
        ''' WriteTag, and the value that runtime shapes and slides are compared against when data
        ''' arrives. A value of 3 gives a tag name ending in " 3" and matches only controls whose
        ''' DataConnectionID is exactly 3.
        ''' </summary>
        Private _ID As Double
        ''' <summary>
        ''' Stored and restored as the second header line. No dispatching member reads it, so
        ''' providers never see it.
        ''' </summary>
        Private _Name As String
        ''' <summary>
        ''' Stays Nothing until the DisplayName property is set, because neither the constructor nor
        ''' the stored tag supplies it.
        ''' </summary>
        Private _DisplayName As String
        ''' <summary>
        ''' Parsed from the third header line. GetData, Refresh, ResetNewData and HasNewData compare
        ''' it with Query before they call the provider. RefreshRate, AutoRefresh, Columns,
        ''' ColumnsRightToLeft, DataObjects and Randomize do not look at it.
        ''' </summary>
        Private _Level As enumConnectionLevel
        ''' <summary>
        ''' Kept only so that WriteTag can write it back and ConnectionID can return it. No other
        ''' member of this class reads it.
        ''' </summary>
        Private _ConnectionID As Double
        ''' <summary>
        ''' Drives every Select Case in the class. The constructor sets it directly from the fourth
        ''' header line, and the Type setter assigns it before building a provider. With an empty
        ''' tag it keeps the enum's default value.
        ''' </summary>
        Private _Type As enumConnectionTypes
        Private _NewData As Boolean = False
        ''' <summary>
        ''' Twenty-six provider fields follow, one per supported connection type. The constructor or
        ''' the Type setter creates at most the one that matches _Type. Each field is WithEvents, so
        ''' assigning it attaches the LogDebug, LogEvent and NewData handlers below to the new
        ''' instance and detaches them from the instance it replaces.
        ''' </summary>
        Private WithEvents _Excel As DataProvider.Excel
        Private WithEvents _MicrosoftAccess As DataProvider.MicrosoftAccess
        Private WithEvents _MicrosoftSQLServer As DataProvider.MicrosoftSQLServer
        Private WithEvents _MySQL As DataProvider.MySQL
        Private WithEvents _Oracle As DataProvider.Oracle
        Private WithEvents _ODBC As DataProvider.ODBC
        Private WithEvents _OLEDB As DataProvider.OLEDB
        Private WithEvents _TextFile As DataProvider.TextFile
        Private WithEvents _XMLFile As DataProvider.XMLFile
        Private WithEvents _RSSFeed As DataProvider.RSSFeed
        Private WithEvents _Twitter As DataProvider.Twitter
        Private WithEvents _JSONFile As DataProvider.JSONFile
        Private WithEvents _oData As DataProvider.oData
        Private WithEvents _DynamicLikes As DataProvider.DynamicLikes
        Private WithEvents _DynamicNews As DataProvider.DynamicNews
        Private WithEvents _DynamicWeather As DataProvider.DynamicWeather
        ''' <summary>
        ''' Declared here next to DynamicWeather, but in each Select block its case comes after
        ''' MicrosoftSharePoint. Case order has no effect, because each Select matches on _Type
        ''' alone.
        ''' </summary>
        Private WithEvents _DynamicWeatherForecastIO As DataProvider.DynamicWeatherForecastIO
        Private WithEvents _GoogleCalendar As DataProvider.GoogleCalendar
        Private WithEvents _GoogleSheets As DataProvider.GoogleSheets
        Private WithEvents _MicrosoftSharePoint As DataProvider.MicrosoftSharePoint
        Private WithEvents _MicrosoftExchange As DataProvider.MicrosoftExchange
        Private WithEvents _MicrosoftOutlook As DataProvider.MicrosoftOutlook
        ''' <summary>
        ''' Visual Basic identifiers are case-insensitive. _Microsoftyammer, the handlers named
        ''' _MicrosoftYammer_ and the property MicrosoftYammer therefore all refer to this one field
        ''' despite the different capitals.
        ''' </summary>
        Private WithEvents _Microsoftyammer As DataProvider.MicrosoftYammer
        Private WithEvents _DynamicNewsV2 As DataProvider.DynamicNewsV2
        ''' <summary>
        ''' The field, the enum member and the property are named OPC, while the provider class is
        ''' OPCDatabase. Every Select block pairs enumConnectionTypes.OPC with this field.
        ''' </summary>
        Private WithEvents _OPC As DataProvider.OPCDatabase
        Private WithEvents _DataPointWeather As DataProvider.DataPointWeather
        ''' <summary>
        ''' Set whenever a dispatched call fails. Refresh clears it at the start of every refresh.
        ''' </summary>
        Private _ErrorState As Boolean = False
        ''' <summary>
        ''' Makes only the first failure after a Refresh throw to the caller. Later failures are
        ''' logged, and the call returns its default value (Nothing or False). Refresh clears the
        ''' flag, so each refresh cycle reports at most one error.
        ''' </summary>
        Private _ErrorStateGiven As Boolean = False
        ''' <summary>
        ''' Raised with the provider's new table. This class also handles it to push the data into
        ''' registered runtime shapes and slides.
        ''' </summary>
        Public Event NewData(ByVal Data As System.Data.DataTable)
        ''' <summary>
        ''' Keyed by slide index as a string, so each index is registered at most once.
        ''' </summary>
        Private _RuntimeSlides As Collection = New Collection
        ''' <summary>
        ''' Keyed by the control's Key. The same collection can hold controls linked to other
        ''' connections, and those are filtered by ID when data arrives.
        ''' </summary>
        Private _RuntimeShapes As Collection = New Collection

        ''' <summary>
        ''' A stored connection is one presentation tag whose value begins with five header lines
        ''' separated by line feeds: ID, Name, Level, Type and ConnectionID. The provider's own
        ''' settings follow. For example, "3" vbLf "Sales" vbLf "1" vbLf "2" vbLf "0" vbLf followed
        ''' by the provider text gives _ID 3, _Name "Sales" and _ConnectionID 0. Level and Type are
        ''' parsed from their numeric values. The full tag, header included, is handed to the
        ''' provider constructor.
        ''' </summary>
        Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal ID As Double, ByVal Tag As String, ByVal Level As enumConnectionLevel, ByVal ConnectionID As Double)
            ' Holds the tag split into lines. Only the first five entries are read here. Any
            ' provider lines after them are left to the provider, which receives the whole Tag.
            Dim Values() As String
            ' This Presentation is the unqualified wrapper type, not the PowerPoint.Presentation
            ' held in _Presentation. Its UseDataCaching and Variables values are what each
            ' provider constructor receives.
            Dim Pres As Presentation
            _Presentation = Presentation
            ' Splits on line feed alone. For an empty Tag this still returns a one-element array,
            ' but Values is read only when Tag is non-empty.
            Values = Split(Tag, vbLf)
            ' The three parameters are stored first so that they survive when Tag is empty. When
            ' Tag has content, the stored ID, Level and ConnectionID below overwrite them. A tag
            ' whose first line reads "7" therefore gives _ID 7 even if 3 was passed in.
            _ID = ID
            _Level = Level
            _ConnectionID = ConnectionID
            ' With an empty tag, ID, Level and ConnectionID come from the parameters, _Type keeps
            ' its default and no provider is created. The Type property must then be set before
            ' any dispatching member is used. A non-empty tag with fewer than five lines throws
            ' IndexOutOfRangeException from Values(4).
            If Tag.Length > 0 Then
                ' CDbl here and CStr in WriteTag both use the current culture. A tag therefore
                ' reads back as written on a machine with the same number format.
                _ID = CDbl(Values(0))
                _Name = Values(1)
                ' Converting a String to an enum goes through its numeric value, so "1" gives the
                ' member whose value is 1. A line holding a member name instead of a number throws
                ' InvalidCastException. The constructor has no Try block, so that exception leaves
                ' New.
                _Level = CType(Values(2), enumConnectionLevel)
                ' The field is assigned directly rather than through the Type property. The
                ' default-settings provider that the setter would build is therefore never created
                ' here; the Select below builds the one provider from the full tag instead.
                _Type = CType(Values(3), enumConnectionTypes)
                ' The fifth line exists even when the provider stores nothing. WriteTag always
                ' ends the header with a line feed, so a header-only tag such as "3", "Sales",
                ' "1", "2", "0" plus line feeds splits into six entries, the last one empty.
                _ConnectionID = CDbl(Values(4))

                ' A Presentation wrapper is built only to read the data caching flag and the
                ' presentation variables. Each provider receives both once, at construction.
                Pres = New Presentation(_Presentation, Nothing)
                ' Exactly one provider field is assigned, the one matching _Type, and every member
                ' of the class dispatches to that field through the same Select Case. Adding a
                ' connection type means adding a case to each of these Select blocks plus a field,
                ' a property and three event handlers. An unknown type leaves every field as
                ' Nothing.
                Select Case _Type
                    ' Each case passes the same four arguments, and only the class differs. The
                    ' provider also receives the header lines as part of Tag, and the provider
                    ' decides what to do with them.
                    Case enumConnectionTypes.Excel
                        _Excel = New DP2010.DataProvider.Excel(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess = New DP2010.DataProvider.MicrosoftAccess(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer = New DP2010.DataProvider.MicrosoftSQLServer(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MySQL
                        _MySQL = New DP2010.DataProvider.MySQL(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.Oracle
                        _Oracle = New DP2010.DataProvider.Oracle(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.ODBC
                        _ODBC = New DP2010.DataProvider.ODBC(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.OLEDB
                        _OLEDB = New DP2010.DataProvider.OLEDB(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.TextFile
                        _TextFile = New DP2010.DataProvider.TextFile(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.XMLFile
                        _XMLFile = New DP2010.DataProvider.XMLFile(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed = New DP2010.DataProvider.RSSFeed(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.Twitter
                        _Twitter = New DP2010.DataProvider.Twitter(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.JSONFile
                        _JSONFile = New DP2010.DataProvider.JSONFile(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.oData
                        _oData = New DP2010.DataProvider.oData(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DynamicLikes
                        _DynamicLikes = New DP2010.DataProvider.DynamicLikes(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews = New DP2010.DataProvider.DynamicNews(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DynamicWeather
                        _DynamicWeather = New DP2010.DataProvider.DynamicWeather(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar = New DP2010.DataProvider.GoogleCalendar(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets = New DP2010.DataProvider.GoogleSheets(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint = New DP2010.DataProvider.MicrosoftSharePoint(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        _DynamicWeatherForecastIO = New DP2010.DataProvider.DynamicWeatherForecastIO(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange = New DP2010.DataProvider.MicrosoftExchange(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook = New DP2010.DataProvider.MicrosoftOutlook(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer = New DP2010.DataProvider.MicrosoftYammer(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2 = New DP2010.DataProvider.DynamicNewsV2(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.OPC
                        ' This case constructs OPCDatabase, the class behind the OPC enum member.
                        _OPC = New DP2010.DataProvider.OPCDatabase(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                    Case enumConnectionTypes.DataPointWeather
                        _DataPointWeather = New DP2010.DataProvider.DataPointWeather(_Presentation, Pres.UseDataCaching, Pres.Variables, Tag)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Write-only. Hands a new set of presentation variables to the active provider. The
        ''' provider for _Type must already exist, or this throws NullReferenceException. For an
        ''' unknown type the value is ignored.
        ''' </summary>
        Public WriteOnly Property SetVariables() As System.Collections.Specialized.NameValueCollection
            Set(ByVal value As System.Collections.Specialized.NameValueCollection)
                ' Only the provider that matches _Type receives the collection. A provider left in
                ' another field from an earlier type keeps its old variables. There is no Try
                ' here, so a failure goes straight to the caller and bypasses the throw-once rule.
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        _Excel.Variables = value
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess.Variables = value
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer.Variables = value
                    Case enumConnectionTypes.MySQL
                        _MySQL.Variables = value
                    Case enumConnectionTypes.Oracle
                        _Oracle.Variables = value
                    Case enumConnectionTypes.ODBC
                        _ODBC.Variables = value
                    Case enumConnectionTypes.OLEDB
                        _OLEDB.Variables = value
                    Case enumConnectionTypes.TextFile
                        _TextFile.Variables = value
                    Case enumConnectionTypes.XMLFile
                        _XMLFile.Variables = value
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed.Variables = value
                    Case enumConnectionTypes.Twitter
                        _Twitter.Variables = value
                    Case enumConnectionTypes.JSONFile
                        _JSONFile.Variables = value
                    Case enumConnectionTypes.oData
                        _oData.Variables = value
                    Case enumConnectionTypes.DynamicLikes
                        _DynamicLikes.Variables = value
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews.Variables = value
                    Case enumConnectionTypes.DynamicWeather
                        _DynamicWeather.Variables = value
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar.Variables = value
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets.Variables = value
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint.Variables = value
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        _DynamicWeatherForecastIO.Variables = value
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange.Variables = value
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook.Variables = value
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer.Variables = value
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2.Variables = value
                    Case enumConnectionTypes.OPC
                        _OPC.Variables = value
                    Case enumConnectionTypes.DataPointWeather
                        _DataPointWeather.Variables = value
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Persists this connection as one presentation tag. The tag name comes from _ID, and the
        ''' provider's TagString follows the five header lines the constructor expects. The
        ''' provider's settings are captured only here, so a caller configures the provider through
        ''' its property (Excel, MySQL and so on) and then calls WriteTag. Passing the stored tag
        ''' back to the constructor rebuilds the connection. WriteTag has no Try, so a failing
        ''' TagString read or tag operation propagates to the caller unchanged.
        ''' </summary>
        Public Sub WriteTag()
            Dim Tag As String = ""
            Dim TagName As String
            Dim TagValue As String = ""

            ' A connection never given a type (a new query whose editor was cancelled) has no
            ' settings to write and is left out, as GetData and Refresh skip it.
            If _Type = enumConnectionTypes.Excel And _Excel Is Nothing Then Exit Sub
            ' The tag name is the fixed prefix followed by _ID, so each connection ID owns exactly
            ' one tag. Changing ID before calling WriteTag stores the connection under a different
            ' tag name.
            TagName = "PRESENTATIONPOINT DATAPOINT DATACONNECTION " & _ID.ToString
            For i As Integer = 1 To _Presentation.Tags.Count
                If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT DATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT DATACONNECTION" Then
                    _Presentation.Tags.Delete(TagName)
                End If
            Next
            ' The provider field is read here without a Nothing check. For any type other than
            ' Excel, a missing provider throws NullReferenceException at this point, and no new
            ' tag is added.
            Select Case _Type
                Case enumConnectionTypes.Excel
                    TagValue = _Excel.TagString
                Case enumConnectionTypes.MicrosoftAccess
                    TagValue = _MicrosoftAccess.TagString
                Case enumConnectionTypes.MicrosoftSQLServer
                    TagValue = _MicrosoftSQLServer.TagString
                Case enumConnectionTypes.MySQL
                    TagValue = _MySQL.TagString
                Case enumConnectionTypes.Oracle
                    TagValue = _Oracle.TagString
                Case enumConnectionTypes.ODBC
                    TagValue = _ODBC.TagString
                Case enumConnectionTypes.OLEDB
                    TagValue = _OLEDB.TagString
                Case enumConnectionTypes.TextFile
                    TagValue = _TextFile.TagString
                Case enumConnectionTypes.XMLFile
                    TagValue = _XMLFile.TagString
                Case enumConnectionTypes.RSSFeed
                    TagValue = _RSSFeed.TagString
                Case enumConnectionTypes.Twitter
                    TagValue = _Twitter.TagString
                Case enumConnectionTypes.JSONFile
                    TagValue = _JSONFile.TagString
                Case enumConnectionTypes.oData
                    TagValue = _oData.TagString
                Case enumConnectionTypes.DynamicLikes
                    TagValue = _DynamicLikes.TagString
                Case enumConnectionTypes.DynamicNews
                    TagValue = _DynamicNews.TagString
                Case enumConnectionTypes.DynamicWeather
                    TagValue = _DynamicWeather.TagString
                Case enumConnectionTypes.GoogleCalendar
                    TagValue = _GoogleCalendar.TagString
                Case enumConnectionTypes.GoogleSheets
                    TagValue = _GoogleSheets.TagString
                Case enumConnectionTypes.MicrosoftSharePoint
                    TagValue = _MicrosoftSharePoint.TagString
                Case enumConnectionTypes.DynamicWeatherForecastIO
                    TagValue = _DynamicWeatherForecastIO.TagString
                Case enumConnectionTypes.MicrosoftExchange
                    TagValue = _MicrosoftExchange.TagString
                Case enumConnectionTypes.MicrosoftOutlook
                    TagValue = _MicrosoftOutlook.TagString
                Case enumConnectionTypes.MicrosoftYammer
                    TagValue = _Microsoftyammer.TagString
                Case enumConnectionTypes.DynamicNewsV2
                    TagValue = _DynamicNewsV2.TagString
                Case enumConnectionTypes.OPC
                    TagValue = _OPC.TagString
                Case enumConnectionTypes.DataPointWeather
                    TagValue = _DataPointWeather.TagString
            End Select
            ' The header must be written in the same order the constructor reads it: ID, Name,
            ' Level, Type, ConnectionID. A line feed inside _Name would shift every later field by
            ' one line when the tag is read back. Example: ID 3, Name "Sales", Level 1, Type 2,
            ' ConnectionID 0 gives "3", "Sales", "1", "2", "0", each followed by a line feed, and
            ' then the provider's TagString.
            Tag = CStr(_ID) & vbLf
            Tag = Tag & _Name & vbLf
            ' CStr of an enum produces its underlying number, not its member name. That is the
            ' form the constructor's CType conversion accepts when it reads the tag back.
            Tag = Tag & CStr(_Level) & vbLf
            Tag = Tag & CStr(_Type) & vbLf
            ' The line feed after ConnectionID is written even when TagValue is empty. Provider
            ' text, when present, therefore always starts on the sixth line.
            Tag = Tag & CStr(_ConnectionID) & vbLf
            ' For a type with no case above, TagValue stays empty and only the five header lines
            ' are stored.
            Tag = Tag + TagValue
            ' The provider settings are read from TagString only at this point, so they must be
            ' complete before WriteTag is called.
            _Presentation.Tags.Add(TagName, Tag)
        End Sub

        ''' <summary>
        ''' Releases the active provider. Any exception, including one from a provider that was
        ''' never created, is swallowed, so disposing a half-built connection is silent. Providers
        ''' of other types that are still referenced are not disposed here.
        ''' </summary>
        Public Sub Dispose()
            ' The Try wraps the whole Select, so a provider whose own Dispose throws is treated
            ' like a missing provider. No log line is written, no error flag is set and nothing is
            ' rethrown.
            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        ' The field still refers to the disposed instance afterwards, and its
                        ' WithEvents handlers stay attached. Dispatching members called after
                        ' Dispose still reach that instance.
                        _Excel.Dispose()
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess.Dispose()
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer.Dispose()
                    Case enumConnectionTypes.MySQL
                        _MySQL.Dispose()
                    Case enumConnectionTypes.Oracle
                        _Oracle.Dispose()
                    Case enumConnectionTypes.ODBC
                        _ODBC.Dispose()
                    Case enumConnectionTypes.OLEDB
                        _OLEDB.Dispose()
                    Case enumConnectionTypes.TextFile
                        _TextFile.Dispose()
                    Case enumConnectionTypes.XMLFile
                        _XMLFile.Dispose()
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed.Dispose()
                    Case enumConnectionTypes.Twitter
                        _Twitter.Dispose()
                    Case enumConnectionTypes.JSONFile
                        _JSONFile.Dispose()
                    Case enumConnectionTypes.oData
                        _oData.Dispose()
                    Case enumConnectionTypes.DynamicLikes
                        _DynamicLikes.Dispose()
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews.Dispose()
                    Case enumConnectionTypes.DynamicWeather
                        _DynamicWeather.Dispose()
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar.Dispose()
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets.Dispose()
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint.Dispose()
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        _DynamicWeatherForecastIO.Dispose()
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange.Dispose()
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook.Dispose()
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer.Dispose()
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2.Dispose()
                    Case enumConnectionTypes.OPC
                        _OPC.Dispose()
                    Case enumConnectionTypes.DataPointWeather
                        _DataPointWeather.Dispose()
                End Select
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns the provider's current table for connections at Query level, and for text files,
        ''' RSS feeds and Twitter feeds at either level (the connection list keeps those as single
        ''' connections). Any other level, an Excel connection without a provider, or an unknown type
        ''' all end the function without assignment, so the result is Nothing.
        ''' </summary>
        Public Function GetData() As System.Data.DataTable
            ' Forwards to the provider's GetData. Reloading is requested separately through
            ' Refresh, and Refresh itself calls this function for its completion log line.
            Try
                ' This is the only provider checked for Nothing before dispatch. For every other
                ' type a missing provider throws NullReferenceException, which is handled by the
                ' catch below.
                If _Type = enumConnectionTypes.Excel And _Excel Is Nothing Then Exit Function
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _Excel.GetData
                        End If
                    Case enumConnectionTypes.MicrosoftAccess
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _MicrosoftAccess.GetData
                        End If
                    Case enumConnectionTypes.MicrosoftSQLServer
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _MicrosoftSQLServer.GetData
                        End If
                    Case enumConnectionTypes.MySQL
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _MySQL.GetData
                        End If
                    Case enumConnectionTypes.Oracle
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _Oracle.GetData
                        End If
                    Case enumConnectionTypes.ODBC
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _ODBC.GetData
                        End If
                    Case enumConnectionTypes.OLEDB
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _OLEDB.GetData
                        End If
                    Case enumConnectionTypes.TextFile
                        ' TextFile, RSSFeed and Twitter skip the Level check here. ResetNewData
                        ' and HasNewData do check Level for them. At a non-Query level, such a
                        ' connection therefore serves a table here while HasNewData reports False
                        ' for it.
                        GetData = _TextFile.GetData
                    Case enumConnectionTypes.XMLFile
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _XMLFile.GetData
                        End If
                    Case enumConnectionTypes.RSSFeed
                        GetData = _RSSFeed.GetData
                    Case enumConnectionTypes.Twitter
                        GetData = _Twitter.GetData
                    Case enumConnectionTypes.JSONFile
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _JSONFile.GetData
                        End If
                    Case enumConnectionTypes.oData
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _oData.GetData
                        End If
                    Case enumConnectionTypes.DynamicLikes
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DynamicLikes.GetData
                        End If
                    Case enumConnectionTypes.DynamicNews
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DynamicNews.GetData
                        End If
                    Case enumConnectionTypes.DynamicWeather
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DynamicWeather.GetData
                        End If
                    Case enumConnectionTypes.GoogleCalendar
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _GoogleCalendar.GetData
                        End If
                    Case enumConnectionTypes.GoogleSheets
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _GoogleSheets.GetData
                        End If
                    Case enumConnectionTypes.MicrosoftSharePoint
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _MicrosoftSharePoint.GetData
                        End If
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DynamicWeatherForecastIO.GetData
                        End If
                    Case enumConnectionTypes.MicrosoftExchange
                        If _Level = enumConnectionLevel.Query Then
                            ' Exchange, Outlook, Yammer and DynamicNewsV2 are called with empty
                            ' parentheses and the others without. In Visual Basic both forms call
                            ' the same parameterless member.
                            GetData = _MicrosoftExchange.GetData()
                        End If
                    Case enumConnectionTypes.MicrosoftOutlook
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _MicrosoftOutlook.GetData()
                        End If
                    Case enumConnectionTypes.MicrosoftYammer
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _Microsoftyammer.GetData()
                        End If
                    Case enumConnectionTypes.DynamicNewsV2
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DynamicNewsV2.GetData()
                        End If
                    Case enumConnectionTypes.OPC
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _OPC.GetData
                        End If
                    Case enumConnectionTypes.DataPointWeather
                        If _Level = enumConnectionLevel.Query Then
                            GetData = _DataPointWeather.GetData
                        End If
                    Case Else
                        ' Sets Nothing explicitly. The result would be Nothing anyway, because a
                        ' Function's return variable starts at its type's default.
                        GetData = Nothing
                End Select
            Catch ex As Exception
                ' Set on every failure, including later ones in the same cycle that are no longer
                ' thrown.
                _ErrorState = True
                Dim Message As String
                ' With DisplayName "Sales" and a provider message "timeout", the line written is
                ' "Error while refreshing Sales: timeout". With DisplayName Nothing it is "Error
                ' while refreshing: timeout". The same wording is used whether the failure came
                ' from GetData or from Refresh.
                Message = "Error while refreshing: " & ex.Message
                If Not _DisplayName Is Nothing Then
                    Message = "Error while refreshing " & _DisplayName & ": " & ex.Message
                End If
                LogMessageToFile(Message)

                ' Worked trace: Refresh clears the flag, then the provider's GetData fails. This
                ' first failure sets the flag and throws. A second GetData call before the next
                ' Refresh logs the same kind of line and returns Nothing.
                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    ' Callers receive a plain Exception carrying only the composed message, so
                    ' they must catch Exception rather than a provider-specific type. Once this
                    ' has been thrown, GetData returns Nothing silently until the next Refresh.
                    Throw New Exception(Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Forwards row shuffling to the active provider, with no Level check. DynamicLikes,
        ''' DynamicWeather, DynamicWeatherForecastIO and DataPointWeather have no case here, so for
        ''' them the call does nothing. Failures follow the same throw-once rule as GetData.
        ''' </summary>
        Public Sub Randomize()
            ' The Try catches the NullReferenceException from a provider that was never created.
            ' An Excel connection with no provider therefore reports "Error while randomizing"
            ' once per refresh cycle, because it lacks the Excel guard used in GetData and
            ' Refresh.
            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        _Excel.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer.RandomizeRows()
                    Case enumConnectionTypes.MySQL
                        _MySQL.RandomizeRows()
                    Case enumConnectionTypes.Oracle
                        _Oracle.RandomizeRows()
                    Case enumConnectionTypes.ODBC
                        _ODBC.RandomizeRows()
                    Case enumConnectionTypes.OLEDB
                        _OLEDB.RandomizeRows()
                    Case enumConnectionTypes.TextFile
                        _TextFile.RandomizeRows()
                    Case enumConnectionTypes.XMLFile
                        _XMLFile.RandomizeRows()
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed.RandomizeRows()
                    Case enumConnectionTypes.Twitter
                        _Twitter.RandomizeRows()
                    Case enumConnectionTypes.JSONFile
                        _JSONFile.RandomizeRows()
                    Case enumConnectionTypes.oData
                        _oData.RandomizeRows()
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews.RandomizeRows()
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar.RandomizeRows()
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook.RandomizeRows()
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer.RandomizeRows()
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2.RandomizeRows()
                    Case enumConnectionTypes.OPC
                        _OPC.RandomizeRows()
                End Select
            Catch ex As Exception
                _ErrorState = True
                Dim Message As String
                ' With DisplayName "Sales" and a provider message "no rows", the message is "Error
                ' while randomizing Sales: no rows". After the first throw in a cycle, later
                ' failures reach only the log.
                Message = "Error while randomizing: " & ex.Message
                If Not _DisplayName Is Nothing Then
                    Message = "Error while randomizing " & _DisplayName & ": " & ex.Message
                End If
                LogMessageToFile(Message)

                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    Throw New Exception(Message)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Asks the active provider to reload its data, passing Forced through unchanged. Only
        ''' Query level connections are refreshed, and text files, RSS and Twitter feeds at either
        ''' level, as GetData. Data produced here reaches linked shapes through the provider's NewData
        ''' event, not through a return value.
        ''' </summary>
        Public Sub Refresh(ByVal Forced As Boolean)
            ' Declared at the top because only the general catch block uses it.
            Dim Message As String


            ' One Try covers the flag reset, the provider call and the completion log line. A
            ' failure in any of them follows the throw-once rule of the cycle that has just
            ' started.
            Try
                ' An Excel connection without a provider is skipped before the error flags are
                ' reset, so an earlier error state survives this call.
                If _Type = enumConnectionTypes.Excel And _Excel Is Nothing Then Exit Sub

                ' All log writes go through the shared logging lock. Provider events can log from
                ' inside a refresh, and this keeps lines from different connections from
                ' interleaving.
                SyncLock modVersionSpecific.PPLIB.Logging
                    ' The start line ends with a trailing space, for example "Refresh Sales ".
                    If Not _DisplayName Is Nothing Then
                        LogMessageToFile("Refresh " & _DisplayName & " ")
                    End If
                End SyncLock
                ' Resetting both flags here arms the throw-once rule again for this refresh cycle.
                _ErrorState = False
                _ErrorStateGiven = False
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        If _Level = enumConnectionLevel.Query Then
                            _Excel.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftAccess
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftAccess.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftSQLServer
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftSQLServer.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MySQL
                        If _Level = enumConnectionLevel.Query Then
                            _MySQL.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.Oracle
                        If _Level = enumConnectionLevel.Query Then
                            _Oracle.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.ODBC
                        If _Level = enumConnectionLevel.Query Then
                            _ODBC.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.OLEDB
                        If _Level = enumConnectionLevel.Query Then
                            _OLEDB.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.TextFile
                        ' TextFile, RSSFeed and Twitter are refreshed at any level, matching
                        ' GetData. The completion log line below can therefore report their counts
                        ' whatever the level.
                        _TextFile.Refresh(Forced)
                    Case enumConnectionTypes.XMLFile
                        If _Level = enumConnectionLevel.Query Then
                            _XMLFile.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed.Refresh(Forced)
                    Case enumConnectionTypes.Twitter
                        _Twitter.Refresh(Forced)
                    Case enumConnectionTypes.JSONFile
                        If _Level = enumConnectionLevel.Query Then
                            _JSONFile.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.oData
                        If _Level = enumConnectionLevel.Query Then
                            _oData.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DynamicLikes
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicLikes.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DynamicNews
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicNews.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DynamicWeather
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicWeather.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.GoogleCalendar
                        If _Level = enumConnectionLevel.Query Then
                            _GoogleCalendar.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.GoogleSheets
                        If _Level = enumConnectionLevel.Query Then
                            _GoogleSheets.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftSharePoint
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftSharePoint.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicWeatherForecastIO.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftExchange
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftExchange.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftOutlook
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftOutlook.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.MicrosoftYammer
                        If _Level = enumConnectionLevel.Query Then
                            _Microsoftyammer.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DynamicNewsV2
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicNewsV2.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.OPC
                        If _Level = enumConnectionLevel.Query Then
                            _OPC.Refresh(Forced)
                        End If
                    Case enumConnectionTypes.DataPointWeather
                        If _Level = enumConnectionLevel.Query Then
                            _DataPointWeather.Refresh(Forced)
                        End If
                End Select

                ' GetData is evaluated up to three times just for this log line. The row and
                ' column counts describe whatever table the provider holds after the refresh.
                SyncLock modVersionSpecific.PPLIB.Logging
                    ' Worked trace: suppose the provider's GetData throws during this log line.
                    ' GetData's own catch has already marked the cycle and thrown. The catch below
                    ' then only logs a second line, "Error while refreshing Sales: Error while
                    ' refreshing Sales: ...", and Refresh returns without throwing. AndAlso
                    ' prevents GetData from being called at all when DisplayName is Nothing.
                    If Not _DisplayName Is Nothing AndAlso Not GetData() Is Nothing Then
                        ' A table of 10 rows and 4 columns logs "Refresh done Sales 10 rows and 4
                        ' columns."
                        LogMessageToFile("Refresh done " & _DisplayName & " " & GetData().Rows.Count & " rows and " & GetData().Columns.Count & " columns.")
                    End If
                End SyncLock
            Catch ex As System.Threading.ThreadAbortException
                'Do not show error when application is closing
            Catch ex As Exception
                ' ThreadAbortException is caught separately above. The runtime raises it again at
                ' the end of that catch block, so shutdown still proceeds and no error is
                ' recorded.
                _ErrorState = True
                Message = "Error while refreshing: " & ex.Message
                If Not _DisplayName Is Nothing Then
                    Message = "Error while refreshing " & _DisplayName & ": " & ex.Message
                End If
                LogMessageToFile(Message)

                ' A failure inside the provider's Refresh arrives here with the flag already
                ' cleared at the start of this call. Unless something in between has already
                ' thrown, the failure is rethrown to the caller.
                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    Throw New Exception(Message)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns 0 when the provider does not refresh continuously, the provider's own rate when
        ''' it does, and -1 for an unknown type. This lets a scheduler tell "no schedule" apart from
        ''' "no provider". The units are whatever the provider stores. The active provider must
        ''' exist, or this throws NullReferenceException.
        ''' </summary>
        Public Function RefreshRate() As Double
            ' RefreshRate has no Try. A missing provider of a known type throws straight to the
            ' caller, outside the throw-once rule, and _ErrorState is not touched.
            Select Case _Type
                Case enumConnectionTypes.Excel
                    ' Worked example: a provider with RefreshRate 30 but RefreshContinuously False
                    ' yields 0. The stored rate is ignored until continuous refresh is switched
                    ' on.
                    If _Excel.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _Excel.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftAccess
                    If _MicrosoftAccess.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MicrosoftAccess.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftSQLServer
                    If _MicrosoftSQLServer.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MicrosoftSQLServer.RefreshRate
                    End If
                Case enumConnectionTypes.MySQL
                    If _MySQL.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MySQL.RefreshRate
                    End If
                Case enumConnectionTypes.Oracle
                    If _Oracle.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _Oracle.RefreshRate
                    End If
                Case enumConnectionTypes.ODBC
                    If _ODBC.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _ODBC.RefreshRate
                    End If
                Case enumConnectionTypes.OLEDB
                    If _OLEDB.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _OLEDB.RefreshRate
                    End If
                Case enumConnectionTypes.TextFile
                    If _TextFile.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _TextFile.RefreshRate
                    End If
                Case enumConnectionTypes.XMLFile
                    If _XMLFile.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _XMLFile.RefreshRate
                    End If
                Case enumConnectionTypes.RSSFeed
                    If _RSSFeed.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _RSSFeed.RefreshRate
                    End If
                Case enumConnectionTypes.Twitter
                    If _Twitter.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _Twitter.RefreshRate
                    End If
                Case enumConnectionTypes.JSONFile
                    If _JSONFile.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _JSONFile.RefreshRate
                    End If
                Case enumConnectionTypes.oData
                    If _oData.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _oData.RefreshRate
                    End If
                Case enumConnectionTypes.DynamicLikes
                    If _DynamicLikes.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DynamicLikes.RefreshRate
                    End If
                Case enumConnectionTypes.DynamicNews
                    If _DynamicNews.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DynamicNews.RefreshRate
                    End If
                Case enumConnectionTypes.DynamicWeather
                    If _DynamicWeather.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DynamicWeather.RefreshRate
                    End If
                Case enumConnectionTypes.GoogleCalendar
                    If _GoogleCalendar.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _GoogleCalendar.RefreshRate
                    End If
                Case enumConnectionTypes.GoogleSheets
                    If _GoogleSheets.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _GoogleSheets.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftSharePoint
                    If _MicrosoftSharePoint.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MicrosoftSharePoint.RefreshRate
                    End If
                Case enumConnectionTypes.DynamicWeatherForecastIO
                    If _DynamicWeatherForecastIO.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DynamicWeatherForecastIO.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftExchange
                    If _MicrosoftExchange.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MicrosoftExchange.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftOutlook
                    If _MicrosoftOutlook.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _MicrosoftOutlook.RefreshRate
                    End If
                Case enumConnectionTypes.MicrosoftYammer
                    If _Microsoftyammer.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _Microsoftyammer.RefreshRate
                    End If
                Case enumConnectionTypes.DynamicNewsV2
                    If _DynamicNewsV2.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DynamicNewsV2.RefreshRate
                    End If
                Case enumConnectionTypes.OPC
                    If _OPC.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _OPC.RefreshRate
                    End If
                Case enumConnectionTypes.DataPointWeather
                    If _DataPointWeather.RefreshContinuously = False Then
                        RefreshRate = 0
                    Else
                        RefreshRate = _DataPointWeather.RefreshRate
                    End If
                Case Else
                    ' Return -1 and the assignments to RefreshRate in the other branches both set
                    ' the function result. Return also leaves the function immediately.
                    Return -1
            End Select
        End Function

        ''' <summary>
        ''' Clears the provider's new data marker for Query level connections. Every exception,
        ''' including a missing provider, is swallowed, so this never throws.
        ''' </summary>
        Public Sub ResetNewData()
            ' Like HasNewData, this checks Level for TextFile, RSSFeed and Twitter, even though
            ' GetData and Refresh serve them at any level. At other levels their marker is neither
            ' read nor cleared here.
            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        If _Level = enumConnectionLevel.Query Then
                            _Excel.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftAccess
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftAccess.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftSQLServer
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftSQLServer.ResetNewData()
                        End If
                    Case enumConnectionTypes.MySQL
                        If _Level = enumConnectionLevel.Query Then
                            _MySQL.ResetNewData()
                        End If
                    Case enumConnectionTypes.Oracle
                        If _Level = enumConnectionLevel.Query Then
                            _Oracle.ResetNewData()
                        End If
                    Case enumConnectionTypes.ODBC
                        If _Level = enumConnectionLevel.Query Then
                            _ODBC.ResetNewData()
                        End If
                    Case enumConnectionTypes.OLEDB
                        If _Level = enumConnectionLevel.Query Then
                            _OLEDB.ResetNewData()
                        End If
                    Case enumConnectionTypes.TextFile
                        If _Level = enumConnectionLevel.Query Then
                            _TextFile.ResetNewData()
                        End If
                    Case enumConnectionTypes.XMLFile
                        If _Level = enumConnectionLevel.Query Then
                            _XMLFile.ResetNewData()
                        End If
                    Case enumConnectionTypes.RSSFeed
                        If _Level = enumConnectionLevel.Query Then
                            _RSSFeed.ResetNewData()
                        End If
                    Case enumConnectionTypes.Twitter
                        If _Level = enumConnectionLevel.Query Then
                            _Twitter.ResetNewData()
                        End If
                    Case enumConnectionTypes.JSONFile
                        If _Level = enumConnectionLevel.Query Then
                            _JSONFile.ResetNewData()
                        End If
                    Case enumConnectionTypes.oData
                        If _Level = enumConnectionLevel.Query Then
                            _oData.ResetNewData()
                        End If
                    Case enumConnectionTypes.DynamicLikes
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicLikes.ResetNewData()
                        End If
                    Case enumConnectionTypes.DynamicNews
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicNews.ResetNewData()
                        End If
                    Case enumConnectionTypes.DynamicWeather
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicWeather.ResetNewData()
                        End If
                    Case enumConnectionTypes.GoogleCalendar
                        If _Level = enumConnectionLevel.Query Then
                            _GoogleCalendar.ResetNewData()
                        End If
                    Case enumConnectionTypes.GoogleSheets
                        If _Level = enumConnectionLevel.Query Then
                            _GoogleSheets.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftSharePoint
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftSharePoint.ResetNewData()
                        End If
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicWeatherForecastIO.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftExchange
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftExchange.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftOutlook
                        If _Level = enumConnectionLevel.Query Then
                            _MicrosoftOutlook.ResetNewData()
                        End If
                    Case enumConnectionTypes.MicrosoftYammer
                        If _Level = enumConnectionLevel.Query Then
                            _Microsoftyammer.ResetNewData()
                        End If
                    Case enumConnectionTypes.DynamicNewsV2
                        If _Level = enumConnectionLevel.Query Then
                            _DynamicNewsV2.ResetNewData()
                        End If
                    Case enumConnectionTypes.OPC
                        If _Level = enumConnectionLevel.Query Then
                            _OPC.ResetNewData()
                        End If
                    Case enumConnectionTypes.DataPointWeather
                        If _Level = enumConnectionLevel.Query Then
                            _DataPointWeather.ResetNewData()
                        End If
                End Select
            Catch ex As System.Threading.ThreadAbortException
                'Do not show error when application is closing
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns the provider's new data marker only for Query level connections. A non-Query
        ''' level, an unknown type or any exception yields False, the Boolean default.
        ''' </summary>
        Public Function HasNewData() As Boolean
            ' This local shares its name with the class's NewData event and hides it inside this
            ' function. It only carries the provider's value to Return.
            Dim NewData As Boolean
            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        If _Level = enumConnectionLevel.Query Then
                            ' This function does not clear the marker itself. ResetNewData is the
                            ' member that asks the provider to clear it.
                            NewData = _Excel.HasNewData
                            ' Each case returns from inside its If. When the level is not Query,
                            ' the If is skipped, control leaves the Select and the function ends
                            ' with its default False.
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftAccess
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MicrosoftAccess.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftSQLServer
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MicrosoftSQLServer.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MySQL
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MySQL.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.Oracle
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _Oracle.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.ODBC
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _ODBC.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.OLEDB
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _OLEDB.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.TextFile
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _TextFile.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.XMLFile
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _XMLFile.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.RSSFeed
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _RSSFeed.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.Twitter
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _Twitter.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.JSONFile
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _JSONFile.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.oData
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _oData.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DynamicLikes
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DynamicLikes.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DynamicNews
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DynamicNews.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DynamicWeather
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DynamicWeather.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.GoogleCalendar
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _GoogleCalendar.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.GoogleSheets
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _GoogleSheets.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftSharePoint
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MicrosoftSharePoint.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DynamicWeatherForecastIO.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftExchange
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MicrosoftExchange.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftOutlook
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _MicrosoftOutlook.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.MicrosoftYammer
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _Microsoftyammer.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DynamicNewsV2
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DynamicNewsV2.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.OPC
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _OPC.HasNewData
                            Return NewData
                        End If
                    Case enumConnectionTypes.DataPointWeather
                        If _Level = enumConnectionLevel.Query Then
                            NewData = _DataPointWeather.HasNewData
                            Return NewData
                        End If
                End Select
            Catch ex As System.Threading.ThreadAbortException
                'Do not show error when application is closing
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Lists the objects the provider can read from. TextFile, RSSFeed and Twitter return
        ''' Nothing on purpose. DynamicLikes, DynamicNews, GoogleCalendar, GoogleSheets and
        ''' DynamicNewsV2 fall into Case Else and also return Nothing, so callers must handle a
        ''' Nothing list.
        ''' </summary>
        Public Function DataObjects() As List(Of String)
            ' No Level check is made, so objects are listed at any level.
            Dim Message As String

            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        ' Excel is dispatched without the Nothing guard used in GetData. An Excel
                        ' connection with no provider therefore goes through the catch and the
                        ' throw-once rule here.
                        DataObjects = _Excel.DataObjects
                    Case enumConnectionTypes.MicrosoftAccess
                        DataObjects = _MicrosoftAccess.DataObjects
                    Case enumConnectionTypes.MicrosoftSQLServer
                        DataObjects = _MicrosoftSQLServer.DataObjects
                    Case enumConnectionTypes.MySQL
                        DataObjects = _MySQL.DataObjects
                    Case enumConnectionTypes.Oracle
                        DataObjects = _Oracle.DataObjects
                    Case enumConnectionTypes.ODBC
                        DataObjects = _ODBC.DataObjects
                    Case enumConnectionTypes.OLEDB
                        DataObjects = _OLEDB.DataObjects
                    Case enumConnectionTypes.TextFile
                        ' Returns Nothing without touching _TextFile. This case cannot fail on a
                        ' missing provider, and the same holds for the RSSFeed and Twitter cases.
                        DataObjects = Nothing
                    Case enumConnectionTypes.XMLFile
                        DataObjects = _XMLFile.DataObjects
                    Case enumConnectionTypes.RSSFeed
                        DataObjects = Nothing
                    Case enumConnectionTypes.Twitter
                        DataObjects = Nothing
                    Case enumConnectionTypes.JSONFile
                        DataObjects = _JSONFile.DataObjects
                    Case enumConnectionTypes.oData
                        DataObjects = _oData.DataObjects
                    Case enumConnectionTypes.DynamicWeather
                        ' DynamicWeather has a case here, while DynamicLikes and DynamicNews fall
                        ' through to Case Else.
                        DataObjects = _DynamicWeather.DataObjects
                    Case enumConnectionTypes.MicrosoftSharePoint
                        DataObjects = _MicrosoftSharePoint.DataObjects
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        DataObjects = _DynamicWeatherForecastIO.DataObjects
                    Case enumConnectionTypes.MicrosoftExchange
                        DataObjects = _MicrosoftExchange.DataObjects
                    Case enumConnectionTypes.MicrosoftOutlook
                        DataObjects = _MicrosoftOutlook.DataObjects
                    Case enumConnectionTypes.MicrosoftYammer
                        DataObjects = _Microsoftyammer.DataObjects
                    Case enumConnectionTypes.OPC
                        DataObjects = _OPC.DataObjects
                    Case enumConnectionTypes.DataPointWeather
                        DataObjects = _DataPointWeather.DataObjects
                    Case Else
                        DataObjects = Nothing
                End Select
            Catch ex As Exception
                _ErrorState = True
                Message = "Error dataobjects: " & ex.Message
                If Not _DisplayName Is Nothing Then
                    ' Trim is applied to DisplayName only in this message. A name of "  Sales "
                    ' produces "Error while retrieving data objects Sales: ...".
                    Message = "Error while retrieving data objects " & _DisplayName.Trim & ": " & ex.Message
                End If
                LogMessageToFile(Message)

                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    Throw New Exception(Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the provider's column names, or Nothing for an unknown type. A missing provider
        ''' ends in the throw-once error path, and after the first error the function returns
        ''' Nothing.
        ''' </summary>
        Public Function Columns() As List(Of String)
            ' Every known type is dispatched to its provider with no Level check. A connection
            ' below Query level still reports the provider's column names.
            Dim Message As String

            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        Columns = _Excel.Columns
                    Case enumConnectionTypes.MicrosoftAccess
                        Columns = _MicrosoftAccess.Columns
                    Case enumConnectionTypes.MicrosoftSQLServer
                        Columns = _MicrosoftSQLServer.Columns
                    Case enumConnectionTypes.MySQL
                        Columns = _MySQL.Columns
                    Case enumConnectionTypes.Oracle
                        Columns = _Oracle.Columns
                    Case enumConnectionTypes.ODBC
                        Columns = _ODBC.Columns
                    Case enumConnectionTypes.OLEDB
                        Columns = _OLEDB.Columns
                    Case enumConnectionTypes.TextFile
                        Columns = _TextFile.Columns
                    Case enumConnectionTypes.XMLFile
                        Columns = _XMLFile.Columns
                    Case enumConnectionTypes.RSSFeed
                        Columns = _RSSFeed.Columns
                    Case enumConnectionTypes.Twitter
                        Columns = _Twitter.Columns
                    Case enumConnectionTypes.JSONFile
                        Columns = _JSONFile.Columns
                    Case enumConnectionTypes.oData
                        Columns = _oData.Columns
                    Case enumConnectionTypes.DynamicLikes
                        Columns = _DynamicLikes.Columns
                    Case enumConnectionTypes.DynamicNews
                        Columns = _DynamicNews.Columns
                    Case enumConnectionTypes.DynamicWeather
                        Columns = _DynamicWeather.Columns
                    Case enumConnectionTypes.GoogleCalendar
                        Columns = _GoogleCalendar.Columns
                    Case enumConnectionTypes.GoogleSheets
                        Columns = _GoogleSheets.Columns
                    Case enumConnectionTypes.MicrosoftSharePoint
                        Columns = _MicrosoftSharePoint.Columns
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        Columns = _DynamicWeatherForecastIO.Columns
                    Case enumConnectionTypes.MicrosoftExchange
                        Columns = _MicrosoftExchange.Columns
                    Case enumConnectionTypes.MicrosoftOutlook
                        Columns = _MicrosoftOutlook.Columns
                    Case enumConnectionTypes.MicrosoftYammer
                        Columns = _Microsoftyammer.Columns
                    Case enumConnectionTypes.DynamicNewsV2
                        Columns = _DynamicNewsV2.Columns
                    Case enumConnectionTypes.OPC
                        Columns = _OPC.Columns
                    Case enumConnectionTypes.DataPointWeather
                        Columns = _DataPointWeather.Columns
                    Case Else
                        Columns = Nothing
                End Select
            Catch ex As Exception
                _ErrorState = True
                Message = "Error columns: " & ex.Message
                ' Concatenating with & treats a Nothing DisplayName as empty text. With no name,
                ' the message is "Error while retrieving columns : " followed by the provider's
                ' message.
                Message = "Error while retrieving columns " & _DisplayName & ": " & ex.Message
                LogMessageToFile(Message)

                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    Throw New Exception(Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reports whether the provider lays its columns out right to left. An unknown type returns
        ''' False, and failures follow the throw-once rule.
        ''' </summary>
        Public Function ColumnsRightToLeft() As Boolean
            ' Like Columns, this dispatches at any level. A missing provider raises
            ' NullReferenceException, which the catch turns into the throw-once message.
            Dim Message As String

            Try
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        ColumnsRightToLeft = _Excel.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftAccess
                        ColumnsRightToLeft = _MicrosoftAccess.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftSQLServer
                        ColumnsRightToLeft = _MicrosoftSQLServer.ColumnsRightToLeft
                    Case enumConnectionTypes.MySQL
                        ColumnsRightToLeft = _MySQL.ColumnsRightToLeft
                    Case enumConnectionTypes.Oracle
                        ColumnsRightToLeft = _Oracle.ColumnsRightToLeft
                    Case enumConnectionTypes.ODBC
                        ColumnsRightToLeft = _ODBC.ColumnsRightToLeft
                    Case enumConnectionTypes.OLEDB
                        ColumnsRightToLeft = _OLEDB.ColumnsRightToLeft
                    Case enumConnectionTypes.TextFile
                        ColumnsRightToLeft = _TextFile.ColumnsRightToLeft
                    Case enumConnectionTypes.XMLFile
                        ColumnsRightToLeft = _XMLFile.ColumnsRightToLeft
                    Case enumConnectionTypes.RSSFeed
                        ColumnsRightToLeft = _RSSFeed.ColumnsRightToLeft
                    Case enumConnectionTypes.Twitter
                        ColumnsRightToLeft = _Twitter.ColumnsRightToLeft
                    Case enumConnectionTypes.JSONFile
                        ColumnsRightToLeft = _JSONFile.ColumnsRightToLeft
                    Case enumConnectionTypes.oData
                        ColumnsRightToLeft = _oData.ColumnsRightToLeft
                    Case enumConnectionTypes.DynamicLikes
                        ColumnsRightToLeft = _DynamicLikes.ColumnsRightToLeft
                    Case enumConnectionTypes.DynamicNews
                        ColumnsRightToLeft = _DynamicNews.ColumnsRightToLeft
                    Case enumConnectionTypes.DynamicWeather
                        ColumnsRightToLeft = _DynamicWeather.ColumnsRightToLeft
                    Case enumConnectionTypes.GoogleCalendar
                        ColumnsRightToLeft = _GoogleCalendar.ColumnsRightToLeft
                    Case enumConnectionTypes.GoogleSheets
                        ColumnsRightToLeft = _GoogleSheets.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftSharePoint
                        ColumnsRightToLeft = _MicrosoftSharePoint.ColumnsRightToLeft
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        ColumnsRightToLeft = _DynamicWeatherForecastIO.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftExchange
                        ColumnsRightToLeft = _MicrosoftExchange.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftOutlook
                        ColumnsRightToLeft = _MicrosoftOutlook.ColumnsRightToLeft
                    Case enumConnectionTypes.MicrosoftYammer
                        ColumnsRightToLeft = _Microsoftyammer.ColumnsRightToLeft
                    Case enumConnectionTypes.DynamicNewsV2
                        ColumnsRightToLeft = _DynamicNewsV2.ColumnsRightToLeft
                    Case enumConnectionTypes.OPC
                        ColumnsRightToLeft = _OPC.ColumnsRightToLeft
                    Case enumConnectionTypes.DataPointWeather
                        ColumnsRightToLeft = _DataPointWeather.ColumnsRightToLeft
                    Case Else
                        ' Return False leaves the function from inside the Try, and the catch is
                        ' not involved.
                        Return False
                End Select
            Catch ex As Exception
                _ErrorState = True
                Message = "Error ColumnsRightToLeft: " & ex.Message
                ' As in Columns, a Nothing DisplayName leaves an empty gap before the colon.
                Message = "Error while retrieving ColumnsRightToLeft " & _DisplayName & ": " & ex.Message
                LogMessageToFile(Message)

                If _ErrorStateGiven = False Then
                    _ErrorStateGiven = True
                    Throw New Exception(Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads and writes the active provider's auto refresh flag. For an unknown type the getter
        ''' returns False and the setter does nothing. Every known type needs its provider to exist.
        ''' </summary>
        Public Property AutoRefresh() As Boolean
            Get
                ' The getter has no Try and no Nothing checks. A missing provider of a known type
                ' throws NullReferenceException from the getter itself.
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        Return _Excel.AutoRefresh
                    Case enumConnectionTypes.MicrosoftAccess
                        Return _MicrosoftAccess.AutoRefresh
                    Case enumConnectionTypes.MicrosoftSQLServer
                        Return _MicrosoftSQLServer.AutoRefresh
                    Case enumConnectionTypes.MySQL
                        Return _MySQL.AutoRefresh
                    Case enumConnectionTypes.Oracle
                        Return _Oracle.AutoRefresh
                    Case enumConnectionTypes.ODBC
                        Return _ODBC.AutoRefresh
                    Case enumConnectionTypes.OLEDB
                        Return _OLEDB.AutoRefresh
                    Case enumConnectionTypes.TextFile
                        Return _TextFile.AutoRefresh
                    Case enumConnectionTypes.XMLFile
                        Return _XMLFile.AutoRefresh
                    Case enumConnectionTypes.RSSFeed
                        Return _RSSFeed.AutoRefresh
                    Case enumConnectionTypes.Twitter
                        Return _Twitter.AutoRefresh
                    Case enumConnectionTypes.JSONFile
                        Return _JSONFile.AutoRefresh
                    Case enumConnectionTypes.oData
                        Return _oData.AutoRefresh
                    Case enumConnectionTypes.DynamicLikes
                        Return _DynamicLikes.AutoRefresh
                    Case enumConnectionTypes.DynamicNews
                        Return _DynamicNews.AutoRefresh
                    Case enumConnectionTypes.DynamicWeather
                        Return _DynamicWeather.AutoRefresh
                    Case enumConnectionTypes.GoogleCalendar
                        Return _GoogleCalendar.AutoRefresh
                    Case enumConnectionTypes.GoogleSheets
                        Return _GoogleSheets.AutoRefresh
                    Case enumConnectionTypes.MicrosoftSharePoint
                        Return _MicrosoftSharePoint.AutoRefresh
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        Return _DynamicWeatherForecastIO.AutoRefresh
                    Case enumConnectionTypes.MicrosoftExchange
                        Return _MicrosoftExchange.AutoRefresh
                    Case enumConnectionTypes.MicrosoftOutlook
                        Return _MicrosoftOutlook.AutoRefresh
                    Case enumConnectionTypes.MicrosoftYammer
                        Return _Microsoftyammer.AutoRefresh
                    Case enumConnectionTypes.DynamicNewsV2
                        Return _DynamicNewsV2.AutoRefresh
                    Case enumConnectionTypes.OPC
                        Return _OPC.AutoRefresh
                    Case enumConnectionTypes.DataPointWeather
                        Return _DataPointWeather.AutoRefresh
                    Case Else
                        Return False
                End Select
            End Get
            Set(ByVal value As Boolean)
                ' Only the active provider is written. The value is stored in the presentation
                ' only if WriteTag runs afterwards and the provider's TagString includes it.
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        _Excel.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer.AutoRefresh = value
                    Case enumConnectionTypes.MySQL
                        _MySQL.AutoRefresh = value
                    Case enumConnectionTypes.Oracle
                        _Oracle.AutoRefresh = value
                    Case enumConnectionTypes.ODBC
                        _ODBC.AutoRefresh = value
                    Case enumConnectionTypes.OLEDB
                        _OLEDB.AutoRefresh = value
                    Case enumConnectionTypes.TextFile
                        _TextFile.AutoRefresh = value
                    Case enumConnectionTypes.XMLFile
                        _XMLFile.AutoRefresh = value
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed.AutoRefresh = value
                    Case enumConnectionTypes.Twitter
                        _Twitter.AutoRefresh = value
                    Case enumConnectionTypes.JSONFile
                        _JSONFile.AutoRefresh = value
                    Case enumConnectionTypes.oData
                        _oData.AutoRefresh = value
                    Case enumConnectionTypes.DynamicLikes
                        _DynamicLikes.AutoRefresh = value
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews.AutoRefresh = value
                    Case enumConnectionTypes.DynamicWeather
                        _DynamicWeather.AutoRefresh = value
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar.AutoRefresh = value
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint.AutoRefresh = value
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        _DynamicWeatherForecastIO.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook.AutoRefresh = value
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer.AutoRefresh = value
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2.AutoRefresh = value
                    Case enumConnectionTypes.OPC
                        _OPC.AutoRefresh = value
                    Case enumConnectionTypes.DataPointWeather
                        _DataPointWeather.AutoRefresh = value
                End Select

            End Set
        End Property

        ''' <summary>
        ''' ID names the stored tag and is what runtime shapes and slides are matched against in
        ''' DataConnection_NewData. Changing it after shapes are registered stops those shapes from
        ''' receiving data.
        ''' </summary>
        Public Property ID() As Double
            Get
                Return _ID
            End Get
            Set(ByVal value As Double)
                ' No check is made, so fractional or negative values are accepted and appear in
                ' the tag name as ToString renders them.
                _ID = value
            End Set
        End Property

        ''' <summary>
        ''' Persisted as the second header line. It must not contain a line feed, or the stored tag
        ''' no longer parses.
        ''' </summary>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                ' No check is made here, so the line-feed rule in the summary is left to the
                ' caller.
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Not persisted by WriteTag. It is used only in log lines and error messages. When it is
        ''' Nothing, Refresh writes no log lines and error messages omit the name.
        ''' </summary>
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal value As String)
                _DisplayName = value
            End Set
        End Property

        ''' <summary>
        ''' Only Query level connections forward Refresh, GetData, ResetNewData and HasNewData to
        ''' their provider. Other levels are stored and persisted but perform no data calls.
        ''' </summary>
        Public Property Level() As enumConnectionLevel
            Get
                Return _Level
            End Get
            Set(ByVal value As enumConnectionLevel)
                ' Switching to Query takes effect on the next Refresh or GetData. Nothing is
                ' reloaded when the property is assigned.
                _Level = value
            End Set
        End Property

        ''' <summary>
        ''' Setting Type builds a new provider with an empty tag, that is, with default settings. It
        ''' is also the only way to obtain a provider when the constructor received an empty tag.
        ''' Setting the same type again replaces the configured provider and loses its settings.
        ''' Fields of other types are left as they were.
        ''' </summary>
        Public Property Type() As enumConnectionTypes
            Get
                Return _Type
            End Get
            Set(ByVal value As enumConnectionTypes)
                ' _Type changes before the provider is built. If a provider constructor throws,
                ' _Type already holds the new value while the matching field keeps whatever it
                ' held before, possibly Nothing.
                _Type = value
                Dim Pres As Presentation
                ' Caching flag and variables are read again here, so a provider created through
                ' this setter reflects the presentation state at the moment Type is set.
                Pres = New Presentation(_Presentation, Nothing)
                ' The previous provider of another type is neither disposed nor cleared, so its
                ' events stay wired. If that leftover provider still raises NewData, its table is
                ' pushed into shapes matched on this _ID.
                Select Case _Type
                    Case enumConnectionTypes.Excel
                        ' An empty string stands where the constructor passes the full tag. The
                        ' new provider starts from whatever its constructor does with an empty
                        ' tag.
                        _Excel = New DP2010.DataProvider.Excel(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftAccess
                        _MicrosoftAccess = New DP2010.DataProvider.MicrosoftAccess(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftSQLServer
                        _MicrosoftSQLServer = New DP2010.DataProvider.MicrosoftSQLServer(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MySQL
                        _MySQL = New DP2010.DataProvider.MySQL(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.Oracle
                        _Oracle = New DP2010.DataProvider.Oracle(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.ODBC
                        _ODBC = New DP2010.DataProvider.ODBC(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.OLEDB
                        _OLEDB = New DP2010.DataProvider.OLEDB(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.TextFile
                        _TextFile = New DP2010.DataProvider.TextFile(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.XMLFile
                        _XMLFile = New DP2010.DataProvider.XMLFile(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.RSSFeed
                        _RSSFeed = New DP2010.DataProvider.RSSFeed(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.Twitter
                        _Twitter = New DP2010.DataProvider.Twitter(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.JSONFile
                        _JSONFile = New DP2010.DataProvider.JSONFile(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.oData
                        _oData = New DP2010.DataProvider.oData(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DynamicLikes
                        _DynamicLikes = New DP2010.DataProvider.DynamicLikes(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DynamicNews
                        _DynamicNews = New DP2010.DataProvider.DynamicNews(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DynamicWeather
                        _DynamicWeather = New DP2010.DataProvider.DynamicWeather(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.GoogleCalendar
                        _GoogleCalendar = New DP2010.DataProvider.GoogleCalendar(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.GoogleSheets
                        _GoogleSheets = New DP2010.DataProvider.GoogleSheets(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftSharePoint
                        _MicrosoftSharePoint = New DP2010.DataProvider.MicrosoftSharePoint(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DynamicWeatherForecastIO
                        _DynamicWeatherForecastIO = New DP2010.DataProvider.DynamicWeatherForecastIO(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftExchange
                        _MicrosoftExchange = New DP2010.DataProvider.MicrosoftExchange(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftOutlook
                        _MicrosoftOutlook = New DP2010.DataProvider.MicrosoftOutlook(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.MicrosoftYammer
                        _Microsoftyammer = New DP2010.DataProvider.MicrosoftYammer(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DynamicNewsV2
                        _DynamicNewsV2 = New DP2010.DataProvider.DynamicNewsV2(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.OPC
                        _OPC = New DP2010.DataProvider.OPCDatabase(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                    Case enumConnectionTypes.DataPointWeather
                        _DataPointWeather = New DP2010.DataProvider.DataPointWeather(_Presentation, Pres.UseDataCaching, Pres.Variables, "")
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Persisted as the fifth header line and restored from it by the constructor.
        ''' </summary>
        Public Property ConnectionID() As Double
            Get
                Return _ConnectionID
            End Get
            Set(ByVal value As Double)
                _ConnectionID = value
            End Set
        End Property

        ''' <summary>
        ''' Direct access to the concrete provider for design-time configuration. Assigning a
        ''' provider does not change _Type, so the dispatching members use it only when _Type
        ''' matches. These fields are declared WithEvents, so assignment moves the LogDebug,
        ''' LogEvent and NewData handlers from the old instance to the new one.
        ''' </summary>
        Public Property Excel() As DataProvider.Excel
            Get
                Return _Excel
            End Get
            Set(ByVal value As DataProvider.Excel)
                _Excel = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as Excel: the getter returns Nothing until the constructor, the Type setter
        ''' or this setter supplies an instance.
        ''' </summary>
        Public Property MicrosoftAccess() As DataProvider.MicrosoftAccess
            Get
                Return _MicrosoftAccess
            End Get
            Set(ByVal value As DataProvider.MicrosoftAccess)
                _MicrosoftAccess = value
            End Set
        End Property

        Public Property MicrosoftSQLServer() As DataProvider.MicrosoftSQLServer
            Get
                Return _MicrosoftSQLServer
            End Get
            Set(ByVal value As DataProvider.MicrosoftSQLServer)
                _MicrosoftSQLServer = value
            End Set
        End Property

        Public Property MySQL() As DataProvider.MySQL
            Get
                Return _MySQL
            End Get
            Set(ByVal value As DataProvider.MySQL)
                _MySQL = value
            End Set
        End Property

        Public Property Oracle() As DataProvider.Oracle
            Get
                Return _Oracle
            End Get
            Set(ByVal value As DataProvider.Oracle)
                _Oracle = value
            End Set
        End Property

        Public Property ODBC() As DataProvider.ODBC
            Get
                Return _ODBC
            End Get
            Set(ByVal value As DataProvider.ODBC)
                _ODBC = value
            End Set
        End Property

        Public Property OLEDB() As DataProvider.OLEDB
            Get
                Return _OLEDB
            End Get
            Set(ByVal value As DataProvider.OLEDB)
                _OLEDB = value
            End Set
        End Property

        Public Property TextFile() As DataProvider.TextFile
            Get
                Return _TextFile
            End Get
            Set(ByVal value As DataProvider.TextFile)
                _TextFile = value
            End Set
        End Property

        Public Property XMLFile() As DataProvider.XMLFile
            Get
                Return _XMLFile
            End Get
            Set(ByVal value As DataProvider.XMLFile)
                _XMLFile = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning a new RSSFeed while _Type is RSSFeed changes what WriteTag serializes, because
        ''' TagString is read from this field.
        ''' </summary>
        Public Property RSSFeed() As DataProvider.RSSFeed
            Get
                Return _RSSFeed
            End Get

            Set(ByVal value As DataProvider.RSSFeed)
                _RSSFeed = value
            End Set
        End Property

        Public Property Twitter() As DataProvider.Twitter
            Get
                Return _Twitter
            End Get

            Set(ByVal value As DataProvider.Twitter)
                _Twitter = value
            End Set
        End Property

        Public Property JSONFile() As DataProvider.JSONFile
            Get
                Return _JSONFile
            End Get
            Set(ByVal value As DataProvider.JSONFile)
                _JSONFile = value
            End Set
        End Property

        Public Property oData() As DataProvider.oData
            Get
                Return _oData
            End Get
            Set(ByVal value As DataProvider.oData)
                _oData = value
            End Set
        End Property

        Public Property DynamicLikes() As DataProvider.DynamicLikes
            Get
                Return _DynamicLikes
            End Get
            Set(ByVal value As DataProvider.DynamicLikes)
                _DynamicLikes = value
            End Set
        End Property

        Public Property DynamicNews() As DataProvider.DynamicNews
            Get
                Return _DynamicNews
            End Get
            Set(ByVal value As DataProvider.DynamicNews)
                _DynamicNews = value
            End Set
        End Property

        Public Property DynamicWeather() As DataProvider.DynamicWeather
            Get
                Return _DynamicWeather
            End Get
            Set(ByVal value As DataProvider.DynamicWeather)
                _DynamicWeather = value
            End Set
        End Property

        Public Property GoogleCalendar() As DataProvider.GoogleCalendar
            Get
                Return _GoogleCalendar
            End Get
            Set(ByVal value As DataProvider.GoogleCalendar)
                _GoogleCalendar = value
            End Set
        End Property

        Public Property GoogleSheets() As DataProvider.GoogleSheets
            Get
                Return _GoogleSheets
            End Get
            Set(ByVal value As DataProvider.GoogleSheets)
                _GoogleSheets = value
            End Set
        End Property

        Public Property MicrosoftSharePoint() As DataProvider.MicrosoftSharePoint
            Get
                Return _MicrosoftSharePoint
            End Get
            Set(ByVal value As DataProvider.MicrosoftSharePoint)
                _MicrosoftSharePoint = value
            End Set
        End Property

        Public Property DynamicWeatherForecastIO() As DataProvider.DynamicWeatherForecastIO
            Get
                Return _DynamicWeatherForecastIO
            End Get
            Set(ByVal value As DataProvider.DynamicWeatherForecastIO)
                _DynamicWeatherForecastIO = value
            End Set
        End Property

        Public Property MicrosoftExchange() As DataProvider.MicrosoftExchange
            Get
                Return _MicrosoftExchange
            End Get
            Set(ByVal value As DataProvider.MicrosoftExchange)
                _MicrosoftExchange = value
            End Set
        End Property

        ''' <summary>
        ''' Declared as Microsoftoutlook. Identifier case does not matter in Visual Basic, so
        ''' callers may write MicrosoftOutlook.
        ''' </summary>
        Public Property Microsoftoutlook() As DataProvider.MicrosoftOutlook
            Get
                Return _MicrosoftOutlook
            End Get
            Set(ByVal value As DataProvider.MicrosoftOutlook)
                _MicrosoftOutlook = value
            End Set
        End Property

        Public Property MicrosoftYammer() As DataProvider.MicrosoftYammer
            Get
                Return _Microsoftyammer
            End Get
            Set(ByVal value As DataProvider.MicrosoftYammer)
                _Microsoftyammer = value
            End Set
        End Property

        Public Property DynamicNewsV2() As DataProvider.DynamicNewsV2
            Get
                Return _DynamicNewsV2
            End Get
            Set(ByVal value As DataProvider.DynamicNewsV2)
                _DynamicNewsV2 = value
            End Set
        End Property

        ''' <summary>
        ''' The property type is OPCDatabase, although the member is named OPC.
        ''' </summary>
        Public Property OPC() As DataProvider.OPCDatabase
            Get
                Return _OPC
            End Get
            Set(ByVal value As DataProvider.OPCDatabase)
                _OPC = value
            End Set
        End Property

        Public Property DataPointWeather() As DataProvider.DataPointWeather
            Get
                Return _DataPointWeather
            End Get
            Set(ByVal value As DataProvider.DataPointWeather)
                _DataPointWeather = value
            End Set
        End Property

        Private Function NewConnectionNumber() As Double
            Dim Connections As Collection
            Dim NewNumber As Integer
            Dim TagName As String
            Dim TagValue As String = ""
            Dim Values() As String

            Connections = New Collection

            TagName = "PRESENTATIONPOINT DATAPOINT DATACONNECTION " & _ID.ToString
            For i As Integer = 1 To _Presentation.Tags.Count
                TagName = _Presentation.Tags.Name(i)
                TagValue = _Presentation.Tags.Value(i)
                If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT DATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT DATACONNECTION" Then
                    Values = Split(TagValue, vbLf)
                    _ID = ID
                    Connections.Add(_ID, ID.ToString)
                End If
            Next

            For NewNumber = 1 To 1000000
                If Not Connections.Contains(NewNumber.ToString) Then
                    NewConnectionNumber = NewNumber
                    Exit Function
                End If
            Next

            NewConnectionNumber = 1
        End Function

        ''' <summary>
        ''' Unlike the other dispatchers, this checks the provider for Nothing. It returns False
        ''' when there is no provider or the type is unknown, so it is safe to call right after an
        ''' empty-tag construction.
        ''' </summary>
        Public Function Level1Completed() As Boolean
            ' No Level check and no Try. An exception from the provider's own Level1Completed
            ' propagates to the caller unchanged.
            Select Case _Type
                Case enumConnectionTypes.Excel
                    If Not _Excel Is Nothing Then
                        Return _Excel.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftAccess
                    If Not _MicrosoftAccess Is Nothing Then
                        Return _MicrosoftAccess.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftSQLServer
                    If Not _MicrosoftSQLServer Is Nothing Then
                        Return _MicrosoftSQLServer.Level1Completed
                    End If
                Case enumConnectionTypes.MySQL
                    If Not _MySQL Is Nothing Then
                        Return _MySQL.Level1Completed
                    End If
                Case enumConnectionTypes.Oracle
                    If Not _Oracle Is Nothing Then
                        Return _Oracle.Level1Completed
                    End If
                Case enumConnectionTypes.ODBC
                    If Not _ODBC Is Nothing Then
                        Return _ODBC.Level1Completed
                    End If
                Case enumConnectionTypes.OLEDB
                    If Not _OLEDB Is Nothing Then
                        Return _OLEDB.Level1Completed
                    End If
                Case enumConnectionTypes.TextFile
                    If Not _TextFile Is Nothing Then
                        Return _TextFile.Level1Completed
                    End If
                Case enumConnectionTypes.XMLFile
                    If Not _XMLFile Is Nothing Then
                        Return _XMLFile.Level1Completed
                    End If
                Case enumConnectionTypes.RSSFeed
                    If Not _RSSFeed Is Nothing Then
                        Return _RSSFeed.Level1Completed
                    End If
                Case enumConnectionTypes.Twitter
                    If Not _Twitter Is Nothing Then
                        Return _Twitter.Level1Completed
                    End If
                Case enumConnectionTypes.JSONFile
                    If Not _JSONFile Is Nothing Then
                        Return _JSONFile.Level1Completed
                    End If
                Case enumConnectionTypes.oData
                    If Not _oData Is Nothing Then
                        Return _oData.Level1Completed
                    End If
                Case enumConnectionTypes.DynamicLikes
                    If Not _DynamicLikes Is Nothing Then
                        Return _DynamicLikes.Level1Completed
                    End If
                Case enumConnectionTypes.DynamicNews
                    If Not _DynamicNews Is Nothing Then
                        Return _DynamicNews.Level1Completed
                    End If
                Case enumConnectionTypes.DynamicWeather
                    If Not _DynamicWeather Is Nothing Then
                        Return _DynamicWeather.Level1Completed
                    End If
                Case enumConnectionTypes.GoogleCalendar
                    If Not _GoogleCalendar Is Nothing Then
                        Return _GoogleCalendar.Level1Completed
                    End If
                Case enumConnectionTypes.GoogleSheets
                    If Not _GoogleSheets Is Nothing Then
                        Return _GoogleSheets.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftSharePoint
                    If Not _MicrosoftSharePoint Is Nothing Then
                        Return _MicrosoftSharePoint.Level1Completed
                    End If
                Case enumConnectionTypes.DynamicWeatherForecastIO
                    If Not _DynamicWeatherForecastIO Is Nothing Then
                        Return _DynamicWeatherForecastIO.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftExchange
                    If Not _MicrosoftExchange Is Nothing Then
                        Return _MicrosoftExchange.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftOutlook
                    If Not _MicrosoftOutlook Is Nothing Then
                        Return _MicrosoftOutlook.Level1Completed
                    End If
                Case enumConnectionTypes.MicrosoftYammer
                    If Not _Microsoftyammer Is Nothing Then
                        Return _Microsoftyammer.Level1Completed
                    End If
                Case enumConnectionTypes.DynamicNewsV2
                    If Not _DynamicNewsV2 Is Nothing Then
                        Return _DynamicNewsV2.Level1Completed
                    End If
                Case enumConnectionTypes.OPC
                    If Not _OPC Is Nothing Then
                        Return _OPC.Level1Completed
                    End If
                Case enumConnectionTypes.DataPointWeather
                    If Not _DataPointWeather Is Nothing Then
                        Return _DataPointWeather.Level1Completed
                    End If
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Provider debug text is written under the shared logging lock, like every other log call
        ''' in this class.
        ''' </summary>
        Private Sub _Excel_LogDebug(ByVal Message As String) Handles _Excel.LogDebug
            ' Locks the shared Logging object, which orders this write against log writes from
            ' other connections' handlers and from Refresh. The lock is held only for this single
            ' write.
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        ''' <summary>
        ''' The entry type is prefixed to the text, for example "Warning timeout".
        ''' </summary>
        Private Sub _Excel_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _Excel.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                ' EventLogEntryType.ToString gives the member name, such as Error or Information.
                ' An error event with the text "connection refused" is logged as "Error connection
                ' refused".
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Relays the provider's table as this object's NewData event. That also triggers
        ''' DataConnection_NewData below, so shapes are updated even when no outside code
        ''' subscribes.
        ''' </summary>
        Private Sub _Excel_NewData(ByVal Data As System.Data.DataTable) Handles _Excel.NewData
            ' RaiseEvent runs the subscribed handlers one after another on the thread that raised
            ' the provider's event, before this method returns.
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftAccess_LogDebug(ByVal Message As String) Handles _MicrosoftAccess.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftAccess_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MicrosoftAccess.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Same relay as for Excel. The instance held in _MicrosoftAccess is the one wired, so a
        ''' provider assigned through the MicrosoftAccess property also relays through here.
        ''' </summary>
        Private Sub _MicrosoftAccess_NewData(ByVal Data As System.Data.DataTable) Handles _MicrosoftAccess.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftSQLServer_LogDebug(ByVal Message As String) Handles _MicrosoftSQLServer.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftSQLServer_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MicrosoftSQLServer.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftSQLServer_NewData(ByVal Data As System.Data.DataTable) Handles _MicrosoftSQLServer.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MySQL_LogDebug(ByVal Message As String) Handles _MySQL.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MySQL_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MySQL.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MySQL_NewData(ByVal Data As System.Data.DataTable) Handles _MySQL.NewData
            RaiseEvent NewData(Data)
        End Sub

        ''' <summary>
        ''' The ODBC handlers come before the Oracle ones, unlike the field order. Handles binds
        ''' each handler to its field, so their position in the class is irrelevant.
        ''' </summary>
        Private Sub _ODBC_LogDebug(ByVal Message As String) Handles _ODBC.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _ODBC_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _ODBC.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _ODBC_NewData(ByVal Data As System.Data.DataTable) Handles _ODBC.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _OLEDB_LogDebug(ByVal Message As String) Handles _OLEDB.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _OLEDB_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _OLEDB.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _OLEDB_NewData(ByVal Data As System.Data.DataTable) Handles _OLEDB.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _Oracle_LogDebug(ByVal Message As String) Handles _Oracle.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _Oracle_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _Oracle.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _Oracle_NewData(ByVal Data As System.Data.DataTable) Handles _Oracle.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _TextFile_LogDebug(ByVal Message As String) Handles _TextFile.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _TextFile_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _TextFile.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        ''' <summary>
        ''' TextFile tables can arrive here at any level, because Refresh calls this provider
        ''' whatever _Level is.
        ''' </summary>
        Private Sub _TextFile_NewData(ByVal Data As System.Data.DataTable) Handles _TextFile.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _XMLFile_LogDebug(ByVal Message As String) Handles _XMLFile.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _XMLFile_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _XMLFile.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _XMLFile_NewData(ByVal Data As System.Data.DataTable) Handles _XMLFile.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _RSSFeed_LogDebug(ByVal Message As String) Handles _RSSFeed.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _RSSFeed_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _RSSFeed.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _RSSFeed_NewData(ByVal Data As System.Data.DataTable) Handles _RSSFeed.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _Twitter_LogDebug(ByVal Message As String) Handles _Twitter.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _Twitter_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _Twitter.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        ''' <summary>
        ''' The Handles clause binds this to _Twitter.NewData.
        ''' </summary>
        Private Sub _RSSTwitter_NewData(ByVal Data As System.Data.DataTable) Handles _Twitter.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _JSONFile_LogDebug(ByVal Message As String) Handles _JSONFile.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _JSONFile_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _JSONFile.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _JSONFile_NewData(ByVal Data As System.Data.DataTable) Handles _JSONFile.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _oData_LogDebug(ByVal Message As String) Handles _oData.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _oData_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _oData.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _oData_NewData(ByVal Data As System.Data.DataTable) Handles _oData.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DynamicLikes_LogDebug(ByVal Message As String) Handles _DynamicLikes.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DynamicLikes_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DynamicLikes.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DynamicLikes_NewData(ByVal Data As System.Data.DataTable) Handles _DynamicLikes.NewData
            ' DynamicLikes has no case in Randomize or DataObjects, but its tables still reach
            ' shapes through this relay.
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DynamicNews_LogDebug(ByVal Message As String) Handles _DynamicNews.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DynamicNews_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DynamicNews.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DynamicNews_NewData(ByVal Data As System.Data.DataTable) Handles _DynamicNews.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DynamicWeather_LogDebug(ByVal Message As String) Handles _DynamicWeather.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DynamicWeather_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DynamicWeather.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DynamicWeather_NewData(ByVal Data As System.Data.DataTable) Handles _DynamicWeather.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _GoogleCalendar_LogDebug(ByVal Message As String) Handles _GoogleCalendar.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _GoogleCalendar_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _GoogleCalendar.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _GoogleCalendar_NewData(ByVal Data As System.Data.DataTable) Handles _GoogleCalendar.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _GoogleSheets_LogDebug(ByVal Message As String) Handles _GoogleSheets.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _GoogleSheets_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _GoogleSheets.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _GoogleSheets_NewData(ByVal Data As System.Data.DataTable) Handles _GoogleSheets.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftSharePoint_LogDebug(ByVal Message As String) Handles _MicrosoftSharePoint.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftSharePoint_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MicrosoftSharePoint.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftSharePoint_NewData(ByVal Data As System.Data.DataTable) Handles _MicrosoftSharePoint.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DynamicWeatherForecastIO_LogDebug(ByVal Message As String) Handles _DynamicWeatherForecastIO.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DynamicWeatherForecastIO_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DynamicWeatherForecastIO.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DynamicWeatherForecastIO_NewData(ByVal Data As System.Data.DataTable) Handles _DynamicWeatherForecastIO.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftExchange_LogDebug(ByVal Message As String) Handles _MicrosoftExchange.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftExchange_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MicrosoftExchange.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftExchange_NewData(ByVal Data As System.Data.DataTable) Handles _MicrosoftExchange.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftOutlook_LogDebug(ByVal Message As String) Handles _MicrosoftOutlook.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftOutlook_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _MicrosoftOutlook.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftOutlook_NewData(ByVal Data As System.Data.DataTable) Handles _MicrosoftOutlook.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _MicrosoftYammer_LogDebug(ByVal Message As String) Handles _Microsoftyammer.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftYammer_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _Microsoftyammer.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _MicrosoftYammer_NewData(ByVal Data As System.Data.DataTable) Handles _Microsoftyammer.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DynamicNewsV2_LogDebug(ByVal Message As String) Handles _DynamicNewsV2.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DynamicNewsV2_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DynamicNewsV2.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DynamicNewsV2_NewData(ByVal Data As System.Data.DataTable) Handles _DynamicNewsV2.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _OPC_LogDebug(ByVal Message As String) Handles _OPC.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _OPC_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _OPC.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _OPC_NewData(ByVal Data As System.Data.DataTable) Handles _OPC.NewData
            RaiseEvent NewData(Data)
        End Sub

        Private Sub _DataPointWeather_LogDebug(ByVal Message As String) Handles _DataPointWeather.LogDebug
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Message)
            End SyncLock
        End Sub
        Private Sub _DataPointWeather_LogEvent(ByVal Type As System.Diagnostics.EventLogEntryType, ByVal Message As String) Handles _DataPointWeather.LogEvent
            SyncLock modVersionSpecific.PPLIB.Logging
                LogMessageToFile(Type.ToString & " " & Message)
            End SyncLock
        End Sub
        Private Sub _DataPointWeather_NewData(ByVal Data As System.Data.DataTable) Handles _DataPointWeather.NewData
            RaiseEvent NewData(Data)
        End Sub

        ''' <summary>
        ''' Pushes a fresh table from the active provider into every registered runtime shape and
        ''' slide during a show. Shapes are matched on DataConnectionID = _ID, so one shared
        ''' collection may hold controls of other connections; those are skipped. Slide visibility
        ''' is only evaluated when at least one runtime shape is registered, because the slide loop
        ''' sits inside the shape-count check.
        ''' </summary>
        Private Sub DataConnection_NewData(ByVal Data As System.Data.DataTable) Handles Me.NewData
            ' Both collections are created where they are declared, and no member of this class
            ' sets them to Nothing.
            If Not _RuntimeShapes Is Nothing Then
                If _RuntimeShapes.Count > 0 Then
                    ' Logged once per arriving table, without the connection's name, and only when
                    ' at least one shape is registered.
                    LogMessageToFile("DataConnection 'NewData' event arrived")
                    ' Only controls registered through AddRuntimeShape are visited. A table that
                    ' arrives before registration is not replayed to controls registered later.
                    For Each Shape As Runtime.SlideShowControl In _RuntimeShapes
                        ' Shape types other than the ten listed fall through this Select and
                        ' receive nothing.
                        Select Case Shape.ShapeType
                            Case DP2010.Design.Shape.enumShapeType.Textbox
                                Dim Textbox As Runtime.Textbox
                                ' The cast relies on Shape.Shape matching the declared ShapeType.
                                ' A mismatch throws InvalidCastException inside the event handler,
                                ' and the remaining shapes and all slides are then not updated for
                                ' this table.
                                Textbox = CType(Shape.Shape, Runtime.Textbox)
                                ' The test is exact Double equality. A control linked to
                                ' connection 3 receives data only from the DataConnection whose
                                ' _ID is exactly 3.
                                If Textbox.DataConnectionID = _ID Then
                                    ' Assigning DataTable is the only push into the control. What
                                    ' the control does with the table is decided by its own
                                    ' setter.
                                    Textbox.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Table
                                Dim STable As Runtime.Table
                                STable = CType(Shape.Shape, Runtime.Table)
                                If STable.DataConnectionID = _ID Then
                                    STable.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Chart
                                Dim Chart As Runtime.Chart
                                Chart = CType(Shape.Shape, Runtime.Chart)
                                If Chart.DataConnectionID = _ID Then
                                    Chart.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Graph
                                Dim Graph As Runtime.Graph
                                Graph = CType(Shape.Shape, Runtime.Graph)
                                If Graph.DataConnectionID = _ID Then
                                    Graph.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Image
                                Dim Image As Runtime.Image
                                Image = CType(Shape.Shape, Runtime.Image)
                                If Image.DataConnectionID = _ID Then
                                    Image.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Object
                                ' Runtime.Object is the project's runtime type. It needs the
                                ' Runtime qualifier because Object alone names the language's base
                                ' type.
                                Dim OleObject As Runtime.Object
                                OleObject = CType(Shape.Shape, Runtime.Object)
                                If OleObject.DataConnectionID = _ID Then
                                    OleObject.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Meter
                                Dim Meter As Runtime.Meter
                                Meter = CType(Shape.Shape, Runtime.Meter)
                                If Meter.DataConnectionID = _ID Then
                                    Meter.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Pointer
                                Dim Pointer As Runtime.Pointer
                                Pointer = CType(Shape.Shape, Runtime.Pointer)
                                ' ActivePresentation is assigned before the connection ID check.
                                ' Every pointer in the collection gets this presentation,
                                ' including pointers linked to another connection.
                                Pointer.ActivePresentation = _Presentation
                                If Pointer.DataConnectionID = _ID Then
                                    Pointer.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Audio
                                Dim Audio As Runtime.Audio
                                Audio = CType(Shape.Shape, Runtime.Audio)
                                If Audio.DataConnectionID = _ID Then
                                    Audio.DataTable = Data
                                End If
                            Case DP2010.Design.Shape.enumShapeType.Video
                                Dim Video As Runtime.Video
                                Video = CType(Shape.Shape, Runtime.Video)
                                If Video.DataConnectionID = _ID Then
                                    Video.DataTable = Data
                                End If
                        End Select
                    Next
                    ' Slides are visited after every shape has received the table. Each visibility
                    ' rule is given the same Data the shapes just got.
                    For Each RunTimeSlide As Runtime.SlideShowSlide In _RuntimeSlides
                        ' Declared as Object because Visible may return Nothing as well as a
                        ' Boolean.
                        Dim NewHide As Object
                        ' Item returns Nothing when the slide has no visibility rule for this
                        ' connection, and such slides are left untouched. Otherwise the slide's
                        ' Hidden flag is set to the negation of the returned value, so a true
                        ' result means the slide is shown.
                        NewHide = RunTimeSlide.Visible(_ID, Data)
                        If Not NewHide Is Nothing Then
                            ' The write and its log line only happen when the state actually
                            ' changes. On every refresh this avoids a COM write to the slide and a
                            ' log entry for each registered slide.
                            If RunTimeSlide.Slide.SlideShowTransition.Hidden <> Not NewHide Then
                                'check, because it can change visibility
                                RunTimeSlide.Slide.SlideShowTransition.Hidden = CType(Not NewHide, Microsoft.Office.Core.MsoTriState)
                                ' SlideIndex is read when the line is logged. The number logged is
                                ' the slide's current position, which may differ from the key it
                                ' was registered under if slides moved.
                                LogMessageToFile("DataConnection_NewData (" & _DisplayName & "): changing slide visibility. Slide Number " & RunTimeSlide.Slide.SlideIndex & ". Hidden = " & RunTimeSlide.Slide.SlideShowTransition.Hidden.ToString)
                            End If
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Collection.Add throws ArgumentException when the key is already present. A control must
        ''' be removed before it is added again under the same key.
        ''' </summary>
        Public Sub AddRuntimeShape(ByVal control As Runtime.SlideShowControl)
            ' Keys in a Visual Basic Collection ignore case, so "Chart1" and "chart1" collide.
            ' Insertion order is the order in which DataConnection_NewData updates the controls.
            _RuntimeShapes.Add(control, control.Key)
        End Sub

        ''' <summary>
        ''' An unknown key is ignored.
        ''' </summary>
        Public Sub RemoveRuntimeShape(ByVal key As String)
            ' Contains ignores case in the same way, so removing "CHART1" removes a control added
            ' as "Chart1".
            If _RuntimeShapes.Contains(key) Then
                _RuntimeShapes.Remove(key)
            End If
        End Sub

        ''' <summary>
        ''' Slides are keyed by their current SlideIndex, so a second registration for the same
        ''' index is dropped. If slides are reordered after registration, the stored key no longer
        ''' matches the slide's index.
        ''' </summary>
        Public Sub AddRuntimeSlide(ByVal Slide As Runtime.SlideShowSlide)
            Dim Key As String
            ' A slide at position 12 gives the key "12".
            Key = CStr(Slide.Slide.SlideIndex)
            ' A duplicate index is ignored, and the first registration for that index keeps its
            ' rule. AddRuntimeShape, by contrast, throws on a duplicate key.
            If Not _RuntimeSlides.Contains(Key) Then
                _RuntimeSlides.Add(Slide, Key)
            End If
        End Sub

        ''' <summary>
        ''' The key is the slide index as text, for example "4" for the fourth slide. An unknown key
        ''' is ignored.
        ''' </summary>
        Public Sub RemoveRuntimeSlide(ByVal key As String)
            ' Callers must pass the text AddRuntimeSlide built from SlideIndex at registration. If
            ' slides have moved since, the current index will not match.
            If _RuntimeSlides.Contains(key) Then
                _RuntimeSlides.Remove(key)
            End If
        End Sub
    End Class
End Namespace
