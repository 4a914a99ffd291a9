<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PresentationProperties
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PresentationProperties))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.CheckBoxShowOpenDialog = New System.Windows.Forms.CheckBox()
        Me.CheckBoxShowErrorsAtSlideShowEnd = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRefreshAfterOpening = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRefreshLinkedObjects = New System.Windows.Forms.CheckBox()
        Me.ButtonDisableDataPoint = New System.Windows.Forms.Button()
        Me.NumericUpDownRefreshLinkedObjectsInterval = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshEvery = New System.Windows.Forms.Label()
        Me.LabelRefreshIntervalSeconds = New System.Windows.Forms.Label()
        Me.CheckBoxBlankOnSave = New System.Windows.Forms.CheckBox()
        Me.GroupBoxRefreshOption = New System.Windows.Forms.GroupBox()
        Me.RadioButtonRefreshOptionAsynchronousRefresh = New System.Windows.Forms.RadioButton()
        Me.RadioButtonRefreshOptionSynchronousRefresh = New System.Windows.Forms.RadioButton()
        Me.RadioButtonRefreshOptionDataPointDecides = New System.Windows.Forms.RadioButton()
        Me.LabelDisableDataPoint = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ButtonVariables = New System.Windows.Forms.Button()
        Me.CheckBoxUseDataCaching = New System.Windows.Forms.CheckBox()
        Me.CheckBoxIntelligentUpdating = New System.Windows.Forms.CheckBox()
        Me.ButtonBlankNow = New System.Windows.Forms.Button()
        Me.CheckBoxRefreshStartingSlideshow = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRefreshLinkedObjectsInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxRefreshOption.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(301, 386)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 15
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
        'CheckBoxShowOpenDialog
        '
        Me.CheckBoxShowOpenDialog.AutoSize = True
        Me.CheckBoxShowOpenDialog.Checked = True
        Me.CheckBoxShowOpenDialog.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxShowOpenDialog.Location = New System.Drawing.Point(12, 13)
        Me.CheckBoxShowOpenDialog.Name = "CheckBoxShowOpenDialog"
        Me.CheckBoxShowOpenDialog.Size = New System.Drawing.Size(273, 17)
        Me.CheckBoxShowOpenDialog.TabIndex = 0
        Me.CheckBoxShowOpenDialog.Text = "Show status window when opening this presentation"
        Me.CheckBoxShowOpenDialog.UseVisualStyleBackColor = True
        '
        'CheckBoxShowErrorsAtSlideShowEnd
        '
        Me.CheckBoxShowErrorsAtSlideShowEnd.AutoSize = True
        Me.CheckBoxShowErrorsAtSlideShowEnd.Checked = True
        Me.CheckBoxShowErrorsAtSlideShowEnd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxShowErrorsAtSlideShowEnd.Location = New System.Drawing.Point(12, 128)
        Me.CheckBoxShowErrorsAtSlideShowEnd.Name = "CheckBoxShowErrorsAtSlideShowEnd"
        Me.CheckBoxShowErrorsAtSlideShowEnd.Size = New System.Drawing.Size(232, 17)
        Me.CheckBoxShowErrorsAtSlideShowEnd.TabIndex = 5
        Me.CheckBoxShowErrorsAtSlideShowEnd.Text = "Show errors (if any) when ending slide show"
        Me.CheckBoxShowErrorsAtSlideShowEnd.UseVisualStyleBackColor = True
        '
        'CheckBoxRefreshAfterOpening
        '
        Me.CheckBoxRefreshAfterOpening.AutoSize = True
        Me.CheckBoxRefreshAfterOpening.Checked = True
        Me.CheckBoxRefreshAfterOpening.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRefreshAfterOpening.Location = New System.Drawing.Point(12, 59)
        Me.CheckBoxRefreshAfterOpening.Name = "CheckBoxRefreshAfterOpening"
        Me.CheckBoxRefreshAfterOpening.Size = New System.Drawing.Size(295, 17)
        Me.CheckBoxRefreshAfterOpening.TabIndex = 2
        Me.CheckBoxRefreshAfterOpening.Text = "Refresh shapes automatically when opening presentation"
        Me.CheckBoxRefreshAfterOpening.UseVisualStyleBackColor = True
        '
        'CheckBoxRefreshLinkedObjects
        '
        Me.CheckBoxRefreshLinkedObjects.AutoSize = True
        Me.CheckBoxRefreshLinkedObjects.Checked = True
        Me.CheckBoxRefreshLinkedObjects.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRefreshLinkedObjects.Location = New System.Drawing.Point(12, 174)
        Me.CheckBoxRefreshLinkedObjects.Name = "CheckBoxRefreshLinkedObjects"
        Me.CheckBoxRefreshLinkedObjects.Size = New System.Drawing.Size(195, 17)
        Me.CheckBoxRefreshLinkedObjects.TabIndex = 7
        Me.CheckBoxRefreshLinkedObjects.Text = "Refresh linked objects automatically" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.CheckBoxRefreshLinkedObjects.UseVisualStyleBackColor = True
        '
        'ButtonDisableDataPoint
        '
        Me.ButtonDisableDataPoint.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonDisableDataPoint.Location = New System.Drawing.Point(377, 348)
        Me.ButtonDisableDataPoint.Name = "ButtonDisableDataPoint"
        Me.ButtonDisableDataPoint.Size = New System.Drawing.Size(67, 23)
        Me.ButtonDisableDataPoint.TabIndex = 13
        Me.ButtonDisableDataPoint.Text = "Delete"
        '
        'NumericUpDownRefreshLinkedObjectsInterval
        '
        Me.NumericUpDownRefreshLinkedObjectsInterval.Location = New System.Drawing.Point(120, 199)
        Me.NumericUpDownRefreshLinkedObjectsInterval.Maximum = New Decimal(New Integer() {9999999, 0, 0, 0})
        Me.NumericUpDownRefreshLinkedObjectsInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRefreshLinkedObjectsInterval.Name = "NumericUpDownRefreshLinkedObjectsInterval"
        Me.NumericUpDownRefreshLinkedObjectsInterval.Size = New System.Drawing.Size(65, 20)
        Me.NumericUpDownRefreshLinkedObjectsInterval.TabIndex = 9
        Me.NumericUpDownRefreshLinkedObjectsInterval.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'LabelRefreshEvery
        '
        Me.LabelRefreshEvery.AutoSize = True
        Me.LabelRefreshEvery.Location = New System.Drawing.Point(36, 201)
        Me.LabelRefreshEvery.Name = "LabelRefreshEvery"
        Me.LabelRefreshEvery.Size = New System.Drawing.Size(76, 13)
        Me.LabelRefreshEvery.TabIndex = 8
        Me.LabelRefreshEvery.Text = "Refresh every:"
        '
        'LabelRefreshIntervalSeconds
        '
        Me.LabelRefreshIntervalSeconds.AutoSize = True
        Me.LabelRefreshIntervalSeconds.Location = New System.Drawing.Point(191, 201)
        Me.LabelRefreshIntervalSeconds.Name = "LabelRefreshIntervalSeconds"
        Me.LabelRefreshIntervalSeconds.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshIntervalSeconds.TabIndex = 10
        Me.LabelRefreshIntervalSeconds.Text = "seconds"
        '
        'CheckBoxBlankOnSave
        '
        Me.CheckBoxBlankOnSave.AutoSize = True
        Me.CheckBoxBlankOnSave.Location = New System.Drawing.Point(12, 151)
        Me.CheckBoxBlankOnSave.Name = "CheckBoxBlankOnSave"
        Me.CheckBoxBlankOnSave.Size = New System.Drawing.Size(264, 17)
        Me.CheckBoxBlankOnSave.TabIndex = 6
        Me.CheckBoxBlankOnSave.Text = "Blank DataPoint shapes when saving presentation"
        Me.CheckBoxBlankOnSave.UseVisualStyleBackColor = True
        '
        'GroupBoxRefreshOption
        '
        Me.GroupBoxRefreshOption.Controls.Add(Me.RadioButtonRefreshOptionAsynchronousRefresh)
        Me.GroupBoxRefreshOption.Controls.Add(Me.RadioButtonRefreshOptionSynchronousRefresh)
        Me.GroupBoxRefreshOption.Controls.Add(Me.RadioButtonRefreshOptionDataPointDecides)
        Me.GroupBoxRefreshOption.Location = New System.Drawing.Point(12, 227)
        Me.GroupBoxRefreshOption.Name = "GroupBoxRefreshOption"
        Me.GroupBoxRefreshOption.Size = New System.Drawing.Size(434, 100)
        Me.GroupBoxRefreshOption.TabIndex = 11
        Me.GroupBoxRefreshOption.TabStop = False
        Me.GroupBoxRefreshOption.Text = "Data refresh option"
        '
        'RadioButtonRefreshOptionAsynchronousRefresh
        '
        Me.RadioButtonRefreshOptionAsynchronousRefresh.AutoSize = True
        Me.RadioButtonRefreshOptionAsynchronousRefresh.Location = New System.Drawing.Point(27, 68)
        Me.RadioButtonRefreshOptionAsynchronousRefresh.Name = "RadioButtonRefreshOptionAsynchronousRefresh"
        Me.RadioButtonRefreshOptionAsynchronousRefresh.Size = New System.Drawing.Size(191, 17)
        Me.RadioButtonRefreshOptionAsynchronousRefresh.TabIndex = 2
        Me.RadioButtonRefreshOptionAsynchronousRefresh.TabStop = True
        Me.RadioButtonRefreshOptionAsynchronousRefresh.Text = "Update the shapes asynchronously"
        Me.RadioButtonRefreshOptionAsynchronousRefresh.UseVisualStyleBackColor = True
        '
        'RadioButtonRefreshOptionSynchronousRefresh
        '
        Me.RadioButtonRefreshOptionSynchronousRefresh.AutoSize = True
        Me.RadioButtonRefreshOptionSynchronousRefresh.Location = New System.Drawing.Point(27, 45)
        Me.RadioButtonRefreshOptionSynchronousRefresh.Name = "RadioButtonRefreshOptionSynchronousRefresh"
        Me.RadioButtonRefreshOptionSynchronousRefresh.Size = New System.Drawing.Size(185, 17)
        Me.RadioButtonRefreshOptionSynchronousRefresh.TabIndex = 1
        Me.RadioButtonRefreshOptionSynchronousRefresh.TabStop = True
        Me.RadioButtonRefreshOptionSynchronousRefresh.Text = "Update the shapes synchronously"
        Me.RadioButtonRefreshOptionSynchronousRefresh.UseVisualStyleBackColor = True
        '
        'RadioButtonRefreshOptionDataPointDecides
        '
        Me.RadioButtonRefreshOptionDataPointDecides.AutoSize = True
        Me.RadioButtonRefreshOptionDataPointDecides.Location = New System.Drawing.Point(27, 22)
        Me.RadioButtonRefreshOptionDataPointDecides.Name = "RadioButtonRefreshOptionDataPointDecides"
        Me.RadioButtonRefreshOptionDataPointDecides.Size = New System.Drawing.Size(201, 17)
        Me.RadioButtonRefreshOptionDataPointDecides.TabIndex = 0
        Me.RadioButtonRefreshOptionDataPointDecides.TabStop = True
        Me.RadioButtonRefreshOptionDataPointDecides.Text = "Let DataPoint decide (recommended)"
        Me.RadioButtonRefreshOptionDataPointDecides.UseVisualStyleBackColor = True
        '
        'LabelDisableDataPoint
        '
        Me.LabelDisableDataPoint.AutoSize = True
        Me.LabelDisableDataPoint.Location = New System.Drawing.Point(58, 353)
        Me.LabelDisableDataPoint.Name = "LabelDisableDataPoint"
        Me.LabelDisableDataPoint.Size = New System.Drawing.Size(243, 13)
        Me.LabelDisableDataPoint.TabIndex = 12
        Me.LabelDisableDataPoint.Text = "Delete all DataPoint settings from this presentation"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(16, 333)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 11
        Me.PictureBox1.TabStop = False
        '
        'ButtonVariables
        '
        Me.ButtonVariables.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonVariables.Location = New System.Drawing.Point(18, 390)
        Me.ButtonVariables.Name = "ButtonVariables"
        Me.ButtonVariables.Size = New System.Drawing.Size(67, 23)
        Me.ButtonVariables.TabIndex = 14
        Me.ButtonVariables.Text = "Variables"
        '
        'CheckBoxUseDataCaching
        '
        Me.CheckBoxUseDataCaching.AutoSize = True
        Me.CheckBoxUseDataCaching.Checked = True
        Me.CheckBoxUseDataCaching.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxUseDataCaching.Location = New System.Drawing.Point(12, 105)
        Me.CheckBoxUseDataCaching.Name = "CheckBoxUseDataCaching"
        Me.CheckBoxUseDataCaching.Size = New System.Drawing.Size(110, 17)
        Me.CheckBoxUseDataCaching.TabIndex = 4
        Me.CheckBoxUseDataCaching.Text = "Use data caching"
        Me.CheckBoxUseDataCaching.UseVisualStyleBackColor = True
        '
        'CheckBoxIntelligentUpdating
        '
        Me.CheckBoxIntelligentUpdating.AutoSize = True
        Me.CheckBoxIntelligentUpdating.Checked = True
        Me.CheckBoxIntelligentUpdating.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxIntelligentUpdating.Location = New System.Drawing.Point(12, 82)
        Me.CheckBoxIntelligentUpdating.Name = "CheckBoxIntelligentUpdating"
        Me.CheckBoxIntelligentUpdating.Size = New System.Drawing.Size(392, 17)
        Me.CheckBoxIntelligentUpdating.TabIndex = 3
        Me.CheckBoxIntelligentUpdating.Text = "In the running slide show, refresh shapes of the current and the next slide only"
        Me.CheckBoxIntelligentUpdating.UseVisualStyleBackColor = True
        '
        'ButtonBlankNow
        '
        Me.ButtonBlankNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonBlankNow.Location = New System.Drawing.Point(104, 427)
        Me.ButtonBlankNow.Name = "ButtonBlankNow"
        Me.ButtonBlankNow.Size = New System.Drawing.Size(140, 23)
        Me.ButtonBlankNow.TabIndex = 14
        Me.ButtonBlankNow.Text = "Blank and Save now"
        Me.ButtonBlankNow.Visible = False
        '
        'CheckBoxRefreshStartingSlideshow
        '
        Me.CheckBoxRefreshStartingSlideshow.AutoSize = True
        Me.CheckBoxRefreshStartingSlideshow.Checked = True
        Me.CheckBoxRefreshStartingSlideshow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRefreshStartingSlideshow.Location = New System.Drawing.Point(12, 36)
        Me.CheckBoxRefreshStartingSlideshow.Name = "CheckBoxRefreshStartingSlideshow"
        Me.CheckBoxRefreshStartingSlideshow.Size = New System.Drawing.Size(219, 17)
        Me.CheckBoxRefreshStartingSlideshow.TabIndex = 1
        Me.CheckBoxRefreshStartingSlideshow.Text = "Refresh shapes when running slide show"
        Me.CheckBoxRefreshStartingSlideshow.UseVisualStyleBackColor = True
        '
        'PresentationProperties
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(459, 427)
        Me.Controls.Add(Me.CheckBoxRefreshStartingSlideshow)
        Me.Controls.Add(Me.ButtonBlankNow)
        Me.Controls.Add(Me.CheckBoxIntelligentUpdating)
        Me.Controls.Add(Me.CheckBoxUseDataCaching)
        Me.Controls.Add(Me.ButtonVariables)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.LabelDisableDataPoint)
        Me.Controls.Add(Me.GroupBoxRefreshOption)
        Me.Controls.Add(Me.CheckBoxBlankOnSave)
        Me.Controls.Add(Me.LabelRefreshIntervalSeconds)
        Me.Controls.Add(Me.LabelRefreshEvery)
        Me.Controls.Add(Me.NumericUpDownRefreshLinkedObjectsInterval)
        Me.Controls.Add(Me.ButtonDisableDataPoint)
        Me.Controls.Add(Me.CheckBoxRefreshLinkedObjects)
        Me.Controls.Add(Me.CheckBoxRefreshAfterOpening)
        Me.Controls.Add(Me.CheckBoxShowErrorsAtSlideShowEnd)
        Me.Controls.Add(Me.CheckBoxShowOpenDialog)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PresentationProperties"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Presentation properties"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.NumericUpDownRefreshLinkedObjectsInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRefreshOption.ResumeLayout(False)
        Me.GroupBoxRefreshOption.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents CheckBoxShowOpenDialog As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxShowErrorsAtSlideShowEnd As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRefreshAfterOpening As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRefreshLinkedObjects As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonDisableDataPoint As System.Windows.Forms.Button
    Friend WithEvents NumericUpDownRefreshLinkedObjectsInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshEvery As System.Windows.Forms.Label
    Friend WithEvents LabelRefreshIntervalSeconds As System.Windows.Forms.Label
    Friend WithEvents CheckBoxBlankOnSave As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxRefreshOption As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonRefreshOptionAsynchronousRefresh As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRefreshOptionSynchronousRefresh As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRefreshOptionDataPointDecides As System.Windows.Forms.RadioButton
    Friend WithEvents LabelDisableDataPoint As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonVariables As System.Windows.Forms.Button
    Friend WithEvents CheckBoxUseDataCaching As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxIntelligentUpdating As Windows.Forms.CheckBox
    Friend WithEvents ButtonBlankNow As Windows.Forms.Button
    Friend WithEvents CheckBoxRefreshStartingSlideshow As Windows.Forms.CheckBox
End Class
