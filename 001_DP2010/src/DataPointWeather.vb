''' <summary>
''' A weather query: the location, the units, the language and icon set of the descriptions, and
''' how often to refresh. The caller remembers location and language.
''' </summary>
Public Class DataPointWeather

    Private _id As Double
    ' The provider's settings as handed in (its TagString), so that those this dialog does not
    ' show, the advanced options among them, are kept.
    Private _Saved As String = ""

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new query from the stored id and the saved settings, read as a
            ' stored tag is read (after its five header lines), then the values of this dialog.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            connection.Type = enumConnectionTypes.DataPointWeather
            If _Saved <> "" Then connection.DataPointWeather.TagString = _id & vbLf & vbLf & vbLf & vbLf & vbLf & _Saved
            With connection.DataPointWeather
                .WeatherLocation = WeatherLocation
                .CelciusOrFahrenheit = CelciusOrFahrenheit
                .ImperialOrMetric = ImperialOrMetric
                .Language = Language
                .IconSet = IconSet
                .RefreshRate = RefreshRate
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.DataPointWeather IsNot Nothing Then
                _Saved = value.DataPointWeather.TagString
                ' An empty stored value keeps what the caller filled in before.
                If value.DataPointWeather.WeatherLocation & "" <> "" Then WeatherLocation = value.DataPointWeather.WeatherLocation
                CelciusOrFahrenheit = value.DataPointWeather.CelciusOrFahrenheit
                ImperialOrMetric = value.DataPointWeather.ImperialOrMetric
                ' An empty stored value keeps what the caller filled in before.
                If value.DataPointWeather.Language & "" <> "" Then Language = value.DataPointWeather.Language
                IconSet = value.DataPointWeather.IconSet
                RefreshRate = value.DataPointWeather.RefreshRate
            End If
        End Set
    End Property

#Region " Properties "

    Public Property WeatherLocation() As String
        Get
            Return TextBoxWeatherLocation.Text
        End Get
        Set(value As String)
            TextBoxWeatherLocation.Text = value
        End Set
    End Property

    Private ReadOnly _CelciusOrFahrenheitCodes() As String = {"C", "F"}

    Public Property CelciusOrFahrenheit() As String
        Get
            Return _CelciusOrFahrenheitCodes(Math.Max(0, ComboBoxCelciusOrFahrenheit.SelectedIndex))
        End Get
        Set(value As String)
            ComboBoxCelciusOrFahrenheit.SelectedIndex = Math.Max(0, Array.IndexOf(_CelciusOrFahrenheitCodes, value))
        End Set
    End Property

    Private ReadOnly _ImperialOrMetricCodes() As String = {"M", "I"}

    Public Property ImperialOrMetric() As String
        Get
            Return _ImperialOrMetricCodes(Math.Max(0, ComboBoxImperialOrMetric.SelectedIndex))
        End Get
        Set(value As String)
            ComboBoxImperialOrMetric.SelectedIndex = Math.Max(0, Array.IndexOf(_ImperialOrMetricCodes, value))
        End Set
    End Property

    Public Property Language() As String
        Get
            Return ComboBoxLanguage.Text
        End Get
        Set(value As String)
            ComboBoxLanguage.Text = value
        End Set
    End Property

    Public Property IconSet() As String
        Get
            Return TextBoxIconSet.Text
        End Get
        Set(value As String)
            TextBoxIconSet.Text = value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownRefreshRate.Value = Math.Min(NumericUpDownRefreshRate.Maximum, Math.Max(NumericUpDownRefreshRate.Minimum, CDec(value)))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(WeatherLocation, "").Trim = "" Then Return "Enter the location."
        Return ""
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The advanced options are the provider's own; they change only when that dialog returns OK.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        Dim Query As DataServer.DataConnection = DataConnection
        Dim Columns As List(Of String) = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            Columns = Query.DataPointWeather.Columns()
        Catch ex As Exception
            ' Without the data the options open with no columns to sort on.
        Finally
            Cursor.Current = Cursors.Default
        End Try
        If ConnectionOptions.EditProviderOptions(Query.DataPointWeather, Columns) Then _Saved = Query.DataPointWeather.TagString
    End Sub

    Private Sub DataPointWeather_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        If ComboBoxCelciusOrFahrenheit.SelectedIndex < 0 Then ComboBoxCelciusOrFahrenheit.SelectedIndex = 0
        If ComboBoxImperialOrMetric.SelectedIndex < 0 Then ComboBoxImperialOrMetric.SelectedIndex = 0
    End Sub

End Class
