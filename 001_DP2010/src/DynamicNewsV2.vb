' Edits the settings of a news-feed data connection in a dialog. Most settings live directly in
' the form's controls, while the advanced options are kept in private fields. The DataConnection
' setter loads an existing connection into those controls and fields, then sets Loaded, which
' enables the proxy boxes and recomputes Valid. The getter packs the current state back into a new
' connection object. Valid depends only on whether the feed URL box has text, and it drives the OK
' button. The Advanced button passes the private fields through a ConnectionOptions dialog and
' writes them back only when that dialog returns OK.
Imports nsoftware.IPWorksSSL

Partial Public Class DynamicNewsV2

    ''' <summary>
    ''' _loaded changes only through Loaded, whose setter also refreshes the proxy controls and the
    ''' validity state.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' _valid mirrors the OK button's Enabled state; change it only through Valid so the two stay
    ''' in step.
    ''' </summary>
    Private _valid As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Load is hooked up here instead of with a Handles clause; Twitter_Load only sets the
        ' window icon.
        AddHandler Me.Load, AddressOf Twitter_Load
    End Sub
    ''' <summary>
    ''' _id is taken from the connection passed to the DataConnection setter and reused by the
    ''' getter, so a loaded connection keeps its ID; before any set it stays 0.
    ''' </summary>
    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a fresh Query-level connection from the current control values and
            ' fields, so edits made to a returned object never flow back into this form.
            Dim cn As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            cn.Type = enumConnectionTypes.DynamicNewsV2

            ' Feed and proxy settings are read live from the controls through the properties
            ' below, so they reflect whatever the user has typed.
            cn.DynamicNewsV2.RSSFeed = RSSFeed
            cn.DynamicNewsV2.UseArticlesWithPicturesOnly = UseArticlesWithPicturesOnly
            cn.DynamicNewsV2.RemoveUnexistingImages = RemoveUnexistingImages
            cn.DynamicNewsV2.LimitRows = LimitRows
            ' MaximumNumberOfRows always reads 99999999 here, whatever value was loaded.
            cn.DynamicNewsV2.MaximumNumberOfRows = MaximumNumberOfRows
            cn.DynamicNewsV2.DownloadImagesLocally = DownloadImagesLocally
            cn.DynamicNewsV2.UseProxy = UseProxy
            cn.DynamicNewsV2.ProxyServer = ProxyServer
            cn.DynamicNewsV2.ProxyPort = ProxyPort
            cn.DynamicNewsV2.ProxyUsername = ProxyUsername
            cn.DynamicNewsV2.ProxyPassword = ProxyPassword

            REM Forcing refresh options
            cn.DynamicNewsV2.RefreshContinuously = True
            ' RefreshRate reads the NumericUpDown, so this value always lies between that
            ' control's Minimum and Maximum.
            cn.DynamicNewsV2.RefreshRate = RefreshRate

            REM Other options
            cn.DynamicNewsV2.ServerSideFirstRows = _ServerSideFirstRows
            cn.DynamicNewsV2.AddRowNumbers = _AddRowNumbers

            ' The remaining options come from private fields, which only the DataConnection setter
            ' and the Advanced dialog change.
            cn.DynamicNewsV2.DoNotRefreshBetween = _DoNotRefreshBetween
            cn.DynamicNewsV2.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            cn.DynamicNewsV2.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd

            cn.DynamicNewsV2.RemoveHTML = _RemoveHTML
            cn.DynamicNewsV2.RemoveLineFeeds = _RemoveLinefeeds

            cn.DynamicNewsV2.SortData = _SortData
            cn.DynamicNewsV2.SortColumn1 = _SortColumn1
            cn.DynamicNewsV2.SortColumn2 = _SortColumn2
            cn.DynamicNewsV2.SortColumn3 = _SortColumn3
            cn.DynamicNewsV2.SortAD1 = _SortAD1
            cn.DynamicNewsV2.SortAD2 = _SortAD2
            cn.DynamicNewsV2.SortAD3 = _SortAD3

            cn.DynamicNewsV2.SpecialRowSelection = _SpecialRowSelection

            cn.DynamicNewsV2.RowSelectionStartPosition = _RowSelectionStartPosition
            cn.DynamicNewsV2.RowSelectionNumberOfRows = _RowSelectionNumberOfRows

            cn.DynamicNewsV2.SpecialColumnSelection = _SpecialColumnSelection
            cn.DynamicNewsV2.ColumnSelection = _ColumnSelection

            cn.DynamicNewsV2.ColumnsRightToLeft = _ColumnsRightToLeft

            cn.DynamicNewsV2.Randomize = _RandomizeRows
            cn.DynamicNewsV2.FilterData = _FilterData
            cn.DynamicNewsV2.FilterString = _FilterString

            Return cn
        End Get
        Set(value As DataServer.DataConnection)
            ' The ID is kept even when the connection carries no DynamicNewsV2 block.
            _id = value.ID
            ' Without a DynamicNewsV2 block, the controls and fields keep their current values,
            ' but Loaded is still set below.
            If Not value.DynamicNewsV2 Is Nothing Then
                Me.RSSFeed = value.DynamicNewsV2.RSSFeed
                Me.UseArticlesWithPicturesOnly = value.DynamicNewsV2.UseArticlesWithPicturesOnly
                Me.RemoveUnexistingImages = value.DynamicNewsV2.RemoveUnexistingImages
                Me.LimitRows = value.DynamicNewsV2.LimitRows
                ' The MaximumNumberOfRows setter discards its value, so this assignment changes
                ' nothing.
                Me.MaximumNumberOfRows = value.DynamicNewsV2.MaximumNumberOfRows
                Me.DownloadImagesLocally = value.DynamicNewsV2.DownloadImagesLocally
                ' RefreshRate clamps the stored rate; for example, if the control's Maximum were
                ' 60, a stored 120 would show as 60.
                Me.RefreshRate = value.DynamicNewsV2.RefreshRate
                Me.UseProxy = value.DynamicNewsV2.UseProxy
                Me.ProxyServer = value.DynamicNewsV2.ProxyServer
                Me.ProxyPort = value.DynamicNewsV2.ProxyPort
                Me.ProxyUsername = value.DynamicNewsV2.ProxyUsername
                Me.ProxyPassword = value.DynamicNewsV2.ProxyPassword

                _ServerSideFirstRows = value.DynamicNewsV2.ServerSideFirstRows
                _AddRowNumbers = value.DynamicNewsV2.AddRowNumbers

                _DoNotRefreshBetween = value.DynamicNewsV2.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.DynamicNewsV2.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.DynamicNewsV2.DoNotRefreshBetweenEnd

                _RemoveHTML = value.DynamicNewsV2.RemoveHTML
                _RemoveLinefeeds = value.DynamicNewsV2.RemoveLineFeeds

                _SortData = value.DynamicNewsV2.SortData
                _SortColumn1 = value.DynamicNewsV2.SortColumn1
                _SortColumn2 = value.DynamicNewsV2.SortColumn2
                _SortColumn3 = value.DynamicNewsV2.SortColumn3
                _SortAD1 = value.DynamicNewsV2.SortAD1
                _SortAD2 = value.DynamicNewsV2.SortAD2
                _SortAD3 = value.DynamicNewsV2.SortAD3

                _SpecialRowSelection = value.DynamicNewsV2.SpecialRowSelection

                _RowSelectionStartPosition = value.DynamicNewsV2.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.DynamicNewsV2.RowSelectionNumberOfRows

                _SpecialColumnSelection = value.DynamicNewsV2.SpecialColumnSelection
                _ColumnSelection = value.DynamicNewsV2.ColumnSelection

                _ColumnsRightToLeft = value.DynamicNewsV2.ColumnsRightToLeft

                _RandomizeRows = value.DynamicNewsV2.Randomize
                _FilterData = value.DynamicNewsV2.FilterData
                _FilterString = value.DynamicNewsV2.FilterString
            End If
            ' Set last and unconditionally so that SetControls and IsValid see the values just
            ' loaded; for example, a loaded UseProxy of True enables the proxy boxes.
            Loaded = True
        End Set
    End Property

    Public Property Loaded As Boolean
        Get
            Return _loaded
        End Get
        Set(value As Boolean)
            _loaded = value
            SetControls()
            IsValid() REM taking into account resets when fields change as events are procesed by dialog
        End Set
    End Property

    Public Property Valid As Boolean
        Get
            Return _valid
        End Get
        Set(value As Boolean)
            _valid = value
            ' The OK button is usable exactly when the form is valid.
            OK_Button.Enabled = value
        End Set
    End Property

    Private Sub IsValid()
        Dim valid1 As Boolean = False
        ' Only the length is checked, so a URL of three spaces counts as valid while an empty box
        ' does not.
        If RSSFeed.Length > 0 Then valid1 = True

        ' Screen input data, set Valid prop
        Valid = valid1
    End Sub

    Public Overrides Function ToString() As String
        ' The feed URL serves as the form's text representation.
        Return RSSFeed
    End Function

    Public Property RSSFeed As String
        Get
            Return TextBoxRSSURL.Text
        End Get
        Set(value As String)
            ' Setting the text raises TextChanged when it differs, which runs IsValid again.
            TextBoxRSSURL.Text = value
        End Set
    End Property

    Public Property UseProxy As Boolean
        Get
            Return CheckBoxUseProxy.Checked
        End Get
        Set(value As Boolean)
            ' Changing Checked raises CheckStateChanged, which runs SetControls to enable or
            ' disable the proxy boxes.
            CheckBoxUseProxy.Checked = value
        End Set
    End Property

    Public Property ProxyServer As String
        Get
            Return TextBoxProxyServer.Text
        End Get
        Set(value As String)
            TextBoxProxyServer.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The port is kept as the raw text of the box; no numeric check happens here.
    ''' </summary>
    Public Property ProxyPort As String
        Get
            Return TextBoxProxyPort.Text
        End Get
        Set(value As String)
            TextBoxProxyPort.Text = value
        End Set
    End Property

    Public Property ProxyUsername As String
        Get
            Return TextBoxProxyUsername.Text
        End Get
        Set(value As String)
            TextBoxProxyUsername.Text = value
        End Set
    End Property

    Public Property ProxyPassword As String
        Get
            Return TextBoxProxyPassword.Text
        End Get
        Set(value As String)
            TextBoxProxyPassword.Text = value
        End Set
    End Property

    Public Property UseArticlesWithPicturesOnly As Boolean
        Get
            Return CheckBoxUseWithPicturesOnly.Checked
        End Get
        Set(value As Boolean)
            CheckBoxUseWithPicturesOnly.Checked = value
        End Set
    End Property

    Public Property RemoveUnexistingImages As Boolean
        Get
            Return CheckBoxRemoveUnexistPictures.Checked
        End Get
        Set(value As Boolean)
            CheckBoxRemoveUnexistPictures.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most settings, LimitRows is held in a field rather than a control, so only the
    ''' DataConnection round-trip preserves it.
    ''' </summary>
    Private _limitRows As Boolean

    Public Property LimitRows As Boolean
        Get
            Return _limitRows
        End Get
        Set(value As Boolean)
            _limitRows = value
        End Set
    End Property

    Public Property MaximumNumberOfRows As Integer
        Get
            ' Reads return this fixed count and writes are dropped, so no loaded value is kept.
            Return 99999999
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property DownloadImagesLocally As Boolean
        Get
            Return CheckBoxDownloadImagesLocally.Checked
        End Get
        Set(value As Boolean)
            CheckBoxDownloadImagesLocally.Checked = value
        End Set
    End Property

    Public Property RefreshRate As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            ' NumericUpDown.Value throws ArgumentOutOfRangeException outside Minimum to Maximum,
            ' so the value is clamped first; for example, with a Minimum of 1, a stored 0 becomes
            ' 1.
            If value > NumericUpDownRefreshRate.Maximum Then
                value = NumericUpDownRefreshRate.Maximum
            End If
            If value < NumericUpDownRefreshRate.Minimum Then
                value = NumericUpDownRefreshRate.Minimum
            End If
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    Dim _separator As String = Chr(9)

    REM Advanced parameters
    Dim _ServerSideFirstRows As Double
    ''' <summary>
    ''' These advanced-option fields are edited only through ButtonAdvanced_Click and are copied in
    ''' and out by DataConnection.
    ''' </summary>
    Dim _AddRowNumbers As Boolean
    Dim _DoNotRefreshBetween As Boolean
    Dim _DoNotRefreshBetweenBegin As Double
    Dim _DoNotRefreshBetweenEnd As Double

    Dim _RemoveHTML As Boolean
    Dim _RemoveLinefeeds As Boolean
    Dim _SortData As Boolean
    Dim _SortColumn1 As String
    Dim _SortColumn2 As String
    Dim _SortColumn3 As String
    ''' <summary>
    ''' Sort direction codes: "D" selects the second entry of the matching direction combo, and any
    ''' other non-null code selects the first.
    ''' </summary>
    Dim _SortAD1 As String
    Dim _SortAD2 As String
    Dim _SortAD3 As String


    Dim _SpecialRowSelection As Boolean
    Dim _RowSelectionStartPosition As Double
    Dim _RowSelectionNumberOfRows As Double

    Dim _SpecialColumnSelection As Boolean
    Dim _ColumnSelection As String

    Dim _ColumnsRightToLeft As Boolean
    Dim _RandomizeRows As Boolean
    Dim _FilterData As Boolean
    Dim _FilterString As String

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Any exception shows its message and leaves this dialog open, because DialogResult is not
        ' set on that path.
        Try

            ' Fill dataprovider
            Dim dp As New DataProvider.DynamicNewsV2(Globals.DataPoint.Application.ActivePresentation, False, Nothing, "")
            dp.RSSFeed = RSSFeed
            dp.UseArticlesWithPicturesOnly = UseArticlesWithPicturesOnly
            dp.RemoveUnexistingImages = RemoveUnexistingImages
            dp.LimitRows = LimitRows
            dp.MaximumNumberOfRows = MaximumNumberOfRows
            dp.DownloadImagesLocally = DownloadImagesLocally

            REM Set boolean to OK
            DialogResult = DialogResult.OK
            ' DialogResult is set before closing so that ShowDialog returns OK to the caller.
            Close()

        Catch ex As Exception

            MsgBox(ex.Message, vbExclamation, "DataPoint Standard")

        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub TextBoxURL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxRSSURL.TextChanged
        IsValid()
    End Sub

    Private Sub TextBoxRSS_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxRSSURL.Validated
        IsValid()
    End Sub

    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click

        ' The options dialog is seeded from the fields and is disposed explicitly below once
        ' closed.
        With New ConnectionOptions()

            REM Advanced options
            .ServerSideFirstRows = _ServerSideFirstRows
            .AddRowNumbers = _AddRowNumbers
            .DoNotRefreshBetween = _DoNotRefreshBetween
            .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            .RemoveHTML = _RemoveHTML
            .RemoveLineFeeds = _RemoveLinefeeds

            .SortData = _SortData

            Try
                ' The wait cursor covers the feed download, and the Finally block restores it even
                ' if setup throws.
                Me.Cursor = Cursors.WaitCursor

                REM Show standard columns, some additional columns
                Dim columns As New List(Of String)
                ' Three fixed column names are passed to the options dialog as Columns.
                columns.Add("Sequence")
                columns.Add("Created_At")
                columns.Add("Text")

                .Columns = columns
                .SpecialRowSelection = _SpecialRowSelection
                .RowSelectionStartPosition = _RowSelectionStartPosition
                .RowSelectionNumberOfRows = _RowSelectionNumberOfRows

                .SpecialColumnSelection = _SpecialColumnSelection
                .ColumnSelection = _ColumnSelection

                .ColumnsRightToLeft = _ColumnsRightToLeft

                .RandomizeRows = _RandomizeRows

                .Filter = _FilterData
                .FilterText = _FilterString

                Dim dp As New DataProvider.DynamicNewsV2()
                dp.RSSFeed = RSSFeed
                ' A failed feed fetch is ignored so the options dialog still opens, only without a
                ' DataTable.
                Try
                    .DataTable = dp.GetData()
                Catch
                End Try

                ' A saved sort column is selected only after DataTable is assigned and only if the
                ' combo lists it; a column the combo lacks leaves the selection unchanged.
                If Not _SortColumn1 Is Nothing Then
                    If .ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then .ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If
                If Not _SortColumn2 Is Nothing Then
                    If .ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then .ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
                If Not _SortColumn3 Is Nothing Then
                    If .ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then .ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If

                If Not _SortAD1 Is Nothing Then
                    ' Only "D" selects index 1, and any other non-null code selects index 0; a
                    ' Nothing code leaves the combo as it is.
                    If _SortAD1 = "D" Then
                        .ComboBoxSortAD1.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD1.SelectedIndex = 0
                    End If
                End If
                If Not _SortAD2 Is Nothing Then
                    If _SortAD2 = "D" Then
                        .ComboBoxSortAD2.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD2.SelectedIndex = 0
                    End If
                End If
                If Not _SortAD3 Is Nothing Then
                    If _SortAD3 = "D" Then
                        .ComboBoxSortAD3.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD3.SelectedIndex = 0
                    End If
                End If
            Catch ex As Exception
            Finally

                Me.Cursor = Cursors.Default

            End Try


            ' The fields are overwritten only on OK, so Cancel keeps the previous advanced
            ' settings.
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                _AddRowNumbers = .AddRowNumbers
                _ServerSideFirstRows = .ServerSideFirstRows
                _DoNotRefreshBetween = .DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = .DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = .DoNotRefreshBetweenEnd
                _RemoveHTML = .RemoveHTML
                _RemoveLinefeeds = .RemoveLineFeeds
                _SortData = .SortData
                _SortColumn1 = .SortColumn1
                _SortColumn2 = .SortColumn2
                _SortColumn3 = .SortColumn3
                _SortAD1 = .SortAD1
                _SortAD2 = .SortAD2
                _SortAD3 = .SortAD3
                _SpecialRowSelection = .SpecialRowSelection
                _RowSelectionStartPosition = .RowSelectionStartPosition
                _RowSelectionNumberOfRows = .RowSelectionNumberOfRows
                _SpecialColumnSelection = .SpecialColumnSelection
                _ColumnSelection = .ColumnSelection
                _ColumnsRightToLeft = .ColumnsRightToLeft
                _RandomizeRows = .RandomizeRows
                _FilterData = .Filter
                _FilterString = .FilterText

            End If
            ' A form shown with ShowDialog is not disposed on close, so it is disposed here.
            .Dispose()


        End With
    End Sub

    ''' <summary>
    ''' Although named for a row limit, this handler is wired to CheckBoxDownloadImagesLocally, and
    ''' SetControls looks only at the proxy box.
    ''' </summary>
    Private Sub CheckBoxLimitMaxRows_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxDownloadImagesLocally.CheckStateChanged
        SetControls()
    End Sub

    Private Sub SetControls()
        ' The proxy fields are editable only while UseProxy is checked; their text is kept when
        ' they are disabled, so it still reaches the connection.
        TextBoxProxyServer.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPort.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyUsername.Enabled = CheckBoxUseProxy.Checked
        TextBoxProxyPassword.Enabled = CheckBoxUseProxy.Checked
    End Sub

    Private Sub CheckBoxUseProxy_CheckStateChanged(sender As Object, e As EventArgs) Handles CheckBoxUseProxy.CheckStateChanged
        SetControls()
    End Sub

    Private Sub Twitter_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the window icon is set on load.
        Icon = My.Resources.ProductIcon
    End Sub
End Class
