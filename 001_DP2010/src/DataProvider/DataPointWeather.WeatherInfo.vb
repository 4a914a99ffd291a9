Imports System.Xml
Imports DP2010.DataProvider.Common
Imports System.Runtime.InteropServices.Marshal

Namespace DataProvider
    Partial Public Class DataPointWeather

        Partial Public Class WeatherInfo

            'fields
            Private _xmlWeatherInfo As XmlDocument
            ''' <summary>
            ''' The stored code is joined into an element name as "lang_" &amp; code, so it must
            ''' match the reply's suffix character for character; for example "fr" looks up lang_fr
            ''' under current_condition.
            ''' </summary>
            Private _language As String = "en"
            ''' <summary>
            ''' GetIcon uses this text twice: it is handed to WeatherIconsFolder to pick the folder,
            ''' and it is searched for two phrases to pick the file extension.
            ''' </summary>
            Private _iconset As String

#Region " Constructors "

            ''' <summary>
            ''' ForC "F" selects Fahrenheit and IorM "I" selects miles. Any other value, including
            ''' lowercase, falls back to Celsius and km/h. The language always replaces the "en"
            ''' default.
            ''' </summary>
            Public Sub New(ByVal xmlWeatherInfo As XmlDocument, ByVal ForC As String, ByVal IorM As String, ByVal LanguageCode As String, ByVal IconSet As String)

                ' The three node fields below all come from this document's data element, looked
                ' up once here rather than on each property read.
                _xmlWeatherInfo = xmlWeatherInfo
                ' Units are stored as given and not converted here; each unit-dependent property
                ' checks them through Select Case when it is read.
                _forc = ForC
                _iorm = IorM
                _language = LanguageCode
                ' The icon set is not checked here; it is first used when ToDataTable calls
                ' GetIcon, so a bad value shows up there and not at construction.
                _iconset = IconSet

                ' Item returns the first child element with that name. A reply without a data
                ' element makes Item("data") Nothing, so this line throws and no WeatherInfo is
                ' created.
                _currentcondition = _xmlWeatherInfo.Item("data").Item("current_condition")
                ' GetElementsByTagName searches all descendants, so these lists include matching
                ' elements at any depth, not only direct children of data.
                _nowweather = _xmlWeatherInfo.Item("data").GetElementsByTagName("hourly")
                ' Unlike _currentcondition, which is one element or Nothing, these are node lists,
                ' so an absent tag gives an empty list rather than Nothing.
                _dailyweather = _xmlWeatherInfo.Item("data").GetElementsByTagName("weather")

            End Sub

#End Region

            ''' <summary>
            ''' Builds a single row with 165 columns: 33 for now and today, 12 for each of the ten
            ''' days, then 12 icon paths. Cells are filled by name, so the Add order above only sets
            ''' the layout consumers see.
            ''' </summary>
            Public Function ToDataTable() As DataTable
                ' The table gets no name and no primary key; it carries one row of values keyed by
                ' column name.
                Dim dataTable As New DataTable
                With dataTable
                    ' Type.GetType with the full name resolves the same core type as
                    ' GetType(DateTime); each column's type decides how the values assigned below
                    ' are converted when stored.
                    .Columns.Add("TodayDate", Type.GetType("System.DateTime"))
                    .Columns.Add("TodayDay", Type.GetType("System.String"))
                    .Columns.Add("NowWeatherCode", Type.GetType("System.String"))
                    .Columns.Add("NowWeatherDescription", Type.GetType("System.String"))
                    .Columns.Add("NowTemperature", Type.GetType("System.Double"))
                    .Columns.Add("NowFeelsLike", Type.GetType("System.Double"))
                    .Columns.Add("NowWindSpeed", Type.GetType("System.Double"))
                    .Columns.Add("NowWindDirDegree", Type.GetType("System.Double"))
                    .Columns.Add("NowWindDir16Point", Type.GetType("System.String"))
                    .Columns.Add("NowPrecipitation", Type.GetType("System.Double"))
                    .Columns.Add("NowHumidity", Type.GetType("System.Double"))
                    .Columns.Add("NowVisibility", Type.GetType("System.Double"))
                    .Columns.Add("NowPressure", Type.GetType("System.Double"))
                    .Columns.Add("NowUVIndex", Type.GetType("System.Double"))
                    .Columns.Add("TodayWeatherCode", Type.GetType("System.String"))
                    .Columns.Add("TodayWeatherDescription", Type.GetType("System.String"))
                    .Columns.Add("TodayTemperature", Type.GetType("System.Double"))
                    .Columns.Add("TodayFeelsLike", Type.GetType("System.Double"))
                    .Columns.Add("TodayMinTemp", Type.GetType("System.Double"))
                    .Columns.Add("TodayMaxTemp", Type.GetType("System.Double"))
                    .Columns.Add("TodayWindSpeed", Type.GetType("System.Double"))
                    .Columns.Add("TodayWindDirDegree", Type.GetType("System.Double"))
                    .Columns.Add("TodayWindDir16Point", Type.GetType("System.String"))
                    .Columns.Add("TodayPrecipitation", Type.GetType("System.Double"))
                    .Columns.Add("TodayHumidity", Type.GetType("System.Double"))
                    .Columns.Add("TodayVisibility", Type.GetType("System.Double"))
                    .Columns.Add("TodayPressure", Type.GetType("System.Double"))
                    ' Sun and moon times go into DateTime columns, so whatever the D0 properties
                    ' return must convert to a date when assigned; the table keeps no raw time
                    ' text.
                    .Columns.Add("TodaySunrise", Type.GetType("System.DateTime"))
                    .Columns.Add("TodaySunset", Type.GetType("System.DateTime"))
                    .Columns.Add("TodayMoonrise", Type.GetType("System.DateTime"))
                    .Columns.Add("TodayMoonset", Type.GetType("System.DateTime"))
                    .Columns.Add("TodaySunHours", Type.GetType("System.Double"))
                    .Columns.Add("TodayUVIndex", Type.GetType("System.Double"))
                    ' The loop variable is joined into each name, so i = 3 yields D3Date through
                    ' D3UVIndex. These strings must match the row(...) assignments below exactly,
                    ' because a name that does not exist makes the DataRow indexer throw
                    ' ArgumentException.
                    For i As Integer = 1 To 10
                        .Columns.Add("D" & i & "Date", Type.GetType("System.DateTime"))
                        .Columns.Add("D" & i & "Day", Type.GetType("System.String"))
                        .Columns.Add("D" & i & "WeatherCode", Type.GetType("System.String"))
                        .Columns.Add("D" & i & "WeatherDescription", Type.GetType("System.String"))
                        .Columns.Add("D" & i & "MinTemp", Type.GetType("System.Double"))
                        .Columns.Add("D" & i & "MaxTemp", Type.GetType("System.Double"))
                        .Columns.Add("D" & i & "Sunrise", Type.GetType("System.DateTime"))
                        .Columns.Add("D" & i & "Sunset", Type.GetType("System.DateTime"))
                        .Columns.Add("D" & i & "Moonrise", Type.GetType("System.DateTime"))
                        .Columns.Add("D" & i & "Moonset", Type.GetType("System.DateTime"))
                        .Columns.Add("D" & i & "SunHours", Type.GetType("System.Double"))
                        .Columns.Add("D" & i & "UVIndex", Type.GetType("System.Double"))
                    Next
                    ' Icon columns come after all forecast columns: one for now, one for today and
                    ' one for each forecast day, twelve in all.
                    .Columns.Add("NowWeatherIcon", Type.GetType("System.String"))
                    .Columns.Add("TodayWeatherIcon", Type.GetType("System.String"))
                    For i As Integer = 1 To 10
                        .Columns.Add("D" & i & "WeatherIcon", Type.GetType("System.String"))
                    Next
                End With

                ' Each property logs a failed lookup and ends its Get without Return, which yields
                ' the type's default. A missing element therefore puts 0 into a Double column, not
                ' DBNull.
                Dim row As DataRow = dataTable.NewRow

                'add
                row("TodayDate") = [Date]
                row("TodayDay") = Day
                row("NowWeatherCode") = NowWeatherCode
                row("NowWeatherDescription") = NowWeatherDescription
                ' A Double property assigned to a Double column needs no further conversion,
                ' because any parse failure already happened inside the property, where it was
                ' logged and gave 0.
                row("NowTemperature") = NowTemperature
                row("NowFeelsLike") = NowFeelsLike
                ' NowWindSpeed is a String, so the DataColumn converts it to Double here; text
                ' that does not parse as a number throws from this assignment and aborts
                ' ToDataTable instead of being logged by the property.
                row("NowWindSpeed") = NowWindSpeed
                row("NowWindDirDegree") = NowWindDirDegree
                row("NowWindDir16Point") = NowWindDir16Point
                row("NowPrecipitation") = NowPrecipitation
                row("NowHumidity") = NowHumidity
                row("NowVisibility") = NowVisibility
                row("NowPressure") = NowPressure
                row("NowUVIndex") = NowUVIndex
                row("TodayWeatherCode") = TodayWeatherCode
                row("TodayWeatherDescription") = TodayWeatherDescription
                row("TodayTemperature") = TodayTemperature
                row("TodayFeelsLike") = TodayFeelsLike
                ' Today's min and max, sun and moon times, sun hours and UV index come from the D0
                ' properties, while the other Today cells have their own Today properties.
                row("TodayMinTemp") = D0MinTemparature
                row("TodayMaxTemp") = D0MaxTemparature
                row("TodayWindSpeed") = TodayWindSpeed
                row("TodayWindDirDegree") = TodayWindDirDegree
                row("TodayWindDir16Point") = TodayWindDir16Point
                row("TodayPrecipitation") = TodayPrecipitation
                row("TodayHumidity") = TodayHumidity
                row("TodayVisibility") = TodayVisibility
                row("TodayPressure") = TodayPressure
                row("TodaySunrise") = D0SunRise
                row("TodaySunset") = D0SunSet
                row("TodayMoonrise") = D0MoonRise
                row("TodayMoonset") = D0MoonSet
                row("TodaySunHours") = D0SunHour
                row("TodayUVIndex") = D0UVIndex
                ' The blocks for D1 to D10 repeat the same twelve assignments. A column added in
                ' the loop above needs a line in every block, or its cell keeps the default of
                ' DBNull.
                row("D1Date") = D1Date
                row("D1Day") = D1Day
                row("D1WeatherCode") = D1WeatherCode
                row("D1WeatherDescription") = D1WeatherDescription
                row("D1MinTemp") = D1MinTemparature
                row("D1MaxTemp") = D1MaxTemparature
                row("D1Sunrise") = D1SunRise
                row("D1Sunset") = D1SunSet
                row("D1Moonrise") = D1MoonRise
                row("D1Moonset") = D1MoonSet
                row("D1SunHours") = D1SunHour
                row("D1UVIndex") = D1UVIndex
                row("D2Date") = D2Date
                row("D2Day") = D2Day
                row("D2WeatherCode") = D2WeatherCode
                row("D2WeatherDescription") = D2WeatherDescription
                row("D2MinTemp") = D2MinTemparature
                row("D2MaxTemp") = D2MaxTemparature
                row("D2Sunrise") = D2SunRise
                row("D2Sunset") = D2SunSet
                row("D2Moonrise") = D2MoonRise
                row("D2Moonset") = D2MoonSet
                row("D2SunHours") = D2SunHour
                row("D2UVIndex") = D2UVIndex
                row("D3Date") = D3Date
                row("D3Day") = D3Day
                row("D3WeatherCode") = D3WeatherCode
                row("D3WeatherDescription") = D3WeatherDescription
                row("D3MinTemp") = D3MinTemparature
                row("D3MaxTemp") = D3MaxTemparature
                row("D3Sunrise") = D3SunRise
                row("D3Sunset") = D3SunSet
                row("D3Moonrise") = D3MoonRise
                row("D3Moonset") = D3MoonSet
                row("D3SunHours") = D3SunHour
                row("D3UVIndex") = D3UVIndex
                row("D4Date") = D4Date
                row("D4Day") = D4Day
                row("D4WeatherCode") = D4WeatherCode
                row("D4WeatherDescription") = D4WeatherDescription
                row("D4MinTemp") = D4MinTemparature
                row("D4MaxTemp") = D4MaxTemparature
                row("D4Sunrise") = D4SunRise
                row("D4Sunset") = D4SunSet
                row("D4Moonrise") = D4MoonRise
                row("D4Moonset") = D4MoonSet
                row("D4SunHours") = D4SunHour
                row("D4UVIndex") = D4UVIndex
                row("D5Date") = D5Date
                row("D5Day") = D5Day
                row("D5WeatherCode") = D5WeatherCode
                row("D5WeatherDescription") = D5WeatherDescription
                row("D5MinTemp") = D5MinTemparature
                row("D5MaxTemp") = D5MaxTemparature
                row("D5Sunrise") = D5SunRise
                row("D5Sunset") = D5SunSet
                row("D5Moonrise") = D5MoonRise
                row("D5Moonset") = D5MoonSet
                row("D5SunHours") = D5SunHour
                row("D5UVIndex") = D5UVIndex
                row("D6Date") = D6Date
                row("D6Day") = D6Day
                row("D6WeatherCode") = D6WeatherCode
                row("D6WeatherDescription") = D6WeatherDescription
                row("D6MinTemp") = D6MinTemparature
                row("D6MaxTemp") = D6MaxTemparature
                row("D6Sunrise") = D6SunRise
                row("D6Sunset") = D6SunSet
                row("D6Moonrise") = D6MoonRise
                row("D6Moonset") = D6MoonSet
                row("D6SunHours") = D6SunHour
                row("D6UVIndex") = D6UVIndex
                row("D7Date") = D7Date
                row("D7Day") = D7Day
                row("D7WeatherCode") = D7WeatherCode
                row("D7WeatherDescription") = D7WeatherDescription
                row("D7MinTemp") = D7MinTemparature
                row("D7MaxTemp") = D7MaxTemparature
                row("D7Sunrise") = D7SunRise
                row("D7Sunset") = D7SunSet
                row("D7Moonrise") = D7MoonRise
                row("D7Moonset") = D7MoonSet
                row("D7SunHours") = D7SunHour
                row("D7UVIndex") = D7UVIndex
                row("D8Date") = D8Date
                row("D8Day") = D8Day
                row("D8WeatherCode") = D8WeatherCode
                row("D8WeatherDescription") = D8WeatherDescription
                row("D8MinTemp") = D8MinTemparature
                row("D8MaxTemp") = D8MaxTemparature
                row("D8Sunrise") = D8SunRise
                row("D8Sunset") = D8SunSet
                row("D8Moonrise") = D8MoonRise
                row("D8Moonset") = D8MoonSet
                row("D8SunHours") = D8SunHour
                row("D8UVIndex") = D8UVIndex
                row("D9Date") = D9Date
                row("D9Day") = D9Day
                row("D9WeatherCode") = D9WeatherCode
                row("D9WeatherDescription") = D9WeatherDescription
                row("D9MinTemp") = D9MinTemparature
                row("D9MaxTemp") = D9MaxTemparature
                row("D9Sunrise") = D9SunRise
                row("D9Sunset") = D9SunSet
                row("D9Moonrise") = D9MoonRise
                row("D9Moonset") = D9MoonSet
                row("D9SunHours") = D9SunHour
                row("D9UVIndex") = D9UVIndex
                ' D10 is the last day block; its twelve cells close the 153 forecast columns (33
                ' plus 10 times 12) that come before the icon columns.
                row("D10Date") = D10Date
                row("D10Day") = D10Day
                row("D10WeatherCode") = D10WeatherCode
                row("D10WeatherDescription") = D10WeatherDescription
                row("D10MinTemp") = D10MinTemparature
                row("D10MaxTemp") = D10MaxTemparature
                row("D10Sunrise") = D10SunRise
                row("D10Sunset") = D10SunSet
                row("D10Moonrise") = D10MoonRise
                row("D10Moonset") = D10MoonSet
                row("D10SunHours") = D10SunHour
                row("D10UVIndex") = D10UVIndex
                ' Icons use the same code properties, so a failed code lookup still gives a path:
                ' the folder followed by just ".png" or ".gif".
                row("NowWeatherIcon") = GetIcon(NowWeatherCode)
                ' Each GetIcon call reads the code property again, so a missing code element is
                ' logged once for the code column and once more here.
                row("TodayWeatherIcon") = GetIcon(TodayWeatherCode)
                row("D1WeatherIcon") = GetIcon(D1WeatherCode)
                row("D2WeatherIcon") = GetIcon(D2WeatherCode)
                row("D3WeatherIcon") = GetIcon(D3WeatherCode)
                row("D4WeatherIcon") = GetIcon(D4WeatherCode)
                row("D5WeatherIcon") = GetIcon(D5WeatherCode)
                row("D6WeatherIcon") = GetIcon(D6WeatherCode)
                row("D7WeatherIcon") = GetIcon(D7WeatherCode)
                row("D8WeatherIcon") = GetIcon(D8WeatherCode)
                row("D9WeatherIcon") = GetIcon(D9WeatherCode)
                row("D10WeatherIcon") = GetIcon(D10WeatherCode)

                ' The row stays detached until this Add; from here until the next line its state
                ' is Added.
                dataTable.Rows.Add(row)
                ' Row state becomes Unchanged. OpenDataWork accepts changes again after its own
                ' steps.
                dataTable.AcceptChanges()
                ' The caller gets a table with exactly one row.
                Return dataTable
            End Function

            ''' <summary>
            ''' The path is this icon set's folder plus the weather code and an extension. It is
            ''' ".gif" when the set name contains "animated gif" or "hd weather expansion pack",
            ''' ignoring case, and ".png" otherwise. A Nothing icon set throws here and fails the
            ''' whole ToDataTable.
            ''' </summary>
            Private Function GetIcon(ByVal id As String) As String
                ' The id is appended straight after this folder text; for id "200" and a set name
                ' containing neither phrase, the result is the folder text followed by 200.png.
                Dim url As String = WeatherIconsFolder(3, _iconset)

                ' Both tests lower-case the name first, so "Animated GIF" also matches; the two
                ' gif branches give the same result and differ only in the phrase they look for.
                If _iconset.ToLower.Contains("animated gif") Then
                    url &= id & ".gif"
                ElseIf _iconset.ToLower.Contains("hd weather expansion pack") Then
                    url &= id & ".gif"
                Else
                    ' Any set name containing neither phrase ends up here.
                    url &= id & ".png"
                End If

                Return url
            End Function

#Region " XPath Properties "

            ''' <summary>
            ''' Date and Day come from the local clock, not from the reply, so they show when the
            ''' table was built.
            ''' </summary>
            Public ReadOnly Property [Date]() As Date
                Get
                    Try
                        ' Today carries the local date with the time set to midnight, so the
                        ' TodayDate cell holds no time of day.
                        Return Today
                    Catch ex As Exception
                        LogMessageToFile("Property error Date: " & ex.Message)
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Date and Day each read Today separately, so a table built across midnight can show a
            ''' Date and a Day from different days.
            ''' </summary>
            Public ReadOnly Property Day() As String
                Get
                    Try
                        ' The abbreviation follows the current culture, not the configured
                        ' language.
                        Return Today.ToString("ddd")
                    Catch ex As Exception
                        LogMessageToFile("Property error Day: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property NowWeatherCode() As String
                Get
                    Try
                        ' The indexer yields Nothing when current_condition has no weatherCode
                        ' child, and reading InnerText then throws; the Catch logs it and the
                        ' property returns Nothing. If the reply had no current_condition element
                        ' at all, _currentcondition is Nothing and every Now property fails the
                        ' same way.
                        Return _currentcondition("weatherCode").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error NowWeatherCode: " & ex.Message)
                    End Try
                End Get
            End Property

            'get the proper language
            Public ReadOnly Property NowWeatherDescription() As String
                Get
                    ' The English text is read first so it survives when the lang_ element for the
                    ' chosen language is absent. That lookup then throws inside the inner Try and
                    ' is ignored. An empty language or "en" keeps the English text.
                    Try
                        Dim s As String
                        'english
                        s = _currentcondition("weatherDesc").InnerText
                        'foreign
                        Try
                            ' In Visual Basic, = on Strings treats Nothing like an empty string,
                            ' so a Nothing language also keeps the English text; And evaluates
                            ' both sides, which changes nothing here.
                            If _language <> "" And _language <> "en" Then
                                ' InnerText joins all text under the lang_ element, and it
                                ' replaces the English value only when that element exists.
                                s = _currentcondition("lang_" & _language).InnerText
                            End If
                        Catch ex As Exception
                        End Try
                        Return s
                    Catch ex As Exception
                        LogMessageToFile("Property error NowWeatherDescription: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property NowTemperature() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                ' The element text is a String and is converted to Double on
                                ' return using the current culture's number format.
                                Return _currentcondition("temp_F").InnerText
                            Case Else
                                Return _currentcondition("temp_C").InnerText
                        End Select
                    Catch ex As Exception
                        ' After logging, the Get ends without Return, so the caller sees 0, which
                        ' a reader of the table cannot tell apart from a real reading of zero
                        ' degrees.
                        LogMessageToFile("Property error NowTemperature: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property NowFeelsLike() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                ' Feels-like uses the same F switch as NowTemperature, so the two
                                ' cells are always in the same temperature unit.
                                Return _currentcondition("FeelsLikeF").InnerText
                            Case Else
                                Return _currentcondition("FeelsLikeC").InnerText
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error NowFeelsLike: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property NowWindSpeed() As String
                Get
                    ' This returns a String, and the value only becomes a Double when the row
                    ' stores it in the NowWindSpeed column.
                    Try
                        ' Miles are chosen only for the exact string "I"; any other value,
                        ' including Nothing, reads windspeedKmph.
                        Select Case _iorm
                            Case "I"
                                Return _currentcondition("windspeedMiles").InnerText
                            Case Else
                                Return _currentcondition("windspeedKmph").InnerText
                        End Select
                    Catch ex As Exception
                        ' On failure this returns Nothing rather than 0, unlike the Double
                        ' properties above.
                        LogMessageToFile("Property error NowWindSpeed: " & ex.Message)
                    End Try
                End Get
            End Property

#End Region

        End Class

    End Class
End Namespace
