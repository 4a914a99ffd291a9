<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SnapshotGenerationSaveAs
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SnapshotGenerationSaveAs))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ComboBoxFileFormat = New System.Windows.Forms.ComboBox()
        Me.LabelFileFormat = New System.Windows.Forms.Label()
        Me.ButtonBrowseTargetFolder = New System.Windows.Forms.Button()
        Me.TextBoxTargetFolder = New System.Windows.Forms.TextBox()
        Me.LabelWorkingFolder = New System.Windows.Forms.Label()
        Me.CheckBoxClearTargetFolder = New System.Windows.Forms.CheckBox()
        Me.TextBoxMasterConnection = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LabelFileNamePreviewValue = New System.Windows.Forms.Label()
        Me.LabelFileNamePreview = New System.Windows.Forms.Label()
        Me.TextBoxFilenameSuffix = New System.Windows.Forms.TextBox()
        Me.TextBoxFilenamePrefix = New System.Windows.Forms.TextBox()
        Me.LabelFileNameSuffix = New System.Windows.Forms.Label()
        Me.LabelFilenamePrefix = New System.Windows.Forms.Label()
        Me.ComboBoxFilenameColumn = New System.Windows.Forms.ComboBox()
        Me.LabelFilenameColumn = New System.Windows.Forms.Label()
        Me.LabelMasterConnection = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(444, 574)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Enabled = False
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
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = My.Resources.iStock_000003996154Medium
        Me.PictureBox1.Location = New System.Drawing.Point(-672, -298)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1903, 528)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ComboBoxFileFormat)
        Me.Panel1.Controls.Add(Me.LabelFileFormat)
        Me.Panel1.Controls.Add(Me.ButtonBrowseTargetFolder)
        Me.Panel1.Controls.Add(Me.TextBoxTargetFolder)
        Me.Panel1.Controls.Add(Me.LabelWorkingFolder)
        Me.Panel1.Controls.Add(Me.CheckBoxClearTargetFolder)
        Me.Panel1.Controls.Add(Me.TextBoxMasterConnection)
        Me.Panel1.Controls.Add(Me.GroupBox1)
        Me.Panel1.Controls.Add(Me.ComboBoxFilenameColumn)
        Me.Panel1.Controls.Add(Me.LabelFilenameColumn)
        Me.Panel1.Controls.Add(Me.LabelMasterConnection)
        Me.Panel1.Controls.Add(Me.ProgressBar1)
        Me.Panel1.Location = New System.Drawing.Point(0, 186)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(608, 377)
        Me.Panel1.TabIndex = 20
        '
        'ComboBoxFileFormat
        '
        Me.ComboBoxFileFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFileFormat.FormattingEnabled = True
        Me.ComboBoxFileFormat.Items.AddRange(New Object() {"PPTX PowerPoint Presentation", "PPSX PowerPoint Slide Show", "PDF Document", "JPG", "PNG", "MP4 Video", "WMV Video"})
        Me.ComboBoxFileFormat.Location = New System.Drawing.Point(137, 111)
        Me.ComboBoxFileFormat.Name = "ComboBoxFileFormat"
        Me.ComboBoxFileFormat.Size = New System.Drawing.Size(449, 21)
        Me.ComboBoxFileFormat.TabIndex = 4
        '
        'LabelFileFormat
        '
        Me.LabelFileFormat.AutoSize = True
        Me.LabelFileFormat.Location = New System.Drawing.Point(14, 114)
        Me.LabelFileFormat.Name = "LabelFileFormat"
        Me.LabelFileFormat.Size = New System.Drawing.Size(58, 13)
        Me.LabelFileFormat.TabIndex = 34
        Me.LabelFileFormat.Text = "File format:"
        '
        'ButtonBrowseTargetFolder
        '
        Me.ButtonBrowseTargetFolder.Location = New System.Drawing.Point(511, 82)
        Me.ButtonBrowseTargetFolder.Name = "ButtonBrowseTargetFolder"
        Me.ButtonBrowseTargetFolder.Size = New System.Drawing.Size(75, 23)
        Me.ButtonBrowseTargetFolder.TabIndex = 3
        Me.ButtonBrowseTargetFolder.Text = "Browse"
        Me.ButtonBrowseTargetFolder.UseVisualStyleBackColor = True
        '
        'TextBoxTargetFolder
        '
        Me.TextBoxTargetFolder.Location = New System.Drawing.Point(137, 83)
        Me.TextBoxTargetFolder.Name = "TextBoxTargetFolder"
        Me.TextBoxTargetFolder.Size = New System.Drawing.Size(368, 20)
        Me.TextBoxTargetFolder.TabIndex = 2
        '
        'LabelWorkingFolder
        '
        Me.LabelWorkingFolder.AutoSize = True
        Me.LabelWorkingFolder.Location = New System.Drawing.Point(14, 86)
        Me.LabelWorkingFolder.Name = "LabelWorkingFolder"
        Me.LabelWorkingFolder.Size = New System.Drawing.Size(70, 13)
        Me.LabelWorkingFolder.TabIndex = 32
        Me.LabelWorkingFolder.Text = "Target folder:"
        '
        'CheckBoxClearTargetFolder
        '
        Me.CheckBoxClearTargetFolder.AutoSize = True
        Me.CheckBoxClearTargetFolder.Location = New System.Drawing.Point(137, 150)
        Me.CheckBoxClearTargetFolder.Name = "CheckBoxClearTargetFolder"
        Me.CheckBoxClearTargetFolder.Size = New System.Drawing.Size(265, 17)
        Me.CheckBoxClearTargetFolder.TabIndex = 5
        Me.CheckBoxClearTargetFolder.Text = "First delete all subfolders and files from target folder"
        Me.CheckBoxClearTargetFolder.UseVisualStyleBackColor = True
        '
        'TextBoxMasterConnection
        '
        Me.TextBoxMasterConnection.Location = New System.Drawing.Point(137, 28)
        Me.TextBoxMasterConnection.Name = "TextBoxMasterConnection"
        Me.TextBoxMasterConnection.Size = New System.Drawing.Size(449, 20)
        Me.TextBoxMasterConnection.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LabelFileNamePreviewValue)
        Me.GroupBox1.Controls.Add(Me.LabelFileNamePreview)
        Me.GroupBox1.Controls.Add(Me.TextBoxFilenameSuffix)
        Me.GroupBox1.Controls.Add(Me.TextBoxFilenamePrefix)
        Me.GroupBox1.Controls.Add(Me.LabelFileNameSuffix)
        Me.GroupBox1.Controls.Add(Me.LabelFilenamePrefix)
        Me.GroupBox1.Location = New System.Drawing.Point(17, 182)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(569, 143)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filename formatting"
        '
        'LabelFileNamePreviewValue
        '
        Me.LabelFileNamePreviewValue.Location = New System.Drawing.Point(120, 86)
        Me.LabelFileNamePreviewValue.Name = "LabelFileNamePreviewValue"
        Me.LabelFileNamePreviewValue.Size = New System.Drawing.Size(443, 48)
        Me.LabelFileNamePreviewValue.TabIndex = 5
        Me.LabelFileNamePreviewValue.Text = "%filename%"
        '
        'LabelFileNamePreview
        '
        Me.LabelFileNamePreview.AutoSize = True
        Me.LabelFileNamePreview.Location = New System.Drawing.Point(22, 86)
        Me.LabelFileNamePreview.Name = "LabelFileNamePreview"
        Me.LabelFileNamePreview.Size = New System.Drawing.Size(45, 13)
        Me.LabelFileNamePreview.TabIndex = 4
        Me.LabelFileNamePreview.Text = "Sample:"
        '
        'TextBoxFilenameSuffix
        '
        Me.TextBoxFilenameSuffix.Location = New System.Drawing.Point(120, 51)
        Me.TextBoxFilenameSuffix.Name = "TextBoxFilenameSuffix"
        Me.TextBoxFilenameSuffix.Size = New System.Drawing.Size(440, 20)
        Me.TextBoxFilenameSuffix.TabIndex = 1
        '
        'TextBoxFilenamePrefix
        '
        Me.TextBoxFilenamePrefix.Location = New System.Drawing.Point(120, 23)
        Me.TextBoxFilenamePrefix.Name = "TextBoxFilenamePrefix"
        Me.TextBoxFilenamePrefix.Size = New System.Drawing.Size(440, 20)
        Me.TextBoxFilenamePrefix.TabIndex = 0
        '
        'LabelFileNameSuffix
        '
        Me.LabelFileNameSuffix.AutoSize = True
        Me.LabelFileNameSuffix.Location = New System.Drawing.Point(22, 54)
        Me.LabelFileNameSuffix.Name = "LabelFileNameSuffix"
        Me.LabelFileNameSuffix.Size = New System.Drawing.Size(36, 13)
        Me.LabelFileNameSuffix.TabIndex = 1
        Me.LabelFileNameSuffix.Text = "Suffix:"
        '
        'LabelFilenamePrefix
        '
        Me.LabelFilenamePrefix.AutoSize = True
        Me.LabelFilenamePrefix.Location = New System.Drawing.Point(22, 26)
        Me.LabelFilenamePrefix.Name = "LabelFilenamePrefix"
        Me.LabelFilenamePrefix.Size = New System.Drawing.Size(36, 13)
        Me.LabelFilenamePrefix.TabIndex = 0
        Me.LabelFilenamePrefix.Text = "Prefix:"
        '
        'ComboBoxFilenameColumn
        '
        Me.ComboBoxFilenameColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFilenameColumn.FormattingEnabled = True
        Me.ComboBoxFilenameColumn.Location = New System.Drawing.Point(137, 56)
        Me.ComboBoxFilenameColumn.Name = "ComboBoxFilenameColumn"
        Me.ComboBoxFilenameColumn.Size = New System.Drawing.Size(449, 21)
        Me.ComboBoxFilenameColumn.TabIndex = 1
        '
        'LabelFilenameColumn
        '
        Me.LabelFilenameColumn.AutoSize = True
        Me.LabelFilenameColumn.Location = New System.Drawing.Point(14, 59)
        Me.LabelFilenameColumn.Name = "LabelFilenameColumn"
        Me.LabelFilenameColumn.Size = New System.Drawing.Size(105, 13)
        Me.LabelFilenameColumn.TabIndex = 26
        Me.LabelFilenameColumn.Text = "Column for Filename:"
        '
        'LabelMasterConnection
        '
        Me.LabelMasterConnection.AutoSize = True
        Me.LabelMasterConnection.Location = New System.Drawing.Point(14, 31)
        Me.LabelMasterConnection.Name = "LabelMasterConnection"
        Me.LabelMasterConnection.Size = New System.Drawing.Size(98, 13)
        Me.LabelMasterConnection.TabIndex = 25
        Me.LabelMasterConnection.Text = "Master connection:"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(17, 346)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(571, 23)
        Me.ProgressBar1.TabIndex = 6
        Me.ProgressBar1.Visible = False
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.Description = "Where to store the generated documents?"
        '
        'SnapshotGenerationSaveAs
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(602, 615)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SnapshotGenerationSaveAs"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Snapshot Save As"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelMasterConnection As System.Windows.Forms.Label
    Friend WithEvents ComboBoxFilenameColumn As System.Windows.Forms.ComboBox
    Friend WithEvents LabelFilenameColumn As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LabelFileNamePreviewValue As System.Windows.Forms.Label
    Friend WithEvents LabelFileNamePreview As System.Windows.Forms.Label
    Friend WithEvents TextBoxFilenameSuffix As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFilenamePrefix As System.Windows.Forms.TextBox
    Friend WithEvents LabelFileNameSuffix As System.Windows.Forms.Label
    Friend WithEvents LabelFilenamePrefix As System.Windows.Forms.Label
    Friend WithEvents TextBoxMasterConnection As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxTargetFolder As System.Windows.Forms.TextBox
    Friend WithEvents LabelWorkingFolder As System.Windows.Forms.Label
    Friend WithEvents CheckBoxClearTargetFolder As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonBrowseTargetFolder As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ComboBoxFileFormat As System.Windows.Forms.ComboBox
    Friend WithEvents LabelFileFormat As System.Windows.Forms.Label
End Class
