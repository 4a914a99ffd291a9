' Shows a dialog where the user picks one entity set from an OData service and sets how often its
' data refreshes, with all settings passed in and out as a DataConnection. Assigning
' DataConnection copies the connection values into private fields and fills the table list through
' GetTables. Only after that does it select the stored table, because the list must be filled
' before a name can be selected. Reading DataConnection builds a new connection from the fields
' and the current control states. Advanced options live only in fields and are edited through a
' ConnectionOptions form, and OK is enabled only while a table is selected.
Imports System.Data.SqlClient
Imports nsoftware.IPWorksSSL

Public Class oDataTable
    Dim _uri As String
    ''' <summary>
    ''' Copied in and out with the connection but never read by GetTables, which picks credentials
    ''' from _AuthenticationScheme alone.
    ''' </summary>
    Dim _logon As Boolean = False
    Dim _username As String
    Dim _password As String
    ''' <summary>
    ''' The empty default matches neither case in GetTables, so schema requests carry no credentials
    ''' until "basic" or "ntlm" is assigned.
    ''' </summary>
    Dim _AuthenticationScheme As String = ""

    Dim _loaded As Boolean = False
    Dim _valid As Boolean = False
    ''' <summary>
    ''' Passed from the DataConnection setter to the getter unchanged, so the rebuilt connection
    ''' keeps the ID it came in with.
    ''' </summary>
    Dim _id As Double

    ' Advanced datasource options
    Dim _ServerSideFirstRows As Double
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

    Dim _UseProxy As Boolean
    Dim _ProxyServer As String
    Dim _ProxyPort As String
    Dim _ProxyUsername As String
    Dim _ProxyPassword As String

    ''' <summary>
    ''' ButtonAdvanced_Click looks up the selected table here by name, and only a table of that name
    ''' present in this set gives the Advanced form a DataTable and restored sort choices.
    ''' </summary>
    Dim dspreview As New DataSet

    Public Property DataConnection As DataServer.DataConnection
        Get
            ' Each read builds a new connection for the active presentation and the stored ID, so
            ' edits made to a returned object do not flow back into this form.
            Dim d As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            d.Type = enumConnectionTypes.oData
            d.oData.URI = Me.URI
            d.oData.LogOn = _logon
            d.oData.Username = _username
            d.oData.Password = _password
            d.oData.AuthenticationScheme = _AuthenticationScheme
            ' Taken from the list selection, so it is Nothing when no table is selected.
            d.oData.DataTable = Me.DataTable
            d.oData.RefreshContinuously = True
            d.oData.RefreshContinuously = Me.RefreshContinuously
            d.oData.RefreshRate = Me.RefreshRate
            ' Advanced datasource options
            d.oData.ServerSideFirstRows = _ServerSideFirstRows
            d.oData.AddRowNumbers = _AddRowNumbers
            d.oData.DoNotRefreshBetween = _DoNotRefreshBetween
            d.oData.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            d.oData.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            d.oData.RemoveHTML = _RemoveHTML
            d.oData.RemoveLineFeeds = _RemoveLinefeeds
            d.oData.SortData = _SortData
            d.oData.SortColumn1 = _SortColumn1
            d.oData.SortColumn2 = _SortColumn2
            d.oData.SortColumn3 = _SortColumn3
            d.oData.SortAD1 = _SortAD1
            d.oData.SortAD2 = _SortAD2
            d.oData.SortAD3 = _SortAD3
            d.oData.SpecialRowSelection = _SpecialRowSelection
            d.oData.RowSelectionStartPosition = _RowSelectionStartPosition
            d.oData.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            d.oData.SpecialColumnSelection = _SpecialColumnSelection
            d.oData.ColumnSelection = _ColumnSelection
            d.oData.FilterData = _FilterData
            d.oData.FilterString = _FilterString
            d.oData.UseProxy = _UseProxy
            d.oData.ProxyServer = _ProxyServer
            d.oData.ProxyPort = _ProxyPort
            d.oData.ColumnsRightToLeft = _ColumnsRightToLeft
            d.oData.ProxyUsername = _ProxyUsername
            d.oData.ProxyPassword = _ProxyPassword
            Return d
        End Get
        Set(value As DataServer.DataConnection)
            ' The ID is taken even when oData is Nothing, in which case every other field keeps
            ' its earlier value.
            _id = value.ID
            If Not (value.oData Is Nothing) Then
                Me.URI = value.oData.URI
                _logon = value.oData.LogOn
                _username = value.oData.Username
                _password = value.oData.Password
                _AuthenticationScheme = value.oData.AuthenticationScheme
                _UseProxy = value.oData.UseProxy
                _ProxyServer = value.oData.ProxyServer
                _ProxyPort = value.oData.ProxyPort
                _ProxyUsername = value.oData.ProxyUsername
                _ProxyPassword = value.oData.ProxyPassword
                ' The schema read must come before the DataTable assignment below, because that
                ' setter can only select a name already in the list; a failed read is swallowed,
                ' so an unreachable service leaves the stored table unselected and OK disabled.
                Try
                    GetTables()
                Catch

                End Try
                Me.DataTable = value.oData.DataTable
                Me.RefreshContinuously = value.oData.RefreshContinuously
                ' An out-of-range rate makes the NumericUpDown throw here, and nothing in this
                ' setter catches it.
                Me.RefreshRate = value.oData.RefreshRate
                ' Advanced datasource options
                _ServerSideFirstRows = value.oData.ServerSideFirstRows
                _AddRowNumbers = value.oData.AddRowNumbers
                _DoNotRefreshBetween = value.oData.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.oData.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.oData.DoNotRefreshBetweenEnd
                _RemoveHTML = value.oData.RemoveHTML
                _RemoveLinefeeds = value.oData.RemoveLineFeeds
                _SortData = value.oData.SortData
                _SortColumn1 = value.oData.SortColumn1
                _SortColumn2 = value.oData.SortColumn2
                _SortColumn3 = value.oData.SortColumn3
                _SortAD1 = value.oData.SortAD1
                _SortAD2 = value.oData.SortAD2
                _SortAD3 = value.oData.SortAD3
                _SpecialRowSelection = value.oData.SpecialRowSelection
                _RowSelectionStartPosition = value.oData.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.oData.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.oData.SpecialColumnSelection
                _ColumnSelection = value.oData.ColumnSelection
                _ColumnsRightToLeft = value.oData.ColumnsRightToLeft
                _FilterData = value.oData.FilterData
                _FilterString = value.oData.FilterString
            End If
        End Set
    End Property

    Public Property Loaded As Boolean
        Get
            Return _loaded
        End Get
        Set(value As Boolean)
            _loaded = value
            ' Each change to Loaded re-checks the selection, so OK follows the list state.
            IsValid()
        End Set
    End Property

    Public Property Valid As Boolean
        Get
            Return _valid
        End Get
        Set(value As Boolean)
            _valid = value
            ' Valid and the OK button are kept in step; this is the only place the button's
            ' Enabled is set.
            OK_Button.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' A SelectedIndex of -1 means no entry is chosen, which is the only case counted as invalid.
    ''' </summary>
    Private Sub IsValid()
        Dim valid As Boolean = False
        If ListBoxTables.SelectedIndex > -1 Then
            valid = True
        End If
        Me.Valid = valid
    End Sub

    ''' <summary>
    ''' Gives the selected table name, or Nothing when the list has no selection.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DataTable
    End Function

    ''' <summary>
    ''' Reads the service schema from _uri and adds each entity set name to ListBoxTables, after
    ''' whatever the list already holds; any failure surfaces as one general exception.
    ''' </summary>
    Private Sub GetTables()

        Try
            Dim OD As New Odatas
            OD.RuntimeLicense = "YOUR_RUNTIME_LICENSE"
            OD.ServiceRootURI = _uri
            ' Lowercasing makes the match case-insensitive, so "NTLM" and "Basic" both match; any
            ' other value leaves the component's default authentication and sends no user or
            ' password.
            Select Case _AuthenticationScheme.ToLower
                Case "basic"
                    OD.AuthScheme = nsoftware.IPWorksSSL.OdatasAuthSchemes.authBasic
                    OD.User = _username
                    OD.Password = _password
                Case "ntlm"
                    OD.AuthScheme = nsoftware.IPWorksSSL.OdatasAuthSchemes.authNtlm
                    OD.User = _username
                    OD.Password = _password
            End Select
            Try
                If _UseProxy Then
                    OD.Proxy.Server = _ProxyServer
                    ' A port that does not parse as an integer throws here, and the Catch passes
                    ' that on, so no request is made without the configured proxy.
                    OD.Proxy.Port = Integer.Parse(_ProxyPort)
                    OD.Proxy.User = _ProxyUsername
                    OD.Proxy.Password = _ProxyPassword
                End If
            Catch
                If _UseProxy Then Throw
            End Try
            OD.GetSchema()
            ' Setting SchemaEntityIndex chooses which entity SchemaEntity reports, so with three
            ' entities the loop reads indexes 0, 1 and 2 in turn.
            For i As Integer = 0 To OD.SchemaEntityCount - 1
                OD.SchemaEntityIndex = i
                ListBoxTables.Items.Add(OD.SchemaEntity.Name)
            Next
            OD.Dispose()
        Catch ex As Exception
            ' Every failure, including a bad proxy port, is replaced by this message naming the
            ' URI, and the original exception's details are not kept.
            Throw New Exception("Error reading datatables from uri " & _uri.ToString)
        End Try
    End Sub

    Public Property URI As String
        Get
            Return _uri
        End Get
        Set(value As String)
            _uri = value
        End Set
    End Property

    Public Property DataTable As String
        Get
            If ListBoxTables.SelectedItem IsNot Nothing Then
                Return ListBoxTables.SelectedItem.ToString
            End If
            Return Nothing
        End Get
        Set(value As String)
            ' Picks the first item whose text equals the value exactly (case-sensitive); with no
            ' match the current selection is left as it is.
            For i As Integer = 0 To ListBoxTables.Items.Count - 1
                If ListBoxTables.Items.Item(i).ToString = value Then
                    ' A changed index raises SelectedIndexChanged, which reruns IsValid and
                    ' SetControls.
                    ListBoxTables.SelectedIndex = i
                    Return
                End If
            Next
        End Set
    End Property

    Public Property RefreshContinuously As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal value As Boolean)
            ' Both buttons are set explicitly, and each CheckedChanged handler calls SetControls,
            ' so the rate box is enabled or disabled to match.
            RadioButtonDataRefreshOnlyOnce.Checked = Not value
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property

    Public Property RefreshRate As Double
        Get
            ' NumericUpDown stores a Decimal, widened here to Double; the setter converts back and
            ' throws ArgumentOutOfRangeException outside the control's Minimum and Maximum.
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult before Close lets the code that showed the dialog tell OK from
        ' Cancel.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ListBoxTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBoxTables.SelectedIndexChanged
        IsValid()
        SetControls()
    End Sub

    Private Sub SetControls()
        ' The rate is editable only while continuous refresh is chosen, because a one-time refresh
        ' has no rate.
        NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub

    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' Sets the form icon and shrinks the table list so its bottom ends 10 pixels above the refresh
    ''' group. Example: list Top 20 and Height 300 with group Top 250 gives 320 &gt; 250, so Height
    ''' becomes 250 - 10 - 20 = 220. Errors are swallowed so a resource or layout failure does not
    ''' stop the form from loading.
    ''' </summary>
    Private Sub JSONTable_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Icon = My.Resources.ProductIcon
            Dim l As Control = ListBoxTables
            Dim r As Control = GroupBoxRefreshRate
            If l.Top + l.Height > r.Top Then
                l.Height = r.Top - 10 - l.Top
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the advanced fields into a ConnectionOptions form, tries to restore the sort choices
    ''' against the preview table, and shows the form modally. Values are copied back only when the
    ''' user confirms, so Cancel leaves every field as it was.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' oData Data connection Type
        Dim dsForm As New ConnectionOptions

        ' Set shared properties
        dsForm.ServerSideFirstRows = _ServerSideFirstRows
        dsForm.AddRowNumbers = _AddRowNumbers
        dsForm.DoNotRefreshBetween = _DoNotRefreshBetween
        dsForm.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        dsForm.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        dsForm.RemoveHTML = _RemoveHTML
        dsForm.RemoveLineFeeds = _RemoveLinefeeds
        dsForm.SortData = _SortData
        dsForm.SortColumn1 = _SortColumn1
        dsForm.SortColumn2 = _SortColumn2
        dsForm.SortColumn3 = _SortColumn3
        dsForm.SortAD1 = _SortAD1
        dsForm.SortAD2 = _SortAD2
        dsForm.SortAD3 = _SortAD3
        dsForm.SpecialRowSelection = _SpecialRowSelection
        dsForm.RowSelectionStartPosition = _RowSelectionStartPosition
        dsForm.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
        dsForm.SpecialColumnSelection = _SpecialColumnSelection
        dsForm.ColumnSelection = _ColumnSelection
        dsForm.ColumnsRightToLeft = _ColumnsRightToLeft
        dsForm.RandomizeRows = _RandomizeRows
        dsForm.Filter = _FilterData
        dsForm.FilterText = _FilterString

        Try
            Me.Cursor = Cursors.WaitCursor
            ' The sort is restored against the preview of the selected table when one exists. With
            ' no selection, ToString on Nothing throws and is caught here, so the form opens with
            ' the values set above.
            If dspreview IsNot Nothing AndAlso dspreview.Tables.Contains(ListBoxTables.SelectedItem.ToString) Then
                ' The Contains checks below keep a saved sort column from being selected when the
                ' table's columns no longer include it.
                dsForm.DataTable = dspreview.Tables(ListBoxTables.SelectedItem.ToString)
                If _SortColumn1 IsNot Nothing AndAlso dsForm.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                    dsForm.ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If
                If _SortColumn2 IsNot Nothing AndAlso dsForm.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                    dsForm.ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
                If _SortColumn3 IsNot Nothing AndAlso dsForm.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                    dsForm.ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If
                If _SortAD1 IsNot Nothing Then
                    ' Only an exact "D" picks index 1; any other value, such as "A" or a lowercase
                    ' "d", picks index 0.
                    If _SortAD1 = "D" Then
                        dsForm.ComboBoxSortAD1.SelectedIndex = 1
                    Else
                        dsForm.ComboBoxSortAD1.SelectedIndex = 0
                    End If
                End If
                If _SortAD2 IsNot Nothing Then
                    If _SortAD2 = "D" Then
                        dsForm.ComboBoxSortAD2.SelectedIndex = 1
                    Else
                        dsForm.ComboBoxSortAD2.SelectedIndex = 0
                    End If
                End If
                If _SortAD3 IsNot Nothing Then
                    If _SortAD3 = "D" Then
                        dsForm.ComboBoxSortAD3.SelectedIndex = 1
                    Else
                        dsForm.ComboBoxSortAD3.SelectedIndex = 0
                    End If
                End If
            End If

        Catch ex As Exception

        Finally
            ' Restoring the cursor in Finally means a failed lookup never leaves the wait cursor
            ' showing.
            Me.Cursor = Cursors.Default
        End Try

        ' ShowDialog blocks until the options form closes, so the values read below are the user's
        ' final choices.
        If dsForm.ShowDialog = DialogResult.OK Then
            ' Finally we get to save all of our values back
            _ServerSideFirstRows = dsForm.ServerSideFirstRows
            _AddRowNumbers = dsForm.AddRowNumbers
            _DoNotRefreshBetween = dsForm.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = dsForm.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = dsForm.DoNotRefreshBetweenEnd
            _RemoveHTML = dsForm.RemoveHTML
            _RemoveLinefeeds = dsForm.RemoveLineFeeds
            _SortData = dsForm.SortData
            _SortColumn1 = dsForm.SortColumn1
            _SortColumn2 = dsForm.SortColumn2
            _SortColumn3 = dsForm.SortColumn3
            _SortAD1 = dsForm.SortAD1
            _SortAD2 = dsForm.SortAD2
            _SortAD3 = dsForm.SortAD3
            _SpecialRowSelection = dsForm.SpecialRowSelection
            _RowSelectionStartPosition = dsForm.RowSelectionStartPosition
            _RowSelectionNumberOfRows = dsForm.RowSelectionNumberOfRows
            _SpecialColumnSelection = dsForm.SpecialColumnSelection
            _ColumnSelection = dsForm.ColumnSelection
            _ColumnsRightToLeft = dsForm.ColumnsRightToLeft
            _RandomizeRows = dsForm.RandomizeRows
            _FilterData = dsForm.Filter
            _FilterString = dsForm.FilterText
        End If
        ' Disposed only after all values have been read back, because the reads go through the
        ' form's own properties.
        dsForm.Dispose()
    End Sub

End Class
