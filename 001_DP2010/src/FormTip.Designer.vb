<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTip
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormTip))
        Me.OK_Button = New System.Windows.Forms.Button
        Me.LabelTip = New System.Windows.Forms.Label
        Me.CheckBoxDoNotShowAnymore = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(513, 84)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 2
        Me.OK_Button.Text = "OK"
        '
        'LabelTip
        '
        Me.LabelTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelTip.Location = New System.Drawing.Point(13, 13)
        Me.LabelTip.MaximumSize = New System.Drawing.Size(560, 600)
        Me.LabelTip.MinimumSize = New System.Drawing.Size(560, 50)
        Me.LabelTip.Name = "LabelTip"
        Me.LabelTip.Size = New System.Drawing.Size(560, 50)
        Me.LabelTip.TabIndex = 0
        Me.LabelTip.Text = "Not set"
        '
        'CheckBoxDoNotShowAnymore
        '
        Me.CheckBoxDoNotShowAnymore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBoxDoNotShowAnymore.AutoSize = True
        Me.CheckBoxDoNotShowAnymore.Location = New System.Drawing.Point(16, 88)
        Me.CheckBoxDoNotShowAnymore.Name = "CheckBoxDoNotShowAnymore"
        Me.CheckBoxDoNotShowAnymore.Size = New System.Drawing.Size(186, 17)
        Me.CheckBoxDoNotShowAnymore.TabIndex = 1
        Me.CheckBoxDoNotShowAnymore.Text = "Do not show this tip here anymore"
        Me.CheckBoxDoNotShowAnymore.UseVisualStyleBackColor = True
        '
        'FormTip
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.PowderBlue
        Me.ClientSize = New System.Drawing.Size(591, 122)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.CheckBoxDoNotShowAnymore)
        Me.Controls.Add(Me.LabelTip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTip"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Tip"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents LabelTip As System.Windows.Forms.Label
    Friend WithEvents CheckBoxDoNotShowAnymore As System.Windows.Forms.CheckBox
End Class
