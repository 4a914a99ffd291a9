' Edits a Yammer data connection in a dialog form. The DataConnection setter copies a connection's
' credentials and options into the form, fetches the Yammer groups for the access token into
' ListBoxGroups and the ordered map nvgroups, then selects the saved group. The getter builds a
' new connection from the current controls and fields. A group is identified by its position, so
' the list box rows and the nvgroups entries must stay in the same order. Advanced options are
' kept in private fields that round-trip through the ConnectionOptions dialog, and IsValid decides
' whether the OK button is enabled.
Imports DP2010.DataServer

Public Class MicrosoftYammerList

    Public Property DataConnection() As DataConnection
        Get
            ' Each read builds a new Query-level connection bound to the active presentation and
            ' the stored _id, so changes made to the returned object do not reach the form. Group,
            ' refresh mode and rate are read live from the controls through the properties below.
            Dim d As New DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            d.Type = enumConnectionTypes.MicrosoftYammer
            d.MicrosoftYammer.Server = Me.Server
            d.MicrosoftYammer.Username = Me.Username
            d.MicrosoftYammer.Password = Me.Password
            d.MicrosoftYammer.AccessToken = Me.AccessToken
            d.MicrosoftYammer.Group = Me.Group
            d.MicrosoftYammer.RefreshContinuously = True
            d.MicrosoftYammer.RefreshContinuously = Me.RefreshContinuously
            d.MicrosoftYammer.RefreshRate = Me.RefreshRate

            ' The advanced options come straight from the fields, which hold the values loaded by
            ' the setter until the user accepts the ConnectionOptions dialog.
            d.MicrosoftYammer.ServerSideFirstRows = _ServerSideFirstRows
            d.MicrosoftYammer.AddRowNumbers = _AddRowNumbers
            d.MicrosoftYammer.DoNotRefreshBetween = _DoNotRefreshBetween
            d.MicrosoftYammer.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            d.MicrosoftYammer.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            d.MicrosoftYammer.RemoveHTML = _RemoveHTML
            d.MicrosoftYammer.RemoveLineFeeds = _RemoveLinefeeds
            d.MicrosoftYammer.SortData = _SortData
            d.MicrosoftYammer.SortColumn1 = _SortColumn1
            d.MicrosoftYammer.SortColumn2 = _SortColumn2
            d.MicrosoftYammer.SortColumn3 = _SortColumn3
            d.MicrosoftYammer.SortAD1 = _SortAD1
            d.MicrosoftYammer.SortAD2 = _SortAD2
            d.MicrosoftYammer.SortAD3 = _SortAD3
            d.MicrosoftYammer.SpecialRowSelection = _SpecialRowSelection
            d.MicrosoftYammer.RowSelectionStartPosition = _RowSelectionStartPosition
            d.MicrosoftYammer.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            d.MicrosoftYammer.SpecialColumnSelection = _SpecialColumnSelection
            d.MicrosoftYammer.ColumnSelection = _ColumnSelection
            d.MicrosoftYammer.ColumnsRightToLeft = _ColumnsRightToLeft
            d.MicrosoftYammer.Randomize = _Randomize
            ' filter
            d.MicrosoftYammer.FilterData = _FilterData
            d.MicrosoftYammer.FilterString = _FilterString

            Return d
        End Get
        Set(ByVal Value As DataConnection)
            ' The ID is kept even when the connection carries no Yammer settings; in that case all
            ' other form state is left as it was.
            _id = Value.ID
            If Not (Value.MicrosoftYammer Is Nothing) Then
                Me.Server = Value.MicrosoftYammer.Server
                Me.Username = Value.MicrosoftYammer.Username
                Me.Password = Value.MicrosoftYammer.Password
                Me.AccessToken = Value.MicrosoftYammer.AccessToken

                Try
                    ' Groups are fetched only when both username and password are set. Otherwise
                    ' the list is left as it is, and the later Group assignment can match only
                    ' entries already in nvgroups.
                    If Me.Username IsNot Nothing And Me.Password IsNot Nothing Then
                        ' The wait cursor covers the remote group request.
                        Cursor.Current = Cursors.WaitCursor
                        UseWaitCursor = True

                        Dim d As New DataConnection(Globals.DataPoint.Application.ActivePresentation, -1, "", enumConnectionLevel.Connection, -1)
                        d.Type = enumConnectionTypes.MicrosoftYammer
                        Dim c As DataProvider.MicrosoftYammer = d.MicrosoftYammer
                        c.Username = Me.Username
                        c.Password = Me.Password
                        c.AccessToken = Me.AccessToken

                        ' Groups are added in the order the service returns them, and that order
                        ' fixes both the list box rows and the nvgroups positions that Group maps
                        ' between.
                        Dim groups As List(Of YammerAPIInt.Data.YammerGroup) = DataProvider.MicrosoftYammer.GetGroups(Me.AccessToken)
                        ' nvgroups is replaced with a new map keyed by group ID, with the group
                        ' name as value.
                        nvgroups = New Specialized.OrderedDictionary
                        For Each group As YammerAPIInt.Data.YammerGroup In groups
                            ' A name already in the list is shown once, yet every ID is still
                            ' added to nvgroups. Add throws on a repeated ID, and the
                            ' empty Catch then ends the fill early.
                            If Not ListBoxGroups.Items.Contains(group.Name) Then
                                ListBoxGroups.Items.Add(group.Name)
                            End If
                            nvgroups.Add(group.ID, group.Name)
                        Next
                    End If
                Catch ex As Exception

                Finally
                    ' Any exception from the fetch is swallowed, so the remaining settings below
                    ' still load. This block restores the cursor either way.
                    Cursor.Current = Cursors.Default
                    UseWaitCursor = False
                End Try

                ' Group is assigned only after the list is filled because its setter looks the ID
                ' up in nvgroups. An ID that is not found still checks the specific-group radio
                ' but leaves the list selection unchanged.
                Me.Group = Value.MicrosoftYammer.Group
                ' RefreshContinuously sets both refresh radio buttons. RefreshRate goes into a
                ' NumericUpDown, which throws if the value lies outside its Minimum and Maximum,
                ' and that exception is not caught here.
                Me.RefreshContinuously = Value.MicrosoftYammer.RefreshContinuously
                Me.RefreshRate = Value.MicrosoftYammer.RefreshRate

                _ServerSideFirstRows = Value.MicrosoftYammer.ServerSideFirstRows
                _AddRowNumbers = Value.MicrosoftYammer.AddRowNumbers
                _DoNotRefreshBetween = Value.MicrosoftYammer.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = Value.MicrosoftYammer.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = Value.MicrosoftYammer.DoNotRefreshBetweenEnd
                _RemoveHTML = Value.MicrosoftYammer.RemoveHTML
                _RemoveLinefeeds = Value.MicrosoftYammer.RemoveLineFeeds
                _SortData = Value.MicrosoftYammer.SortData
                _SortColumn1 = Value.MicrosoftYammer.SortColumn1
                _SortColumn2 = Value.MicrosoftYammer.SortColumn2
                _SortColumn3 = Value.MicrosoftYammer.SortColumn3
                _SortAD1 = Value.MicrosoftYammer.SortAD1
                _SortAD2 = Value.MicrosoftYammer.SortAD2
                _SortAD3 = Value.MicrosoftYammer.SortAD3
                _SpecialRowSelection = Value.MicrosoftYammer.SpecialRowSelection
                _RowSelectionStartPosition = Value.MicrosoftYammer.RowSelectionStartPosition
                _RowSelectionNumberOfRows = Value.MicrosoftYammer.RowSelectionNumberOfRows
                _FilterData = Value.MicrosoftYammer.FilterData
                _FilterString = Value.MicrosoftYammer.FilterString
                _SpecialColumnSelection = Value.MicrosoftYammer.SpecialColumnSelection
                _ColumnSelection = Value.MicrosoftYammer.ColumnSelection
                _ColumnsRightToLeft = Value.MicrosoftYammer.ColumnsRightToLeft
                _Randomize = Value.MicrosoftYammer.Randomize

                ' Runs last so the OK button reflects the group selection and radio state just
                ' restored.
                IsValid()
            End If
        End Set
    End Property

    ' stores the data connection id
    Private _id As Double

#Region "Properties"
    Private _loaded As Boolean = False
    Private _valid As Boolean = False

    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal Value As Boolean)
            ' Setting Loaded re-evaluates validity, so the OK button state is refreshed.
            _loaded = Value
            IsValid()
        End Set
    End Property

    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal Value As Boolean)
            ' Valid drives the OK button's Enabled state directly.
            _valid = Value
            Me.OK_Button.Enabled = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The result is valid when "all groups" is chosen, or when "one specific group" is chosen and
    ''' the list has a selection. Any other state, including neither radio being checked, disables
    ''' OK. Example: specific group checked with SelectedIndex -1 gives False.
    ''' </summary>
    Private Sub IsValid()
        Dim val As Boolean = False

        If RadioButtonAllGroups.Checked Then
            val = True
        Else
            If RadioButtonOneSpecificGroup.Checked Then
                If ListBoxGroups.SelectedIndex > -1 Then
                    val = True
                End If
            End If
        End If

        Valid = val
    End Sub

    ''' <summary>
    ''' Returns the selected group's display name, not its ID, or an empty string when nothing is
    ''' selected.
    ''' </summary>
    Public Overrides Function ToString() As String
        If ListBoxGroups.SelectedIndex = -1 Then
            Return ""
        End If

        Return ListBoxGroups.SelectedItem.ToString
    End Function

#Region "Connection settings"
    ''' <summary>
    ''' Server, Username, Password and AccessToken are plain stored values carried through the
    ''' DataConnection round trip. AccessToken is also what the group fetch and the advanced-options
    ''' preview use.
    ''' </summary>
    Private _server As String
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property

    Private _username As String
    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Private _password As String
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Private _accesstoken As String
    Public Property AccessToken() As String
        Get
            Return _accesstoken
        End Get
        Set(ByVal value As String)
            _accesstoken = value
        End Set
    End Property

    ''' <summary>
    ''' Maps group ID (key) to group name (value) in insertion order. Each entry's position must
    ''' match the row of the same group in ListBoxGroups.
    ''' </summary>
    Private nvgroups As New Specialized.OrderedDictionary
    Public Property Group() As String
        Get
            ' "All groups" is encoded as an empty string, the same value the setter turns back
            ' into the all-groups radio.
            If RadioButtonAllGroups.Checked Then
                Return ""
            End If

            If ListBoxGroups.SelectedItem IsNot Nothing Then
                ' Walks the entries to the one at the list box's selected position and returns its
                ' key as a string. Example: with three groups loaded and the second row selected,
                ' SelectedIndex is 1, and the loop returns the key of the second entry added.
                Dim en As IDictionaryEnumerator = nvgroups.GetEnumerator
                Dim index As Integer = 0
                While en.MoveNext
                    If index = ListBoxGroups.SelectedIndex Then
                        Return CStr(en.Key)
                    End If
                    index = index + 1
                End While
            End If

            ' Also reached when a specific group is chosen but nothing is selected, so that state
            ' reads the same as all groups.
            Return ""
        End Get

        Set(ByVal Value As String)
            Dim b As Boolean
            ' Nothing leaves both radios and the selection untouched, while an empty string
            ' selects all groups.
            If Not (Value Is Nothing) Then
                b = Value = ""
                If b Then
                    RadioButtonAllGroups.Checked = True
                Else
                    RadioButtonOneSpecificGroup.Checked = True

                    Dim en As IDictionaryEnumerator = nvgroups.GetEnumerator
                    Dim i As Integer = 0
                    While en.MoveNext
                        ' Setting SelectedIndex raises SelectedIndexChanged, which re-runs IsValid
                        ' and SetControls. If no key matches, the loop simply ends with the
                        ' selection unchanged.
                        If en.Key = Value Then
                            ListBoxGroups.SelectedIndex = i
                            Exit While
                        End If
                        i = i + 1
                    End While
                End If
            End If
        End Set
    End Property

    Public Property RefreshContinuously() As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(ByVal Value As Boolean)
            ' Both buttons are set so exactly one is checked, whatever the starting state.
            Me.RadioButtonDataRefreshOnlyOnce.Checked = Not Value
            Me.RadioButtonDataRefreshContinuous.Checked = Value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            ' NumericUpDown.Value is a Decimal, widened to Double on read and narrowed back on
            ' write.
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(ByVal Value As Double)
            NumericUpDownRefreshRate.Value = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Creates a new Yammer group form
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "Event handlers"
    ''' <summary>
    ''' OK button was pressed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult before Close makes the caller's ShowDialog return OK. The form
        ' still exists after ShowDialog, so the caller can then read DataConnection from it.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel button was pressed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ListBoxGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxGroups.SelectedIndexChanged
        ' IsValid runs before the radio switch below, and SetControls keeps the rate input in step
        ' with the refresh mode.
        IsValid()
        SetControls()

        ' Choosing a row implies a specific group, so the matching radio is checked. A cleared
        ' selection leaves the radios alone.
        If Me.ListBoxGroups.Items.Count > 0 Then
            If Me.ListBoxGroups.SelectedIndex > -1 Then
                Me.RadioButtonOneSpecificGroup.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables and disables controls on the form dependent of value of the data connection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetControls()
        ' The refresh rate can be edited only in continuous mode.
        Me.NumericUpDownRefreshRate.Enabled = RadioButtonDataRefreshContinuous.Checked
    End Sub

    ''' <summary>
    ''' Both radio handlers call SetControls because a change to either one can flip the continuous
    ''' state.
    ''' </summary>
    Private Sub RadioButtonDataRefreshOnlyOnce_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonDataRefreshOnlyOnce.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonDataRefreshContinuous_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonDataRefreshContinuous.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' Shrinks ListBoxGroups so its bottom stays 10 pixels above the refresh-rate group box.
    ''' Example: with the list at top 20 and height 200 and the box at top 180, 220 &gt; 180, so the
    ''' height becomes 180 - 10 - 20 = 150. Any error here is ignored.
    ''' </summary>
    Private Sub XMLTable_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Icon = My.Resources.ProductIcon

            Dim c1 As Control = ListBoxGroups
            Dim c2 As Control = GroupBoxRefreshRate
            If c1.Top + c1.Height > c2.Top Then
                c1.Height = c2.Top - 10 - c1.Top
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' shows the advanced options dialog
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        ' adv is created outside the Try, so it is still shown and disposed even if preparing it
        ' fails.
        Dim adv As New ConnectionOptions

        Try
            Me.Cursor = Cursors.WaitCursor

            ' The dialog is seeded from the stored fields, so options accepted in an earlier run
            ' of this dialog carry over.
            adv.ServerSideFirstRows = _ServerSideFirstRows
            adv.AddRowNumbers = _AddRowNumbers
            adv.DoNotRefreshBetween = _DoNotRefreshBetween
            adv.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            adv.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            adv.RemoveHTML = _RemoveHTML
            adv.RemoveLineFeeds = _RemoveLinefeeds
            adv.SortData = _SortData
            adv.SortColumn1 = _SortColumn1
            adv.SortColumn2 = _SortColumn2
            adv.SortColumn3 = _SortColumn3
            adv.SortAD1 = _SortAD1
            adv.SortAD2 = _SortAD2
            adv.SortAD3 = _SortAD3
            adv.SpecialRowSelection = _SpecialRowSelection
            adv.RowSelectionStartPosition = _RowSelectionStartPosition
            adv.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            adv.SpecialColumnSelection = _SpecialColumnSelection
            adv.ColumnSelection = _ColumnSelection
            adv.ColumnsRightToLeft = _ColumnsRightToLeft
            adv.RandomizeRows = _Randomize
            adv.Filter = _FilterData
            adv.FilterText = _FilterString

            'get a data table
            Dim p As New DataProvider.MicrosoftYammer(Globals.DataPoint.Application.ActivePresentation, False, Nothing, Nothing)
            ' The preview table is fetched using only the access token and handed to the dialog as
            ' its DataTable.
            p.AccessToken = AccessToken
            Dim table As DataTable = p.GetData()

            ' The sort combo boxes are checked only after DataTable is assigned. A stored sort
            ' column is selected only if its combo contains it, so a column absent from the
            ' fetched table stays unselected.
            adv.DataTable = table

            'Sort columns
            If (_SortColumn1 IsNot Nothing AndAlso adv.ComboBoxSortColumn1.Items.Contains(_SortColumn1)) Then
                adv.ComboBoxSortColumn1.SelectedItem = _SortColumn1
            End If

            If (_SortColumn2 IsNot Nothing AndAlso adv.ComboBoxSortColumn2.Items.Contains(_SortColumn2)) Then
                adv.ComboBoxSortColumn2.SelectedItem = _SortColumn2
            End If

            If (_SortColumn3 IsNot Nothing AndAlso adv.ComboBoxSortColumn3.Items.Contains(_SortColumn3)) Then
                adv.ComboBoxSortColumn3.SelectedItem = _SortColumn3
            End If

            If Not _SortAD1 Is Nothing Then
                ' "D" selects the second entry. Any other non-null value sets SelectedItem to the
                ' boxed integer 0, and a null value leaves the combo untouched.
                If _SortAD1 = "D" Then
                    adv.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    adv.ComboBoxSortAD1.SelectedItem = CObj(0)
                End If
            End If

            If Not _SortAD2 Is Nothing Then
                If _SortAD2 = "D" Then
                    adv.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    adv.ComboBoxSortAD2.SelectedItem = CObj(0)
                End If
            End If

            If Not _SortAD3 Is Nothing Then
                If _SortAD3 = "D" Then
                    adv.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    adv.ComboBoxSortAD3.SelectedItem = CObj(0)
                End If
            End If
        Catch
        Finally
            ' Any exception during setup, including a failed data fetch, is swallowed. The cursor
            ' is reset, and the dialog is still shown with whatever was filled in.
            Me.Cursor = Cursors.Default
        End Try

        ' The fields change only when the dialog returns OK; Cancel keeps the previous options.
        If adv.ShowDialog() = DialogResult.OK Then
            _ServerSideFirstRows = adv.ServerSideFirstRows
            _AddRowNumbers = adv.AddRowNumbers
            _DoNotRefreshBetween = adv.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = adv.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = adv.DoNotRefreshBetweenEnd
            _RemoveHTML = adv.RemoveHTML
            _RemoveLinefeeds = adv.RemoveLineFeeds
            _SortData = adv.SortData
            _SortColumn1 = adv.SortColumn1
            _SortColumn2 = adv.SortColumn2
            _SortColumn3 = adv.SortColumn3
            _SortAD1 = adv.SortAD1
            _SortAD2 = adv.SortAD2
            _SortAD3 = adv.SortAD3
            _SpecialRowSelection = adv.SpecialRowSelection
            _RowSelectionStartPosition = adv.RowSelectionStartPosition
            _RowSelectionNumberOfRows = adv.RowSelectionNumberOfRows
            _SpecialColumnSelection = adv.SpecialColumnSelection
            _ColumnSelection = adv.ColumnSelection
            _ColumnsRightToLeft = adv.ColumnsRightToLeft
            _Randomize = adv.RandomizeRows
            _FilterData = adv.Filter
            _FilterString = adv.FilterText
        End If
        ' adv is disposed explicitly because a form shown with ShowDialog is not disposed when it
        ' closes.
        adv.Dispose()
    End Sub

    ' the advanced options
    Private _ServerSideFirstRows As Double
    ''' <summary>
    ''' These fields are read in by the DataConnection setter, edited through ButtonAdvanced_Click,
    ''' and written back out by the DataConnection getter.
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

    ''' <summary>
    ''' These are sort direction codes; only "D" is treated specially when seeding the dialog.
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

    Private _UseProxy As Boolean
    Private _ProxyServer As String
    Private _ProxyPort As String
    Private _ProxyUsername As String
    Private _ProxyPassword As String

    Dim dspreview As New System.Data.DataSet
End Class
