<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(About))
        Me.PictureBoxProductIcon = New System.Windows.Forms.PictureBox()
        Me.LabelProgramName = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.LabelCompany = New System.Windows.Forms.Label()
        Me.LabelLicense = New System.Windows.Forms.Label()
        Me.LabelLogFolder = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        CType(Me.PictureBoxProductIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBoxProductIcon
        '
        Me.PictureBoxProductIcon.Location = New System.Drawing.Point(15, 15)
        Me.PictureBoxProductIcon.Size = New System.Drawing.Size(32, 32)
        Me.PictureBoxProductIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxProductIcon.TabStop = False
        Me.PictureBoxProductIcon.Name = "PictureBoxProductIcon"
        Me.PictureBoxProductIcon.TabIndex = 0
        '
        'LabelProgramName
        '
        Me.LabelProgramName.AutoSize = True
        Me.LabelProgramName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelProgramName.Location = New System.Drawing.Point(60, 15)
        Me.LabelProgramName.Text = "Program"
        Me.LabelProgramName.Name = "LabelProgramName"
        Me.LabelProgramName.TabIndex = 1
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Location = New System.Drawing.Point(62, 45)
        Me.LabelVersion.Text = "Version"
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.TabIndex = 2
        '
        'LabelCompany
        '
        Me.LabelCompany.AutoSize = True
        Me.LabelCompany.Location = New System.Drawing.Point(62, 67)
        Me.LabelCompany.Text = "Company"
        Me.LabelCompany.Name = "LabelCompany"
        Me.LabelCompany.TabIndex = 3
        '
        'LabelLicense
        '
        Me.LabelLicense.AutoSize = True
        Me.LabelLicense.Location = New System.Drawing.Point(62, 100)
        Me.LabelLicense.Text = "License"
        Me.LabelLicense.Name = "LabelLicense"
        Me.LabelLicense.TabIndex = 4
        '
        'LabelLogFolder
        '
        Me.LabelLogFolder.AutoSize = True
        Me.LabelLogFolder.Location = New System.Drawing.Point(62, 122)
        Me.LabelLogFolder.Text = "Log folder"
        Me.LabelLogFolder.Name = "LabelLogFolder"
        Me.LabelLogFolder.TabIndex = 5
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(293, 175)
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = True
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.TabIndex = 6
        '
        'About
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.OK_Button
        Me.ClientSize = New System.Drawing.Size(380, 210)
        Me.Controls.Add(Me.PictureBoxProductIcon)
        Me.Controls.Add(Me.LabelProgramName)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.LabelCompany)
        Me.Controls.Add(Me.LabelLicense)
        Me.Controls.Add(Me.LabelLogFolder)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        CType(Me.PictureBoxProductIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBoxProductIcon As System.Windows.Forms.PictureBox
    Friend WithEvents LabelProgramName As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents LabelCompany As System.Windows.Forms.Label
    Friend WithEvents LabelLicense As System.Windows.Forms.Label
    Friend WithEvents LabelLogFolder As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button

End Class
