''' <summary>
''' Dialog for a text box that shows a value of the data: the connection, column and row, the texts
''' around the value, alternating, length and font size, the ticker, the format, the rules and the
''' sound (Design.Textbox).
''' </summary>
Public Class ShapeTextbox

#Region " Data "

    ''' <summary>
    ''' Set by Loaded once the caller's values are in the controls; nothing here reads it back.
    ''' </summary>
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Stays False until the Shown event, so ShowPreviewData does nothing while the caller fills
    ''' the properties; otherwise each TextChanged or ValueChanged raised by those assignments would
    ''' call SelectedValue and ask the server for data.
    ''' </summary>
    Private _shown As Boolean = False
    ''' <summary>
    ''' The combo of connections is filled from this list in the same order, so combo index i is
    ''' list index i; the code relies on that when it reads an ID by SelectedIndex.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    ''' <summary>
    ''' Stays -1 until the caller sets DataConnectionID; Shape_Shown selects the connection with
    ''' this ID, and falls back to the first connection when none matches, as with the -1 default.
    ''' </summary>
    Private _ConnectionID As Double = -1
    ''' <summary>
    ''' The column the caller asked for: Column returns it until a column is selected, and the
    ''' connections handler keeps it selected when the loaded columns include it.
    ''' </summary>
    Private _Column As String

    ''' <summary>
    ''' With no server, SelectedData returns Nothing, so no columns are listed and the preview stays
    ''' empty.
    ''' </summary>
    Private _dataserver As DataServer.Server
    Public Property DataServer() As DataServer.Server
        Get
            Return _dataserver
        End Get
        Set(ByVal value As DataServer.Server)
            _dataserver = value
        End Set
    End Property

    Private _dataservername As String
    ''' <summary>
    ''' Passed to GetData with each connection ID; Nothing also stops every read.
    ''' </summary>
    Public Property DataServerName() As String
        Get
            Return _dataservername
        End Get
        Set(ByVal value As String)
            _dataservername = value
        End Set
    End Property

    ''' <summary>
    ''' Read only in Shape_Shown, so the list must be set before the dialog is shown; a later
    ''' assignment does not refill the combo.
    ''' </summary>
    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' The id of the selected connection, 0 with none; set, it is the one to select when shown.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            ' Before Shown, or with no connection, this is 0 and not the stored _ConnectionID: set
            ' 5 and read it back before the dialog appears, and the result is 0.
            If ComboBoxConnections.SelectedIndex < 0 Then Return 0
            ' Valid only while the list matches the order the combo was filled in.
            Return _DataConnections(ComboBoxConnections.SelectedIndex).ID
        End Get
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
    End Property

    Public Property Column() As String
        Get
            ' Before Shown, or when the selected connection lacks the column, the caller's name
            ' comes back unchanged, so a dialog closed early still returns it.
            If ComboBoxColumns.SelectedItem Is Nothing Then Return _Column
            Return ComboBoxColumns.SelectedItem.ToString
        End Get
        Set(ByVal value As String)
            _Column = value
        End Set
    End Property

    Public Property RowNumber() As Double
        Get
            ' The box's Decimal value is widened to Double.
            Return NumericUpDownRowNumber.Value
        End Get
        Set(ByVal value As Double)
            ' A row outside the box's range, which starts at 1, keeps the current row.
            If NumericUpDownRowNumber.Minimum <= value And value <= NumericUpDownRowNumber.Maximum Then NumericUpDownRowNumber.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Called once the caller has set the properties.
    ''' </summary>
    Public Sub Loaded()
        ' Needed because assigning Checked its current value raises no CheckedChanged; a caller
        ' who leaves Alternate False would otherwise leave the interval box enabled.
        SetControls()
        _loaded = True
    End Sub

    ''' <summary>
    ''' The data of the selected connection, or Nothing when there is no server to ask.
    ''' </summary>
    Private Function SelectedData() As DataTable
        ' Any of the three missing gives Nothing, which SelectedValue turns into "" and the
        ' connections handler into an empty column list.
        If _dataserver Is Nothing OrElse _dataservername Is Nothing OrElse ComboBoxConnections.SelectedIndex < 0 Then Return Nothing
        ' Called again on every preview refresh, so each change of column or row reads the
        ' connection's data anew.
        Return _dataserver.GetData(_dataservername, _DataConnections(ComboBoxConnections.SelectedIndex).ID)
    End Function

    ''' <summary>
    ''' The value at the selected column and row, as text; "" when there is none.
    ''' </summary>
    Private Function SelectedValue() As String
        ' A failed read, a column the table lacks or a bad row all end in the empty string below,
        ' so the preview shows nothing instead of an error.
        Try
            Dim Data As DataTable = SelectedData()
            ' Row 3 of a two-row table gives "" here, before Rows is indexed.
            If Data Is Nothing OrElse ComboBoxColumns.SelectedItem Is Nothing OrElse RowNumber > Data.Rows.Count Then Return ""
            ' Rows count from 1 for the user.
            Return Data.Rows(CInt(RowNumber) - 1).Item(ComboBoxColumns.SelectedItem.ToString) & ""
        Catch ex As Exception
            ' "" leads ShowPreviewData to show EmptyText.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Raised when Shape_Shown selects a connection and whenever the user picks another; it loads
    ''' that connection's columns.
    ''' </summary>
    Private Sub ComboBoxConnections_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.SelectedIndexChanged
        ' The column keeps its name when the new connection has it too.
        Dim OldColumn As Object = If(ComboBoxColumns.SelectedItem, _Column)
        ' The old column is taken above, before this clear drops the selection.
        ComboBoxColumns.Items.Clear()
        Try
            ' GetData may take a while; Finally restores the cursor even when it throws.
            Me.Cursor = Cursors.WaitCursor
            Dim Data As DataTable = SelectedData()
            If Data IsNot Nothing Then
                For Each DataColumn As System.Data.DataColumn In Data.Columns
                    ComboBoxColumns.Items.Add(DataColumn.ColumnName)
                Next
            End If
            ' Items are strings, so the match is an exact, case-sensitive name: "Price" does not
            ' keep "price", and the first column is chosen instead.
            If OldColumn IsNot Nothing AndAlso ComboBoxColumns.Items.Contains(OldColumn) Then
                ComboBoxColumns.SelectedItem = OldColumn
            ElseIf ComboBoxColumns.Items.Count > 0 Then
                ' A default column, so OK passes MissingValue whenever the connection has columns.
                ComboBoxColumns.SelectedIndex = 0
            End If
            ' The rules get the new columns before the preview is refreshed.
            ColumnsChanged(Data)
        Catch ex As Exception
            ' On failure the column list keeps whatever was added before the error.
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Failed to get a list of columns: " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' Outside the Try, so the preview is refreshed after a failure too.
        ShowPreviewData()
    End Sub

    Private Sub Selection_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxColumns.SelectedIndexChanged, NumericUpDownRowNumber.ValueChanged
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' Fills the connections once the dialog is up, and selects the one and the column it was
    ''' given.
    ''' </summary>
    Private Sub Shape_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' Set first, so the connection selected below already refreshes the preview.
        _shown = True
        ' Without a list the combo stays empty, and OK then reports the missing connection.
        If _DataConnections Is Nothing Then Exit Sub
        For Each DataConnection As DataServer.DataConnection In _DataConnections
            ' & "" turns a Nothing display name into an empty item.
            ComboBoxConnections.Items.Add(DataConnection.DisplayName & "")
        Next
        If ComboBoxConnections.Items.Count = 0 Then Exit Sub
        Dim Index As Integer = _DataConnections.FindIndex(Function(c) c.ID = _ConnectionID)
        ' Since the combo starts with no selection, setting an index always raises
        ' SelectedIndexChanged, which loads the columns.
        ComboBoxConnections.SelectedIndex = If(Index >= 0, Index, 0)
    End Sub

    ''' <summary>
    ''' A connection and a column are needed: without them the shape has no value to show.
    ''' </summary>
    Private Function MissingValue() As String
        ' Checked before the column, because no column can be listed without a connection.
        If ComboBoxConnections.SelectedIndex < 0 Then Return "Select a data connection. Add one in the connections list first when there is none."
        If ComboBoxColumns.SelectedItem Is Nothing Then Return "Select a column."
        Return ""
    End Function

#End Region

#Region " Text "

    Public Property NoRowText() As String
        Get
            Return TextBoxNoRowText.Text
        End Get
        Set(ByVal value As String)
            TextBoxNoRowText.Text = value
        End Set
    End Property

    Public Property EmptyText() As String
        Get
            Return TextBoxEmptyText.Text
        End Get
        Set(ByVal value As String)
            TextBoxEmptyText.Text = value
        End Set
    End Property

    Public Property PrefixText() As String
        Get
            Return TextBoxPrefixText.Text
        End Get
        Set(ByVal value As String)
            TextBoxPrefixText.Text = value
        End Set
    End Property

    Public Property SuffixText() As String
        Get
            Return TextBoxSuffixText.Text
        End Get
        Set(ByVal value As String)
            TextBoxSuffixText.Text = value
        End Set
    End Property

    Public Property Alternate() As Boolean
        Get
            Return CheckBoxAlternate.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxAlternate.Checked = value
        End Set
    End Property

    Public Property AlternateInterval() As Double
        Get
            Return NumericUpDownAlternateInterval.Value
        End Get
        Set(ByVal value As Double)
            ' The value is clamped into the box's range, below Minimum to Minimum and above
            ' Maximum to Maximum, because NumericUpDown throws outside it; the other numeric
            ' properties below clamp the same way, unlike RowNumber, which ignores such a value.
            NumericUpDownAlternateInterval.Value = Math.Min(NumericUpDownAlternateInterval.Maximum, Math.Max(NumericUpDownAlternateInterval.Minimum, CDec(value)))
        End Set
    End Property

    Public Property LimitTextLength() As Boolean
        Get
            Return CheckBoxLimitTextLength.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxLimitTextLength.Checked = value
        End Set
    End Property

    Public Property LimitTextMaximumLength() As Double
        Get
            Return NumericUpDownLimitTextMaximumLength.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownLimitTextMaximumLength.Value = Math.Min(NumericUpDownLimitTextMaximumLength.Maximum, Math.Max(NumericUpDownLimitTextMaximumLength.Minimum, CDec(value)))
        End Set
    End Property

    Public Property AutoAdjustFontSize() As Boolean
        Get
            Return CheckBoxAutoAdjustFontSize.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxAutoAdjustFontSize.Checked = value
        End Set
    End Property

    Public Property DynamicFontSizeMinimumCharacters() As Double
        Get
            Return NumericUpDownDynamicFontSizeMinimumCharacters.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownDynamicFontSizeMinimumCharacters.Value = Math.Min(NumericUpDownDynamicFontSizeMinimumCharacters.Maximum, Math.Max(NumericUpDownDynamicFontSizeMinimumCharacters.Minimum, CDec(value)))
        End Set
    End Property

    Public Property DynamicFontSizeMaximumCharacters() As Double
        Get
            Return NumericUpDownDynamicFontSizeMaximumCharacters.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownDynamicFontSizeMaximumCharacters.Value = Math.Min(NumericUpDownDynamicFontSizeMaximumCharacters.Maximum, Math.Max(NumericUpDownDynamicFontSizeMaximumCharacters.Minimum, CDec(value)))
        End Set
    End Property

    Public Property DynamicFontSizeMinimumFont() As Double
        Get
            Return NumericUpDownDynamicFontSizeMinimumFont.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownDynamicFontSizeMinimumFont.Value = Math.Min(NumericUpDownDynamicFontSizeMinimumFont.Maximum, Math.Max(NumericUpDownDynamicFontSizeMinimumFont.Minimum, CDec(value)))
        End Set
    End Property

    Public Property DynamicFontSizeMaximumFont() As Double
        Get
            Return NumericUpDownDynamicFontSizeMaximumFont.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownDynamicFontSizeMaximumFont.Value = Math.Min(NumericUpDownDynamicFontSizeMaximumFont.Maximum, Math.Max(NumericUpDownDynamicFontSizeMaximumFont.Minimum, CDec(value)))
        End Set
    End Property

    Public Property IsTicker() As Boolean
        Get
            Return CheckBoxIsTicker.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxIsTicker.Checked = value
        End Set
    End Property

    Public Property TickerDuration() As Double
        Get
            Return NumericUpDownTickerDuration.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownTickerDuration.Value = Math.Min(NumericUpDownTickerDuration.Maximum, Math.Max(NumericUpDownTickerDuration.Minimum, CDec(value)))
        End Set
    End Property

    ''' <summary>
    ''' Only combo index 1 means to the right; index 0 or no selection gives ToLeft.
    ''' </summary>
    Public Property TickerDirection() As Design.Textbox.enumTickerDirection
        Get
            Return If(ComboBoxTickerDirection.SelectedIndex = 1, Design.Textbox.enumTickerDirection.ToRight, Design.Textbox.enumTickerDirection.ToLeft)
        End Get
        Set(ByVal value As Design.Textbox.enumTickerDirection)
            ' Every value but ToRight selects index 0.
            ComboBoxTickerDirection.SelectedIndex = If(value = Design.Textbox.enumTickerDirection.ToRight, 1, 0)
        End Set
    End Property

    Public Property TickerRepeatText() As Double
        Get
            Return NumericUpDownTickerRepeatText.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownTickerRepeatText.Value = Math.Min(NumericUpDownTickerRepeatText.Maximum, Math.Max(NumericUpDownTickerRepeatText.Minimum, CDec(value)))
        End Set
    End Property

    Public Property TickerInitialLeft() As Double
        Get
            Return NumericUpDownTickerInitialLeft.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownTickerInitialLeft.Value = Math.Min(NumericUpDownTickerInitialLeft.Maximum, Math.Max(NumericUpDownTickerInitialLeft.Minimum, CDec(value)))
        End Set
    End Property

    Public Property PlayNotification() As Boolean
        Get
            Return CheckBoxUseNotification.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxUseNotification.Checked = value
        End Set
    End Property

    Public Property NotificationSound() As String
        Get
            Return TextBoxNotificationSound.Text
        End Get
        Set(ByVal value As String)
            TextBoxNotificationSound.Text = value
        End Set
    End Property

    Public Property UseTextToSpeech() As Boolean
        Get
            Return CheckBoxUseTextToSpeech.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxUseTextToSpeech.Checked = value
        End Set
    End Property

    Public Property UseVoiceQueueNumbers() As Boolean
        Get
            Return CheckBoxUseVoiceQueueNumbers.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxUseVoiceQueueNumbers.Checked = value
        End Set
    End Property

    Public Property VoiceName() As String
        Get
            Return ComboBoxVoiceName.Text
        End Get
        Set(ByVal value As String)
            ComboBoxVoiceName.Text = value
        End Set
    End Property

    Public Property VoiceText() As String
        Get
            Return TextBoxVoiceText.Text
        End Get
        Set(ByVal value As String)
            TextBoxVoiceText.Text = value
        End Set
    End Property

    Public Property VoiceSayValue() As Boolean
        Get
            Return CheckBoxVoiceSayValue.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxVoiceSayValue.Checked = value
        End Set
    End Property

    Public Property VoicePrefix() As String
        Get
            Return TextBoxVoicePrefix.Text
        End Get
        Set(ByVal value As String)
            TextBoxVoicePrefix.Text = value
        End Set
    End Property

    Public Property VoiceSuffix() As String
        Get
            Return TextBoxVoiceSuffix.Text
        End Get
        Set(ByVal value As String)
            TextBoxVoiceSuffix.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Held by the formatting control, which also formats the preview.
    ''' </summary>
    Public Property Formatting() As Design.Formatting.CellFormatting
        Get
            Return Formatting1.CellFormatting
        End Get
        Set(ByVal value As Design.Formatting.CellFormatting)
            Formatting1.CellFormatting = value
        End Set
    End Property

    ''' <summary>
    ''' Held by the rules control; ColumnsChanged gives it the columns to test.
    ''' </summary>
    Public Property Rules() As List(Of Design.Rule)
        Get
            Return Rules1.Rules
        End Get
        Set(ByVal value As List(Of Design.Rule))
            Rules1.Rules = value
        End Set
    End Property

    ''' <summary>
    ''' Each group of boxes is enabled only while the check box that turns it on is checked.
    ''' </summary>
    Private Sub SetControls()
        NumericUpDownAlternateInterval.Enabled = Alternate
        NumericUpDownLimitTextMaximumLength.Enabled = LimitTextLength
        ' Enabling all four from the one flag keeps the font-size range editable only while the
        ' size is adjusted.
        For Each Box As NumericUpDown In New NumericUpDown() {NumericUpDownDynamicFontSizeMinimumCharacters, NumericUpDownDynamicFontSizeMaximumCharacters, NumericUpDownDynamicFontSizeMinimumFont, NumericUpDownDynamicFontSizeMaximumFont}
            Box.Enabled = AutoAdjustFontSize
        Next
        For Each Box As Control In New Control() {NumericUpDownTickerDuration, ComboBoxTickerDirection, NumericUpDownTickerRepeatText, NumericUpDownTickerInitialLeft}
            Box.Enabled = IsTicker
        Next
        TextBoxNotificationSound.Enabled = PlayNotification
        ButtonNotificationBrowse.Enabled = PlayNotification
        For Each Box As Control In New Control() {ComboBoxVoiceName, TextBoxVoiceText, CheckBoxVoiceSayValue, TextBoxVoicePrefix, TextBoxVoiceSuffix, CheckBoxUseVoiceQueueNumbers}
            Box.Enabled = UseTextToSpeech
        Next
    End Sub

    ''' <summary>
    ''' These six check boxes are the only ones that change what is enabled.
    ''' </summary>
    Private Sub Option_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxAlternate.CheckedChanged, CheckBoxLimitTextLength.CheckedChanged, CheckBoxAutoAdjustFontSize.CheckedChanged, CheckBoxIsTicker.CheckedChanged, CheckBoxUseNotification.CheckedChanged, CheckBoxUseTextToSpeech.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' The rules test the columns of the selected connection.
    ''' </summary>
    Private Sub ColumnsChanged(ByVal Data As DataTable)
        ' With no table, the rules keep the columns they had.
        If Data Is Nothing Then Exit Sub
        ' Cast turns the untyped DataColumnCollection into a list.
        Rules1.Columns = Data.Columns.Cast(Of DataColumn).ToList
    End Sub

    ''' <summary>
    ''' Shows the value as the text box will: formatted, between its texts. The format tab's sample
    ''' is the same value.
    ''' </summary>
    Private Sub ShowPreviewData()
        ' Skipped before Shown, as _shown explains.
        If Not _shown Then Exit Sub
        Dim Value As String = SelectedValue()
        ' An empty value leaves the format tab's last sample in place.
        If Value <> "" Then Formatting1.SampleValue = Value
        ' FormatValue takes an Object, so the text is passed boxed.
        Dim Formatted As Object = Value
        ' With prefix "Now: ", value "5" and suffix " pcs", the label reads "Now: " & the
        ' formatted 5 & " pcs"; with no value, EmptyText stands between the two texts unformatted.
        LabelPreview.Text = PrefixText & If(Value = "", EmptyText, Formatting1.CellFormatting.FormatValue(Formatted)) & SuffixText
    End Sub

    ''' <summary>
    ''' Each of these texts is part of the preview label, so editing it refreshes the preview.
    ''' </summary>
    Private Sub Texts_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxEmptyText.TextChanged, TextBoxPrefixText.TextChanged, TextBoxSuffixText.TextChanged
        ShowPreviewData()
    End Sub

    Private Sub ButtonNotificationBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonNotificationBrowse.Click
        ' WAV files first, with all files as the fallback.
        OpenFileDialog1.Filter = "Sound files|*.wav|All files|*.*"
        ' Opens at the sound already chosen.
        OpenFileDialog1.FileName = NotificationSound
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then NotificationSound = OpenFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' The voices the speech synthesizer of this machine offers.
    ''' </summary>
    Private Function InstalledVoices() As List(Of String)
        ' Names in the order the synthesizer returns them.
        Dim Names As New List(Of String)
        ' Using disposes the synthesizer even when GetInstalledVoices throws.
        Using Synthesizer As New System.Speech.Synthesis.SpeechSynthesizer
            For Each Voice As System.Speech.Synthesis.InstalledVoice In Synthesizer.GetInstalledVoices()
                Names.Add(Voice.VoiceInfo.Name)
            Next
        End Using
        Return Names
    End Function

    ''' <summary>
    ''' A second handler of Load: it fills the voice list and sets the direction default.
    ''' </summary>
    Private Sub ShapeTextbox_Voices(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' With no direction set by the caller, the ticker runs to the left.
        If ComboBoxTickerDirection.SelectedIndex < 0 Then ComboBoxTickerDirection.SelectedIndex = 0
        ' Without speech on this machine the voice is typed in.
        Try
            ' When speech is missing this throws and the list stays empty; VoiceName still works,
            ' since it uses the combo's Text.
            ComboBoxVoiceName.Items.AddRange(InstalledVoices().ToArray)
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The dialog closes with OK only once a connection and a column are chosen.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' No check: Cancel always closes.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shows the product icon and, on the first load in a session, the shape's tip.
    ''' </summary>
    Private Sub ShapeTextbox_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' The tip is shown at most once a session, and never again once the user asks so.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipShapeTextbox AndAlso modVariables.Instance_ShowTipShapeTextbox Then
            ' Cleared before showing, so later dialogs in the same session skip the tip even when
            ' this one is cancelled.
            modVariables.Instance_ShowTipShapeTextbox = False
            Dim _FormTip As New FormTip
            _FormTip.Tip = "A real-time text box shows the value that was found at the data connection, in the column and row chosen here."
            ' Only OK with "do not show" ticked saves the setting for later sessions.
            If _FormTip.ShowDialog(Me) = DialogResult.OK AndAlso _FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeTextbox = False
                My.Settings.Save()
            End If
            ' ShowDialog does not dispose the form, so it is disposed here.
            _FormTip.Dispose()
        End If
    End Sub

End Class
