' Dialog form that lets the user pick one table from an XML source fetched by path or URL, choose
' whether and how often it refreshes, and set advanced options, then hands all of it back as a
' DataConnection. Assigning DataConnection copies the option fields, then sets File, which
' downloads the source into the dspreview DataSet and lists its tables, then selects the saved
' table. The refresh settings live in the form's controls and the advanced options in private
' fields. Reading DataConnection rebuilds a fresh object from both. OK is enabled only while a
' table is selected.
Imports System.IO
Imports System.Net
Imports DP2010.DataServer

Public Class XMLTable

    Private _file As String
    Private _loaded As Boolean = False
    Private _valid As Boolean = False
    Private _id As Double
    ''' <summary>
    ''' The fields from here to _FilterString hold the advanced options between the incoming
    ''' DataConnection, the ConnectionOptions dialog and the outgoing DataConnection; no control on
    ''' this form shows them.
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
    ''' <summary>
    ''' Proxy settings are read by the File setter when it downloads, so they must hold their final
    ''' values before File is assigned.
    ''' </summary>
    Private _UseProxy As Boolean
    Private _ProxyServer As String
    Private _ProxyPort As String
    Private _ProxyUsername As String
    Private _ProxyPassword As String

    ''' <summary>
    ''' Holds every table read by the File setter; ButtonAdvanced_Click looks the selected table up
    ''' here so the options dialog can work with its columns.
    ''' </summary>
    Dim dspreview As New DataSet

    ''' <summary>
    ''' Returns a newly built DataConnection on each read, so changes made to the returned object do
    ''' not flow back into this form.
    ''' </summary>
    Property DataConnection As DataConnection
        Get
            ' The table name comes from the list selection and the refresh settings from the radio
            ' buttons and spin box, so the result reflects whatever the user last chose, not what
            ' was assigned.
            Dim result As New DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            result.Type = enumConnectionTypes.XMLFile
            result.XMLFile.Filename = File
            result.XMLFile.DataTable = Me.DataTable
            result.XMLFile.RefreshContinuously = True
            result.XMLFile.RefreshContinuously = Me.RefreshContinuously
            result.XMLFile.RefreshRate = Me.RefreshRate
            result.XMLFile.ServerSideFirstRows = _ServerSideFirstRows
            result.XMLFile.AddRowNumbers = _AddRowNumbers
            result.XMLFile.DoNotRefreshBetween = _DoNotRefreshBetween
            result.XMLFile.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            result.XMLFile.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            result.XMLFile.RemoveHTML = _RemoveHTML
            result.XMLFile.RemoveLineFeeds = _RemoveLinefeeds
            result.XMLFile.SortData = _SortData
            result.XMLFile.SortColumn1 = _SortColumn1
            result.XMLFile.SortColumn2 = _SortColumn2
            result.XMLFile.SortColumn3 = _SortColumn3
            result.XMLFile.SortAD1 = _SortAD1
            result.XMLFile.SortAD2 = _SortAD2
            result.XMLFile.SortAD3 = _SortAD3
            result.XMLFile.SpecialRowSelection = _SpecialRowSelection
            result.XMLFile.RowSelectionStartPosition = _RowSelectionStartPosition
            result.XMLFile.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            result.XMLFile.SpecialColumnSelection = _SpecialColumnSelection
            result.XMLFile.ColumnSelection = _ColumnSelection
            result.XMLFile.ColumnsRightToLeft = _ColumnsRightToLeft
            result.XMLFile.Randomize = _Randomize
            result.XMLFile.FilterData = _FilterData
            result.XMLFile.FilterString = _FilterString
            result.XMLFile.UseProxy = _UseProxy
            result.XMLFile.ProxyServer = _ProxyServer
            result.XMLFile.ProxyPort = _ProxyPort
            result.XMLFile.ProxyUsername = _ProxyUsername
            result.XMLFile.ProxyPassword = _ProxyPassword
            Return result
        End Get
        Set(ByVal value As DataConnection)
            ' Only the ID is kept when XMLFile is Nothing; every other field and control is left
            ' as it was.
            _id = value.ID
            If Not value.XMLFile Is Nothing Then
                ' Proxy fields are copied first because the File assignment below downloads at
                ' once and reads them.
                _UseProxy = value.XMLFile.UseProxy
                _ProxyServer = value.XMLFile.ProxyServer
                _ProxyPort = value.XMLFile.ProxyPort
                _ProxyUsername = value.XMLFile.ProxyUsername
                _ProxyPassword = value.XMLFile.ProxyPassword
                ' File fills ListBoxTables, so it must run before DataTable, whose setter can
                ' select only a name already in the list.
                File = value.XMLFile.Filename
                DataTable = value.XMLFile.DataTable
                RefreshContinuously = value.XMLFile.RefreshContinuously
                RefreshRate = value.XMLFile.RefreshRate
                _ServerSideFirstRows = value.XMLFile.ServerSideFirstRows
                _AddRowNumbers = value.XMLFile.AddRowNumbers
                _DoNotRefreshBetween = value.XMLFile.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.XMLFile.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.XMLFile.DoNotRefreshBetweenEnd
                _RemoveHTML = value.XMLFile.RemoveHTML
                _RemoveLinefeeds = value.XMLFile.RemoveLineFeeds
                _SortData = value.XMLFile.SortData
                _SortColumn1 = value.XMLFile.SortColumn1
                _SortColumn2 = value.XMLFile.SortColumn2
                _SortColumn3 = value.XMLFile.SortColumn3
                _SortAD1 = value.XMLFile.SortAD1
                _SortAD2 = value.XMLFile.SortAD2
                _SortAD3 = value.XMLFile.SortAD3
                _SpecialRowSelection = value.XMLFile.SpecialRowSelection
                _RowSelectionStartPosition = value.XMLFile.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.XMLFile.RowSelectionNumberOfRows
                _FilterData = value.XMLFile.FilterData
                _FilterString = value.XMLFile.FilterString
                _SpecialColumnSelection = value.XMLFile.SpecialColumnSelection
                _ColumnSelection = value.XMLFile.ColumnSelection
                _ColumnsRightToLeft = value.XMLFile.ColumnsRightToLeft
                _Randomize = value.XMLFile.Randomize
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting Loaded re-checks whether a table is selected, which in turn enables or disables OK.
    ''' </summary>
    Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal val As Boolean)
            _loaded = val
            IsValid()
        End Set
    End Property

    Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal val As Boolean)
            _valid = val
            OK_Button.Enabled = val
        End Set
    End Property

    ''' <summary>
    ''' A selection counts as valid as soon as any list entry is chosen; nothing else is checked.
    ''' </summary>
    Private Sub IsValid()
        Dim val As Boolean = False
        If ListBoxTables.SelectedIndex > -1 Then
            val = True
        End If
        Valid = val
    End Sub

    ''' <summary>
    ''' Gives the selected table name, which is Nothing when the list has no selection.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DataTable
    End Function

    Property File As String
        Get
            Return _file
        End Get
        Set(ByVal value As String)
            ' The path is stored before the download, so a failed download still leaves File
            ' returning the new value.
            _file = value
            ' URL is set
            If value.Length > 0 Then
                Try
                    ' An empty path skips the download entirely and leaves the table list as it
                    ' is.
                    Dim http As New WebClient()
                    System.Net.ServicePointManager.Expect100Continue = True
                    System.Net.ServicePointManager.SecurityProtocol = _
                        Net.SecurityProtocolType.Tls12
                    Try
                        If _UseProxy = False Then
                            http.Proxy = WebProxy.GetDefaultProxy
                            http.Credentials = WebProxy.GetDefaultProxy.Credentials
                            http.Proxy.Credentials = CredentialCache.DefaultCredentials
                        Else
                            ' If the proxy setup throws, for example because the port text is not
                            ' an integer, the catch below passes it on and nothing is downloaded.
                            http.Proxy = New WebProxy(_ProxyServer, CInt(_ProxyPort))
                            http.Proxy.Credentials = New NetworkCredential(_ProxyUsername, _ProxyPassword)
                            Dim auth As New NetworkCredential(_ProxyUsername, _ProxyPassword)
                            http.Proxy.Credentials = auth
                        End If
                    Catch ex As Exception When Not _UseProxy
                        ' Use IE settings
                    End Try
                    ' The raw value is passed through ReplaceSystemFolders together with the
                    ' active presentation's full name before it is fetched.
                    Dim myurl As String = ReplaceSystemFolders(value, Globals.DataPoint.Application.ActivePresentation.FullName)
                    Dim Str As New MemoryStream(http.DownloadData(myurl))

                    ' ReadXml infers the tables from the downloaded XML, and each table's name is
                    ' added to the list in the order the DataSet holds them.
                    dspreview.ReadXml(Str)
                    For Each table As DataTable In dspreview.Tables
                        ListBoxTables.Items.Add(table.TableName)
                    Next
                Catch e As Exception
                    ' Any failure in proxy setup, download or parsing surfaces as this one message
                    ' naming the source; the original exception is not attached.
                    Throw New Exception("Error reading datatables from url " & value)
                End Try
            End If
        End Set
    End Property

    Property DataTable As String
        Get
            ' Nothing, rather than an empty string, signals that no table is chosen.
            If ListBoxTables.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return ListBoxTables.SelectedItem.ToString
            End If
        End Get
        Set(ByVal value As String)
            ' Selects the first entry whose text equals the value; with no match the current
            ' selection is kept. Setting SelectedIndex raises SelectedIndexChanged, which re-runs
            ' IsValid and SetControls.
            For i As Integer = 0 To ListBoxTables.Items.Count - 1
                If ListBoxTables.Items.Item(i).ToString = value Then
                    ListBoxTables.SelectedIndex = i
                    Exit For
                End If
            Next i
        End Set
    End Property

    Property RefreshContinuously() As Boolean
        Get
            ' Only the continuous button is read; any state where it is unchecked counts as
            ' refreshing once.
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal value As Boolean)
            ' Both buttons are set explicitly so the pair stays consistent even when the value
            ' matches the current state.
            RadioButtonDataRefreshOnlyOnce.Checked = Not (value)
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property

    Property RefreshRate() As Double
        Get
            ' NumericUpDown stores a Decimal, converted here to and from Double; setting a value
            ' outside the control's Minimum or Maximum throws.
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Choosing a table both re-evaluates OK and refreshes the enabled state of the rate box.
    ''' </summary>
    Private Sub ListBoxTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxTables.SelectedIndexChanged
        IsValid()
        SetControls()
    End Sub

    Private Sub SetControls()
        ' The rate can only be edited while continuous refresh is chosen.
        NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub

    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub

    Private Sub XMLTable_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.Icon = My.Resources.ProductIcon
            With ListBoxTables
                ' Shrinks the list so its bottom sits 10 pixels above the refresh group; for
                ' example Top 20, Height 300 and group Top 250 give 320 > 250, so Height becomes
                ' 250 - 10 - 20 = 220.
                If .Top + .Height > GroupBoxRefreshRate.Top Then
                    .Height = GroupBoxRefreshRate.Top - 10 - .Top
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' Each option field is copied into the dialog; note the dialog names RandomizeRows, Filter
        ' and FilterText for _Randomize, _FilterData and _FilterString.
        Dim d As New ConnectionOptions
        Try
            Me.Cursor = Cursors.WaitCursor
            d.ServerSideFirstRows = _ServerSideFirstRows
            d.AddRowNumbers = _AddRowNumbers
            d.DoNotRefreshBetween = _DoNotRefreshBetween
            d.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            d.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            d.RemoveHTML = _RemoveHTML
            d.RemoveLineFeeds = _RemoveLinefeeds
            d.SortData = _SortData
            d.SortColumn1 = _SortColumn1
            d.SortColumn2 = _SortColumn2
            d.SortColumn3 = _SortColumn3
            d.SortAD1 = _SortAD1
            d.SortAD2 = _SortAD2
            d.SortAD3 = _SortAD3
            d.SpecialRowSelection = _SpecialRowSelection
            d.RowSelectionStartPosition = _RowSelectionStartPosition
            d.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            d.SpecialColumnSelection = _SpecialColumnSelection
            d.ColumnSelection = _ColumnSelection
            d.ColumnsRightToLeft = _ColumnsRightToLeft
            d.RandomizeRows = _Randomize
            d.Filter = _FilterData
            d.FilterText = _FilterString
            ' With no table selected, SelectedItem is Nothing and this call throws. The empty
            ' Catch then leaves d holding the options copied above.
            If Not dspreview Is Nothing AndAlso dspreview.Tables.Contains(ListBoxTables.SelectedItem.ToString) Then
                d.DataTable = dspreview.Tables(ListBoxTables.SelectedItem.ToString)
                ' A saved sort column is selected only when that column exists in the chosen
                ' table's combo box, so a stale name is left unselected.
                If Not _SortColumn1 Is Nothing Then
                    If d.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                        d.ComboBoxSortColumn1.SelectedItem = _SortColumn1
                    End If
                End If
                If Not _SortColumn2 Is Nothing Then
                    If d.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then d.ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If
                If Not _SortColumn3 Is Nothing Then
                    If d.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then d.ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If
                If Not _SortAD1 Is Nothing Then
                    ' Only the exact text "D" selects index 1; any other non-Nothing text selects
                    ' index 0, and Nothing leaves the combo untouched.
                    If _SortAD1 = "D" Then
                        d.ComboBoxSortAD1.SelectedIndex = 1
                    Else
                        d.ComboBoxSortAD1.SelectedIndex = 0
                    End If
                End If
                If Not _SortAD2 Is Nothing Then
                    If _SortAD2 = "D" Then
                        d.ComboBoxSortAD2.SelectedIndex = 1
                    Else
                        d.ComboBoxSortAD2.SelectedIndex = 0
                    End If
                End If
                If Not _SortAD3 Is Nothing Then
                    If _SortAD3 = "D" Then
                        d.ComboBoxSortAD3.SelectedIndex = 1
                    Else
                        d.ComboBoxSortAD3.SelectedIndex = 0
                    End If
                End If
            End If
        Catch
        Finally
            ' The wait cursor is restored even if preparing the dialog failed, and the dialog is
            ' still shown afterwards.
            Me.Cursor = Cursors.Default
        End Try
        ' Fields change only when the user confirms; cancelling keeps the values from before the
        ' dialog opened.
        If d.ShowDialog = DialogResult.OK Then
            _ServerSideFirstRows = d.ServerSideFirstRows
            _AddRowNumbers = d.AddRowNumbers
            _DoNotRefreshBetween = d.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = d.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = d.DoNotRefreshBetweenEnd
            _RemoveHTML = d.RemoveHTML
            _RemoveLinefeeds = d.RemoveLineFeeds
            _SortData = d.SortData
            _SortColumn1 = d.SortColumn1
            _SortColumn2 = d.SortColumn2
            _SortColumn3 = d.SortColumn3
            _SortAD1 = d.SortAD1
            _SortAD2 = d.SortAD2
            _SortAD3 = d.SortAD3
            _SpecialRowSelection = d.SpecialRowSelection
            _RowSelectionStartPosition = d.RowSelectionStartPosition
            _RowSelectionNumberOfRows = d.RowSelectionNumberOfRows
            _SpecialColumnSelection = d.SpecialColumnSelection
            _ColumnSelection = d.ColumnSelection
            _ColumnsRightToLeft = d.ColumnsRightToLeft
            _Randomize = d.RandomizeRows
            _FilterData = d.Filter
            _FilterString = d.FilterText
        End If
        ' The dialog is disposed only after its values have been read back.
        d.Dispose()
    End Sub
End Class
