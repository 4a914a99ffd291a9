<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Twitter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Twitter))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDataRefreshContinuous = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataRefreshOnlyOnce = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckBoxDownloadUserProfileImages = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDownloadFeaturedImages = New System.Windows.Forms.CheckBox()
        Me.CheckBoxExcludeRetweets = New System.Windows.Forms.CheckBox()
        Me.GroupBoxSelection = New System.Windows.Forms.GroupBox()
        Me.TextBoxFromUser = New System.Windows.Forms.TextBox()
        Me.TextBoxQuestion = New System.Windows.Forms.TextBox()
        Me.RadioButtonTweetsFromSearchTerms = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTweetsFromUser = New System.Windows.Forms.RadioButton()
        Me.RadioButtonAll = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxSelection.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(424, 379)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 6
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
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(15, 382)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 5
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioButtonDataRefreshContinuous)
        Me.GroupBox1.Controls.Add(Me.RadioButtonDataRefreshOnlyOnce)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(17, 263)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(552, 101)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Data refresh rate"
        '
        'RadioButtonDataRefreshContinuous
        '
        Me.RadioButtonDataRefreshContinuous.AutoSize = True
        Me.RadioButtonDataRefreshContinuous.Checked = True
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
        Me.RadioButtonDataRefreshOnlyOnce.Location = New System.Drawing.Point(17, 20)
        Me.RadioButtonDataRefreshOnlyOnce.Name = "RadioButtonDataRefreshOnlyOnce"
        Me.RadioButtonDataRefreshOnlyOnce.Size = New System.Drawing.Size(217, 17)
        Me.RadioButtonDataRefreshOnlyOnce.TabIndex = 0
        Me.RadioButtonDataRefreshOnlyOnce.Text = "Only once at opening of the presentation"
        Me.RadioButtonDataRefreshOnlyOnce.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(202, 71)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(136, 69)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 3
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(41, 71)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Interval:"
        '
        'CheckBoxDownloadUserProfileImages
        '
        Me.CheckBoxDownloadUserProfileImages.AutoSize = True
        Me.CheckBoxDownloadUserProfileImages.Location = New System.Drawing.Point(17, 209)
        Me.CheckBoxDownloadUserProfileImages.Name = "CheckBoxDownloadUserProfileImages"
        Me.CheckBoxDownloadUserProfileImages.Size = New System.Drawing.Size(164, 17)
        Me.CheckBoxDownloadUserProfileImages.TabIndex = 2
        Me.CheckBoxDownloadUserProfileImages.Text = "Download user profile images"
        Me.CheckBoxDownloadUserProfileImages.UseVisualStyleBackColor = True
        '
        'CheckBoxDownloadFeaturedImages
        '
        Me.CheckBoxDownloadFeaturedImages.AutoSize = True
        Me.CheckBoxDownloadFeaturedImages.Location = New System.Drawing.Point(17, 232)
        Me.CheckBoxDownloadFeaturedImages.Name = "CheckBoxDownloadFeaturedImages"
        Me.CheckBoxDownloadFeaturedImages.Size = New System.Drawing.Size(152, 17)
        Me.CheckBoxDownloadFeaturedImages.TabIndex = 3
        Me.CheckBoxDownloadFeaturedImages.Text = "Download featured images"
        Me.CheckBoxDownloadFeaturedImages.UseVisualStyleBackColor = True
        '
        'CheckBoxExcludeRetweets
        '
        Me.CheckBoxExcludeRetweets.AutoSize = True
        Me.CheckBoxExcludeRetweets.Location = New System.Drawing.Point(17, 186)
        Me.CheckBoxExcludeRetweets.Name = "CheckBoxExcludeRetweets"
        Me.CheckBoxExcludeRetweets.Size = New System.Drawing.Size(107, 17)
        Me.CheckBoxExcludeRetweets.TabIndex = 1
        Me.CheckBoxExcludeRetweets.Text = "Exclude retweets"
        Me.CheckBoxExcludeRetweets.UseVisualStyleBackColor = True
        '
        'GroupBoxSelection
        '
        Me.GroupBoxSelection.Controls.Add(Me.TextBoxFromUser)
        Me.GroupBoxSelection.Controls.Add(Me.TextBoxQuestion)
        Me.GroupBoxSelection.Controls.Add(Me.RadioButtonTweetsFromSearchTerms)
        Me.GroupBoxSelection.Controls.Add(Me.RadioButtonTweetsFromUser)
        Me.GroupBoxSelection.Controls.Add(Me.RadioButtonAll)
        Me.GroupBoxSelection.Location = New System.Drawing.Point(17, 12)
        Me.GroupBoxSelection.Name = "GroupBoxSelection"
        Me.GroupBoxSelection.Size = New System.Drawing.Size(550, 158)
        Me.GroupBoxSelection.TabIndex = 0
        Me.GroupBoxSelection.TabStop = False
        Me.GroupBoxSelection.Text = "Selection"
        '
        'TextBoxFromUser
        '
        Me.TextBoxFromUser.Location = New System.Drawing.Point(42, 68)
        Me.TextBoxFromUser.Name = "TextBoxFromUser"
        Me.TextBoxFromUser.Size = New System.Drawing.Size(494, 20)
        Me.TextBoxFromUser.TabIndex = 2
        '
        'TextBoxQuestion
        '
        Me.TextBoxQuestion.Location = New System.Drawing.Point(42, 119)
        Me.TextBoxQuestion.Name = "TextBoxQuestion"
        Me.TextBoxQuestion.Size = New System.Drawing.Size(494, 20)
        Me.TextBoxQuestion.TabIndex = 4
        '
        'RadioButtonTweetsFromSearchTerms
        '
        Me.RadioButtonTweetsFromSearchTerms.AutoSize = True
        Me.RadioButtonTweetsFromSearchTerms.Location = New System.Drawing.Point(15, 96)
        Me.RadioButtonTweetsFromSearchTerms.Name = "RadioButtonTweetsFromSearchTerms"
        Me.RadioButtonTweetsFromSearchTerms.Size = New System.Drawing.Size(162, 17)
        Me.RadioButtonTweetsFromSearchTerms.TabIndex = 3
        Me.RadioButtonTweetsFromSearchTerms.TabStop = True
        Me.RadioButtonTweetsFromSearchTerms.Text = "Tweets with this search term:"
        Me.RadioButtonTweetsFromSearchTerms.UseVisualStyleBackColor = True
        '
        'RadioButtonTweetsFromUser
        '
        Me.RadioButtonTweetsFromUser.AutoSize = True
        Me.RadioButtonTweetsFromUser.Location = New System.Drawing.Point(15, 45)
        Me.RadioButtonTweetsFromUser.Name = "RadioButtonTweetsFromUser"
        Me.RadioButtonTweetsFromUser.Size = New System.Drawing.Size(128, 17)
        Me.RadioButtonTweetsFromUser.TabIndex = 1
        Me.RadioButtonTweetsFromUser.TabStop = True
        Me.RadioButtonTweetsFromUser.Text = "Tweets from this user:"
        Me.RadioButtonTweetsFromUser.UseVisualStyleBackColor = True
        '
        'RadioButtonAll
        '
        Me.RadioButtonAll.AutoSize = True
        Me.RadioButtonAll.Location = New System.Drawing.Point(15, 22)
        Me.RadioButtonAll.Name = "RadioButtonAll"
        Me.RadioButtonAll.Size = New System.Drawing.Size(201, 17)
        Me.RadioButtonAll.TabIndex = 0
        Me.RadioButtonAll.TabStop = True
        Me.RadioButtonAll.Text = "Everything from my Twitter news feed"
        Me.RadioButtonAll.UseVisualStyleBackColor = True
        '
        'Twitter
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(584, 424)
        Me.Controls.Add(Me.GroupBoxSelection)
        Me.Controls.Add(Me.CheckBoxExcludeRetweets)
        Me.Controls.Add(Me.CheckBoxDownloadFeaturedImages)
        Me.Controls.Add(Me.CheckBoxDownloadUserProfileImages)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "Twitter"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Twitter"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSelection.ResumeLayout(False)
        Me.GroupBoxSelection.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonDataRefreshContinuous As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDataRefreshOnlyOnce As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxDownloadUserProfileImages As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDownloadFeaturedImages As System.Windows.Forms.CheckBox
    Private WithEvents twitterSelectCommand1 As System.Data.CData.Twitter.TwitterCommand
    Private WithEvents twitterInsertCommand1 As System.Data.CData.Twitter.TwitterCommand
    Private WithEvents twitterUpdateCommand1 As System.Data.CData.Twitter.TwitterCommand
    Private WithEvents twitterDeleteCommand1 As System.Data.CData.Twitter.TwitterCommand
    Private WithEvents TwitterDataAdapter1 As System.Data.CData.Twitter.TwitterDataAdapter
    Friend WithEvents CheckBoxExcludeRetweets As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxSelection As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxFromUser As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxQuestion As System.Windows.Forms.TextBox
    Friend WithEvents RadioButtonTweetsFromSearchTerms As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTweetsFromUser As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonAll As System.Windows.Forms.RadioButton

End Class
