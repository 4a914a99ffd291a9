' Implements a dialog form for editing the settings of a Google Calendar data connection, with the
' selected calendar, day range, refresh rate and a group of advanced options. A caller assigns
' DataConnection: its values are copied into private fields and spinner controls, and setting
' Loaded then refreshes validity and button state. On Load, PopulateLists queries the Calendars
' table and fills the combo box, preselecting the stored calendar, so DataConnection must be
' assigned before the form loads. The Advanced button round-trips the option fields through a
' ConnectionOptions dialog, and OK closes only after TestConnection succeeds. Reading
' DataConnection afterwards rebuilds a connection from the fields and controls.
Imports System.IO
Imports System.Data.CData.GoogleCalendar
Public Class GoogleCalendar

#Region "Private variables"
    ''' <summary>
    ''' Set only through Loaded, whose setter also re-runs IsValid and SetControls.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' True when the authentication file existed at the last IsValid call; the file's contents are
    ''' not checked.
    ''' </summary>
    Private _valid As Boolean = False
    Private _separator As String = ControlChars.Tab
    Private _id As Double
    ''' <summary>
    ''' Name of the calendar to preselect. PopulateLists compares it with each row's Summary, so it
    ''' must hold a summary text rather than any other identifier.
    ''' </summary>
    Private _CalendarID As String
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean
    Private _DoNotRefreshBetween As Boolean
    ''' <summary>
    ''' The start and end of the no-refresh window are stored as Double and passed through unchanged
    ''' between the connection, this form and ConnectionOptions.
    ''' </summary>
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean
    Private _RemoveLinefeeds As Boolean
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    ''' <summary>
    ''' Sort direction codes: "D" selects the second entry of the matching direction combo box, and
    ''' any other non-null value selects the first.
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
    Private _RandomizeRows As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String
#End Region

#Region "Properties"
    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection object, so changes made to a returned instance are
            ' not kept here. Calendar, MinDays, MaxDays and RefreshRate come from the live
            ' controls, and the other settings come from the private fields.
            DataConnection = New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            DataConnection.Type = enumConnectionTypes.GoogleCalendar
            DataConnection.GoogleCalendar.Calendar = Calendar
            DataConnection.GoogleCalendar.MinDays = MinDays
            DataConnection.GoogleCalendar.MaxDays = MaxDays
            ' Continuous refresh is requested on every read, whatever the incoming connection
            ' held.
            DataConnection.GoogleCalendar.RefreshContinuously = True
            DataConnection.GoogleCalendar.RefreshRate = RefreshRate
            DataConnection.GoogleCalendar.ServerSideFirstRows = _ServerSideFirstRows
            DataConnection.GoogleCalendar.AddRowNumbers = _AddRowNumbers
            DataConnection.GoogleCalendar.DoNotRefreshBetween = _DoNotRefreshBetween
            DataConnection.GoogleCalendar.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            DataConnection.GoogleCalendar.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            DataConnection.GoogleCalendar.RemoveHTML = _RemoveHTML
            DataConnection.GoogleCalendar.RemoveLineFeeds = _RemoveLinefeeds
            DataConnection.GoogleCalendar.SortData = _SortData
            DataConnection.GoogleCalendar.SortColumn1 = _SortColumn1
            DataConnection.GoogleCalendar.SortColumn2 = _SortColumn2
            DataConnection.GoogleCalendar.SortColumn3 = _SortColumn3
            DataConnection.GoogleCalendar.SortAD1 = _SortAD1
            DataConnection.GoogleCalendar.SortAD2 = _SortAD2
            DataConnection.GoogleCalendar.SortAD3 = _SortAD3
            DataConnection.GoogleCalendar.SpecialRowSelection = _SpecialRowSelection
            DataConnection.GoogleCalendar.RowSelectionStartPosition = _RowSelectionStartPosition
            DataConnection.GoogleCalendar.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            DataConnection.GoogleCalendar.SpecialColumnSelection = _SpecialColumnSelection
            DataConnection.GoogleCalendar.ColumnSelection = _ColumnSelection
            DataConnection.GoogleCalendar.ColumnsRightToLeft = _ColumnsRightToLeft
            DataConnection.GoogleCalendar.Randomize = _RandomizeRows
            DataConnection.GoogleCalendar.FilterData = _FilterData
            DataConnection.GoogleCalendar.FilterString = _FilterString
        End Get
        Set(ByVal value As DataServer.DataConnection)
            ' The ID is copied even when the GoogleCalendar settings are Nothing, so the rebuilt
            ' connection keeps its identity while every other setting stays at its default.
            _id = value.ID
            If (Not value.GoogleCalendar Is Nothing) Then
                _CalendarID = value.GoogleCalendar.Calendar
                ' These go through the property setters, so MinDays and MaxDays values outside the
                ' spinner range are ignored and the spinner keeps its old value.
                MinDays = value.GoogleCalendar.MinDays
                MaxDays = value.GoogleCalendar.MaxDays
                RefreshRate = value.GoogleCalendar.RefreshRate
                _ServerSideFirstRows = value.GoogleCalendar.ServerSideFirstRows
                _AddRowNumbers = value.GoogleCalendar.AddRowNumbers
                _DoNotRefreshBetween = value.GoogleCalendar.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.GoogleCalendar.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.GoogleCalendar.DoNotRefreshBetweenEnd
                _RemoveHTML = value.GoogleCalendar.RemoveHTML
                _RemoveLinefeeds = value.GoogleCalendar.RemoveLineFeeds
                _SortData = value.GoogleCalendar.SortData
                _SortColumn1 = value.GoogleCalendar.SortColumn1
                _SortColumn2 = value.GoogleCalendar.SortColumn2
                _SortColumn3 = value.GoogleCalendar.SortColumn3
                _SortAD1 = value.GoogleCalendar.SortAD1
                _SortAD2 = value.GoogleCalendar.SortAD2
                _SortAD3 = value.GoogleCalendar.SortAD3
                _SpecialRowSelection = value.GoogleCalendar.SpecialRowSelection
                _RowSelectionStartPosition = value.GoogleCalendar.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.GoogleCalendar.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.GoogleCalendar.SpecialColumnSelection
                _ColumnSelection = value.GoogleCalendar.ColumnSelection
                _ColumnsRightToLeft = value.GoogleCalendar.ColumnsRightToLeft
                _RandomizeRows = value.GoogleCalendar.Randomize
                _FilterData = value.GoogleCalendar.FilterData
                _FilterString = value.GoogleCalendar.FilterString
            End If
            ' Runs whether or not settings were present, so validity and the Remove button are
            ' always refreshed after an assignment.
            Loaded = True
        End Set
    End Property

    Public Property Loaded() As Boolean
        Get
            Loaded = _loaded
        End Get
        Set(ByVal value As Boolean)
            ' Assignment triggers side effects: Valid is recalculated and the Remove button state
            ' is refreshed, even when the value is unchanged.
            _loaded = value
            IsValid()
            SetControls()
        End Set
    End Property

    Public Property Valid() As Boolean
        Get
            Valid = _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
        End Set
    End Property
#End Region

#Region "Private sub routines"
    ''' <summary>
    ''' Validity depends only on whether the authentication file exists at this moment; selected
    ''' values and connectivity are not considered.
    ''' </summary>
    Private Sub IsValid()
        Dim temp As Boolean = False

        If (File.Exists(GoogleCalendarAuthenticationFile)) Then
            temp = True
        End If
        Valid = temp
    End Sub
#End Region

#Region "Implementation"
    Public Overrides Function ToString() As String
        ' Returns a fixed label, whichever calendar is selected.
        Return "Google Calendar"
    End Function

    Public Property Calendar() As String
        Get
            ' The getter reads the combo box rather than _CalendarID, so it returns Nothing until
            ' PopulateLists has filled the list and a row is selected.
            If ComboBoxCalendars.SelectedIndex <> -1 Then
                Calendar = ComboBoxCalendars.SelectedItem.ToString
            Else
                Calendar = Nothing
            End If
        End Get
        Set(ByVal value As String)
            ' Storing the name does not change the combo box; it only takes effect at the next
            ' PopulateLists call.
            _CalendarID = value
        End Set
    End Property

    Public Property MinDays() As Integer
        Get
            ' NumericUpDown.Value is Decimal and is converted to Integer on return.
            MinDays = NumericUpDownMinDays.Value
        End Get
        Set(ByVal value As Integer)
            'First check that the new value is within the range of
            'the control. If not, leave the value as it is
            If NumericUpDownMinDays.Minimum <= value And _
                   value <= NumericUpDownMinDays.Maximum Then
                ' Example: a value above Maximum is ignored, so MinDays keeps returning the
                ' previous spinner value.
                NumericUpDownMinDays.Value = value
            End If
        End Set
    End Property

    Public Property MaxDays() As Integer
        Get
            MaxDays = NumericUpDownMaxDays.Value
        End Get
        Set(ByVal value As Integer)
            'First check that the new value is within the range of
            'the control. If not, leave the value as it is
            If NumericUpDownMaxDays.Minimum <= value And _
                   value <= NumericUpDownMaxDays.Maximum Then
                NumericUpDownMaxDays.Value = value
            End If
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            RefreshRate = NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal value As Double)
            ' Unlike MinDays and MaxDays there is no range check, so a value outside the spinner's
            ' Minimum to Maximum makes NumericUpDown raise ArgumentOutOfRangeException to the
            ' caller.
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property
#End Region

#Region "Private Event Procedure"
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The dialog stays open when the test fails; TestConnection has already shown the reason.
        If (TestConnection()) Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TextfileConnection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The Try covers the icon assignment as well, so a failure there is also reported as a
            ' calendar-list failure. PopulateLists shows its own message for most errors.
            Me.Icon = My.Resources.ProductIcon
            PopulateLists()
        Catch ex As Exception
            MsgBox("Failed to retrieve calendar list: " & ex.Message, vbExclamation + vbOKOnly, "DataPoint Standard")
        End Try
    End Sub

    Private Function TestConnection() As Boolean
        Dim retval As Boolean
        Try
            ' The wait cursor is reset only in the Catch block; on success the form closes
            ' straight after.
            Cursor.Current = Cursors.WaitCursor
            UseWaitCursor = True
            Using GoogleCalendarConnection As GoogleCalendarConnection = New GoogleCalendarConnection(GoogleCalendarConnectionString)
            GoogleCalendarConnection.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            GoogleCalendarConnection.Open()

            ' Query the selected calendar.
            Dim comm As GoogleCalendarCommand = GoogleCalendarConnection.CreateCommand()
            ' Closing brackets in the name are doubled so the name stays inside one bracketed
            ' identifier. Example: "Team]X" gives "SELECT * FROM [Team]]X]". With no calendar
            ' selected, SelectedItem is Nothing, ToString throws, and the Catch below reports it
            ' and returns False.
            comm.CommandText = "SELECT * FROM [" & ComboBoxCalendars.SelectedItem.ToString.Replace("]", "]]") & "]"
            comm.CommandType = CommandType.Text
            Dim adapter As GoogleCalendarDataAdapter = New GoogleCalendarDataAdapter
            adapter.SelectCommand = comm
            Dim table As DataTable = New DataTable
            adapter.Fill(table)
            ' The table was created before Fill, so success in practice means Fill completed
            ' without throwing.
            If (Not table Is Nothing) Then
                retval = True
            Else
                retval = False
            End If
            End Using
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
            MsgBox("Test failed. " & ex.Message, vbExclamation + vbOKOnly, "DataPoint Standard")
            retval = False
        End Try
        Return retval
    End Function

    Private Sub ButtonAdvanced_Click(sender As Object, e As EventArgs) Handles ButtonAdvanced.Click
        ' The saved option fields are copied into the dialog first, so it opens showing the
        ' current settings.
        Dim ConnectionOptions As ConnectionOptions = New ConnectionOptions
        ConnectionOptions.ServerSideFirstRows = _ServerSideFirstRows
        ConnectionOptions.AddRowNumbers = _AddRowNumbers
        ConnectionOptions.DoNotRefreshBetween = _DoNotRefreshBetween
        ConnectionOptions.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
        ConnectionOptions.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
        ConnectionOptions.RemoveHTML = _RemoveHTML
        ConnectionOptions.RemoveLineFeeds = _RemoveLinefeeds
        ConnectionOptions.SortData = _SortData
        ConnectionOptions.SpecialRowSelection = _SpecialRowSelection
        ConnectionOptions.RowSelectionStartPosition = _RowSelectionStartPosition
        ConnectionOptions.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
        ConnectionOptions.SpecialColumnSelection = _SpecialColumnSelection
        ConnectionOptions.ColumnSelection = _ColumnSelection
        ConnectionOptions.ColumnsRightToLeft = _ColumnsRightToLeft
        ConnectionOptions.RandomizeRows = _RandomizeRows
        ConnectionOptions.Filter = _FilterData
        ConnectionOptions.FilterText = _FilterString

        Try
            Cursor = Cursors.WaitCursor
            ' A provider for the currently selected calendar and day range fetches the columns and
            ' data, so the sort combo boxes can list real column names.
            Dim dp As DataProvider.GoogleCalendar = New DataProvider.GoogleCalendar(Globals.DataPoint.Application.ActivePresentation, True)
            dp.Calendar = Calendar
            dp.MinDays = MinDays
            dp.MaxDays = MaxDays
            ConnectionOptions.Columns = dp.Columns()
            ConnectionOptions.DataTable = dp.GetData
            ' Connection options
            If Not _SortColumn1 Is Nothing Then
                ' A saved sort column is selected only when the fetched columns still contain it;
                ' otherwise the combo box keeps its default.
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
            If Not _SortAD1 Is Nothing Then
                ' Only the exact code "D" maps to index 1. Example: "d" or "A" both select index
                ' 0, and Nothing leaves the combo box untouched.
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
        Catch ex As Exception
            'Be silent if failed - columns will be empty; the saved sort is still handed over
            ConnectionOptions.SortColumn1 = _SortColumn1
            ' When fetching fails, the saved sort settings are handed over as plain properties so
            ' they are not lost when the dialog returns them.
            ConnectionOptions.SortColumn2 = _SortColumn2
            ConnectionOptions.SortColumn3 = _SortColumn3
            ConnectionOptions.SortAD1 = _SortAD1
            ConnectionOptions.SortAD2 = _SortAD2
            ConnectionOptions.SortAD3 = _SortAD3
        Finally
            Cursor = Cursors.Default
        End Try
        ' Fields are overwritten only on OK; on Cancel every saved option stays as it was.
        If ConnectionOptions.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' Connection options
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
            _RandomizeRows = ConnectionOptions.RandomizeRows
            _FilterData = ConnectionOptions.Filter
            _FilterString = ConnectionOptions.FilterText
        End If
        ' The options dialog is disposed on both the OK and Cancel paths.
        ConnectionOptions.Dispose()
    End Sub

    Private Sub ButtonAuthenticate_Click(sender As Object, e As EventArgs) Handles ButtonAuthenticate.Click
        ' Authenticate with Google
        Try
            ' PopulateLists opens a connection with the shared connection string and reports its
            ' own failures, so this Catch only sees errors from IsValid or SetControls.
            PopulateLists()
            IsValid()
            SetControls()
        Catch ex As Exception
            LogMessageToFile("Failed to authenticate Google Calendar: " & ex.Message)
            MsgBox("Failed to authenticate Google Calendar: " & ex.Message, vbExclamation + vbOKOnly, "DataPoint Standard")
        End Try
    End Sub

    Private Sub ButtonRemoveAuth_Click(sender As Object, e As EventArgs) Handles ButtonRemoveAuth.Click
        Try
            ' The file is deleted only if it exists, so a second click does nothing. Valid keeps
            ' its last value until IsValid runs again.
            If File.Exists(GoogleCalendarAuthenticationFile) Then File.Delete(GoogleCalendarAuthenticationFile)
            ' Focus moves to the Authenticate button, the next action available once the file is
            ' gone.
            ButtonAuthenticate.Select()
            SetControls()
        Catch ex As Exception
            MsgBox("Failed to remove the authentication file: " & ex.Message, vbExclamation + vbOKOnly, "DataPoint Standard")
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so that refreshing the button state never interrupts the caller,
    ''' including the Loaded setter.
    ''' </summary>
    Private Sub SetControls()
        Try
            Dim AuthFile As String = GoogleCalendarAuthenticationFile()
            ' The Remove button is enabled exactly when the authentication file exists.
            If File.Exists(AuthFile) Then
                ButtonRemoveAuth.Enabled = True
            Else
                ButtonRemoveAuth.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PopulateLists()
        Try
            ' Clearing first means a repeated call, such as from Authenticate, rebuilds the list
            ' instead of appending duplicates.
            ComboBoxCalendars.Items.Clear()
            Dim ConnectionString As String = GoogleCalendarConnectionString()
            Using GoogleCalendarConnection As GoogleCalendarConnection = New GoogleCalendarConnection(ConnectionString)
            GoogleCalendarConnection.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            GoogleCalendarConnection.Open()

            ' Query for the list of calendars.
            Dim comm As GoogleCalendarCommand = GoogleCalendarConnection.CreateCommand()
            comm.CommandText = "SELECT * FROM [Calendars]"
            comm.CommandType = CommandType.Text
            Dim adapter As GoogleCalendarDataAdapter = New GoogleCalendarDataAdapter
            adapter.SelectCommand = comm
            Dim table As DataTable = New DataTable
            adapter.Fill(table)
            ' Starts at -1 and is raised after each successful Add, so it always holds the index
            ' of the last item added.
            Dim i As Integer = -1
            For Each row As DataRow In table.Rows
                Try
                    ComboBoxCalendars.Items.Add(row("Summary"))
                    i += 1
                    ' Example: rows "Work" and "Home" with _CalendarID "Home" give i = 1 on the
                    ' second row, so index 1 is selected. A row whose Add throws is skipped
                    ' without raising i, which keeps the indices aligned.
                    If _CalendarID = row("Summary") Then
                        ComboBoxCalendars.SelectedIndex = i
                    End If
                Catch ex As Exception

                End Try
            Next
            ' With no match, the first calendar is selected by default. If the query returned no
            ' rows, setting index 0 throws and the outer Catch reports it as a failed list.
            If ComboBoxCalendars.SelectedIndex = -1 Then
                ComboBoxCalendars.SelectedIndex = 0
            End If
            End Using
        Catch ex As Exception
            MsgBox("Failed to get a list of calendars: " & ex.Message, vbExclamation + vbOKOnly, "DataPoint Standard")
        End Try
    End Sub
#End Region

End Class
