<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MicrosoftOutlook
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MicrosoftOutlook))
        Me.LabelFolderName = New System.Windows.Forms.Label()
        Me.TextBoxFolderName = New System.Windows.Forms.TextBox()
        Me.LabelItemType = New System.Windows.Forms.Label()
        Me.ComboBoxItemType = New System.Windows.Forms.ComboBox()
        Me.LabelMailBack = New System.Windows.Forms.Label()
        Me.NumericUpDownMailBack = New System.Windows.Forms.NumericUpDown()
        Me.LabelMailBackUnits = New System.Windows.Forms.Label()
        Me.LabelCalendarBack = New System.Windows.Forms.Label()
        Me.NumericUpDownCalendarBack = New System.Windows.Forms.NumericUpDown()
        Me.LabelCalendarBackUnits = New System.Windows.Forms.Label()
        Me.LabelCalendarForward = New System.Windows.Forms.Label()
        Me.NumericUpDownCalendarForward = New System.Windows.Forms.NumericUpDown()
        Me.LabelCalendarForwardUnits = New System.Windows.Forms.Label()
        Me.LabelJournalBack = New System.Windows.Forms.Label()
        Me.NumericUpDownJournalBack = New System.Windows.Forms.NumericUpDown()
        Me.LabelJournalBackUnits = New System.Windows.Forms.Label()
        Me.LabelTaskBack = New System.Windows.Forms.Label()
        Me.NumericUpDownTaskBack = New System.Windows.Forms.NumericUpDown()
        Me.LabelTaskBackUnits = New System.Windows.Forms.Label()
        Me.ButtonSelectFolder = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownMailBack, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownCalendarBack, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownCalendarForward, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownJournalBack, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTaskBack, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelFolderName
        '
        Me.LabelFolderName.AutoSize = True
        Me.LabelFolderName.Location = New System.Drawing.Point(12, 18)
        Me.LabelFolderName.Text = "Folder:"
        Me.LabelFolderName.Name = "LabelFolderName"
        Me.LabelFolderName.TabIndex = 0
        '
        'TextBoxFolderName
        '
        Me.TextBoxFolderName.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxFolderName.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxFolderName.ReadOnly = True
        Me.TextBoxFolderName.Name = "TextBoxFolderName"
        Me.TextBoxFolderName.TabIndex = 1
        '
        'LabelItemType
        '
        Me.LabelItemType.AutoSize = True
        Me.LabelItemType.Location = New System.Drawing.Point(12, 45)
        Me.LabelItemType.Text = "Items:"
        Me.LabelItemType.Name = "LabelItemType"
        Me.LabelItemType.TabIndex = 2
        '
        'ComboBoxItemType
        '
        Me.ComboBoxItemType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxItemType.FormattingEnabled = True
        Me.ComboBoxItemType.Items.AddRange(New Object() {"Mail", "Calendar", "Contacts", "Journal", "Notes", "Tasks"})
        Me.ComboBoxItemType.Location = New System.Drawing.Point(150, 42)
        Me.ComboBoxItemType.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxItemType.Name = "ComboBoxItemType"
        Me.ComboBoxItemType.TabIndex = 3
        '
        'LabelMailBack
        '
        Me.LabelMailBack.AutoSize = True
        Me.LabelMailBack.Location = New System.Drawing.Point(12, 72)
        Me.LabelMailBack.Text = "Mail of the last:"
        Me.LabelMailBack.Name = "LabelMailBack"
        Me.LabelMailBack.TabIndex = 4
        '
        'NumericUpDownMailBack
        '
        Me.NumericUpDownMailBack.Location = New System.Drawing.Point(150, 69)
        Me.NumericUpDownMailBack.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.NumericUpDownMailBack.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownMailBack.Name = "NumericUpDownMailBack"
        Me.NumericUpDownMailBack.TabIndex = 5
        '
        'LabelMailBackUnits
        '
        Me.LabelMailBackUnits.AutoSize = True
        Me.LabelMailBackUnits.Location = New System.Drawing.Point(236, 72)
        Me.LabelMailBackUnits.Text = "days"
        Me.LabelMailBackUnits.Name = "LabelMailBackUnits"
        Me.LabelMailBackUnits.TabIndex = 6
        '
        'LabelCalendarBack
        '
        Me.LabelCalendarBack.AutoSize = True
        Me.LabelCalendarBack.Location = New System.Drawing.Point(12, 99)
        Me.LabelCalendarBack.Text = "Calendar, past:"
        Me.LabelCalendarBack.Name = "LabelCalendarBack"
        Me.LabelCalendarBack.TabIndex = 7
        '
        'NumericUpDownCalendarBack
        '
        Me.NumericUpDownCalendarBack.Location = New System.Drawing.Point(150, 96)
        Me.NumericUpDownCalendarBack.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.NumericUpDownCalendarBack.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownCalendarBack.Name = "NumericUpDownCalendarBack"
        Me.NumericUpDownCalendarBack.TabIndex = 8
        '
        'LabelCalendarBackUnits
        '
        Me.LabelCalendarBackUnits.AutoSize = True
        Me.LabelCalendarBackUnits.Location = New System.Drawing.Point(236, 99)
        Me.LabelCalendarBackUnits.Text = "days"
        Me.LabelCalendarBackUnits.Name = "LabelCalendarBackUnits"
        Me.LabelCalendarBackUnits.TabIndex = 9
        '
        'LabelCalendarForward
        '
        Me.LabelCalendarForward.AutoSize = True
        Me.LabelCalendarForward.Location = New System.Drawing.Point(12, 126)
        Me.LabelCalendarForward.Text = "Calendar, coming:"
        Me.LabelCalendarForward.Name = "LabelCalendarForward"
        Me.LabelCalendarForward.TabIndex = 10
        '
        'NumericUpDownCalendarForward
        '
        Me.NumericUpDownCalendarForward.Location = New System.Drawing.Point(150, 123)
        Me.NumericUpDownCalendarForward.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.NumericUpDownCalendarForward.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownCalendarForward.Name = "NumericUpDownCalendarForward"
        Me.NumericUpDownCalendarForward.TabIndex = 11
        '
        'LabelCalendarForwardUnits
        '
        Me.LabelCalendarForwardUnits.AutoSize = True
        Me.LabelCalendarForwardUnits.Location = New System.Drawing.Point(236, 126)
        Me.LabelCalendarForwardUnits.Text = "days"
        Me.LabelCalendarForwardUnits.Name = "LabelCalendarForwardUnits"
        Me.LabelCalendarForwardUnits.TabIndex = 12
        '
        'LabelJournalBack
        '
        Me.LabelJournalBack.AutoSize = True
        Me.LabelJournalBack.Location = New System.Drawing.Point(12, 153)
        Me.LabelJournalBack.Text = "Journal of the last:"
        Me.LabelJournalBack.Name = "LabelJournalBack"
        Me.LabelJournalBack.TabIndex = 13
        '
        'NumericUpDownJournalBack
        '
        Me.NumericUpDownJournalBack.Location = New System.Drawing.Point(150, 150)
        Me.NumericUpDownJournalBack.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.NumericUpDownJournalBack.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownJournalBack.Name = "NumericUpDownJournalBack"
        Me.NumericUpDownJournalBack.TabIndex = 14
        '
        'LabelJournalBackUnits
        '
        Me.LabelJournalBackUnits.AutoSize = True
        Me.LabelJournalBackUnits.Location = New System.Drawing.Point(236, 153)
        Me.LabelJournalBackUnits.Text = "days"
        Me.LabelJournalBackUnits.Name = "LabelJournalBackUnits"
        Me.LabelJournalBackUnits.TabIndex = 15
        '
        'LabelTaskBack
        '
        Me.LabelTaskBack.AutoSize = True
        Me.LabelTaskBack.Location = New System.Drawing.Point(12, 180)
        Me.LabelTaskBack.Text = "Tasks of the last:"
        Me.LabelTaskBack.Name = "LabelTaskBack"
        Me.LabelTaskBack.TabIndex = 16
        '
        'NumericUpDownTaskBack
        '
        Me.NumericUpDownTaskBack.Location = New System.Drawing.Point(150, 177)
        Me.NumericUpDownTaskBack.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.NumericUpDownTaskBack.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownTaskBack.Name = "NumericUpDownTaskBack"
        Me.NumericUpDownTaskBack.TabIndex = 17
        '
        'LabelTaskBackUnits
        '
        Me.LabelTaskBackUnits.AutoSize = True
        Me.LabelTaskBackUnits.Location = New System.Drawing.Point(236, 180)
        Me.LabelTaskBackUnits.Text = "days"
        Me.LabelTaskBackUnits.Name = "LabelTaskBackUnits"
        Me.LabelTaskBackUnits.TabIndex = 18
        '
        'ButtonSelectFolder
        '
        Me.ButtonSelectFolder.Location = New System.Drawing.Point(12, 220)
        Me.ButtonSelectFolder.Size = New System.Drawing.Size(90, 23)
        Me.ButtonSelectFolder.Text = "Select folder..."
        Me.ButtonSelectFolder.UseVisualStyleBackColor = True
        Me.ButtonSelectFolder.Name = "ButtonSelectFolder"
        Me.ButtonSelectFolder.TabIndex = 19
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 220)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 20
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
        'MicrosoftOutlook
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 259)
        Me.Controls.Add(Me.LabelFolderName)
        Me.Controls.Add(Me.TextBoxFolderName)
        Me.Controls.Add(Me.LabelItemType)
        Me.Controls.Add(Me.ComboBoxItemType)
        Me.Controls.Add(Me.LabelMailBack)
        Me.Controls.Add(Me.NumericUpDownMailBack)
        Me.Controls.Add(Me.LabelMailBackUnits)
        Me.Controls.Add(Me.LabelCalendarBack)
        Me.Controls.Add(Me.NumericUpDownCalendarBack)
        Me.Controls.Add(Me.LabelCalendarBackUnits)
        Me.Controls.Add(Me.LabelCalendarForward)
        Me.Controls.Add(Me.NumericUpDownCalendarForward)
        Me.Controls.Add(Me.LabelCalendarForwardUnits)
        Me.Controls.Add(Me.LabelJournalBack)
        Me.Controls.Add(Me.NumericUpDownJournalBack)
        Me.Controls.Add(Me.LabelJournalBackUnits)
        Me.Controls.Add(Me.LabelTaskBack)
        Me.Controls.Add(Me.NumericUpDownTaskBack)
        Me.Controls.Add(Me.LabelTaskBackUnits)
        Me.Controls.Add(Me.ButtonSelectFolder)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MicrosoftOutlook"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Microsoft Outlook folder"
        CType(Me.NumericUpDownMailBack, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownCalendarBack, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownCalendarForward, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownJournalBack, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTaskBack, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFolderName As System.Windows.Forms.Label
    Friend WithEvents TextBoxFolderName As System.Windows.Forms.TextBox
    Friend WithEvents LabelItemType As System.Windows.Forms.Label
    Friend WithEvents ComboBoxItemType As System.Windows.Forms.ComboBox
    Friend WithEvents LabelMailBack As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownMailBack As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelMailBackUnits As System.Windows.Forms.Label
    Friend WithEvents LabelCalendarBack As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownCalendarBack As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelCalendarBackUnits As System.Windows.Forms.Label
    Friend WithEvents LabelCalendarForward As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownCalendarForward As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelCalendarForwardUnits As System.Windows.Forms.Label
    Friend WithEvents LabelJournalBack As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownJournalBack As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelJournalBackUnits As System.Windows.Forms.Label
    Friend WithEvents LabelTaskBack As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTaskBack As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelTaskBackUnits As System.Windows.Forms.Label
    Friend WithEvents ButtonSelectFolder As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
