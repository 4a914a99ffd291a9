<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OPCProperty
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OPCProperty))
        Me.LabelServer = New System.Windows.Forms.Label()
        Me.TextBoxServer = New System.Windows.Forms.TextBox()
        Me.LabelPath = New System.Windows.Forms.Label()
        Me.ComboBoxPath = New System.Windows.Forms.ComboBox()
        Me.LabelAttribute = New System.Windows.Forms.Label()
        Me.ComboBoxAttribute = New System.Windows.Forms.ComboBox()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelServer
        '
        Me.LabelServer.AutoSize = True
        Me.LabelServer.Location = New System.Drawing.Point(12, 18)
        Me.LabelServer.Text = "Server:"
        Me.LabelServer.Name = "LabelServer"
        Me.LabelServer.TabIndex = 0
        '
        'TextBoxServer
        '
        Me.TextBoxServer.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxServer.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxServer.ReadOnly = True
        Me.TextBoxServer.Name = "TextBoxServer"
        Me.TextBoxServer.TabIndex = 1
        '
        'LabelPath
        '
        Me.LabelPath.AutoSize = True
        Me.LabelPath.Location = New System.Drawing.Point(12, 45)
        Me.LabelPath.Text = "Node:"
        Me.LabelPath.Name = "LabelPath"
        Me.LabelPath.TabIndex = 2
        '
        'ComboBoxPath
        '
        Me.ComboBoxPath.FormattingEnabled = True
        Me.ComboBoxPath.Location = New System.Drawing.Point(150, 42)
        Me.ComboBoxPath.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxPath.Name = "ComboBoxPath"
        Me.ComboBoxPath.TabIndex = 3
        '
        'LabelAttribute
        '
        Me.LabelAttribute.AutoSize = True
        Me.LabelAttribute.Location = New System.Drawing.Point(12, 72)
        Me.LabelAttribute.Text = "Attribute:"
        Me.LabelAttribute.Name = "LabelAttribute"
        Me.LabelAttribute.TabIndex = 4
        '
        'ComboBoxAttribute
        '
        Me.ComboBoxAttribute.FormattingEnabled = True
        Me.ComboBoxAttribute.Items.AddRange(New Object() {"Value", "DisplayName", "Description", "DataType", "SourceTimestamp", "StatusCode"})
        Me.ComboBoxAttribute.Location = New System.Drawing.Point(150, 69)
        Me.ComboBoxAttribute.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxAttribute.Name = "ComboBoxAttribute"
        Me.ComboBoxAttribute.TabIndex = 5
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(12, 99)
        Me.LabelRefreshRate.Text = "Refresh every:"
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.TabIndex = 6
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(150, 96)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.TabIndex = 7
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(236, 99)
        Me.LabelRefreshRateUnits.Text = "seconds"
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.TabIndex = 8
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Location = New System.Drawing.Point(12, 139)
        Me.ButtonAdvanced.Size = New System.Drawing.Size(90, 23)
        Me.ButtonAdvanced.Text = "Advanced..."
        Me.ButtonAdvanced.UseVisualStyleBackColor = True
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.TabIndex = 9
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 139)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 10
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
        'OPCProperty
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 178)
        Me.Controls.Add(Me.LabelServer)
        Me.Controls.Add(Me.TextBoxServer)
        Me.Controls.Add(Me.LabelPath)
        Me.Controls.Add(Me.ComboBoxPath)
        Me.Controls.Add(Me.LabelAttribute)
        Me.Controls.Add(Me.ComboBoxAttribute)
        Me.Controls.Add(Me.LabelRefreshRate)
        Me.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.Controls.Add(Me.LabelRefreshRateUnits)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OPCProperty"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OPC UA value"
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelServer As System.Windows.Forms.Label
    Friend WithEvents TextBoxServer As System.Windows.Forms.TextBox
    Friend WithEvents LabelPath As System.Windows.Forms.Label
    Friend WithEvents ComboBoxPath As System.Windows.Forms.ComboBox
    Friend WithEvents LabelAttribute As System.Windows.Forms.Label
    Friend WithEvents ComboBoxAttribute As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
