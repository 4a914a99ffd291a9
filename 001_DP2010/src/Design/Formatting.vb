' Formats cell values for display as numbers, currency, dates, percentages, custom patterns or
' plain text, and keeps each shape's chosen format in a PowerPoint shape tag. CellFormatting holds
' the chosen type and one matching nested formatter. FormatValue and WriteTag both pass the work
' to that formatter. Settings are stored as strings separated by Chr(10): the first field is the
' numeric type and the rest belong to the formatter. Each formatter's constructor reads this
' string, and its TagString writes it back without the type. DateTimeFormats and CurrencyFormats
' supply the lookup lists that the date and currency settings refer to.
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Collections
Imports System.Data.OracleClient

Imports System.ServiceModel
Imports System.Security.Cryptography.Pkcs
Imports System.Net.WebRequestMethods
Imports PresentationPoint.Library
Imports System.util.zip
Imports System.Linq
Imports System.Data.CData.SharePoint
Imports System.Data.CData.Exchange
Imports System.Speech.Synthesis
Imports System.Data.SqlClient
Imports System.Data.CData.GoogleSheets
Imports System.Data.CData.MySQL
Imports System.Data.CData.Facebook
Imports System.Data.CData.RSS
Imports System.Data.CData.Twitter
Imports System.Data.CData.GoogleCalendar
Imports Newtonsoft.Json
Imports NReco.ImageGenerator

Namespace Design
Public Class Formatting
    ''' <summary>
    ''' The integer value of each member (General = 0 up to Custom = 5) is the first field of a
    ''' stored tag, so reordering or inserting members changes how existing tags are read.
    ''' </summary>
    Public Enum enumCellFormatType
        General
        Number
        Currency
        DateTime
        Percentage
        Custom
    End Enum

    ''' <summary>
    ''' Maps two-digit codes to standard .NET date/time format specifiers. The DateTime formatter
    ''' stores the code, for example "06", rather than the specifier "F".
    ''' </summary>
    Public Class DateTimeFormats

        ''' <summary>
        ''' The SortedList keeps the codes in key order, "01" to "08", which is the order callers
        ''' see when they enumerate Formats.
        ''' </summary>
        Private _formats As New SortedList

        Public Sub New()
            With _formats
                .Add("01", "d")
                .Add("02", "D")
                .Add("03", "t")
                .Add("04", "T")
                .Add("05", "f")
                .Add("06", "F")
                .Add("07", "g")
                .Add("08", "G")
            End With
        End Sub
        Public ReadOnly Property Formats
            Get
                Return _formats
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Builds a list of installed Win32 cultures keyed by culture name, each shown as its currency
    ''' symbol, a space and the culture's native name. The currency formatter stores the key as
    ''' SymbolCulture.
    ''' </summary>
    Public Class CurrencyFormats

        Private _curr As New SortedList

        Public Sub New()
            ' The first culture returned by GetCultures is skipped. Only the second and later
            ' cultures are added.
            Dim b1st As Boolean = True
            For Each cli As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.InstalledWin32Cultures)
                If b1st Then
                    b1st = False
                Else
                    _curr.Add(cli.Name, cli.NumberFormat.CurrencySymbol & " " & cli.NativeName & "")
                End If
            Next cli
        End Sub
        Public ReadOnly Property Currencies
            Get
                Return _curr
            End Get
        End Property
        ''' <summary>
        ''' Looks up a culture name with a linear scan and returns its display text, or Nothing if
        ''' the name is not in the list.
        ''' </summary>
        Public Function CodeToDisplay(s As String) As String
            Dim de As DictionaryEntry
            For Each de In _curr
                If de.Key = s Then
                    Return de.Value
                End If
            Next de
            Return Nothing
        End Function
        ''' <summary>
        ''' Reverse lookup from display text to culture name. If two cultures have the same display
        ''' text, the first one in key order wins. Returns Nothing when there is no match.
        ''' </summary>
        Public Function DisplayToCode(s As String) As String
            Dim de As DictionaryEntry
            For Each de In _curr
                If de.Value = s Then
                    Return de.Key
                End If
            Next de
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Holds one cell's format type and the formatter for that type, reads and writes it through
    ''' the shape's tags, and routes values to that formatter.
    ''' </summary>
    Public Class CellFormatting

        Private _Shape As PowerPoint.Shape

        ''' <summary>
        ''' Row and Col are appended to the tag name in WriteTag. With the defaults the name ends in
        ''' "-1 -1".
        ''' </summary>
        Public Row As Double = -1 'DONT USE
        Public Col As Double = -1 'DONT USE

        Private _Type As enumCellFormatType
        ''' <summary>
        ''' The setter clears all six formatter fields and then creates a default formatter only for
        ''' the new type. After any assignment, only the active type's field is non-Nothing, which
        ''' FormatValue and WriteTag rely on when they dispatch on _Type.
        ''' </summary>
        Public Property Type As enumCellFormatType
            Get
                Return _Type
            End Get
            Set(value As enumCellFormatType)
                _Type = value
                CellFormattingGeneral = Nothing
                CellFormattingNumber = Nothing
                CellFormattingCurrency = Nothing
                CellFormattingDateTime = Nothing
                CellFormattingPercentage = Nothing
                CellFormattingCustom = Nothing
                Select Case _Type
                    Case enumCellFormatType.Currency
                        CellFormattingCurrency = New clsCellFormattingCurrency("")
                    Case enumCellFormatType.Custom
                        CellFormattingCustom = New clsCellFormattingCustom("")
                    Case enumCellFormatType.DateTime
                        CellFormattingDateTime = New clsCellFormattingDateTime("")
                    Case enumCellFormatType.General
                        CellFormattingGeneral = New clsCellformattingGeneral("")
                    Case enumCellFormatType.Number
                        CellFormattingNumber = New clsCellFormattingNumber("")
                    Case enumCellFormatType.Percentage
                        CellFormattingPercentage = New clsCellFormattingPercentage("")
                End Select

            End Set
        End Property

        ''' <summary>
        ''' General is created up front so that an instance built with the empty constructor, or
        ''' from an empty tag, can format values without any Type being assigned.
        ''' </summary>
        Public CellFormattingGeneral As clsCellformattingGeneral = New clsCellformattingGeneral("")
        Public CellFormattingNumber As clsCellFormattingNumber
        Public CellFormattingCurrency As clsCellFormattingCurrency
        Public CellFormattingDateTime As clsCellFormattingDateTime
        Public CellFormattingPercentage As clsCellFormattingPercentage
        Public CellFormattingCustom As clsCellFormattingCustom

        Public Sub New()

        End Sub
        ''' <summary>
        ''' The tag holds the type number, then type-specific fields, separated by Chr(10). An empty
        ''' tag leaves Type at General with the default General formatter.
        ''' </summary>
        Public Sub New(Shape As PowerPoint.Shape, Tag As String)
            _Shape = Shape
            If Tag.Length > 0 Then
                Dim [aS]() As String = Split(Tag, Chr(10))
                ' Assigning through the property runs its setter, which makes a blank formatter.
                ' The Select below then replaces it with one parsed from the full tag. Each
                ' formatter skips field 0 itself.
                Me.Type = CInt([aS](0))
                Select Case _Type
                    Case enumCellFormatType.Currency
                        CellFormattingCurrency = New clsCellFormattingCurrency(Tag)
                    Case enumCellFormatType.Custom
                        CellFormattingCustom = New clsCellFormattingCustom(Tag)
                    Case enumCellFormatType.DateTime
                        CellFormattingDateTime = New clsCellFormattingDateTime(Tag)
                    Case enumCellFormatType.General
                        CellFormattingGeneral = New clsCellformattingGeneral(Tag)
                    Case enumCellFormatType.Number
                        CellFormattingNumber = New clsCellFormattingNumber(Tag)
                    Case enumCellFormatType.Percentage
                        CellFormattingPercentage = New clsCellFormattingPercentage(Tag)
                End Select
            End If
        End Sub
        Public WriteOnly Property Shape As PowerPoint.Shape
            Set(value As PowerPoint.Shape)
                _Shape = value
            End Set
        End Property
        ''' <summary>
        ''' Serializes the current settings as the type number, Chr(10) and the formatter's
        ''' TagString, then adds the result under a name built from Row and Col.
        ''' </summary>
        Public Sub WriteTag()
            Dim tname As String = "PRESENTATIONPOINT DATAPOINT SHAPE FORMAT " & Row & " " & Col
            Dim tvalue As String = ""
            ' Each pass compares fixed strings only. Neither i nor the existing tag names enter
            ' the test.
            For i = 1 To _Shape.Tags.Count
                If Left(tname, Len("PRESENTATIONPOINT DATAPOINT SHAPE CELLFORMAT")) = "PRESENTATIONPOINT DATAPOINT SHAPE CELLFORMAT" Then
                    _Shape.Tags.Delete(tname)
                End If
            Next
            Select Case _Type
                Case enumCellFormatType.Currency
                    tvalue = CellFormattingCurrency.TagString
                Case enumCellFormatType.Custom
                    tvalue = CellFormattingCustom.TagString
                Case enumCellFormatType.DateTime
                    tvalue = CellFormattingDateTime.TagString
                Case enumCellFormatType.General
                    tvalue = CellFormattingGeneral.TagString
                Case enumCellFormatType.Number
                    tvalue = CellFormattingNumber.TagString
                Case enumCellFormatType.Percentage
                    tvalue = CellFormattingPercentage.TagString
            End Select
            ' Prefixes the type so that the constructor taking a tag can pick the right formatter
            ' again. A General format is stored as "0" followed by Chr(10) and nothing else.
            tvalue = _Type & Chr(10) & tvalue
            _Shape.Tags.Add(tname, tvalue)
        End Sub

        ''' <summary>
        ''' Returns Nothing if _Type is not one of the six enum members. value is passed ByRef down
        ''' to the formatters, so a formatter that negates it changes the caller's variable.
        ''' </summary>
        Public Function FormatValue(ByRef value As Object) As String
            Select Case _Type
                Case enumCellFormatType.Currency
                    Return CellFormattingCurrency.FormatValue(value)
                Case enumCellFormatType.Custom
                    Return CellFormattingCustom.FormatValue(value)
                Case enumCellFormatType.DateTime
                    Return CellFormattingDateTime.FormatValue(value)
                Case enumCellFormatType.General
                    Return CellFormattingGeneral.FormatValue(value)
                Case enumCellFormatType.Number
                    Return CellFormattingNumber.FormatValue(value)
                Case enumCellFormatType.Percentage
                    Return CellFormattingPercentage.FormatValue(value)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Number settings in tag order: decimal places, grouping flag and parentheses flag. The
        ''' third flag is optional, so tags that hold only two fields still load, with parentheses
        ''' off.
        ''' </summary>
        Public Class clsCellFormattingNumber
            Friend DecimalPlaces As Integer = 0
            Friend Use1000Separator As Boolean = True
            Friend UseParenthesisForNegativeValues As Boolean = False

            Public Sub New(Tag As String)
                If Tag <> "" Then
                    Dim i As Integer = 0
                    Dim aT() As String = Tag.Split(Chr(10))
                    i = i + 1
                    DecimalPlaces = CInt(aT(i))
                    i = i + 1
                    Use1000Separator = CBool(aT(i))
                    If UBound(aT) > i Then
                        i = i + 1
                        UseParenthesisForNegativeValues = CBool(aT(i))
                    End If
                End If
            End Sub

            Public Function TagString() As String
                ' Booleans are written with CInt, so True becomes "-1" and False becomes "0".
                ' CBool reads both back correctly.
                Return DecimalPlaces & Chr(10) & CInt(Use1000Separator) & Chr(10) & CInt(UseParenthesisForNegativeValues)
            End Function

            ''' <summary>
            ''' With parentheses enabled, -1234.5 at 1 decimal is negated to 1234.5 and formatted as
            ''' "1,234.5" in an en-US culture, then wrapped as "(1,234.5)". Non-numeric input is
            ''' returned unchanged as a string, and any exception yields "Error".
            ''' </summary>
            Friend Function FormatValue(ByRef value As Object) As String
                Try
                    Dim s As String = ""
                    Dim bNeg As Boolean = False
                    If Not value Is Nothing AndAlso (value & "") <> "" AndAlso IsNumeric(value) Then
                        If UseParenthesisForNegativeValues And value < 0 Then
                            bNeg = True
                            value = -value
                        End If
                        ' CInt(Use1000Separator) gives -1 or 0, which match TriState.True and
                        ' TriState.False for the group-digits argument. The leading zero is always
                        ' shown, and FormatNumber's own parentheses option is off because bNeg
                        ' handles it.
                        s = FormatNumber(value, DecimalPlaces, TriState.True, TriState.False, CInt(Use1000Separator))
                        If bNeg Then
                            s = "(" & s & ")"
                        End If
                        Return s
                    Else
                        If bNeg Then
                            s = "(" & s & ")"
                        End If
                        Return CStr(value)
                    End If
                Catch ex As Exception
                    Return "Error"
                End Try
            End Function
        End Class
        ''' <summary>
        ''' Currency settings in tag order: decimal places, culture name taken from CurrencyFormats,
        ''' and an optional parentheses flag.
        ''' </summary>
        Public Class clsCellFormattingCurrency
            Friend DecimalPlaces As Integer = 0
            Friend SymbolCulture As String = ""
            Friend UseParenthesisForNegativeValues As Boolean = False

            Public Sub New(Tag As String)
                If Tag <> "" Then
                    Dim i As Integer = 0
                    Dim aT() As String = Tag.Split(Chr(10))
                    i = i + 1
                    DecimalPlaces = CInt(aT(i))
                    i = i + 1
                    SymbolCulture = aT(i)
                    If UBound(aT) > i Then
                        i = i + 1
                        UseParenthesisForNegativeValues = CBool(aT(i))
                    End If
                End If
            End Sub

            Public Function TagString() As String
                Return DecimalPlaces & Chr(10) & SymbolCulture & Chr(10) & CInt(UseParenthesisForNegativeValues)
            End Function

            ''' <summary>
            ''' Formats the value with the "c" specifier under SymbolCulture, or under the current
            ''' culture when SymbolCulture is empty. For example, 1234.5 with "de-DE" and 2 decimals
            ''' gives "1.234,50 €". Without the parentheses flag, negatives follow the culture's own
            ''' negative currency pattern.
            ''' </summary>
            Friend Function FormatValue(ByRef value As Object) As String
                Try
                    Dim s As String = ""
                    Dim bNeg As Boolean = False
                    If Not value Is Nothing AndAlso (value & "") <> "" AndAlso IsNumeric(value) Then
                        If UseParenthesisForNegativeValues And value < 0 Then
                            bNeg = True
                            value = -value
                        End If
                        ' CreateSpecificCulture returns a new culture object, so its
                        ' CurrencyDecimalDigits can be set here without touching the thread's
                        ' current culture.
                        Dim _ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture(System.Globalization.CultureInfo.CurrentCulture.Name)
                        If Not SymbolCulture Is Nothing AndAlso SymbolCulture <> "" Then
                            _ci = System.Globalization.CultureInfo.CreateSpecificCulture(SymbolCulture)
                        End If
                        _ci.NumberFormat.CurrencyDecimalDigits = DecimalPlaces
                        s = CDbl(value).ToString("c", _ci)
                        If bNeg Then
                            s = "(" & s & ")"
                        End If
                        Return s
                    Else
                        Return CStr(value)
                    End If
                Catch ex As Exception
                    Return "Error"
                End Try
            End Function
        End Class
        ''' <summary>
        ''' Format holds a code from DateTimeFormats, not a format string. It is Nothing when the
        ''' formatter was created from an empty tag.
        ''' </summary>
        Public Class clsCellFormattingDateTime
            Friend Format As String

            Public Sub New(Tag As String)
                If Tag <> "" Then
                    Dim i As Integer = 0
                    Dim aT() As String = Tag.Split(Chr(10))
                    i = i + 1
                    Format = aT(i)
                End If
            End Sub

            Public Function TagString() As String
                Return Format
            End Function

            ''' <summary>
            ''' Formats a value only if IsDate accepts it and Format matches one of the eight codes.
            ''' Code "03", for example, gives a short time through "t". Any other case returns the
            ''' value unchanged as a string.
            ''' </summary>
            Friend Function FormatValue(ByRef value As Object) As String
                Try
                    If Not value Is Nothing AndAlso (value & "") <> "" AndAlso IsDate(value) Then
                        Dim daf As New DateTimeFormats

                        For Each de As DictionaryEntry In daf.Formats
                            If de.Key = Format Then
                                Return CDate(value).ToString(de.Value)
                            End If
                        Next de
                    End If
                    Return CStr(value)
                Catch ex As Exception
                    Return "Error"
                End Try
            End Function
        End Class
        ''' <summary>
        ''' The tag holds only the number of decimal places.
        ''' </summary>
        Public Class clsCellFormattingPercentage
            Friend DecimalPlaces As Integer = 0

            Public Sub New(Tag As String)
                If Tag <> "" Then
                    Dim i As Integer = 0
                    Dim aT() As String = Tag.Split(Chr(10))
                    i = i + 1
                    DecimalPlaces = CInt(aT(i))
                End If
            End Sub

            Public Function TagString() As String
                Return DecimalPlaces
            End Function

            ''' <summary>
            ''' FormatPercent multiplies by 100 and groups digits: 0.256 with 1 decimal gives
            ''' "25.6%". Non-numeric values are returned unchanged.
            ''' </summary>
            Friend Function FormatValue(ByRef value As Object) As String
                Try
                    If Not value Is Nothing AndAlso (value & "") <> "" AndAlso IsNumeric(value) Then
                        Return FormatPercent(value, DecimalPlaces, TriState.True, TriState.False, TriState.True)
                    Else
                        Return CStr(value)
                    End If
                Catch ex As Exception
                    Return "Error"
                End Try
            End Function
        End Class
        ''' <summary>
        ''' Format is either a VB Format pattern or a command prefix (\D\ or \N\) followed by an
        ''' optional pattern. Prefixes are matched on the upper-cased text, but patterns are cut
        ''' from the original text, so their case is kept.
        ''' </summary>
        Public Class clsCellFormattingCustom
            Friend Format As String

            Public Sub New(Tag As String)
                If Tag <> "" Then
                    Dim i As Integer = 0
                    Dim aT() As String = Tag.Split(Chr(10))
                    i = i + 1
                    Format = aT(i)
                End If
            End Sub

            Public Function TagString() As String
                Return Format
            End Function

            ''' <summary>
            ''' Returns Nothing for a Nothing or empty value. A Nothing Format, a value that cannot
            ''' be converted, or a value shorter than the characters to remove throws, and the
            ''' exception is turned into "Error".
            ''' </summary>
            Friend Function FormatValue(ByRef value As Object) As String
                ' Unix epoch in UTC, used to turn a count of seconds into a Date.
                Dim dtEpoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                Try
                    If Not value Is Nothing AndAlso (value & "") <> "" Then
                        'check for special operational commands: \d\ for datetime and \n\ for numeric and else database is expected to be numeric...
                        If Format.ToUpper.StartsWith("\D\ EPOCH ") And Format.Length > Len("\D\ EPOCH ") Then ' epoch like in redmine database (seconds)
                            ' With Format "\d\ epoch yyyy-MM-dd" and value 86400, one day is added
                            ' to the epoch, giving "1970-01-02". The qualified
                            ' Microsoft.VisualBasic.Format call is needed because the field named
                            ' Format hides the function.
                            Dim dtA As Date = dtEpoch.AddSeconds(value)
                            Dim sF As String = Format.Substring(Len("\D\ EPOCH "))
                            Return Microsoft.VisualBasic.Format(dtA, sF)
                        ElseIf Format.ToUpper.StartsWith("\D\ EPOCH") Then ' epoch like in redmine database (seconds)
                            Dim dtA As Date = dtEpoch.AddSeconds(value)
                            Return CStr(dtA)
                        ElseIf Format.ToUpper.StartsWith("\D\") Then
                            ' Everything after "\D\" is used as the pattern, including any leading
                            ' space.
                            Dim sF As String = Format.Substring(Len("\D\"))
                            Return Microsoft.VisualBasic.Format(CDate(value), sF)
                        ElseIf Format.ToUpper.StartsWith("\N\ REMOVEDECIMALS") Then
                            If value.ToString.Contains(".") Then
                                ' Keeps only the text before the first ".", so "12.75" becomes
                                ' "12". A value written with a comma as the decimal separator
                                ' passes through unchanged.
                                Return value.ToString.Split(CChar("."))(0)
                            Else
                                Return CStr(value)
                            End If
                        ElseIf Format.ToUpper.StartsWith("\N\ REMOVELAST1CHARACTER") Then
                            ' "12345" becomes "1234". A one-character value becomes an empty
                            ' string, and an empty value never reaches this line.
                            Return value.ToString.Substring(0, value.ToString.Length - 1)
                        ElseIf Format.ToUpper.StartsWith("\N\ REMOVELAST2CHARACTERS") Then
                            Return value.ToString.Substring(0, value.ToString.Length - 2)
                        ElseIf Format.ToUpper.StartsWith("\N\ REMOVELAST3CHARACTERS") Then
                            Return value.ToString.Substring(0, value.ToString.Length - 3)
                        ElseIf Format.ToUpper.StartsWith("\N\") Then
                            Dim sF As String = Format.Substring(Len("\N\"))
                            ' The value is converted with CDbl before formatting, so numeric
                            ' strings taken from a database are formatted as numbers, not as text.
                            Return Microsoft.VisualBasic.Format(CDbl(value), sF)
                        Else
                            ' Without a command prefix, the value goes to VB Format as it is.
                            Return Microsoft.VisualBasic.Format(value, Format)
                        End If
                    End If
                Catch ex As Exception
                    Return "Error"
                End Try
                Return Nothing
            End Function
        End Class
        ''' <summary>
        ''' Passes values through as text. It ignores its tag and writes no fields of its own.
        ''' </summary>
        Public Class clsCellformattingGeneral
            Public Sub New(Tag As String)

            End Sub
            Public Function TagString() As String
                Return ""
            End Function

            Friend Function FormatValue(ByRef value As Object) As String
                Try
                    ' CStr of Nothing is an empty string. A value that cannot be converted, such
                    ' as an array, ends in the Catch and returns "Error".
                    Return CStr(value)
                Catch ex As Exception
                    Return "Error"
                End Try
            End Function
        End Class

    End Class
End Class
End Namespace
