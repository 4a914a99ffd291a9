' Edits the settings of a news-feed data connection in a dialog. The feed address, image options,
' refresh rate and proxy details live directly in the form's controls, while the advanced options
' live in private fields that have no controls on this form. The DataConnection setter loads a
' saved connection into those controls and fields and then sets Loaded, which refreshes the proxy
' boxes and the OK button; the getter builds a fresh connection from the same sources. The
' Advanced button hands the fields to a ConnectionOptions dialog, along with a preview table
' fetched from the feed, and copies them back only when that dialog returns OK. The OK button is
' enabled only while the feed address is non-empty.
Imports DP2010.XMLMaster

Public Class DynamicNews

    ''' <summary>
    ''' Set through the Loaded property, whose setter also refreshes the proxy controls and
    ''' re-checks validity, so assign the property rather than this field.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Backing field for Valid; the Valid setter keeps it in step with the OK button's Enabled
    ''' state.
    ''' </summary>
    Private _valid As Boolean = False
    Private _separator As String = vbTab
    ''' <summary>
    ''' Connection ID copied from a loaded DataConnection and passed back unchanged when the getter
    ''' builds a new one; it stays 0 if no connection was ever assigned.
    ''' </summary>
    Private _id As Double
    ' advanced options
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
    ''' <summary>
    ''' Sort direction per sort level: "D" selects the second entry of the matching combo box in the
    ''' advanced dialog, and any other non-null value selects the first.
    ''' </summary>
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _Randomize As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String

    ''' <summary>
    ''' InitializeComponent must run before anything touches the controls. The Load handler is
    ''' attached here because Twitter_Load has no Handles clause.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Load, AddressOf Twitter_Load
    End Sub

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection object, so changes made to the returned object
            ' never flow back into this form. RefreshContinuously is always True here, whatever
            ' the loaded connection held; every other option comes from the controls or the
            ' advanced fields.
            Return New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", DataServer.enumConnectionLevel.Query, Nothing) With { _
                       .Type = DataServer.enumConnectionTypes.DynamicNews, _
                               .DynamicNews = New DataProvider.DynamicNews With { _
                       .RSSFeed = Me.RSSFeed, _
                       .UseArticlesWithPicturesOnly = Me.UseArticlesWithPicturesOnly, _
                       .RemoveUnexistingImages = Me.RemoveUnexistingImages, _
                       .LimitRows = Me.LimitRows, _
                       .MaximumNumberOfRows = Me.MaximumNumberOfRows, _
                       .DownloadImagesLocally = Me.DownloadImagesLocally, _
                        .UseProxy = Me.UseProxy, _
                        .ProxyServer = Me.ProxyServer, _
                        .ProxyPort = Me.ProxyPort, _
                        .ProxyUsername = Me.ProxyUsername, _
                        .ProxyPassword = Me.ProxyPassword, _
                       .RefreshContinuously = True, _
                       .RefreshRate = Me.RefreshRate, _
                       .ServerSideFirstRows = _ServerSideFirstRows, _
                        .AddRowNumbers = _AddRowNumbers, _
                        .DoNotRefreshBetween = _DoNotRefreshBetween, _
                        .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin, _
                        .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd, _
                        .RemoveHTML = _RemoveHTML, _
                        .RemoveLineFeeds = _RemoveLinefeeds, _
                        .SortData = _SortData, _
                        .SortColumn1 = _SortColumn1, _
                       .SortColumn2 = _SortColumn2, _
                       .SortColumn3 = _SortColumn3, _
                       .SortAD1 = _SortAD1, _
                       .SortAD2 = _SortAD2, _
                       .SortAD3 = _SortAD3, _
                       .SpecialRowSelection = _SpecialRowSelection, _
                       .RowSelectionStartPosition = _RowSelectionStartPosition, _
                       .RowSelectionNumberOfRows = _RowSelectionNumberOfRows, _
                       .SpecialColumnSelection = _SpecialColumnSelection, _
                       .ColumnSelection = _ColumnSelection, _
                       .ColumnsRightToLeft = _ColumnsRightToLeft, _
                       .Randomize = _Randomize, _
                       .FilterData = _FilterData, _
                       .FilterString = _FilterString}}
        End Get
        Set(ByVal value As DataServer.DataConnection)
            ' The ID is copied even when the connection carries no news settings.
            _id = value.ID
            ' When DynamicNews is Nothing, the controls and advanced fields keep their current
            ' values, but Loaded is still set below.
            If Not value.DynamicNews Is Nothing Then
                ' Writing RSSFeed changes the text box, which raises TextChanged and so runs
                ' IsValid during loading as well.
                Me.RSSFeed = value.DynamicNews.RSSFeed
                Me.UseArticlesWithPicturesOnly = value.DynamicNews.UseArticlesWithPicturesOnly
                Me.RemoveUnexistingImages = value.DynamicNews.RemoveUnexistingImages
                Me.LimitRows = value.DynamicNews.LimitRows
                Me.MaximumNumberOfRows = value.DynamicNews.MaximumNumberOfRows
                Me.DownloadImagesLocally = value.DynamicNews.DownloadImagesLocally
                Me.RefreshRate = value.DynamicNews.RefreshRate
                Me.UseProxy = value.DynamicNews.UseProxy
                Me.ProxyServer = value.DynamicNews.ProxyServer
                Me.ProxyPort = value.DynamicNews.ProxyPort
                Me.ProxyUsername = value.DynamicNews.ProxyUsername
                Me.ProxyPassword = value.DynamicNews.ProxyPassword
                _ServerSideFirstRows = value.DynamicNews.ServerSideFirstRows
                _AddRowNumbers = value.DynamicNews.AddRowNumbers
                _DoNotRefreshBetween = value.DynamicNews.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.DynamicNews.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.DynamicNews.DoNotRefreshBetweenEnd
                _RemoveHTML = value.DynamicNews.RemoveHTML
                _RemoveLinefeeds = value.DynamicNews.RemoveLineFeeds
                _SortData = value.DynamicNews.SortData
                _SortColumn1 = value.DynamicNews.SortColumn1
                _SortColumn2 = value.DynamicNews.SortColumn2
                _SortColumn3 = value.DynamicNews.SortColumn3
                _SortAD1 = value.DynamicNews.SortAD1
                _SortAD2 = value.DynamicNews.SortAD2
                _SortAD3 = value.DynamicNews.SortAD3
                _SpecialRowSelection = value.DynamicNews.SpecialRowSelection
                _RowSelectionStartPosition = value.DynamicNews.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.DynamicNews.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.DynamicNews.SpecialColumnSelection
                _ColumnSelection = value.DynamicNews.ColumnSelection
                _ColumnsRightToLeft = value.DynamicNews.ColumnsRightToLeft
                _Randomize = value.DynamicNews.Randomize
                _FilterData = value.DynamicNews.FilterData
                _FilterString = value.DynamicNews.FilterString
            End If
            ' Set last so that SetControls and IsValid, run by the Loaded setter, see the values
            ' just loaded rather than the previous ones.
            Me.Loaded = True
        End Set
    End Property

    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal value As Boolean)
            _loaded = value
            ' Proxy boxes are enabled or disabled first, then validity is recomputed, which in
            ' turn sets the OK button's state.
            SetControls()
            IsValid()
        End Set
    End Property

#Region "DynamicNews specific properties"
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
            ' The OK button's Enabled state mirrors this value, so the user can confirm only a
            ' valid connection.
            Me.OK_Button.Enabled = value
        End Set
    End Property

    Private Sub IsValid()
        Dim _isValid As Boolean = False

        ' Only length is checked: a feed address of " " has length 1 and counts as valid, while an
        ' empty text box disables OK.
        If Me.RSSFeed.Length > 0 Then
            _isValid = True
        End If

        Me.Valid = _isValid
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the feed address as the display text for this form.
        Return Me.RSSFeed
    End Function

    Public Property RSSFeed() As String
        Get
            ' These properties read and write the controls directly with no separate backing
            ' field, so each value is whatever the control currently shows, including unsaved
            ' edits.
            Return Me.TextBoxRSSURL.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxRSSURL.Text = value
        End Set
    End Property

    Public Property UseProxy() As Boolean
        Get
            Return Me.CheckBoxUseProxy.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxUseProxy.Checked = value
        End Set
    End Property

    Public Property ProxyServer() As String
        Get
            Return Me.TextBoxProxyServer.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxProxyServer.Text = value
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            Return Me.TextBoxProxyPort.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxProxyPort.Text = value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return Me.TextBoxProxyUsername.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxProxyUsername.Text = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return Me.TextBoxProxyPassword.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxProxyPassword.Text = value
        End Set
    End Property

    Public Property UseArticlesWithPicturesOnly() As Boolean
        Get
            Return Me.CheckBoxUseWithPicturesOnly.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxUseWithPicturesOnly.Checked = value
        End Set
    End Property

    Public Property RemoveUnexistingImages() As Boolean
        Get
            Return Me.CheckBoxRemoveUnexistPictures.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxRemoveUnexistPictures.Checked = value
        End Set
    End Property

    Public Property LimitRows() As Boolean
        Get
            Return Me.CheckBoxDownloadImagesLocally.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxDownloadImagesLocally.Checked = value
        End Set
    End Property

    Public Property MaximumNumberOfRows() As Integer
        Get
            Return 99999999
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property DownloadImagesLocally() As Boolean
        Get
            Return Me.CheckBoxDownloadImagesLocally.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxDownloadImagesLocally.Checked = value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return Me.NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            ' Clamping keeps the assignment inside the control's range, because
            ' NumericUpDown.Value throws ArgumentOutOfRangeException outside Minimum..Maximum. If
            ' Maximum were 60, a stored value of 120 would be set as 60.
            If (value > Me.NumericUpDownRefreshRate.Maximum) Then value = Me.NumericUpDownRefreshRate.Maximum
            If (value < Me.NumericUpDownRefreshRate.Minimum) Then value = Me.NumericUpDownRefreshRate.Minimum
            Me.NumericUpDownRefreshRate.Value = value
        End Set
    End Property

#End Region

#Region "ConnectionForm"

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Any exception raised before Close is shown in a message box, and the form stays open
        ' with no DialogResult set.
        Try
            Dim dnd = New DataProvider.DynamicNews(Globals.DataPoint.Application.ActivePresentation)
            dnd.RSSFeed = Me.RSSFeed
            dnd.UseArticlesWithPicturesOnly = Me.UseArticlesWithPicturesOnly
            dnd.RemoveUnexistingImages = Me.RemoveUnexistingImages
            dnd.LimitRows = Me.LimitRows
            dnd.MaximumNumberOfRows = Me.MaximumNumberOfRows
            dnd.DownloadImagesLocally = Me.DownloadImagesLocally

            ' Setting DialogResult before Close makes ShowDialog return OK to the caller, which
            ' can then read DataConnection.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch exception As Exception
            MsgBox(exception.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' The caller sees Cancel and should ignore the form's values.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TextBoxURL_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxRSSURL.TextChanged
        ' Re-checks validity on every edit, so the OK button reacts as the user types.
        IsValid()
    End Sub

    Private Sub TextBoxRSS_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxRSSURL.Validated
        ' Runs the same check again when focus leaves the text box.
        IsValid()
    End Sub

#End Region

#Region "Advanced Settings"

    ' advanced options

    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click

        ' Flow: copy the advanced fields into a ConnectionOptions dialog, fetch a preview table
        ' from the current feed address, restore the saved sort choices, show the dialog, and copy
        ' every option back only if it returns OK.
        Dim advancedsettings As ConnectionOptions = Nothing
        advancedsettings = New ConnectionOptions()

        'set advanced settings
        advancedsettings.ServerSideFirstRows = _ServerSideFirstRows
        advancedsettings.AddRowNumbers = _AddRowNumbers
        advancedsettings.DoNotRefreshBetween = _DoNotRefreshBetween
        advancedsettings.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        advancedsettings.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        advancedsettings.RemoveHTML = _RemoveHTML
        advancedsettings.RemoveLineFeeds = _RemoveLinefeeds
        advancedsettings.SortData = _SortData
        Try
            ' A wait cursor is shown during the preview fetch; the Finally block restores the
            ' default cursor even when setup fails.
            Cursor = Cursors.WaitCursor


            '  read X rows/columns data
            Dim temptabledt As DataTable
            ' A fixed column list is handed to the dialog whatever the feed returns.
            Dim columns = New List(Of String)
            columns.Add("Sequence")
            columns.Add("Created_At")
            columns.Add("Text")
            advancedsettings.Columns = columns
            advancedsettings.SpecialRowSelection = _SpecialRowSelection
            advancedsettings.RowSelectionStartPosition = _RowSelectionStartPosition
            advancedsettings.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            advancedsettings.SpecialColumnSelection = _SpecialColumnSelection
            advancedsettings.ColumnSelection = _ColumnSelection
            advancedsettings.ColumnsRightToLeft = _ColumnsRightToLeft
            advancedsettings.RandomizeRows = _Randomize
            advancedsettings.Filter = _FilterData
            advancedsettings.FilterText = _FilterString

            ' The preview provider is bound to the active presentation, like the connection built
            ' by the DataConnection getter.
            Dim dnd = New DataProvider.DynamicNews(Globals.DataPoint.Application.ActivePresentation, True)
            dnd.RSSFeed = Me.RSSFeed
            ' The preview fetch gets only the feed address. If it fails, the dialog still opens
            ' with the saved options and sort directions, and no columns from the feed.
            Try
                temptabledt = dnd.GetData()
            Catch
            End Try

            advancedsettings.DataTable = temptabledt
            ' A saved sort column is selected only when the combo box already lists it; otherwise
            ' the combo is left as it is. The same check repeats for levels 2 and 3.
            If Not _SortColumn1 Is Nothing AndAlso advancedsettings.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                advancedsettings.ComboBoxSortColumn1.SelectedItem = _SortColumn1
            End If
            If Not _SortColumn2 Is Nothing AndAlso advancedsettings.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                advancedsettings.ComboBoxSortColumn2.SelectedItem = _SortColumn2
            End If
            If Not _SortColumn3 Is Nothing AndAlso advancedsettings.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                advancedsettings.ComboBoxSortColumn3.SelectedItem = _SortColumn3
            End If
            If Not _SortAD1 Is Nothing Then
                ' For example, a saved "D" selects index 1, a saved "A" or any other text selects
                ' index 0, and Nothing leaves the combo untouched.
                If _SortAD1 = "D" Then
                    advancedsettings.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    advancedsettings.ComboBoxSortAD1.SelectedIndex = 0
                End If
            End If
            If Not _SortAD2 Is Nothing Then
                If _SortAD2 = "D" Then
                    advancedsettings.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    advancedsettings.ComboBoxSortAD2.SelectedIndex = 0
                End If
            End If
            If Not _SortAD3 Is Nothing Then
                If _SortAD3 = "D" Then
                    advancedsettings.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    advancedsettings.ComboBoxSortAD3.SelectedIndex = 0
                End If
            End If


        Catch ex As Exception
        Finally
            Cursor = Cursors.Default
        End Try

        ' ShowDialog sits outside the Try, so the dialog still opens when preparation threw
        ' part-way; Cancel leaves every advanced field unchanged.
        If (advancedsettings.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            'set advanced settings
            _AddRowNumbers = advancedsettings.AddRowNumbers
            _ServerSideFirstRows = advancedsettings.ServerSideFirstRows
            _DoNotRefreshBetween = advancedsettings.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = advancedsettings.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = advancedsettings.DoNotRefreshBetweenEnd
            _RemoveHTML = advancedsettings.RemoveHTML
            _RemoveLinefeeds = advancedsettings.RemoveLineFeeds
            _SortData = advancedsettings.SortData
            ' Sort columns and directions are read back from the dialog's properties, so they are
            ' stored in the form that the DataConnection getter passes on.
            _SortColumn1 = advancedsettings.SortColumn1
            _SortColumn2 = advancedsettings.SortColumn2
            _SortColumn3 = advancedsettings.SortColumn3
            _SortAD1 = advancedsettings.SortAD1
            _SortAD2 = advancedsettings.SortAD2
            _SortAD3 = advancedsettings.SortAD3
            _SpecialRowSelection = advancedsettings.SpecialRowSelection
            _RowSelectionStartPosition = advancedsettings.RowSelectionStartPosition
            _RowSelectionNumberOfRows = advancedsettings.RowSelectionNumberOfRows
            _SpecialColumnSelection = advancedsettings.SpecialColumnSelection
            _ColumnSelection = advancedsettings.ColumnSelection
            _ColumnsRightToLeft = advancedsettings.ColumnsRightToLeft
            _Randomize = advancedsettings.RandomizeRows
            _FilterData = advancedsettings.Filter
            _FilterString = advancedsettings.FilterText
        End If
        ' Forms shown with ShowDialog are not disposed on close, so the dialog is released
        ' explicitly here.
        advancedsettings.Dispose()

    End Sub

#End Region

#Region "Controls"

    Private Sub CheckBoxLimitMaxRows_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxDownloadImagesLocally.CheckStateChanged
        ' Re-runs SetControls so the control states follow the checkbox.
        SetControls()
    End Sub

    Private Sub CheckBoxUseProxy_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxUseProxy.CheckStateChanged
        ' Ticking or clearing the proxy checkbox enables or disables the four proxy boxes at once.
        SetControls()
    End Sub

    ''' <summary>
    ''' The four proxy boxes are enabled only while UseProxy is checked; their text is kept either
    ''' way, so turning the proxy off does not clear saved details.
    ''' </summary>
    Private Sub SetControls()
        Me.TextBoxProxyServer.Enabled = Me.CheckBoxUseProxy.Checked
        Me.TextBoxProxyPort.Enabled = Me.CheckBoxUseProxy.Checked
        Me.TextBoxProxyUsername.Enabled = Me.CheckBoxUseProxy.Checked
        Me.TextBoxProxyPassword.Enabled = Me.CheckBoxUseProxy.Checked
    End Sub

#End Region

    Private Sub Twitter_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' Sets the form's window icon from the project resources when the form loads.
        Icon = My.Resources.ProductIcon
    End Sub
End Class
