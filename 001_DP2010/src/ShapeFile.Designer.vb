<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShapeFile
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShapeFile))
        Me.LabelConnection = New System.Windows.Forms.Label()
        Me.ComboBoxConnections = New System.Windows.Forms.ComboBox()
        Me.LabelColumn = New System.Windows.Forms.Label()
        Me.ComboBoxColumns = New System.Windows.Forms.ComboBox()
        Me.LabelRowNumber = New System.Windows.Forms.Label()
        Me.NumericUpDownRowNumber = New System.Windows.Forms.NumericUpDown()
        Me.LabelPreviewCaption = New System.Windows.Forms.Label()
        Me.LabelPreview = New System.Windows.Forms.Label()
        Me.GroupBoxColumnContains = New System.Windows.Forms.GroupBox()
        Me.RadioButtonFolderFilenameExtension = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFolderFilename = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFilenameExtension = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFilenameOnly = New System.Windows.Forms.RadioButton()
        Me.LabelFolder = New System.Windows.Forms.Label()
        Me.TextBoxFolder = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.LabelExtension = New System.Windows.Forms.Label()
        Me.TextBoxExtension = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GroupBoxColumnContains.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelConnection
        '
        Me.LabelConnection.AutoSize = True
        Me.LabelConnection.Location = New System.Drawing.Point(9, 15)
        Me.LabelConnection.Text = "Connection:"
        Me.LabelConnection.Name = "LabelConnection"
        Me.LabelConnection.TabIndex = 0
        '
        'ComboBoxConnections
        '
        Me.ComboBoxConnections.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxConnections.FormattingEnabled = True
        Me.ComboBoxConnections.Location = New System.Drawing.Point(110, 12)
        Me.ComboBoxConnections.Size = New System.Drawing.Size(330, 21)
        Me.ComboBoxConnections.Name = "ComboBoxConnections"
        Me.ComboBoxConnections.TabIndex = 1
        '
        'LabelColumn
        '
        Me.LabelColumn.AutoSize = True
        Me.LabelColumn.Location = New System.Drawing.Point(9, 42)
        Me.LabelColumn.Text = "Column:"
        Me.LabelColumn.Name = "LabelColumn"
        Me.LabelColumn.TabIndex = 2
        '
        'ComboBoxColumns
        '
        Me.ComboBoxColumns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxColumns.FormattingEnabled = True
        Me.ComboBoxColumns.Location = New System.Drawing.Point(110, 39)
        Me.ComboBoxColumns.Size = New System.Drawing.Size(330, 21)
        Me.ComboBoxColumns.Name = "ComboBoxColumns"
        Me.ComboBoxColumns.TabIndex = 3
        '
        'LabelRowNumber
        '
        Me.LabelRowNumber.AutoSize = True
        Me.LabelRowNumber.Location = New System.Drawing.Point(9, 69)
        Me.LabelRowNumber.Text = "Row:"
        Me.LabelRowNumber.Name = "LabelRowNumber"
        Me.LabelRowNumber.TabIndex = 4
        '
        'NumericUpDownRowNumber
        '
        Me.NumericUpDownRowNumber.Location = New System.Drawing.Point(110, 66)
        Me.NumericUpDownRowNumber.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownRowNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownRowNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowNumber.Name = "NumericUpDownRowNumber"
        Me.NumericUpDownRowNumber.TabIndex = 5
        '
        'LabelPreviewCaption
        '
        Me.LabelPreviewCaption.AutoSize = True
        Me.LabelPreviewCaption.Location = New System.Drawing.Point(9, 96)
        Me.LabelPreviewCaption.Text = "Preview:"
        Me.LabelPreviewCaption.Name = "LabelPreviewCaption"
        Me.LabelPreviewCaption.TabIndex = 6
        '
        'LabelPreview
        '
        Me.LabelPreview.AutoEllipsis = True
        Me.LabelPreview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LabelPreview.Location = New System.Drawing.Point(110, 94)
        Me.LabelPreview.Size = New System.Drawing.Size(330, 20)
        Me.LabelPreview.Name = "LabelPreview"
        Me.LabelPreview.TabIndex = 7
        '
        'GroupBoxColumnContains
        '
        Me.GroupBoxColumnContains.Controls.Add(Me.RadioButtonFolderFilenameExtension)
        Me.GroupBoxColumnContains.Controls.Add(Me.RadioButtonFolderFilename)
        Me.GroupBoxColumnContains.Controls.Add(Me.RadioButtonFilenameExtension)
        Me.GroupBoxColumnContains.Controls.Add(Me.RadioButtonFilenameOnly)
        Me.GroupBoxColumnContains.Controls.Add(Me.LabelFolder)
        Me.GroupBoxColumnContains.Controls.Add(Me.TextBoxFolder)
        Me.GroupBoxColumnContains.Controls.Add(Me.ButtonBrowse)
        Me.GroupBoxColumnContains.Controls.Add(Me.LabelExtension)
        Me.GroupBoxColumnContains.Controls.Add(Me.TextBoxExtension)
        Me.GroupBoxColumnContains.Location = New System.Drawing.Point(9, 128)
        Me.GroupBoxColumnContains.Size = New System.Drawing.Size(431, 132)
        Me.GroupBoxColumnContains.TabStop = False
        Me.GroupBoxColumnContains.Text = "The column holds"
        Me.GroupBoxColumnContains.Name = "GroupBoxColumnContains"
        Me.GroupBoxColumnContains.TabIndex = 8
        '
        'RadioButtonFolderFilenameExtension
        '
        Me.RadioButtonFolderFilenameExtension.AutoSize = True
        Me.RadioButtonFolderFilenameExtension.Checked = True
        Me.RadioButtonFolderFilenameExtension.Location = New System.Drawing.Point(9, 19)
        Me.RadioButtonFolderFilenameExtension.Text = "Folder, file name and extension"
        Me.RadioButtonFolderFilenameExtension.UseVisualStyleBackColor = True
        Me.RadioButtonFolderFilenameExtension.Name = "RadioButtonFolderFilenameExtension"
        Me.RadioButtonFolderFilenameExtension.TabIndex = 0
        '
        'RadioButtonFolderFilename
        '
        Me.RadioButtonFolderFilename.AutoSize = True
        Me.RadioButtonFolderFilename.Location = New System.Drawing.Point(9, 42)
        Me.RadioButtonFolderFilename.Text = "Folder and file name"
        Me.RadioButtonFolderFilename.UseVisualStyleBackColor = True
        Me.RadioButtonFolderFilename.Name = "RadioButtonFolderFilename"
        Me.RadioButtonFolderFilename.TabIndex = 1
        '
        'RadioButtonFilenameExtension
        '
        Me.RadioButtonFilenameExtension.AutoSize = True
        Me.RadioButtonFilenameExtension.Location = New System.Drawing.Point(220, 19)
        Me.RadioButtonFilenameExtension.Text = "File name and extension"
        Me.RadioButtonFilenameExtension.UseVisualStyleBackColor = True
        Me.RadioButtonFilenameExtension.Name = "RadioButtonFilenameExtension"
        Me.RadioButtonFilenameExtension.TabIndex = 2
        '
        'RadioButtonFilenameOnly
        '
        Me.RadioButtonFilenameOnly.AutoSize = True
        Me.RadioButtonFilenameOnly.Location = New System.Drawing.Point(220, 42)
        Me.RadioButtonFilenameOnly.Text = "File name only"
        Me.RadioButtonFilenameOnly.UseVisualStyleBackColor = True
        Me.RadioButtonFilenameOnly.Name = "RadioButtonFilenameOnly"
        Me.RadioButtonFilenameOnly.TabIndex = 3
        '
        'LabelFolder
        '
        Me.LabelFolder.AutoSize = True
        Me.LabelFolder.Location = New System.Drawing.Point(9, 72)
        Me.LabelFolder.Text = "Folder:"
        Me.LabelFolder.Name = "LabelFolder"
        Me.LabelFolder.TabIndex = 4
        '
        'TextBoxFolder
        '
        Me.TextBoxFolder.Location = New System.Drawing.Point(90, 69)
        Me.TextBoxFolder.Size = New System.Drawing.Size(250, 20)
        Me.TextBoxFolder.Name = "TextBoxFolder"
        Me.TextBoxFolder.TabIndex = 5
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(346, 67)
        Me.ButtonBrowse.Size = New System.Drawing.Size(75, 23)
        Me.ButtonBrowse.Text = "Browse..."
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.TabIndex = 6
        '
        'LabelExtension
        '
        Me.LabelExtension.AutoSize = True
        Me.LabelExtension.Location = New System.Drawing.Point(9, 101)
        Me.LabelExtension.Text = "Extension:"
        Me.LabelExtension.Name = "LabelExtension"
        Me.LabelExtension.TabIndex = 7
        '
        'TextBoxExtension
        '
        Me.TextBoxExtension.Location = New System.Drawing.Point(90, 98)
        Me.TextBoxExtension.Size = New System.Drawing.Size(80, 20)
        Me.TextBoxExtension.Name = "TextBoxExtension"
        Me.TextBoxExtension.TabIndex = 8
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(322, 301)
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
        'ShapeFile
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(480, 340)
        Me.Controls.Add(Me.LabelConnection)
        Me.Controls.Add(Me.ComboBoxConnections)
        Me.Controls.Add(Me.LabelColumn)
        Me.Controls.Add(Me.ComboBoxColumns)
        Me.Controls.Add(Me.LabelRowNumber)
        Me.Controls.Add(Me.NumericUpDownRowNumber)
        Me.Controls.Add(Me.LabelPreviewCaption)
        Me.Controls.Add(Me.LabelPreview)
        Me.Controls.Add(Me.GroupBoxColumnContains)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ShapeFile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "File"
        CType(Me.NumericUpDownRowNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxColumnContains.ResumeLayout(False)
        Me.GroupBoxColumnContains.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxConnections As System.Windows.Forms.ComboBox
    Friend WithEvents LabelColumn As System.Windows.Forms.Label
    Friend WithEvents ComboBoxColumns As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRowNumber As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRowNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelPreviewCaption As System.Windows.Forms.Label
    Friend WithEvents LabelPreview As System.Windows.Forms.Label
    Friend WithEvents GroupBoxColumnContains As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonFolderFilenameExtension As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFolderFilename As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFilenameExtension As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFilenameOnly As System.Windows.Forms.RadioButton
    Friend WithEvents LabelFolder As System.Windows.Forms.Label
    Friend WithEvents TextBoxFolder As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents LabelExtension As System.Windows.Forms.Label
    Friend WithEvents TextBoxExtension As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
