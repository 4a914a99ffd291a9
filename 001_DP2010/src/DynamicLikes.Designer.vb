<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicLikes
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DynamicLikes))
        Me.LabelFacebookURL = New System.Windows.Forms.Label()
        Me.TextBoxFacebookURL = New System.Windows.Forms.TextBox()
        Me.LabelFacebookID = New System.Windows.Forms.Label()
        Me.TextBoxFacebookID = New System.Windows.Forms.TextBox()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.ButtonFind = New System.Windows.Forms.Button()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelFacebookURL
        '
        Me.LabelFacebookURL.AutoSize = True
        Me.LabelFacebookURL.Location = New System.Drawing.Point(12, 18)
        Me.LabelFacebookURL.Text = "Page:"
        Me.LabelFacebookURL.Name = "LabelFacebookURL"
        Me.LabelFacebookURL.TabIndex = 0
        '
        'TextBoxFacebookURL
        '
        Me.TextBoxFacebookURL.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxFacebookURL.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxFacebookURL.Name = "TextBoxFacebookURL"
        Me.TextBoxFacebookURL.TabIndex = 1
        '
        'LabelFacebookID
        '
        Me.LabelFacebookID.AutoSize = True
        Me.LabelFacebookID.Location = New System.Drawing.Point(12, 45)
        Me.LabelFacebookID.Text = "Page id:"
        Me.LabelFacebookID.Name = "LabelFacebookID"
        Me.LabelFacebookID.TabIndex = 2
        '
        'TextBoxFacebookID
        '
        Me.TextBoxFacebookID.Location = New System.Drawing.Point(150, 42)
        Me.TextBoxFacebookID.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxFacebookID.Name = "TextBoxFacebookID"
        Me.TextBoxFacebookID.TabIndex = 3
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(12, 72)
        Me.LabelRefreshRate.Text = "Refresh every:"
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.TabIndex = 4
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(150, 69)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.TabIndex = 5
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(236, 72)
        Me.LabelRefreshRateUnits.Text = "seconds"
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.TabIndex = 6
        '
        'ButtonFind
        '
        Me.ButtonFind.Location = New System.Drawing.Point(12, 112)
        Me.ButtonFind.Size = New System.Drawing.Size(90, 23)
        Me.ButtonFind.Text = "Find..."
        Me.ButtonFind.UseVisualStyleBackColor = True
        Me.ButtonFind.Name = "ButtonFind"
        Me.ButtonFind.TabIndex = 7
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Location = New System.Drawing.Point(108, 112)
        Me.ButtonAdvanced.Size = New System.Drawing.Size(90, 23)
        Me.ButtonAdvanced.Text = "Advanced..."
        Me.ButtonAdvanced.UseVisualStyleBackColor = True
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.TabIndex = 8
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 112)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 9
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
        'DynamicLikes
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 151)
        Me.Controls.Add(Me.LabelFacebookURL)
        Me.Controls.Add(Me.TextBoxFacebookURL)
        Me.Controls.Add(Me.LabelFacebookID)
        Me.Controls.Add(Me.TextBoxFacebookID)
        Me.Controls.Add(Me.LabelRefreshRate)
        Me.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.Controls.Add(Me.LabelRefreshRateUnits)
        Me.Controls.Add(Me.ButtonFind)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DynamicLikes"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Facebook page"
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFacebookURL As System.Windows.Forms.Label
    Friend WithEvents TextBoxFacebookURL As System.Windows.Forms.TextBox
    Friend WithEvents LabelFacebookID As System.Windows.Forms.Label
    Friend WithEvents TextBoxFacebookID As System.Windows.Forms.TextBox
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonFind As System.Windows.Forms.Button
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
