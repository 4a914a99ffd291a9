<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicNews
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DynamicNews))
        Me.TextBoxRSSURL = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Rss1 = New nsoftware.IPWorksSSL.Rsss(Me.components)
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.LabelRSS = New System.Windows.Forms.Label()
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.CheckBoxUseWithPicturesOnly = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRemoveUnexistPictures = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDownloadImagesLocally = New System.Windows.Forms.CheckBox()
        Me.GroupBoxProxy = New System.Windows.Forms.GroupBox()
        Me.LabelNoRowText = New System.Windows.Forms.Label()
        Me.TextBoxProxyPassword = New System.Windows.Forms.TextBox()
        Me.LabelEmptyText = New System.Windows.Forms.Label()
        Me.LabelSuffixText = New System.Windows.Forms.Label()
        Me.TextBoxProxyUsername = New System.Windows.Forms.TextBox()
        Me.TextBoxProxyPort = New System.Windows.Forms.TextBox()
        Me.TextBoxProxyServer = New System.Windows.Forms.TextBox()
        Me.LabelPrefixText = New System.Windows.Forms.Label()
        Me.CheckBoxUseProxy = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxProxy.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBoxRSSURL
        '
        Me.TextBoxRSSURL.Location = New System.Drawing.Point(114, 12)
        Me.TextBoxRSSURL.Multiline = True
        Me.TextBoxRSSURL.Name = "TextBoxRSSURL"
        Me.TextBoxRSSURL.Size = New System.Drawing.Size(453, 56)
        Me.TextBoxRSSURL.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(424, 403)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 8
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
        'Rss1
        '
        Me.Rss1.About = "IP*Works! SSL V9 [Build 5849]"
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(15, 161)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(553, 54)
        Me.GroupBoxRefreshRate.TabIndex = 5
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(177, 21)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 2
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(111, 19)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 0
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'LabelRefreshRate
        '
        Me.LabelRefreshRate.AutoSize = True
        Me.LabelRefreshRate.Location = New System.Drawing.Point(11, 21)
        Me.LabelRefreshRate.Name = "LabelRefreshRate"
        Me.LabelRefreshRate.Size = New System.Drawing.Size(45, 13)
        Me.LabelRefreshRate.TabIndex = 0
        Me.LabelRefreshRate.Text = "Interval:"
        '
        'LabelRSS
        '
        Me.LabelRSS.AutoSize = True
        Me.LabelRSS.Location = New System.Drawing.Point(12, 15)
        Me.LabelRSS.Name = "LabelRSS"
        Me.LabelRSS.Size = New System.Drawing.Size(57, 13)
        Me.LabelRSS.TabIndex = 23
        Me.LabelRSS.Text = "RSS URL:"
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(15, 406)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 7
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'CheckBoxUseWithPicturesOnly
        '
        Me.CheckBoxUseWithPicturesOnly.AutoSize = True
        Me.CheckBoxUseWithPicturesOnly.Location = New System.Drawing.Point(15, 81)
        Me.CheckBoxUseWithPicturesOnly.Name = "CheckBoxUseWithPicturesOnly"
        Me.CheckBoxUseWithPicturesOnly.Size = New System.Drawing.Size(165, 17)
        Me.CheckBoxUseWithPicturesOnly.TabIndex = 1
        Me.CheckBoxUseWithPicturesOnly.Text = "Use articles with pictures only"
        Me.CheckBoxUseWithPicturesOnly.UseVisualStyleBackColor = True
        '
        'CheckBoxRemoveUnexistPictures
        '
        Me.CheckBoxRemoveUnexistPictures.AutoSize = True
        Me.CheckBoxRemoveUnexistPictures.Location = New System.Drawing.Point(15, 105)
        Me.CheckBoxRemoveUnexistPictures.Name = "CheckBoxRemoveUnexistPictures"
        Me.CheckBoxRemoveUnexistPictures.Size = New System.Drawing.Size(156, 17)
        Me.CheckBoxRemoveUnexistPictures.TabIndex = 2
        Me.CheckBoxRemoveUnexistPictures.Text = "Remove unexisting pictures"
        Me.CheckBoxRemoveUnexistPictures.UseVisualStyleBackColor = True
        '
        'CheckBoxDownloadImagesLocally
        '
        Me.CheckBoxDownloadImagesLocally.AutoSize = True
        Me.CheckBoxDownloadImagesLocally.Checked = True
        Me.CheckBoxDownloadImagesLocally.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxDownloadImagesLocally.Location = New System.Drawing.Point(15, 129)
        Me.CheckBoxDownloadImagesLocally.Name = "CheckBoxDownloadImagesLocally"
        Me.CheckBoxDownloadImagesLocally.Size = New System.Drawing.Size(226, 17)
        Me.CheckBoxDownloadImagesLocally.TabIndex = 3
        Me.CheckBoxDownloadImagesLocally.Text = "Download images locally as temporary files"
        Me.CheckBoxDownloadImagesLocally.UseVisualStyleBackColor = True
        '
        'GroupBoxProxy
        '
        Me.GroupBoxProxy.Controls.Add(Me.LabelNoRowText)
        Me.GroupBoxProxy.Controls.Add(Me.TextBoxProxyPassword)
        Me.GroupBoxProxy.Controls.Add(Me.LabelEmptyText)
        Me.GroupBoxProxy.Controls.Add(Me.LabelSuffixText)
        Me.GroupBoxProxy.Controls.Add(Me.TextBoxProxyUsername)
        Me.GroupBoxProxy.Controls.Add(Me.TextBoxProxyPort)
        Me.GroupBoxProxy.Controls.Add(Me.TextBoxProxyServer)
        Me.GroupBoxProxy.Controls.Add(Me.LabelPrefixText)
        Me.GroupBoxProxy.Controls.Add(Me.CheckBoxUseProxy)
        Me.GroupBoxProxy.Location = New System.Drawing.Point(15, 221)
        Me.GroupBoxProxy.Name = "GroupBoxProxy"
        Me.GroupBoxProxy.Size = New System.Drawing.Size(553, 168)
        Me.GroupBoxProxy.TabIndex = 6
        Me.GroupBoxProxy.TabStop = False
        Me.GroupBoxProxy.Text = "Use proxy"
        '
        'LabelNoRowText
        '
        Me.LabelNoRowText.AutoSize = True
        Me.LabelNoRowText.Location = New System.Drawing.Point(31, 135)
        Me.LabelNoRowText.Name = "LabelNoRowText"
        Me.LabelNoRowText.Size = New System.Drawing.Size(56, 13)
        Me.LabelNoRowText.TabIndex = 46
        Me.LabelNoRowText.Text = "Password:"
        '
        'TextBoxProxyPassword
        '
        Me.TextBoxProxyPassword.Enabled = False
        Me.TextBoxProxyPassword.Location = New System.Drawing.Point(148, 132)
        Me.TextBoxProxyPassword.Name = "TextBoxProxyPassword"
        Me.TextBoxProxyPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxProxyPassword.Size = New System.Drawing.Size(204, 20)
        Me.TextBoxProxyPassword.TabIndex = 4
        '
        'LabelEmptyText
        '
        Me.LabelEmptyText.AutoSize = True
        Me.LabelEmptyText.Location = New System.Drawing.Point(31, 107)
        Me.LabelEmptyText.Name = "LabelEmptyText"
        Me.LabelEmptyText.Size = New System.Drawing.Size(58, 13)
        Me.LabelEmptyText.TabIndex = 44
        Me.LabelEmptyText.Text = "Username:"
        '
        'LabelSuffixText
        '
        Me.LabelSuffixText.AutoSize = True
        Me.LabelSuffixText.Location = New System.Drawing.Point(31, 79)
        Me.LabelSuffixText.Name = "LabelSuffixText"
        Me.LabelSuffixText.Size = New System.Drawing.Size(29, 13)
        Me.LabelSuffixText.TabIndex = 43
        Me.LabelSuffixText.Text = "Port:"
        '
        'TextBoxProxyUsername
        '
        Me.TextBoxProxyUsername.Enabled = False
        Me.TextBoxProxyUsername.Location = New System.Drawing.Point(148, 104)
        Me.TextBoxProxyUsername.Name = "TextBoxProxyUsername"
        Me.TextBoxProxyUsername.Size = New System.Drawing.Size(204, 20)
        Me.TextBoxProxyUsername.TabIndex = 3
        '
        'TextBoxProxyPort
        '
        Me.TextBoxProxyPort.Enabled = False
        Me.TextBoxProxyPort.Location = New System.Drawing.Point(148, 76)
        Me.TextBoxProxyPort.Name = "TextBoxProxyPort"
        Me.TextBoxProxyPort.Size = New System.Drawing.Size(78, 20)
        Me.TextBoxProxyPort.TabIndex = 2
        '
        'TextBoxProxyServer
        '
        Me.TextBoxProxyServer.Enabled = False
        Me.TextBoxProxyServer.Location = New System.Drawing.Point(148, 48)
        Me.TextBoxProxyServer.Name = "TextBoxProxyServer"
        Me.TextBoxProxyServer.Size = New System.Drawing.Size(389, 20)
        Me.TextBoxProxyServer.TabIndex = 1
        '
        'LabelPrefixText
        '
        Me.LabelPrefixText.AutoSize = True
        Me.LabelPrefixText.Location = New System.Drawing.Point(31, 51)
        Me.LabelPrefixText.Name = "LabelPrefixText"
        Me.LabelPrefixText.Size = New System.Drawing.Size(41, 13)
        Me.LabelPrefixText.TabIndex = 39
        Me.LabelPrefixText.Text = "Server:"
        '
        'CheckBoxUseProxy
        '
        Me.CheckBoxUseProxy.AutoSize = True
        Me.CheckBoxUseProxy.Location = New System.Drawing.Point(14, 21)
        Me.CheckBoxUseProxy.Name = "CheckBoxUseProxy"
        Me.CheckBoxUseProxy.Size = New System.Drawing.Size(105, 17)
        Me.CheckBoxUseProxy.TabIndex = 0
        Me.CheckBoxUseProxy.Text = "Use proxy server"
        Me.CheckBoxUseProxy.UseVisualStyleBackColor = True
        '
        'DynamicNews
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(584, 448)
        Me.Controls.Add(Me.GroupBoxProxy)
        Me.Controls.Add(Me.CheckBoxDownloadImagesLocally)
        Me.Controls.Add(Me.CheckBoxRemoveUnexistPictures)
        Me.Controls.Add(Me.CheckBoxUseWithPicturesOnly)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.TextBoxRSSURL)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.LabelRSS)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DynamicNews"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "News"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxProxy.ResumeLayout(False)
        Me.GroupBoxProxy.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxRSSURL As TextBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents Rss1 As nsoftware.IPWorksSSL.Rsss
    Friend WithEvents GroupBoxRefreshRate As GroupBox
    Friend WithEvents LabelRefreshRateUnits As Label
    Friend WithEvents NumericUpDownRefreshRate As NumericUpDown
    Friend WithEvents LabelRefreshRate As Label
    Friend WithEvents LabelRSS As Label
    Friend WithEvents ButtonAdvanced As Button
    Friend WithEvents CheckBoxUseWithPicturesOnly As CheckBox
    Friend WithEvents CheckBoxRemoveUnexistPictures As CheckBox
    Friend WithEvents CheckBoxDownloadImagesLocally As CheckBox
    Friend WithEvents GroupBoxProxy As GroupBox
    Friend WithEvents LabelNoRowText As Label
    Friend WithEvents TextBoxProxyPassword As TextBox
    Friend WithEvents LabelEmptyText As Label
    Friend WithEvents LabelSuffixText As Label
    Friend WithEvents TextBoxProxyUsername As TextBox
    Friend WithEvents TextBoxProxyPort As TextBox
    Friend WithEvents TextBoxProxyServer As TextBox
    Friend WithEvents LabelPrefixText As Label
    Friend WithEvents CheckBoxUseProxy As CheckBox
End Class
