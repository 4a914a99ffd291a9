' A dialog that edits the settings of one weather-forecast data connection. The DataConnection
' setter copies a stored connection into the form's controls and into private advanced-settings
' fields, and the getter builds a new connection from them. Most public properties keep no state
' of their own; they read and write the controls directly. Setting Loaded runs IsValid, which
' enables the OK button only while the API key text is non-empty, and each edit of the key runs
' the check again. Setting Provider fills the language and icon-set lists, so it has to run before
' Language or IconSet is assigned.
Imports DP2010.DataListener

Public Class DynamicWeatherForecastIO

    ''' <summary>
    ''' Written only by the Loaded setter, and read back through the Loaded getter.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Written only through the Valid setter, which keeps the OK button's Enabled state equal to
    ''' this flag.
    ''' </summary>
    Private _valid As Boolean = False
    Private _separator As String = Chr(9)
    ''' <summary>
    ''' Defaults to 2, the same value the DataConnection setter assigns when the loaded connection
    ''' has no weather settings block.
    ''' </summary>
    Private _provider As Double = 2
    ''' <summary>
    ''' ID of the connection last loaded through the DataConnection setter. The getter passes it to
    ''' each new DataConnection so the rebuilt connection keeps that ID. It stays 0 until a
    ''' connection is loaded.
    ''' </summary>
    Private _id As Double

    'Advanced settings
    Private _ServerSideFirstRows As Double
    ''' <summary>
    ''' These fields, down to _FilterString, have no controls on this form. They change only when a
    ''' connection is loaded or when the Advanced dialog is accepted, and they are written back
    ''' unchanged by the DataConnection getter.
    ''' </summary>
    Private _AddRowNumbers As Boolean
    Private _DoNotRefreshBetween As Boolean
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean
    Private _RemoveLinefeeds As Boolean
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String

    Public Property DataConnection As DP2010.DataServer.DataConnection
        Get
            ' Each read builds a new connection for the active presentation, so the caller gets a
            ' snapshot of the controls and fields at that moment. Later edits on the form do not
            ' reach an object that was returned earlier.
            DataConnection = New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            DataConnection.Type = enumConnectionTypes.DynamicWeatherForecastIO
            With DataConnection.DynamicWeatherForecastIO
                ' The basic values come from the public properties, so they reflect the current
                ' control state. The advanced values below come from the private fields.
                .Provider = Provider
                .APIKey = APIKey
                .Latitude = Latitude
                .Longitude = Longitude
                .IncludeDataCurrently = IncludeDataCurrently
                .IncludeDataHourly = IncludeDataHourly
                .IncludeDataDaily = IncludeDataDaily
                .Language = Language
                ' The member on the connection side is spelled CelciusOrFahrenheit, while the
                ' form's property is CelsiusOrFahrenheit; both carry "C" or "F".
                .CelciusOrFahrenheit = CelsiusOrFahrenheit
                .IconSet = IconSet
                .UseProxy = UseProxy
                .ProxyServer = ProxyServer
                .ProxyPort = ProxyPort
                .ProxyUsername = ProxyUsername
                .ProxyPassword = ProxyPassword
                ' The form has no control for this setting, so the getter writes True whatever
                ' value was loaded.
                .RefreshContinuously = True
                .RefreshRate = RefreshRate
                .ServerSideFirstRows = _ServerSideFirstRows
                .AddRowNumbers = _AddRowNumbers
                .DoNotRefreshBetween = _DoNotRefreshBetween
                .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
                .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
                .RemoveHTML = _RemoveHTML
                .RemoveLineFeeds = _RemoveLinefeeds
                .SortData = _SortData
                .SortColumn1 = _SortColumn1
                .SortColumn2 = _SortColumn2
                .SortColumn3 = _SortColumn3
                .SortAD1 = _SortAD1
                .SortAD2 = _SortAD2
                .SortAD3 = _SortAD3
                .SpecialRowSelection = _SpecialRowSelection
                .RowSelectionStartPosition = _RowSelectionStartPosition
                .RowSelectionNumberOfRows = _RowSelectionNumberOfRows
                .SpecialColumnSelection = _SpecialColumnSelection
                .ColumnSelection = _ColumnSelection
                .ColumnsRightToLeft = _ColumnsRightToLeft
                .FilterData = _FilterData
                .FilterString = _FilterString
            End With
        End Get
        Set(ByVal value As DP2010.DataServer.DataConnection)
            ' The ID is taken even when the weather settings block is Nothing, so the rebuilt
            ' connection keeps its ID in either case.
            _id = value.ID
            ' If the block is Nothing, only Provider gets a default below. The other controls keep
            ' their current values and the advanced fields keep whatever they held before.
            If Not value.DynamicWeatherForecastIO Is Nothing Then
                ' Provider must be set first, because its setter fills the language and icon-set
                ' combo boxes. Language and IconSet further down select from those items. In the
                ' reverse order, IconSet would find no match, and Language would set an index on
                ' an empty list.
                Provider = value.DynamicWeatherForecastIO.Provider
                APIKey = value.DynamicWeatherForecastIO.APIKey
                Latitude = value.DynamicWeatherForecastIO.Latitude
                Longitude = value.DynamicWeatherForecastIO.Longitude
                IncludeDataCurrently = value.DynamicWeatherForecastIO.IncludeDataCurrently
                IncludeDataHourly = value.DynamicWeatherForecastIO.IncludeDataHourly
                IncludeDataDaily = value.DynamicWeatherForecastIO.IncludeDataDaily
                Language = value.DynamicWeatherForecastIO.Language
                CelsiusOrFahrenheit = value.DynamicWeatherForecastIO.CelciusOrFahrenheit
                IconSet = value.DynamicWeatherForecastIO.IconSet
                ' The RefreshRate setter clamps the stored value to the control's range before
                ' showing it.
                RefreshRate = value.DynamicWeatherForecastIO.RefreshRate
                UseProxy = value.DynamicWeatherForecastIO.UseProxy
                ProxyServer = value.DynamicWeatherForecastIO.ProxyServer
                ProxyPort = value.DynamicWeatherForecastIO.ProxyPort
                ProxyUsername = value.DynamicWeatherForecastIO.ProxyUsername
                ProxyPassword = value.DynamicWeatherForecastIO.ProxyPassword
                'Advanced settings
                _ServerSideFirstRows = value.DynamicWeatherForecastIO.ServerSideFirstRows
                _AddRowNumbers = value.DynamicWeatherForecastIO.AddRowNumbers
                _DoNotRefreshBetween = value.DynamicWeatherForecastIO.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.DynamicWeatherForecastIO.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.DynamicWeatherForecastIO.DoNotRefreshBetweenEnd
                _RemoveHTML = value.DynamicWeatherForecastIO.RemoveHTML
                _RemoveLinefeeds = value.DynamicWeatherForecastIO.RemoveLineFeeds
                _SortData = value.DynamicWeatherForecastIO.SortData
                _SortColumn1 = value.DynamicWeatherForecastIO.SortColumn1
                _SortColumn2 = value.DynamicWeatherForecastIO.SortColumn2
                _SortColumn3 = value.DynamicWeatherForecastIO.SortColumn3
                _SortAD1 = value.DynamicWeatherForecastIO.SortAD1
                _SortAD2 = value.DynamicWeatherForecastIO.SortAD2
                _SortAD3 = value.DynamicWeatherForecastIO.SortAD3
                _SpecialRowSelection = value.DynamicWeatherForecastIO.SpecialRowSelection
                _RowSelectionStartPosition = value.DynamicWeatherForecastIO.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.DynamicWeatherForecastIO.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.DynamicWeatherForecastIO.SpecialColumnSelection
                _ColumnSelection = value.DynamicWeatherForecastIO.ColumnSelection
                _ColumnsRightToLeft = value.DynamicWeatherForecastIO.ColumnsRightToLeft
                _FilterData = value.DynamicWeatherForecastIO.FilterData
                _FilterString = value.DynamicWeatherForecastIO.FilterString
            Else
                'Default values
                Provider = 2
            End If

            ' Setting Loaded runs IsValid, so the OK button reflects the API key that was just
            ' loaded, even when the weather block was Nothing.
            Loaded = True
        End Set
    End Property

    ''' <summary>
    ''' Its setter runs the validity check whichever value is assigned.
    ''' </summary>
    Public Property Loaded As Boolean
        Get
            Loaded = _loaded
        End Get
        Set(ByVal value As Boolean)
            _loaded = value
            IsValid()
        End Set
    End Property

    ''' <summary>
    ''' Setting this also enables or disables the OK button, so the flag and the button never
    ''' disagree.
    ''' </summary>
    Property Valid As Boolean
        Get
            Valid = _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
            OK_Button.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The only test is a non-empty API key; latitude, longitude and the other settings are not
    ''' checked. For example, a key of "abc" gives Valid = True and an empty box gives False.
    ''' </summary>
    Private Sub IsValid()
        Dim _ok As Boolean = False
        If APIKey.Length > 0 Then
            _ok = True
        End If
        Valid = _ok
    End Sub

    ''' <summary>
    ''' Joins the two coordinates with a comma using the current culture's number format. For
    ''' example, 52.37 and 4.89 give "52.37,4.89" in a culture that uses a dot for decimals.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Latitude.ToString + "," + Longitude.ToString()
    End Function

    Public Property Provider As Integer
        Get
            Provider = _provider
        End Get
        Set(ByVal value As Integer)
            ' The value is stored first, because the icon-set lookup below reads _provider rather
            ' than the argument.
            _provider = value

            'Languages
            Try
                ' The order of this list must match the Select Case tables in Language: item n
                ' here maps to case n there. For example, item 9 "French" maps to "fr" and item 16
                ' "Norwegian" maps to "nb".
                ComboBoxLanguage.Items.Add("Arabic")
                ComboBoxLanguage.Items.Add("Azerbaijani")
                ComboBoxLanguage.Items.Add("Belarusian")
                ComboBoxLanguage.Items.Add("Bosnian")
                ComboBoxLanguage.Items.Add("Czech")
                ComboBoxLanguage.Items.Add("German")
                ComboBoxLanguage.Items.Add("Greek")
                ComboBoxLanguage.Items.Add("English")
                ComboBoxLanguage.Items.Add("Spanish")
                ComboBoxLanguage.Items.Add("French")
                ComboBoxLanguage.Items.Add("Croatian")
                ComboBoxLanguage.Items.Add("Hungarian")
                ComboBoxLanguage.Items.Add("Indonesian")
                ComboBoxLanguage.Items.Add("Italian")
                ComboBoxLanguage.Items.Add("Icelandic")
                ComboBoxLanguage.Items.Add("Cornish")
                ComboBoxLanguage.Items.Add("Norwegian")
                ComboBoxLanguage.Items.Add("Dutch")
                ComboBoxLanguage.Items.Add("Polish")
                ComboBoxLanguage.Items.Add("Portuguese")
                ComboBoxLanguage.Items.Add("Russian")
                ComboBoxLanguage.Items.Add("Slovak")
                ComboBoxLanguage.Items.Add("Serbian")
                ComboBoxLanguage.Items.Add("Swedish")
                ComboBoxLanguage.Items.Add("Tetum")
                ComboBoxLanguage.Items.Add("Turkish")
                ComboBoxLanguage.Items.Add("Ukrainian")
                ComboBoxLanguage.Items.Add("Igpay Atinlay")
                ComboBoxLanguage.Items.Add("Simplified Chinese")
                ComboBoxLanguage.Items.Add("Traditional Chinese")
                ' Item 7 is "English", so the Language getter returns "en" until Language is set
                ' to something else.
                ComboBoxLanguage.SelectedIndex = 7
            Catch ex As Exception

            End Try

            'Icon sets
            Try
                ' Each subfolder of the folder returned for the current provider is offered as one
                ' icon set.
                Dim _folder As String = WeatherIconsFolder(_provider, Nothing)

                ' When the folder does not exist, the icon-set list is left as it was. IconSet
                ' then returns Nothing if no item is selected.
                If IO.Directory.Exists(_folder) Then
                    'Find sub folders
                    ComboBoxIconSet.Items.Clear()
                    Dim _dirs() As String = IO.Directory.GetDirectories(_folder)
                    For Each _dir As String In _dirs
                        ' Removes the parent folder's path so that only the subfolder name
                        ' remains. With _folder "C:\Icons\" and _dir "C:\Icons\Color", the item is
                        ' "Color". If _folder has no trailing separator, the item keeps a leading
                        ' backslash, as in "\Color".
                        Dim _iconset As String = _dir.Substring(_folder.Length, _dir.Length - _folder.Length)
                        ComboBoxIconSet.Items.Add(_iconset)
                    Next
                    ' Preselects the first set so that IconSet returns a value. A later IconSet
                    ' assignment can replace this choice.
                    If ComboBoxIconSet.Items.Count > 0 Then
                        ComboBoxIconSet.SelectedIndex = 0
                    End If
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property APIKey As String
        Get
            APIKey = TextBoxAPIKey.Text
        End Get
        Set(ByVal value As String)
            TextBoxAPIKey.Text = value
        End Set
    End Property

    Public Property Latitude As Double
        Get
            ' When the text is not numeric, the getter never assigns its result and so returns 0.
            ' IsNumeric and CDbl both follow the current culture, so "52.5" parses only where the
            ' dot is the decimal separator.
            If IsNumeric(TextBoxLatitude.Text) Then
                Latitude = CDbl(TextBoxLatitude.Text)
            End If
        End Get
        Set(ByVal value As Double)
            ' The Double is converted to text by an implicit conversion in the current culture,
            ' which is the same format the getter parses back.
            TextBoxLatitude.Text = value
        End Set
    End Property

    Public Property Longitude As Double
        Get
            ' Behaves like Latitude: text that is not numeric reads as 0.
            If IsNumeric(TextBoxLongitude.Text) Then
                Longitude = CDbl(TextBoxLongitude.Text)
            End If
        End Get
        Set(ByVal value As Double)
            TextBoxLongitude.Text = value
        End Set
    End Property

    Public Property IncludeDataCurrently As Boolean
        Get
            IncludeDataCurrently = CheckBoxIncludeDataCurrently.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxIncludeDataCurrently.Checked = value
        End Set
    End Property

    Public Property IncludeDataHourly As Boolean
        Get
            IncludeDataHourly = CheckBoxIncludeDataHourly.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxIncludeDataHourly.Checked = value
        End Set
    End Property

    Public Property IncludeDataDaily As Boolean
        Get
            IncludeDataDaily = CheckBoxIncludeDataDaily.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxIncludeDataDaily.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the selected list position to a language code. A position of -1, or any index
    ''' without a case, returns Nothing.
    ''' </summary>
    Public Property Language As String
        Get
            Dim _language As String = Nothing
            Select Case ComboBoxLanguage.SelectedIndex
                Case 0
                    _language = "ar"
                Case 1
                    _language = "az"
                Case 2
                    _language = "be"
                Case 3
                    _language = "bs"
                Case 4
                    _language = "cs"
                Case 5
                    _language = "de"
                Case 6
                    _language = "el"
                Case 7
                    _language = "en"
                Case 8
                    _language = "es"
                Case 9
                    _language = "fr"
                Case 10
                    _language = "hr"
                Case 11
                    _language = "hu"
                Case 12
                    _language = "id"
                Case 13
                    _language = "it"
                Case 14
                    _language = "is"
                Case 15
                    _language = "kw"
                Case 16
                    _language = "nb"
                Case 17
                    _language = "nl"
                Case 18
                    _language = "pl"
                Case 19
                    _language = "pt"
                Case 20
                    _language = "ru"
                Case 21
                    _language = "sk"
                Case 22
                    _language = "sr"
                Case 23
                    _language = "sv"
                Case 24
                    _language = "tet"
                Case 25
                    _language = "tr"
                Case 26
                    _language = "uk"
                Case 27
                    _language = "x-pig-latin"
                Case 28
                    _language = "zh"
                Case 29
                    _language = "zh-tw"
            End Select
            Language = _language
        End Get
        Set(ByVal value As String)
            ' A code without a case leaves the current selection unchanged; with the default from
            ' Provider, that is English.
            Select Case value
                Case "ar"
                    ComboBoxLanguage.SelectedIndex = 0
                Case "az"
                    ComboBoxLanguage.SelectedIndex = 1
                Case "be"
                    ComboBoxLanguage.SelectedIndex = 2
                Case "bs"
                    ComboBoxLanguage.SelectedIndex = 3
                Case "cs"
                    ComboBoxLanguage.SelectedIndex = 4
                Case "de"
                    ComboBoxLanguage.SelectedIndex = 5
                Case "el"
                    ComboBoxLanguage.SelectedIndex = 6
                Case "en"
                    ComboBoxLanguage.SelectedIndex = 7
                Case "es"
                    ComboBoxLanguage.SelectedIndex = 8
                Case "fr"
                    ComboBoxLanguage.SelectedIndex = 9
                Case "hr"
                    ComboBoxLanguage.SelectedIndex = 10
                Case "hu"
                    ComboBoxLanguage.SelectedIndex = 11
                Case "id"
                    ComboBoxLanguage.SelectedIndex = 12
                Case "it"
                    ComboBoxLanguage.SelectedIndex = 13
                Case "is"
                    ComboBoxLanguage.SelectedIndex = 14
                Case "kw"
                    ComboBoxLanguage.SelectedIndex = 15
                Case "nb"
                    ComboBoxLanguage.SelectedIndex = 16
                Case "nl"
                    ComboBoxLanguage.SelectedIndex = 17
                Case "pl"
                    ComboBoxLanguage.SelectedIndex = 18
                Case "pt"
                    ComboBoxLanguage.SelectedIndex = 19
                Case "ru"
                    ComboBoxLanguage.SelectedIndex = 20
                Case "sk"
                    ComboBoxLanguage.SelectedIndex = 21
                Case "sr"
                    ComboBoxLanguage.SelectedIndex = 22
                Case "sv"
                    ComboBoxLanguage.SelectedIndex = 23
                Case "tet"
                    ComboBoxLanguage.SelectedIndex = 24
                Case "tr"
                    ComboBoxLanguage.SelectedIndex = 25
                Case "uk"
                    ComboBoxLanguage.SelectedIndex = 26
                Case "x-pig-latin"
                    ComboBoxLanguage.SelectedIndex = 27
                Case "zh"
                    ComboBoxLanguage.SelectedIndex = 28
                Case "zh-tw"
                    ComboBoxLanguage.SelectedIndex = 29
            End Select
        End Set
    End Property

    Public Property CelsiusOrFahrenheit As String
        Get
            ' Any state in which the C option is not checked reads as "F", including the case
            ' where neither option is checked.
            If RadioButtonScaleC.Checked Then
                CelsiusOrFahrenheit = "C"
            Else
                CelsiusOrFahrenheit = "F"
            End If
        End Get
        Set(ByVal value As String)
            ' Only exactly "C" selects Celsius. Any other value, including Nothing, selects
            ' Fahrenheit.
            If value = "C" Then
                RadioButtonScaleC.Checked = True
            Else
                RadioButtonScaleF.Checked = True
            End If
        End Set
    End Property

    Public Property IconSet As String
        Get
            ' SelectedIndex is -1 when the icon folder was missing or had no subfolders, and in
            ' that case the result is Nothing.
            If ComboBoxIconSet.SelectedIndex = -1 Then
                IconSet = Nothing
            Else
                IconSet = ComboBoxIconSet.Items.Item(ComboBoxIconSet.SelectedIndex).ToString
            End If

        End Get
        Set(ByVal value As String)
            ' The comparison ignores case, and the first matching item wins. A name that is not in
            ' the list leaves the current selection, usually the first set chosen by Provider.
            ' Nothing is ignored in the same way.
            If Not value Is Nothing Then
                For i As Integer = 0 To ComboBoxIconSet.Items.Count - 1
                    If ComboBoxIconSet.Items.Item(i).ToString.ToLower = value.ToLower Then
                        ComboBoxIconSet.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property

    Public Property UseProxy As Boolean
        Get
            UseProxy = CheckBoxUseProxy.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxUseProxy.Checked = value
        End Set
    End Property

    Public Property ProxyServer As String
        Get
            ProxyServer = TextBoxProxyServer.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyServer.Text = value
        End Set
    End Property

    Public Property ProxyPort As String
        Get
            ProxyPort = TextBoxProxyPort.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyPort.Text = value
        End Set
    End Property

    Public Property ProxyUsername As String
        Get
            ProxyUsername = TextBoxProxyUsername.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyUsername.Text = value
        End Set
    End Property

    Public Property ProxyPassword As String
        Get
            ProxyPassword = TextBoxProxyPassword.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyPassword.Text = value
        End Set
    End Property

    Public Property RefreshRate As Double
        Get
            ' The control's Decimal value is converted to Double.
            RefreshRate = NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            ' The value is clamped before assignment because NumericUpDown.Value throws for values
            ' outside Minimum..Maximum. For example, with a Maximum of 60, a stored value of 90
            ' becomes 60.
            If value > NumericUpDownRefreshRate.Maximum Then
                value = NumericUpDownRefreshRate.Maximum
            End If
            If value < NumericUpDownRefreshRate.Minimum Then
                value = NumericUpDownRefreshRate.Minimum
            End If
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The settings are copied onto a provider feed object inside a Try block. If any assignment
    ''' throws, the message is shown and the dialog stays open without a result.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            Dim _feed As New DP2010.DataProvider.DynamicWeatherForecastIO(Globals.DataPoint.Application.ActivePresentation, False, Nothing, "")
            _feed.Provider = Provider
            _feed.APIKey = APIKey
            _feed.Latitude = Latitude
            _feed.Longitude = Longitude
            _feed.IncludeDataCurrently = IncludeDataCurrently
            _feed.IncludeDataHourly = IncludeDataHourly
            _feed.IncludeDataDaily = IncludeDataDaily
            _feed.Language = Language
            _feed.CelciusOrFahrenheit = CelsiusOrFahrenheit
            _feed.IconSet = IconSet

            ' The settings stay in the controls and fields, where the DataConnection getter can
            ' read them once the dialog has closed.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' The controls and fields are not reset, so the previous values remain readable after Cancel.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the key check on every edit, so the OK button turns on and off as the API key box gains
    ''' or loses text.
    ''' </summary>
    Private Sub TextBoxURL_TextChanged(sender As Object, e As EventArgs) Handles TextBoxAPIKey.TextChanged
        IsValid()
    End Sub

    ''' <summary>
    ''' Runs the check again after focus leaves the API key box.
    ''' </summary>
    Private Sub TextBoxRSS_Validated(sender As Object, e As EventArgs) Handles TextBoxAPIKey.Validated
        IsValid()
    End Sub

    ''' <summary>
    ''' Sets the window icon and removes both link labels from the tab order. Any failure is ignored
    ''' so that the form still opens.
    ''' </summary>
    Private Sub Twitter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            Me.Icon = My.Resources.ProductIcon
            LinkLabelForecastio.TabStop = False
            LinkLabelLatitudeLongitude.TabStop = False
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' The options dialog receives copies of the fields. The fields change only if that dialog
        ' returns OK, and it is disposed at the end either way.
        Dim _form As New ConnectionOptions
        'Pass values to form
        _form.ServerSideFirstRows = _ServerSideFirstRows
        _form.AddRowNumbers = _AddRowNumbers
        _form.DoNotRefreshBetween = _DoNotRefreshBetween
        _form.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        _form.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        _form.RemoveHTML = _RemoveHTML
        _form.RemoveLineFeeds = _RemoveLinefeeds
        _form.SortData = _SortData

        Try
            Me.Cursor = Cursors.WaitCursor
            ' Sets a fixed three-name column list before the sort-column lookups below, which only
            ' select a saved name already present in a combo's items.
            Dim _columns As New List(Of String)
            _columns.Add("Sequence")
            _columns.Add("Created_At")
            _columns.Add("Text")
            _form.Columns = _columns

            ' A saved sort column that is not among the combo's items is not selected, and that
            ' combo keeps its initial state.
            If Not _SortColumn1 Is Nothing Then
                If _form.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                    _form.ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If
            End If
            If Not _SortColumn2 Is Nothing Then
                If _form.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                    _form.ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
            End If
            If Not _SortColumn3 Is Nothing Then
                If _form.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                    _form.ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If
            End If
            ' "D" selects index 1, and any other non-Nothing value selects index 0. Nothing leaves
            ' the combo's initial selection.
            If Not _SortAD1 Is Nothing Then
                If _SortAD1 = "D" Then
                    _form.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    _form.ComboBoxSortAD1.SelectedIndex = 0
                End If
            End If
            If Not _SortAD2 Is Nothing Then
                If _SortAD2 = "D" Then
                    _form.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    _form.ComboBoxSortAD2.SelectedIndex = 0
                End If
            End If
            If Not _SortAD3 Is Nothing Then
                If _SortAD3 = "D" Then
                    _form.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    _form.ComboBoxSortAD3.SelectedIndex = 0
                End If
            End If

            _form.SpecialRowSelection = _SpecialRowSelection
            _form.RowSelectionStartPosition = _RowSelectionStartPosition
            _form.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            _form.SpecialColumnSelection = _SpecialColumnSelection
            _form.ColumnSelection = _ColumnSelection
            _form.ColumnsRightToLeft = _ColumnsRightToLeft
            _form.Filter = _FilterData
            _form.FilterText = _FilterString

        Catch ex As Exception

        Finally
            ' The cursor is reset even if filling the dialog throws. The exception is discarded,
            ' so the dialog still opens with whatever values were set before the failure.
            Me.Cursor = Cursors.Default
        End Try

        ' Values are copied back only on OK. Cancel or closing the dialog keeps the earlier field
        ' values.
        If _form.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            _ServerSideFirstRows = _form.ServerSideFirstRows
            _AddRowNumbers = _form.AddRowNumbers
            _DoNotRefreshBetween = _form.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = _form.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = _form.DoNotRefreshBetweenEnd
            _RemoveHTML = _form.RemoveHTML
            _RemoveLinefeeds = _form.RemoveLineFeeds
            _SortData = _form.SortData
            _SortColumn1 = _form.SortColumn1
            _SortColumn2 = _form.SortColumn2
            _SortColumn3 = _form.SortColumn3
            _SortAD1 = _form.SortAD1
            _SortAD2 = _form.SortAD2
            _SortAD3 = _form.SortAD3
            _SpecialRowSelection = _form.SpecialRowSelection
            _RowSelectionStartPosition = _form.RowSelectionStartPosition
            _RowSelectionNumberOfRows = _form.RowSelectionNumberOfRows
            _SpecialColumnSelection = _form.SpecialColumnSelection
            _ColumnSelection = _form.ColumnSelection
            _ColumnsRightToLeft = _form.ColumnsRightToLeft
            _FilterData = _form.Filter
            _FilterString = _form.FilterText
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
        ' after its values have been read.
        _form.Dispose()
    End Sub

    Private Sub LinkLabelForecastio_Click(sender As Object, e As EventArgs) Handles LinkLabelForecastio.Click
        Try
            ' Hands the label's text to the shell to open. Any failure, such as text that no
            ' handler can open, is ignored.
            System.Diagnostics.Process.Start(LinkLabelForecastio.Text)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LinkLabelLatitudeLongitude_Click(sender As Object, e As EventArgs) Handles LinkLabelLatitudeLongitude.Click
        Try
            System.Diagnostics.Process.Start(LinkLabelLatitudeLongitude.Text)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each change of the proxy checkbox, whether by the user or by the UseProxy setter, updates
    ''' which proxy fields are editable.
    ''' </summary>
    Private Sub CheckBoxUseProxy_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxUseProxy.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' The four proxy fields are enabled exactly while the proxy checkbox is checked. This runs
    ''' only from CheckedChanged, so assigning UseProxy its current value raises no event, and the
    ''' fields keep their present enabled state.
    ''' </summary>
    Private Sub SetControls()
        TextBoxProxyServer.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPort.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyUsername.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPassword.Enabled = CheckBoxUseProxy.Checked
    End Sub


End Class
