' A dialog form for editing one RSS feed data connection: the URL, refresh rate and proxy settings
' are held directly in its controls, and the advanced row, column, sort and filter options are
' held in private fields. The caller assigns DataConnection to load the form and then reads
' DataConnection after the dialog returns OK. The getter builds a new connection from the current
' control values and fields. OK first proves that the feed can be fetched with the Rsss component,
' and retries with the Atoms component when the error message mentions Atom. The Advanced button
' fetches the feed once to list its columns, then edits the option fields through a
' ConnectionOptions dialog.
Imports nsoftware.IPWorksSSL

Public Class RSSFeed

	''' <summary>
	''' Becomes True when DataConnection is assigned. Setting Loaded also reruns IsValid, so the OK
	''' button matches the URL that was just loaded.
	''' </summary>
	Private _loaded As Boolean = False
	Private _valid As Boolean = False

	Private _separator As String = ControlChars.Tab

	''' <summary>
	''' The connection ID copied from the incoming connection. It is passed to every DataConnection
	''' built here, both in the getter and in the column probe.
	''' </summary>
	Private _id As Double
	''' <summary>
	''' The option fields from here down are not bound to controls. They change only when
	''' DataConnection is assigned or when the Advanced dialog returns OK, and otherwise they keep
	''' their type defaults.
	''' </summary>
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
	Private _Randomize As Boolean
	Private _FilterData As Boolean
	Private _FilterString As String

	Public Property DataConnection() As DataServer.DataConnection
		Get
			' Each Get builds a fresh DataConnection, so changes made to a returned object do not
			' flow back into this form.
			Dim ConnectionPreferences As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1.0)
			ConnectionPreferences.Type = enumConnectionTypes.RSSFeed
			ConnectionPreferences.RSSFeed.URL = Me.URL
			ConnectionPreferences.RSSFeed.UseProxy = Me.UseProxy
			ConnectionPreferences.RSSFeed.ProxyServer = Me.ProxyServer
			ConnectionPreferences.RSSFeed.ProxyPort = Me.ProxyPort
			ConnectionPreferences.RSSFeed.ProxyUsername = Me.ProxyUsername
			ConnectionPreferences.RSSFeed.ProxyPassword = Me.ProxyPassword

			' This is always True on output, and the setter never reads the incoming value.
			ConnectionPreferences.RSSFeed.RefreshContinuously = True
			ConnectionPreferences.RSSFeed.RefreshRate = Me.RefreshRate

			ConnectionPreferences.RSSFeed.ServerSideFirstRows = _ServerSideFirstRows
			ConnectionPreferences.RSSFeed.AddRowNumbers = _AddRowNumbers
			ConnectionPreferences.RSSFeed.DoNotRefreshBetween = _DoNotRefreshBetween
			ConnectionPreferences.RSSFeed.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
			ConnectionPreferences.RSSFeed.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
			ConnectionPreferences.RSSFeed.RemoveHTML = _RemoveHTML
			ConnectionPreferences.RSSFeed.RemoveLineFeeds = _RemoveLinefeeds
			ConnectionPreferences.RSSFeed.SortData = _SortData
			ConnectionPreferences.RSSFeed.SortColumn1 = _SortColumn1
			ConnectionPreferences.RSSFeed.SortColumn2 = _SortColumn2
			ConnectionPreferences.RSSFeed.SortColumn3 = _SortColumn3
			ConnectionPreferences.RSSFeed.SortAD1 = _SortAD1
			ConnectionPreferences.RSSFeed.SortAD2 = _SortAD2
			ConnectionPreferences.RSSFeed.SortAD3 = _SortAD3
			ConnectionPreferences.RSSFeed.SpecialRowSelection = _SpecialRowSelection
			ConnectionPreferences.RSSFeed.RowSelectionStartPosition = _RowSelectionStartPosition
			ConnectionPreferences.RSSFeed.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
			ConnectionPreferences.RSSFeed.SpecialColumnSelection = _SpecialColumnSelection
			ConnectionPreferences.RSSFeed.ColumnSelection = _ColumnSelection
			ConnectionPreferences.RSSFeed.ColumnsRightToLeft = _ColumnsRightToLeft
			ConnectionPreferences.RSSFeed.Randomize = _Randomize
			ConnectionPreferences.RSSFeed.FilterData = _FilterData
			ConnectionPreferences.RSSFeed.FilterString = _FilterString

			Return ConnectionPreferences
		End Get
		Set(ByVal value As DataServer.DataConnection)

			' The ID is copied even when RSSFeed is Nothing. In that case the controls and option
			' fields keep whatever they already held.
			_id = value.ID

			If value.RSSFeed IsNot Nothing Then
				Me.URL = value.RSSFeed.URL
				Me.RefreshRate = value.RSSFeed.RefreshRate
				Me.UseProxy = value.RSSFeed.UseProxy
				Me.ProxyServer = value.RSSFeed.ProxyServer
				Me.ProxyPort = value.RSSFeed.ProxyPort
				Me.ProxyUsername = value.RSSFeed.ProxyUsername
				Me.ProxyPassword = value.RSSFeed.ProxyPassword

				_ServerSideFirstRows = value.RSSFeed.ServerSideFirstRows
				_AddRowNumbers = value.RSSFeed.AddRowNumbers
				_DoNotRefreshBetween = value.RSSFeed.DoNotRefreshBetween
				_DoNotRefreshBetweenBegin = value.RSSFeed.DoNotRefreshBetweenBegin
				_DoNotRefreshBetweenEnd = value.RSSFeed.DoNotRefreshBetweenEnd
				_RemoveHTML = value.RSSFeed.RemoveHTML
				_RemoveLinefeeds = value.RSSFeed.RemoveLineFeeds
				_SortData = value.RSSFeed.SortData
				_SortColumn1 = value.RSSFeed.SortColumn1
				_SortColumn2 = value.RSSFeed.SortColumn2
				_SortColumn3 = value.RSSFeed.SortColumn3
				_SortAD1 = value.RSSFeed.SortAD1
				_SortAD2 = value.RSSFeed.SortAD2
				_SortAD3 = value.RSSFeed.SortAD3
				_SpecialRowSelection = value.RSSFeed.SpecialRowSelection
				_RowSelectionStartPosition = value.RSSFeed.RowSelectionStartPosition
				_RowSelectionNumberOfRows = value.RSSFeed.RowSelectionNumberOfRows
				_SpecialColumnSelection = value.RSSFeed.SpecialColumnSelection
				_ColumnSelection = value.RSSFeed.ColumnSelection
				_ColumnsRightToLeft = value.RSSFeed.ColumnsRightToLeft
				_Randomize = value.RSSFeed.Randomize
				_FilterData = value.RSSFeed.FilterData
				_FilterString = value.RSSFeed.FilterString
			End If

			' The form counts as loaded once any connection is assigned, with or without RSSFeed
			' data.
			Me.Loaded = True
		End Set
	End Property

	Public Property Loaded() As Boolean
		Get
			Return _loaded
		End Get
		Set(ByVal value As Boolean)
			_loaded = value
			IsValid()
		End Set
	End Property

	Public Property Valid() As Boolean
		Get
			Return _valid
		End Get
		Set(ByVal value As Boolean)
			_valid = value
			' Valid is what enables or disables the OK button, so the dialog cannot be confirmed
			' while it is False.
			Me.OK_Button.Enabled = value
		End Set
	End Property

	''' <summary>
	''' The only test is a non-empty URL, with no trimming. An empty box disables OK, while a single
	''' space enables it.
	''' </summary>
	Private Sub IsValid()
		Dim Valid As Boolean = False
		If Me.URL.Length > 0 Then
			Valid = True
		End If
		Me.Valid = Valid
	End Sub

	''' <summary>
	''' The object's text form is the feed URL.
	''' </summary>
	Public Overrides Function ToString() As String
		Return URL
	End Function


	Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
		Try
			If TextBoxURL.Text.ToUpper.StartsWith("WWW.") Then
				TextBoxURL.Text = "http://" + TextBoxURL.Text
			End If

			' TestConnection either returns True or throws. A failure lands in the Catch below and
			' leaves the dialog open for correction.
			If TestConnection() Then
				Me.DialogResult = Windows.Forms.DialogResult.OK
				Me.Close()
			End If
		Catch ex As Exception

			' The error is shown only when this capability flag is set. Otherwise the failed OK
			' does nothing visible.
			If _ProductCapabilities_ShowMessageBox Then
				MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "DataPoint Standard")
			End If
		End Try
	End Sub

	Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub

	''' <summary>
	''' Revalidates on every keystroke, and also when the URL property is set in code, since that
	''' changes the text.
	''' </summary>
	Private Sub TextBoxURL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxURL.TextChanged
		IsValid()
	End Sub

	''' <summary>
	''' Revalidates again when focus leaves the URL box.
	''' </summary>
	Private Sub TextBoxRSS_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxURL.Validated
		IsValid()
	End Sub

	''' <summary>
	''' The browser dialog starts from the current URL. Its result is copied back only on OK, and
	''' that copy fires TextChanged and revalidation.
	''' </summary>
	Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
		Try
			Dim RSSFeedBrowser As RSSFeedBrowser = New RSSFeedBrowser
			RSSFeedBrowser.URL = Me.TextBoxURL.Text
			If RSSFeedBrowser.ShowDialog(Me) = DialogResult.OK Then
				Me.TextBoxURL.Text = RSSFeedBrowser.URL
			End If

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Both components live as long as the form and are reused by every test, so proxy settings
	''' applied by an earlier call remain on them.
	''' </summary>
	Private _RSS As New Rsss
	Private _ATOM As New Atoms
	Private Function TestConnection() As Boolean
		Try
			Cursor.Current = Cursors.WaitCursor
			Me.UseWaitCursor = True
			_RSS.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
			_RSS.Timeout = 60  ' if we don't get a title from the rss feed back for something, then we won't get it
			_ATOM.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"
			_ATOM.Timeout = 60


			' Proxy settings go to both components because either one may perform the fetch below.
			' Integer.Parse turns a port of "8080" into 8080, but an empty or non-numeric port
			' throws FormatException, which reaches the OK handler's message.
			If Me.UseProxy Then
				Try
					LogMessageToFile("Using proxy " + Me.ProxyServer + ":" + Me.ProxyPort + " " + Me.ProxyUsername.Length.ToString + " " + Me.ProxyPassword.Length.ToString)
					_RSS.Proxy.Server = Me.ProxyServer
					_RSS.Proxy.Port = Integer.Parse(Me.ProxyPort)
					_RSS.Proxy.User = Me.ProxyUsername
					_RSS.Proxy.Password = Me.ProxyPassword

					_ATOM.Proxy.Server = Me.ProxyServer
					_ATOM.Proxy.Port = Integer.Parse(Me.ProxyPort)
					_ATOM.Proxy.User = Me.ProxyUsername
					_ATOM.Proxy.Password = Me.ProxyPassword
				Catch
					Throw
				End Try

			End If

			Try
				' Config sets the HTTP User-Agent to the application's product name before each
				' fetch.
				_RSS.Config("UserAgent=" & My.Application.Info.ProductName)
				_RSS.GetFeed(Me.URL)
			Catch ex As Exception
				' The Atom fallback is chosen only when the RSS error text contains "atom" in any
				' case. It fetches the same URL again, and any other RSS error or an Atom failure
				' propagates to the caller.
				If ex.Message.ToLower.Contains("atom") Then
					_ATOM.Config("UserAgent=" & My.Application.Info.ProductName)
					_ATOM.GetFeed(Me.URL)
				Else
					Throw
				End If
			End Try

			' Success means only that a fetch completed without an exception; the feed content is
			' not inspected.
			Return True
		Catch ex As Exception
			' The wait cursor is cleared here before the exception is rethrown to OK_Button_Click.
			Cursor.Current = Cursors.Default
			Me.UseWaitCursor = False
			Throw ex
		End Try
	End Function

	Private Sub RSSFeed_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Me.Icon = My.Resources.ProductIcon
	End Sub

	''' <summary>
	''' The four proxy boxes are editable only while the proxy checkbox is ticked. When the
	''' DataConnection setter changes UseProxy, this runs through CheckedChanged if the checked
	''' state actually changes.
	''' </summary>
	Private Sub SetControls()

		Me.TextBoxProxyServer.Enabled = Me.CheckBoxUseProxy.Checked
		Me.TextBoxProxyPort.Enabled = Me.CheckBoxUseProxy.Checked
		Me.TextBoxProxyUsername.Enabled = Me.CheckBoxUseProxy.Checked
		Me.TextBoxProxyPassword.Enabled = Me.CheckBoxUseProxy.Checked

	End Sub

	Private Sub CheckBoxUseProxy_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxUseProxy.CheckedChanged
		SetControls()
	End Sub

	Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
		' Copies the option fields into a ConnectionOptions dialog, fills its column lists from a
		' trial fetch, and copies the edited values back only on OK.
		Dim ConnectionOptions As New ConnectionOptions

		ConnectionOptions.ServerSideFirstRows = _ServerSideFirstRows
		ConnectionOptions.AddRowNumbers = _AddRowNumbers
		ConnectionOptions.DoNotRefreshBetween = _DoNotRefreshBetween
		ConnectionOptions.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
		ConnectionOptions.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
		ConnectionOptions.RemoveHTML = _RemoveHTML
		ConnectionOptions.RemoveLineFeeds = _RemoveLinefeeds
		ConnectionOptions.SortData = _SortData
		Try
			If _RSS IsNot Nothing Then

				Dim Columns As New List(Of String)
				If Me.URL <> "" Then

					' The probe connection gets only the URL and none of the proxy settings. If
					' the URL is empty or GetData fails, the column list stays empty.
					Dim RssDataConnection As DataServer.DataConnection = New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1.0)
					RssDataConnection.Type = enumConnectionTypes.RSSFeed
					RssDataConnection.RSSFeed.URL = Me.URL

					Dim RssDataTable As DataTable = Nothing
					Try
						RssDataTable = RssDataConnection.GetData()
					Catch
					End Try

					If RssDataTable IsNot Nothing Then
						For Each Column As DataColumn In RssDataTable.Columns
							Columns.Add(Column.ColumnName)
						Next
					End If
				End If

				' The columns are assigned before the saved sort columns are restored, because
				' each saved column is selected only if its combo box contains it. A saved column
				' that the current feed lacks is left unselected.
				ConnectionOptions.Columns = Columns

				If (_SortColumn1 IsNot Nothing AndAlso ConnectionOptions.ComboBoxSortColumn1.Items.Contains(_SortColumn1)) Then
					ConnectionOptions.ComboBoxSortColumn1.SelectedItem = _SortColumn1
				End If
				If (_SortColumn2 IsNot Nothing AndAlso ConnectionOptions.ComboBoxSortColumn2.Items.Contains(_SortColumn2)) Then
					ConnectionOptions.ComboBoxSortColumn2.SelectedItem = _SortColumn2
				End If
				If (_SortColumn3 IsNot Nothing AndAlso ConnectionOptions.ComboBoxSortColumn3.Items.Contains(_SortColumn3)) Then
					ConnectionOptions.ComboBoxSortColumn3.SelectedItem = _SortColumn3
				End If
				' A value of "D" selects index 1, and any other non-Nothing value such as "A"
				' selects index 0. Nothing leaves the combo box's own default in place.
				If _SortAD1 IsNot Nothing Then
					If _SortAD1 = "D" Then
						ConnectionOptions.ComboBoxSortAD1.SelectedIndex = 1
					Else
						ConnectionOptions.ComboBoxSortAD1.SelectedIndex = 0
					End If
				End If
				If _SortAD2 IsNot Nothing Then
					If _SortAD2 = "D" Then
						ConnectionOptions.ComboBoxSortAD2.SelectedIndex = 1
					Else
						ConnectionOptions.ComboBoxSortAD2.SelectedIndex = 0
					End If
				End If
				If _SortAD3 IsNot Nothing Then
					If _SortAD3 = "D" Then
						ConnectionOptions.ComboBoxSortAD3.SelectedIndex = 1
					Else
						ConnectionOptions.ComboBoxSortAD3.SelectedIndex = 0
					End If
				End If

				ConnectionOptions.SpecialRowSelection = _SpecialRowSelection
				ConnectionOptions.RowSelectionStartPosition = _RowSelectionStartPosition
				ConnectionOptions.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
				ConnectionOptions.SpecialColumnSelection = _SpecialColumnSelection
				ConnectionOptions.ColumnSelection = _ColumnSelection
				ConnectionOptions.ColumnsRightToLeft = _ColumnsRightToLeft
				ConnectionOptions.RandomizeRows = _Randomize
				ConnectionOptions.Filter = _FilterData
				ConnectionOptions.FilterText = _FilterString

			End If
		Catch ex As Exception

		Finally
			' Resets the form cursor whether or not the setup above succeeded.
			Me.Cursor = Cursors.Default
		End Try


		' On OK every option field is overwritten from the dialog, while Cancel keeps the previous
		' values. The dialog is disposed in either case.
		If ConnectionOptions.ShowDialog = Windows.Forms.DialogResult.OK Then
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
			_Randomize = ConnectionOptions.RandomizeRows
			_FilterData = ConnectionOptions.Filter
			_FilterString = ConnectionOptions.FilterText
		End If
		ConnectionOptions.Dispose()
	End Sub

	#Region "Control Interfaces"

	''' <summary>
	''' These properties read and write the controls directly, with no separate storage, so
	''' DataConnection always reflects what is currently on screen.
	''' </summary>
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

	Public Property URL() As String
		Get
			Return Me.TextBoxURL.Text
		End Get
		Set(ByVal value As String)
			Me.TextBoxURL.Text = value
		End Set
	End Property

	Public Property RefreshRate() As Double
		Get
			' NumericUpDown.Value is a Decimal and is widened to Double here.
			Return NumericUpDownRefreshRate.Value
		End Get
		Set(ByVal value As Double)
			' The Double is converted to Decimal. A value outside the control's Minimum to Maximum
			' range throws ArgumentOutOfRangeException, which aborts the DataConnection setter
			' partway through.
			Me.NumericUpDownRefreshRate.Value = value
		End Set
	End Property



#End Region

End Class
