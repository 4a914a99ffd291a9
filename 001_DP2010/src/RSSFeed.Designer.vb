<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RSSFeed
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RSSFeed))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Rss1 = New nsoftware.IPWorksSSL.Rsss(Me.components)
        Me.TextBoxURL = New System.Windows.Forms.TextBox()
        Me.LabelRSS = New System.Windows.Forms.Label()
        Me.GroupBoxRefreshRate = New System.Windows.Forms.GroupBox()
        Me.LabelRefreshRateUnits = New System.Windows.Forms.Label()
        Me.NumericUpDownRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.LabelRefreshRate = New System.Windows.Forms.Label()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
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
        Me.ButtonAdvanced = New System.Windows.Forms.Button()
        Me.Rsss1 = New nsoftware.IPWorksSSL.Rsss(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxRefreshRate.SuspendLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxProxy.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(422, 366)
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
        'Rss1
        '
        Me.Rss1.About = "IP*Works! SSL V9 [Build 5849]"
        '
        'TextBoxURL
        '
        Me.TextBoxURL.Location = New System.Drawing.Point(96, 12)
        Me.TextBoxURL.Multiline = True
        Me.TextBoxURL.Name = "TextBoxURL"
        Me.TextBoxURL.Size = New System.Drawing.Size(399, 81)
        Me.TextBoxURL.TabIndex = 0
        '
        'LabelRSS
        '
        Me.LabelRSS.AutoSize = True
        Me.LabelRSS.Location = New System.Drawing.Point(12, 15)
        Me.LabelRSS.Name = "LabelRSS"
        Me.LabelRSS.Size = New System.Drawing.Size(32, 13)
        Me.LabelRSS.TabIndex = 17
        Me.LabelRSS.Text = "URL:"
        '
        'GroupBoxRefreshRate
        '
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRateUnits)
        Me.GroupBoxRefreshRate.Controls.Add(Me.NumericUpDownRefreshRate)
        Me.GroupBoxRefreshRate.Controls.Add(Me.LabelRefreshRate)
        Me.GroupBoxRefreshRate.Location = New System.Drawing.Point(15, 108)
        Me.GroupBoxRefreshRate.Name = "GroupBoxRefreshRate"
        Me.GroupBoxRefreshRate.Size = New System.Drawing.Size(553, 54)
        Me.GroupBoxRefreshRate.TabIndex = 3
        Me.GroupBoxRefreshRate.TabStop = False
        Me.GroupBoxRefreshRate.Text = "Data refresh rate"
        '
        'LabelRefreshRateUnits
        '
        Me.LabelRefreshRateUnits.AutoSize = True
        Me.LabelRefreshRateUnits.Location = New System.Drawing.Point(177, 21)
        Me.LabelRefreshRateUnits.Name = "LabelRefreshRateUnits"
        Me.LabelRefreshRateUnits.Size = New System.Drawing.Size(47, 13)
        Me.LabelRefreshRateUnits.TabIndex = 1
        Me.LabelRefreshRateUnits.Text = "seconds"
        '
        'NumericUpDownRefreshRate
        '
        Me.NumericUpDownRefreshRate.DecimalPlaces = 1
        Me.NumericUpDownRefreshRate.Location = New System.Drawing.Point(111, 19)
        Me.NumericUpDownRefreshRate.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.NumericUpDownRefreshRate.Name = "NumericUpDownRefreshRate"
        Me.NumericUpDownRefreshRate.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRefreshRate.TabIndex = 0
        Me.NumericUpDownRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDownRefreshRate.ThousandsSeparator = True
        Me.NumericUpDownRefreshRate.Value = New Decimal(New Integer() {60, 0, 0, 0})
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
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(501, 12)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(67, 23)
        Me.ButtonBrowse.TabIndex = 1
        Me.ButtonBrowse.Text = "Browse"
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
        Me.GroupBoxProxy.Location = New System.Drawing.Point(15, 180)
        Me.GroupBoxProxy.Name = "GroupBoxProxy"
        Me.GroupBoxProxy.Size = New System.Drawing.Size(553, 168)
        Me.GroupBoxProxy.TabIndex = 4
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
        Me.TextBoxProxyPassword.TabIndex = 45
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
        Me.TextBoxProxyUsername.TabIndex = 42
        '
        'TextBoxProxyPort
        '
        Me.TextBoxProxyPort.Enabled = False
        Me.TextBoxProxyPort.Location = New System.Drawing.Point(148, 76)
        Me.TextBoxProxyPort.Name = "TextBoxProxyPort"
        Me.TextBoxProxyPort.Size = New System.Drawing.Size(78, 20)
        Me.TextBoxProxyPort.TabIndex = 41
        '
        'TextBoxProxyServer
        '
        Me.TextBoxProxyServer.Enabled = False
        Me.TextBoxProxyServer.Location = New System.Drawing.Point(148, 48)
        Me.TextBoxProxyServer.Name = "TextBoxProxyServer"
        Me.TextBoxProxyServer.Size = New System.Drawing.Size(389, 20)
        Me.TextBoxProxyServer.TabIndex = 40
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
        Me.CheckBoxUseProxy.TabIndex = 3
        Me.CheckBoxUseProxy.Text = "Use proxy server"
        Me.CheckBoxUseProxy.UseVisualStyleBackColor = True
        '
        'ButtonAdvanced
        '
        Me.ButtonAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonAdvanced.Location = New System.Drawing.Point(15, 369)
        Me.ButtonAdvanced.Name = "ButtonAdvanced"
        Me.ButtonAdvanced.Size = New System.Drawing.Size(67, 23)
        Me.ButtonAdvanced.TabIndex = 5
        Me.ButtonAdvanced.Text = "Advanced"
        '
        'Rsss1
        '
        Me.Rsss1.About = "IP*Works! SSL V9 [Build 5849]"
        '
        'RSSFeed
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(582, 407)
        Me.Controls.Add(Me.ButtonAdvanced)
        Me.Controls.Add(Me.GroupBoxProxy)
        Me.Controls.Add(Me.ButtonBrowse)
        Me.Controls.Add(Me.GroupBoxRefreshRate)
        Me.Controls.Add(Me.TextBoxURL)
        Me.Controls.Add(Me.LabelRSS)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RSSFeed"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "RSS Feed"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxRefreshRate.ResumeLayout(False)
        Me.GroupBoxRefreshRate.PerformLayout()
        CType(Me.NumericUpDownRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxProxy.ResumeLayout(False)
        Me.GroupBoxProxy.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Rss1 As nsoftware.IPWorksSSL.Rsss
    Friend WithEvents TextBoxURL As System.Windows.Forms.TextBox
    Friend WithEvents LabelRSS As System.Windows.Forms.Label
    Friend WithEvents GroupBoxRefreshRate As System.Windows.Forms.GroupBox
    Friend WithEvents LabelRefreshRateUnits As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRefreshRate As System.Windows.Forms.Label
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents GroupBoxProxy As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxUseProxy As System.Windows.Forms.CheckBox
    Friend WithEvents LabelNoRowText As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyPassword As System.Windows.Forms.TextBox
    Friend WithEvents LabelEmptyText As System.Windows.Forms.Label
    Friend WithEvents LabelSuffixText As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyUsername As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxProxyServer As System.Windows.Forms.TextBox
    Friend WithEvents LabelPrefixText As System.Windows.Forms.Label
    Friend WithEvents ButtonAdvanced As System.Windows.Forms.Button
    Friend WithEvents Rsss1 As nsoftware.IPWorksSSL.Rsss
End Class
