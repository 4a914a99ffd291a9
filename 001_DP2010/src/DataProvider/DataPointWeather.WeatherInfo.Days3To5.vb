' Exposes forecast days 3 to 5 of the shared daily weather data as typed read-only properties,
' each of them a lookup of a named child element in the node held at that day's index of
' _dailyweather. The day nodes, the unit flag _forc and the language code _language are shared
' state of WeatherInfo and must be filled before any property is read. Every getter wraps its
' lookup in Try/Catch, writes a message through LogMessageToFile when it fails and then ends with
' no Return. A caller therefore gets the type's default (0, Nothing or the zero Date) instead of
' an exception.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Web
Imports DP2010.DataPoint.Internal.DataPointConnection
Imports System.Net.Http


Namespace DataProvider
Partial Public Class DataPointWeather

#Region "Daily Forecast Class"
    ' this will contains a collection of the daily forecasts (each day is an instance of the Weatherinfo class)
    ' which themselves contain hourly data

    Partial Public Class WeatherInfo

        ' one property per day's worth of data
        ' and these are the ones to use
        'we run a maximum of 5 days...

        Public ReadOnly Property D3SunHour As Double
            Get
                ' Index 3 picks day 3's node; the D4 and D5 properties use indexes 4 and 5 in the
                ' same way.
                Try
                    Select Case _forc
                        Case "F"
                            ' The element text is read with a decimal point whatever the
                            ' culture; text that doesn't parse throws and lands in the Catch.
                            Return Double.Parse(_dailyweather(3)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)

                        ' Either unit reads the same sunHour element, so the result does not
                        ' depend on _forc.
                        Case Else
                            Return Double.Parse(_dailyweather(3)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)

                    End Select
                Catch ex As Exception
                    ' After logging, the getter falls out of the Try with no Return, so the
                    ' property yields 0.0 instead of rethrowing.
                    LogMessageToFile("Property error D3SunHour: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D3UVIndex As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' The text is turned into a Double by implicit conversion under the
                            ' current culture, unlike the invariant parse used for sunHour; both
                            ' unit branches read the same element.
                            Return _dailyweather(3)("uvIndex").InnerText

                        Case Else
                            Return _dailyweather(3)("uvIndex").InnerText

                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D3UVIndex: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4Date As Date
            Get
                Try
                    ' The date text becomes a Date by implicit conversion under the current
                    ' culture; text that won't convert throws, is logged, and the property returns
                    ' the zero Date.
                    Return _dailyweather(4)("date").InnerText

                Catch ex As Exception
                    LogMessageToFile("Property error D4Date: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4Day As String
            Get
                Try
                    ' CDate parses the text and "ddd" formats the abbreviated weekday name in the
                    ' current culture, e.g. "Tue" for a Tuesday under an English culture.
                    Return CDate(_dailyweather(4)("date").InnerText).ToString("ddd")

                Catch ex As Exception
                    ' The message carries no day number, so a failure in D4Day and in D5Day logs
                    ' the same text.
                    LogMessageToFile("Property error Day: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4WeatherCode As String
            Get
                Try
                    ' The code comes from the day's "hourly" child, not from the day node itself,
                    ' and is returned as text with no conversion.
                    Return _dailyweather(4)("hourly")("weatherCode").InnerText

                Catch ex As Exception
                    LogMessageToFile("Property error D4WeatherCode: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4WeatherDescription As String
            Get
                Try
                    Dim rtn As String

                    ' The default description is read first so that it remains the result whenever
                    ' no language override applies.
                    rtn = _dailyweather(4)("hourly")("weatherDesc").InnerText
                    ' see if there is a language specific description

                    Try
                        ' Any non-empty code other than "en" switches to the element named "lang_"
                        ' plus the code, e.g. "fr" reads lang_fr; the empty Catch below keeps the
                        ' default text when that lookup fails, without logging.
                        If _language <> "" And _language <> "en" Then
                            rtn = _dailyweather(4)("hourly")("lang_" & _language).InnerText

                        End If

                    Catch ex As Exception

                    End Try

                    Return rtn

                Catch ex As Exception
                    ' Only a failure to read weatherDesc itself reaches here, and the property
                    ' then returns Nothing.
                    LogMessageToFile("Property error D4WeatherDescription: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4SunRise As Date
            Get
                Try
                    ' IsDate checks the text first, so a value that isn't a date skips the Return
                    ' and gives the zero Date without logging; only a failed lookup reaches the
                    ' Catch.
                    If IsDate(_dailyweather(4)("astronomy")("sunrise").InnerText) Then
                        Return _dailyweather(4)("astronomy")("sunrise").InnerText

                    End If

                Catch ex As Exception
                    LogMessageToFile("Property error D4SunRise: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4SunSet As Date
            Get
                Try
                    If IsDate(_dailyweather(4)("astronomy")("sunset").InnerText) Then
                        Return _dailyweather(4)("astronomy")("sunset").InnerText

                    End If

                Catch ex As Exception
                    LogMessageToFile("Property error D4SunSet: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4MoonRise As Date
            Get
                Try
                    If IsDate(_dailyweather(4)("astronomy")("moonrise").InnerText) Then
                        Return _dailyweather(4)("astronomy")("moonrise").InnerText

                    End If

                Catch ex As Exception
                    LogMessageToFile("Property error D4MoonRise: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4MoonSet As Date
            Get
                Try
                    If IsDate(_dailyweather(4)("astronomy")("moonset").InnerText) Then
                        Return _dailyweather(4)("astronomy")("moonset").InnerText

                    End If

                Catch ex As Exception
                    LogMessageToFile("Property error D4MoonSet: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4MinTemparature As Double
            Get
                Try
                    ' "F" picks the Fahrenheit element; any other value of _forc, an empty one
                    ' included, falls to the Celsius element.
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(4)("mintempF").InnerText

                        Case Else
                            Return _dailyweather(4)("mintempC").InnerText

                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D4MinTemparature: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4MaxTemparature As Double
            Get
                Try
                    ' Same unit choice as the minimum: maxtempF for "F", maxtempC otherwise,
                    ' converted to Double implicitly.
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(4)("maxtempF").InnerText

                        Case Else
                            Return _dailyweather(4)("maxtempC").InnerText

                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D4MaxTemparature: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4SunHour As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' Invariant parse as for day 3, so "6.5" gives 6.5 whatever the
                            ' current culture.
                            Return Double.Parse(_dailyweather(4)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)

                        Case Else
                            Return Double.Parse(_dailyweather(4)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)

                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D4SunHour: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D4UVIndex As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' Both branches read uvIndex and convert it implicitly under the
                            ' current culture; a failure logs and returns 0.0.
                            Return _dailyweather(4)("uvIndex").InnerText

                        Case Else
                            Return _dailyweather(4)("uvIndex").InnerText

                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D4UVIndex: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D5Date As Date
            Get
                Try
                    ' From here the D5 properties repeat the D4 lookups at index 5, with the same
                    ' default-on-failure results.
                    Return _dailyweather(5)("date").InnerText

                Catch ex As Exception
                    LogMessageToFile("Property error D5Date: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D5Day As String
            Get
                Try
                    ' Same weekday formatting as D4Day, applied to day 5's date text.
                    Return CDate(_dailyweather(5)("date").InnerText).ToString("ddd")

                Catch ex As Exception
                    LogMessageToFile("Property error Day: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D5WeatherCode As String
            Get
                Try
                    ' Returned as raw text; a missing hourly or weatherCode element is logged and
                    ' gives Nothing.
                    Return _dailyweather(5)("hourly")("weatherCode").InnerText

                Catch ex As Exception
                    LogMessageToFile("Property error D5WeatherCode: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D5WeatherDescription As String
            Get
                Try
                    Dim rtn As String

                    rtn = _dailyweather(5)("hourly")("weatherDesc").InnerText
                    ' see if there is a language specific description

                    Try
                        ' Same override rule as day 4: a code other than "" or "en" swaps in the
                        ' lang_ element, and a failed lookup keeps the default description.
                        If _language <> "" And _language <> "en" Then
                            rtn = _dailyweather(5)("hourly")("lang_" & _language).InnerText

                        End If

                    Catch ex As Exception

                    End Try

                    Return rtn

                Catch ex As Exception
                    LogMessageToFile("Property error D5WeatherDescription: " & ex.Message)
                End Try
            End Get
        End Property
        Public ReadOnly Property D5SunRise As Date
            Get
                Try
                    ' A sunrise text that isn't a date returns the zero Date silently, as for day
                    ' 4.
                    If IsDate(_dailyweather(5)("astronomy")("sunrise").InnerText) Then
                        Return _dailyweather(5)("astronomy")("sunrise").InnerText

                    End If

                Catch ex As Exception
                    ' Reached only when a node lookup throws; the property then returns the zero
                    ' Date.
                    LogMessageToFile("Property error D5SunRise: " & ex.Message)
                End Try
            End Get
        End Property

    End Class
#End Region

End Class
End Namespace
