''' <summary>
''' The add-in's own settings (My.Settings) that its code reads: the log file, light-weight chart
''' processing, the clean-up of the slide show's temporary files, and the dialog tips. OK saves
''' them; Cancel leaves them as they were.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Each tip's setting, by name: one check box stands for all of them.
    ''' </summary>
    Private Shared ReadOnly _TipSettings() As String = {
        "ShowTipSlideProperties", "ShowTipConnectionsList", "ShowTipConnectionsRefresh", "ShowTipPresentationProperties",
        "ShowTipSnapShotGeneration", "ShowTipSlideScrolling", "ShowTipShapeTextbox", "ShowTipShapeTable",
        "ShowTipShapeTableRangeSelection", "ShowTipShapeChart", "ShowTipShapeGraph", "ShowTipShapeClock",
        "ShowTipShapePicture", "ShowTipShapeWebsitePicture", "ShowTipShapeObject", "ShowTipShapeMeter",
        "ShowTipShapePointer", "ShowTipShapeAudio", "ShowTipShapeVideo", "ShowTipShapeClear"}

    Private _ShowAllTipsAgain As Boolean = False

    Public Property WriteToLogfile() As Boolean
        Get
            Return CheckBoxWriteToLogfile.Checked
        End Get
        Set(value As Boolean)
            CheckBoxWriteToLogfile.Checked = value
        End Set
    End Property

    Public Property LightWeightChartProcessing() As Boolean
        Get
            Return CheckBoxLightWeightChartProcessing.Checked
        End Get
        Set(value As Boolean)
            CheckBoxLightWeightChartProcessing.Checked = value
        End Set
    End Property

    Public Property CleanupPowerPointTemporaryFiles() As Boolean
        Get
            Return CheckBoxCleanupPowerPointTemporaryFiles.Checked
        End Get
        Set(value As Boolean)
            CheckBoxCleanupPowerPointTemporaryFiles.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Minutes; the slide show removes its temporary files once they are older.
    ''' </summary>
    Public Property CleanupPowerPointOlderThan() As Double
        Get
            Return NumericUpDownCleanupPowerPointOlderThan.Value
        End Get
        Set(value As Double)
            NumericUpDownCleanupPowerPointOlderThan.Value = Math.Min(NumericUpDownCleanupPowerPointOlderThan.Maximum, Math.Max(0, CDec(value)))
        End Set
    End Property

    ''' <summary>
    ''' Off turns every tip off; on leaves each tip as it was, unless all are shown again.
    ''' </summary>
    Public Property ShowTips() As Boolean
        Get
            Return CheckBoxShowTips.Checked
        End Get
        Set(value As Boolean)
            CheckBoxShowTips.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the dialog from My.Settings. The tips count as shown while any one of them is.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        With My.Settings
            WriteToLogfile = .WriteToLogfile
            LightWeightChartProcessing = .LightWeightChartProcessing
            CleanupPowerPointTemporaryFiles = .CleanupPowerPointTemporaryFiles
            CleanupPowerPointOlderThan = .CleanupPowerPointOlderThan
            ShowTips = _TipSettings.Any(Function(Name) CBool(.Item(Name)))
        End With
        SetControls()
    End Sub

    ''' <summary>
    ''' Writes the dialog's values into My.Settings and saves them.
    ''' </summary>
    Public Sub SaveSettings()
        With My.Settings
            .WriteToLogfile = WriteToLogfile
            .LightWeightChartProcessing = LightWeightChartProcessing
            .CleanupPowerPointTemporaryFiles = CleanupPowerPointTemporaryFiles
            .CleanupPowerPointOlderThan = CleanupPowerPointOlderThan
            For Each Name As String In _TipSettings
                If Not ShowTips Then
                    .Item(Name) = False
                ElseIf _ShowAllTipsAgain Then
                    .Item(Name) = True
                End If
            Next
            .Save()
        End With
        ' The tips this session has already shown come back too.
        If ShowTips AndAlso _ShowAllTipsAgain Then
            For Each Field As Reflection.FieldInfo In GetType(modVariables).GetFields()
                If Field.Name.StartsWith("Instance_ShowTip") Then Field.SetValue(Nothing, True)
            Next
        End If
    End Sub

    Private Sub SetControls()
        NumericUpDownCleanupPowerPointOlderThan.Enabled = CleanupPowerPointTemporaryFiles
        ButtonShowAllTipsAgain.Enabled = ShowTips
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxCleanupPowerPointTemporaryFiles.CheckedChanged, CheckBoxShowTips.CheckedChanged
        SetControls()
    End Sub

    Private Sub ButtonShowAllTipsAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonShowAllTipsAgain.Click
        _ShowAllTipsAgain = True
        ButtonShowAllTipsAgain.Enabled = False
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        SaveSettings()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Settings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
