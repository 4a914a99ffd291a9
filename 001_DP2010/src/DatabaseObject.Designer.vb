<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatabaseObject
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DatabaseObject))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDataRefreshContinuous = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataRefreshOnlyOnce = New System.Windows.Forms.RadioButton()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.GroupBoxSource = New System.Windows.Forms.GroupBox()
        Me.ButtonTest = New System.Windows.Forms.Button()
        Me.RadioButtonCustomSQL = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataObjects = New System.Windows.Forms.RadioButton()
        Me.TextBoxCustomSQL = New System.Windows.Forms.TextBox()
        Me.ListBoxDataObjects = New System.Windows.Forms.ListBox()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxSource.SuspendLayout()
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
        Me.TableLayoutPanel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(300, 408)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Enabled = False
        Me.OK_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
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
        Me.Cancel_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshContinuous)
        Me.GroupBoxRefreshRate.Controls.Add(Me.RadioButtonDataRefreshOnlyOnce)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(12, 295)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(430, 101)
        Me.GroupBoxRefreshRate.TabIndex = 1
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
        '
        'RadioButtonDataRefreshContinuous
        '
        Me.RadioButtonDataRefreshContinuous.AutoSize = True
        Me.RadioButtonDataRefreshContinuous.Checked = True
        Me.RadioButtonDataRefreshContinuous.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.RadioButtonDataRefreshContinuous.Location = New System.Drawing.Point(17, 44)
        Me.RadioButtonDataRefreshContinuous.Name = "RadioButtonDataRefreshContinuous"
        Me.RadioButtonDataRefreshContinuous.Size = New System.Drawing.Size(122, 17)
        Me.RadioButtonDataRefreshContinuous.TabIndex = 1
        Me.RadioButtonDataRefreshContinuous.TabStop = True
        Me.RadioButtonDataRefreshContinuous.Text = "Continuous updating"
        Me.RadioButtonDataRefreshContinuous.UseVisualStyleBackColor = True
        '
        'RadioButtonDataRefreshOnlyOnce
        '
        Me.RadioButtonDataRefreshOnlyOnce.AutoSize = True
        Me.RadioButtonDataRefreshOnlyOnce.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.RadioButtonDataRefreshOnlyOnce.Location = New System.Drawing.Point(17, 20)
        Me.RadioButtonDataRefreshOnlyOnce.Name = "RadioButtonDataRefreshOnlyOnce"
        Me.RadioButtonDataRefreshOnlyOnce.Size = New System.Drawing.Size(217, 17)
        Me.RadioButtonDataRefreshOnlyOnce.TabIndex = 0
        Me.RadioButtonDataRefreshOnlyOnce.Text = "Only once at opening of the presentation"
        Me.RadioButtonDataRefreshOnlyOnce.UseVisualStyleBackColor = True
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(202, 71)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 4
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(136, 69)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 3
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelRefreshRate.Location = New System.Drawing.Point(41, 71)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(45, 13)
        Me.LabelRefreshRate.TabIndex = 2
        Me.LabelRefreshRate.Text = "Interval:"
        '
        'GroupBoxSource
        '
        Me.GroupBoxSource.Controls.Add(Me.ButtonTest)
        Me.GroupBoxSource.Controls.Add(Me.RadioButtonCustomSQL)
        Me.GroupBoxSource.Controls.Add(Me.RadioButtonDataObjects)
        Me.GroupBoxSource.Controls.Add(Me.TextBoxCustomSQL)
        Me.GroupBoxSource.Controls.Add(Me.ListBoxDataObjects)
        Me.GroupBoxSource.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.GroupBoxSource.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxSource.Name = "GroupBoxSource"
        Me.GroupBoxSource.Size = New System.Drawing.Size(430, 277)
        Me.GroupBoxSource.TabIndex = 0
        Me.GroupBoxSource.TabStop = False
        Me.GroupBoxSource.Text = "Source"
        '
        'ButtonTest
        '
        Me.ButtonTest.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonTest.Location = New System.Drawing.Point(349, 240)
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.Size = New System.Drawing.Size(67, 23)
        Me.ButtonTest.TabIndex = 4
        Me.ButtonTest.Text = "Test"
        '
        'RadioButtonCustomSQL
        '
        Me.RadioButtonCustomSQL.AutoSize = True
        Me.RadioButtonCustomSQL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.RadioButtonCustomSQL.Location = New System.Drawing.Point(16, 145)
        Me.RadioButtonCustomSQL.Name = "RadioButtonCustomSQL"
        Me.RadioButtonCustomSQL.Size = New System.Drawing.Size(84, 17)
        Me.RadioButtonCustomSQL.TabIndex = 2
        Me.RadioButtonCustomSQL.Text = "Custom SQL"
        Me.RadioButtonCustomSQL.UseVisualStyleBackColor = True
        '
        'RadioButtonDataObjects
        '
        Me.RadioButtonDataObjects.AutoSize = True
        Me.RadioButtonDataObjects.Checked = True
        Me.RadioButtonDataObjects.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.RadioButtonDataObjects.Location = New System.Drawing.Point(16, 21)
        Me.RadioButtonDataObjects.Name = "RadioButtonDataObjects"
        Me.RadioButtonDataObjects.Size = New System.Drawing.Size(129, 17)
        Me.RadioButtonDataObjects.TabIndex = 0
        Me.RadioButtonDataObjects.TabStop = True
        Me.RadioButtonDataObjects.Text = "Available data objects"
        Me.RadioButtonDataObjects.UseVisualStyleBackColor = True
        '
        'TextBoxCustomSQL
        '
        Me.TextBoxCustomSQL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxCustomSQL.Location = New System.Drawing.Point(36, 168)
        Me.TextBoxCustomSQL.Multiline = True
        Me.TextBoxCustomSQL.Name = "TextBoxCustomSQL"
        Me.TextBoxCustomSQL.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxCustomSQL.Size = New System.Drawing.Size(380, 66)
        Me.TextBoxCustomSQL.TabIndex = 3
        Me.TextBoxCustomSQL.TabStop = False
        '
        'ListBoxDataObjects
        '
        Me.ListBoxDataObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListBoxDataObjects.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ListBoxDataObjects.FormattingEnabled = True
        Me.ListBoxDataObjects.Location = New System.Drawing.Point(36, 44)
        Me.ListBoxDataObjects.Name = "ListBoxDataObjects"
        Me.ListBoxDataObjects.Size = New System.Drawing.Size(380, 93)
        Me.ListBoxDataObjects.TabIndex = 1
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(12, 411)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 2
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'DatabaseObject
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(458, 449)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.GroupBoxSource)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DatabaseObject"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Database object"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSource.ResumeLayout(False)
        Me.GroupBoxSource.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GroupBoxRefreshRate As System.Windows.Forms.GroupBox
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents GroupBoxSource As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonTest As System.Windows.Forms.Button
    Friend WithEvents RadioButtonCustomSQL As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDataObjects As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxCustomSQL As System.Windows.Forms.TextBox
    Friend WithEvents ListBoxDataObjects As System.Windows.Forms.ListBox
    Friend WithEvents RadioButtonDataRefreshContinuous As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDataRefreshOnlyOnce As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
End Class
