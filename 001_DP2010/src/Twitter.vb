' Windows Forms dialog that edits the settings of a Twitter data connection. The DataConnection
' setter fills the radio buttons, text boxes and check boxes from a stored connection and keeps
' the advanced options in private fields; the getter builds a fresh connection from those same
' controls and fields. IsValid runs whenever the selection changes or Loaded is set, and through
' Valid it enables or disables the OK button. OK opens a validation-only provider before closing
' with DialogResult.OK. The Advanced button fetches live data for a ConnectionOptions dialog and
' copies its values back only when that dialog is accepted.
Imports System.Windows.Forms
Imports DP2010.DataProvider
Imports TwitterDataProvider = System.Data.CData.Twitter

Partial Public Class Twitter

    ''' <summary>
    ''' Set to True only at the end of the DataConnection setter, and only through the Loaded
    ''' property so that validity is recomputed.
    ''' </summary>
    Private _loaded As Boolean = False
    Private _valid As Boolean = False
    Private _separator As String = vbTab
    ''' <summary>
    ''' Connection ID taken from the DataConnection being edited and passed back unchanged when the
    ''' getter builds a new connection.
    ''' </summary>
    Private _id As Double
    #Region "3 Default Advanced Items"
    ''' <summary>
    ''' These advanced settings have no controls on this form; they live only in fields and travel
    ''' between DataConnection and the ConnectionOptions dialog.
    ''' </summary>
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean
    Private _DoNotRefreshBetween As Boolean
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    #End Region
    #Region "9 Added Advanced Items"
    Private _RemoveHTML As Boolean
    Private _RemoveLinefeeds As Boolean
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    #End Region
    #Region "6 Special Advanced Items"
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double

    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean

    Private _Randomize As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String
    #End Region

    Public Property DataConnection As DataServer.DataConnection
        Get
            ' Each read of the property creates a new DataConnection, so changes made to a
            ' returned object are not seen by this form.
            Dim d As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            d.Type = enumConnectionTypes.Twitter
            ' The basic settings are read live from the controls through the properties below,
            ' while the advanced ones come from fields.
            d.Twitter.Selection = Selection
            d.Twitter.FromUser = FromUser
            d.Twitter.SearchTerm = SearchTerm
            d.Twitter.DownloadUserProfileImages = DownloadUserProfileImages
            d.Twitter.DownloadFeaturedImages = DownloadFeaturedImages
            d.Twitter.ExcludeRetweets = ExcludeRetweets
            d.Twitter.RefreshContinuously = RefreshContinuously
            d.Twitter.RefreshRate = RefreshRate
            #Region "3 Default Advanced Items"
            d.Twitter.ServerSideFirstRows = _ServerSideFirstRows
            d.Twitter.AddRowNumbers = _AddRowNumbers
            d.Twitter.DoNotRefreshBetween = _DoNotRefreshBetween
            d.Twitter.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            d.Twitter.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            #End Region
            #Region "9 Added Advanced Items"
            d.Twitter.RemoveHTML = _RemoveHTML
            d.Twitter.RemoveLineFeeds = _RemoveLinefeeds
            d.Twitter.SortData = _SortData
            d.Twitter.SortColumn1 = _SortColumn1
            d.Twitter.SortColumn2 = _SortColumn2
            d.Twitter.SortColumn3 = _SortColumn3
            d.Twitter.SortAD1 = _SortAD1
            d.Twitter.SortAD2 = _SortAD2
            d.Twitter.SortAD3 = _SortAD3
            #End Region
            #Region "6 Special Advanced Items"
            d.Twitter.SpecialRowSelection = _SpecialRowSelection
            d.Twitter.RowSelectionStartPosition = _RowSelectionStartPosition
            d.Twitter.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            d.Twitter.SpecialColumnSelection = _SpecialColumnSelection
            d.Twitter.ColumnSelection = _ColumnSelection
            d.Twitter.ColumnsRightToLeft = _ColumnsRightToLeft
            d.Twitter.Randomize = _Randomize
            d.Twitter.FilterData = _FilterData
            d.Twitter.FilterString = _FilterString
            #End Region
            Return d
        End Get
        Set(value As DataServer.DataConnection)
            ' The ID is copied even when the Twitter part is Nothing; in that case every control
            ' and advanced field keeps its current value.
            _id = value.ID
            If value.Twitter IsNot Nothing Then
                Selection = value.Twitter.Selection
                FromUser = value.Twitter.FromUser
                SearchTerm = value.Twitter.SearchTerm
                DownloadUserProfileImages = value.Twitter.DownloadUserProfileImages
                DownloadFeaturedImages = value.Twitter.DownloadFeaturedImages
                ExcludeRetweets = value.Twitter.ExcludeRetweets
                RefreshContinuously = value.Twitter.RefreshContinuously
                RefreshRate = value.Twitter.RefreshRate
                #Region "3 Default Advanced Items"
                _ServerSideFirstRows = value.Twitter.ServerSideFirstRows
                _AddRowNumbers = value.Twitter.AddRowNumbers
                _DoNotRefreshBetween = value.Twitter.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.Twitter.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.Twitter.DoNotRefreshBetweenEnd
                #End Region
                #Region "9 Added Advanced Items"
                _RemoveHTML = value.Twitter.RemoveHTML
                _RemoveLinefeeds = value.Twitter.RemoveLineFeeds
                _SortData = value.Twitter.SortData
                _SortColumn1 = value.Twitter.SortColumn1
                _SortColumn2 = value.Twitter.SortColumn2
                _SortColumn3 = value.Twitter.SortColumn3
                _SortAD1 = value.Twitter.SortAD1
                _SortAD2 = value.Twitter.SortAD2
                _SortAD3 = value.Twitter.SortAD3
                #End Region
                #Region "6 Special Advanced Items"
                _SpecialRowSelection = value.Twitter.SpecialRowSelection
                _RowSelectionStartPosition = value.Twitter.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.Twitter.RowSelectionNumberOfRows

                _SpecialColumnSelection = value.Twitter.SpecialColumnSelection
                _ColumnSelection = value.Twitter.ColumnSelection
                _ColumnsRightToLeft = value.Twitter.ColumnsRightToLeft

                _Randomize = value.Twitter.Randomize
                _FilterData = value.Twitter.FilterData
                _FilterString = value.Twitter.FilterString
                #End Region
            End If
            ' Set last so that IsValid sees the controls already filled in, and the OK button
            ' matches the loaded settings.
            Loaded = True
        End Set
    End Property
    Public Property Loaded As Boolean
        Get
            Return _loaded
        End Get
        Set
            _loaded = value
            ' Every assignment, including False, triggers a fresh validity check.
            IsValid()
        End Set
    End Property
    Public Property Valid As Boolean
        Get
            Return _valid
        End Get
        Set
            _valid = value
            ' Setting Valid is the only way this form enables or disables the OK button.
            OK_Button.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The rule depends on which radio button is checked: "All" is always valid, and the other two
    ''' need a non-empty text in their own box. A single space counts as text. If no radio button is
    ''' checked, the result is False. For example, choosing "from user" with an empty
    ''' TextBoxFromUser gives False, so OK is disabled.
    ''' </summary>
    Private Sub IsValid()
        Dim result As Boolean = False
        If RadioButtonAll.Checked Then
            result = True
        ElseIf RadioButtonTweetsFromUser.Checked Then
            If TextBoxFromUser.Text.Length > 0 Then
                result = True
            End If
        ElseIf RadioButtonTweetsFromSearchTerms.Checked AndAlso TextBoxQuestion.Text.Length > 0 Then
            result = True
        End If

        Valid = result
    End Sub
    ''' <summary>
    ''' Mirrors the numeric codes of Selection: 1 with FromUser "abc" gives "All Tweets from user
    ''' abc"; a code other than 0, 1 or 2 returns Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Selection
            Case 0
                Return "All Tweets"
            Case 1
                Return "All Tweets from user " & FromUser
            Case 2
                Return "All Tweets with search term " & SearchTerm
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Coded as 0 = all tweets, 1 = from user, 2 = search term. The getter falls back to 0 when no
    ''' button is checked.
    ''' </summary>
    Public Property Selection As Double
        Get
            If RadioButtonAll.Checked Then
                Return 0
            ElseIf RadioButtonTweetsFromUser.Checked Then
                Return 1
            ElseIf RadioButtonTweetsFromSearchTerms.Checked Then
                Return 2
            End If
            Return 0
        End Get
        Set(value As Double)
            ' Values other than 0, 1 and 2 match no case, so the radio buttons stay as they are.
            Select Case value
                Case 0
                    RadioButtonAll.Checked = True
                Case 1
                    RadioButtonTweetsFromUser.Checked = True
                Case 2
                    RadioButtonTweetsFromSearchTerms.Checked = True
            End Select
        End Set
    End Property
    Public Property FromUser As String
        Get
            Return TextBoxFromUser.Text
        End Get
        Set(value As String)
            TextBoxFromUser.Text = value
        End Set
    End Property
    Public Property SearchTerm As String
        Get
            Return TextBoxQuestion.Text
        End Get
        Set(value As String)
            TextBoxQuestion.Text = value
        End Set
    End Property
    Public Property ExcludeRetweets As Boolean
        Get
            Return CheckBoxExcludeRetweets.Checked
        End Get
        Set(value As Boolean)
            CheckBoxExcludeRetweets.Checked = value
        End Set
    End Property
    Public Property DownloadUserProfileImages As Boolean
        Get
            Return CheckBoxDownloadUserProfileImages.Checked
        End Get
        Set(value As Boolean)
            CheckBoxDownloadUserProfileImages.Checked = value
        End Set
    End Property
    Public Property DownloadFeaturedImages As Boolean
        Get
            Return CheckBoxDownloadFeaturedImages.Checked
        End Get
        Set(value As Boolean)
            CheckBoxDownloadFeaturedImages.Checked = value
        End Set
    End Property
    Public Property RefreshContinuously As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(value As Boolean)
            ' Both buttons are set explicitly, so the pair stays consistent whatever state it was
            ' in before.
            RadioButtonDataRefreshOnlyOnce.Checked = Not value
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property
    Public Property RefreshRate As Double
        Get
            Return CDbl(NumericUpDownRefreshRate.Value)
        End Get
        Set(value As Double)
            ' NumericUpDown raises ArgumentOutOfRangeException when the value lies outside its
            ' Minimum and Maximum, so a stored rate out of that range makes the assignment throw.
            NumericUpDownRefreshRate.Value = CDec(value)
        End Set
    End Property
    ''' <summary>
    ''' Only the selection, user and search term are passed on, with ForValidationOnly set, so
    ''' OpenData acts as a check of the query. If it throws, the message is shown and the dialog
    ''' stays open; it closes with OK only after OpenData returns.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Try
            Cursor.Current = Cursors.WaitCursor
            UseWaitCursor = True
            Dim d As New DataProvider.Twitter(Globals.DataPoint.Application.ActivePresentation, False, Nothing, "")
            d.Selection = Selection
            d.FromUser = FromUser
            d.SearchTerm = SearchTerm
            d.ForValidationOnly = True
            d.OpenData()

            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' The Finally block still runs after this, resetting the wait state whether or not the
            ' check succeeded.
            Cursor = Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            UseWaitCursor = False
            Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Re-checks validity whenever the handled control changes, keeping the OK button in step with
    ''' the text boxes.
    ''' </summary>
    Private Sub TextBoxURL_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        IsValid()

    End Sub

    Private Sub TextBoxRSS_Validated(ByVal sender As Object, ByVal e As EventArgs)
        IsValid()
    End Sub

    Private Sub Twitter_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Icon = My.Resources.ProductIcon
    End Sub

    ''' <summary>
    ''' Loads the current advanced fields and live data from a full provider, built without
    ''' ForValidationOnly, into a ConnectionOptions dialog. Any exception while preparing ends the
    ''' preparation early, but the dialog is still shown. The fields are overwritten only when that
    ''' dialog returns OK; on Cancel they keep their old values.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonAdvanced.Click
        Dim ca As New ConnectionOptions
        Try
            Cursor = Cursors.WaitCursor
            '3 Standard Options
            ca.ServerSideFirstRows = _ServerSideFirstRows
            ca.AddRowNumbers = _AddRowNumbers
            ca.DoNotRefreshBetween = _DoNotRefreshBetween
            ca.DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
            ca.DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
            '9 Advanced Options
            ca.RemoveHTML = _RemoveHTML
            ca.RemoveLineFeeds = _RemoveLinefeeds
            ca.SortData = _SortData
            ' Fixed list of three column names offered to the options dialog, independent of the
            ' data fetched below.
            Dim l As New List(Of String)
            l.Add("Sequence")
            l.Add("Created_At")
            l.Add("Text")
            ca.Columns = l
            ca.SortColumn1 = _SortColumn1
            ca.SortColumn2 = _SortColumn2
            ca.SortColumn3 = _SortColumn3
            ca.SortAD1 = _SortAD1
            ca.SortAD2 = _SortAD2
            ca.SortAD3 = _SortAD3

            '6 Advanced Special Options
            ca.SpecialRowSelection = _SpecialRowSelection
            ca.RowSelectionStartPosition = _RowSelectionStartPosition
            ca.RowSelectionNumberOfRows = _RowSelectionNumberOfRows
            ca.SpecialColumnSelection = _SpecialColumnSelection
            ca.ColumnSelection = _ColumnSelection
            ca.ColumnsRightToLeft = _ColumnsRightToLeft

            ca.RandomizeRows = _Randomize
            ca.Filter = _FilterData
            ca.FilterText = _FilterString
            Dim dp As New DataProvider.Twitter(Globals.DataPoint.Application.ActivePresentation, False, Nothing, "")
            dp.Selection = Selection
            dp.FromUser = FromUser
            dp.SearchTerm = SearchTerm
            ' Unlike the OK check, this provider also receives the retweet and image options, so
            ' the preview data reflects them.
            dp.ExcludeRetweets = ExcludeRetweets
            dp.DownloadUserProfileImages = DownloadUserProfileImages
            dp.DownloadFeaturedImages = DownloadFeaturedImages
            dp.OpenData()

            ' The stored sort columns below are chosen only if the combo boxes list them after the
            ' DataTable is assigned; a column missing from the fetched data is left unselected.
            ca.DataTable = dp.GetData()
            If _SortColumn1 IsNot Nothing AndAlso ca.ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                ca.ComboBoxSortColumn1.SelectedItem = _SortColumn1
            End If
            If _SortColumn2 IsNot Nothing AndAlso ca.ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                ca.ComboBoxSortColumn2.SelectedItem = _SortColumn2
            End If
            If _SortColumn3 IsNot Nothing AndAlso ca.ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                ca.ComboBoxSortColumn3.SelectedItem = _SortColumn3
            End If
            ' "D" selects index 1 of the direction combo, and any other non-Nothing value selects
            ' index 0; Nothing leaves the combo untouched.
            If _SortAD1 IsNot Nothing Then
                If _SortAD1 = "D" Then
                    ca.ComboBoxSortAD1.SelectedIndex = 1
                Else
                    ca.ComboBoxSortAD1.SelectedIndex = 0
                End If
            End If
            If _SortAD2 IsNot Nothing Then
                If _SortAD2 = "D" Then
                    ca.ComboBoxSortAD2.SelectedIndex = 1
                Else
                    ca.ComboBoxSortAD2.SelectedIndex = 0
                End If
            End If
            If _SortAD3 IsNot Nothing Then
                If _SortAD3 = "D" Then
                    ca.ComboBoxSortAD3.SelectedIndex = 1
                Else
                    ca.ComboBoxSortAD3.SelectedIndex = 0
                End If
            End If
     
        Catch ex As Exception

        Finally
            Cursor = Cursors.Default
        End Try
        ' ShowDialog is called after the Try block, so it runs even when fetching the data failed.
        If ca.ShowDialog = Windows.Forms.DialogResult.OK Then
            '3 Standaard options
            _ServerSideFirstRows = ca.ServerSideFirstRows
            _AddRowNumbers = ca.AddRowNumbers
            _DoNotRefreshBetween = ca.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = ca.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = ca.DoNotRefreshBetweenEnd
            '9 Advanced options
            _RemoveHTML = ca.RemoveHTML
            _RemoveLinefeeds = ca.RemoveLineFeeds
            _SortData = ca.SortData
            _SortColumn1 = ca.SortColumn1
            _SortColumn2 = ca.SortColumn2
            _SortColumn3 = ca.SortColumn3
            _SortAD1 = ca.SortAD1
            _SortAD2 = ca.SortAD2
            _SortAD3 = ca.SortAD3
            '6 Advanced Special Options
            _SpecialRowSelection = ca.SpecialRowSelection
            _RowSelectionStartPosition = ca.RowSelectionStartPosition
            _RowSelectionNumberOfRows = ca.RowSelectionNumberOfRows
            _SpecialColumnSelection = ca.SpecialColumnSelection
            _ColumnSelection = ca.ColumnSelection
            _ColumnsRightToLeft = ca.ColumnsRightToLeft

            _Randomize = ca.RandomizeRows
            _FilterData = ca.Filter
            _FilterString = ca.FilterText
        End If
        ' Disposed here because a form shown with ShowDialog is not disposed when it closes.
        ca.Dispose()
    End Sub

    ''' <summary>
    ''' Only the text box of the chosen selection can be typed in; validity follows the choice.
    ''' </summary>
    Private Sub SetControls()
        TextBoxFromUser.Enabled = RadioButtonTweetsFromUser.Checked
        TextBoxQuestion.Enabled = RadioButtonTweetsFromSearchTerms.Checked
        IsValid()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both on the button being unchecked and on the one being checked, so one
    ''' switch calls SetControls twice; the second call sees the final state.
    ''' </summary>
    Private Sub RadioButtonAll_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonAll.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonTweetsFromUser_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTweetsFromUser.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonTweetsFromSearchTerms_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTweetsFromSearchTerms.CheckedChanged
        SetControls()
    End Sub
End Class
