<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeChart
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeChart))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CheckBoxManualDataSelection = New System.Windows.Forms.CheckBox()
        Me.CheckBoxActivateDatasheet = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSwitchRowsColumns = New System.Windows.Forms.CheckBox()
        Me.NumericUpDownStartFillingColumns = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NumericUpDownStartFillingRows = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.CheckBoxAdjustNumberOfColumns = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAdjustNumberOfRows = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCopyColumnNameInFirstRow = New System.Windows.Forms.CheckBox()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.NumericUpDownStartFillingColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStartFillingRows, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(356, 300)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 1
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
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(491, 280)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckBoxManualDataSelection)
        Me.TabPage1.Controls.Add(Me.CheckBoxActivateDatasheet)
        Me.TabPage1.Controls.Add(Me.CheckBoxSwitchRowsColumns)
        Me.TabPage1.Controls.Add(Me.NumericUpDownStartFillingColumns)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.NumericUpDownStartFillingRows)
        Me.TabPage1.Controls.Add(Me.LabelRefreshRate)
        Me.TabPage1.Controls.Add(Me.CheckBoxAdjustNumberOfColumns)
        Me.TabPage1.Controls.Add(Me.CheckBoxAdjustNumberOfRows)
        Me.TabPage1.Controls.Add(Me.CheckBoxCopyColumnNameInFirstRow)
        Me.TabPage1.Controls.Add(Me.LabelConnection)
        Me.TabPage1.Controls.Add(Me.ComboBoxConnections)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(483, 254)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckBoxManualDataSelection
        '
        Me.CheckBoxManualDataSelection.AutoSize = True
        Me.CheckBoxManualDataSelection.Enabled = False
        Me.CheckBoxManualDataSelection.Location = New System.Drawing.Point(18, 221)
        Me.CheckBoxManualDataSelection.Name = "CheckBoxManualDataSelection"
        Me.CheckBoxManualDataSelection.Size = New System.Drawing.Size(293, 17)
        Me.CheckBoxManualDataSelection.TabIndex = 9
        Me.CheckBoxManualDataSelection.Text = "Set the data selection ranges on the worksheet manually"
        Me.CheckBoxManualDataSelection.UseVisualStyleBackColor = True
        '
        'CheckBoxActivateDatasheet
        '
        Me.CheckBoxActivateDatasheet.AutoSize = True
        Me.CheckBoxActivateDatasheet.Enabled = False
        Me.CheckBoxActivateDatasheet.Location = New System.Drawing.Point(18, 198)
        Me.CheckBoxActivateDatasheet.Name = "CheckBoxActivateDatasheet"
        Me.CheckBoxActivateDatasheet.Size = New System.Drawing.Size(220, 17)
        Me.CheckBoxActivateDatasheet.TabIndex = 8
        Me.CheckBoxActivateDatasheet.Text = "Activate chart's datasheet while updating"
        Me.CheckBoxActivateDatasheet.UseVisualStyleBackColor = True
        '
        'CheckBoxSwitchRowsColumns
        '
        Me.CheckBoxSwitchRowsColumns.AutoSize = True
        Me.CheckBoxSwitchRowsColumns.Enabled = False
        Me.CheckBoxSwitchRowsColumns.Location = New System.Drawing.Point(18, 175)
        Me.CheckBoxSwitchRowsColumns.Name = "CheckBoxSwitchRowsColumns"
        Me.CheckBoxSwitchRowsColumns.Size = New System.Drawing.Size(257, 17)
        Me.CheckBoxSwitchRowsColumns.TabIndex = 6
        Me.CheckBoxSwitchRowsColumns.Text = "Switch rows and columns of this data connection"
        Me.CheckBoxSwitchRowsColumns.UseVisualStyleBackColor = True
        '
        'NumericUpDownStartFillingColumns
        '
        Me.NumericUpDownStartFillingColumns.Enabled = False
        Me.NumericUpDownStartFillingColumns.Location = New System.Drawing.Point(214, 73)
        Me.NumericUpDownStartFillingColumns.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownStartFillingColumns.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownStartFillingColumns.Name = "NumericUpDownStartFillingColumns"
        Me.NumericUpDownStartFillingColumns.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownStartFillingColumns.TabIndex = 2
        Me.NumericUpDownStartFillingColumns.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownStartFillingColumns.ThousandsSeparator = True
        Me.NumericUpDownStartFillingColumns.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(131, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Start filling data at column:"
        '
        'NumericUpDownStartFillingRows
        '
        Me.NumericUpDownStartFillingRows.Enabled = False
        Me.NumericUpDownStartFillingRows.Location = New System.Drawing.Point(214, 45)
        Me.NumericUpDownStartFillingRows.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownStartFillingRows.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownStartFillingRows.Name = "NumericUpDownStartFillingRows"
        Me.NumericUpDownStartFillingRows.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownStartFillingRows.TabIndex = 1
        Me.NumericUpDownStartFillingRows.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownStartFillingRows.ThousandsSeparator = True
        Me.NumericUpDownStartFillingRows.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(15, 47)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(114, 13)
        Me.LabelRefreshRate.TabIndex = 2
        Me.LabelRefreshRate.Text = "Start filling data at row:"
        '
        'CheckBoxAdjustNumberOfColumns
        '
        Me.CheckBoxAdjustNumberOfColumns.AutoSize = True
        Me.CheckBoxAdjustNumberOfColumns.Enabled = False
        Me.CheckBoxAdjustNumberOfColumns.Location = New System.Drawing.Point(18, 152)
        Me.CheckBoxAdjustNumberOfColumns.Name = "CheckBoxAdjustNumberOfColumns"
        Me.CheckBoxAdjustNumberOfColumns.Size = New System.Drawing.Size(229, 17)
        Me.CheckBoxAdjustNumberOfColumns.TabIndex = 5
        Me.CheckBoxAdjustNumberOfColumns.Text = "Automatically adjust the number of columns"
        Me.CheckBoxAdjustNumberOfColumns.UseVisualStyleBackColor = True
        '
        'CheckBoxAdjustNumberOfRows
        '
        Me.CheckBoxAdjustNumberOfRows.AutoSize = True
        Me.CheckBoxAdjustNumberOfRows.Enabled = False
        Me.CheckBoxAdjustNumberOfRows.Location = New System.Drawing.Point(18, 129)
        Me.CheckBoxAdjustNumberOfRows.Name = "CheckBoxAdjustNumberOfRows"
        Me.CheckBoxAdjustNumberOfRows.Size = New System.Drawing.Size(212, 17)
        Me.CheckBoxAdjustNumberOfRows.TabIndex = 4
        Me.CheckBoxAdjustNumberOfRows.Text = "Automatically adjust the number of rows"
        Me.CheckBoxAdjustNumberOfRows.UseVisualStyleBackColor = True
        '
        'CheckBoxCopyColumnNameInFirstRow
        '
        Me.CheckBoxCopyColumnNameInFirstRow.AutoSize = True
        Me.CheckBoxCopyColumnNameInFirstRow.Enabled = False
        Me.CheckBoxCopyColumnNameInFirstRow.Location = New System.Drawing.Point(18, 106)
        Me.CheckBoxCopyColumnNameInFirstRow.Name = "CheckBoxCopyColumnNameInFirstRow"
        Me.CheckBoxCopyColumnNameInFirstRow.Size = New System.Drawing.Size(291, 17)
        Me.CheckBoxCopyColumnNameInFirstRow.TabIndex = 3
        Me.CheckBoxCopyColumnNameInFirstRow.Text = "Copy the column names to the first row of the data sheet"
        Me.CheckBoxCopyColumnNameInFirstRow.UseVisualStyleBackColor = True
        '
        'LabelConnection
        '
        Me.LabelConnection.AutoSize = True
        Me.LabelConnection.Location = New System.Drawing.Point(15, 15)
        Me.LabelConnection.Name = "LabelConnection"
        Me.LabelConnection.Size = New System.Drawing.Size(89, 13)
        Me.LabelConnection.TabIndex = 0
        Me.LabelConnection.Text = "Data connection:"
        '
        'ComboBoxConnections
        '
        Me.ComboBoxConnections.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxConnections.Enabled = False
        Me.ComboBoxConnections.FormattingEnabled = True
        Me.ComboBoxConnections.Location = New System.Drawing.Point(127, 12)
        Me.ComboBoxConnections.Name = "ComboBoxConnections"
        Me.ComboBoxConnections.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxConnections.TabIndex = 0
        '
        'ShapeChart
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(514, 340)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeChart"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Chart"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.NumericUpDownStartFillingColumns, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStartFillingRows, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBoxAdjustNumberOfColumns As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAdjustNumberOfRows As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCopyColumnNameInFirstRow As System.Windows.Forms.CheckBox
    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents NumericUpDownStartFillingRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownStartFillingColumns As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxSwitchRowsColumns As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxActivateDatasheet As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxManualDataSelection As System.Windows.Forms.CheckBox

End Class
