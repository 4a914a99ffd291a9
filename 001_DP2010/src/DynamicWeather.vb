' Edits the settings of a weather data connection: location, temperature scale, icon set, refresh
' rate, proxy details, and a block of advanced row, column, sort and filter options. Most public
' properties read and write form controls directly, so the controls hold the basic settings, while
' the advanced options live only in private fields. Setting DataConnection copies a stored
' connection into the controls and fields, then sets Loaded, which runs IsValid. Reading it builds
' a fresh connection from the current state. The OK button is enabled only while the location text
' is non-empty. The advanced options are edited through a separate ConnectionOptions dialog and
' copied back only when that dialog returns OK.
Imports System.Device.Location
Imports System.IO
Imports System.Net

Public Class DynamicWeather
    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new DataConnection from the current control values and private
            ' fields, so two reads give two distinct objects. RefreshContinuously is always True
            ' here, whatever the loaded connection held.
            Return New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1) With {.Type = enumConnectionTypes.DynamicWeather, .DynamicWeather = New DataProvider.DynamicWeather With {.Provider = Provider, .WeatherLocation = WeatherLocation, .CelciusOrFahrenheit = CelsiusOrFahrenheit, .IconSet = IconSet, .UseProxy = UseProxy, .ProxyServer = ProxyServer, .ProxyPort = ProxyPort, .ProxyUsername = ProxyUsername, .ProxyPassword = ProxyPassword, .RefreshContinuously = True, .RefreshRate = RefreshRate, .ServerSideFirstRows = _ServerSideFirstRows, .AddRowNumbers = _AddRowNumbers, .DoNotRefreshBetween = _DoNotRefreshBetween, .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin, .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd, .RemoveHTML = _RemoveHTML, .RemoveLineFeeds = _RemoveLinefeeds, .SortData = _SortData, .SortColumn1 = _SortColumn1, .SortColumn2 = _SortColumn2, .SortColumn3 = _SortColumn3, .SortAD1 = _SortAD1, .SortAD2 = _SortAD2, .SortAD3 = _SortAD3, .SpecialRowSelection = _SpecialRowSelection, .RowSelectionStartPosition = _RowSelectionStartPosition, .RowSelectionNumberOfRows = _RowSelectionNumberOfRows, .SpecialColumnSelection = _SpecialColumnSelection, .ColumnSelection = _ColumnSelection, .ColumnsRightToLeft = _ColumnsRightToLeft, .FilterData = _FilterData, .FilterString = _FilterString}}
        End Get
        Set(ByVal value As DataServer.DataConnection)
            ' The ID is copied before the null check, so a connection without weather settings
            ' still keeps its identity for the next read.
            _id = value.ID

            If Not value.DynamicWeather Is Nothing Then
                ' Provider must be set before IconSet, because the Provider setter clears and
                ' refills the icon set list, and the IconSet setter can only select an entry that
                ' is already in that list.
                Provider = value.DynamicWeather.Provider
                WeatherLocation = value.DynamicWeather.WeatherLocation
                CelsiusOrFahrenheit = value.DynamicWeather.CelciusOrFahrenheit
                IconSet = value.DynamicWeather.IconSet
                ' The RefreshRate setter clamps the value to the numeric control's range, so an
                ' out-of-range stored rate is silently adjusted.
                RefreshRate = value.DynamicWeather.RefreshRate
                UseProxy = value.DynamicWeather.UseProxy
                ProxyServer = value.DynamicWeather.ProxyServer
                ProxyPort = value.DynamicWeather.ProxyPort
                ProxyUsername = value.DynamicWeather.ProxyUsername
                ProxyPassword = value.DynamicWeather.ProxyPassword

                ' These settings have no controls on this form; they are held in fields so they
                ' survive the round trip and can be edited through ButtonAdvanced.
                _ServerSideFirstRows = value.DynamicWeather.ServerSideFirstRows
                _AddRowNumbers = value.DynamicWeather.AddRowNumbers
                _DoNotRefreshBetween = value.DynamicWeather.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.DynamicWeather.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.DynamicWeather.DoNotRefreshBetweenEnd
                _RemoveHTML = value.DynamicWeather.RemoveHTML
                _RemoveLinefeeds = value.DynamicWeather.RemoveLineFeeds
                _SortData = value.DynamicWeather.SortData
                _SortColumn1 = value.DynamicWeather.SortColumn1
                _SortColumn2 = value.DynamicWeather.SortColumn2
                _SortColumn3 = value.DynamicWeather.SortColumn3
                _SortAD1 = value.DynamicWeather.SortAD1
                _SortAD2 = value.DynamicWeather.SortAD2
                _SortAD3 = value.DynamicWeather.SortAD3
                _SpecialRowSelection = value.DynamicWeather.SpecialRowSelection
                _RowSelectionStartPosition = value.DynamicWeather.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.DynamicWeather.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.DynamicWeather.SpecialColumnSelection
                _ColumnSelection = value.DynamicWeather.ColumnSelection
                _ColumnsRightToLeft = value.DynamicWeather.ColumnsRightToLeft
                _FilterData = value.DynamicWeather.FilterData
                _FilterString = value.DynamicWeather.FilterString

            Else
                ' With no weather settings, only the provider is reset (which refills the icon
                ' list); every other control keeps whatever value it already had.
                Provider = 1
            End If

            ' Setting Loaded runs IsValid, so the OK button matches the loaded location as soon as
            ' loading finishes.
            Loaded = True
        End Set
    End Property
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Assigning any value, even False, re-evaluates validity and updates the OK button.
    ''' </summary>
    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal value As Boolean)
            _loaded = value
            IsValid()
        End Set

    End Property

    Private _valid As Boolean = False
    ''' <summary>
    ''' The OK button's Enabled state always follows this flag, because the setter assigns both
    ''' together.
    ''' </summary>
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
            OK_Button.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The location counts as valid when it has at least one character, so a single space (length
    ''' 1) still enables OK.
    ''' </summary>
    Private Sub IsValid()
        Dim l_valid As Boolean = False
        If WeatherLocation.Length > 0 Then
            l_valid = True
        End If
        Valid = l_valid
    End Sub

    ''' <summary>
    ''' The dialog's text form is the location itself.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return WeatherLocation
    End Function

    Private _separator As String = ControlChars.Tab

    ''' <summary>
    ''' The field starts at 1, the same default used when a connection carries no weather settings;
    ''' the Integer property converts it on read.
    ''' </summary>
    Private _provider As Double = 1
    Public Property Provider() As Integer
        Get
            Return _provider
        End Get
        Set(ByVal value As Integer)
            _provider = value
            ' The icon sets are the subfolders of the provider's icons folder. The first one is
            ' selected so that IconSet is not Nothing whenever at least one folder exists. Any
            ' exception is swallowed, which leaves the list as far as it had been filled.
            Try
                Dim IconsFolder As String = WeatherIconsFolder(_provider, Nothing)
                If Directory.Exists(IconsFolder) Then
                    ComboBoxIconSet.Items.Clear()
                    For Each Folder As String In Directory.GetDirectories(IconsFolder)
                        ' The name is the part of the path after the IconsFolder prefix. For
                        ' example, with IconsFolder "C:\Icons\" (9 characters), the subfolder
                        ' "C:\Icons\Flat" gives Substring(9, 4) = "Flat". Without a trailing
                        ' separator on IconsFolder, the name would begin with "\".
                        Dim Name As String = Folder.Substring(IconsFolder.Length, Folder.Length - IconsFolder.Length)
                        ComboBoxIconSet.Items.Add(Name)
                    Next
                    If ComboBoxIconSet.Items.Count > 0 Then
                        ComboBoxIconSet.SelectedIndex = 0
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Writing the text fires TextChanged, which reruns IsValid.
    ''' </summary>
    Public Property WeatherLocation() As String
        Get
            Return TextBoxLocation.Text
        End Get
        Set(value As String)
            TextBoxLocation.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The scale is encoded as "C" or "F". Reading returns "F" whenever the C button is unchecked,
    ''' and writing any value other than exactly "C", Nothing included, selects F.
    ''' </summary>
    Public Property CelsiusOrFahrenheit() As String
        Get
            If RadioButtonScaleC.Checked Then
                Return "C"
            Else
                Return "F"
            End If
        End Get
        Set(value As String)
            If value = "C" Then
                RadioButtonScaleC.Checked = True
            Else
                RadioButtonScaleF.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading returns Nothing when no item is selected. Writing matches case-insensitively, and
    ''' the first match wins; an unknown name or Nothing leaves the current selection unchanged.
    ''' </summary>
    Public Property IconSet() As String
        Get
            If ComboBoxIconSet.SelectedIndex = -1 Then
                Return Nothing
            Else
                Return ComboBoxIconSet.Items(ComboBoxIconSet.SelectedIndex).ToString
            End If
        End Get
        Set(ByVal value As String)
            If Not value Is Nothing Then
                For Index = 0 To ComboBoxIconSet.Items.Count - 1
                    If ComboBoxIconSet.Items(Index).ToString.ToLower = value.ToLower Then
                        ComboBoxIconSet.SelectedIndex = Index
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing Checked fires CheckedChanged, which runs SetControls to enable or disable the proxy
    ''' fields.
    ''' </summary>
    Public Property UseProxy() As Boolean
        Get
            Return CheckBoxUseProxy.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxUseProxy.Checked = value
        End Set
    End Property

    Public Property ProxyServer() As String
        Get
            Return TextBoxProxyServer.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyServer.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The port is kept as free text; this form does no numeric check on it.
    ''' </summary>
    Public Property ProxyPort() As String
        Get
            Return TextBoxProxyPort.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyPort.Text = value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return TextBoxProxyUsername.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyUsername.Text = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return TextBoxProxyPassword.Text
        End Get
        Set(ByVal value As String)
            TextBoxProxyPassword.Text = value
        End Set
    End Property

    ''' <summary>
    ''' NumericUpDown throws if Value is outside Minimum..Maximum, so the setter clamps first. For
    ''' example, with a maximum of 60, setting 90 stores 60.
    ''' </summary>
    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            If value > NumericUpDownRefreshRate.Maximum Then value = NumericUpDownRefreshRate.Maximum
            If value < NumericUpDownRefreshRate.Minimum Then value = NumericUpDownRefreshRate.Minimum
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Waits up to three seconds for a position. If a known position is found, the coordinates are
    ''' logged and a place lookup for them is downloaded as XML into a DataSet; any exception is
    ''' logged as a warning.
    ''' </summary>
    Function GetCurrentLocation() As String
        Try

            Dim watcher As New GeoCoordinateWatcher()
            ' If starting the watcher fails or times out, Location is unknown and the web request
            ' below is skipped.
            watcher.TryStart(False, TimeSpan.FromMilliseconds(3000))
            Dim coord As GeoCoordinate = watcher.Position.Location
            watcher.Dispose()
            If coord.IsUnknown <> True Then
                LogMessageToFile(String.Format("Lat: {0}, Long: {1}", coord.Latitude, coord.Longitude))
                Dim client As WebClient = New WebClient()
                ' These ServicePointManager settings are process-wide, so they also apply to every
                ' later request made in this process.
                System.Net.ServicePointManager.Expect100Continue = True
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                ' If the default proxy cannot be read, the error is ignored and the request goes
                ' out with the client's own defaults.
                Try
                    client.Proxy = WebProxy.GetDefaultProxy()
                    client.Credentials = WebProxy.GetDefaultProxy().Credentials
                Catch
                End Try
                ' The coordinates use the invariant culture so the decimal mark is always '.';
                ' under a locale that writes 52,37, the latitude is still sent as 52.37. The two
                ' values are joined by an URL-encoded comma.
                Dim reqstring As String = "https://query.yahooapis.com/v1/public/yql?q=SELECT%20*%20FROM%20geo.places%20WHERE%20text%3D%22(" & coord.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & "%2C" & coord.Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")%22&format=xml&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys"
                Dim baos As Byte() = client.DownloadData(reqstring)
                Dim stream As MemoryStream = New MemoryStream(baos)
                Dim dataSet As System.Data.DataSet = New System.Data.DataSet()
                dataSet.ReadXml(stream)
            End If
        Catch ex As Exception
            LogMessageToFile("Warning: Unable to get current location: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' If building the provider throws, a message box is shown and the dialog stays open, with
    ''' DialogResult not set.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            Dim ConnectionDataProvider = New DataProvider.DynamicWeather(Globals.DataPoint.Application.ActivePresentation, False, Nothing, "")
            ConnectionDataProvider.Provider = Provider
            ConnectionDataProvider.WeatherLocation = WeatherLocation
            ConnectionDataProvider.CelciusOrFahrenheit = CelsiusOrFahrenheit
            ConnectionDataProvider.IconSet = IconSet
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' Closes without touching any setting, so the fields and controls keep their current values.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    ''' <summary>
    ''' Both typing and validation rerun IsValid, so the OK button tracks the location text as it
    ''' changes.
    ''' </summary>
    Private Sub TextBoxURL_TextChanged(sender As Object, e As EventArgs) Handles TextBoxLocation.TextChanged
        IsValid()
    End Sub

    Private Sub TextBoxRSS_Validated(sender As Object, e As EventArgs) Handles TextBoxLocation.Validated
        IsValid()
    End Sub

    ''' <summary>
    ''' If the icon resource fails to load, the error is ignored and the form opens with its default
    ''' icon.
    ''' </summary>
    Private Sub Twitter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Icon = My.Resources.ProductIcon
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Written only by the DataConnection setter, and passed back unchanged when DataConnection is
    ''' read.
    ''' </summary>
    Private _id As Double
    Private _ServerSideFirstRows As Double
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

    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' The options dialog is seeded with the current advanced values. It is shown modally, its
        ' results are copied back only on OK, and it is disposed in every case.
        Dim ConnectionOptions As ConnectionOptions = New ConnectionOptions With {.ServerSideFirstRows = _ServerSideFirstRows, .AddRowNumbers = _AddRowNumbers, .DoNotRefreshBetween = _DoNotRefreshBetween, .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin, .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd, .RemoveHTML = _RemoveHTML, .RemoveLineFeeds = _RemoveLinefeeds, .SortData = _SortData}

        Try
            Me.Cursor = Cursors.WaitCursor

            ' The column list is assigned before the sort combos are checked. A stored sort column
            ' that is not among a combo's items is silently left unselected.
            Dim Columns = New List(Of String)
            Columns.Add("Sequence")
            Columns.Add("Created_At")
            Columns.Add("Text")
            ConnectionOptions.Columns = Columns

            If Not _SortColumn1 Is Nothing Then
                If ConnectionOptions.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                    ConnectionOptions.ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If
            End If


            If Not _SortColumn2 Is Nothing Then
                If ConnectionOptions.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                    ConnectionOptions.ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
            End If


            If Not _SortColumn3 Is Nothing Then
                If ConnectionOptions.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                    ConnectionOptions.ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If
            End If


            ' A direction of "D" maps to index 1 and any other non-null value to index 0; Nothing
            ' leaves the combo as the options dialog set it.
            If Not _SortAD1 Is Nothing Then
                If _SortAD1 = "D" Then
                    ConnectionOptions.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    ConnectionOptions.ComboBoxSortAD1.SelectedIndex = 0
                End If
            End If

            If Not _SortAD2 Is Nothing Then
                If _SortAD2 = "D" Then
                    ConnectionOptions.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    ConnectionOptions.ComboBoxSortAD2.SelectedIndex = 0
                End If
            End If

            If Not _SortAD3 Is Nothing Then
                If _SortAD3 = "D" Then
                    ConnectionOptions.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    ConnectionOptions.ComboBoxSortAD3.SelectedIndex = 0
                End If
            End If

            ' If an earlier step in this Try throws, these assignments are skipped and the
            ' exception is swallowed, so the options dialog opens with its own defaults for these
            ' settings.
            ConnectionOptions.SpecialRowSelection = _SpecialRowSelection
            ConnectionOptions.RowSelectionStartPosition = _RowSelectionStartPosition
            ConnectionOptions.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            ConnectionOptions.SpecialColumnSelection = _SpecialColumnSelection
            ConnectionOptions.ColumnSelection = _ColumnSelection
            ConnectionOptions.ColumnsRightToLeft = _ColumnsRightToLeft
            ConnectionOptions.Filter = _FilterData
            ConnectionOptions.FilterText = _FilterString

        Catch ex As Exception
        Finally
            ' Resetting the cursor in Finally means a failure while seeding the dialog cannot
            ' leave the wait cursor on.
            Me.Cursor = Cursors.Default
        End Try

        ' Only OK copies values back; cancelling keeps the previous advanced settings unchanged.
        If ConnectionOptions.ShowDialog() = Windows.Forms.DialogResult.OK Then
            _ServerSideFirstRows = ConnectionOptions.ServerSideFirstRows
            _AddRowNumbers = ConnectionOptions.AddRowNumbers
            _DoNotRefreshBetween = ConnectionOptions.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = ConnectionOptions.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = ConnectionOptions.DoNotRefreshBetweenEnd
            _RemoveHTML = ConnectionOptions.RemoveHTML
            _RemoveLinefeeds = ConnectionOptions.RemoveLineFeeds
            _SortData = ConnectionOptions.SortData
            _SortColumn1 = ConnectionOptions.SortColumn1
            _SortColumn2 = ConnectionOptions.SortColumn2
            _SortColumn3 = ConnectionOptions.SortColumn3
            _SortAD1 = ConnectionOptions.SortAD1
            _SortAD2 = ConnectionOptions.SortAD2
            _SortAD3 = ConnectionOptions.SortAD3
            _SpecialRowSelection = ConnectionOptions.SpecialRowSelection
            _RowSelectionStartPosition = ConnectionOptions.RowSelectionStartPosition
            _RowSelectionNumberOfRows = ConnectionOptions.RowSelectionNumberOfRows
            _SpecialColumnSelection = ConnectionOptions.SpecialColumnSelection
            _ColumnSelection = ConnectionOptions.ColumnSelection
            _ColumnsRightToLeft = ConnectionOptions.ColumnsRightToLeft
            _FilterData = ConnectionOptions.Filter
            _FilterString = ConnectionOptions.FilterText

        End If
        ' Disposed only after all results have been read from it.
        ConnectionOptions.Dispose()

    End Sub

    Private Sub CheckBoxUseProxy_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxUseProxy.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' Runs only from CheckedChanged, so assigning Checked the value it already has does not
    ''' refresh these Enabled states.
    ''' </summary>
    Private Sub SetControls()
        TextBoxProxyServer.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPort.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyUsername.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPassword.Enabled = CheckBoxUseProxy.Checked
    End Sub
End Class
