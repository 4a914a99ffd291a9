' Exposes one cached daily forecast as typed read-only values for the first three days, indexes 0
' to 2. Here, day 0 supplies only temperatures, sun hours and UV index. Each getter reads
' _dailyweather late-bound: the day is picked by index, its named children by string key, and each
' value through InnerText. Fahrenheit or Celsius fields are chosen by _forc and translated
' descriptions by _language. _dailyweather must be filled before any getter is read. Every getter
' catches its own exceptions and logs them through LogMessageToFile, then falls off its end,
' returning 0, the default Date or Nothing.
Imports DP2010.General
Imports DP2010.DatabaseTypes
Imports DP2010.SystemVariables
Imports DP2010.SystemStrings
Imports DP2010.DataProvider
Imports DP2010.BACnet
Imports DP2010.OPC
Imports System.Data.OleDb
Imports System.Net.Sockets
Imports Interfaces.Mobile
Imports IED2000
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports OV_TypeDataCollection.DTCollection
Imports OV_TypeDataCollection.DTPeriod
Imports OV_TypeDataCollection
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports nsoftware.IPWork
Imports System.Globalization.CommonExtensions

Namespace DataProvider
Partial Public Class DataPointWeather
    Partial Public Class WeatherInfo

#Region "Weather Functions"
        ''' <summary>
        ''' Declared As Object, so the (index)(name) chains below bind at run time, and a missing
        ''' day or child node shows up only as an exception inside each getter, never at compile
        ''' time.
        ''' </summary>
        Private _dailyweather As Object

        ''' <summary>
        ''' Only a _forc value matching "F" reads mintempF, and every other value, including an
        ''' empty one, reads mintempC. The node text becomes a Double through VB's implicit
        ''' conversion, which follows the current culture, so text "59" gives 59.0.
        ''' </summary>
        Public ReadOnly Property D0MinTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(0)("mintempF").InnerText
                        Case Else
                            Return _dailyweather(0)("mintempC").InnerText
                    End Select
                Catch ex As Exception
                    ' The exception is only logged, and nothing is returned after the catch, so
                    ' the caller receives 0 and can't tell a failed read from a real zero-degree
                    ' forecast.
                    LogMessageToFile("Property error D0MinTemparature: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D0MaxTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(0)("maxtempF").InnerText
                        Case Else
                            Return _dailyweather(0)("maxtempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D0MaxTemparature: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Both _forc branches read the same sunHour field, parsed with the invariant culture, so
        ''' "8.7" yields 8.7 even where the current culture uses a comma as decimal separator.
        ''' </summary>
        Public ReadOnly Property D0SunHour() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return Double.Parse(_dailyweather(0)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            Return Double.Parse(_dailyweather(0)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D0SunHour: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' UV index has no unit, so both branches perform the same read; the text is converted
        ''' implicitly, like the temperatures, under the current culture.
        ''' </summary>
        Public ReadOnly Property D0UVIndex() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(0)("uvIndex").InnerText
                        Case Else
                            Return _dailyweather(0)("uvIndex").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D0UVIndex: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The date text goes to Date through the late-bound conversion, so the accepted format
        ''' depends on the current culture; text that won't convert is logged and the default Date
        ''' is returned.
        ''' </summary>
        Public ReadOnly Property D1Date() As Date
            Get
                Try
                    Return _dailyweather(1)("date").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D1Date: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1Day() As String
            Get
                Try
                    ' "ddd" gives the abbreviated day name in the current culture, so under an
                    ' English culture a Monday date turns into "Mon".
                    Return CDate(_dailyweather(1)("date").InnerText).ToString("ddd")
                Catch ex As Exception
                    LogMessageToFile("Property error Day: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1WeatherCode() As String
            Get
                Try
                    ' The code is returned as text rather than a number, so leading zeros or
                    ' non-numeric codes pass through unchanged.
                    Return _dailyweather(1)("hourly")("weatherCode").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D1WeatherCode: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1WeatherDescription() As String
            Get
                Try
                    ' The English weatherDesc is read first so that it remains the result whenever
                    ' the translated lookup below fails.
                    Dim s As String = _dailyweather(1)("hourly")("weatherDesc").InnerText
                    Try
                        ' An empty code and "en" both keep the default text, while any other code,
                        ' for example "de", looks for a child named "lang_de". And evaluates both
                        ' comparisons, which is harmless here since neither can throw.
                        If _language <> "" And _language <> "en" Then
                            ' If the lang_ node is absent, reading InnerText fails and the empty
                            ' catch keeps the English text without writing a log entry.
                            s = _dailyweather(1)("hourly")("lang_" & _language).InnerText
                        End If
                    Catch ex As Exception
                    End Try
                    Return s
                Catch ex As Exception
                    LogMessageToFile("Property error D1WeatherDescription: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1SunRise() As Date
            Get
                Try
                    ' IsDate guards the conversion: text that isn't a recognisable date or time
                    ' skips the Return and yields the default Date without a log entry, while a
                    ' missing astronomy node throws and is logged. A time-only string such as
                    ' "06:12 AM" passes and converts to that time on the default date.
                    If IsDate(_dailyweather(1)("astronomy")("sunrise").InnerText) Then
                        Return _dailyweather(1)("astronomy")("sunrise").InnerText
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D1SunRise: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1SunSet() As Date
            Get
                Try
                    If IsDate(_dailyweather(1)("astronomy")("sunset").InnerText) Then
                        Return _dailyweather(1)("astronomy")("sunset").InnerText
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D1SunSet: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1MoonRise() As Date
            Get
                Try
                    If IsDate(_dailyweather(1)("astronomy")("moonrise").InnerText) Then
                        Return _dailyweather(1)("astronomy")("moonrise").InnerText
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D1MoonRise: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1MoonSet() As Date
            Get
                Try
                    If IsDate(_dailyweather(1)("astronomy")("moonset").InnerText) Then
                        Return _dailyweather(1)("astronomy")("moonset").InnerText
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D1MoonSet: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Day 1 repeats the day 0 temperature reads at index 1, with the same _forc rule and the
        ''' same zero-on-failure result.
        ''' </summary>
        Public ReadOnly Property D1MinTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(1)("mintempF").InnerText
                        Case Else
                            Return _dailyweather(1)("mintempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D1MinTemparature: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1MaxTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(1)("maxtempF").InnerText
                        Case Else
                            Return _dailyweather(1)("maxtempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D1MaxTemparature: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1SunHour() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' As for day 0, both branches parse sunHour with the invariant
                            ' culture, independent of _forc.
                            Return Double.Parse(_dailyweather(1)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            Return Double.Parse(_dailyweather(1)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D1SunHour: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D1UVIndex() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(1)("uvIndex").InnerText
                        Case Else
                            Return _dailyweather(1)("uvIndex").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D1UVIndex: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D2Date() As Date
            Get
                Try
                    ' If the forecast holds fewer than three days, the index 2 lookup fails, is
                    ' logged, and the default Date is returned.
                    Return _dailyweather(2)("date").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D2Date: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D2Day() As String
            Get
                Try
                    ' CDate uses the current culture both to read the date text and, through
                    ' "ddd", to name the day.
                    Return CDate(_dailyweather(2)("date").InnerText).ToString("ddd")
                Catch ex As Exception
                    LogMessageToFile("Property error Day: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D2WeatherCode() As String
            Get
                Try
                    ' Same hourly lookup as day 1, differing only in the index, so a missing
                    ' hourly node for day 2 leaves day 1 unaffected.
                    Return _dailyweather(2)("hourly")("weatherCode").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D2WeatherCode: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property D2WeatherDescription() As String
            Get
                Try
                    Dim s As String = _dailyweather(2)("hourly")("weatherDesc").InnerText
                    Try
                        If _language <> "" And _language <> "en" Then
                            s = _dailyweather(2)("hourly")("lang_" & _language).InnerText
                        End If
                    Catch ex As Exception
                    End Try
                    Return s
                Catch ex As Exception
                    ' Only failures while reading the English description reach this log;
                    ' translation failures were already swallowed by the inner catch.
                    LogMessageToFile("Property error D2WeatherDescription: " & ex.Message)
                End Try
            End Get
        End Property

#End Region

    End Class

End Class
End Namespace
