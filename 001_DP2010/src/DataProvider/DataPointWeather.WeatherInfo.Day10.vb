Imports System.Data.SqlClient
Imports PresentationPoint.Library

Namespace DataProvider
Partial Public Class DataPointWeather

    Partial Public Class WeatherInfo

        ''' <summary>
        ''' Index 10 is ten days after today, the last day that goes into the table. If
        ''' _dailyweather holds fewer than eleven days, every D10 property logs the failure and
        ''' returns its type's default.
        ''' </summary>
        Public ReadOnly Property D10Day As String
            Get
                Try
                    ' Parsed and formatted with the current culture, so "ddd" gives the local
                    ' short weekday name, e.g. "Mon". On any failure the getter returns Nothing.
                    Return CDate(_dailyweather(10)("date").InnerText).ToString("ddd")
                Catch ex As Exception
                    LogMessageToFile("Property error Day: " + ex.Message)
                End Try
            End Get

        End Property

        Public ReadOnly Property D10WeatherCode As String
            Get
                Try
                    ' Returned as raw text with no conversion. If the "hourly" element is missing,
                    ' the name lookup yields Nothing, and the next lookup on it throws. That
                    ' failure is logged below and the getter returns Nothing.
                    Return _dailyweather(10)("hourly")("weatherCode").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D10WeatherCode: " + ex.Message)
                End Try
            End Get

        End Property

        ''' <summary>
        ''' A failure here logs and returns Nothing. Only a missing translation falls back to the
        ''' English text.
        ''' </summary>
        Public ReadOnly Property D10WeatherDescription As String
            Get
                Try
                    ' This is read before any translation is tried. If it fails, the outer Catch
                    ' runs and no "lang_" element is ever looked at.
                    Dim weatherDesc As String = _dailyweather(10)("hourly")("weatherDesc").InnerText

                    'Get translated weather text if any
                    Try
                        ' Both comparisons are always evaluated. Empty or "en" keeps the English
                        ' text.
                        If (_language <> "" And _language <> "en") Then
                            ' Reads e.g. "lang_de". If that element is absent, the throw is
                            ' swallowed below and the English text stays.
                            weatherDesc = _dailyweather(10)("hourly")("lang_" + _language).InnerText
                        End If
                    Catch ex As Exception
                        'No translated weather desc
                    End Try

                    Return weatherDesc
                Catch ex As Exception
                    LogMessageToFile("Property error D10WeatherDescription: " + ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' This uses CDate explicitly, while the D1 getters rely on implicit conversion. Both parse
        ''' under the current culture.
        ''' </summary>
        Public ReadOnly Property D10SunRise As Date
            Get
                Try
                    ' Text that is not a date skips the return without logging. This getter and
                    ' its failures both yield Date's default, 1/1/0001 00:00.
                    If IsDate(_dailyweather(10)("astronomy")("sunrise").InnerText) Then
                        ' The element is looked up a second time here. IsDate and CDate use the
                        ' same culture, so text that passed the check converts without throwing.
                        Return CDate(_dailyweather(10)("astronomy")("sunrise").InnerText)
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D10SunRise: " + ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Same check-then-convert pattern as D10SunRise. Non-date text and lookup failures both
        ''' end at the Date default.
        ''' </summary>
        Public ReadOnly Property D10SunSet As Date
            Get
                Try
                    If IsDate(_dailyweather(10)("astronomy")("sunset").InnerText) Then
                        Return CDate(_dailyweather(10)("astronomy")("sunset").InnerText)
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D10SunSet: " + ex.Message)
                End Try
            End Get

        End Property

        ''' <summary>
        ''' Follows the D10SunRise pattern. Any element text that IsDate rejects leaves the getter
        ''' without a Return and without a log entry.
        ''' </summary>
        Public ReadOnly Property D10MoonRise As Date
            Get
                Try
                    If IsDate(_dailyweather(10)("astronomy")("moonrise").InnerText) Then
                        Return CDate(_dailyweather(10)("astronomy")("moonrise").InnerText)
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D10MoonRise: " + ex.Message)
                End Try
            End Get

        End Property

        ''' <summary>
        ''' Same pattern as D10MoonRise, reading the "moonset" element of the "astronomy" node.
        ''' </summary>
        Public ReadOnly Property D10MoonSet As Date
            Get
                Try
                    If IsDate(_dailyweather(10)("astronomy")("moonset").InnerText) Then
                        Return CDate(_dailyweather(10)("astronomy")("moonset").InnerText)
                    End If
                Catch ex As Exception
                    LogMessageToFile("Property error D10MoonSet: " + ex.Message)
                End Try
            End Get

        End Property

        Public ReadOnly Property D10MinTemparature As Double
            Get
                Try
                    ' Only "F" selects Fahrenheit. Any other value, Nothing included, reads
                    ' Celsius.
                    Select Case _forc
                        Case "F"
                            ' The element text is converted to Double implicitly, using the
                            ' current culture. Non-numeric text throws, is logged, and 0 is
                            ' returned.
                            Return _dailyweather(10)("mintempF").InnerText
                        Case Else
                            Return _dailyweather(10)("mintempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D10MinTemparature: " + ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The unit choice and failure result match D10MinTemparature. Only "F" reads maxtempF, and
        ''' a failure returns 0.
        ''' </summary>
        Public ReadOnly Property D10MaxTemparature As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            ' The conversion to Double is implicit and uses the current culture.
                            ' For example, "21" becomes 21.0.
                            Return _dailyweather(10)("maxtempF").InnerText
                        Case Else
                            Return _dailyweather(10)("maxtempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D10MaxTemparature: " + ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' A failure in either branch logs the error and returns 0.
        ''' </summary>
        Public ReadOnly Property D10SunHour As Double
            Get
                Try
                    ' Both branches read the same element, so _forc does not change this value.
                    Select Case _forc
                        Case "F"
                            ' The invariant culture fixes the decimal separator as a point. So
                            ' "7.5" gives 7.5 on any machine, whereas the temperature getters
                            ' depend on the current culture.
                            Return Double.Parse(_dailyweather(10)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            Return Double.Parse(_dailyweather(10)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D10SunHour: " + ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Both branches read the same element, so _forc has no effect. Unlike the sun hours, the
        ''' conversion is implicit and uses the current culture, so "5" gives 5.0.
        ''' </summary>
        Public ReadOnly Property D10UVIndex As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(10)("uvIndex").InnerText
                        Case Else
                            Return _dailyweather(10)("uvIndex").InnerText
                    End Select
                Catch ex As Exception
                    ' Non-numeric text such as an empty element throws during conversion, is
                    ' logged here, and yields 0.
                    LogMessageToFile("Property error D10UVIndex: " + ex.Message)
                End Try
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Has the shape of the LogDebug raise in OpenData, which passes one message string.
    ''' </summary>
    Public Delegate Sub LogDebugEventHandler(Message As String)
    ''' <summary>
    ''' Pairs an EventLogEntryType severity with the message text.
    ''' </summary>
    Public Delegate Sub LogEventEventHandler(Type As EventLogEntryType, Message As String)
    ''' <summary>
    ''' Has the shape of the NewData raise in OpenData, which passes the freshly stored _Data table.
    ''' </summary>
    Public Delegate Sub NewDataEventHandler(Data As DataTable)

End Class
End Namespace
