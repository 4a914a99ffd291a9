<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Rules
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
        Me.ListBoxRules = New System.Windows.Forms.CheckedListBox()
        Me.ButtonAdd = New System.Windows.Forms.Button()
        Me.ButtonRemove = New System.Windows.Forms.Button()
        Me.ButtonUp = New System.Windows.Forms.Button()
        Me.ButtonDown = New System.Windows.Forms.Button()
        Me.GroupBoxRule = New System.Windows.Forms.GroupBox()
        Me.LabelName = New System.Windows.Forms.Label()
        Me.TextBoxName = New System.Windows.Forms.TextBox()
        Me.CheckBoxOtherwise = New System.Windows.Forms.CheckBox()
        Me.LabelColumn = New System.Windows.Forms.Label()
        Me.ComboBoxColumn = New System.Windows.Forms.ComboBox()
        Me.ComboBoxComparison = New System.Windows.Forms.ComboBox()
        Me.TextBoxValue = New System.Windows.Forms.TextBox()
        Me.CheckBoxSetForeColor = New System.Windows.Forms.CheckBox()
        Me.ButtonForeColor = New System.Windows.Forms.Button()
        Me.CheckBoxSetBackColor = New System.Windows.Forms.CheckBox()
        Me.ButtonBackColor = New System.Windows.Forms.Button()
        Me.CheckBoxSetVisibility = New System.Windows.Forms.CheckBox()
        Me.CheckBoxVisible = New System.Windows.Forms.CheckBox()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.GroupBoxRule.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBoxRules
        '
        Me.ListBoxRules.FormattingEnabled = True
        Me.ListBoxRules.Location = New System.Drawing.Point(6, 6)
        Me.ListBoxRules.Size = New System.Drawing.Size(300, 124)
        Me.ListBoxRules.Name = "ListBoxRules"
        Me.ListBoxRules.TabIndex = 0
        '
        'ButtonAdd
        '
        Me.ButtonAdd.Location = New System.Drawing.Point(320, 6)
        Me.ButtonAdd.Size = New System.Drawing.Size(75, 23)
        Me.ButtonAdd.Text = "Add"
        Me.ButtonAdd.UseVisualStyleBackColor = True
        Me.ButtonAdd.Name = "ButtonAdd"
        Me.ButtonAdd.TabIndex = 1
        '
        'ButtonRemove
        '
        Me.ButtonRemove.Location = New System.Drawing.Point(320, 35)
        Me.ButtonRemove.Size = New System.Drawing.Size(75, 23)
        Me.ButtonRemove.Text = "Remove"
        Me.ButtonRemove.UseVisualStyleBackColor = True
        Me.ButtonRemove.Name = "ButtonRemove"
        Me.ButtonRemove.TabIndex = 2
        '
        'ButtonUp
        '
        Me.ButtonUp.Location = New System.Drawing.Point(320, 64)
        Me.ButtonUp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonUp.Text = "Up"
        Me.ButtonUp.UseVisualStyleBackColor = True
        Me.ButtonUp.Name = "ButtonUp"
        Me.ButtonUp.TabIndex = 3
        '
        'ButtonDown
        '
        Me.ButtonDown.Location = New System.Drawing.Point(320, 93)
        Me.ButtonDown.Size = New System.Drawing.Size(75, 23)
        Me.ButtonDown.Text = "Down"
        Me.ButtonDown.UseVisualStyleBackColor = True
        Me.ButtonDown.Name = "ButtonDown"
        Me.ButtonDown.TabIndex = 4
        '
        'GroupBoxRule
        '
        Me.GroupBoxRule.Controls.Add(Me.LabelName)
        Me.GroupBoxRule.Controls.Add(Me.TextBoxName)
        Me.GroupBoxRule.Controls.Add(Me.CheckBoxOtherwise)
        Me.GroupBoxRule.Controls.Add(Me.LabelColumn)
        Me.GroupBoxRule.Controls.Add(Me.ComboBoxColumn)
        Me.GroupBoxRule.Controls.Add(Me.ComboBoxComparison)
        Me.GroupBoxRule.Controls.Add(Me.TextBoxValue)
        Me.GroupBoxRule.Controls.Add(Me.CheckBoxSetForeColor)
        Me.GroupBoxRule.Controls.Add(Me.ButtonForeColor)
        Me.GroupBoxRule.Controls.Add(Me.CheckBoxSetBackColor)
        Me.GroupBoxRule.Controls.Add(Me.ButtonBackColor)
        Me.GroupBoxRule.Controls.Add(Me.CheckBoxSetVisibility)
        Me.GroupBoxRule.Controls.Add(Me.CheckBoxVisible)
        Me.GroupBoxRule.Location = New System.Drawing.Point(6, 140)
        Me.GroupBoxRule.Size = New System.Drawing.Size(452, 235)
        Me.GroupBoxRule.TabStop = False
        Me.GroupBoxRule.Text = "Rule"
        Me.GroupBoxRule.Name = "GroupBoxRule"
        Me.GroupBoxRule.TabIndex = 5
        '
        'LabelName
        '
        Me.LabelName.AutoSize = True
        Me.LabelName.Location = New System.Drawing.Point(6, 22)
        Me.LabelName.Text = "Name:"
        Me.LabelName.Name = "LabelName"
        Me.LabelName.TabIndex = 0
        '
        'TextBoxName
        '
        Me.TextBoxName.Location = New System.Drawing.Point(100, 19)
        Me.TextBoxName.Size = New System.Drawing.Size(340, 20)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.TabIndex = 1
        '
        'CheckBoxOtherwise
        '
        Me.CheckBoxOtherwise.AutoSize = True
        Me.CheckBoxOtherwise.Location = New System.Drawing.Point(9, 46)
        Me.CheckBoxOtherwise.Text = "Applies when no earlier rule applies (otherwise)"
        Me.CheckBoxOtherwise.UseVisualStyleBackColor = True
        Me.CheckBoxOtherwise.Name = "CheckBoxOtherwise"
        Me.CheckBoxOtherwise.TabIndex = 2
        '
        'LabelColumn
        '
        Me.LabelColumn.AutoSize = True
        Me.LabelColumn.Location = New System.Drawing.Point(6, 73)
        Me.LabelColumn.Text = "When column"
        Me.LabelColumn.Name = "LabelColumn"
        Me.LabelColumn.TabIndex = 3
        '
        'ComboBoxColumn
        '
        Me.ComboBoxColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumn.FormattingEnabled = True
        Me.ComboBoxColumn.Location = New System.Drawing.Point(100, 70)
        Me.ComboBoxColumn.Size = New System.Drawing.Size(340, 21)
        Me.ComboBoxColumn.Name = "ComboBoxColumn"
        Me.ComboBoxColumn.TabIndex = 4
        '
        'ComboBoxComparison
        '
        Me.ComboBoxComparison.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxComparison.FormattingEnabled = True
        Me.ComboBoxComparison.Items.AddRange(New Object() {"equals", "is less than", "is greater than", "is less than or equal to", "is greater than or equal to", "is empty"})
        Me.ComboBoxComparison.Location = New System.Drawing.Point(100, 97)
        Me.ComboBoxComparison.Size = New System.Drawing.Size(150, 21)
        Me.ComboBoxComparison.Name = "ComboBoxComparison"
        Me.ComboBoxComparison.TabIndex = 5
        '
        'TextBoxValue
        '
        Me.TextBoxValue.Location = New System.Drawing.Point(260, 97)
        Me.TextBoxValue.Size = New System.Drawing.Size(180, 20)
        Me.TextBoxValue.Name = "TextBoxValue"
        Me.TextBoxValue.TabIndex = 6
        '
        'CheckBoxSetForeColor
        '
        Me.CheckBoxSetForeColor.AutoSize = True
        Me.CheckBoxSetForeColor.Location = New System.Drawing.Point(9, 130)
        Me.CheckBoxSetForeColor.Text = "Text color"
        Me.CheckBoxSetForeColor.UseVisualStyleBackColor = True
        Me.CheckBoxSetForeColor.Name = "CheckBoxSetForeColor"
        Me.CheckBoxSetForeColor.TabIndex = 7
        '
        'ButtonForeColor
        '
        Me.ButtonForeColor.Location = New System.Drawing.Point(150, 126)
        Me.ButtonForeColor.Size = New System.Drawing.Size(40, 23)
        Me.ButtonForeColor.Text = ""
        Me.ButtonForeColor.UseVisualStyleBackColor = True
        Me.ButtonForeColor.Name = "ButtonForeColor"
        Me.ButtonForeColor.TabIndex = 8
        '
        'CheckBoxSetBackColor
        '
        Me.CheckBoxSetBackColor.AutoSize = True
        Me.CheckBoxSetBackColor.Location = New System.Drawing.Point(9, 160)
        Me.CheckBoxSetBackColor.Text = "Fill color"
        Me.CheckBoxSetBackColor.UseVisualStyleBackColor = True
        Me.CheckBoxSetBackColor.Name = "CheckBoxSetBackColor"
        Me.CheckBoxSetBackColor.TabIndex = 9
        '
        'ButtonBackColor
        '
        Me.ButtonBackColor.Location = New System.Drawing.Point(150, 156)
        Me.ButtonBackColor.Size = New System.Drawing.Size(40, 23)
        Me.ButtonBackColor.Text = ""
        Me.ButtonBackColor.UseVisualStyleBackColor = True
        Me.ButtonBackColor.Name = "ButtonBackColor"
        Me.ButtonBackColor.TabIndex = 10
        '
        'CheckBoxSetVisibility
        '
        Me.CheckBoxSetVisibility.AutoSize = True
        Me.CheckBoxSetVisibility.Location = New System.Drawing.Point(9, 190)
        Me.CheckBoxSetVisibility.Text = "Visibility"
        Me.CheckBoxSetVisibility.UseVisualStyleBackColor = True
        Me.CheckBoxSetVisibility.Name = "CheckBoxSetVisibility"
        Me.CheckBoxSetVisibility.TabIndex = 11
        '
        'CheckBoxVisible
        '
        Me.CheckBoxVisible.AutoSize = True
        Me.CheckBoxVisible.Location = New System.Drawing.Point(150, 190)
        Me.CheckBoxVisible.Text = "Visible"
        Me.CheckBoxVisible.UseVisualStyleBackColor = True
        Me.CheckBoxVisible.Name = "CheckBoxVisible"
        Me.CheckBoxVisible.TabIndex = 12
        '
        'ColorDialog1
        '
        '
        'Rules
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Size = New System.Drawing.Size(464, 385)
        Me.Controls.Add(Me.ListBoxRules)
        Me.Controls.Add(Me.ButtonAdd)
        Me.Controls.Add(Me.ButtonRemove)
        Me.Controls.Add(Me.ButtonUp)
        Me.Controls.Add(Me.ButtonDown)
        Me.Controls.Add(Me.GroupBoxRule)
        Me.Name = "Rules"
        Me.GroupBoxRule.ResumeLayout(False)
        Me.GroupBoxRule.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ListBoxRules As System.Windows.Forms.CheckedListBox
    Friend WithEvents ButtonAdd As System.Windows.Forms.Button
    Friend WithEvents ButtonRemove As System.Windows.Forms.Button
    Friend WithEvents ButtonUp As System.Windows.Forms.Button
    Friend WithEvents ButtonDown As System.Windows.Forms.Button
    Friend WithEvents GroupBoxRule As System.Windows.Forms.GroupBox
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxOtherwise As System.Windows.Forms.CheckBox
    Friend WithEvents LabelColumn As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumn As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxComparison As System.Windows.Forms.ComboBox
    Friend WithEvents TextBoxValue As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxSetForeColor As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonForeColor As System.Windows.Forms.Button
    Friend WithEvents CheckBoxSetBackColor As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonBackColor As System.Windows.Forms.Button
    Friend WithEvents CheckBoxSetVisibility As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxVisible As System.Windows.Forms.CheckBox
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog

End Class
