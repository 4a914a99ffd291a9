<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeTextbox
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeTextbox))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageData = New System.Windows.Forms.TabPage()
        Me.TabPageText = New System.Windows.Forms.TabPage()
        Me.TabPageFormat = New System.Windows.Forms.TabPage()
        Me.TabPageRules = New System.Windows.Forms.TabPage()
        Me.TabPageSound = New System.Windows.Forms.TabPage()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.LabelColumn = New System.Windows.Forms.Label()
        Me.ComboBoxColumns = New System.Windows.Forms.ComboBox()
        Me.LabelRowNumber = New System.Windows.Forms.Label()
        Me.NumericUpDownRowNumber = New System.Windows.Forms.NumericUpDown()
        Me.LabelPreviewCaption = New System.Windows.Forms.Label()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.LabelNoRowText = New System.Windows.Forms.Label()
        Me.TextBoxNoRowText = New System.Windows.Forms.TextBox()
        Me.LabelEmptyText = New System.Windows.Forms.Label()
        Me.TextBoxEmptyText = New System.Windows.Forms.TextBox()
        Me.LabelPrefixText = New System.Windows.Forms.Label()
        Me.TextBoxPrefixText = New System.Windows.Forms.TextBox()
        Me.LabelSuffixText = New System.Windows.Forms.Label()
        Me.TextBoxSuffixText = New System.Windows.Forms.TextBox()
        Me.CheckBoxAlternate = New System.Windows.Forms.CheckBox()
        Me.NumericUpDownAlternateInterval = New System.Windows.Forms.NumericUpDown()
        Me.LabelAlternateIntervalUnits = New System.Windows.Forms.Label()
        Me.CheckBoxLimitTextLength = New System.Windows.Forms.CheckBox()
        Me.NumericUpDownLimitTextMaximumLength = New System.Windows.Forms.NumericUpDown()
        Me.LabelLimitTextMaximumLengthUnits = New System.Windows.Forms.Label()
        Me.CheckBoxAutoAdjustFontSize = New System.Windows.Forms.CheckBox()
        Me.LabelDynamicFontSizeCharacters = New System.Windows.Forms.Label()
        Me.NumericUpDownDynamicFontSizeMinimumCharacters = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownDynamicFontSizeMaximumCharacters = New System.Windows.Forms.NumericUpDown()
        Me.LabelDynamicFontSizeFont = New System.Windows.Forms.Label()
        Me.NumericUpDownDynamicFontSizeMinimumFont = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownDynamicFontSizeMaximumFont = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxIsTicker = New System.Windows.Forms.CheckBox()
        Me.LabelTickerDuration = New System.Windows.Forms.Label()
        Me.NumericUpDownTickerDuration = New System.Windows.Forms.NumericUpDown()
        Me.LabelTickerDirection = New System.Windows.Forms.Label()
        Me.ComboBoxTickerDirection = New System.Windows.Forms.ComboBox()
        Me.LabelTickerRepeatText = New System.Windows.Forms.Label()
        Me.NumericUpDownTickerRepeatText = New System.Windows.Forms.NumericUpDown()
        Me.LabelTickerInitialLeft = New System.Windows.Forms.Label()
        Me.NumericUpDownTickerInitialLeft = New System.Windows.Forms.NumericUpDown()
        Me.Formatting1 = New DP2010.Formatting()
        Me.Rules1 = New DP2010.Rules()
        Me.CheckBoxUseNotification = New System.Windows.Forms.CheckBox()
        Me.TextBoxNotificationSound = New System.Windows.Forms.TextBox()
        Me.ButtonNotificationBrowse = New System.Windows.Forms.Button()
        Me.CheckBoxUseTextToSpeech = New System.Windows.Forms.CheckBox()
        Me.LabelVoiceName = New System.Windows.Forms.Label()
        Me.ComboBoxVoiceName = New System.Windows.Forms.ComboBox()
        Me.LabelVoiceText = New System.Windows.Forms.Label()
        Me.TextBoxVoiceText = New System.Windows.Forms.TextBox()
        Me.CheckBoxVoiceSayValue = New System.Windows.Forms.CheckBox()
        Me.LabelVoicePrefix = New System.Windows.Forms.Label()
        Me.TextBoxVoicePrefix = New System.Windows.Forms.TextBox()
        Me.LabelVoiceSuffix = New System.Windows.Forms.Label()
        Me.TextBoxVoiceSuffix = New System.Windows.Forms.TextBox()
        Me.CheckBoxUseVoiceQueueNumbers = New System.Windows.Forms.CheckBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabPageData.SuspendLayout()
        Me.TabPageText.SuspendLayout()
        Me.TabPageFormat.SuspendLayout()
        Me.TabPageRules.SuspendLayout()
        Me.TabPageSound.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownAlternateInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownLimitTextMaximumLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownDynamicFontSizeMinimumCharacters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownDynamicFontSizeMaximumCharacters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownDynamicFontSizeMinimumFont, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownDynamicFontSizeMaximumFont, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTickerDuration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTickerRepeatText, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTickerInitialLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageData)
        Me.TabControl1.Controls.Add(Me.TabPageText)
        Me.TabControl1.Controls.Add(Me.TabPageFormat)
        Me.TabControl1.Controls.Add(Me.TabPageRules)
        Me.TabControl1.Controls.Add(Me.TabPageSound)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(480, 406)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.TabIndex = 0
        '
        'TabPageData
        '
        Me.TabPageData.Controls.Add(Me.LabelConnection)
        Me.TabPageData.Controls.Add(Me.ComboBoxConnections)
        Me.TabPageData.Controls.Add(Me.LabelColumn)
        Me.TabPageData.Controls.Add(Me.ComboBoxColumns)
        Me.TabPageData.Controls.Add(Me.LabelRowNumber)
        Me.TabPageData.Controls.Add(Me.NumericUpDownRowNumber)
        Me.TabPageData.Controls.Add(Me.LabelPreviewCaption)
        Me.TabPageData.Controls.Add(Me.LabelPreview)
        Me.TabPageData.Controls.Add(Me.LabelNoRowText)
        Me.TabPageData.Controls.Add(Me.TextBoxNoRowText)
        Me.TabPageData.Controls.Add(Me.LabelEmptyText)
        Me.TabPageData.Controls.Add(Me.TextBoxEmptyText)
        Me.TabPageData.Controls.Add(Me.LabelPrefixText)
        Me.TabPageData.Controls.Add(Me.TextBoxPrefixText)
        Me.TabPageData.Controls.Add(Me.LabelSuffixText)
        Me.TabPageData.Controls.Add(Me.TextBoxSuffixText)
        Me.TabPageData.Location = New System.Drawing.Point(4, 22)
        Me.TabPageData.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageData.Size = New System.Drawing.Size(472, 380)
        Me.TabPageData.Text = "Data"
        Me.TabPageData.UseVisualStyleBackColor = True
        Me.TabPageData.Name = "TabPageData"
        Me.TabPageData.TabIndex = 0
        '
        'TabPageText
        '
        Me.TabPageText.Controls.Add(Me.CheckBoxAlternate)
        Me.TabPageText.Controls.Add(Me.NumericUpDownAlternateInterval)
        Me.TabPageText.Controls.Add(Me.LabelAlternateIntervalUnits)
        Me.TabPageText.Controls.Add(Me.CheckBoxLimitTextLength)
        Me.TabPageText.Controls.Add(Me.NumericUpDownLimitTextMaximumLength)
        Me.TabPageText.Controls.Add(Me.LabelLimitTextMaximumLengthUnits)
        Me.TabPageText.Controls.Add(Me.CheckBoxAutoAdjustFontSize)
        Me.TabPageText.Controls.Add(Me.LabelDynamicFontSizeCharacters)
        Me.TabPageText.Controls.Add(Me.NumericUpDownDynamicFontSizeMinimumCharacters)
        Me.TabPageText.Controls.Add(Me.NumericUpDownDynamicFontSizeMaximumCharacters)
        Me.TabPageText.Controls.Add(Me.LabelDynamicFontSizeFont)
        Me.TabPageText.Controls.Add(Me.NumericUpDownDynamicFontSizeMinimumFont)
        Me.TabPageText.Controls.Add(Me.NumericUpDownDynamicFontSizeMaximumFont)
        Me.TabPageText.Controls.Add(Me.CheckBoxIsTicker)
        Me.TabPageText.Controls.Add(Me.LabelTickerDuration)
        Me.TabPageText.Controls.Add(Me.NumericUpDownTickerDuration)
        Me.TabPageText.Controls.Add(Me.LabelTickerDirection)
        Me.TabPageText.Controls.Add(Me.ComboBoxTickerDirection)
        Me.TabPageText.Controls.Add(Me.LabelTickerRepeatText)
        Me.TabPageText.Controls.Add(Me.NumericUpDownTickerRepeatText)
        Me.TabPageText.Controls.Add(Me.LabelTickerInitialLeft)
        Me.TabPageText.Controls.Add(Me.NumericUpDownTickerInitialLeft)
        Me.TabPageText.Location = New System.Drawing.Point(4, 22)
        Me.TabPageText.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageText.Size = New System.Drawing.Size(472, 380)
        Me.TabPageText.Text = "Text"
        Me.TabPageText.UseVisualStyleBackColor = True
        Me.TabPageText.Name = "TabPageText"
        Me.TabPageText.TabIndex = 1
        '
        'TabPageFormat
        '
        Me.TabPageFormat.Controls.Add(Me.Formatting1)
        Me.TabPageFormat.Location = New System.Drawing.Point(4, 22)
        Me.TabPageFormat.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageFormat.Size = New System.Drawing.Size(472, 380)
        Me.TabPageFormat.Text = "Format"
        Me.TabPageFormat.UseVisualStyleBackColor = True
        Me.TabPageFormat.Name = "TabPageFormat"
        Me.TabPageFormat.TabIndex = 2
        '
        'TabPageRules
        '
        Me.TabPageRules.Controls.Add(Me.Rules1)
        Me.TabPageRules.Location = New System.Drawing.Point(4, 22)
        Me.TabPageRules.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageRules.Size = New System.Drawing.Size(472, 380)
        Me.TabPageRules.Text = "Rules"
        Me.TabPageRules.UseVisualStyleBackColor = True
        Me.TabPageRules.Name = "TabPageRules"
        Me.TabPageRules.TabIndex = 3
        '
        'TabPageSound
        '
        Me.TabPageSound.Controls.Add(Me.CheckBoxUseNotification)
        Me.TabPageSound.Controls.Add(Me.TextBoxNotificationSound)
        Me.TabPageSound.Controls.Add(Me.ButtonNotificationBrowse)
        Me.TabPageSound.Controls.Add(Me.CheckBoxUseTextToSpeech)
        Me.TabPageSound.Controls.Add(Me.LabelVoiceName)
        Me.TabPageSound.Controls.Add(Me.ComboBoxVoiceName)
        Me.TabPageSound.Controls.Add(Me.LabelVoiceText)
        Me.TabPageSound.Controls.Add(Me.TextBoxVoiceText)
        Me.TabPageSound.Controls.Add(Me.CheckBoxVoiceSayValue)
        Me.TabPageSound.Controls.Add(Me.LabelVoicePrefix)
        Me.TabPageSound.Controls.Add(Me.TextBoxVoicePrefix)
        Me.TabPageSound.Controls.Add(Me.LabelVoiceSuffix)
        Me.TabPageSound.Controls.Add(Me.TextBoxVoiceSuffix)
        Me.TabPageSound.Controls.Add(Me.CheckBoxUseVoiceQueueNumbers)
        Me.TabPageSound.Location = New System.Drawing.Point(4, 22)
        Me.TabPageSound.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageSound.Size = New System.Drawing.Size(472, 380)
        Me.TabPageSound.Text = "Sound"
        Me.TabPageSound.UseVisualStyleBackColor = True
        Me.TabPageSound.Name = "TabPageSound"
        Me.TabPageSound.TabIndex = 4
        '
        'LabelConnection
        '
        Me.LabelConnection.AutoSize = True
        Me.LabelConnection.Location = New System.Drawing.Point(9, 15)
        Me.LabelConnection.Text = "Connection:"
        Me.LabelConnection.Name = "LabelConnection"
        Me.LabelConnection.TabIndex = 0
        '
        'ComboBoxConnections
        '
        Me.ComboBoxConnections.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxConnections.FormattingEnabled = True
        Me.ComboBoxConnections.Location = New System.Drawing.Point(110, 12)
        Me.ComboBoxConnections.Size = New System.Drawing.Size(330, 21)
        Me.ComboBoxConnections.Name = "ComboBoxConnections"
        Me.ComboBoxConnections.TabIndex = 1
        '
        'LabelColumn
        '
        Me.LabelColumn.AutoSize = True
        Me.LabelColumn.Location = New System.Drawing.Point(9, 42)
        Me.LabelColumn.Text = "Column:"
        Me.LabelColumn.Name = "LabelColumn"
        Me.LabelColumn.TabIndex = 2
        '
        'ComboBoxColumns
        '
        Me.ComboBoxColumns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumns.FormattingEnabled = True
        Me.ComboBoxColumns.Location = New System.Drawing.Point(110, 39)
        Me.ComboBoxColumns.Size = New System.Drawing.Size(330, 21)
        Me.ComboBoxColumns.Name = "ComboBoxColumns"
        Me.ComboBoxColumns.TabIndex = 3
        '
        'LabelRowNumber
        '
        Me.LabelRowNumber.AutoSize = True
        Me.LabelRowNumber.Location = New System.Drawing.Point(9, 69)
        Me.LabelRowNumber.Text = "Row:"
        Me.LabelRowNumber.Name = "LabelRowNumber"
        Me.LabelRowNumber.TabIndex = 4
        '
        'NumericUpDownRowNumber
        '
        Me.NumericUpDownRowNumber.Location = New System.Drawing.Point(110, 66)
        Me.NumericUpDownRowNumber.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRowNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRowNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Name = "NumericUpDownRowNumber"
        Me.NumericUpDownRowNumber.TabIndex = 5
        '
        'LabelPreviewCaption
        '
        Me.LabelPreviewCaption.AutoSize = True
        Me.LabelPreviewCaption.Location = New System.Drawing.Point(9, 96)
        Me.LabelPreviewCaption.Text = "Preview:"
        Me.LabelPreviewCaption.Name = "LabelPreviewCaption"
        Me.LabelPreviewCaption.TabIndex = 6
        '
        'LabelPreview
        '
        Me.LabelPreview.AutoEllipsis = True
        Me.LabelPreview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LabelPreview.Location = New System.Drawing.Point(110, 94)
        Me.LabelPreview.Size = New System.Drawing.Size(330, 20)
        Me.LabelPreview.Name = "LabelPreview"
        Me.LabelPreview.TabIndex = 7
        '
        'LabelNoRowText
        '
        Me.LabelNoRowText.AutoSize = True
        Me.LabelNoRowText.Location = New System.Drawing.Point(9, 133)
        Me.LabelNoRowText.Text = "Text when the row is missing:"
        Me.LabelNoRowText.Name = "LabelNoRowText"
        Me.LabelNoRowText.TabIndex = 8
        '
        'TextBoxNoRowText
        '
        Me.TextBoxNoRowText.Location = New System.Drawing.Point(180, 130)
        Me.TextBoxNoRowText.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxNoRowText.Name = "TextBoxNoRowText"
        Me.TextBoxNoRowText.TabIndex = 9
        '
        'LabelEmptyText
        '
        Me.LabelEmptyText.AutoSize = True
        Me.LabelEmptyText.Location = New System.Drawing.Point(9, 160)
        Me.LabelEmptyText.Text = "Text when the value is empty:"
        Me.LabelEmptyText.Name = "LabelEmptyText"
        Me.LabelEmptyText.TabIndex = 10
        '
        'TextBoxEmptyText
        '
        Me.TextBoxEmptyText.Location = New System.Drawing.Point(180, 157)
        Me.TextBoxEmptyText.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxEmptyText.Name = "TextBoxEmptyText"
        Me.TextBoxEmptyText.TabIndex = 11
        '
        'LabelPrefixText
        '
        Me.LabelPrefixText.AutoSize = True
        Me.LabelPrefixText.Location = New System.Drawing.Point(9, 187)
        Me.LabelPrefixText.Text = "Text before the value:"
        Me.LabelPrefixText.Name = "LabelPrefixText"
        Me.LabelPrefixText.TabIndex = 12
        '
        'TextBoxPrefixText
        '
        Me.TextBoxPrefixText.Location = New System.Drawing.Point(180, 184)
        Me.TextBoxPrefixText.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxPrefixText.Name = "TextBoxPrefixText"
        Me.TextBoxPrefixText.TabIndex = 13
        '
        'LabelSuffixText
        '
        Me.LabelSuffixText.AutoSize = True
        Me.LabelSuffixText.Location = New System.Drawing.Point(9, 214)
        Me.LabelSuffixText.Text = "Text after the value:"
        Me.LabelSuffixText.Name = "LabelSuffixText"
        Me.LabelSuffixText.TabIndex = 14
        '
        'TextBoxSuffixText
        '
        Me.TextBoxSuffixText.Location = New System.Drawing.Point(180, 211)
        Me.TextBoxSuffixText.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxSuffixText.Name = "TextBoxSuffixText"
        Me.TextBoxSuffixText.TabIndex = 15
        '
        'CheckBoxAlternate
        '
        Me.CheckBoxAlternate.AutoSize = True
        Me.CheckBoxAlternate.Location = New System.Drawing.Point(9, 12)
        Me.CheckBoxAlternate.Text = "Alternate through the rows every"
        Me.CheckBoxAlternate.UseVisualStyleBackColor = True
        Me.CheckBoxAlternate.Name = "CheckBoxAlternate"
        Me.CheckBoxAlternate.TabIndex = 0
        '
        'NumericUpDownAlternateInterval
        '
        Me.NumericUpDownAlternateInterval.Location = New System.Drawing.Point(230, 11)
        Me.NumericUpDownAlternateInterval.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownAlternateInterval.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownAlternateInterval.Value = New Decimal(New Integer() {5, 0, 0, 0})
        Me.NumericUpDownAlternateInterval.Name = "NumericUpDownAlternateInterval"
        Me.NumericUpDownAlternateInterval.TabIndex = 1
        '
        'LabelAlternateIntervalUnits
        '
        Me.LabelAlternateIntervalUnits.AutoSize = True
        Me.LabelAlternateIntervalUnits.Location = New System.Drawing.Point(306, 13)
        Me.LabelAlternateIntervalUnits.Text = "seconds"
        Me.LabelAlternateIntervalUnits.Name = "LabelAlternateIntervalUnits"
        Me.LabelAlternateIntervalUnits.TabIndex = 2
        '
        'CheckBoxLimitTextLength
        '
        Me.CheckBoxLimitTextLength.AutoSize = True
        Me.CheckBoxLimitTextLength.Location = New System.Drawing.Point(9, 40)
        Me.CheckBoxLimitTextLength.Text = "Limit the text to"
        Me.CheckBoxLimitTextLength.UseVisualStyleBackColor = True
        Me.CheckBoxLimitTextLength.Name = "CheckBoxLimitTextLength"
        Me.CheckBoxLimitTextLength.TabIndex = 3
        '
        'NumericUpDownLimitTextMaximumLength
        '
        Me.NumericUpDownLimitTextMaximumLength.Location = New System.Drawing.Point(230, 39)
        Me.NumericUpDownLimitTextMaximumLength.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownLimitTextMaximumLength.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownLimitTextMaximumLength.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.NumericUpDownLimitTextMaximumLength.Name = "NumericUpDownLimitTextMaximumLength"
        Me.NumericUpDownLimitTextMaximumLength.TabIndex = 4
        '
        'LabelLimitTextMaximumLengthUnits
        '
        Me.LabelLimitTextMaximumLengthUnits.AutoSize = True
        Me.LabelLimitTextMaximumLengthUnits.Location = New System.Drawing.Point(306, 41)
        Me.LabelLimitTextMaximumLengthUnits.Text = "characters"
        Me.LabelLimitTextMaximumLengthUnits.Name = "LabelLimitTextMaximumLengthUnits"
        Me.LabelLimitTextMaximumLengthUnits.TabIndex = 5
        '
        'CheckBoxAutoAdjustFontSize
        '
        Me.CheckBoxAutoAdjustFontSize.AutoSize = True
        Me.CheckBoxAutoAdjustFontSize.Location = New System.Drawing.Point(9, 70)
        Me.CheckBoxAutoAdjustFontSize.Text = "Adjust the font size to the length of the text"
        Me.CheckBoxAutoAdjustFontSize.UseVisualStyleBackColor = True
        Me.CheckBoxAutoAdjustFontSize.Name = "CheckBoxAutoAdjustFontSize"
        Me.CheckBoxAutoAdjustFontSize.TabIndex = 6
        '
        'LabelDynamicFontSizeCharacters
        '
        Me.LabelDynamicFontSizeCharacters.AutoSize = True
        Me.LabelDynamicFontSizeCharacters.Location = New System.Drawing.Point(27, 97)
        Me.LabelDynamicFontSizeCharacters.Text = "From / to characters:"
        Me.LabelDynamicFontSizeCharacters.Name = "LabelDynamicFontSizeCharacters"
        Me.LabelDynamicFontSizeCharacters.TabIndex = 7
        '
        'NumericUpDownDynamicFontSizeMinimumCharacters
        '
        Me.NumericUpDownDynamicFontSizeMinimumCharacters.Location = New System.Drawing.Point(230, 95)
        Me.NumericUpDownDynamicFontSizeMinimumCharacters.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownDynamicFontSizeMinimumCharacters.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownDynamicFontSizeMinimumCharacters.Name = "NumericUpDownDynamicFontSizeMinimumCharacters"
        Me.NumericUpDownDynamicFontSizeMinimumCharacters.TabIndex = 8
        '
        'NumericUpDownDynamicFontSizeMaximumCharacters
        '
        Me.NumericUpDownDynamicFontSizeMaximumCharacters.Location = New System.Drawing.Point(306, 95)
        Me.NumericUpDownDynamicFontSizeMaximumCharacters.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownDynamicFontSizeMaximumCharacters.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownDynamicFontSizeMaximumCharacters.Name = "NumericUpDownDynamicFontSizeMaximumCharacters"
        Me.NumericUpDownDynamicFontSizeMaximumCharacters.TabIndex = 9
        '
        'LabelDynamicFontSizeFont
        '
        Me.LabelDynamicFontSizeFont.AutoSize = True
        Me.LabelDynamicFontSizeFont.Location = New System.Drawing.Point(27, 124)
        Me.LabelDynamicFontSizeFont.Text = "Font size from / to:"
        Me.LabelDynamicFontSizeFont.Name = "LabelDynamicFontSizeFont"
        Me.LabelDynamicFontSizeFont.TabIndex = 10
        '
        'NumericUpDownDynamicFontSizeMinimumFont
        '
        Me.NumericUpDownDynamicFontSizeMinimumFont.Location = New System.Drawing.Point(230, 122)
        Me.NumericUpDownDynamicFontSizeMinimumFont.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumericUpDownDynamicFontSizeMinimumFont.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownDynamicFontSizeMinimumFont.Name = "NumericUpDownDynamicFontSizeMinimumFont"
        Me.NumericUpDownDynamicFontSizeMinimumFont.TabIndex = 11
        '
        'NumericUpDownDynamicFontSizeMaximumFont
        '
        Me.NumericUpDownDynamicFontSizeMaximumFont.Location = New System.Drawing.Point(306, 122)
        Me.NumericUpDownDynamicFontSizeMaximumFont.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumericUpDownDynamicFontSizeMaximumFont.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownDynamicFontSizeMaximumFont.Name = "NumericUpDownDynamicFontSizeMaximumFont"
        Me.NumericUpDownDynamicFontSizeMaximumFont.TabIndex = 12
        '
        'CheckBoxIsTicker
        '
        Me.CheckBoxIsTicker.AutoSize = True
        Me.CheckBoxIsTicker.Location = New System.Drawing.Point(9, 155)
        Me.CheckBoxIsTicker.Text = "Scroll the text as a ticker"
        Me.CheckBoxIsTicker.UseVisualStyleBackColor = True
        Me.CheckBoxIsTicker.Name = "CheckBoxIsTicker"
        Me.CheckBoxIsTicker.TabIndex = 13
        '
        'LabelTickerDuration
        '
        Me.LabelTickerDuration.AutoSize = True
        Me.LabelTickerDuration.Location = New System.Drawing.Point(27, 182)
        Me.LabelTickerDuration.Text = "Duration (seconds):"
        Me.LabelTickerDuration.Name = "LabelTickerDuration"
        Me.LabelTickerDuration.TabIndex = 14
        '
        'NumericUpDownTickerDuration
        '
        Me.NumericUpDownTickerDuration.Location = New System.Drawing.Point(230, 180)
        Me.NumericUpDownTickerDuration.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTickerDuration.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownTickerDuration.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NumericUpDownTickerDuration.Name = "NumericUpDownTickerDuration"
        Me.NumericUpDownTickerDuration.TabIndex = 15
        '
        'LabelTickerDirection
        '
        Me.LabelTickerDirection.AutoSize = True
        Me.LabelTickerDirection.Location = New System.Drawing.Point(27, 209)
        Me.LabelTickerDirection.Text = "Direction:"
        Me.LabelTickerDirection.Name = "LabelTickerDirection"
        Me.LabelTickerDirection.TabIndex = 16
        '
        'ComboBoxTickerDirection
        '
        Me.ComboBoxTickerDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxTickerDirection.FormattingEnabled = True
        Me.ComboBoxTickerDirection.Items.AddRange(New Object() {"To the left", "To the right"})
        Me.ComboBoxTickerDirection.Location = New System.Drawing.Point(230, 206)
        Me.ComboBoxTickerDirection.Size = New System.Drawing.Size(146, 21)
        Me.ComboBoxTickerDirection.Name = "ComboBoxTickerDirection"
        Me.ComboBoxTickerDirection.TabIndex = 17
        '
        'LabelTickerRepeatText
        '
        Me.LabelTickerRepeatText.AutoSize = True
        Me.LabelTickerRepeatText.Location = New System.Drawing.Point(27, 236)
        Me.LabelTickerRepeatText.Text = "Repeat the text (times):"
        Me.LabelTickerRepeatText.Name = "LabelTickerRepeatText"
        Me.LabelTickerRepeatText.TabIndex = 18
        '
        'NumericUpDownTickerRepeatText
        '
        Me.NumericUpDownTickerRepeatText.Location = New System.Drawing.Point(230, 234)
        Me.NumericUpDownTickerRepeatText.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumericUpDownTickerRepeatText.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownTickerRepeatText.Name = "NumericUpDownTickerRepeatText"
        Me.NumericUpDownTickerRepeatText.TabIndex = 19
        '
        'LabelTickerInitialLeft
        '
        Me.LabelTickerInitialLeft.AutoSize = True
        Me.LabelTickerInitialLeft.Location = New System.Drawing.Point(27, 263)
        Me.LabelTickerInitialLeft.Text = "Start position (points):"
        Me.LabelTickerInitialLeft.Name = "LabelTickerInitialLeft"
        Me.LabelTickerInitialLeft.TabIndex = 20
        '
        'NumericUpDownTickerInitialLeft
        '
        Me.NumericUpDownTickerInitialLeft.Location = New System.Drawing.Point(230, 261)
        Me.NumericUpDownTickerInitialLeft.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTickerInitialLeft.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.NumericUpDownTickerInitialLeft.Size = New System.Drawing.Size(70, 20)
        Me.NumericUpDownTickerInitialLeft.Name = "NumericUpDownTickerInitialLeft"
        Me.NumericUpDownTickerInitialLeft.TabIndex = 21
        '
        'Formatting1
        '
        Me.Formatting1.AutoSize = True
        Me.Formatting1.Location = New System.Drawing.Point(6, 6)
        Me.Formatting1.Size = New System.Drawing.Size(449, 273)
        Me.Formatting1.Name = "Formatting1"
        Me.Formatting1.TabIndex = 0
        '
        'Rules1
        '
        Me.Rules1.AutoSize = True
        Me.Rules1.Location = New System.Drawing.Point(3, 3)
        Me.Rules1.Size = New System.Drawing.Size(464, 372)
        Me.Rules1.Name = "Rules1"
        Me.Rules1.TabIndex = 0
        '
        'CheckBoxUseNotification
        '
        Me.CheckBoxUseNotification.AutoSize = True
        Me.CheckBoxUseNotification.Location = New System.Drawing.Point(9, 12)
        Me.CheckBoxUseNotification.Text = "Play a sound when the value changes:"
        Me.CheckBoxUseNotification.UseVisualStyleBackColor = True
        Me.CheckBoxUseNotification.Name = "CheckBoxUseNotification"
        Me.CheckBoxUseNotification.TabIndex = 0
        '
        'TextBoxNotificationSound
        '
        Me.TextBoxNotificationSound.Location = New System.Drawing.Point(27, 35)
        Me.TextBoxNotificationSound.Size = New System.Drawing.Size(330, 20)
        Me.TextBoxNotificationSound.Name = "TextBoxNotificationSound"
        Me.TextBoxNotificationSound.TabIndex = 1
        '
        'ButtonNotificationBrowse
        '
        Me.ButtonNotificationBrowse.Location = New System.Drawing.Point(363, 33)
        Me.ButtonNotificationBrowse.Size = New System.Drawing.Size(75, 23)
        Me.ButtonNotificationBrowse.Text = "Browse..."
        Me.ButtonNotificationBrowse.UseVisualStyleBackColor = True
        Me.ButtonNotificationBrowse.Name = "ButtonNotificationBrowse"
        Me.ButtonNotificationBrowse.TabIndex = 2
        '
        'CheckBoxUseTextToSpeech
        '
        Me.CheckBoxUseTextToSpeech.AutoSize = True
        Me.CheckBoxUseTextToSpeech.Location = New System.Drawing.Point(9, 70)
        Me.CheckBoxUseTextToSpeech.Text = "Speak when the value changes"
        Me.CheckBoxUseTextToSpeech.UseVisualStyleBackColor = True
        Me.CheckBoxUseTextToSpeech.Name = "CheckBoxUseTextToSpeech"
        Me.CheckBoxUseTextToSpeech.TabIndex = 3
        '
        'LabelVoiceName
        '
        Me.LabelVoiceName.AutoSize = True
        Me.LabelVoiceName.Location = New System.Drawing.Point(27, 98)
        Me.LabelVoiceName.Text = "Voice:"
        Me.LabelVoiceName.Name = "LabelVoiceName"
        Me.LabelVoiceName.TabIndex = 4
        '
        'ComboBoxVoiceName
        '
        Me.ComboBoxVoiceName.FormattingEnabled = True
        Me.ComboBoxVoiceName.Location = New System.Drawing.Point(130, 95)
        Me.ComboBoxVoiceName.Size = New System.Drawing.Size(308, 21)
        Me.ComboBoxVoiceName.Name = "ComboBoxVoiceName"
        Me.ComboBoxVoiceName.TabIndex = 5
        '
        'LabelVoiceText
        '
        Me.LabelVoiceText.AutoSize = True
        Me.LabelVoiceText.Location = New System.Drawing.Point(27, 125)
        Me.LabelVoiceText.Text = "Text to speak:"
        Me.LabelVoiceText.Name = "LabelVoiceText"
        Me.LabelVoiceText.TabIndex = 6
        '
        'TextBoxVoiceText
        '
        Me.TextBoxVoiceText.Location = New System.Drawing.Point(130, 122)
        Me.TextBoxVoiceText.Size = New System.Drawing.Size(308, 20)
        Me.TextBoxVoiceText.Name = "TextBoxVoiceText"
        Me.TextBoxVoiceText.TabIndex = 7
        '
        'CheckBoxVoiceSayValue
        '
        Me.CheckBoxVoiceSayValue.AutoSize = True
        Me.CheckBoxVoiceSayValue.Location = New System.Drawing.Point(130, 149)
        Me.CheckBoxVoiceSayValue.Text = "Speak the value"
        Me.CheckBoxVoiceSayValue.UseVisualStyleBackColor = True
        Me.CheckBoxVoiceSayValue.Name = "CheckBoxVoiceSayValue"
        Me.CheckBoxVoiceSayValue.TabIndex = 8
        '
        'LabelVoicePrefix
        '
        Me.LabelVoicePrefix.AutoSize = True
        Me.LabelVoicePrefix.Location = New System.Drawing.Point(27, 177)
        Me.LabelVoicePrefix.Text = "Before the value:"
        Me.LabelVoicePrefix.Name = "LabelVoicePrefix"
        Me.LabelVoicePrefix.TabIndex = 9
        '
        'TextBoxVoicePrefix
        '
        Me.TextBoxVoicePrefix.Location = New System.Drawing.Point(130, 174)
        Me.TextBoxVoicePrefix.Size = New System.Drawing.Size(308, 20)
        Me.TextBoxVoicePrefix.Name = "TextBoxVoicePrefix"
        Me.TextBoxVoicePrefix.TabIndex = 10
        '
        'LabelVoiceSuffix
        '
        Me.LabelVoiceSuffix.AutoSize = True
        Me.LabelVoiceSuffix.Location = New System.Drawing.Point(27, 204)
        Me.LabelVoiceSuffix.Text = "After the value:"
        Me.LabelVoiceSuffix.Name = "LabelVoiceSuffix"
        Me.LabelVoiceSuffix.TabIndex = 11
        '
        'TextBoxVoiceSuffix
        '
        Me.TextBoxVoiceSuffix.Location = New System.Drawing.Point(130, 201)
        Me.TextBoxVoiceSuffix.Size = New System.Drawing.Size(308, 20)
        Me.TextBoxVoiceSuffix.Name = "TextBoxVoiceSuffix"
        Me.TextBoxVoiceSuffix.TabIndex = 12
        '
        'CheckBoxUseVoiceQueueNumbers
        '
        Me.CheckBoxUseVoiceQueueNumbers.AutoSize = True
        Me.CheckBoxUseVoiceQueueNumbers.Location = New System.Drawing.Point(130, 228)
        Me.CheckBoxUseVoiceQueueNumbers.Text = "Speak queue numbers (the value is a number to call)"
        Me.CheckBoxUseVoiceQueueNumbers.UseVisualStyleBackColor = True
        Me.CheckBoxUseVoiceQueueNumbers.Name = "CheckBoxUseVoiceQueueNumbers"
        Me.CheckBoxUseVoiceQueueNumbers.TabIndex = 13
        '
        'OpenFileDialog1
        '
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(342, 421)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 1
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
        'ShapeTextbox
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(500, 460)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeTextbox"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Text box"
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownAlternateInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownLimitTextMaximumLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownDynamicFontSizeMinimumCharacters, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownDynamicFontSizeMaximumCharacters, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownDynamicFontSizeMinimumFont, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownDynamicFontSizeMaximumFont, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTickerDuration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTickerRepeatText, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTickerInitialLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabControl1.PerformLayout()
        Me.TabPageData.ResumeLayout(False)
        Me.TabPageData.PerformLayout()
        Me.TabPageText.ResumeLayout(False)
        Me.TabPageText.PerformLayout()
        Me.TabPageFormat.ResumeLayout(False)
        Me.TabPageFormat.PerformLayout()
        Me.TabPageRules.ResumeLayout(False)
        Me.TabPageRules.PerformLayout()
        Me.TabPageSound.ResumeLayout(False)
        Me.TabPageSound.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageData As System.Windows.Forms.TabPage
    Friend WithEvents TabPageText As System.Windows.Forms.TabPage
    Friend WithEvents TabPageFormat As System.Windows.Forms.TabPage
    Friend WithEvents TabPageRules As System.Windows.Forms.TabPage
    Friend WithEvents TabPageSound As System.Windows.Forms.TabPage
    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents LabelColumn As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumns As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRowNumber As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRowNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelPreviewCaption As System.Windows.Forms.Label
    Friend WithEvents LabelPreview As System.Windows.Forms.Label
    Friend WithEvents LabelNoRowText As System.Windows.Forms.Label
    Friend WithEvents TextBoxNoRowText As System.Windows.Forms.TextBox
    Friend WithEvents LabelEmptyText As System.Windows.Forms.Label
    Friend WithEvents TextBoxEmptyText As System.Windows.Forms.TextBox
    Friend WithEvents LabelPrefixText As System.Windows.Forms.Label
    Friend WithEvents TextBoxPrefixText As System.Windows.Forms.TextBox
    Friend WithEvents LabelSuffixText As System.Windows.Forms.Label
    Friend WithEvents TextBoxSuffixText As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxAlternate As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDownAlternateInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelAlternateIntervalUnits As System.Windows.Forms.Label
    Friend WithEvents CheckBoxLimitTextLength As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDownLimitTextMaximumLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelLimitTextMaximumLengthUnits As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAutoAdjustFontSize As System.Windows.Forms.CheckBox
    Friend WithEvents LabelDynamicFontSizeCharacters As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownDynamicFontSizeMinimumCharacters As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownDynamicFontSizeMaximumCharacters As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelDynamicFontSizeFont As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownDynamicFontSizeMinimumFont As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownDynamicFontSizeMaximumFont As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxIsTicker As System.Windows.Forms.CheckBox
    Friend WithEvents LabelTickerDuration As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTickerDuration As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelTickerDirection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxTickerDirection As System.Windows.Forms.ComboBox
    Friend WithEvents LabelTickerRepeatText As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTickerRepeatText As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelTickerInitialLeft As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTickerInitialLeft As System.Windows.Forms.NumericUpDown
    Friend WithEvents Formatting1 As DP2010.Formatting
    Friend WithEvents Rules1 As DP2010.Rules
    Friend WithEvents CheckBoxUseNotification As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxNotificationSound As System.Windows.Forms.TextBox
    Friend WithEvents ButtonNotificationBrowse As System.Windows.Forms.Button
    Friend WithEvents CheckBoxUseTextToSpeech As System.Windows.Forms.CheckBox
    Friend WithEvents LabelVoiceName As System.Windows.Forms.Label
    Friend WithEvents ComboBoxVoiceName As System.Windows.Forms.ComboBox
    Friend WithEvents LabelVoiceText As System.Windows.Forms.Label
    Friend WithEvents TextBoxVoiceText As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxVoiceSayValue As System.Windows.Forms.CheckBox
    Friend WithEvents LabelVoicePrefix As System.Windows.Forms.Label
    Friend WithEvents TextBoxVoicePrefix As System.Windows.Forms.TextBox
    Friend WithEvents LabelVoiceSuffix As System.Windows.Forms.Label
    Friend WithEvents TextBoxVoiceSuffix As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxUseVoiceQueueNumbers As System.Windows.Forms.CheckBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
