<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Formatting
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.LabelType = New System.Windows.Forms.Label()
        Me.ListBoxType = New System.Windows.Forms.ListBox()
        Me.GroupBoxSample = New System.Windows.Forms.GroupBox()
        Me.LabelSample = New System.Windows.Forms.Label()
        Me.LabelDecimalPlaces = New System.Windows.Forms.Label()
        Me.NumericUpDownDecimalPlaces = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxUse1000Separator = New System.Windows.Forms.CheckBox()
        Me.CheckBoxUseParenthesis = New System.Windows.Forms.CheckBox()
        Me.LabelSymbol = New System.Windows.Forms.Label()
        Me.ComboBoxSymbol = New System.Windows.Forms.ComboBox()
        Me.LabelDateTimeFormat = New System.Windows.Forms.Label()
        Me.ListBoxDateTimeFormat = New System.Windows.Forms.ListBox()
        Me.LabelCustomFormat = New System.Windows.Forms.Label()
        Me.TextBoxCustomFormat = New System.Windows.Forms.TextBox()
        Me.GroupBoxSample.SuspendLayout()
        CType(Me.NumericUpDownDecimalPlaces, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelType
        '
        Me.LabelType.AutoSize = True
        Me.LabelType.Location = New System.Drawing.Point(3, 3)
        Me.LabelType.Text = "Category:"
        Me.LabelType.Name = "LabelType"
        Me.LabelType.TabIndex = 0
        '
        'ListBoxType
        '
        Me.ListBoxType.FormattingEnabled = True
        Me.ListBoxType.Location = New System.Drawing.Point(6, 21)
        Me.ListBoxType.Size = New System.Drawing.Size(120, 108)
        Me.ListBoxType.Name = "ListBoxType"
        Me.ListBoxType.TabIndex = 1
        '
        'GroupBoxSample
        '
        Me.GroupBoxSample.Controls.Add(Me.LabelSample)
        Me.GroupBoxSample.Location = New System.Drawing.Point(140, 3)
        Me.GroupBoxSample.Size = New System.Drawing.Size(300, 45)
        Me.GroupBoxSample.TabStop = False
        Me.GroupBoxSample.Text = "Sample"
        Me.GroupBoxSample.Name = "GroupBoxSample"
        Me.GroupBoxSample.TabIndex = 2
        '
        'LabelSample
        '
        Me.LabelSample.AutoSize = True
        Me.LabelSample.Location = New System.Drawing.Point(6, 20)
        Me.LabelSample.Text = ""
        Me.LabelSample.Name = "LabelSample"
        Me.LabelSample.TabIndex = 0
        '
        'LabelDecimalPlaces
        '
        Me.LabelDecimalPlaces.AutoSize = True
        Me.LabelDecimalPlaces.Location = New System.Drawing.Point(140, 62)
        Me.LabelDecimalPlaces.Text = "Decimal places:"
        Me.LabelDecimalPlaces.Name = "LabelDecimalPlaces"
        Me.LabelDecimalPlaces.TabIndex = 3
        '
        'NumericUpDownDecimalPlaces
        '
        Me.NumericUpDownDecimalPlaces.Location = New System.Drawing.Point(260, 60)
        Me.NumericUpDownDecimalPlaces.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.NumericUpDownDecimalPlaces.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownDecimalPlaces.Name = "NumericUpDownDecimalPlaces"
        Me.NumericUpDownDecimalPlaces.TabIndex = 4
        '
        'CheckBoxUse1000Separator
        '
        Me.CheckBoxUse1000Separator.AutoSize = True
        Me.CheckBoxUse1000Separator.Location = New System.Drawing.Point(143, 88)
        Me.CheckBoxUse1000Separator.Text = "Use 1000 separator"
        Me.CheckBoxUse1000Separator.UseVisualStyleBackColor = True
        Me.CheckBoxUse1000Separator.Name = "CheckBoxUse1000Separator"
        Me.CheckBoxUse1000Separator.TabIndex = 5
        '
        'CheckBoxUseParenthesis
        '
        Me.CheckBoxUseParenthesis.AutoSize = True
        Me.CheckBoxUseParenthesis.Location = New System.Drawing.Point(143, 111)
        Me.CheckBoxUseParenthesis.Text = "Negative numbers in parentheses"
        Me.CheckBoxUseParenthesis.UseVisualStyleBackColor = True
        Me.CheckBoxUseParenthesis.Name = "CheckBoxUseParenthesis"
        Me.CheckBoxUseParenthesis.TabIndex = 6
        '
        'LabelSymbol
        '
        Me.LabelSymbol.AutoSize = True
        Me.LabelSymbol.Location = New System.Drawing.Point(140, 140)
        Me.LabelSymbol.Text = "Symbol:"
        Me.LabelSymbol.Name = "LabelSymbol"
        Me.LabelSymbol.TabIndex = 7
        '
        'ComboBoxSymbol
        '
        Me.ComboBoxSymbol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSymbol.FormattingEnabled = True
        Me.ComboBoxSymbol.Location = New System.Drawing.Point(200, 137)
        Me.ComboBoxSymbol.Size = New System.Drawing.Size(240, 21)
        Me.ComboBoxSymbol.Name = "ComboBoxSymbol"
        Me.ComboBoxSymbol.TabIndex = 8
        '
        'LabelDateTimeFormat
        '
        Me.LabelDateTimeFormat.AutoSize = True
        Me.LabelDateTimeFormat.Location = New System.Drawing.Point(140, 62)
        Me.LabelDateTimeFormat.Text = "Type:"
        Me.LabelDateTimeFormat.Name = "LabelDateTimeFormat"
        Me.LabelDateTimeFormat.TabIndex = 9
        '
        'ListBoxDateTimeFormat
        '
        Me.ListBoxDateTimeFormat.FormattingEnabled = True
        Me.ListBoxDateTimeFormat.Location = New System.Drawing.Point(143, 80)
        Me.ListBoxDateTimeFormat.Size = New System.Drawing.Size(297, 134)
        Me.ListBoxDateTimeFormat.Name = "ListBoxDateTimeFormat"
        Me.ListBoxDateTimeFormat.TabIndex = 10
        '
        'LabelCustomFormat
        '
        Me.LabelCustomFormat.AutoSize = True
        Me.LabelCustomFormat.Location = New System.Drawing.Point(140, 62)
        Me.LabelCustomFormat.Text = "Format:"
        Me.LabelCustomFormat.Name = "LabelCustomFormat"
        Me.LabelCustomFormat.TabIndex = 11
        '
        'TextBoxCustomFormat
        '
        Me.TextBoxCustomFormat.Location = New System.Drawing.Point(200, 60)
        Me.TextBoxCustomFormat.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxCustomFormat.Name = "TextBoxCustomFormat"
        Me.TextBoxCustomFormat.TabIndex = 12
        '
        'Formatting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(449, 273)
        Me.Controls.Add(Me.LabelType)
        Me.Controls.Add(Me.ListBoxType)
        Me.Controls.Add(Me.GroupBoxSample)
        Me.Controls.Add(Me.LabelDecimalPlaces)
        Me.Controls.Add(Me.NumericUpDownDecimalPlaces)
        Me.Controls.Add(Me.CheckBoxUse1000Separator)
        Me.Controls.Add(Me.CheckBoxUseParenthesis)
        Me.Controls.Add(Me.LabelSymbol)
        Me.Controls.Add(Me.ComboBoxSymbol)
        Me.Controls.Add(Me.LabelDateTimeFormat)
        Me.Controls.Add(Me.ListBoxDateTimeFormat)
        Me.Controls.Add(Me.LabelCustomFormat)
        Me.Controls.Add(Me.TextBoxCustomFormat)
        Me.Name = "Formatting"
        CType(Me.NumericUpDownDecimalPlaces, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSample.ResumeLayout(False)
        Me.GroupBoxSample.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents ListBoxType As System.Windows.Forms.ListBox
    Friend WithEvents GroupBoxSample As System.Windows.Forms.GroupBox
    Friend WithEvents LabelSample As System.Windows.Forms.Label
    Friend WithEvents LabelDecimalPlaces As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownDecimalPlaces As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxUse1000Separator As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxUseParenthesis As System.Windows.Forms.CheckBox
    Friend WithEvents LabelSymbol As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSymbol As System.Windows.Forms.ComboBox
    Friend WithEvents LabelDateTimeFormat As System.Windows.Forms.Label
    Friend WithEvents ListBoxDateTimeFormat As System.Windows.Forms.ListBox
    Friend WithEvents LabelCustomFormat As System.Windows.Forms.Label
    Friend WithEvents TextBoxCustomFormat As System.Windows.Forms.TextBox

End Class
