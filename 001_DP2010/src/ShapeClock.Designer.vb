<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeClock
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeClock))
        Me.LabelFormat = New System.Windows.Forms.Label()
        Me.ListBoxFormat = New System.Windows.Forms.ListBox()
        Me.LabelCustomFormat = New System.Windows.Forms.Label()
        Me.TextBoxCustomFormat = New System.Windows.Forms.TextBox()
        Me.CheckBoxConvertToTimeZone = New System.Windows.Forms.CheckBox()
        Me.ComboBoxTimeZone = New System.Windows.Forms.ComboBox()
        Me.LabelPreviewCaption = New System.Windows.Forms.Label()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelFormat
        '
        Me.LabelFormat.AutoSize = True
        Me.LabelFormat.Location = New System.Drawing.Point(12, 15)
        Me.LabelFormat.Text = "Show the time as:"
        Me.LabelFormat.Name = "LabelFormat"
        Me.LabelFormat.TabIndex = 0
        '
        'ListBoxFormat
        '
        Me.ListBoxFormat.FormattingEnabled = True
        Me.ListBoxFormat.Location = New System.Drawing.Point(15, 33)
        Me.ListBoxFormat.Size = New System.Drawing.Size(390, 108)
        Me.ListBoxFormat.Name = "ListBoxFormat"
        Me.ListBoxFormat.TabIndex = 1
        '
        'LabelCustomFormat
        '
        Me.LabelCustomFormat.AutoSize = True
        Me.LabelCustomFormat.Location = New System.Drawing.Point(12, 153)
        Me.LabelCustomFormat.Text = "Custom format:"
        Me.LabelCustomFormat.Name = "LabelCustomFormat"
        Me.LabelCustomFormat.TabIndex = 2
        '
        'TextBoxCustomFormat
        '
        Me.TextBoxCustomFormat.Location = New System.Drawing.Point(120, 150)
        Me.TextBoxCustomFormat.Size = New System.Drawing.Size(285, 20)
        Me.TextBoxCustomFormat.Name = "TextBoxCustomFormat"
        Me.TextBoxCustomFormat.TabIndex = 3
        '
        'CheckBoxConvertToTimeZone
        '
        Me.CheckBoxConvertToTimeZone.AutoSize = True
        Me.CheckBoxConvertToTimeZone.Location = New System.Drawing.Point(15, 180)
        Me.CheckBoxConvertToTimeZone.Text = "In the time zone"
        Me.CheckBoxConvertToTimeZone.UseVisualStyleBackColor = True
        Me.CheckBoxConvertToTimeZone.Name = "CheckBoxConvertToTimeZone"
        Me.CheckBoxConvertToTimeZone.TabIndex = 4
        '
        'ComboBoxTimeZone
        '
        Me.ComboBoxTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxTimeZone.FormattingEnabled = True
        Me.ComboBoxTimeZone.Location = New System.Drawing.Point(120, 178)
        Me.ComboBoxTimeZone.Size = New System.Drawing.Size(285, 21)
        Me.ComboBoxTimeZone.Name = "ComboBoxTimeZone"
        Me.ComboBoxTimeZone.TabIndex = 5
        '
        'LabelPreviewCaption
        '
        Me.LabelPreviewCaption.AutoSize = True
        Me.LabelPreviewCaption.Location = New System.Drawing.Point(12, 213)
        Me.LabelPreviewCaption.Text = "Preview:"
        Me.LabelPreviewCaption.Name = "LabelPreviewCaption"
        Me.LabelPreviewCaption.TabIndex = 6
        '
        'LabelPreview
        '
        Me.LabelPreview.AutoEllipsis = True
        Me.LabelPreview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LabelPreview.Location = New System.Drawing.Point(120, 211)
        Me.LabelPreview.Size = New System.Drawing.Size(285, 20)
        Me.LabelPreview.Name = "LabelPreview"
        Me.LabelPreview.TabIndex = 7
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(262, 261)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 8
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
        'ShapeClock
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(420, 300)
        Me.Controls.Add(Me.LabelFormat)
        Me.Controls.Add(Me.ListBoxFormat)
        Me.Controls.Add(Me.LabelCustomFormat)
        Me.Controls.Add(Me.TextBoxCustomFormat)
        Me.Controls.Add(Me.CheckBoxConvertToTimeZone)
        Me.Controls.Add(Me.ComboBoxTimeZone)
        Me.Controls.Add(Me.LabelPreviewCaption)
        Me.Controls.Add(Me.LabelPreview)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeClock"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Clock"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFormat As System.Windows.Forms.Label
    Friend WithEvents ListBoxFormat As System.Windows.Forms.ListBox
    Friend WithEvents LabelCustomFormat As System.Windows.Forms.Label
    Friend WithEvents TextBoxCustomFormat As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxConvertToTimeZone As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxTimeZone As System.Windows.Forms.ComboBox
    Friend WithEvents LabelPreviewCaption As System.Windows.Forms.Label
    Friend WithEvents LabelPreview As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
