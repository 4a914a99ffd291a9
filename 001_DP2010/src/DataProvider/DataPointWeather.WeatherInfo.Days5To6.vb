Namespace DataProvider
Partial Public Class DataPointWeather
    Partial Public Class WeatherInfo

        Public ReadOnly Property D5SunSet() As DateTime
            Get
                Try
                    Dim sunset As DateTime
                    ' Text that is not a date returns DateTime.MinValue without logging; only a
                    ' failing lookup reaches the Catch. Every rise and set property follows this
                    ' pattern.
                    If IsDate(_dailyweather(5)("astronomy")("sunset").InnerText) Then
                        sunset = _dailyweather(5)("astronomy")("sunset").InnerText
                        Return sunset
                    End If
                    ' Return Nothing in a DateTime property yields DateTime.MinValue, so callers
                    ' must test for that value, not for Nothing.
                    Return Nothing
                Catch ex As Exception
                    ' After logging, the Get falls through and returns the type's default:
                    ' DateTime.MinValue here, 0 for the Double properties and Nothing for the
                    ' String properties.
                    LogMessageToFile("Property error D5SunSet: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D5MoonRise() As DateTime
            Get
                Try
                    Dim moonrise As DateTime
                    If IsDate(_dailyweather(5)("astronomy")("moonrise").InnerText) Then
                        moonrise = _dailyweather(5)("astronomy")("moonrise").InnerText
                        Return moonrise
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D5MoonRise: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D5MoonSet() As DateTime
            Get
                Try
                    Dim moonset As DateTime
                    If IsDate(_dailyweather(5)("astronomy")("moonset").InnerText) Then
                        moonset = _dailyweather(5)("astronomy")("moonset").InnerText
                        Return moonset
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D5MoonSet: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the Low Temperature in °F or °C, depending upon the selected reporting mode.
        ''' </summary>
        ''' <value>The temparature in °F or °C.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D5MinTemparature() As Double
            Get
                Try
                    ' Only the exact value "F" selects Fahrenheit; any other value, including
                    ' Nothing, reads the Celsius field.
                    Select Case _forc
                        Case "F"
                            ' The text is converted to Double implicitly using the current
                            ' culture's number format. Text that does not convert throws, is
                            ' logged, and the property returns 0.
                            Return _dailyweather(5)("mintempF").InnerText
                        Case Else
                            Return _dailyweather(5)("mintempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D5MinTemparature: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the High Temperature in °F or °C, depending upon the selected reporting mode.
        ''' </summary>
        ''' <value>The temparature in °F or °C.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D5MaxTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(5)("maxtempF").InnerText
                        Case Else
                            Return _dailyweather(5)("maxtempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D5MaxTemparature: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the Sun Hour.
        ''' </summary>
        ''' <value>The sun hour.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D5SunHour() As Double
            Get
                Try
                    ' Both branches read the same field, so sun hours do not depend on the
                    ' temperature unit.
                    Select Case _forc
                        Case "F"
                            Return Double.Parse(_dailyweather(5)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            Return Double.Parse(_dailyweather(5)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D5SunHour: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the UV Index for the day.
        ''' </summary>
        ''' <value>The UV Index.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D5UVIndex() As Double
            Get
                Try
                    ' Both branches read the same field, so the UV index does not depend on the
                    ' temperature unit.
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(5)("uvIndex").InnerText
                        Case Else
                            Return _dailyweather(5)("uvIndex").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D5UVIndex: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D6Date() As Date
            Get
                Try
                    ' Unlike the rise and set properties there is no IsDate check, so text that is
                    ' not a date throws, is logged, and the property returns Date.MinValue.
                    Return _dailyweather(6)("date").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D6Date: " & ex.Message) 'Added handling in case the information is not available. 01/02/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the day of the week in short form. 3.2 changed format to "ddd"
        ''' </summary>
        ''' <value>The day of the week.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D6Day() As String
            Get
                Try
                    ' "ddd" gives the abbreviated day name in the current culture, e.g. "Mon" in
                    ' English.
                    Return CDate(_dailyweather(6)("date").InnerText).ToString("ddd") '3.2 from "dddd". 
                Catch ex As Exception
                    LogMessageToFile("Property error Day: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the weather code.
        ''' </summary>
        ''' <value>The weather code.</value>
        ''' <remarks>Catches exceptions when the information is not available. 02/23/2017</remarks>
        Public ReadOnly Property D6WeatherCode() As String
            Get
                Try
                    Return _dailyweather(6)("hourly")("weatherCode").InnerText
                Catch ex As Exception
                    LogMessageToFile("Property error D6WeatherCode: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the weather description.
        ''' </summary>
        ''' <value>The weather description.</value>
        ''' <remarks>Catches exceptions when the information is not available. 01/31/2017</remarks>
        Public ReadOnly Property D6WeatherDescription() As String
            Get
                Try
                    Dim weatherdesc As String
                    weatherdesc = _dailyweather(6)("hourly")("weatherDesc").InnerText
                    ' A failure reading the localized node is swallowed on purpose so the English
                    ' text read above is still returned. Only a failure reading weatherDesc itself
                    ' is logged.
                    Try
                        ' Nothing compares equal to "" in Visual Basic, so an unset language is
                        ' treated like English and the base description is kept.
                        If _language <> "" And _language <> "en" Then
                            ' The node name is built from the language code, e.g. a language of
                            ' "de" reads lang_de.
                            weatherdesc = _dailyweather(6)("hourly")("lang_" & _language).InnerText
                        End If
                    Catch ex As Exception
                    End Try
                    Return weatherdesc
                Catch ex As Exception
                    LogMessageToFile("Property error D6WeatherDescription: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D6SunRise() As DateTime
            Get
                Try
                    If IsDate(_dailyweather(6)("astronomy")("sunrise").InnerText) Then
                        Dim sunrise As DateTime = _dailyweather(6)("astronomy")("sunrise").InnerText
                        Return sunrise
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D6SunRise: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D6SunSet() As DateTime
            Get
                Try
                    Dim sunset As DateTime
                    If IsDate(_dailyweather(6)("astronomy")("sunset").InnerText) Then
                        sunset = _dailyweather(6)("astronomy")("sunset").InnerText
                        Return sunset
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D6SunSet: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D6MoonRise() As DateTime
            Get
                Try
                    Dim moonrise As DateTime
                    If IsDate(_dailyweather(6)("astronomy")("moonrise").InnerText) Then
                        moonrise = _dailyweather(6)("astronomy")("moonrise").InnerText
                        Return moonrise
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D6MoonRise: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        Public ReadOnly Property D6MoonSet() As DateTime
            Get
                Try
                    Dim moonset As DateTime
                    If IsDate(_dailyweather(6)("astronomy")("moonset").InnerText) Then
                        moonset = _dailyweather(6)("astronomy")("moonset").InnerText
                        Return moonset
                    End If
                    Return Nothing
                Catch ex As Exception
                    LogMessageToFile("Property error D6MoonSet: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Gets the Low Temperature in °F or °C, depending upon the selected reporting mode.
        ''' </summary>
        ''' <value>The temparature in °F or °C.</value>
        ''' <remarks>Catches exceptions when the information is not available. 02/23/2017</remarks>
        Public ReadOnly Property D6MinTemparature() As Double
            Get
                Try
                    ' Same unit rule as D5MinTemparature: only "F" reads the Fahrenheit field.
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(6)("mintempF").InnerText
                        Case Else
                            Return _dailyweather(6)("mintempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D6MinTemparature: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Gets the High Temperature in °F or °C, depending upon the selected reporting mode.
        ''' </summary>
        ''' <value>The temparature in °F or °C.</value>
        ''' <remarks>Catches exceptions when the information is not available. 02/23/2017</remarks>
        Public ReadOnly Property D6MaxTemparature() As Double
            Get
                Try
                    Select Case _forc
                        Case "F"
                            Return _dailyweather(6)("maxtempF").InnerText
                        Case Else
                            Return _dailyweather(6)("maxtempC").InnerText
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D6MaxTemparature: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Gets the Sun Hour.
        ''' </summary>
        ''' <value>The sun hour.</value>
        ''' <remarks>Catches exceptions when the information is not available. 02/23/2017</remarks>
        Public ReadOnly Property D6SunHour() As Double
            Get
                Try
                    ' Both branches read the same field, so sun hours do not depend on the
                    ' temperature unit.
                    Select Case _forc
                        Case "F"
                            Return Double.Parse(_dailyweather(6)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            Return Double.Parse(_dailyweather(6)("sunHour").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    End Select
                Catch ex As Exception
                    LogMessageToFile("Property error D6SunHour: " & ex.Message) 'Added handling in case the information is not available. 02/23/2017
                End Try
            End Get
        End Property
    End Class
End Class
End Namespace
