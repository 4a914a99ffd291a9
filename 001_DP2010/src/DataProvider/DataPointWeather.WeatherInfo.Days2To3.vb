' Exposes read-only forecast values for the second and third days from the per-day data in
' _dailyweather. Each property reads the text of one child element and converts it to a Date,
' Double or String. Temperatures come from Fahrenheit or Celsius elements depending on _forc, and
' the day-3 description can be replaced by a translated element chosen by _language. Every getter
' wraps its lookup in Try/Catch and logs failures through LogMessageToFile. It then leaves the Get
' without a Return, so callers receive the type's default value (Nothing, Date.MinValue or 0)
' instead of an exception.
#Region "Imports"
Imports System.Xml.XPath
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Speech.Synthesis
Imports Microsoft.SharePoint.Client
Imports NReco.ImageGenerator
Imports PresentationPoint.Library
#End Region

Namespace DataProvider
    Partial Public Class DataPointWeather
        Partial Public Class WeatherInfo

            Public ReadOnly Property D2SunRise() As Date
                Get
                    Try
                        ' IsDate screens the text before the implicit String-to-Date conversion. A
                        ' value that is not a date, for example when there is no rise that day,
                        ' skips the Return and yields Date.MinValue without writing a log entry.
                        If IsDate(_dailyweather(2)("astronomy")("sunrise").InnerText) Then Return _dailyweather(2)("astronomy")("sunrise").InnerText
                    Catch ex As Exception
                        ' Only lookups that throw reach here, such as a missing "astronomy" or
                        ' "sunrise" child. After logging, the getter still returns the default
                        ' Date.
                        LogMessageToFile("Property error D2SunRise: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D2SunSet() As Date
                Get
                    Try
                        If IsDate(_dailyweather(2)("astronomy")("sunset").InnerText) Then Return _dailyweather(2)("astronomy")("sunset").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D2SunSet: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D2MoonRise() As Date
                Get
                    Try
                        If IsDate(_dailyweather(2)("astronomy")("moonrise").InnerText) Then Return _dailyweather(2)("astronomy")("moonrise").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D2MoonRise: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D2MoonSet() As Date
                Get
                    Try
                        If IsDate(_dailyweather(2)("astronomy")("moonset").InnerText) Then Return _dailyweather(2)("astronomy")("moonset").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D2MoonSet: " & ex.Message)
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' The result depends on _forc at read time, so changing _forc changes later reads
            ''' without reloading _dailyweather.
            ''' </summary>
            Public ReadOnly Property D2MinTemparature() As Double
                Get

                    Try
                        ' Only the exact value "F" picks the Fahrenheit elements. Any other value,
                        ' including an empty or unset one, falls to Celsius.
                        Select Case _forc
                            Case "F"
                                ' The element text is converted to Double implicitly, which
                                ' follows the current culture's number format, unlike the explicit
                                ' invariant parse used for sunHour.
                                Return _dailyweather(2)("mintempF").InnerText
                            Case Else
                                Return _dailyweather(2)("mintempC").InnerText
                        End Select
                    Catch ex As Exception
                        ' If the element is missing or its text is not numeric, the log entry is
                        ' written and the caller receives 0, which cannot be told apart from a
                        ' real reading of zero degrees.
                        LogMessageToFile("Property error D2MinTemparature: " & ex.Message)
                    End Try
                End Get
            End Property


            Public ReadOnly Property D2MaxTemparature() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                Return _dailyweather(2)("maxtempF").InnerText
                            Case Else
                                Return _dailyweather(2)("maxtempC").InnerText
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error D2MaxTemparature: " & ex.Message)
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Both branches parse the same element, so the unit setting has no effect on this
            ''' value.
            ''' </summary>
            Public ReadOnly Property D2SunHour() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                ' The invariant culture makes "5.3" read as 5.3 hours whatever the
                                ' machine's regional settings are.
                                Return Double.Parse(_dailyweather(2)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                            Case Else
                                Return Double.Parse(_dailyweather(2)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error D2SunHour: " & ex.Message)
                    End Try
                End Get
            End Property


            ''' <summary>
            ''' As with sunHour, the unit setting does not change the result, and the text is
            ''' converted implicitly to Double.
            ''' </summary>
            Public ReadOnly Property D2UVIndex() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                Return _dailyweather(2)("uvIndex").InnerText
                            Case Else
                                Return _dailyweather(2)("uvIndex").InnerText
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error D2UVIndex: " & ex.Message)
                    End Try
                End Get
            End Property

#Region "Day3"
            Public ReadOnly Property D3Date() As Date
                Get
                    Try
                        ' The string is converted to Date implicitly. A missing element or
                        ' unparsable text is logged below and yields Date.MinValue.
                        Return _dailyweather(3)("date").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3Date: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3Day() As String
                Get
                    Try
                        ' "ddd" gives the abbreviated weekday name in the current culture, for
                        ' example "Mon" under English settings.
                        Return CDate(_dailyweather(3)("date").InnerText).ToString("ddd")
                    Catch ex As Exception
                        ' The log label here is "Day" rather than the property name, so entries
                        ' from this getter are identified by that text.
                        LogMessageToFile("Property error Day: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3WeatherCode() As String
                Get
                    Try
                        ' The code is returned as raw text with no conversion, so any value the
                        ' element holds passes through unchanged.
                        Return _dailyweather(3)("hourly")("weatherCode").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3WeatherCode: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3WeatherDescription() As String
                Get
                    Try
                        ' The default English description is read first so there is always a
                        ' fallback before any translation is tried.
                        Dim res As String = _dailyweather(3)("hourly")("weatherDesc").InnerText
                        Try
                            ' Both comparisons are plain string tests, so the non-short-circuit
                            ' And cannot throw. An empty _language or "en" keeps the English text.
                            If _language <> "" And _language <> "en" Then
                                ' For _language "fr" this reads the "lang_fr" child. If that
                                ' element is absent, the lookup fails inside the inner Try, the
                                ' failure is swallowed without logging, and res keeps the English
                                ' description.
                                res = _dailyweather(3)("hourly")("lang_" & _language).InnerText
                            End If
                        Catch ex As Exception

                        End Try
                        ' This is reached whenever "weatherDesc" was found, whether or not a
                        ' translation replaced it.
                        Return res
                    Catch ex As Exception
                        ' This is reached only when the English "weatherDesc" lookup itself fails.
                        ' The getter then returns Nothing.
                        LogMessageToFile("Property error D3WeatherDescription: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3SunRise() As Date
                Get
                    Try
                        ' This follows the same pattern as the day-2 sunrise: text that is not a
                        ' date silently yields Date.MinValue, while a missing element is logged
                        ' first.
                        If IsDate(_dailyweather(3)("astronomy")("sunrise").InnerText) Then Return _dailyweather(3)("astronomy")("sunrise").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3SunRise: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3SunSet() As Date
                Get
                    Try
                        If IsDate(_dailyweather(3)("astronomy")("sunset").InnerText) Then Return _dailyweather(3)("astronomy")("sunset").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3SunSet: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3MoonRise() As Date
                Get
                    Try
                        If IsDate(_dailyweather(3)("astronomy")("moonrise").InnerText) Then Return _dailyweather(3)("astronomy")("moonrise").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3MoonRise: " & ex.Message)
                    End Try
                End Get
            End Property

            Public ReadOnly Property D3MoonSet() As Date
                Get
                    Try
                        ' Moonset text that is not a date (for example when the moon does not set
                        ' that day) gives Date.MinValue, not an error.
                        If IsDate(_dailyweather(3)("astronomy")("moonset").InnerText) Then Return _dailyweather(3)("astronomy")("moonset").InnerText
                    Catch ex As Exception
                        LogMessageToFile("Property error D3MoonSet: " & ex.Message)
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' This uses the same unit switch as day 2: "F" reads "mintempF", and anything else
            ''' reads "mintempC".
            ''' </summary>
            Public ReadOnly Property D3MinTemparature() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                Return _dailyweather(3)("mintempF").InnerText
                            Case Else
                                Return _dailyweather(3)("mintempC").InnerText
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error D3MinTemparature: " & ex.Message)
                    End Try
                End Get
            End Property


            Public ReadOnly Property D3MaxTemparature() As Double
                Get
                    Try
                        Select Case _forc
                            Case "F"
                                ' The Fahrenheit maximum uses the current culture for its implicit
                                ' numeric conversion. A failure is logged and returns 0.
                                Return _dailyweather(3)("maxtempF").InnerText
                            Case Else
                                Return _dailyweather(3)("maxtempC").InnerText
                        End Select
                    Catch ex As Exception
                        LogMessageToFile("Property error D3MaxTemparature: " & ex.Message)
                    End Try
                End Get
            End Property


#End Region

        End Class
    End Class
End Namespace
