<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SlideProperties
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SlideProperties))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.RadioButtonAlwaysShow = New System.Windows.Forms.RadioButton()
        Me.RadioButtonHideOption = New System.Windows.Forms.RadioButton()
        Me.RadioButtonShowOption = New System.Windows.Forms.RadioButton()
        Me.ComboBoxShowConnectionObjects = New System.Windows.Forms.ComboBox()
        Me.LabelShowFromThisConnection = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ComboBoxConnectionObjects = New System.Windows.Forms.ComboBox()
        Me.RadioButtonFromThisConnection = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFromAllConnections = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(377, 166)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 8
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
        'RadioButtonAlwaysShow
        '
        Me.RadioButtonAlwaysShow.AutoSize = True
        Me.RadioButtonAlwaysShow.Checked = True
        Me.RadioButtonAlwaysShow.Location = New System.Drawing.Point(14, 13)
        Me.RadioButtonAlwaysShow.Name = "RadioButtonAlwaysShow"
        Me.RadioButtonAlwaysShow.Size = New System.Drawing.Size(182, 17)
        Me.RadioButtonAlwaysShow.TabIndex = 0
        Me.RadioButtonAlwaysShow.TabStop = True
        Me.RadioButtonAlwaysShow.Text = "Always include slide in slide show"
        Me.RadioButtonAlwaysShow.UseVisualStyleBackColor = True
        '
        'RadioButtonHideOption
        '
        Me.RadioButtonHideOption.AutoSize = True
        Me.RadioButtonHideOption.Location = New System.Drawing.Point(14, 36)
        Me.RadioButtonHideOption.Name = "RadioButtonHideOption"
        Me.RadioButtonHideOption.Size = New System.Drawing.Size(195, 17)
        Me.RadioButtonHideOption.TabIndex = 1
        Me.RadioButtonHideOption.Text = "Hide this slide when there is no data"
        Me.RadioButtonHideOption.UseVisualStyleBackColor = True
        '
        'RadioButtonShowOption
        '
        Me.RadioButtonShowOption.AutoSize = True
        Me.RadioButtonShowOption.Location = New System.Drawing.Point(14, 108)
        Me.RadioButtonShowOption.Name = "RadioButtonShowOption"
        Me.RadioButtonShowOption.Size = New System.Drawing.Size(203, 17)
        Me.RadioButtonShowOption.TabIndex = 5
        Me.RadioButtonShowOption.Text = "Show this slide when there is no data "
        Me.RadioButtonShowOption.UseVisualStyleBackColor = True
        '
        'ComboBoxShowConnectionObjects
        '
        Me.ComboBoxShowConnectionObjects.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxShowConnectionObjects.Enabled = False
        Me.ComboBoxShowConnectionObjects.FormattingEnabled = True
        Me.ComboBoxShowConnectionObjects.Location = New System.Drawing.Point(190, 131)
        Me.ComboBoxShowConnectionObjects.Name = "ComboBoxShowConnectionObjects"
        Me.ComboBoxShowConnectionObjects.Size = New System.Drawing.Size(331, 21)
        Me.ComboBoxShowConnectionObjects.TabIndex = 7
        '
        'LabelShowFromThisConnection
        '
        Me.LabelShowFromThisConnection.AutoSize = True
        Me.LabelShowFromThisConnection.Location = New System.Drawing.Point(29, 134)
        Me.LabelShowFromThisConnection.Name = "LabelShowFromThisConnection"
        Me.LabelShowFromThisConnection.Size = New System.Drawing.Size(105, 13)
        Me.LabelShowFromThisConnection.TabIndex = 6
        Me.LabelShowFromThisConnection.Text = "from this connection:"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ComboBoxConnectionObjects)
        Me.Panel1.Controls.Add(Me.RadioButtonFromThisConnection)
        Me.Panel1.Controls.Add(Me.RadioButtonFromAllConnections)
        Me.Panel1.Location = New System.Drawing.Point(26, 56)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(505, 50)
        Me.Panel1.TabIndex = 9
        '
        'ComboBoxConnectionObjects
        '
        Me.ComboBoxConnectionObjects.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxConnectionObjects.Enabled = False
        Me.ComboBoxConnectionObjects.FormattingEnabled = True
        Me.ComboBoxConnectionObjects.Location = New System.Drawing.Point(161, 25)
        Me.ComboBoxConnectionObjects.Name = "ComboBoxConnectionObjects"
        Me.ComboBoxConnectionObjects.Size = New System.Drawing.Size(331, 21)
        Me.ComboBoxConnectionObjects.TabIndex = 7
        '
        'RadioButtonFromThisConnection
        '
        Me.RadioButtonFromThisConnection.AutoSize = True
        Me.RadioButtonFromThisConnection.Location = New System.Drawing.Point(3, 26)
        Me.RadioButtonFromThisConnection.Name = "RadioButtonFromThisConnection"
        Me.RadioButtonFromThisConnection.Size = New System.Drawing.Size(123, 17)
        Me.RadioButtonFromThisConnection.TabIndex = 6
        Me.RadioButtonFromThisConnection.Text = "from this connection:"
        Me.RadioButtonFromThisConnection.UseVisualStyleBackColor = True
        '
        'RadioButtonFromAllConnections
        '
        Me.RadioButtonFromAllConnections.AutoSize = True
        Me.RadioButtonFromAllConnections.Checked = True
        Me.RadioButtonFromAllConnections.Location = New System.Drawing.Point(3, 3)
        Me.RadioButtonFromAllConnections.Name = "RadioButtonFromAllConnections"
        Me.RadioButtonFromAllConnections.Size = New System.Drawing.Size(119, 17)
        Me.RadioButtonFromAllConnections.TabIndex = 5
        Me.RadioButtonFromAllConnections.TabStop = True
        Me.RadioButtonFromAllConnections.Text = "from all connections"
        Me.RadioButtonFromAllConnections.UseVisualStyleBackColor = True
        '
        'SlideProperties
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(535, 207)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.LabelShowFromThisConnection)
        Me.Controls.Add(Me.ComboBoxShowConnectionObjects)
        Me.Controls.Add(Me.RadioButtonShowOption)
        Me.Controls.Add(Me.RadioButtonHideOption)
        Me.Controls.Add(Me.RadioButtonAlwaysShow)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SlideProperties"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Slide properties"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents RadioButtonAlwaysShow As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonHideOption As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonShowOption As System.Windows.Forms.RadioButton
    Friend WithEvents ComboBoxShowConnectionObjects As System.Windows.Forms.ComboBox
    Friend WithEvents LabelShowFromThisConnection As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ComboBoxConnectionObjects As System.Windows.Forms.ComboBox
    Friend WithEvents RadioButtonFromThisConnection As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFromAllConnections As System.Windows.Forms.RadioButton

End Class
