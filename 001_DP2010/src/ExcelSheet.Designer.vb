<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExcelSheet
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExcelSheet))
        Me.LabelFilename = New System.Windows.Forms.Label()
        Me.TextBoxFilename = New System.Windows.Forms.TextBox()
        Me.LabelSheet = New System.Windows.Forms.Label()
        Me.ComboBoxSheet = New System.Windows.Forms.ComboBox()
        Me.LabelRange = New System.Windows.Forms.Label()
        Me.TextBoxRange = New System.Windows.Forms.TextBox()
        Me.CheckBoxFirstRowFieldNames = New System.Windows.Forms.CheckBox()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelFilename
        '
        Me.LabelFilename.AutoSize = True
        Me.LabelFilename.Location = New System.Drawing.Point(12, 18)
        Me.LabelFilename.Text = "Workbook:"
        Me.LabelFilename.Name = "LabelFilename"
        Me.LabelFilename.TabIndex = 0
        '
        'TextBoxFilename
        '
        Me.TextBoxFilename.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxFilename.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxFilename.ReadOnly = True
        Me.TextBoxFilename.Name = "TextBoxFilename"
        Me.TextBoxFilename.TabIndex = 1
        '
        'LabelSheet
        '
        Me.LabelSheet.AutoSize = True
        Me.LabelSheet.Location = New System.Drawing.Point(12, 45)
        Me.LabelSheet.Text = "Sheet:"
        Me.LabelSheet.Name = "LabelSheet"
        Me.LabelSheet.TabIndex = 2
        '
        'ComboBoxSheet
        '
        Me.ComboBoxSheet.FormattingEnabled = True
        Me.ComboBoxSheet.Location = New System.Drawing.Point(150, 42)
        Me.ComboBoxSheet.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxSheet.Name = "ComboBoxSheet"
        Me.ComboBoxSheet.TabIndex = 3
        '
        'LabelRange
        '
        Me.LabelRange.AutoSize = True
        Me.LabelRange.Location = New System.Drawing.Point(12, 72)
        Me.LabelRange.Text = "Range (optional):"
        Me.LabelRange.Name = "LabelRange"
        Me.LabelRange.TabIndex = 4
        '
        'TextBoxRange
        '
        Me.TextBoxRange.Location = New System.Drawing.Point(150, 69)
        Me.TextBoxRange.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxRange.Name = "TextBoxRange"
        Me.TextBoxRange.TabIndex = 5
        '
        'CheckBoxFirstRowFieldNames
        '
        Me.CheckBoxFirstRowFieldNames.AutoSize = True
        Me.CheckBoxFirstRowFieldNames.Location = New System.Drawing.Point(153, 96)
        Me.CheckBoxFirstRowFieldNames.Text = "The first row holds the field names"
        Me.CheckBoxFirstRowFieldNames.UseVisualStyleBackColor = True
        Me.CheckBoxFirstRowFieldNames.Name = "CheckBoxFirstRowFieldNames"
        Me.CheckBoxFirstRowFieldNames.TabIndex = 6
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(12, 124)
        Me.LabelRefreshRate.Text = "Refresh every:"
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.TabIndex = 7
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(150, 121)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.TabIndex = 8
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(236, 124)
        Me.LabelRefreshRateUnits.Text = "seconds"
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.TabIndex = 9
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Location = New System.Drawing.Point(12, 164)
        Me.ButtonAdvanced.Size = New System.Drawing.Size(90, 23)
        Me.ButtonAdvanced.Text = "Advanced..."
        Me.ButtonAdvanced.UseVisualStyleBackColor = True
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.TabIndex = 10
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 164)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 11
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
        'ExcelSheet
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 203)
        Me.Controls.Add(Me.LabelFilename)
        Me.Controls.Add(Me.TextBoxFilename)
        Me.Controls.Add(Me.LabelSheet)
        Me.Controls.Add(Me.ComboBoxSheet)
        Me.Controls.Add(Me.LabelRange)
        Me.Controls.Add(Me.TextBoxRange)
        Me.Controls.Add(Me.CheckBoxFirstRowFieldNames)
        Me.Controls.Add(Me.LabelRefreshRate)
        Me.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.Controls.Add(Me.LabelRefreshRateUnits)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ExcelSheet"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Excel sheet"
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFilename As System.Windows.Forms.Label
    Friend WithEvents TextBoxFilename As System.Windows.Forms.TextBox
    Friend WithEvents LabelSheet As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSheet As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRange As System.Windows.Forms.Label
    Friend WithEvents TextBoxRange As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxFirstRowFieldNames As System.Windows.Forms.CheckBox
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
