<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeImage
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeImage))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CheckBoxResizeAfterUpdate = New System.Windows.Forms.CheckBox()
        Me.GroupBoxImageOptions = New System.Windows.Forms.GroupBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.TextBoxFolder = New System.Windows.Forms.TextBox()
        Me.TextBoxExtension = New System.Windows.Forms.TextBox()
        Me.LabelUsername = New System.Windows.Forms.Label()
        Me.LabelDataSource = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RadioButtonFilenameOnly = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFilenameExtension = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFolderFilename = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFolderFilenameExtension = New System.Windows.Forms.RadioButton()
        Me.GroupBoxPreview = New System.Windows.Forms.GroupBox()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.PictureBoxPreview = New System.Windows.Forms.PictureBox()
        Me.NumericUpDownRowNumber = New System.Windows.Forms.NumericUpDown()
        Me.LabelRow = New System.Windows.Forms.Label()
        Me.LabelColumn = New System.Windows.Forms.Label()
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxColumns = New System.Windows.Forms.ComboBox()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.ButtonTest = New System.Windows.Forms.Button()
        Me.ButtonNotificationBrowse = New System.Windows.Forms.Button()
        Me.TextBoxNotificationSound = New System.Windows.Forms.TextBox()
        Me.LabelSoundFile = New System.Windows.Forms.Label()
        Me.CheckBoxUseNotification = New System.Windows.Forms.CheckBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBoxImageOptions.SuspendLayout()
        Me.GroupBoxPreview.SuspendLayout()
        CType(Me.PictureBoxPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(356, 645)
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
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(491, 626)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckBoxResizeAfterUpdate)
        Me.TabPage1.Controls.Add(Me.GroupBoxImageOptions)
        Me.TabPage1.Controls.Add(Me.GroupBoxPreview)
        Me.TabPage1.Controls.Add(Me.NumericUpDownRowNumber)
        Me.TabPage1.Controls.Add(Me.LabelRow)
        Me.TabPage1.Controls.Add(Me.LabelColumn)
        Me.TabPage1.Controls.Add(Me.LabelConnection)
        Me.TabPage1.Controls.Add(Me.ComboBoxColumns)
        Me.TabPage1.Controls.Add(Me.ComboBoxConnections)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(483, 600)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckBoxResizeAfterUpdate
        '
        Me.CheckBoxResizeAfterUpdate.AutoSize = True
        Me.CheckBoxResizeAfterUpdate.Location = New System.Drawing.Point(127, 98)
        Me.CheckBoxResizeAfterUpdate.Name = "CheckBoxResizeAfterUpdate"
        Me.CheckBoxResizeAfterUpdate.Size = New System.Drawing.Size(166, 17)
        Me.CheckBoxResizeAfterUpdate.TabIndex = 3
        Me.CheckBoxResizeAfterUpdate.Text = "Reset image size after update"
        Me.CheckBoxResizeAfterUpdate.UseVisualStyleBackColor = True
        '
        'GroupBoxImageOptions
        '
        Me.GroupBoxImageOptions.Controls.Add(Me.ButtonBrowse)
        Me.GroupBoxImageOptions.Controls.Add(Me.TextBoxFolder)
        Me.GroupBoxImageOptions.Controls.Add(Me.TextBoxExtension)
        Me.GroupBoxImageOptions.Controls.Add(Me.LabelUsername)
        Me.GroupBoxImageOptions.Controls.Add(Me.LabelDataSource)
        Me.GroupBoxImageOptions.Controls.Add(Me.Label1)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonFilenameOnly)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonFilenameExtension)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonFolderFilename)
        Me.GroupBoxImageOptions.Controls.Add(Me.RadioButtonFolderFilenameExtension)
        Me.GroupBoxImageOptions.Location = New System.Drawing.Point(18, 131)
        Me.GroupBoxImageOptions.Name = "GroupBoxImageOptions"
        Me.GroupBoxImageOptions.Size = New System.Drawing.Size(441, 208)
        Me.GroupBoxImageOptions.TabIndex = 5
        Me.GroupBoxImageOptions.TabStop = False
        Me.GroupBoxImageOptions.Text = "Options"
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Enabled = False
        Me.ButtonBrowse.Location = New System.Drawing.Point(368, 144)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(67, 23)
        Me.ButtonBrowse.TabIndex = 6
        Me.ButtonBrowse.Text = "Browse"
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        '
        'TextBoxFolder
        '
        Me.TextBoxFolder.Enabled = False
        Me.TextBoxFolder.Location = New System.Drawing.Point(125, 145)
        Me.TextBoxFolder.Name = "TextBoxFolder"
        Me.TextBoxFolder.Size = New System.Drawing.Size(237, 20)
        Me.TextBoxFolder.TabIndex = 5
        '
        'TextBoxExtension
        '
        Me.TextBoxExtension.Enabled = False
        Me.TextBoxExtension.Location = New System.Drawing.Point(125, 173)
        Me.TextBoxExtension.Name = "TextBoxExtension"
        Me.TextBoxExtension.Size = New System.Drawing.Size(53, 20)
        Me.TextBoxExtension.TabIndex = 7
        '
        'LabelUsername
        '
        Me.LabelUsername.AutoSize = True
        Me.LabelUsername.Location = New System.Drawing.Point(13, 176)
        Me.LabelUsername.Name = "LabelUsername"
        Me.LabelUsername.Size = New System.Drawing.Size(56, 13)
        Me.LabelUsername.TabIndex = 36
        Me.LabelUsername.Text = "Extension:"
        '
        'LabelDataSource
        '
        Me.LabelDataSource.AutoSize = True
        Me.LabelDataSource.Location = New System.Drawing.Point(13, 148)
        Me.LabelDataSource.Name = "LabelDataSource"
        Me.LabelDataSource.Size = New System.Drawing.Size(39, 13)
        Me.LabelDataSource.TabIndex = 35
        Me.LabelDataSource.Text = "Folder:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(206, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "The data of the selected column contains:"
        '
        'RadioButtonFilenameOnly
        '
        Me.RadioButtonFilenameOnly.AutoSize = True
        Me.RadioButtonFilenameOnly.Enabled = False
        Me.RadioButtonFilenameOnly.Location = New System.Drawing.Point(16, 111)
        Me.RadioButtonFilenameOnly.Name = "RadioButtonFilenameOnly"
        Me.RadioButtonFilenameOnly.Size = New System.Drawing.Size(89, 17)
        Me.RadioButtonFilenameOnly.TabIndex = 4
        Me.RadioButtonFilenameOnly.Text = "Filename only"
        Me.RadioButtonFilenameOnly.UseVisualStyleBackColor = True
        '
        'RadioButtonFilenameExtension
        '
        Me.RadioButtonFilenameExtension.AutoSize = True
        Me.RadioButtonFilenameExtension.Enabled = False
        Me.RadioButtonFilenameExtension.Location = New System.Drawing.Point(16, 88)
        Me.RadioButtonFilenameExtension.Name = "RadioButtonFilenameExtension"
        Me.RadioButtonFilenameExtension.Size = New System.Drawing.Size(136, 17)
        Me.RadioButtonFilenameExtension.TabIndex = 3
        Me.RadioButtonFilenameExtension.Text = "Filename and extension"
        Me.RadioButtonFilenameExtension.UseVisualStyleBackColor = True
        '
        'RadioButtonFolderFilename
        '
        Me.RadioButtonFolderFilename.AutoSize = True
        Me.RadioButtonFolderFilename.Enabled = False
        Me.RadioButtonFolderFilename.Location = New System.Drawing.Point(16, 65)
        Me.RadioButtonFolderFilename.Name = "RadioButtonFolderFilename"
        Me.RadioButtonFolderFilename.Size = New System.Drawing.Size(117, 17)
        Me.RadioButtonFolderFilename.TabIndex = 2
        Me.RadioButtonFolderFilename.Text = "Folder and filename"
        Me.RadioButtonFolderFilename.UseVisualStyleBackColor = True
        '
        'RadioButtonFolderFilenameExtension
        '
        Me.RadioButtonFolderFilenameExtension.AutoSize = True
        Me.RadioButtonFolderFilenameExtension.Checked = True
        Me.RadioButtonFolderFilenameExtension.Enabled = False
        Me.RadioButtonFolderFilenameExtension.Location = New System.Drawing.Point(16, 42)
        Me.RadioButtonFolderFilenameExtension.Name = "RadioButtonFolderFilenameExtension"
        Me.RadioButtonFolderFilenameExtension.Size = New System.Drawing.Size(168, 17)
        Me.RadioButtonFolderFilenameExtension.TabIndex = 1
        Me.RadioButtonFolderFilenameExtension.TabStop = True
        Me.RadioButtonFolderFilenameExtension.Text = "Folder, filename and extension"
        Me.RadioButtonFolderFilenameExtension.UseVisualStyleBackColor = True
        '
        'GroupBoxPreview
        '
        Me.GroupBoxPreview.Controls.Add(Me.LabelPreview)
        Me.GroupBoxPreview.Controls.Add(Me.PictureBoxPreview)
        Me.GroupBoxPreview.Location = New System.Drawing.Point(18, 345)
        Me.GroupBoxPreview.Name = "GroupBoxPreview"
        Me.GroupBoxPreview.Size = New System.Drawing.Size(441, 239)
        Me.GroupBoxPreview.TabIndex = 6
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
        'PictureBoxPreview
        '
        Me.PictureBoxPreview.Location = New System.Drawing.Point(6, 49)
        Me.PictureBoxPreview.Name = "PictureBoxPreview"
        Me.PictureBoxPreview.Size = New System.Drawing.Size(429, 184)
        Me.PictureBoxPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBoxPreview.TabIndex = 0
        Me.PictureBoxPreview.TabStop = False
        '
        'NumericUpDownRowNumber
        '
        Me.NumericUpDownRowNumber.Enabled = False
        Me.NumericUpDownRowNumber.Location = New System.Drawing.Point(127, 66)
        Me.NumericUpDownRowNumber.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRowNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Name = "NumericUpDownRowNumber"
        Me.NumericUpDownRowNumber.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRowNumber.TabIndex = 2
        Me.NumericUpDownRowNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRowNumber.ThousandsSeparator = True
        Me.NumericUpDownRowNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'LabelRow
        '
        Me.LabelRow.AutoSize = True
        Me.LabelRow.Location = New System.Drawing.Point(15, 68)
        Me.LabelRow.Name = "LabelRow"
        Me.LabelRow.Size = New System.Drawing.Size(32, 13)
        Me.LabelRow.TabIndex = 30
        Me.LabelRow.Text = "Row:"
        '
        'LabelColumn
        '
        Me.LabelColumn.AutoSize = True
        Me.LabelColumn.Location = New System.Drawing.Point(15, 42)
        Me.LabelColumn.Name = "LabelColumn"
        Me.LabelColumn.Size = New System.Drawing.Size(45, 13)
        Me.LabelColumn.TabIndex = 29
        Me.LabelColumn.Text = "Column:"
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
        'ComboBoxColumns
        '
        Me.ComboBoxColumns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumns.Enabled = False
        Me.ComboBoxColumns.FormattingEnabled = True
        Me.ComboBoxColumns.Location = New System.Drawing.Point(127, 39)
        Me.ComboBoxColumns.Name = "ComboBoxColumns"
        Me.ComboBoxColumns.Size = New System.Drawing.Size(332, 21)
        Me.ComboBoxColumns.TabIndex = 1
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
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ButtonTest)
        Me.TabPage2.Controls.Add(Me.ButtonNotificationBrowse)
        Me.TabPage2.Controls.Add(Me.TextBoxNotificationSound)
        Me.TabPage2.Controls.Add(Me.LabelSoundFile)
        Me.TabPage2.Controls.Add(Me.CheckBoxUseNotification)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(483, 600)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Misc"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'ButtonTest
        '
        Me.ButtonTest.Location = New System.Drawing.Point(309, 87)
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.Size = New System.Drawing.Size(75, 23)
        Me.ButtonTest.TabIndex = 2
        Me.ButtonTest.Text = "Test"
        Me.ButtonTest.UseVisualStyleBackColor = True
        '
        'ButtonNotificationBrowse
        '
        Me.ButtonNotificationBrowse.Location = New System.Drawing.Point(390, 87)
        Me.ButtonNotificationBrowse.Name = "ButtonNotificationBrowse"
        Me.ButtonNotificationBrowse.Size = New System.Drawing.Size(75, 23)
        Me.ButtonNotificationBrowse.TabIndex = 3
        Me.ButtonNotificationBrowse.Text = "Browse"
        Me.ButtonNotificationBrowse.UseVisualStyleBackColor = True
        '
        'TextBoxNotificationSound
        '
        Me.TextBoxNotificationSound.Enabled = False
        Me.TextBoxNotificationSound.Location = New System.Drawing.Point(84, 43)
        Me.TextBoxNotificationSound.Multiline = True
        Me.TextBoxNotificationSound.Name = "TextBoxNotificationSound"
        Me.TextBoxNotificationSound.Size = New System.Drawing.Size(381, 38)
        Me.TextBoxNotificationSound.TabIndex = 1
        '
        'LabelSoundFile
        '
        Me.LabelSoundFile.AutoSize = True
        Me.LabelSoundFile.Location = New System.Drawing.Point(34, 46)
        Me.LabelSoundFile.Name = "LabelSoundFile"
        Me.LabelSoundFile.Size = New System.Drawing.Size(41, 13)
        Me.LabelSoundFile.TabIndex = 38
        Me.LabelSoundFile.Text = "Sound:"
        '
        'CheckBoxUseNotification
        '
        Me.CheckBoxUseNotification.AutoSize = True
        Me.CheckBoxUseNotification.Location = New System.Drawing.Point(15, 15)
        Me.CheckBoxUseNotification.Name = "CheckBoxUseNotification"
        Me.CheckBoxUseNotification.Size = New System.Drawing.Size(131, 17)
        Me.CheckBoxUseNotification.TabIndex = 0
        Me.CheckBoxUseNotification.Text = "Use notification sound"
        Me.CheckBoxUseNotification.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ShapeImage
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(514, 686)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeImage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Picture"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBoxImageOptions.ResumeLayout(False)
        Me.GroupBoxImageOptions.PerformLayout()
        Me.GroupBoxPreview.ResumeLayout(False)
        CType(Me.PictureBoxPreview, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents NumericUpDownRowNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRow As System.Windows.Forms.Label
    Friend WithEvents LabelColumn As System.Windows.Forms.Label
    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumns As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBoxImageOptions As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonFilenameOnly As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFilenameExtension As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFolderFilename As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFolderFilenameExtension As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents TextBoxFolder As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxExtension As System.Windows.Forms.TextBox
    Friend WithEvents LabelUsername As System.Windows.Forms.Label
    Friend WithEvents LabelDataSource As System.Windows.Forms.Label
    Friend WithEvents GroupBoxPreview As System.Windows.Forms.GroupBox
    Friend WithEvents LabelPreview As System.Windows.Forms.Label
    Friend WithEvents PictureBoxPreview As System.Windows.Forms.PictureBox
    Friend WithEvents CheckBoxResizeAfterUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents ButtonTest As System.Windows.Forms.Button
    Friend WithEvents ButtonNotificationBrowse As System.Windows.Forms.Button
    Friend WithEvents TextBoxNotificationSound As System.Windows.Forms.TextBox
    Friend WithEvents LabelSoundFile As System.Windows.Forms.Label
    Friend WithEvents CheckBoxUseNotification As System.Windows.Forms.CheckBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
