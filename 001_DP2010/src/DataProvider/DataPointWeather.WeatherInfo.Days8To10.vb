Imports Newtonsoft.Json.Linq
Namespace DataProvider
Partial Public Class DataPointWeather
    Partial Public Class WeatherInfo

#Region "Public Properties"


#Region "Day 8"
        '8 days forecast
        Public ReadOnly Property D8MoonRise As Date
            Get
                ' The result is declared up front and returned once at the end, so every path,
                ' whether success, a failed IsDate check or the catch, leaves the getter with a
                ' defined value rather than relying on an implicit function result.
                Dim value As Date
                Try
                    ' When the text is not a date, nothing is logged and the Date default
                    ' (1/1/0001 midnight) is returned, the same value as after an error.
                    If IsDate(Me._dailyweather(8)("astronomy")("moonrise").InnerText) Then
                        ' The moonrise text is looked up a second time instead of being kept from
                        ' the check. The implicit String-to-Date conversion uses the current
                        ' culture, and the IsDate test just above, which follows the same culture
                        ' rules, is what keeps it from throwing.
                        value = Me._dailyweather(8)("astronomy")("moonrise").InnerText
                    End If
                Catch ex As Exception
                    ' Any exception from the nested lookups or from the conversion ends up here.
                    ' The message prefix names the property so a log line can be traced to this
                    ' getter, and value keeps its default.
                    modFunctions.LogMessageToFile("Property error D8MoonRise: " & ex.Message)
                End Try
                ' The same statement is reached after success, after non-date text and after a
                ' logged error, so a caller sees only the value and never which of these happened.
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Follows the D8MoonRise pattern but reads the moonset element of day 8.
        ''' </summary>
        Public ReadOnly Property D8MoonSet As Date
            Get
                Dim value As Date
                Try
                    If IsDate(Me._dailyweather(8)("astronomy")("moonset").InnerText) Then
                        value = Me._dailyweather(8)("astronomy")("moonset").InnerText
                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D8MoonSet: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' The unit setting only chooses between the mintempF and mintempC elements and no
        ''' conversion between scales happens here. Only the element for the current setting has to
        ''' exist.
        ''' </summary>
        Public ReadOnly Property D8MinTemparature As Double
            Get
                ' On any error this returns 0, which a caller cannot tell apart from a real
                ' reading of zero degrees.
                Dim value As Double
                Try
                    ' Only the exact value "F" selects Fahrenheit. Every other value of _forc,
                    ' including Nothing or an empty string, falls through to the Celsius element.
                    Select Case Me._forc
                        Case "F"
                            ' The text is converted using the current culture's number format.
                            value = CType(Me._dailyweather(8)("mintempF").InnerText, Double)
                        Case Else
                            ' Uses the same current-culture conversion as the Fahrenheit branch.
                            ' Text such as "n/a" throws, is logged, and the getter returns 0.
                            value = CType(Me._dailyweather(8)("mintempC").InnerText, Double)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D8MinTemparature: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Mirrors D8MinTemparature using the maxtempF and maxtempC elements, with the same 0
        ''' result on failure.
        ''' </summary>
        Public ReadOnly Property D8MaxTemparature As Double
            Get
                Dim value As Double
                Try
                    Select Case Me._forc
                        Case "F"
                            value = CType(Me._dailyweather(8)("maxtempF").InnerText, Double)
                        Case Else
                            value = CType(Me._dailyweather(8)("maxtempC").InnerText, Double)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D8MaxTemparature: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Unlike the temperature and UV getters, sun hours are parsed with the invariant culture,
        ''' so the decimal point is '.' whatever the machine's regional settings are.
        ''' </summary>
        Public ReadOnly Property D8SunHour As Double
            Get
                Dim value As Double
                Try
                    ' Both branches read sunHour, so the unit setting has no effect on this value.
                    Select Case Me._forc
                        Case "F"
                            ' For example, the text "8.7" gives 8.7 under any culture. Text that
                            ' cannot be parsed throws, is logged, and leaves value at 0.
                            value = Double.Parse(Me._dailyweather(8)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            value = Double.Parse(Me._dailyweather(8)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D8SunHour: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' UV index comes from a single element, and a failure returns 0 just as the temperature
        ''' getters do.
        ''' </summary>
        Public ReadOnly Property D8UVIndex As Double
            Get
                Dim value As Double
                Try
                    ' Both branches read uvIndex, so the unit setting has no effect on this value.
                    Select Case Me._forc
                        Case "F"
                            ' This conversion follows the current culture, like the temperatures,
                            ' and not the invariant parsing used for sun hours.
                            value = CType(Me._dailyweather(8)("uvIndex").InnerText, Double)
                        Case Else
                            value = CType(Me._dailyweather(8)("uvIndex").InnerText, Double)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D8UVIndex: " & ex.Message)
                End Try
                Return value
            End Get
        End Property
#End Region

#Region "Day 9"
        '9 days forecast

        Public ReadOnly Property D9Date As Date
            Get
                ' The value stays at the Date default unless the assignment below succeeds.
                Dim value As Date
                Try
                    ' Unlike the astronomy times, there is no IsDate check: text that is not a
                    ' date raises an error, which is logged, and the Date default is returned.
                    value = Me._dailyweather(9)("date").InnerText
                Catch ex As Exception
                    ' Reached for a missing element and for unparseable text alike, so the log
                    ' message is the only way to tell these cases apart.
                    modFunctions.LogMessageToFile("Property error D9Date: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Converts the same date element as D9Date but does so separately instead of reusing that
        ''' property. The same input therefore makes both getters fail together.
        ''' </summary>
        Public ReadOnly Property D9Day As String
            Get
                ' Starts as Nothing, and Nothing is what a caller gets after any logged failure.
                Dim value As String
                Try
                    ' "ddd" gives the abbreviated weekday name in the current culture, e.g. "Mon"
                    ' under English; the result stays Nothing if the date cannot be read.
                    value = CType(Me._dailyweather(9)("date").InnerText, Date).ToString("ddd")
                Catch ex As Exception
                    ' The prefix carries no day number, so an entry from this getter reads the
                    ' same as those from the other Day getters.
                    modFunctions.LogMessageToFile("Property error Day: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' The code is passed through as raw text, and this getter does no lookup or mapping on it.
        ''' </summary>
        Public ReadOnly Property D9WeatherCode As String
            Get
                Dim value As String
                Try
                    ' Returned as the raw text; the result stays Nothing if the element cannot be
                    ' read.
                    value = Me._dailyweather(9)("hourly")("weatherCode").InnerText
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9WeatherCode: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' The outer handler logs only failures in reading the English description. In that case
        ''' value stays Nothing, because the localized lookup is never reached.
        ''' </summary>
        Public ReadOnly Property D9WeatherDescription As String
            Get
                Dim value As String
                Try
                    ' The English text is read first so it stays as the fallback when no localized
                    ' text is found.
                    value = Me._dailyweather(9)("hourly")("weatherDesc").InnerText
                    ' This inner handler keeps the English description, without logging, when no
                    ' lang_ element exists for the chosen language.
                    Try
                        ' A Nothing language compares equal to "" in Visual Basic, so Nothing, ""
                        ' and "en" all keep the English text read above.
                        If Me._language <> "" And Me._language <> "en" Then
                            ' The element name is built from the language code, so "fr" reads
                            ' "lang_fr". The And operator evaluates both comparisons, which is
                            ' harmless here because neither has side effects.
                            value = Me._dailyweather(9)("hourly")("lang_" & Me._language).InnerText
                        End If
                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9WeatherDescription: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Day 9 sunrise. An empty element also fails IsDate and quietly yields the Date default.
        ''' </summary>
        Public ReadOnly Property D9SunRise As Date
            Get
                Dim value As Date
                Try
                    ' Same rule as the moon times: non-date text gives the Date default without a
                    ' log entry.
                    If IsDate(Me._dailyweather(9)("astronomy")("sunrise").InnerText) Then
                        ' The implicit current-culture conversion is safe from throwing only
                        ' because of the IsDate check just above it.
                        value = Me._dailyweather(9)("astronomy")("sunrise").InnerText
                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9SunRise: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Same rules as D9SunRise, reading the sunset element.
        ''' </summary>
        Public ReadOnly Property D9SunSet As Date
            Get
                Dim value As Date
                Try
                    If IsDate(Me._dailyweather(9)("astronomy")("sunset").InnerText) Then
                        value = Me._dailyweather(9)("astronomy")("sunset").InnerText
                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9SunSet: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Same rules as D9SunRise, reading the moonrise element.
        ''' </summary>
        Public ReadOnly Property D9MoonRise As Date
            Get
                Dim value As Date
                Try
                    If IsDate(Me._dailyweather(9)("astronomy")("moonrise").InnerText) Then
                        value = Me._dailyweather(9)("astronomy")("moonrise").InnerText
                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9MoonRise: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Same rules as D9SunRise, reading the moonset element.
        ''' </summary>
        Public ReadOnly Property D9MoonSet As Date
            Get
                Dim value As Date
                Try
                    If IsDate(Me._dailyweather(9)("astronomy")("moonset").InnerText) Then
                        value = Me._dailyweather(9)("astronomy")("moonset").InnerText
                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9MoonSet: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Uses the same unit selection as day 8: exactly "F" reads mintempF and anything else
        ''' reads mintempC, with 0 returned after a logged failure.
        ''' </summary>
        Public ReadOnly Property D9MinTemparature As Double
            Get
                Dim value As Double
                Try
                    ' As with day 8, no scale conversion takes place. A setting of "F" against
                    ' data that lacks mintempF fails even when mintempC is present.
                    Select Case Me._forc
                        Case "F"
                            value = CType(Me._dailyweather(9)("mintempF").InnerText, Double)
                        Case Else
                            value = CType(Me._dailyweather(9)("mintempC").InnerText, Double)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9MinTemparature: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Mirrors D9MinTemparature with the maxtempF and maxtempC elements.
        ''' </summary>
        Public ReadOnly Property D9MaxTemparature As Double
            Get
                Dim value As Double
                Try
                    Select Case Me._forc
                        Case "F"
                            value = CType(Me._dailyweather(9)("maxtempF").InnerText, Double)
                        Case Else
                            value = CType(Me._dailyweather(9)("maxtempC").InnerText, Double)
                    End Select


                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9MaxTemparature: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Both branches parse sunHour with the invariant culture, so the unit setting does not
        ''' affect the result.
        ''' </summary>
        Public ReadOnly Property D9SunHour As Double
            Get
                Dim value As Double
                Try
                    Select Case Me._forc
                        Case "F"
                            ' "0" and a parse failure both come back as 0, and only the log tells
                            ' them apart.
                            value = Double.Parse(Me._dailyweather(9)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            value = Double.Parse(Me._dailyweather(9)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9SunHour: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Both branches read uvIndex, so the unit setting has no effect, and failure returns 0.
        ''' </summary>
        Public ReadOnly Property D9UVIndex As Double
            Get
                Dim value As Double
                Try
                    Select Case Me._forc
                        Case "F"
                            ' The text is converted with the current culture's number format.
                            value = CType(Me._dailyweather(9)("uvIndex").InnerText, Double)
                        Case Else
                            value = CType(Me._dailyweather(9)("uvIndex").InnerText, Double)
                    End Select
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Property error D9UVIndex: " & ex.Message)
                End Try
                Return value
            End Get
        End Property
#End Region

#Region "Day 10"
        '10 days forecast

        Public ReadOnly Property D10Date As Date
            Get
                ' Day 10's date follows the same logged-failure rule as the other date getters.
                Dim value As Date
                Try
                    ' Same rule as D9Date: unparseable text is logged and the Date default is
                    ' returned.
                    value = Me._dailyweather(10)("date").InnerText
                Catch ex As Exception
                    ' After this log entry the getter returns midnight on 1 January 0001, which
                    ' callers may need to treat as "no date".
                    modFunctions.LogMessageToFile("Property error D10Date: " & ex.Message)
                End Try
                Return value
            End Get
        End Property

#End Region


#End Region

    End Class
End Class

End Namespace
