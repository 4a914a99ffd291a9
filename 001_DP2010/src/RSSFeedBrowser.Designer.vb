<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RSSFeedBrowser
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RSSFeedBrowser))
        Me.LabelURL = New System.Windows.Forms.Label()
        Me.TextBoxURL = New System.Windows.Forms.TextBox()
        Me.ButtonFind = New System.Windows.Forms.Button()
        Me.LabelFeeds = New System.Windows.Forms.Label()
        Me.ListBoxFeeds = New System.Windows.Forms.ListBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelURL
        '
        Me.LabelURL.AutoSize = True
        Me.LabelURL.Location = New System.Drawing.Point(12, 15)
        Me.LabelURL.Text = "Web page or feed:"
        Me.LabelURL.Name = "LabelURL"
        Me.LabelURL.TabIndex = 0
        '
        'TextBoxURL
        '
        Me.TextBoxURL.Location = New System.Drawing.Point(110, 12)
        Me.TextBoxURL.Size = New System.Drawing.Size(317, 20)
        Me.TextBoxURL.Name = "TextBoxURL"
        Me.TextBoxURL.TabIndex = 1
        '
        'ButtonFind
        '
        Me.ButtonFind.Location = New System.Drawing.Point(433, 10)
        Me.ButtonFind.Size = New System.Drawing.Size(75, 23)
        Me.ButtonFind.Text = "Find feeds"
        Me.ButtonFind.UseVisualStyleBackColor = True
        Me.ButtonFind.Name = "ButtonFind"
        Me.ButtonFind.TabIndex = 2
        '
        'LabelFeeds
        '
        Me.LabelFeeds.AutoSize = True
        Me.LabelFeeds.Location = New System.Drawing.Point(12, 45)
        Me.LabelFeeds.Text = "Feeds found on the page:"
        Me.LabelFeeds.Name = "LabelFeeds"
        Me.LabelFeeds.TabIndex = 3
        '
        'ListBoxFeeds
        '
        Me.ListBoxFeeds.FormattingEnabled = True
        Me.ListBoxFeeds.Location = New System.Drawing.Point(15, 63)
        Me.ListBoxFeeds.Size = New System.Drawing.Size(493, 186)
        Me.ListBoxFeeds.Name = "ListBoxFeeds"
        Me.ListBoxFeeds.TabIndex = 4
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(362, 261)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 5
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
        'RSSFeedBrowser
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(520, 300)
        Me.Controls.Add(Me.LabelURL)
        Me.Controls.Add(Me.TextBoxURL)
        Me.Controls.Add(Me.ButtonFind)
        Me.Controls.Add(Me.LabelFeeds)
        Me.Controls.Add(Me.ListBoxFeeds)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RSSFeedBrowser"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find an RSS feed"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelURL As System.Windows.Forms.Label
    Friend WithEvents TextBoxURL As System.Windows.Forms.TextBox
    Friend WithEvents ButtonFind As System.Windows.Forms.Button
    Friend WithEvents LabelFeeds As System.Windows.Forms.Label
    Friend WithEvents ListBoxFeeds As System.Windows.Forms.ListBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
