Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SnapshotGeneration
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SnapshotGeneration))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.CheckBoxShapesPopulated = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSavedAsTemporaryPresentation = New System.Windows.Forms.CheckBox()
        Me.CheckBoxOpenedAsTemporaryPresentation = New System.Windows.Forms.CheckBox()
        Me.BusyIndicatorControl1 = New DP2010.BusyIndicatorControl()
        Me.CheckBoxConnectionRefreshed = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDataScrollingCompleted = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDataPointSettingsRemoved = New System.Windows.Forms.CheckBox()
        Me.CheckBoxFinalized = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(626, 345)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 2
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
        Me.PictureBox1.Image = Global.DP2010.My.Resources.Resources.openconnections
        Me.PictureBox1.Location = New System.Drawing.Point(-3, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(788, 171)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(47, 187)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(725, 28)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Generating snapshot"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(50, 310)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(719, 23)
        Me.ProgressBar1.TabIndex = 11
        '
        'CheckBoxShapesPopulated
        '
        Me.CheckBoxShapesPopulated.AutoSize = True
        Me.CheckBoxShapesPopulated.Enabled = False
        Me.CheckBoxShapesPopulated.Location = New System.Drawing.Point(50, 252)
        Me.CheckBoxShapesPopulated.Name = "CheckBoxShapesPopulated"
        Me.CheckBoxShapesPopulated.Size = New System.Drawing.Size(104, 17)
        Me.CheckBoxShapesPopulated.TabIndex = 12
        Me.CheckBoxShapesPopulated.Text = "Shapes updated"
        Me.CheckBoxShapesPopulated.UseVisualStyleBackColor = True
        '
        'CheckBoxSavedAsTemporaryPresentation
        '
        Me.CheckBoxSavedAsTemporaryPresentation.AutoSize = True
        Me.CheckBoxSavedAsTemporaryPresentation.Enabled = False
        Me.CheckBoxSavedAsTemporaryPresentation.Location = New System.Drawing.Point(50, 275)
        Me.CheckBoxSavedAsTemporaryPresentation.Name = "CheckBoxSavedAsTemporaryPresentation"
        Me.CheckBoxSavedAsTemporaryPresentation.Size = New System.Drawing.Size(181, 17)
        Me.CheckBoxSavedAsTemporaryPresentation.TabIndex = 13
        Me.CheckBoxSavedAsTemporaryPresentation.Text = "Saved as temporary presentation"
        Me.CheckBoxSavedAsTemporaryPresentation.UseVisualStyleBackColor = True
        '
        'CheckBoxOpenedAsTemporaryPresentation
        '
        Me.CheckBoxOpenedAsTemporaryPresentation.AutoSize = True
        Me.CheckBoxOpenedAsTemporaryPresentation.Enabled = False
        Me.CheckBoxOpenedAsTemporaryPresentation.Location = New System.Drawing.Point(415, 229)
        Me.CheckBoxOpenedAsTemporaryPresentation.Name = "CheckBoxOpenedAsTemporaryPresentation"
        Me.CheckBoxOpenedAsTemporaryPresentation.Size = New System.Drawing.Size(176, 17)
        Me.CheckBoxOpenedAsTemporaryPresentation.TabIndex = 14
        Me.CheckBoxOpenedAsTemporaryPresentation.Text = "Temporary presentation opened"
        Me.CheckBoxOpenedAsTemporaryPresentation.UseVisualStyleBackColor = True
        '
        'BusyIndicatorControl1
        '
        Me.BusyIndicatorControl1.AutoSize = True
        Me.BusyIndicatorControl1.BackColor = System.Drawing.Color.Transparent
        Me.BusyIndicatorControl1.Interval = 60
        Me.BusyIndicatorControl1.Location = New System.Drawing.Point(13, 187)
        Me.BusyIndicatorControl1.MinimumSize = New System.Drawing.Size(28, 28)
        Me.BusyIndicatorControl1.Name = "BusyIndicatorControl1"
        Me.BusyIndicatorControl1.Rotation = DP2010.BusyIndicatorControl.Direction.CLOCKWISE
        Me.BusyIndicatorControl1.Size = New System.Drawing.Size(28, 28)
        Me.BusyIndicatorControl1.StartAngle = 270
        Me.BusyIndicatorControl1.TabIndex = 9
        Me.BusyIndicatorControl1.TickColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(58, Byte), Integer))
        '
        'CheckBoxConnectionRefreshed
        '
        Me.CheckBoxConnectionRefreshed.AutoSize = True
        Me.CheckBoxConnectionRefreshed.Enabled = False
        Me.CheckBoxConnectionRefreshed.Location = New System.Drawing.Point(50, 229)
        Me.CheckBoxConnectionRefreshed.Name = "CheckBoxConnectionRefreshed"
        Me.CheckBoxConnectionRefreshed.Size = New System.Drawing.Size(132, 17)
        Me.CheckBoxConnectionRefreshed.TabIndex = 15
        Me.CheckBoxConnectionRefreshed.Text = "Connections refreshed"
        Me.CheckBoxConnectionRefreshed.UseVisualStyleBackColor = True
        '
        'CheckBoxDataScrollingCompleted
        '
        Me.CheckBoxDataScrollingCompleted.AutoSize = True
        Me.CheckBoxDataScrollingCompleted.Enabled = False
        Me.CheckBoxDataScrollingCompleted.Location = New System.Drawing.Point(415, 252)
        Me.CheckBoxDataScrollingCompleted.Name = "CheckBoxDataScrollingCompleted"
        Me.CheckBoxDataScrollingCompleted.Size = New System.Drawing.Size(142, 17)
        Me.CheckBoxDataScrollingCompleted.TabIndex = 16
        Me.CheckBoxDataScrollingCompleted.Text = "Data scrolling completed"
        Me.CheckBoxDataScrollingCompleted.UseVisualStyleBackColor = True
        '
        'CheckBoxDataPointSettingsRemoved
        '
        Me.CheckBoxDataPointSettingsRemoved.AutoSize = True
        Me.CheckBoxDataPointSettingsRemoved.Enabled = False
        Me.CheckBoxDataPointSettingsRemoved.Location = New System.Drawing.Point(415, 275)
        Me.CheckBoxDataPointSettingsRemoved.Name = "CheckBoxDataPointSettingsRemoved"
        Me.CheckBoxDataPointSettingsRemoved.Size = New System.Drawing.Size(123, 17)
        Me.CheckBoxDataPointSettingsRemoved.TabIndex = 17
        Me.CheckBoxDataPointSettingsRemoved.Text = "%1 settings removed"
        Me.CheckBoxDataPointSettingsRemoved.UseVisualStyleBackColor = True
        '
        'CheckBoxFinalized
        '
        Me.CheckBoxFinalized.AutoSize = True
        Me.CheckBoxFinalized.Enabled = False
        Me.CheckBoxFinalized.Location = New System.Drawing.Point(415, 357)
        Me.CheckBoxFinalized.Name = "CheckBoxFinalized"
        Me.CheckBoxFinalized.Size = New System.Drawing.Size(67, 17)
        Me.CheckBoxFinalized.TabIndex = 18
        Me.CheckBoxFinalized.Text = "Finalized"
        Me.CheckBoxFinalized.UseVisualStyleBackColor = True
        Me.CheckBoxFinalized.Visible = False
        '
        'SnapshotGeneration
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(784, 386)
        Me.Controls.Add(Me.CheckBoxFinalized)
        Me.Controls.Add(Me.CheckBoxDataPointSettingsRemoved)
        Me.Controls.Add(Me.CheckBoxDataScrollingCompleted)
        Me.Controls.Add(Me.CheckBoxConnectionRefreshed)
        Me.Controls.Add(Me.CheckBoxOpenedAsTemporaryPresentation)
        Me.Controls.Add(Me.CheckBoxSavedAsTemporaryPresentation)
        Me.Controls.Add(Me.CheckBoxShapesPopulated)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BusyIndicatorControl1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SnapshotGeneration"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Snapshot"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As Windows.Forms.PictureBox
    Friend WithEvents BusyIndicatorControl1 As BusyIndicatorControl
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents ProgressBar1 As Windows.Forms.ProgressBar
    Friend WithEvents CheckBoxShapesPopulated As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSavedAsTemporaryPresentation As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxOpenedAsTemporaryPresentation As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxConnectionRefreshed As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDataScrollingCompleted As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDataPointSettingsRemoved As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFinalized As Windows.Forms.CheckBox
End Class
