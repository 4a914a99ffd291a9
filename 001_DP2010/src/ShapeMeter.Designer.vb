<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeMeter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeMeter))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBoxRotation = New System.Windows.Forms.GroupBox()
        Me.LabelRotationMaximumUnits = New System.Windows.Forms.Label()
        Me.LabelRotationMaximumSize = New System.Windows.Forms.Label()
        Me.NumericUpDownRotationMaximumRotation = New System.Windows.Forms.NumericUpDown()
        Me.ButtonSetRotationMaximum = New System.Windows.Forms.Button()
        Me.LabelRotationMinimumUnits = New System.Windows.Forms.Label()
        Me.LabelRotationMinimumSize = New System.Windows.Forms.Label()
        Me.NumericUpDownRotationMinimumRotation = New System.Windows.Forms.NumericUpDown()
        Me.ButtonSetRotationMinimum = New System.Windows.Forms.Button()
        Me.NumericUpDownRotationMaximumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelRotationMaximum = New System.Windows.Forms.Label()
        Me.NumericUpDownRotationMinimumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelRotationMinimum = New System.Windows.Forms.Label()
        Me.GroupBoxHeight = New System.Windows.Forms.GroupBox()
        Me.LabelHeightUnits = New System.Windows.Forms.Label()
        Me.LabelHeightMaximumSize = New System.Windows.Forms.Label()
        Me.NumericUpDownHeightMaximumSize = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxHeightSetCaption = New System.Windows.Forms.CheckBox()
        Me.ButtonSetHeightMaximum = New System.Windows.Forms.Button()
        Me.NumericUpDownHeightMaximumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelHeightMaximum = New System.Windows.Forms.Label()
        Me.NumericUpDownHeightMinimumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelHeightMinimum = New System.Windows.Forms.Label()
        Me.GroupBoxWidth = New System.Windows.Forms.GroupBox()
        Me.LabelWidthUnits = New System.Windows.Forms.Label()
        Me.LabelWidthMaximumSize = New System.Windows.Forms.Label()
        Me.NumericUpDownWidthMaximumSize = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxWidthSetCaption = New System.Windows.Forms.CheckBox()
        Me.ButtonSetWidthMaximum = New System.Windows.Forms.Button()
        Me.NumericUpDownWidthMaximumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelWidthMaximum = New System.Windows.Forms.Label()
        Me.NumericUpDownWidthMinimumValue = New System.Windows.Forms.NumericUpDown()
        Me.LabelWidthMinimum = New System.Windows.Forms.Label()
        Me.TextBoxMultiplier = New System.Windows.Forms.TextBox()
        Me.LabelMultiplier = New System.Windows.Forms.Label()
        Me.GroupBoxPreview = New System.Windows.Forms.GroupBox()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.GroupBoxImageOptions = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RadioButtonWidth = New System.Windows.Forms.RadioButton()
        Me.RadioButtonHeight = New System.Windows.Forms.RadioButton()
        Me.RadioButtonRotation = New System.Windows.Forms.RadioButton()
        Me.NumericUpDownRowNumber = New System.Windows.Forms.NumericUpDown()
        Me.LabelRow = New System.Windows.Forms.Label()
        Me.LabelColumn = New System.Windows.Forms.Label()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxColumns = New System.Windows.Forms.ComboBox()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBoxRotation.SuspendLayout()
        CType(Me.NumericUpDownRotationMaximumRotation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRotationMinimumRotation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRotationMaximumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRotationMinimumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxHeight.SuspendLayout()
        CType(Me.NumericUpDownHeightMaximumSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownHeightMaximumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownHeightMinimumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxWidth.SuspendLayout()
        CType(Me.NumericUpDownWidthMaximumSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownWidthMaximumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownWidthMinimumValue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxPreview.SuspendLayout()
        Me.GroupBoxImageOptions.SuspendLayout()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(349, 518)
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
        Me.TabControl1.Size = New System.Drawing.Size(485, 496)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBoxRotation)
        Me.TabPage1.Controls.Add(Me.GroupBoxHeight)
        Me.TabPage1.Controls.Add(Me.GroupBoxWidth)
        Me.TabPage1.Controls.Add(Me.TextBoxMultiplier)
        Me.TabPage1.Controls.Add(Me.LabelMultiplier)
        Me.TabPage1.Controls.Add(Me.GroupBoxPreview)
        Me.TabPage1.Controls.Add(Me.GroupBoxImageOptions)
        Me.TabPage1.Controls.Add(Me.NumericUpDownRowNumber)
        Me.TabPage1.Controls.Add(Me.LabelRow)
        Me.TabPage1.Controls.Add(Me.LabelColumn)
        Me.TabPage1.Controls.Add(Me.LabelConnection)
        Me.TabPage1.Controls.Add(Me.ComboBoxColumns)
        Me.TabPage1.Controls.Add(Me.ComboBoxConnections)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(477, 470)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBoxRotation
        '
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMaximumUnits)
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMaximumSize)
        Me.GroupBoxRotation.Controls.Add(Me.NumericUpDownRotationMaximumRotation)
        Me.GroupBoxRotation.Controls.Add(Me.ButtonSetRotationMaximum)
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMinimumUnits)
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMinimumSize)
        Me.GroupBoxRotation.Controls.Add(Me.NumericUpDownRotationMinimumRotation)
        Me.GroupBoxRotation.Controls.Add(Me.ButtonSetRotationMinimum)
        Me.GroupBoxRotation.Controls.Add(Me.NumericUpDownRotationMaximumValue)
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMaximum)
        Me.GroupBoxRotation.Controls.Add(Me.NumericUpDownRotationMinimumValue)
        Me.GroupBoxRotation.Controls.Add(Me.LabelRotationMinimum)
        Me.GroupBoxRotation.Location = New System.Drawing.Point(18, 281)
        Me.GroupBoxRotation.Name = "GroupBoxRotation"
        Me.GroupBoxRotation.Size = New System.Drawing.Size(441, 174)
        Me.GroupBoxRotation.TabIndex = 40
        Me.GroupBoxRotation.TabStop = False
        Me.GroupBoxRotation.Text = "Rotation properties"
        '
        'LabelRotationMaximumUnits
        '
        Me.LabelRotationMaximumUnits.AutoSize = True
        Me.LabelRotationMaximumUnits.Location = New System.Drawing.Point(191, 111)
        Me.LabelRotationMaximumUnits.Name = "LabelRotationMaximumUnits"
        Me.LabelRotationMaximumUnits.Size = New System.Drawing.Size(45, 13)
        Me.LabelRotationMaximumUnits.TabIndex = 12
        Me.LabelRotationMaximumUnits.Text = "degrees"
        '
        'LabelRotationMaximumSize
        '
        Me.LabelRotationMaximumSize.AutoSize = True
        Me.LabelRotationMaximumSize.Location = New System.Drawing.Point(14, 111)
        Me.LabelRotationMaximumSize.Name = "LabelRotationMaximumSize"
        Me.LabelRotationMaximumSize.Size = New System.Drawing.Size(75, 13)
        Me.LabelRotationMaximumSize.TabIndex = 11
        Me.LabelRotationMaximumSize.Text = "Maximum size:"
        '
        'NumericUpDownRotationMaximumRotation
        '
        Me.NumericUpDownRotationMaximumRotation.Location = New System.Drawing.Point(109, 109)
        Me.NumericUpDownRotationMaximumRotation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.NumericUpDownRotationMaximumRotation.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.NumericUpDownRotationMaximumRotation.Name = "NumericUpDownRotationMaximumRotation"
        Me.NumericUpDownRotationMaximumRotation.Size = New System.Drawing.Size(76, 20)
        Me.NumericUpDownRotationMaximumRotation.TabIndex = 4
        Me.NumericUpDownRotationMaximumRotation.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ButtonSetRotationMaximum
        '
        Me.ButtonSetRotationMaximum.Location = New System.Drawing.Point(16, 137)
        Me.ButtonSetRotationMaximum.Name = "ButtonSetRotationMaximum"
        Me.ButtonSetRotationMaximum.Size = New System.Drawing.Size(410, 23)
        Me.ButtonSetRotationMaximum.TabIndex = 5
        Me.ButtonSetRotationMaximum.Text = "Use current rotation of shape as maximum rotation"
        Me.ButtonSetRotationMaximum.UseVisualStyleBackColor = True
        '
        'LabelRotationMinimumUnits
        '
        Me.LabelRotationMinimumUnits.AutoSize = True
        Me.LabelRotationMinimumUnits.Location = New System.Drawing.Point(191, 54)
        Me.LabelRotationMinimumUnits.Name = "LabelRotationMinimumUnits"
        Me.LabelRotationMinimumUnits.Size = New System.Drawing.Size(45, 13)
        Me.LabelRotationMinimumUnits.TabIndex = 8
        Me.LabelRotationMinimumUnits.Text = "degrees"
        '
        'LabelRotationMinimumSize
        '
        Me.LabelRotationMinimumSize.AutoSize = True
        Me.LabelRotationMinimumSize.Location = New System.Drawing.Point(14, 54)
        Me.LabelRotationMinimumSize.Name = "LabelRotationMinimumSize"
        Me.LabelRotationMinimumSize.Size = New System.Drawing.Size(72, 13)
        Me.LabelRotationMinimumSize.TabIndex = 7
        Me.LabelRotationMinimumSize.Text = "Minimum size:"
        '
        'NumericUpDownRotationMinimumRotation
        '
        Me.NumericUpDownRotationMinimumRotation.Location = New System.Drawing.Point(109, 52)
        Me.NumericUpDownRotationMinimumRotation.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.NumericUpDownRotationMinimumRotation.Minimum = New Decimal(New Integer() {360, 0, 0, -2147483648})
        Me.NumericUpDownRotationMinimumRotation.Name = "NumericUpDownRotationMinimumRotation"
        Me.NumericUpDownRotationMinimumRotation.Size = New System.Drawing.Size(76, 20)
        Me.NumericUpDownRotationMinimumRotation.TabIndex = 2
        Me.NumericUpDownRotationMinimumRotation.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ButtonSetRotationMinimum
        '
        Me.ButtonSetRotationMinimum.Location = New System.Drawing.Point(16, 80)
        Me.ButtonSetRotationMinimum.Name = "ButtonSetRotationMinimum"
        Me.ButtonSetRotationMinimum.Size = New System.Drawing.Size(410, 23)
        Me.ButtonSetRotationMinimum.TabIndex = 3
        Me.ButtonSetRotationMinimum.Text = "Use current rotation of shape as minimum rotation"
        Me.ButtonSetRotationMinimum.UseVisualStyleBackColor = True
        '
        'NumericUpDownRotationMaximumValue
        '
        Me.NumericUpDownRotationMaximumValue.Location = New System.Drawing.Point(252, 24)
        Me.NumericUpDownRotationMaximumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownRotationMaximumValue.Name = "NumericUpDownRotationMaximumValue"
        Me.NumericUpDownRotationMaximumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownRotationMaximumValue.TabIndex = 1
        Me.NumericUpDownRotationMaximumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRotationMaximumValue.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'LabelRotationMaximum
        '
        Me.LabelRotationMaximum.AutoSize = True
        Me.LabelRotationMaximum.Location = New System.Drawing.Point(235, 26)
        Me.LabelRotationMaximum.Name = "LabelRotationMaximum"
        Me.LabelRotationMaximum.Size = New System.Drawing.Size(10, 13)
        Me.LabelRotationMaximum.TabIndex = 2
        Me.LabelRotationMaximum.Text = "-"
        '
        'NumericUpDownRotationMinimumValue
        '
        Me.NumericUpDownRotationMinimumValue.Location = New System.Drawing.Point(109, 24)
        Me.NumericUpDownRotationMinimumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownRotationMinimumValue.Minimum = New Decimal(New Integer() {-1486618625, 232830643, 0, -2147483648})
        Me.NumericUpDownRotationMinimumValue.Name = "NumericUpDownRotationMinimumValue"
        Me.NumericUpDownRotationMinimumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownRotationMinimumValue.TabIndex = 0
        Me.NumericUpDownRotationMinimumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelRotationMinimum
        '
        Me.LabelRotationMinimum.AutoSize = True
        Me.LabelRotationMinimum.Location = New System.Drawing.Point(13, 26)
        Me.LabelRotationMinimum.Name = "LabelRotationMinimum"
        Me.LabelRotationMinimum.Size = New System.Drawing.Size(67, 13)
        Me.LabelRotationMinimum.TabIndex = 0
        Me.LabelRotationMinimum.Text = "Value range:"
        '
        'GroupBoxHeight
        '
        Me.GroupBoxHeight.Controls.Add(Me.LabelHeightUnits)
        Me.GroupBoxHeight.Controls.Add(Me.LabelHeightMaximumSize)
        Me.GroupBoxHeight.Controls.Add(Me.NumericUpDownHeightMaximumSize)
        Me.GroupBoxHeight.Controls.Add(Me.CheckBoxHeightSetCaption)
        Me.GroupBoxHeight.Controls.Add(Me.ButtonSetHeightMaximum)
        Me.GroupBoxHeight.Controls.Add(Me.NumericUpDownHeightMaximumValue)
        Me.GroupBoxHeight.Controls.Add(Me.LabelHeightMaximum)
        Me.GroupBoxHeight.Controls.Add(Me.NumericUpDownHeightMinimumValue)
        Me.GroupBoxHeight.Controls.Add(Me.LabelHeightMinimum)
        Me.GroupBoxHeight.Location = New System.Drawing.Point(18, 281)
        Me.GroupBoxHeight.Name = "GroupBoxHeight"
        Me.GroupBoxHeight.Size = New System.Drawing.Size(441, 138)
        Me.GroupBoxHeight.TabIndex = 7
        Me.GroupBoxHeight.TabStop = False
        Me.GroupBoxHeight.Text = "Height properties"
        '
        'LabelHeightUnits
        '
        Me.LabelHeightUnits.AutoSize = True
        Me.LabelHeightUnits.Location = New System.Drawing.Point(235, 54)
        Me.LabelHeightUnits.Name = "LabelHeightUnits"
        Me.LabelHeightUnits.Size = New System.Drawing.Size(35, 13)
        Me.LabelHeightUnits.TabIndex = 8
        Me.LabelHeightUnits.Text = "points"
        '
        'LabelHeightMaximumSize
        '
        Me.LabelHeightMaximumSize.AutoSize = True
        Me.LabelHeightMaximumSize.Location = New System.Drawing.Point(14, 54)
        Me.LabelHeightMaximumSize.Name = "LabelHeightMaximumSize"
        Me.LabelHeightMaximumSize.Size = New System.Drawing.Size(75, 13)
        Me.LabelHeightMaximumSize.TabIndex = 7
        Me.LabelHeightMaximumSize.Text = "Maximum size:"
        '
        'NumericUpDownHeightMaximumSize
        '
        Me.NumericUpDownHeightMaximumSize.Location = New System.Drawing.Point(109, 52)
        Me.NumericUpDownHeightMaximumSize.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownHeightMaximumSize.Name = "NumericUpDownHeightMaximumSize"
        Me.NumericUpDownHeightMaximumSize.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownHeightMaximumSize.TabIndex = 2
        Me.NumericUpDownHeightMaximumSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CheckBoxHeightSetCaption
        '
        Me.CheckBoxHeightSetCaption.AutoSize = True
        Me.CheckBoxHeightSetCaption.Location = New System.Drawing.Point(16, 110)
        Me.CheckBoxHeightSetCaption.Name = "CheckBoxHeightSetCaption"
        Me.CheckBoxHeightSetCaption.Size = New System.Drawing.Size(80, 17)
        Me.CheckBoxHeightSetCaption.TabIndex = 4
        Me.CheckBoxHeightSetCaption.Text = "Set caption"
        Me.CheckBoxHeightSetCaption.UseVisualStyleBackColor = True
        '
        'ButtonSetHeightMaximum
        '
        Me.ButtonSetHeightMaximum.Location = New System.Drawing.Point(16, 80)
        Me.ButtonSetHeightMaximum.Name = "ButtonSetHeightMaximum"
        Me.ButtonSetHeightMaximum.Size = New System.Drawing.Size(410, 23)
        Me.ButtonSetHeightMaximum.TabIndex = 3
        Me.ButtonSetHeightMaximum.Text = "Use current height of shape as maximum height"
        Me.ButtonSetHeightMaximum.UseVisualStyleBackColor = True
        '
        'NumericUpDownHeightMaximumValue
        '
        Me.NumericUpDownHeightMaximumValue.Location = New System.Drawing.Point(252, 24)
        Me.NumericUpDownHeightMaximumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownHeightMaximumValue.Name = "NumericUpDownHeightMaximumValue"
        Me.NumericUpDownHeightMaximumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownHeightMaximumValue.TabIndex = 1
        Me.NumericUpDownHeightMaximumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownHeightMaximumValue.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'LabelHeightMaximum
        '
        Me.LabelHeightMaximum.AutoSize = True
        Me.LabelHeightMaximum.Location = New System.Drawing.Point(235, 26)
        Me.LabelHeightMaximum.Name = "LabelHeightMaximum"
        Me.LabelHeightMaximum.Size = New System.Drawing.Size(10, 13)
        Me.LabelHeightMaximum.TabIndex = 2
        Me.LabelHeightMaximum.Text = "-"
        '
        'NumericUpDownHeightMinimumValue
        '
        Me.NumericUpDownHeightMinimumValue.Location = New System.Drawing.Point(109, 24)
        Me.NumericUpDownHeightMinimumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownHeightMinimumValue.Minimum = New Decimal(New Integer() {-1486618625, 232830643, 0, -2147483648})
        Me.NumericUpDownHeightMinimumValue.Name = "NumericUpDownHeightMinimumValue"
        Me.NumericUpDownHeightMinimumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownHeightMinimumValue.TabIndex = 0
        Me.NumericUpDownHeightMinimumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelHeightMinimum
        '
        Me.LabelHeightMinimum.AutoSize = True
        Me.LabelHeightMinimum.Location = New System.Drawing.Point(13, 26)
        Me.LabelHeightMinimum.Name = "LabelHeightMinimum"
        Me.LabelHeightMinimum.Size = New System.Drawing.Size(67, 13)
        Me.LabelHeightMinimum.TabIndex = 0
        Me.LabelHeightMinimum.Text = "Value range:"
        '
        'GroupBoxWidth
        '
        Me.GroupBoxWidth.Controls.Add(Me.LabelWidthUnits)
        Me.GroupBoxWidth.Controls.Add(Me.LabelWidthMaximumSize)
        Me.GroupBoxWidth.Controls.Add(Me.NumericUpDownWidthMaximumSize)
        Me.GroupBoxWidth.Controls.Add(Me.CheckBoxWidthSetCaption)
        Me.GroupBoxWidth.Controls.Add(Me.ButtonSetWidthMaximum)
        Me.GroupBoxWidth.Controls.Add(Me.NumericUpDownWidthMaximumValue)
        Me.GroupBoxWidth.Controls.Add(Me.LabelWidthMaximum)
        Me.GroupBoxWidth.Controls.Add(Me.NumericUpDownWidthMinimumValue)
        Me.GroupBoxWidth.Controls.Add(Me.LabelWidthMinimum)
        Me.GroupBoxWidth.Location = New System.Drawing.Point(18, 281)
        Me.GroupBoxWidth.Name = "GroupBoxWidth"
        Me.GroupBoxWidth.Size = New System.Drawing.Size(441, 138)
        Me.GroupBoxWidth.TabIndex = 6
        Me.GroupBoxWidth.TabStop = False
        Me.GroupBoxWidth.Text = "Width properties"
        '
        'LabelWidthUnits
        '
        Me.LabelWidthUnits.AutoSize = True
        Me.LabelWidthUnits.Location = New System.Drawing.Point(235, 54)
        Me.LabelWidthUnits.Name = "LabelWidthUnits"
        Me.LabelWidthUnits.Size = New System.Drawing.Size(35, 13)
        Me.LabelWidthUnits.TabIndex = 8
        Me.LabelWidthUnits.Text = "points"
        '
        'LabelWidthMaximumSize
        '
        Me.LabelWidthMaximumSize.AutoSize = True
        Me.LabelWidthMaximumSize.Location = New System.Drawing.Point(14, 54)
        Me.LabelWidthMaximumSize.Name = "LabelWidthMaximumSize"
        Me.LabelWidthMaximumSize.Size = New System.Drawing.Size(75, 13)
        Me.LabelWidthMaximumSize.TabIndex = 7
        Me.LabelWidthMaximumSize.Text = "Maximum size:"
        '
        'NumericUpDownWidthMaximumSize
        '
        Me.NumericUpDownWidthMaximumSize.Location = New System.Drawing.Point(109, 52)
        Me.NumericUpDownWidthMaximumSize.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownWidthMaximumSize.Name = "NumericUpDownWidthMaximumSize"
        Me.NumericUpDownWidthMaximumSize.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownWidthMaximumSize.TabIndex = 2
        Me.NumericUpDownWidthMaximumSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CheckBoxWidthSetCaption
        '
        Me.CheckBoxWidthSetCaption.AutoSize = True
        Me.CheckBoxWidthSetCaption.Location = New System.Drawing.Point(16, 110)
        Me.CheckBoxWidthSetCaption.Name = "CheckBoxWidthSetCaption"
        Me.CheckBoxWidthSetCaption.Size = New System.Drawing.Size(80, 17)
        Me.CheckBoxWidthSetCaption.TabIndex = 4
        Me.CheckBoxWidthSetCaption.Text = "Set caption"
        Me.CheckBoxWidthSetCaption.UseVisualStyleBackColor = True
        '
        'ButtonSetWidthMaximum
        '
        Me.ButtonSetWidthMaximum.Location = New System.Drawing.Point(16, 80)
        Me.ButtonSetWidthMaximum.Name = "ButtonSetWidthMaximum"
        Me.ButtonSetWidthMaximum.Size = New System.Drawing.Size(410, 23)
        Me.ButtonSetWidthMaximum.TabIndex = 3
        Me.ButtonSetWidthMaximum.Text = "Use current width of shape as maximum width"
        Me.ButtonSetWidthMaximum.UseVisualStyleBackColor = True
        '
        'NumericUpDownWidthMaximumValue
        '
        Me.NumericUpDownWidthMaximumValue.Location = New System.Drawing.Point(252, 24)
        Me.NumericUpDownWidthMaximumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownWidthMaximumValue.Name = "NumericUpDownWidthMaximumValue"
        Me.NumericUpDownWidthMaximumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownWidthMaximumValue.TabIndex = 1
        Me.NumericUpDownWidthMaximumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownWidthMaximumValue.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'LabelWidthMaximum
        '
        Me.LabelWidthMaximum.AutoSize = True
        Me.LabelWidthMaximum.Location = New System.Drawing.Point(235, 26)
        Me.LabelWidthMaximum.Name = "LabelWidthMaximum"
        Me.LabelWidthMaximum.Size = New System.Drawing.Size(10, 13)
        Me.LabelWidthMaximum.TabIndex = 2
        Me.LabelWidthMaximum.Text = "-"
        '
        'NumericUpDownWidthMinimumValue
        '
        Me.NumericUpDownWidthMinimumValue.Location = New System.Drawing.Point(109, 24)
        Me.NumericUpDownWidthMinimumValue.Maximum = New Decimal(New Integer() {-1486618625, 232830643, 0, 0})
        Me.NumericUpDownWidthMinimumValue.Minimum = New Decimal(New Integer() {-1486618625, 232830643, 0, -2147483648})
        Me.NumericUpDownWidthMinimumValue.Name = "NumericUpDownWidthMinimumValue"
        Me.NumericUpDownWidthMinimumValue.Size = New System.Drawing.Size(120, 20)
        Me.NumericUpDownWidthMinimumValue.TabIndex = 0
        Me.NumericUpDownWidthMinimumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelWidthMinimum
        '
        Me.LabelWidthMinimum.AutoSize = True
        Me.LabelWidthMinimum.Location = New System.Drawing.Point(13, 26)
        Me.LabelWidthMinimum.Name = "LabelWidthMinimum"
        Me.LabelWidthMinimum.Size = New System.Drawing.Size(67, 13)
        Me.LabelWidthMinimum.TabIndex = 0
        Me.LabelWidthMinimum.Text = "Value range:"
        '
        'TextBoxMultiplier
        '
        Me.TextBoxMultiplier.Location = New System.Drawing.Point(399, 69)
        Me.TextBoxMultiplier.Name = "TextBoxMultiplier"
        Me.TextBoxMultiplier.Size = New System.Drawing.Size(60, 20)
        Me.TextBoxMultiplier.TabIndex = 3
        Me.TextBoxMultiplier.Text = "1"
        Me.TextBoxMultiplier.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TextBoxMultiplier.Visible = False
        '
        'LabelMultiplier
        '
        Me.LabelMultiplier.AutoSize = True
        Me.LabelMultiplier.Location = New System.Drawing.Point(286, 72)
        Me.LabelMultiplier.Name = "LabelMultiplier"
        Me.LabelMultiplier.Size = New System.Drawing.Size(51, 13)
        Me.LabelMultiplier.TabIndex = 39
        Me.LabelMultiplier.Text = "Multiplier:"
        Me.LabelMultiplier.Visible = False
        '
        'GroupBoxPreview
        '
        Me.GroupBoxPreview.Controls.Add(Me.LabelPreview)
        Me.GroupBoxPreview.Location = New System.Drawing.Point(18, 221)
        Me.GroupBoxPreview.Name = "GroupBoxPreview"
        Me.GroupBoxPreview.Size = New System.Drawing.Size(441, 54)
        Me.GroupBoxPreview.TabIndex = 5
        Me.GroupBoxPreview.TabStop = False
        Me.GroupBoxPreview.Text = "Preview"
        '
        'LabelPreview
        '
        Me.LabelPreview.Location = New System.Drawing.Point(6, 18)
        Me.LabelPreview.Name = "LabelPreview"
        Me.LabelPreview.Size = New System.Drawing.Size(429, 28)
        Me.LabelPreview.TabIndex = 0
        Me.LabelPreview.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxImageOptions
        '
        Me.GroupBoxImageOptions.Controls.Add(Me.Label1)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonWidth)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonHeight)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonRotation)
        Me.GroupBoxImageOptions.Location = New System.Drawing.Point(18, 97)
        Me.GroupBoxImageOptions.Name = "GroupBoxImageOptions"
        Me.GroupBoxImageOptions.Size = New System.Drawing.Size(441, 118)
        Me.GroupBoxImageOptions.TabIndex = 4
        Me.GroupBoxImageOptions.TabStop = False
        Me.GroupBoxImageOptions.Text = "Property"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(291, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Choose which meter shape property the data value changes"
        '
        'RadioButtonWidth
        '
        Me.RadioButtonWidth.AutoSize = True
        Me.RadioButtonWidth.Enabled = False
        Me.RadioButtonWidth.Location = New System.Drawing.Point(16, 88)
        Me.RadioButtonWidth.Name = "RadioButtonWidth"
        Me.RadioButtonWidth.Size = New System.Drawing.Size(53, 17)
        Me.RadioButtonWidth.TabIndex = 3
        Me.RadioButtonWidth.Text = "Width"
        Me.RadioButtonWidth.UseVisualStyleBackColor = True
        '
        'RadioButtonHeight
        '
        Me.RadioButtonHeight.AutoSize = True
        Me.RadioButtonHeight.Enabled = False
        Me.RadioButtonHeight.Location = New System.Drawing.Point(16, 65)
        Me.RadioButtonHeight.Name = "RadioButtonHeight"
        Me.RadioButtonHeight.Size = New System.Drawing.Size(56, 17)
        Me.RadioButtonHeight.TabIndex = 2
        Me.RadioButtonHeight.Text = "Height"
        Me.RadioButtonHeight.UseVisualStyleBackColor = True
        '
        'RadioButtonRotation
        '
        Me.RadioButtonRotation.AutoSize = True
        Me.RadioButtonRotation.Checked = True
        Me.RadioButtonRotation.Enabled = False
        Me.RadioButtonRotation.Location = New System.Drawing.Point(16, 42)
        Me.RadioButtonRotation.Name = "RadioButtonRotation"
        Me.RadioButtonRotation.Size = New System.Drawing.Size(65, 17)
        Me.RadioButtonRotation.TabIndex = 1
        Me.RadioButtonRotation.TabStop = True
        Me.RadioButtonRotation.Text = "Rotation"
        Me.RadioButtonRotation.UseVisualStyleBackColor = True
        '
        'NumericUpDownRowNumber
        '
        Me.NumericUpDownRowNumber.Enabled = False
        Me.NumericUpDownRowNumber.Location = New System.Drawing.Point(127, 66)
        Me.NumericUpDownRowNumber.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRowNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Name = "NumericUpDownRowNumber"
        Me.NumericUpDownRowNumber.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRowNumber.TabIndex = 2
        Me.NumericUpDownRowNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRowNumber.ThousandsSeparator = True
        Me.NumericUpDownRowNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'LabelRow
        '
        Me.LabelRow.AutoSize = True
        Me.LabelRow.Location = New System.Drawing.Point(15, 68)
        Me.LabelRow.Name = "LabelRow"
        Me.LabelRow.Size = New System.Drawing.Size(32, 13)
        Me.LabelRow.TabIndex = 30
        Me.LabelRow.Text = "Row:"
        '
        'LabelColumn
        '
        Me.LabelColumn.AutoSize = True
        Me.LabelColumn.Location = New System.Drawing.Point(15, 42)
        Me.LabelColumn.Name = "LabelColumn"
        Me.LabelColumn.Size = New System.Drawing.Size(45, 13)
        Me.LabelColumn.TabIndex = 29
        Me.LabelColumn.Text = "Column:"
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
        'ComboBoxColumns
        '
        Me.ComboBoxColumns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumns.Enabled = False
        Me.ComboBoxColumns.FormattingEnabled = True
        Me.ComboBoxColumns.Location = New System.Drawing.Point(127, 39)
        Me.ComboBoxColumns.Name = "ComboBoxColumns"
        Me.ComboBoxColumns.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxColumns.TabIndex = 1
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
        'ShapeMeter
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(507, 559)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeMeter"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Meter"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBoxRotation.ResumeLayout(False)
        Me.GroupBoxRotation.PerformLayout()
        CType(Me.NumericUpDownRotationMaximumRotation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRotationMinimumRotation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRotationMaximumValue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRotationMinimumValue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxHeight.ResumeLayout(False)
        Me.GroupBoxHeight.PerformLayout()
        CType(Me.NumericUpDownHeightMaximumSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownHeightMaximumValue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownHeightMinimumValue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxWidth.ResumeLayout(False)
        Me.GroupBoxWidth.PerformLayout()
        CType(Me.NumericUpDownWidthMaximumSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownWidthMaximumValue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownWidthMinimumValue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxPreview.ResumeLayout(False)
        Me.GroupBoxImageOptions.ResumeLayout(False)
        Me.GroupBoxImageOptions.PerformLayout()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TextBoxMultiplier As Windows.Forms.TextBox
    Friend WithEvents LabelMultiplier As Windows.Forms.Label
    Friend WithEvents GroupBoxPreview As GroupBox
    Friend WithEvents LabelPreview As Windows.Forms.Label
    Friend WithEvents GroupBoxImageOptions As GroupBox
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents RadioButtonWidth As Windows.Forms.RadioButton
    Friend WithEvents RadioButtonHeight As Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRotation As Windows.Forms.RadioButton
    Friend WithEvents NumericUpDownRowNumber As Windows.Forms.NumericUpDown
    Friend WithEvents LabelRow As Windows.Forms.Label
    Friend WithEvents LabelColumn As Windows.Forms.Label
    Friend WithEvents LabelConnection As Windows.Forms.Label
    Friend WithEvents ComboBoxColumns As Windows.Forms.ComboBox
    Friend WithEvents ComboBoxConnections As Windows.Forms.ComboBox
    Friend WithEvents GroupBoxWidth As GroupBox
    Friend WithEvents CheckBoxWidthSetCaption As Windows.Forms.CheckBox
    Friend WithEvents ButtonSetWidthMaximum As Windows.Forms.Button
    Friend WithEvents NumericUpDownWidthMaximumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelWidthMaximum As Windows.Forms.Label
    Friend WithEvents NumericUpDownWidthMinimumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelWidthMinimum As Windows.Forms.Label
    Friend WithEvents LabelWidthMaximumSize As Windows.Forms.Label
    Friend WithEvents NumericUpDownWidthMaximumSize As Windows.Forms.NumericUpDown
    Friend WithEvents LabelWidthUnits As Windows.Forms.Label
    Friend WithEvents GroupBoxHeight As GroupBox
    Friend WithEvents LabelHeightUnits As Windows.Forms.Label
    Friend WithEvents LabelHeightMaximumSize As Windows.Forms.Label
    Friend WithEvents NumericUpDownHeightMaximumSize As Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxHeightSetCaption As Windows.Forms.CheckBox
    Friend WithEvents ButtonSetHeightMaximum As Windows.Forms.Button
    Friend WithEvents NumericUpDownHeightMaximumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelHeightMaximum As Windows.Forms.Label
    Friend WithEvents NumericUpDownHeightMinimumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelHeightMinimum As Windows.Forms.Label
    Friend WithEvents GroupBoxRotation As GroupBox
    Friend WithEvents LabelRotationMaximumUnits As Windows.Forms.Label
    Friend WithEvents LabelRotationMaximumSize As Windows.Forms.Label
    Friend WithEvents NumericUpDownRotationMaximumRotation As Windows.Forms.NumericUpDown
    Friend WithEvents ButtonSetRotationMaximum As Windows.Forms.Button
    Friend WithEvents LabelRotationMinimumUnits As Windows.Forms.Label
    Friend WithEvents LabelRotationMinimumSize As Windows.Forms.Label
    Friend WithEvents NumericUpDownRotationMinimumRotation As Windows.Forms.NumericUpDown
    Friend WithEvents ButtonSetRotationMinimum As Windows.Forms.Button
    Friend WithEvents NumericUpDownRotationMaximumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelRotationMaximum As Windows.Forms.Label
    Friend WithEvents NumericUpDownRotationMinimumValue As Windows.Forms.NumericUpDown
    Friend WithEvents LabelRotationMinimum As Windows.Forms.Label
End Class
