<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GoogleSheets
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GoogleSheets))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.LabelSpreadSheetID = New System.Windows.Forms.Label()
        Me.TextBoxRange = New System.Windows.Forms.TextBox()
        Me.LabelRange = New System.Windows.Forms.Label()
        Me.GroupBoxFieldNames = New System.Windows.Forms.GroupBox()
        Me.CheckBoxFirstRowContainsFieldNames = New System.Windows.Forms.CheckBox()
        Me.ButtonAuthenticate = New System.Windows.Forms.Button()
        Me.ButtonRemoveAuth = New System.Windows.Forms.Button()
        Me.ComboBoxSpreadsheets = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxFieldNames.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(297, 178)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 8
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
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(12, 113)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(430, 54)
        Me.GroupBoxRefreshRate.TabIndex = 6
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
        Me.ButtonAdvanced.Location = New System.Drawing.Point(13, 181)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 7
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'LabelSpreadSheetID
        '
        Me.LabelSpreadSheetID.AutoSize = True
        Me.LabelSpreadSheetID.Location = New System.Drawing.Point(10, 56)
        Me.LabelSpreadSheetID.Name = "LabelSpreadSheetID"
        Me.LabelSpreadSheetID.Size = New System.Drawing.Size(70, 13)
        Me.LabelSpreadSheetID.TabIndex = 35
        Me.LabelSpreadSheetID.Text = "Spreadsheet:"
        '
        'TextBoxRange
        '
        Me.TextBoxRange.Location = New System.Drawing.Point(124, 80)
        Me.TextBoxRange.Name = "TextBoxRange"
        Me.TextBoxRange.Size = New System.Drawing.Size(316, 20)
        Me.TextBoxRange.TabIndex = 4
        '
        'LabelRange
        '
        Me.LabelRange.AutoSize = True
        Me.LabelRange.Location = New System.Drawing.Point(12, 83)
        Me.LabelRange.Name = "LabelRange"
        Me.LabelRange.Size = New System.Drawing.Size(42, 13)
        Me.LabelRange.TabIndex = 38
        Me.LabelRange.Text = "Range:"
        '
        'GroupBoxFieldNames
        '
        Me.GroupBoxFieldNames.Controls.Add(Me.CheckBoxFirstRowContainsFieldNames)
        Me.GroupBoxFieldNames.Location = New System.Drawing.Point(315, 129)
        Me.GroupBoxFieldNames.Name = "GroupBoxFieldNames"
        Me.GroupBoxFieldNames.Size = New System.Drawing.Size(430, 50)
        Me.GroupBoxFieldNames.TabIndex = 5
        Me.GroupBoxFieldNames.TabStop = False
        Me.GroupBoxFieldNames.Text = "Field names"
        Me.GroupBoxFieldNames.Visible = False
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
        'ButtonAuthenticate
        '
        Me.ButtonAuthenticate.Location = New System.Drawing.Point(12, 12)
        Me.ButtonAuthenticate.Name = "ButtonAuthenticate"
        Me.ButtonAuthenticate.Size = New System.Drawing.Size(157, 23)
        Me.ButtonAuthenticate.TabIndex = 0
        Me.ButtonAuthenticate.Text = "Authenticate"
        '
        'ButtonRemoveAuth
        '
        Me.ButtonRemoveAuth.Location = New System.Drawing.Point(175, 12)
        Me.ButtonRemoveAuth.Name = "ButtonRemoveAuth"
        Me.ButtonRemoveAuth.Size = New System.Drawing.Size(157, 23)
        Me.ButtonRemoveAuth.TabIndex = 1
        Me.ButtonRemoveAuth.Text = "Remove authentication"
        '
        'ComboBoxSpreadsheets
        '
        Me.ComboBoxSpreadsheets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSpreadsheets.FormattingEnabled = True
        Me.ComboBoxSpreadsheets.Location = New System.Drawing.Point(124, 53)
        Me.ComboBoxSpreadsheets.Name = "ComboBoxSpreadsheets"
        Me.ComboBoxSpreadsheets.Size = New System.Drawing.Size(316, 21)
        Me.ComboBoxSpreadsheets.TabIndex = 2
        '
        'GoogleSheets
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(453, 219)
        Me.Controls.Add(Me.ComboBoxSpreadsheets)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.ButtonAuthenticate)
        Me.Controls.Add(Me.ButtonRemoveAuth)
        Me.Controls.Add(Me.GroupBoxFieldNames)
        Me.Controls.Add(Me.TextBoxRange)
        Me.Controls.Add(Me.LabelRange)
        Me.Controls.Add(Me.LabelSpreadSheetID)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GoogleSheets"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Google Sheets"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxFieldNames.ResumeLayout(False)
        Me.GroupBoxFieldNames.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBoxRefreshRate As System.Windows.Forms.GroupBox
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents LabelSpreadSheetID As System.Windows.Forms.Label
    Friend WithEvents TextBoxRange As System.Windows.Forms.TextBox
    Friend WithEvents LabelRange As System.Windows.Forms.Label
    Friend WithEvents GroupBoxFieldNames As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxFirstRowContainsFieldNames As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonAuthenticate As System.Windows.Forms.Button
    Friend WithEvents ButtonRemoveAuth As System.Windows.Forms.Button
    Friend WithEvents ComboBoxSpreadsheets As System.Windows.Forms.ComboBox
End Class
