<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TextfileConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TextfileConnection))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.LabelFile = New System.Windows.Forms.Label()
        Me.GroupBoxSeparator = New System.Windows.Forms.GroupBox()
        Me.TextBoxCustomSeparator = New System.Windows.Forms.TextBox()
        Me.RadioButtonCustomSeparator = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCommaSeparated = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTabSeparated = New System.Windows.Forms.RadioButton()
        Me.TextBoxFile = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBoxFieldNames = New System.Windows.Forms.GroupBox()
        Me.CheckBoxFirstRowContainsFieldNames = New System.Windows.Forms.CheckBox()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxHasFieldsEnclosedInQuotes = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxSeparator.SuspendLayout()
        Me.GroupBoxFieldNames.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(297, 356)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 7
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
        'LabelFile
        '
        Me.LabelFile.AutoSize = True
        Me.LabelFile.Location = New System.Drawing.Point(13, 15)
        Me.LabelFile.Name = "LabelFile"
        Me.LabelFile.Size = New System.Drawing.Size(26, 13)
        Me.LabelFile.TabIndex = 0
        Me.LabelFile.Text = "File:"
        '
        'GroupBoxSeparator
        '
        Me.GroupBoxSeparator.Controls.Add(Me.TextBoxCustomSeparator)
        Me.GroupBoxSeparator.Controls.Add(Me.RadioButtonCustomSeparator)
        Me.GroupBoxSeparator.Controls.Add(Me.RadioButtonCommaSeparated)
        Me.GroupBoxSeparator.Controls.Add(Me.RadioButtonTabSeparated)
        Me.GroupBoxSeparator.Location = New System.Drawing.Point(13, 100)
        Me.GroupBoxSeparator.Name = "GroupBoxSeparator"
        Me.GroupBoxSeparator.Size = New System.Drawing.Size(430, 126)
        Me.GroupBoxSeparator.TabIndex = 3
        Me.GroupBoxSeparator.TabStop = False
        Me.GroupBoxSeparator.Text = "Column separator"
        '
        'TextBoxCustomSeparator
        '
        Me.TextBoxCustomSeparator.Location = New System.Drawing.Point(44, 94)
        Me.TextBoxCustomSeparator.Name = "TextBoxCustomSeparator"
        Me.TextBoxCustomSeparator.Size = New System.Drawing.Size(60, 20)
        Me.TextBoxCustomSeparator.TabIndex = 3
        '
        'RadioButtonCustomSeparator
        '
        Me.RadioButtonCustomSeparator.AutoSize = True
        Me.RadioButtonCustomSeparator.Location = New System.Drawing.Point(16, 67)
        Me.RadioButtonCustomSeparator.Name = "RadioButtonCustomSeparator"
        Me.RadioButtonCustomSeparator.Size = New System.Drawing.Size(107, 17)
        Me.RadioButtonCustomSeparator.TabIndex = 2
        Me.RadioButtonCustomSeparator.Text = "Custom separator"
        Me.RadioButtonCustomSeparator.UseVisualStyleBackColor = True
        '
        'RadioButtonCommaSeparated
        '
        Me.RadioButtonCommaSeparated.AutoSize = True
        Me.RadioButtonCommaSeparated.Location = New System.Drawing.Point(16, 44)
        Me.RadioButtonCommaSeparated.Name = "RadioButtonCommaSeparated"
        Me.RadioButtonCommaSeparated.Size = New System.Drawing.Size(110, 17)
        Me.RadioButtonCommaSeparated.TabIndex = 1
        Me.RadioButtonCommaSeparated.Text = "Comma separated"
        Me.RadioButtonCommaSeparated.UseVisualStyleBackColor = True
        '
        'RadioButtonTabSeparated
        '
        Me.RadioButtonTabSeparated.AutoSize = True
        Me.RadioButtonTabSeparated.Checked = True
        Me.RadioButtonTabSeparated.Location = New System.Drawing.Point(16, 21)
        Me.RadioButtonTabSeparated.Name = "RadioButtonTabSeparated"
        Me.RadioButtonTabSeparated.Size = New System.Drawing.Size(94, 17)
        Me.RadioButtonTabSeparated.TabIndex = 0
        Me.RadioButtonTabSeparated.TabStop = True
        Me.RadioButtonTabSeparated.Text = "Tab separated"
        Me.RadioButtonTabSeparated.UseVisualStyleBackColor = True
        '
        'TextBoxFile
        '
        Me.TextBoxFile.Location = New System.Drawing.Point(124, 12)
        Me.TextBoxFile.Name = "TextBoxFile"
        Me.TextBoxFile.Size = New System.Drawing.Size(246, 20)
        Me.TextBoxFile.TabIndex = 0
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(376, 11)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(67, 23)
        Me.ButtonBrowse.TabIndex = 1
        Me.ButtonBrowse.Text = "Browse"
        '
        'GroupBoxFieldNames
        '
        Me.GroupBoxFieldNames.Controls.Add(Me.CheckBoxFirstRowContainsFieldNames)
        Me.GroupBoxFieldNames.Location = New System.Drawing.Point(11, 44)
        Me.GroupBoxFieldNames.Name = "GroupBoxFieldNames"
        Me.GroupBoxFieldNames.Size = New System.Drawing.Size(432, 50)
        Me.GroupBoxFieldNames.TabIndex = 2
        Me.GroupBoxFieldNames.TabStop = False
        Me.GroupBoxFieldNames.Text = "Field names"
        '
        'CheckBoxFirstRowContainsFieldNames
        '
        Me.CheckBoxFirstRowContainsFieldNames.AutoSize = True
        Me.CheckBoxFirstRowContainsFieldNames.Location = New System.Drawing.Point(16, 21)
        Me.CheckBoxFirstRowContainsFieldNames.Name = "CheckBoxFirstRowContainsFieldNames"
        Me.CheckBoxFirstRowContainsFieldNames.Size = New System.Drawing.Size(183, 17)
        Me.CheckBoxFirstRowContainsFieldNames.TabIndex = 0
        Me.CheckBoxFirstRowContainsFieldNames.Text = "The first row contains field names"
        Me.CheckBoxFirstRowContainsFieldNames.UseVisualStyleBackColor = True
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(13, 288)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(430, 54)
        Me.GroupBoxRefreshRate.TabIndex = 5
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(177, 21)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 1
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(111, 19)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 1
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(11, 21)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(45, 13)
        Me.LabelRefreshRate.TabIndex = 0
        Me.LabelRefreshRate.Text = "Interval:"
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(13, 359)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 6
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBoxHasFieldsEnclosedInQuotes)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 232)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(432, 50)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Enclosed in quotes "
        '
        'CheckBoxHasFieldsEnclosedInQuotes
        '
        Me.CheckBoxHasFieldsEnclosedInQuotes.AutoSize = True
        Me.CheckBoxHasFieldsEnclosedInQuotes.Location = New System.Drawing.Point(16, 21)
        Me.CheckBoxHasFieldsEnclosedInQuotes.Name = "CheckBoxHasFieldsEnclosedInQuotes"
        Me.CheckBoxHasFieldsEnclosedInQuotes.Size = New System.Drawing.Size(230, 17)
        Me.CheckBoxHasFieldsEnclosedInQuotes.TabIndex = 0
        Me.CheckBoxHasFieldsEnclosedInQuotes.Text = "Columns are enclosed within double quotes"
        Me.CheckBoxHasFieldsEnclosedInQuotes.UseVisualStyleBackColor = True
        '
        'TextfileConnection
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(453, 397)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.GroupBoxFieldNames)
        Me.Controls.Add(Me.ButtonBrowse)
        Me.Controls.Add(Me.TextBoxFile)
        Me.Controls.Add(Me.GroupBoxSeparator)
        Me.Controls.Add(Me.LabelFile)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TextfileConnection"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Text file connection"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxSeparator.ResumeLayout(False)
        Me.GroupBoxSeparator.PerformLayout()
        Me.GroupBoxFieldNames.ResumeLayout(False)
        Me.GroupBoxFieldNames.PerformLayout()
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents LabelFile As System.Windows.Forms.Label
    Friend WithEvents GroupBoxSeparator As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxCustomSeparator As System.Windows.Forms.TextBox
    Friend WithEvents RadioButtonCustomSeparator As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCommaSeparated As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTabSeparated As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxFile As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBoxFieldNames As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxFirstRowContainsFieldNames As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxRefreshRate As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxHasFieldsEnclosedInQuotes As System.Windows.Forms.CheckBox

End Class
