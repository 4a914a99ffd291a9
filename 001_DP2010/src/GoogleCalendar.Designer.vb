<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GoogleCalendar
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GoogleCalendar))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.NumericUpDownMinDays = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDownMaxDays = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ButtonRemoveAuth = New System.Windows.Forms.Button()
        Me.ButtonAuthenticate = New System.Windows.Forms.Button()
        Me.LabelLists = New System.Windows.Forms.Label()
        Me.ComboBoxCalendars = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownMinDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownMaxDays, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(297, 208)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 7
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
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(15, 140)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(425, 54)
        Me.GroupBoxRefreshRate.TabIndex = 5
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(177, 21)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 1
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(111, 19)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 0
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(11, 21)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(45, 13)
        Me.LabelRefreshRate.TabIndex = 0
        Me.LabelRefreshRate.Text = "Interval:"
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(13, 211)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 6
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'NumericUpDownMinDays
        '
        Me.NumericUpDownMinDays.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NumericUpDownMinDays.Location = New System.Drawing.Point(126, 77)
        Me.NumericUpDownMinDays.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownMinDays.Name = "NumericUpDownMinDays"
        Me.NumericUpDownMinDays.Size = New System.Drawing.Size(93, 20)
        Me.NumericUpDownMinDays.TabIndex = 3
        Me.NumericUpDownMinDays.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownMinDays.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'NumericUpDownMaxDays
        '
        Me.NumericUpDownMaxDays.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NumericUpDownMaxDays.Location = New System.Drawing.Point(126, 105)
        Me.NumericUpDownMaxDays.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownMaxDays.Name = "NumericUpDownMaxDays"
        Me.NumericUpDownMaxDays.Size = New System.Drawing.Size(93, 20)
        Me.NumericUpDownMaxDays.TabIndex = 4
        Me.NumericUpDownMaxDays.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownMaxDays.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label1.Location = New System.Drawing.Point(14, 79)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Days back:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label2.Location = New System.Drawing.Point(14, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(93, 13)
        Me.Label2.TabIndex = 40
        Me.Label2.Text = "Days in the future:"
        '
        'ButtonRemoveAuth
        '
        Me.ButtonRemoveAuth.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonRemoveAuth.Location = New System.Drawing.Point(175, 12)
        Me.ButtonRemoveAuth.Name = "ButtonRemoveAuth"
        Me.ButtonRemoveAuth.Size = New System.Drawing.Size(157, 23)
        Me.ButtonRemoveAuth.TabIndex = 1
        Me.ButtonRemoveAuth.Text = "Remove authentication"
        '
        'ButtonAuthenticate
        '
        Me.ButtonAuthenticate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonAuthenticate.Location = New System.Drawing.Point(12, 12)
        Me.ButtonAuthenticate.Name = "ButtonAuthenticate"
        Me.ButtonAuthenticate.Size = New System.Drawing.Size(157, 23)
        Me.ButtonAuthenticate.TabIndex = 0
        Me.ButtonAuthenticate.Text = "Authenticate"
        '
        'LabelLists
        '
        Me.LabelLists.AutoSize = True
        Me.LabelLists.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelLists.Location = New System.Drawing.Point(14, 53)
        Me.LabelLists.Name = "LabelLists"
        Me.LabelLists.Size = New System.Drawing.Size(52, 13)
        Me.LabelLists.TabIndex = 41
        Me.LabelLists.Text = "Calendar:"
        '
        'ComboBoxCalendars
        '
        Me.ComboBoxCalendars.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxCalendars.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ComboBoxCalendars.FormattingEnabled = True
        Me.ComboBoxCalendars.Location = New System.Drawing.Point(126, 50)
        Me.ComboBoxCalendars.Name = "ComboBoxCalendars"
        Me.ComboBoxCalendars.Size = New System.Drawing.Size(314, 21)
        Me.ComboBoxCalendars.TabIndex = 2
        '
        'GoogleCalendar
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(453, 249)
        Me.Controls.Add(Me.ComboBoxCalendars)
        Me.Controls.Add(Me.LabelLists)
        Me.Controls.Add(Me.ButtonAuthenticate)
        Me.Controls.Add(Me.ButtonRemoveAuth)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.NumericUpDownMaxDays)
        Me.Controls.Add(Me.NumericUpDownMinDays)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GoogleCalendar"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Google Calendar"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownMinDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownMaxDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents GroupBoxRefreshRate As GroupBox
    Friend WithEvents NumericUpDownRefreshRate As NumericUpDown
    Friend WithEvents LabelRefreshRate As Label
    Friend WithEvents LabelRefreshRateUnits As Label
    Friend WithEvents ButtonAdvanced As Button
    Friend WithEvents NumericUpDownMinDays As NumericUpDown
    Friend WithEvents NumericUpDownMaxDays As NumericUpDown
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents ButtonRemoveAuth As Button
    Friend WithEvents ButtonAuthenticate As Button
    Friend WithEvents LabelLists As Label
    Friend WithEvents ComboBoxCalendars As ComboBox
End Class
