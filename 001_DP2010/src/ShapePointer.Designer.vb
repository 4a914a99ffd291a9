<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapePointer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapePointer))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ComboBoxFontColor = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBoxFillColor = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBoxRotation = New System.Windows.Forms.ComboBox()
        Me.LabelCaption = New System.Windows.Forms.Label()
        Me.ComboBoxCaption = New System.Windows.Forms.ComboBox()
        Me.LabelRotation = New System.Windows.Forms.Label()
        Me.LabelColumnY = New System.Windows.Forms.Label()
        Me.ComboBoxColumnsY = New System.Windows.Forms.ComboBox()
        Me.GroupBoxPreview = New System.Windows.Forms.GroupBox()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.NumericUpDownScaleY = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.NumericUpDownScaleX = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NumericUpDownRowNumber = New System.Windows.Forms.NumericUpDown()
        Me.LabelRow = New System.Windows.Forms.Label()
        Me.LabelColumnX = New System.Windows.Forms.Label()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxColumnsX = New System.Windows.Forms.ComboBox()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBoxPreview.SuspendLayout()
        CType(Me.NumericUpDownScaleY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownScaleX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(356, 389)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 1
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
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(491, 366)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ComboBoxFontColor)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.ComboBoxFillColor)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.ComboBoxRotation)
        Me.TabPage1.Controls.Add(Me.LabelCaption)
        Me.TabPage1.Controls.Add(Me.ComboBoxCaption)
        Me.TabPage1.Controls.Add(Me.LabelRotation)
        Me.TabPage1.Controls.Add(Me.LabelColumnY)
        Me.TabPage1.Controls.Add(Me.ComboBoxColumnsY)
        Me.TabPage1.Controls.Add(Me.GroupBoxPreview)
        Me.TabPage1.Controls.Add(Me.NumericUpDownScaleY)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.NumericUpDownScaleX)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.NumericUpDownRowNumber)
        Me.TabPage1.Controls.Add(Me.LabelRow)
        Me.TabPage1.Controls.Add(Me.LabelColumnX)
        Me.TabPage1.Controls.Add(Me.LabelConnection)
        Me.TabPage1.Controls.Add(Me.ComboBoxColumnsX)
        Me.TabPage1.Controls.Add(Me.ComboBoxConnections)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(483, 340)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'ComboBoxFontColor
        '
        Me.ComboBoxFontColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFontColor.Enabled = False
        Me.ComboBoxFontColor.FormattingEnabled = True
        Me.ComboBoxFontColor.Location = New System.Drawing.Point(127, 176)
        Me.ComboBoxFontColor.Name = "ComboBoxFontColor"
        Me.ComboBoxFontColor.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxFontColor.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 179)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Font color:"
        '
        'ComboBoxFillColor
        '
        Me.ComboBoxFillColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFillColor.Enabled = False
        Me.ComboBoxFillColor.FormattingEnabled = True
        Me.ComboBoxFillColor.Location = New System.Drawing.Point(127, 203)
        Me.ComboBoxFillColor.Name = "ComboBoxFillColor"
        Me.ComboBoxFillColor.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxFillColor.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 206)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Fill color:"
        '
        'ComboBoxRotation
        '
        Me.ComboBoxRotation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxRotation.Enabled = False
        Me.ComboBoxRotation.FormattingEnabled = True
        Me.ComboBoxRotation.Location = New System.Drawing.Point(127, 230)
        Me.ComboBoxRotation.Name = "ComboBoxRotation"
        Me.ComboBoxRotation.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxRotation.TabIndex = 9
        '
        'LabelCaption
        '
        Me.LabelCaption.AutoSize = True
        Me.LabelCaption.Location = New System.Drawing.Point(15, 152)
        Me.LabelCaption.Name = "LabelCaption"
        Me.LabelCaption.Size = New System.Drawing.Size(46, 13)
        Me.LabelCaption.TabIndex = 47
        Me.LabelCaption.Text = "Caption:"
        '
        'ComboBoxCaption
        '
        Me.ComboBoxCaption.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxCaption.Enabled = False
        Me.ComboBoxCaption.FormattingEnabled = True
        Me.ComboBoxCaption.Location = New System.Drawing.Point(127, 149)
        Me.ComboBoxCaption.Name = "ComboBoxCaption"
        Me.ComboBoxCaption.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxCaption.TabIndex = 6
        '
        'LabelRotation
        '
        Me.LabelRotation.AutoSize = True
        Me.LabelRotation.Location = New System.Drawing.Point(15, 233)
        Me.LabelRotation.Name = "LabelRotation"
        Me.LabelRotation.Size = New System.Drawing.Size(50, 13)
        Me.LabelRotation.TabIndex = 45
        Me.LabelRotation.Text = "Rotation:"
        '
        'LabelColumnY
        '
        Me.LabelColumnY.AutoSize = True
        Me.LabelColumnY.Location = New System.Drawing.Point(15, 69)
        Me.LabelColumnY.Name = "LabelColumnY"
        Me.LabelColumnY.Size = New System.Drawing.Size(17, 13)
        Me.LabelColumnY.TabIndex = 43
        Me.LabelColumnY.Text = "Y:"
        '
        'ComboBoxColumnsY
        '
        Me.ComboBoxColumnsY.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumnsY.Enabled = False
        Me.ComboBoxColumnsY.FormattingEnabled = True
        Me.ComboBoxColumnsY.Location = New System.Drawing.Point(127, 66)
        Me.ComboBoxColumnsY.Name = "ComboBoxColumnsY"
        Me.ComboBoxColumnsY.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxColumnsY.TabIndex = 2
        '
        'GroupBoxPreview
        '
        Me.GroupBoxPreview.Controls.Add(Me.LabelPreview)
        Me.GroupBoxPreview.Location = New System.Drawing.Point(18, 268)
        Me.GroupBoxPreview.Name = "GroupBoxPreview"
        Me.GroupBoxPreview.Size = New System.Drawing.Size(441, 54)
        Me.GroupBoxPreview.TabIndex = 9
        Me.GroupBoxPreview.TabStop = False
        Me.GroupBoxPreview.Text = "Preview"
        '
        'LabelPreview
        '
        Me.LabelPreview.Location = New System.Drawing.Point(6, 18)
        Me.LabelPreview.Name = "LabelPreview"
        Me.LabelPreview.Size = New System.Drawing.Size(429, 28)
        Me.LabelPreview.TabIndex = 0
        Me.LabelPreview.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'NumericUpDownScaleY
        '
        Me.NumericUpDownScaleY.Location = New System.Drawing.Point(127, 121)
        Me.NumericUpDownScaleY.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownScaleY.Name = "NumericUpDownScaleY"
        Me.NumericUpDownScaleY.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownScaleY.TabIndex = 5
        Me.NumericUpDownScaleY.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownScaleY.ThousandsSeparator = True
        Me.NumericUpDownScaleY.Value = New Decimal(New Integer() {359, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 123)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 13)
        Me.Label4.TabIndex = 38
        Me.Label4.Text = "Scale Y:"
        '
        'NumericUpDownScaleX
        '
        Me.NumericUpDownScaleX.Location = New System.Drawing.Point(127, 93)
        Me.NumericUpDownScaleX.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownScaleX.Name = "NumericUpDownScaleX"
        Me.NumericUpDownScaleX.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownScaleX.TabIndex = 4
        Me.NumericUpDownScaleX.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownScaleX.ThousandsSeparator = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 95)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 36
        Me.Label3.Text = "Scale X:"
        '
        'NumericUpDownRowNumber
        '
        Me.NumericUpDownRowNumber.Enabled = False
        Me.NumericUpDownRowNumber.Location = New System.Drawing.Point(399, 93)
        Me.NumericUpDownRowNumber.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRowNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Name = "NumericUpDownRowNumber"
        Me.NumericUpDownRowNumber.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRowNumber.TabIndex = 3
        Me.NumericUpDownRowNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRowNumber.ThousandsSeparator = True
        Me.NumericUpDownRowNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Visible = False
        '
        'LabelRow
        '
        Me.LabelRow.AutoSize = True
        Me.LabelRow.Location = New System.Drawing.Point(287, 95)
        Me.LabelRow.Name = "LabelRow"
        Me.LabelRow.Size = New System.Drawing.Size(32, 13)
        Me.LabelRow.TabIndex = 30
        Me.LabelRow.Text = "Row:"
        Me.LabelRow.Visible = False
        '
        'LabelColumnX
        '
        Me.LabelColumnX.AutoSize = True
        Me.LabelColumnX.Location = New System.Drawing.Point(15, 42)
        Me.LabelColumnX.Name = "LabelColumnX"
        Me.LabelColumnX.Size = New System.Drawing.Size(17, 13)
        Me.LabelColumnX.TabIndex = 29
        Me.LabelColumnX.Text = "X:"
        '
        'LabelConnection
        '
        Me.LabelConnection.AutoSize = True
        Me.LabelConnection.Location = New System.Drawing.Point(15, 15)
        Me.LabelConnection.Name = "LabelConnection"
        Me.LabelConnection.Size = New System.Drawing.Size(89, 13)
        Me.LabelConnection.TabIndex = 28
        Me.LabelConnection.Text = "Data connection:"
        '
        'ComboBoxColumnsX
        '
        Me.ComboBoxColumnsX.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumnsX.Enabled = False
        Me.ComboBoxColumnsX.FormattingEnabled = True
        Me.ComboBoxColumnsX.Location = New System.Drawing.Point(127, 39)
        Me.ComboBoxColumnsX.Name = "ComboBoxColumnsX"
        Me.ComboBoxColumnsX.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxColumnsX.TabIndex = 1
        '
        'ComboBoxConnections
        '
        Me.ComboBoxConnections.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxConnections.Enabled = False
        Me.ComboBoxConnections.FormattingEnabled = True
        Me.ComboBoxConnections.Location = New System.Drawing.Point(127, 12)
        Me.ComboBoxConnections.Name = "ComboBoxConnections"
        Me.ComboBoxConnections.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxConnections.TabIndex = 0
        '
        'ShapePointer
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(514, 430)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapePointer"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pointer"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBoxPreview.ResumeLayout(False)
        CType(Me.NumericUpDownScaleY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownScaleX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxPreview As System.Windows.Forms.GroupBox
    Friend WithEvents LabelPreview As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownScaleY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownScaleX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRowNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRow As System.Windows.Forms.Label
    Friend WithEvents LabelColumnX As System.Windows.Forms.Label
    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumnsX As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents LabelColumnY As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumnsY As System.Windows.Forms.ComboBox
    Friend WithEvents LabelCaption As System.Windows.Forms.Label
    Friend WithEvents ComboBoxCaption As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRotation As System.Windows.Forms.Label
    Friend WithEvents ComboBoxRotation As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxFontColor As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxFillColor As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
