<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SlideScrolling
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SlideScrolling))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ListBoxAvailableConnections = New System.Windows.Forms.ListBox()
        Me.CheckBoxMasterConnection = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ComboBoxGroupOnColumn = New System.Windows.Forms.ComboBox()
        Me.CheckBoxGroupingEnabled = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckBoxEnabled = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.NumericUpDownStepSize = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.NumericUpDownStepTime = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.ButtonSnapshot = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.NumericUpDownStepSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownStepTime, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(579, 281)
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
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Connections in use on this slide:"
        '
        'ListBoxAvailableConnections
        '
        Me.ListBoxAvailableConnections.FormattingEnabled = True
        Me.ListBoxAvailableConnections.HorizontalScrollbar = True
        Me.ListBoxAvailableConnections.Location = New System.Drawing.Point(15, 32)
        Me.ListBoxAvailableConnections.Name = "ListBoxAvailableConnections"
        Me.ListBoxAvailableConnections.Size = New System.Drawing.Size(354, 238)
        Me.ListBoxAvailableConnections.TabIndex = 1
        '
        'CheckBoxMasterConnection
        '
        Me.CheckBoxMasterConnection.AutoSize = True
        Me.CheckBoxMasterConnection.Enabled = False
        Me.CheckBoxMasterConnection.Location = New System.Drawing.Point(388, 55)
        Me.CheckBoxMasterConnection.Name = "CheckBoxMasterConnection"
        Me.CheckBoxMasterConnection.Size = New System.Drawing.Size(205, 17)
        Me.CheckBoxMasterConnection.TabIndex = 3
        Me.CheckBoxMasterConnection.Text = "This is the master scrolling connection"
        Me.CheckBoxMasterConnection.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ComboBoxGroupOnColumn)
        Me.GroupBox2.Controls.Add(Me.CheckBoxGroupingEnabled)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Location = New System.Drawing.Point(388, 175)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(335, 95)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Grouping"
        '
        'ComboBoxGroupOnColumn
        '
        Me.ComboBoxGroupOnColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxGroupOnColumn.FormattingEnabled = True
        Me.ComboBoxGroupOnColumn.Location = New System.Drawing.Point(39, 62)
        Me.ComboBoxGroupOnColumn.Name = "ComboBoxGroupOnColumn"
        Me.ComboBoxGroupOnColumn.Size = New System.Drawing.Size(284, 21)
        Me.ComboBoxGroupOnColumn.TabIndex = 1
        '
        'CheckBoxGroupingEnabled
        '
        Me.CheckBoxGroupingEnabled.AutoSize = True
        Me.CheckBoxGroupingEnabled.Location = New System.Drawing.Point(18, 21)
        Me.CheckBoxGroupingEnabled.Name = "CheckBoxGroupingEnabled"
        Me.CheckBoxGroupingEnabled.Size = New System.Drawing.Size(110, 17)
        Me.CheckBoxGroupingEnabled.TabIndex = 0
        Me.CheckBoxGroupingEnabled.Text = "Grouping enabled"
        Me.CheckBoxGroupingEnabled.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(36, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Group by:"
        '
        'CheckBoxEnabled
        '
        Me.CheckBoxEnabled.AutoSize = True
        Me.CheckBoxEnabled.Enabled = False
        Me.CheckBoxEnabled.Location = New System.Drawing.Point(388, 32)
        Me.CheckBoxEnabled.Name = "CheckBoxEnabled"
        Me.CheckBoxEnabled.Size = New System.Drawing.Size(65, 17)
        Me.CheckBoxEnabled.TabIndex = 2
        Me.CheckBoxEnabled.Text = "Enabled"
        Me.CheckBoxEnabled.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.NumericUpDownStepSize)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.NumericUpDownStepTime)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Location = New System.Drawing.Point(388, 86)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(335, 83)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Transition"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(54, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Step time:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(228, 23)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(29, 13)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "rows"
        '
        'NumericUpDownStepSize
        '
        Me.NumericUpDownStepSize.Location = New System.Drawing.Point(141, 21)
        Me.NumericUpDownStepSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.NumericUpDownStepSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownStepSize.Name = "NumericUpDownStepSize"
        Me.NumericUpDownStepSize.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownStepSize.TabIndex = 0
        Me.NumericUpDownStepSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownStepSize.ThousandsSeparator = True
        Me.NumericUpDownStepSize.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(15, 23)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(53, 13)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Step size:"
        '
        'NumericUpDownStepTime
        '
        Me.NumericUpDownStepTime.DecimalPlaces = 1
        Me.NumericUpDownStepTime.Location = New System.Drawing.Point(140, 49)
        Me.NumericUpDownStepTime.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.NumericUpDownStepTime.Minimum = New Decimal(New Integer() {2, 0, 0, 131072})
        Me.NumericUpDownStepTime.Name = "NumericUpDownStepTime"
        Me.NumericUpDownStepTime.Size = New System.Drawing.Size(81, 20)
        Me.NumericUpDownStepTime.TabIndex = 1
        Me.NumericUpDownStepTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownStepTime.ThousandsSeparator = True
        Me.NumericUpDownStepTime.Value = New Decimal(New Integer() {25, 0, 0, 196608})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(227, 51)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 13)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "seconds"
        '
        'ButtonSnapshot
        '
        Me.ButtonSnapshot.Location = New System.Drawing.Point(15, 284)
        Me.ButtonSnapshot.Name = "ButtonSnapshot"
        Me.ButtonSnapshot.Size = New System.Drawing.Size(67, 23)
        Me.ButtonSnapshot.TabIndex = 6
        Me.ButtonSnapshot.Text = "Snapshot"
        Me.ButtonSnapshot.UseVisualStyleBackColor = True
        '
        'SlideScrolling
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(737, 322)
        Me.Controls.Add(Me.ButtonSnapshot)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.CheckBoxMasterConnection)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CheckBoxEnabled)
        Me.Controls.Add(Me.ListBoxAvailableConnections)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SlideScrolling"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Slide scrolling"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.NumericUpDownStepSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownStepTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListBoxAvailableConnections As System.Windows.Forms.ListBox
    Friend WithEvents CheckBoxMasterConnection As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDownStepSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDownStepTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ButtonSnapshot As System.Windows.Forms.Button
    Friend WithEvents ComboBoxGroupOnColumn As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxGroupingEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
