' Exposes read-only forecast values for the sixth, seventh and eighth entries of the
' `_dailyweather` node list as part of the nested `WeatherInfo` class. Day 6 supplies only its UV
' index here. Each getter picks its day's node by position, walks to a named child node and
' converts that node's text to a `Date`, `Double` or `String`. The shared fields `_forc` and
' `_language` choose between Fahrenheit and Celsius nodes and between English and localized
' descriptions. Every getter catches any exception, passes the message to `LogMessageToFile` and
' then ends without a `Return`, so the caller gets the type's default (0, `Nothing` or #1/1/0001#)
' rather than an error.
Imports System.ComponentModel

Namespace DataProvider
    Partial Public Class DataPointWeather

        Partial Public Class WeatherInfo

            'Day6
            Public ReadOnly Property D6UVIndex As Double
                Get
                    ' Both branches read the same `uvIndex` node, so `_forc` has no effect on the
                    ' result. The text becomes a `Double` through Visual Basic's implicit string
                    ' conversion, not through an explicit invariant-culture parse as `D7SunHour`
                    ' uses.
                    Try
                        If _forc = "F" Then
                            Return _dailyweather.Item(6).Item("uvIndex").InnerText
                        Else
                            Return _dailyweather.Item(6).Item("uvIndex").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D6UVIndex: " & ex.Message)
                    End Try
                End Get
            End Property

            'Day7
            Public ReadOnly Property D7Date As Date
                Get
                    Try
                        ' `CDate` parses the text under Visual Basic's date rules. Text it cannot
                        ' parse throws, which is logged, and the property then returns the default
                        ' `Date`.
                        Return CDate(_dailyweather.Item(7).Item("date").InnerText)
                    Catch ex As Exception
                        LogMessageToFile("Property error D7Date: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7Day As String
                Get
                    Try
                        ' The format string "ddd" gives the abbreviated weekday name in the
                        ' current culture, so the result depends on the thread's culture. The log
                        ' label carries no day number and is the same text `D8Day` writes.
                        Return CDate(_dailyweather.Item(7).Item("date").InnerText).ToString("ddd")
                    Catch ex As Exception
                        LogMessageToFile("Property error Day: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7WeatherCode As String
                Get
                    Try
                        ' The code is read from the first child named "hourly" under the day's
                        ' node, so any later "hourly" entries for that day are not consulted.
                        Return _dailyweather.Item(7).Item("hourly").Item("weatherCode").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D7WeatherCode: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7WeatherDescription As String
                Get
                    Try
                        ' The English description is read first and kept as the fallback for when
                        ' the localized lookup below does not succeed.
                        Dim _res As String = _dailyweather.Item(7).Item("hourly").Item("weatherDesc").InnerText
                        Try
                            ' `And` does not short-circuit, but both comparisons are cheap and
                            ' neither can throw. For example, `_language` = "de" selects the child
                            ' "lang_de", while "" or "en" keeps the English text.
                            If _language <> "" And _language <> "en" Then
                                ' If this lookup fails, for example because no node exists for
                                ' that language code, the empty inner `Catch` discards the error.
                                ' `_res` still holds the English text and nothing is logged.
                                _res = _dailyweather.Item(7).Item("hourly").Item("lang_" & _language).InnerText
                            End If
                        Catch ex As Exception

                        End Try
                        Return _res
                    Catch ex As Exception
                        LogMessageToFile("Property error D7WeatherDescription: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7SunRise As Date
                Get
                    Try
                        ' `IsDate` screens out text that is not a date, such as a placeholder
                        ' value. In that case no `Return` runs and the getter yields the default
                        ' `Date` without writing to the log.
                        If IsDate(_dailyweather.Item(7).Item("astronomy").Item("sunrise").InnerText) Then
                            ' The string is converted to `Date` implicitly on return. Because only
                            ' a date-like string reaches here, the `IsDate` check keeps that
                            ' conversion from throwing.
                            Return _dailyweather.Item(7).Item("astronomy").Item("sunrise").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7SunRise: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7SunSet As Date
                Get
                    Try
                        ' Same screening as for sunrise, so sunset text that is not a date
                        ' produces the default `Date` without a log entry.
                        If IsDate(_dailyweather.Item(7).Item("astronomy").Item("sunset").InnerText) Then
                            Return _dailyweather.Item(7).Item("astronomy").Item("sunset").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7SunSet: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7MoonRise As Date
                Get
                    Try
                        ' Moonrise uses the same `IsDate` guard. Any text `IsDate` rejects yields
                        ' the default `Date` rather than an exception.
                        If IsDate(_dailyweather.Item(7).Item("astronomy").Item("moonrise").InnerText) Then
                            Return _dailyweather.Item(7).Item("astronomy").Item("moonrise").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7MoonRise: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7MoonSet As Date
                Get
                    Try
                        ' Moonset text that `IsDate` rejects falls through to the default `Date`,
                        ' the same as the other astronomy getters.
                        If IsDate(_dailyweather.Item(7).Item("astronomy").Item("moonset").InnerText) Then
                            Return _dailyweather.Item(7).Item("astronomy").Item("moonset").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7MoonSet: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7MinTemparature() As Double
                Get
                    Try
                        ' Only the exact value "F" selects the Fahrenheit node. Any other `_forc`
                        ' value, including an empty string, reads the Celsius node "mintempC".
                        If _forc = "F" Then
                            Return _dailyweather.Item(7).Item("mintempF").InnerText
                        Else
                            Return _dailyweather.Item(7).Item("mintempC").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7MinTemparature: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7MaxTemparature() As Double
                Get
                    Try
                        ' The unit choice matches `D7MinTemparature`, so minimum and maximum are
                        ' always read in the same unit for a given `_forc`.
                        If _forc = "F" Then
                            Return _dailyweather.Item(7).Item("maxtempF").InnerText
                        Else
                            Return _dailyweather.Item(7).Item("maxtempC").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7MaxTemparature: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7SunHour As Double
                Get
                    Try
                        If _forc = "F" Then
                            ' `InvariantCulture` makes "3.5" parse as three and a half in every
                            ' culture. Both branches are identical, so the unit setting does not
                            ' affect sunshine hours.
                            Return Double.Parse(_dailyweather.Item(7).Item("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            Return Double.Parse(_dailyweather.Item(7).Item("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7SunHour: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D7UVIndex As Double
                Get
                    Try
                        ' As with Day 6, both branches read `uvIndex`, and a missing node or
                        ' non-numeric text makes the conversion throw, which is logged before 0 is
                        ' returned.
                        If _forc = "F" Then
                            Return _dailyweather.Item(7).Item("uvIndex").InnerText
                        Else
                            Return _dailyweather.Item(7).Item("uvIndex").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D7UVIndex: " & ex.Message)
                    End Try
                End Get
            End Property

            'Day8
            Public ReadOnly Property D8Date As Date
                Get
                    Try
                        ' This mirrors `D7Date` at position 8, so a list with fewer entries throws
                        ' on the index and the default `Date` is returned after logging.
                        Return CDate(_dailyweather.Item(8).Item("date").InnerText)
                    Catch ex As Exception
                        LogMessageToFile("Property error D8Date: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D8Day As String
                Get
                    Try
                        ' The weekday name follows the current culture, and a failure is logged
                        ' under the same label as `D7Day`.
                        Return CDate(_dailyweather.Item(8).Item("date").InnerText).ToString("ddd")
                    Catch ex As Exception
                        LogMessageToFile("Property error Day: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D8WeatherCode As String
                Get
                    Try
                        ' The code comes from the first "hourly" child of the eighth day,
                        ' following the same path as `D7WeatherCode`.
                        Return _dailyweather.Item(8).Item("hourly").Item("weatherCode").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D8WeatherCode: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D8WeatherDescription As String
                Get
                    Try
                        Dim _res As String = _dailyweather.Item(8).Item("hourly").Item("weatherDesc").InnerText
                        Try
                            ' The same language fallback as for day 7 applies. A non-English code
                            ' such as "fr" reads "lang_fr", and any failure silently keeps the
                            ' English description.
                            If _language <> "" And _language <> "en" Then
                                _res = _dailyweather.Item(8).Item("hourly").Item("lang_" & _language).InnerText
                            End If
                        Catch ex As Exception

                        End Try
                        Return _res
                    Catch ex As Exception
                        LogMessageToFile("Property error D8WeatherDescription: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D8SunRise As Date
                Get
                    Try
                        ' Sunrise text that `IsDate` rejects ends the getter without a `Return`,
                        ' giving the default `Date` with no log entry.
                        If IsDate(_dailyweather.Item(8).Item("astronomy").Item("sunrise").InnerText) Then
                            Return _dailyweather.Item(8).Item("astronomy").Item("sunrise").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D8SunRise: " & ex.Message)
                    End Try
                End Get
            End Property
            Public ReadOnly Property D8SunSet As Date
                Get
                    Try
                        ' Sunset follows the same guard. Day 8 has no moonrise or moonset getters
                        ' in this file.
                        If IsDate(_dailyweather.Item(8).Item("astronomy").Item("sunset").InnerText) Then
                            Return _dailyweather.Item(8).Item("astronomy").Item("sunset").InnerText
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Property error D8SunSet: " & ex.Message)
                    End Try
                End Get
            End Property

        End Class
    End Class
End Namespace
