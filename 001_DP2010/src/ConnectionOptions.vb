''' <summary>
''' The advanced options every connection dialog offers (its Advanced button): which rows and
''' columns to keep, sorting, a row filter, text clean-up and a daily period without refresh. The
''' caller fills the properties and the sort combo boxes, and reads them back on OK.
''' </summary>
Public Class ConnectionOptions

    Public Sub New()
        InitializeComponent()
        ' The direction boxes start on their first entry, which SortAD1 to SortAD3 read as
        ' ascending. The two pause times start at midnight, which is 0 minutes.
        ComboBoxSortAD1.SelectedIndex = 0
        ComboBoxSortAD2.SelectedIndex = 0
        ComboBoxSortAD3.SelectedIndex = 0
        DoNotRefreshBetweenBegin = 0
        DoNotRefreshBetweenEnd = 0
    End Sub

#Region " Columns "

    ''' <summary>
    ''' The column names the sort combo boxes offer, after an empty entry for no sorting on that
    ''' level. Setting it clears their selection.
    ''' </summary>
    Public WriteOnly Property Columns() As List(Of String)
        Set(value As List(Of String))
            ' All three sort levels get the same list. The leading empty item reads back through
            ' SortColumn as no sorting. Clearing the items drops any current selection, so Columns
            ' must be set before the SortColumn properties.
            For Each c As ComboBox In New ComboBox() {ComboBoxSortColumn1, ComboBoxSortColumn2, ComboBoxSortColumn3}
                c.Items.Clear()
                c.Items.Add("")
                ' A Nothing list leaves the blank entry alone in each box.
                If value IsNot Nothing Then
                    For Each Name As String In value
                        c.Items.Add(Name)
                    Next
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Backing store for DataTable. CheckOptions reads it directly to try the filter, and while it
    ''' is Nothing that trial is skipped.
    ''' </summary>
    Private _DataTable As DataTable
    ''' <summary>
    ''' A sample of the connection's data: its columns fill the sort combo boxes, and OK tries the
    ''' filter on it.
    ''' </summary>
    Public Property DataTable() As DataTable
        Get
            Return _DataTable
        End Get
        Set(value As DataTable)
            _DataTable = value
            ' Setting Nothing leaves the combo box lists as they are. A table replaces them with
            ' its column names in column order; for example, columns Name and Amount give "",
            ' Name, Amount.
            If value IsNot Nothing Then
                Columns = (From c As DataColumn In value.Columns Select c.ColumnName).ToList
            End If
        End Set
    End Property

#End Region

#Region " Properties "

    Public Property ServerSideFirstRows() As Double
        Get
            Return NumericUpDownServerSideFirstRows.Value
        End Get
        Set(value As Double)
            ' NumericUpDown throws ArgumentOutOfRangeException for a value outside its Minimum and
            ' Maximum. Of these setters, only RowSelectionStartPosition and TimeOut raise low
            ' values before assigning.
            NumericUpDownServerSideFirstRows.Value = value
        End Set
    End Property

    Public Property AddRowNumbers() As Boolean
        Get
            Return CheckBoxAddRowNumbers.Checked
        End Get
        Set(value As Boolean)
            CheckBoxAddRowNumbers.Checked = value
        End Set
    End Property

    Public Property RandomizeRows() As Boolean
        Get
            Return CheckBoxRandomizeRows.Checked
        End Get
        Set(value As Boolean)
            CheckBoxRandomizeRows.Checked = value
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return CheckBoxSpecialRowSelection.Checked
        End Get
        Set(value As Boolean)
            CheckBoxSpecialRowSelection.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The first row kept, counting from 1; a stored 0 shows as 1.
    ''' </summary>
    Public Property RowSelectionStartPosition() As Double
        Get
            Return NumericUpDownRowSelectionStartPosition.Value
        End Get
        Set(value As Double)
            NumericUpDownRowSelectionStartPosition.Value = Math.Max(1, value)
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return NumericUpDownRowSelectionNumberOfRows.Value
        End Get
        Set(value As Double)
            NumericUpDownRowSelectionNumberOfRows.Value = value
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return CheckBoxSpecialColumnSelection.Checked
        End Get
        Set(value As Boolean)
            CheckBoxSpecialColumnSelection.Checked = value
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return TextBoxColumnSelection.Text
        End Get
        Set(value As String)
            TextBoxColumnSelection.Text = value
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return CheckBoxColumnsRightToLeft.Checked
        End Get
        Set(value As Boolean)
            CheckBoxColumnsRightToLeft.Checked = value
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return CheckBoxSortData.Checked
        End Get
        Set(value As Boolean)
            CheckBoxSortData.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The column each sort level uses, "" for none. A stored column missing from the list is
    ''' added to it, so that it is kept.
    ''' </summary>
    Public Property SortColumn1() As String
        Get
            Return SortColumn(ComboBoxSortColumn1)
        End Get
        Set(value As String)
            SetSortColumn(ComboBoxSortColumn1, value)
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return SortColumn(ComboBoxSortColumn2)
        End Get
        Set(value As String)
            SetSortColumn(ComboBoxSortColumn2, value)
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return SortColumn(ComboBoxSortColumn3)
        End Get
        Set(value As String)
            SetSortColumn(ComboBoxSortColumn3, value)
        End Set
    End Property

    Private Function SortColumn(ByVal c As ComboBox) As String
        ' No selection reads as "", the same as choosing the blank first entry. This covers a box
        ' cleared by SetSortColumn.
        If c.SelectedItem Is Nothing Then Return ""
        Return c.SelectedItem.ToString
    End Function

    Private Sub SetSortColumn(ByVal c As ComboBox, ByVal value As String)
        ' Nothing and "" both clear the selection instead of picking the blank item; SortColumn
        ' returns "" in both cases.
        If If(value, "") = "" Then
            c.SelectedIndex = -1
            Exit Sub
        End If
        ' Contains compares with Equals, so a name that differs only in letter case is added as a
        ' separate entry.
        If Not c.Items.Contains(value) Then c.Items.Add(value)
        c.SelectedItem = value
    End Sub

    ''' <summary>
    ''' "D" for descending, "A" for ascending, as the providers' sort reads them.
    ''' </summary>
    Public Property SortAD1() As String
        Get
            ' Any index other than 1 reads as ascending, including -1 for no selection.
            Return If(ComboBoxSortAD1.SelectedIndex = 1, "D", "A")
        End Get
        Set(value As String)
            ' Only exactly "D" selects descending; "d", "" or Nothing select ascending.
            ComboBoxSortAD1.SelectedIndex = If(value = "D", 1, 0)
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return If(ComboBoxSortAD2.SelectedIndex = 1, "D", "A")
        End Get
        Set(value As String)
            ComboBoxSortAD2.SelectedIndex = If(value = "D", 1, 0)
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return If(ComboBoxSortAD3.SelectedIndex = 1, "D", "A")
        End Get
        Set(value As String)
            ComboBoxSortAD3.SelectedIndex = If(value = "D", 1, 0)
        End Set
    End Property

    Public Property Filter() As Boolean
        Get
            Return CheckBoxFilter.Checked
        End Get
        Set(value As Boolean)
            CheckBoxFilter.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' A row filter such as "Amount > 100 AND Region = 'North'".
    ''' </summary>
    Public Property FilterText() As String
        Get
            Return TextBoxFilterText.Text
        End Get
        Set(value As String)
            TextBoxFilterText.Text = value
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return CheckBoxRemoveHTML.Checked
        End Get
        Set(value As Boolean)
            CheckBoxRemoveHTML.Checked = value
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return CheckBoxRemoveLineFeeds.Checked
        End Get
        Set(value As Boolean)
            CheckBoxRemoveLineFeeds.Checked = value
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return CheckBoxDoNotRefreshBetween.Checked
        End Get
        Set(value As Boolean)
            CheckBoxDoNotRefreshBetween.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Minutes after midnight, as the providers keep it (20:00 is 1200).
    ''' </summary>
    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return MinutesAfterMidnight(DateTimePickerDoNotRefreshBetweenBegin)
        End Get
        Set(value As Double)
            ' Mod 1440 wraps the value into one day, so 1500 sets 01:00. A negative value lands on
            ' the previous day: -60 sets 23:00 and reads back as 1380.
            DateTimePickerDoNotRefreshBetweenBegin.Value = Today.AddMinutes(value Mod 1440)
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return MinutesAfterMidnight(DateTimePickerDoNotRefreshBetweenEnd)
        End Get
        Set(value As Double)
            DateTimePickerDoNotRefreshBetweenEnd.Value = Today.AddMinutes(value Mod 1440)
        End Set
    End Property

    Private Function MinutesAfterMidnight(ByVal Picker As DateTimePicker) As Double
        ' Seconds and the date are dropped, so a picker showing 20:00:45 gives 1200.
        Return Picker.Value.Hour * 60 + Picker.Value.Minute
    End Function

    ''' <summary>
    ''' The query time-out in seconds (the database connections' QueryTimeOut).
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return NumericUpDownTimeOut.Value
        End Get
        Set(value As Integer)
            ' A negative time-out is stored as 0.
            NumericUpDownTimeOut.Value = Math.Max(0, value)
        End Set
    End Property

    Public Property IncludeBodies() As Boolean
        Get
            Return CheckBoxIncludeBodies.Checked
        End Get
        Set(value As Boolean)
            CheckBoxIncludeBodies.Checked = value
        End Set
    End Property

    Public Property IncludeRecurrences() As Boolean
        Get
            Return CheckBoxIncludeRecurrences.Checked
        End Get
        Set(value As Boolean)
            CheckBoxIncludeRecurrences.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' This stays None until set, so on Load SetControls hides the mail options for a caller that
    ''' never sets ConnectionType.
    ''' </summary>
    Private _ConnectionType As enumConnectionTypes = enumConnectionTypes.None
    ''' <summary>
    ''' The type of the connection the options are for; the mail options are offered only for
    ''' Exchange.
    ''' </summary>
    Public Property ConnectionType() As enumConnectionTypes
        Get
            Return _ConnectionType
        End Get
        Set(value As enumConnectionTypes)
            _ConnectionType = value
            ' Visibility updates at once, and Load runs SetControls again. Setting this before
            ' ShowDialog therefore gives the same result as a later call.
            SetControls()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Shows the options of Provider, any data provider with the usual option properties, and
    ''' writes them back into it on OK. Columns fill the sort lists. Returns whether OK was chosen.
    ''' </summary>
    Public Shared Function EditProviderOptions(ByVal Provider As Object, ByVal Columns As List(Of String)) As Boolean
        ' Provider is late bound, so each property named below is looked up at run time and must
        ' exist on it. DataTable is never set on this dialog, so the filter is checked only for
        ' being empty, not tried on data.
        Using d As New ConnectionOptions
        ' Columns must come first, because setting it clears the sort lists and would wipe the
        ' SortColumn values assigned below.
        d.Columns = Columns
        d.ServerSideFirstRows = Provider.ServerSideFirstRows
        d.AddRowNumbers = Provider.AddRowNumbers
        d.DoNotRefreshBetween = Provider.DoNotRefreshBetween
        ' The times are copied even when DoNotRefreshBetween is off, so stored times survive while
        ' the option is unticked.
        d.DoNotRefreshBetweenBegin = Provider.DoNotRefreshBetweenBegin
        d.DoNotRefreshBetweenEnd = Provider.DoNotRefreshBetweenEnd
        d.RemoveHTML = Provider.RemoveHTML
        d.RemoveLineFeeds = Provider.RemoveLineFeeds
        d.SortData = Provider.SortData
        d.SortColumn1 = Provider.SortColumn1
        d.SortColumn2 = Provider.SortColumn2
        d.SortColumn3 = Provider.SortColumn3
        d.SortAD1 = Provider.SortAD1
        d.SortAD2 = Provider.SortAD2
        d.SortAD3 = Provider.SortAD3
        d.SpecialRowSelection = Provider.SpecialRowSelection
        ' A stored start position of 0 shows as 1, so after OK the provider receives 1.
        d.RowSelectionStartPosition = Provider.RowSelectionStartPosition
        d.RowSelectionNumberOfRows = Provider.RowSelectionNumberOfRows
        d.SpecialColumnSelection = Provider.SpecialColumnSelection
        d.ColumnSelection = Provider.ColumnSelection
        d.ColumnsRightToLeft = Provider.ColumnsRightToLeft
        ' The names differ here: RandomizeRows maps to Randomize, Filter to FilterData, and
        ' FilterText to FilterString.
        d.RandomizeRows = Provider.Randomize
        d.Filter = Provider.FilterData
        d.FilterText = Provider.FilterString
        ' Cancel or closing the window returns False with Provider untouched, since nothing is
        ' written back before this point. The Using block disposes the dialog on every return.
        If d.ShowDialog <> DialogResult.OK Then Return False
        ' Every option is written back, including ones whose checkbox is off. Their values are
        ' kept for when the option is ticked again.
        Provider.ServerSideFirstRows = d.ServerSideFirstRows
        Provider.AddRowNumbers = d.AddRowNumbers
        Provider.DoNotRefreshBetween = d.DoNotRefreshBetween
        Provider.DoNotRefreshBetweenBegin = d.DoNotRefreshBetweenBegin
        Provider.DoNotRefreshBetweenEnd = d.DoNotRefreshBetweenEnd
        Provider.RemoveHTML = d.RemoveHTML
        Provider.RemoveLineFeeds = d.RemoveLineFeeds
        Provider.SortData = d.SortData
        Provider.SortColumn1 = d.SortColumn1
        Provider.SortColumn2 = d.SortColumn2
        Provider.SortColumn3 = d.SortColumn3
        Provider.SortAD1 = d.SortAD1
        Provider.SortAD2 = d.SortAD2
        Provider.SortAD3 = d.SortAD3
        Provider.SpecialRowSelection = d.SpecialRowSelection
        Provider.RowSelectionStartPosition = d.RowSelectionStartPosition
        Provider.RowSelectionNumberOfRows = d.RowSelectionNumberOfRows
        Provider.SpecialColumnSelection = d.SpecialColumnSelection
        Provider.ColumnSelection = d.ColumnSelection
        Provider.ColumnsRightToLeft = d.ColumnsRightToLeft
        Provider.Randomize = d.RandomizeRows
        Provider.FilterData = d.Filter
        Provider.FilterString = d.FilterText
        Return True
        End Using
    End Function

#Region " EventHandlers "

    ''' <summary>
    ''' Each input is enabled only while its own checkbox is ticked. Disabled inputs keep their
    ''' values, and those values are still read and saved.
    ''' </summary>
    Private Sub SetControls()
        NumericUpDownRowSelectionStartPosition.Enabled = SpecialRowSelection
        NumericUpDownRowSelectionNumberOfRows.Enabled = SpecialRowSelection
        TextBoxColumnSelection.Enabled = SpecialColumnSelection
        For Each c As ComboBox In New ComboBox() {ComboBoxSortColumn1, ComboBoxSortColumn2, ComboBoxSortColumn3, ComboBoxSortAD1, ComboBoxSortAD2, ComboBoxSortAD3}
            c.Enabled = SortData
        Next
        TextBoxFilterText.Enabled = Filter
        DateTimePickerDoNotRefreshBetweenBegin.Enabled = DoNotRefreshBetween
        DateTimePickerDoNotRefreshBetweenEnd.Enabled = DoNotRefreshBetween
        ' The two mail options are visible only for Exchange connections.
        CheckBoxIncludeBodies.Visible = _ConnectionType = enumConnectionTypes.MicrosoftExchange
        CheckBoxIncludeRecurrences.Visible = _ConnectionType = enumConnectionTypes.MicrosoftExchange
    End Sub

    ''' <summary>
    ''' One handler serves the five checkboxes that gate other inputs. The remaining checkboxes gate
    ''' nothing and need no handler.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxSpecialRowSelection.CheckedChanged, CheckBoxSpecialColumnSelection.CheckedChanged, CheckBoxSortData.CheckedChanged, CheckBoxFilter.CheckedChanged, CheckBoxDoNotRefreshBetween.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' A checked option needs its value: a column selection, a sort column, a filter. A filter is
    ''' also tried on the sample data, so a misspelt column is found here and not at refresh.
    ''' </summary>
    Private Function CheckOptions(ByRef Message As String) As Boolean
        ' The checks run in order and stop at the first failure, so only one message shows.
        ' Sorting needs at least one of the three levels set; for example, a column on level 2
        ' alone passes.
        If SpecialColumnSelection AndAlso ColumnSelection.Trim = "" Then
            Message = "Enter the columns to keep."
        ElseIf SortData AndAlso SortColumn1 = "" AndAlso SortColumn2 = "" AndAlso SortColumn3 = "" Then
            Message = "Select a column to sort on."
        ElseIf Filter AndAlso FilterText.Trim = "" Then
            Message = "Enter the filter."
        ElseIf Filter AndAlso _DataTable IsNot Nothing Then
            Try
                ' Assigning RowFilter parses the expression against the table's columns and throws
                ' on bad syntax or an unknown column. The view is used only for this trial and
                ' then discarded.
                Dim View As New DataView(_DataTable)
                View.RowFilter = FilterText
            Catch ex As Exception
                ' Presentation variables (names between backticks) are filled in at refresh; a filter
                ' using them is not tried here.
                If Not FilterText.Contains("`") Then Message = "The filter is not valid. " & ex.Message
            End Try
        End If
        ' The result is valid only if no branch set Message, so callers must pass it in empty, as
        ' OK_Button_Click does.
        Return Message = ""
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim Message As String = ""
        If Not CheckOptions(Message) Then
            ' When message boxes are switched off, an invalid entry leaves the dialog open with no
            ' text shown.
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Message, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        ' ShowDialog returns this value, and EditProviderOptions writes back to the provider only
        ' when it is OK.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ConnectionOptions_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' SetControls runs again here so the enabled and visible states match properties set
        ' before the dialog was shown.
        Me.Icon = My.Resources.ProductIcon
        SetControls()
    End Sub

#End Region

End Class
