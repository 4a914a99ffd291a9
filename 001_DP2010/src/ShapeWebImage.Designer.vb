<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeWebImage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeWebImage))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TextBoxURL = New System.Windows.Forms.TextBox()
        Me.LabelPrefixText = New System.Windows.Forms.Label()
        Me.LabelAlternateSeconds = New System.Windows.Forms.Label()
        Me.NumericUpDownTimeout = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxEnableScripts = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEnableJava = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEnableActiveX = New System.Windows.Forms.CheckBox()
        Me.CheckBoxFullSize = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NumericUpDownWidth = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NumericUpDownHeight = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.NumericUpDownDelay = New System.Windows.Forms.NumericUpDown()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDataRefreshContinuous = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataRefreshOnlyOnce = New System.Windows.Forms.RadioButton()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(353, 359)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 14
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'TextBoxURL
        '
        Me.TextBoxURL.Location = New System.Drawing.Point(136, 12)
        Me.TextBoxURL.Multiline = True
        Me.TextBoxURL.Name = "TextBoxURL"
        Me.TextBoxURL.Size = New System.Drawing.Size(363, 66)
        Me.TextBoxURL.TabIndex = 0
        '
        'LabelPrefixText
        '
        Me.LabelPrefixText.AutoSize = True
        Me.LabelPrefixText.Location = New System.Drawing.Point(10, 15)
        Me.LabelPrefixText.Name = "LabelPrefixText"
        Me.LabelPrefixText.Size = New System.Drawing.Size(74, 13)
        Me.LabelPrefixText.TabIndex = 33
        Me.LabelPrefixText.Text = "Website URL:"
        '
        'LabelAlternateSeconds
        '
        Me.LabelAlternateSeconds.AutoSize = True
        Me.LabelAlternateSeconds.Location = New System.Drawing.Point(223, 118)
        Me.LabelAlternateSeconds.Name = "LabelAlternateSeconds"
        Me.LabelAlternateSeconds.Size = New System.Drawing.Size(47, 13)
        Me.LabelAlternateSeconds.TabIndex = 8
        Me.LabelAlternateSeconds.Text = "seconds"
        '
        'NumericUpDownTimeout
        '
        Me.NumericUpDownTimeout.DecimalPlaces = 1
        Me.NumericUpDownTimeout.Location = New System.Drawing.Point(136, 116)
        Me.NumericUpDownTimeout.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownTimeout.Name = "NumericUpDownTimeout"
        Me.NumericUpDownTimeout.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownTimeout.TabIndex = 4
        Me.NumericUpDownTimeout.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownTimeout.ThousandsSeparator = True
        Me.NumericUpDownTimeout.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'CheckBoxEnableScripts
        '
        Me.CheckBoxEnableScripts.AutoSize = True
        Me.CheckBoxEnableScripts.Location = New System.Drawing.Point(13, 174)
        Me.CheckBoxEnableScripts.Name = "CheckBoxEnableScripts"
        Me.CheckBoxEnableScripts.Size = New System.Drawing.Size(92, 17)
        Me.CheckBoxEnableScripts.TabIndex = 7
        Me.CheckBoxEnableScripts.Text = "Enable scripts"
        Me.CheckBoxEnableScripts.UseVisualStyleBackColor = True
        '
        'CheckBoxEnableJava
        '
        Me.CheckBoxEnableJava.AutoSize = True
        Me.CheckBoxEnableJava.Location = New System.Drawing.Point(13, 197)
        Me.CheckBoxEnableJava.Name = "CheckBoxEnableJava"
        Me.CheckBoxEnableJava.Size = New System.Drawing.Size(85, 17)
        Me.CheckBoxEnableJava.TabIndex = 8
        Me.CheckBoxEnableJava.Text = "Enable Java"
        Me.CheckBoxEnableJava.UseVisualStyleBackColor = True
        '
        'CheckBoxEnableActiveX
        '
        Me.CheckBoxEnableActiveX.AutoSize = True
        Me.CheckBoxEnableActiveX.Location = New System.Drawing.Point(13, 220)
        Me.CheckBoxEnableActiveX.Name = "CheckBoxEnableActiveX"
        Me.CheckBoxEnableActiveX.Size = New System.Drawing.Size(99, 17)
        Me.CheckBoxEnableActiveX.TabIndex = 9
        Me.CheckBoxEnableActiveX.Text = "Enable ActiveX"
        Me.CheckBoxEnableActiveX.UseVisualStyleBackColor = True
        '
        'CheckBoxFullSize
        '
        Me.CheckBoxFullSize.AutoSize = True
        Me.CheckBoxFullSize.Location = New System.Drawing.Point(13, 89)
        Me.CheckBoxFullSize.Name = "CheckBoxFullSize"
        Me.CheckBoxFullSize.Size = New System.Drawing.Size(69, 17)
        Me.CheckBoxFullSize.TabIndex = 1
        Me.CheckBoxFullSize.Text = "Auto size"
        Me.CheckBoxFullSize.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(223, 90)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "pixels (width)"
        '
        'NumericUpDownWidth
        '
        Me.NumericUpDownWidth.DecimalPlaces = 1
        Me.NumericUpDownWidth.Location = New System.Drawing.Point(136, 88)
        Me.NumericUpDownWidth.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownWidth.Name = "NumericUpDownWidth"
        Me.NumericUpDownWidth.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownWidth.TabIndex = 2
        Me.NumericUpDownWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownWidth.ThousandsSeparator = True
        Me.NumericUpDownWidth.Value = New Decimal(New Integer() {1280, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(467, 225)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(33, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "pixels"
        Me.Label3.Visible = False
        '
        'NumericUpDownHeight
        '
        Me.NumericUpDownHeight.DecimalPlaces = 1
        Me.NumericUpDownHeight.Location = New System.Drawing.Point(380, 223)
        Me.NumericUpDownHeight.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownHeight.Name = "NumericUpDownHeight"
        Me.NumericUpDownHeight.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownHeight.TabIndex = 4
        Me.NumericUpDownHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownHeight.ThousandsSeparator = True
        Me.NumericUpDownHeight.Value = New Decimal(New Integer() {800, 0, 0, 0})
        Me.NumericUpDownHeight.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(276, 197)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 54
        Me.Label4.Text = "Width:"
        Me.Label4.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(276, 225)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(41, 13)
        Me.Label5.TabIndex = 55
        Me.Label5.Text = "Height:"
        Me.Label5.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 118)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Timeout:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 146)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(37, 13)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Delay:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(223, 146)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 13)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "seconds"
        '
        'NumericUpDownDelay
        '
        Me.NumericUpDownDelay.DecimalPlaces = 1
        Me.NumericUpDownDelay.Location = New System.Drawing.Point(136, 144)
        Me.NumericUpDownDelay.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownDelay.Name = "NumericUpDownDelay"
        Me.NumericUpDownDelay.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownDelay.TabIndex = 6
        Me.NumericUpDownDelay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownDelay.ThousandsSeparator = True
        Me.NumericUpDownDelay.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshContinuous)
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshOnlyOnce)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(13, 247)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(487, 101)
        Me.GroupBoxRefreshRate.TabIndex = 10
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "URL refresh rate"
        '
        'RadioButtonDataRefreshContinuous
        '
        Me.RadioButtonDataRefreshContinuous.AutoSize = True
        Me.RadioButtonDataRefreshContinuous.Checked = True
        Me.RadioButtonDataRefreshContinuous.Location = New System.Drawing.Point(17, 44)
        Me.RadioButtonDataRefreshContinuous.Name = "RadioButtonDataRefreshContinuous"
        Me.RadioButtonDataRefreshContinuous.Size = New System.Drawing.Size(122, 17)
        Me.RadioButtonDataRefreshContinuous.TabIndex = 1
        Me.RadioButtonDataRefreshContinuous.TabStop = True
        Me.RadioButtonDataRefreshContinuous.Text = "Continuous updating"
        Me.RadioButtonDataRefreshContinuous.UseVisualStyleBackColor = True
        '
        'RadioButtonDataRefreshOnlyOnce
        '
        Me.RadioButtonDataRefreshOnlyOnce.AutoSize = True
        Me.RadioButtonDataRefreshOnlyOnce.Location = New System.Drawing.Point(17, 20)
        Me.RadioButtonDataRefreshOnlyOnce.Name = "RadioButtonDataRefreshOnlyOnce"
        Me.RadioButtonDataRefreshOnlyOnce.Size = New System.Drawing.Size(217, 17)
        Me.RadioButtonDataRefreshOnlyOnce.TabIndex = 0
        Me.RadioButtonDataRefreshOnlyOnce.Text = "Only once at opening of the presentation"
        Me.RadioButtonDataRefreshOnlyOnce.UseVisualStyleBackColor = True
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(202, 71)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 4
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(136, 69)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 3
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(41, 71)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(45, 13)
        Me.LabelRefreshRate.TabIndex = 2
        Me.LabelRefreshRate.Text = "Interval:"
        '
        'ShapeWebImage
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(511, 400)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.NumericUpDownDelay)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.NumericUpDownHeight)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.NumericUpDownWidth)
        Me.Controls.Add(Me.CheckBoxFullSize)
        Me.Controls.Add(Me.CheckBoxEnableActiveX)
        Me.Controls.Add(Me.CheckBoxEnableJava)
        Me.Controls.Add(Me.CheckBoxEnableScripts)
        Me.Controls.Add(Me.LabelAlternateSeconds)
        Me.Controls.Add(Me.NumericUpDownTimeout)
        Me.Controls.Add(Me.TextBoxURL)
        Me.Controls.Add(Me.LabelPrefixText)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeWebImage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Web URL"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.NumericUpDownTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownDelay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TextBoxURL As System.Windows.Forms.TextBox
    Friend WithEvents LabelPrefixText As System.Windows.Forms.Label
    Friend WithEvents LabelAlternateSeconds As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTimeout As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxEnableScripts As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEnableJava As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEnableActiveX As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFullSize As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents NumericUpDownWidth As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents NumericUpDownHeight As NumericUpDown
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents NumericUpDownDelay As NumericUpDown
    Friend WithEvents GroupBoxRefreshRate As GroupBox
    Friend WithEvents RadioButtonDataRefreshContinuous As RadioButton
    Friend WithEvents RadioButtonDataRefreshOnlyOnce As RadioButton
    Friend WithEvents LabelRefreshRateUnits As Label
    Friend WithEvents NumericUpDownRefreshRate As NumericUpDown
    Friend WithEvents LabelRefreshRate As Label
End Class
