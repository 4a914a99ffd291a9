<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MicrosoftYammerList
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
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox
        Me.RadioButtonDataRefreshContinuous = New System.Windows.Forms.RadioButton
        Me.RadioButtonDataRefreshOnlyOnce = New System.Windows.Forms.RadioButton
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown
        Me.LabelRefreshRate = New System.Windows.Forms.Label
        Me.GroupBoxSource = New System.Windows.Forms.GroupBox
        Me.ListBoxGroups = New System.Windows.Forms.ListBox
        Me.RadioButtonOneSpecificGroup = New System.Windows.Forms.RadioButton
        Me.RadioButtonAllGroups = New System.Windows.Forms.RadioButton
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.ButtonAdvanced = New System.Windows.Forms.Button
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxSource.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshContinuous)
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshOnlyOnce)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(21, 210)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(430, 101)
        Me.GroupBoxRefreshRate.TabIndex = 1
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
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
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {5, 0, 0, 0})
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
        'GroupBoxSource
        '
        Me.GroupBoxSource.Controls.Add(Me.ListBoxGroups)
        Me.GroupBoxSource.Controls.Add(Me.RadioButtonOneSpecificGroup)
        Me.GroupBoxSource.Controls.Add(Me.RadioButtonAllGroups)
        Me.GroupBoxSource.Location = New System.Drawing.Point(21, 12)
        Me.GroupBoxSource.Name = "GroupBoxSource"
        Me.GroupBoxSource.Size = New System.Drawing.Size(430, 192)
        Me.GroupBoxSource.TabIndex = 0
        Me.GroupBoxSource.TabStop = False
        Me.GroupBoxSource.Text = "Source"
        '
        'ListBoxGroups
        '
        Me.ListBoxGroups.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListBoxGroups.FormattingEnabled = True
        Me.ListBoxGroups.Location = New System.Drawing.Point(44, 67)
        Me.ListBoxGroups.Name = "ListBoxGroups"
        Me.ListBoxGroups.Size = New System.Drawing.Size(369, 106)
        Me.ListBoxGroups.TabIndex = 2
        '
        'RadioButtonOneSpecificGroup
        '
        Me.RadioButtonOneSpecificGroup.AutoSize = True
        Me.RadioButtonOneSpecificGroup.Location = New System.Drawing.Point(16, 44)
        Me.RadioButtonOneSpecificGroup.Name = "RadioButtonOneSpecificGroup"
        Me.RadioButtonOneSpecificGroup.Size = New System.Drawing.Size(114, 17)
        Me.RadioButtonOneSpecificGroup.TabIndex = 1
        Me.RadioButtonOneSpecificGroup.Text = "One specific group"
        Me.RadioButtonOneSpecificGroup.UseVisualStyleBackColor = True
        '
        'RadioButtonAllGroups
        '
        Me.RadioButtonAllGroups.AutoSize = True
        Me.RadioButtonAllGroups.Checked = True
        Me.RadioButtonAllGroups.Location = New System.Drawing.Point(16, 21)
        Me.RadioButtonAllGroups.Name = "RadioButtonAllGroups"
        Me.RadioButtonAllGroups.Size = New System.Drawing.Size(71, 17)
        Me.RadioButtonAllGroups.TabIndex = 0
        Me.RadioButtonAllGroups.TabStop = True
        Me.RadioButtonAllGroups.Text = "All groups"
        Me.RadioButtonAllGroups.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(305, 325)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Enabled = False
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
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(17, 328)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 2
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'MicrosoftYammerList
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(471, 366)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.GroupBoxSource)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MicrosoftYammerList"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Microsoft Yammer Group"
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSource.ResumeLayout(False)
        Me.GroupBoxSource.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBoxRefreshRate As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonDataRefreshContinuous As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDataRefreshOnlyOnce As System.Windows.Forms.RadioButton
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents GroupBoxSource As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonOneSpecificGroup As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonAllGroups As System.Windows.Forms.RadioButton
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents ListBoxGroups As System.Windows.Forms.ListBox
End Class
