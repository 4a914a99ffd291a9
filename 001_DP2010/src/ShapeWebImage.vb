''' <summary>
''' Dialog that edits the settings of a website image: address, full size or fixed width and height,
''' timeout, delay, script, Java and ActiveX switches, and refresh mode and rate. Almost every
''' property reads and writes its control directly, so values set before showing the form appear in
''' it, and after OK the caller reads the edited values back from the same properties. Call Loaded
''' after setting the properties so that the width and height boxes match the full-size checkbox. On
''' load the form sets its icon and may show a one-time tip whose opt-out is saved to the user
''' settings.
''' </summary>
Public Class ShapeWebImage

    Private _loaded As Boolean = False
    ''' <summary>
    ''' Runs SetControls after the caller has filled in the properties, because setting FullSize
    ''' alone does not refresh the enabled state of the size boxes if the checkbox value does not
    ''' change.
    ''' </summary>
    Public Sub Loaded()
        Bind()

        SetControls()
        _loaded = True
    End Sub

    ''' <summary>
    ''' The caller tells OK from Cancel by DialogResult and should read the properties only after
    ''' OK.
    ''' </summary>
    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ' Form properties

    Public Property URL As String
        Get
            Return TextBoxURL.Text
        End Get
        Set(value As String)
            TextBoxURL.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties this one is not tied to a control, so it only keeps whatever the
    ''' caller stores in it.
    ''' </summary>
    Public Property PictureFilename As String

    Public Property FullSize As Boolean
        Get
            Return CheckBoxFullSize.Checked
        End Get
        Set(value As Boolean)
            CheckBoxFullSize.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' NumericUpDown.Value is a Decimal, so values convert on both sides, and setting a value
    ''' outside Minimum to Maximum throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Property ImageWidth As Single
        Get
            Return NumericUpDownWidth.Value
        End Get
        Set(value As Single)
            NumericUpDownWidth.Value = value
        End Set
    End Property

    Public Property ImageHeight As Single
        Get
            Return NumericUpDownHeight.Value
        End Get
        Set(value As Single)
            NumericUpDownHeight.Value = value
        End Set
    End Property


    Public Property Timeout As Single
        Get
            Return NumericUpDownTimeout.Value
        End Get
        Set(value As Single)
            NumericUpDownTimeout.Value = value
        End Set
    End Property


    Public Property Delay As Single
        Get
            Return NumericUpDownDelay.Value
        End Get
        Set(value As Single)
            NumericUpDownDelay.Value = value
        End Set
    End Property


    Public Property EnableScripts As Boolean
        Get
            Return CheckBoxEnableScripts.Checked
        End Get
        Set(value As Boolean)
            CheckBoxEnableScripts.Checked = value
        End Set
    End Property

    Public Property EnableJava As Boolean
        Get
            Return CheckBoxEnableJava.Checked
        End Get
        Set(value As Boolean)
            CheckBoxEnableJava.Checked = value
        End Set
    End Property

    Public Property EnableActiveX As Boolean
        Get
            Return CheckBoxEnableActiveX.Checked
        End Get
        Set(value As Boolean)
            CheckBoxEnableActiveX.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Only the continuous radio button is read; setting False unchecks it without checking any
    ''' other button in the group.
    ''' </summary>
    Public Property RefreshContinuously As Boolean
        Get
            Return RadioButtonDataRefreshContinuous.Checked
        End Get
        Set(value As Boolean)
            RadioButtonDataRefreshContinuous.Checked = value
        End Set
    End Property

    Public Property RefreshRate As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            ' A value outside the control's range is silently dropped and the previous rate stays.
            If NumericUpDownRefreshRate.Minimum <= value And value <= NumericUpDownRefreshRate.Maximum Then
                NumericUpDownRefreshRate.Value = value
            End If
        End Set
    End Property

    ' Subs


    Private Sub Bind()

    End Sub
    Private Sub SetControls()
        ' With full size checked the fixed width and height do not apply, so both boxes are
        ' disabled.
        NumericUpDownWidth.Enabled = Not CheckBoxFullSize.Checked
        NumericUpDownHeight.Enabled = Not CheckBoxFullSize.Checked
    End Sub
    Private Sub ShowPreviewData()

    End Sub

    Private Sub ShapeWebImage_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon

        ' The per-run flag is cleared before the tip is shown, so the tip appears at most once per
        ' run even when the user does not opt out.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso (My.Settings.ShowTipShapeWebsitePicture And modVariables.Instance_ShowTipShapeWebsitePicture) Then
            modVariables.Instance_ShowTipShapeWebsitePicture = False
            Dim frmTip As New FormTip()
            frmTip.Tip = "A website image is an image version of a website or URL. It will be rendered in background and shown as fast as possible. No time spent anymore to load and render web pages anymore. Note that you can always crop the image to a smaller part that you want to visualize. " & vbCrLf
            ' The opt-out is saved only when the tip is closed with OK and its checkbox is ticked.
            If frmTip.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK AndAlso frmTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeWebsitePicture = False
                My.Settings.Save()
            End If
            frmTip.Dispose()
        End If
    End Sub

    Private _shown As Boolean = False

    ''' <summary>
    ''' Each toggle of full size enables or disables the size boxes at once.
    ''' </summary>
    Private Sub CheckBoxFullSize_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxFullSize.CheckedChanged
        SetControls()
    End Sub


End Class
