''' <summary>
''' Dialog for a clock shape: the format of the time (one of the date and time formats, or a custom
''' one) and an optional time zone (Design.Clock). The runtime clock finds the format by its code
''' and the zone by its id; an empty code means the custom format.
''' </summary>
Public Class ShapeClock

    Private ReadOnly _Formats As New Design.Formatting.DateTimeFormats
    Private ReadOnly _TimeZones As New List(Of TimeZoneInfo)

    Public Sub New()
        InitializeComponent()
        For Each de As DictionaryEntry In _Formats.Formats
            ListBoxFormat.Items.Add(Now.ToString(de.Value))
        Next
        ListBoxFormat.Items.Add("Custom")
        ListBoxFormat.SelectedIndex = 0
        Try
            _TimeZones.AddRange(TimeZoneInfo.GetSystemTimeZones)
        Catch ex As Exception
            ' Without the system's zones only local time can be shown.
        End Try
        For Each Zone As TimeZoneInfo In _TimeZones
            ComboBoxTimeZone.Items.Add(Zone.DisplayName)
        Next
        SetControls()
    End Sub

    ''' <summary>
    ''' The code of the chosen format ("01" to "08"), or "" for the custom format.
    ''' </summary>
    Public Property FormatCode() As String
        Get
            If ListBoxFormat.SelectedIndex < 0 OrElse ListBoxFormat.SelectedIndex >= _Formats.Formats.Count Then Return ""
            Return _Formats.Formats.GetKey(ListBoxFormat.SelectedIndex)
        End Get
        Set(ByVal value As String)
            Dim Index As Integer = _Formats.Formats.IndexOfKey(If(value, ""))
            ListBoxFormat.SelectedIndex = If(Index >= 0, Index, ListBoxFormat.Items.Count - 1)
        End Set
    End Property

    Public Property CustomFormat() As String
        Get
            Return TextBoxCustomFormat.Text
        End Get
        Set(ByVal value As String)
            TextBoxCustomFormat.Text = value
        End Set
    End Property

    Public Property ConvertToTimeZone() As Boolean
        Get
            Return CheckBoxConvertToTimeZone.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxConvertToTimeZone.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The id of the chosen zone, "" with none.
    ''' </summary>
    Public Property TimeZone() As String
        Get
            If ComboBoxTimeZone.SelectedIndex < 0 Then Return ""
            Return _TimeZones(ComboBoxTimeZone.SelectedIndex).Id
        End Get
        Set(ByVal value As String)
            ComboBoxTimeZone.SelectedIndex = _TimeZones.FindIndex(Function(z) z.Id = value)
        End Set
    End Property

    Private Function IsCustom() As Boolean
        Return ListBoxFormat.SelectedIndex = ListBoxFormat.Items.Count - 1
    End Function

    Private Sub SetControls()
        TextBoxCustomFormat.Enabled = IsCustom()
        ComboBoxTimeZone.Enabled = ConvertToTimeZone
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' The time now, as the clock will show it.
    ''' </summary>
    Private Sub ShowPreviewData()
        Try
            Dim Time As Date = Now
            If ConvertToTimeZone AndAlso ComboBoxTimeZone.SelectedIndex >= 0 Then Time = TimeZoneInfo.ConvertTime(Now, _TimeZones(ComboBoxTimeZone.SelectedIndex))
            If IsCustom() Then
                LabelPreview.Text = Format(Time, CustomFormat)
            ElseIf ListBoxFormat.SelectedIndex >= 0 Then
                LabelPreview.Text = Time.ToString(_Formats.Formats.GetByIndex(ListBoxFormat.SelectedIndex))
            End If
        Catch ex As Exception
            LabelPreview.Text = ""
        End Try
    End Sub

    Private Sub Control_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles ListBoxFormat.SelectedIndexChanged, TextBoxCustomFormat.TextChanged, CheckBoxConvertToTimeZone.CheckedChanged, ComboBoxTimeZone.SelectedIndexChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' A custom format needs its text, and a time zone needs choosing.
    ''' </summary>
    Private Function MissingValue() As String
        If IsCustom() AndAlso CustomFormat.Trim = "" Then Return "Enter the custom format."
        If ConvertToTimeZone AndAlso TimeZone = "" Then Return "Select the time zone."
        Return ""
    End Function

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ShapeClock_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' The tip is shown at most once a session, and never again once the user asks so.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipShapeClock AndAlso modVariables.Instance_ShowTipShapeClock Then
            modVariables.Instance_ShowTipShapeClock = False
            Dim _FormTip As New FormTip
            _FormTip.Tip = "A real-time clock shows the current date or time in the format chosen here, and updates during the slide show."
            If _FormTip.ShowDialog(Me) = DialogResult.OK AndAlso _FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeClock = False
                My.Settings.Save()
            End If
            _FormTip.Dispose()
        End If
    End Sub

End Class
