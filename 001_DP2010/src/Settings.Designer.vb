<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Settings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Settings))
        Me.CheckBoxWriteToLogfile = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLightWeightChartProcessing = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCleanupPowerPointTemporaryFiles = New System.Windows.Forms.CheckBox()
        Me.LabelCleanupPowerPointOlderThan = New System.Windows.Forms.Label()
        Me.NumericUpDownCleanupPowerPointOlderThan = New System.Windows.Forms.NumericUpDown()
        Me.LabelCleanupPowerPointOlderThanUnits = New System.Windows.Forms.Label()
        Me.CheckBoxShowTips = New System.Windows.Forms.CheckBox()
        Me.ButtonShowAllTipsAgain = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownCleanupPowerPointOlderThan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CheckBoxWriteToLogfile
        '
        Me.CheckBoxWriteToLogfile.AutoSize = True
        Me.CheckBoxWriteToLogfile.Location = New System.Drawing.Point(15, 15)
        Me.CheckBoxWriteToLogfile.Text = "Write a log file"
        Me.CheckBoxWriteToLogfile.UseVisualStyleBackColor = True
        Me.CheckBoxWriteToLogfile.Name = "CheckBoxWriteToLogfile"
        Me.CheckBoxWriteToLogfile.TabIndex = 0
        '
        'CheckBoxLightWeightChartProcessing
        '
        Me.CheckBoxLightWeightChartProcessing.AutoSize = True
        Me.CheckBoxLightWeightChartProcessing.Location = New System.Drawing.Point(15, 40)
        Me.CheckBoxLightWeightChartProcessing.Text = "Light-weight chart processing (faster, fewer chart features)"
        Me.CheckBoxLightWeightChartProcessing.UseVisualStyleBackColor = True
        Me.CheckBoxLightWeightChartProcessing.Name = "CheckBoxLightWeightChartProcessing"
        Me.CheckBoxLightWeightChartProcessing.TabIndex = 1
        '
        'CheckBoxCleanupPowerPointTemporaryFiles
        '
        Me.CheckBoxCleanupPowerPointTemporaryFiles.AutoSize = True
        Me.CheckBoxCleanupPowerPointTemporaryFiles.Location = New System.Drawing.Point(15, 65)
        Me.CheckBoxCleanupPowerPointTemporaryFiles.Text = "Clean up the temporary files of the slide show"
        Me.CheckBoxCleanupPowerPointTemporaryFiles.UseVisualStyleBackColor = True
        Me.CheckBoxCleanupPowerPointTemporaryFiles.Name = "CheckBoxCleanupPowerPointTemporaryFiles"
        Me.CheckBoxCleanupPowerPointTemporaryFiles.TabIndex = 2
        '
        'LabelCleanupPowerPointOlderThan
        '
        Me.LabelCleanupPowerPointOlderThan.AutoSize = True
        Me.LabelCleanupPowerPointOlderThan.Location = New System.Drawing.Point(33, 92)
        Me.LabelCleanupPowerPointOlderThan.Text = "that are older than"
        Me.LabelCleanupPowerPointOlderThan.Name = "LabelCleanupPowerPointOlderThan"
        Me.LabelCleanupPowerPointOlderThan.TabIndex = 3
        '
        'NumericUpDownCleanupPowerPointOlderThan
        '
        Me.NumericUpDownCleanupPowerPointOlderThan.Location = New System.Drawing.Point(150, 90)
        Me.NumericUpDownCleanupPowerPointOlderThan.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownCleanupPowerPointOlderThan.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownCleanupPowerPointOlderThan.Value = New Decimal(New Integer() {60, 0, 0, 0})
        Me.NumericUpDownCleanupPowerPointOlderThan.Name = "NumericUpDownCleanupPowerPointOlderThan"
        Me.NumericUpDownCleanupPowerPointOlderThan.TabIndex = 4
        '
        'LabelCleanupPowerPointOlderThanUnits
        '
        Me.LabelCleanupPowerPointOlderThanUnits.AutoSize = True
        Me.LabelCleanupPowerPointOlderThanUnits.Location = New System.Drawing.Point(226, 92)
        Me.LabelCleanupPowerPointOlderThanUnits.Text = "minutes"
        Me.LabelCleanupPowerPointOlderThanUnits.Name = "LabelCleanupPowerPointOlderThanUnits"
        Me.LabelCleanupPowerPointOlderThanUnits.TabIndex = 5
        '
        'CheckBoxShowTips
        '
        Me.CheckBoxShowTips.AutoSize = True
        Me.CheckBoxShowTips.Location = New System.Drawing.Point(15, 122)
        Me.CheckBoxShowTips.Text = "Show the tips on the dialogs"
        Me.CheckBoxShowTips.UseVisualStyleBackColor = True
        Me.CheckBoxShowTips.Name = "CheckBoxShowTips"
        Me.CheckBoxShowTips.TabIndex = 6
        '
        'ButtonShowAllTipsAgain
        '
        Me.ButtonShowAllTipsAgain.Location = New System.Drawing.Point(33, 145)
        Me.ButtonShowAllTipsAgain.Size = New System.Drawing.Size(140, 23)
        Me.ButtonShowAllTipsAgain.Text = "Show all tips again"
        Me.ButtonShowAllTipsAgain.UseVisualStyleBackColor = True
        Me.ButtonShowAllTipsAgain.Name = "ButtonShowAllTipsAgain"
        Me.ButtonShowAllTipsAgain.TabIndex = 7
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(262, 211)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 8
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.Text = "OK"
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.TabIndex = 1
        '
        'Settings
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(420, 250)
        Me.Controls.Add(Me.CheckBoxWriteToLogfile)
        Me.Controls.Add(Me.CheckBoxLightWeightChartProcessing)
        Me.Controls.Add(Me.CheckBoxCleanupPowerPointTemporaryFiles)
        Me.Controls.Add(Me.LabelCleanupPowerPointOlderThan)
        Me.Controls.Add(Me.NumericUpDownCleanupPowerPointOlderThan)
        Me.Controls.Add(Me.LabelCleanupPowerPointOlderThanUnits)
        Me.Controls.Add(Me.CheckBoxShowTips)
        Me.Controls.Add(Me.ButtonShowAllTipsAgain)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Settings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        CType(Me.NumericUpDownCleanupPowerPointOlderThan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents CheckBoxWriteToLogfile As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLightWeightChartProcessing As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCleanupPowerPointTemporaryFiles As System.Windows.Forms.CheckBox
    Friend WithEvents LabelCleanupPowerPointOlderThan As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownCleanupPowerPointOlderThan As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelCleanupPowerPointOlderThanUnits As System.Windows.Forms.Label
    Friend WithEvents CheckBoxShowTips As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonShowAllTipsAgain As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
