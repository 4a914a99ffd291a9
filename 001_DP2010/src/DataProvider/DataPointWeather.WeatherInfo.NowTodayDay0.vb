' Exposes current-condition, today and first-day weather values, read from XML-style nodes, as
' read-only properties. Fahrenheit or Celsius elements are chosen by _forc, and _iorm selects
' conversion of metric readings to imperial. Now* properties read named children of
' _currentcondition, Today* properties read the first entry of _nowweather, and D0* properties
' read the first entry of _dailyweather and its astronomy child. These fields and flags must be
' filled before any property is read. Each getter wraps its lookup in Try; on failure it logs and
' falls out without a Return, so the caller gets the type's default (Nothing, 0 or the minimum
' Date).
Imports System.Xml.XPath

Namespace DataProvider
Partial Public Class DataPointWeather
    Partial Public Class WeatherInfo

        ''' <summary>
        ''' Temperature unit flag: "F" selects the *F elements, and any other value, including
        ''' Nothing, selects the *C elements.
        ''' </summary>
        Private _forc As String
        ''' <summary>
        ''' Measurement system flag: "I" makes the getters convert millimetres, kilometres and
        ''' millibars to imperial units, and any other value returns the stored metric text
        ''' unchanged.
        ''' </summary>
        Private _iorm As String

        ''' <summary>
        ''' Untyped, so member access is late-bound; it is indexed by child element name and read
        ''' only by the Now* properties.
        ''' </summary>
        Private _currentcondition
        ''' <summary>
        ''' Indexed first by position and then by element name; every Today* property reads entry 0
        ''' only.
        ''' </summary>
        Private _nowweather

        Public ReadOnly Property NowWindDirDegree() As String
            Get
                Try
                    ' The wind direction text is returned as stored, with no numeric parsing, so a
                    ' non-numeric value does not raise here.
                    Return _currentcondition("winddirDegree").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error NowWindDirDegree: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property NowWindDir16Point() As String
            Get
                Try
                    Return _currentcondition("winddir16Point").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error NowWindDir16Point: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property NowPrecipitation() As Double
            Get
                Try
                    ' Only an exact, case-sensitive "I" converts; "i" falls to the metric branch.
                    Select Case _iorm
                        Case "I"
                            Dim convMMtoIn As Double = 25.4
                            ' Millimetres to inches, for example 5.08 / 25.4 = 0.2.
                            Return CDbl(_currentcondition("precipMM").InnerText) / convMMtoIn
                        Case Else
                            ' The element text is converted implicitly to Double, so parsing
                            ' follows the current culture's decimal separator, and text that does
                            ' not parse throws into the Catch.
                            Return _currentcondition("precipMM").InnerText
                    End Select

                Catch ex As Exception
                    LogMessageToFile("Property error NowPrecipitation: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property NowHumidity() As Double
            Get
                Try
                    ' Humidity has no unit variant, so _iorm is not consulted.
                    Return _currentcondition("humidity").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error NowHumidity: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property NowVisibility() As Double
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            ' Kilometres to miles, rounded by CInt to a whole number: 10 /
                            ' 1.609344 = 6.2137 becomes 6, and an exact .5 rounds to the even
                            ' neighbour.
                            Return CInt(CDbl(_currentcondition("visibility").InnerText) / 1.609344)
                        Case Else
                            Return _currentcondition("visibility").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error NowVisibility: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property NowPressure() As Double
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            ' Millibars to inches of mercury without rounding, for example 1013 *
                            ' 0.02953 = 29.91389.
                            Return CDbl(_currentcondition("pressure").InnerText) * 0.02953
                        Case Else
                            Return _currentcondition("pressure").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error NowPressure: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property NowUVIndex() As Double
            Get
                Try
                    ' Both branches read the same uvIndex element, so the result is the same
                    ' whatever _forc holds.
                    Select Case _forc
                        Case "F"
                            Return _currentcondition("uvIndex").InnerText
                        Case Else
                            Return _currentcondition("uvIndex").InnerText
                    End Select

                Catch ex As Exception
                    LogMessageToFile("Property error NowUVIndex: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayWeatherCode() As String
            Get
                Try
                    ' Entry 0 of _nowweather must exist; an empty or unset collection throws and
                    ' the getter returns Nothing.
                    Return _nowweather(0)("weatherCode").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error TodayWeatherCode: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayWeatherDescription() As String
            Get
                Try
                    Dim ret As String

                    ' The English description is read first, so it survives if the translated
                    ' lookup below fails.
                    ret = _nowweather(0)("weatherDesc").InnerText

                    ' Failures in the translation lookup are swallowed without logging, leaving
                    ' ret as the English text.
                    Try
                        ' Both comparisons are always evaluated because And does not
                        ' short-circuit; with Nothing, _language <> "" is False, so no translation
                        ' is tried.
                        If _language <> "" And _language <> "en" Then
                            ' The translated text comes from _dailyweather entry 0, not from
                            ' _nowweather; for _language "de" the element read is "lang_de".
                            ret = _dailyweather(0)("lang_" & _language).InnerText
                        End If
                    Catch ex As Exception

                    End Try

                    Return ret
                Catch ex As Exception
                    LogMessageToFile("Property error TodayWeatherDescription: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property TodayTemperature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' The *F and *C elements are read directly, with no arithmetic
                            ' conversion between the two scales.
                            Return _nowweather(0)("tempF").InnerText
                        Case Else
                            Return _nowweather(0)("tempC").InnerText
                    End Select

                Catch ex As Exception
                    LogMessageToFile("Property error TodayTemperature: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayFeelsLike() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' Uses the same _forc switch as TodayTemperature, so both values are
                            ' always in the same scale.
                            Return _nowweather(0)("FeelsLikeF").InnerText
                        Case Else
                            Return _nowweather(0)("FeelsLikeC").InnerText
                    End Select

                Catch ex As Exception
                    LogMessageToFile("Property error TodayFeelsLike: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayWindSpeed() As String
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            ' The speed is returned as raw text from either element, with no unit
                            ' arithmetic and no numeric conversion.
                            Return _nowweather(0)("windspeedMiles").InnerText
                        Case Else
                            Return _nowweather(0)("windspeedKmph").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error TodayWindSpeed: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayWindDirDegree() As String
            Get
                Try
                    Return _nowweather(0)("winddirDegree").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error TodayWindDirDegree: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayWindDir16Point() As String
            Get
                Try
                    Return _nowweather(0)("winddir16Point").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error TodayWindDir16Point: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property TodayPrecipitation() As Double
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            Dim convMMtoIn As Double = 25.4
                            ' Same millimetre-to-inch division as NowPrecipitation, applied to the
                            ' first today entry.
                            Return CDbl(_nowweather(0)("precipMM").InnerText) / convMMtoIn
                        Case Else
                            Return _nowweather(0)("precipMM").InnerText
                    End Select

                Catch ex As Exception
                    LogMessageToFile("Property error TodayPrecipitation: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property TodayHumidity() As Double
            Get
                Try
                    Return _nowweather(0)("humidity").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error TodayHumidity: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property TodayVisibility() As Double
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            ' Same kilometre-to-mile conversion and CInt rounding as
                            ' NowVisibility; the whole-number result is widened back to Double.
                            Return CInt(CDbl(_nowweather(0)("visibility").InnerText) / 1.609344)
                        Case Else
                            Return _nowweather(0)("visibility").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error TodayVisibility: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property TodayPressure() As Double
            Get
                Try
                    Select Case _iorm
                        Case "I"
                            ' Same millibar factor as NowPressure; the metric branch converts the
                            ' stored text implicitly to Double.
                            Return CDbl(_nowweather(0)("pressure").InnerText) * 0.02953
                        Case Else
                            Return _nowweather(0)("pressure").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error TodayPressure: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D0Date() As Date
            Get
                Try
                    ' The date text is converted implicitly to Date using the current culture, and
                    ' unparseable text returns the minimum Date after logging.
                    Return _dailyweather(0)("date").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D0Date: " & ex.Message)
                End Try
            End Get
        End Property


        Public ReadOnly Property D0SunRise() As Date
            Get
                Try
                    ' Astronomy values sit one level deeper, under the astronomy child of day 0; a
                    ' missing astronomy element makes the second lookup throw.
                    Return _dailyweather(0)("astronomy")("sunrise").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D0SunRise: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D0SunSet() As Date
            Get
                Try
                    ' Same two-level lookup as D0SunRise, so sunrise and sunset both come from the
                    ' same day-0 astronomy node.
                    Return _dailyweather(0)("astronomy")("sunset").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D0SunSet: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D0MoonRise() As Date
            Get
                Try
                    Return _dailyweather(0)("astronomy")("moonrise").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D0MoonRise: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D0MoonSet() As Date
            Get
                Try
                    ' Text that cannot be read as a time, or a missing moonset element, is caught,
                    ' so the getter returns the minimum Date instead of raising.
                    Return _dailyweather(0)("astronomy")("moonset").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D0MoonSet: " & ex.Message)
                End Try
            End Get
        End Property

    End Class

End Class
End Namespace
