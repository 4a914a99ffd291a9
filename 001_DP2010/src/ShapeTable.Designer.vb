<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ShapeTable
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
        Dim CellFormatting1 As DP2010.Design.Formatting.CellFormatting = New DP2010.Design.Formatting.CellFormatting()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeTable))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CheckBoxSpecialColumnSelection = New System.Windows.Forms.CheckBox()
        Me.TextBoxColumnSelection = New System.Windows.Forms.TextBox()
        Me.LabelUseColumns = New System.Windows.Forms.Label()
        Me.LabelMaximumRowsSuffix = New System.Windows.Forms.Label()
        Me.LabelMaximumRows = New System.Windows.Forms.Label()
        Me.LabelStartSelection = New System.Windows.Forms.Label()
        Me.NumericUpDownMaximumRows = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownStartSelectionAt = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxSpecialRowSelection = New System.Windows.Forms.CheckBox()
        Me.NumericUpDownStartFillingColumns = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NumericUpDownStartFillingRows = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.CheckBoxAdjustNumberOfColumns = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAdjustNumberOfRows = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCopyColumnNameInFirstRow = New System.Windows.Forms.CheckBox()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Formatting1 = New DP2010.Formatting()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Rules1 = New DP2010.Rules()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.NumericUpDownMaximumRows, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStartSelectionAt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStartFillingColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStartFillingRows, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(340, 443)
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
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(474, 420)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckBoxSpecialColumnSelection)
        Me.TabPage1.Controls.Add(Me.TextBoxColumnSelection)
        Me.TabPage1.Controls.Add(Me.LabelUseColumns)
        Me.TabPage1.Controls.Add(Me.LabelMaximumRowsSuffix)
        Me.TabPage1.Controls.Add(Me.LabelMaximumRows)
        Me.TabPage1.Controls.Add(Me.LabelStartSelection)
        Me.TabPage1.Controls.Add(Me.NumericUpDownMaximumRows)
        Me.TabPage1.Controls.Add(Me.NumericUpDownStartSelectionAt)
        Me.TabPage1.Controls.Add(Me.CheckBoxSpecialRowSelection)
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
        Me.TabPage1.Size = New System.Drawing.Size(466, 394)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckBoxSpecialColumnSelection
        '
        Me.CheckBoxSpecialColumnSelection.AutoSize = True
        Me.CheckBoxSpecialColumnSelection.Location = New System.Drawing.Point(18, 254)
        Me.CheckBoxSpecialColumnSelection.Name = "CheckBoxSpecialColumnSelection"
        Me.CheckBoxSpecialColumnSelection.Size = New System.Drawing.Size(143, 17)
        Me.CheckBoxSpecialColumnSelection.TabIndex = 14
        Me.CheckBoxSpecialColumnSelection.Text = "Special column selection"
        Me.CheckBoxSpecialColumnSelection.UseVisualStyleBackColor = True
        '
        'TextBoxColumnSelection
        '
        Me.TextBoxColumnSelection.Location = New System.Drawing.Point(214, 279)
        Me.TextBoxColumnSelection.Name = "TextBoxColumnSelection"
        Me.TextBoxColumnSelection.Size = New System.Drawing.Size(245, 20)
        Me.TextBoxColumnSelection.TabIndex = 15
        '
        'LabelUseColumns
        '
        Me.LabelUseColumns.AutoSize = True
        Me.LabelUseColumns.Location = New System.Drawing.Point(41, 282)
        Me.LabelUseColumns.Name = "LabelUseColumns"
        Me.LabelUseColumns.Size = New System.Drawing.Size(140, 13)
        Me.LabelUseColumns.TabIndex = 87
        Me.LabelUseColumns.Text = "Use columns (e.g. 1, 3, 5-7):"
        '
        'LabelMaximumRowsSuffix
        '
        Me.LabelMaximumRowsSuffix.AutoSize = True
        Me.LabelMaximumRowsSuffix.Location = New System.Drawing.Point(200, 228)
        Me.LabelMaximumRowsSuffix.Name = "LabelMaximumRowsSuffix"
        Me.LabelMaximumRowsSuffix.Size = New System.Drawing.Size(103, 13)
        Me.LabelMaximumRowsSuffix.TabIndex = 13
        Me.LabelMaximumRowsSuffix.Text = "rows (0 for unlimited)"
        '
        'LabelMaximumRows
        '
        Me.LabelMaximumRows.AutoSize = True
        Me.LabelMaximumRows.Location = New System.Drawing.Point(41, 228)
        Me.LabelMaximumRows.Name = "LabelMaximumRows"
        Me.LabelMaximumRows.Size = New System.Drawing.Size(51, 13)
        Me.LabelMaximumRows.TabIndex = 9
        Me.LabelMaximumRows.Text = "Maximum"
        '
        'LabelStartSelection
        '
        Me.LabelStartSelection.AutoSize = True
        Me.LabelStartSelection.Location = New System.Drawing.Point(41, 200)
        Me.LabelStartSelection.Name = "LabelStartSelection"
        Me.LabelStartSelection.Size = New System.Drawing.Size(150, 13)
        Me.LabelStartSelection.TabIndex = 7
        Me.LabelStartSelection.Text = "Start selecting rows at position"
        '
        'NumericUpDownMaximumRows
        '
        Me.NumericUpDownMaximumRows.Location = New System.Drawing.Point(103, 226)
        Me.NumericUpDownMaximumRows.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.NumericUpDownMaximumRows.Name = "NumericUpDownMaximumRows"
        Me.NumericUpDownMaximumRows.Size = New System.Drawing.Size(91, 20)
        Me.NumericUpDownMaximumRows.TabIndex = 10
        '
        'NumericUpDownStartSelectionAt
        '
        Me.NumericUpDownStartSelectionAt.Location = New System.Drawing.Point(214, 198)
        Me.NumericUpDownStartSelectionAt.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.NumericUpDownStartSelectionAt.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownStartSelectionAt.Name = "NumericUpDownStartSelectionAt"
        Me.NumericUpDownStartSelectionAt.Size = New System.Drawing.Size(91, 20)
        Me.NumericUpDownStartSelectionAt.TabIndex = 8
        Me.NumericUpDownStartSelectionAt.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'CheckBoxSpecialRowSelection
        '
        Me.CheckBoxSpecialRowSelection.AutoSize = True
        Me.CheckBoxSpecialRowSelection.Location = New System.Drawing.Point(18, 175)
        Me.CheckBoxSpecialRowSelection.Name = "CheckBoxSpecialRowSelection"
        Me.CheckBoxSpecialRowSelection.Size = New System.Drawing.Size(126, 17)
        Me.CheckBoxSpecialRowSelection.TabIndex = 6
        Me.CheckBoxSpecialRowSelection.Text = "Special row selection"
        Me.CheckBoxSpecialRowSelection.UseVisualStyleBackColor = True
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
        Me.Label2.TabIndex = 35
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
        Me.LabelRefreshRate.TabIndex = 32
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
        Me.CheckBoxCopyColumnNameInFirstRow.Size = New System.Drawing.Size(264, 17)
        Me.CheckBoxCopyColumnNameInFirstRow.TabIndex = 3
        Me.CheckBoxCopyColumnNameInFirstRow.Text = "Copy the column names to the first row of the table"
        Me.CheckBoxCopyColumnNameInFirstRow.UseVisualStyleBackColor = True
        '
        'LabelConnection
        '
        Me.LabelConnection.AutoSize = True
        Me.LabelConnection.Location = New System.Drawing.Point(15, 15)
        Me.LabelConnection.Name = "LabelConnection"
        Me.LabelConnection.Size = New System.Drawing.Size(89, 13)
        Me.LabelConnection.TabIndex = 28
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
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Formatting1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(466, 394)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Format"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Formatting1
        '
        Me.Formatting1.AutoSize = True
        Me.Formatting1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        CellFormatting1.Type = DP2010.Design.Formatting.enumCellFormatType.General
        Me.Formatting1.CellFormatting = CellFormatting1
        Me.Formatting1.Location = New System.Drawing.Point(15, 15)
        Me.Formatting1.Name = "Formatting1"
        Me.Formatting1.Size = New System.Drawing.Size(449, 273)
        Me.Formatting1.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.Rules1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(466, 394)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Rules"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Rules1
        '
        Me.Rules1.AutoSize = True
        Me.Rules1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Rules1.Location = New System.Drawing.Point(6, 6)
        Me.Rules1.Name = "Rules1"
        Me.Rules1.Rules = CType(resources.GetObject("Rules1.Rules"), System.Collections.Generic.List(Of DP2010.Design.Rule))
        Me.Rules1.Size = New System.Drawing.Size(464, 385)
        Me.Rules1.TabIndex = 0
        '
        'ShapeTable
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(498, 484)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeTable"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Table"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.NumericUpDownMaximumRows, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStartSelectionAt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStartFillingColumns, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStartFillingRows, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents NumericUpDownStartFillingColumns As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownStartFillingRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAdjustNumberOfColumns As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAdjustNumberOfRows As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCopyColumnNameInFirstRow As System.Windows.Forms.CheckBox
    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Formatting1 As DP2010.Formatting
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Rules1 As DP2010.Rules
    Friend WithEvents LabelMaximumRowsSuffix As System.Windows.Forms.Label
    Friend WithEvents LabelMaximumRows As System.Windows.Forms.Label
    Friend WithEvents LabelStartSelection As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownMaximumRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownStartSelectionAt As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxSpecialRowSelection As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxColumnSelection As System.Windows.Forms.TextBox
    Friend WithEvents LabelUseColumns As System.Windows.Forms.Label
    Friend WithEvents CheckBoxSpecialColumnSelection As System.Windows.Forms.CheckBox
End Class
