<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class oDataConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(oDataConnection))
        Me.LabelURI = New System.Windows.Forms.Label()
        Me.TextBoxURI = New System.Windows.Forms.TextBox()
        Me.CheckBoxLogOn = New System.Windows.Forms.CheckBox()
        Me.LabelUsername = New System.Windows.Forms.Label()
        Me.TextBoxUsername = New System.Windows.Forms.TextBox()
        Me.LabelPassword = New System.Windows.Forms.Label()
        Me.TextBoxPassword = New System.Windows.Forms.TextBox()
        Me.LabelAuthenticationScheme = New System.Windows.Forms.Label()
        Me.ComboBoxAuthenticationScheme = New System.Windows.Forms.ComboBox()
        Me.CheckBoxUseProxy = New System.Windows.Forms.CheckBox()
        Me.LabelProxyServer = New System.Windows.Forms.Label()
        Me.TextBoxProxyServer = New System.Windows.Forms.TextBox()
        Me.LabelProxyPort = New System.Windows.Forms.Label()
        Me.TextBoxProxyPort = New System.Windows.Forms.TextBox()
        Me.LabelProxyUsername = New System.Windows.Forms.Label()
        Me.TextBoxProxyUsername = New System.Windows.Forms.TextBox()
        Me.LabelProxyPassword = New System.Windows.Forms.Label()
        Me.TextBoxProxyPassword = New System.Windows.Forms.TextBox()
        Me.ButtonTest = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelURI
        '
        Me.LabelURI.AutoSize = True
        Me.LabelURI.Location = New System.Drawing.Point(12, 18)
        Me.LabelURI.Text = "Service address:"
        Me.LabelURI.Name = "LabelURI"
        Me.LabelURI.TabIndex = 0
        '
        'TextBoxURI
        '
        Me.TextBoxURI.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxURI.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxURI.Name = "TextBoxURI"
        Me.TextBoxURI.TabIndex = 1
        '
        'CheckBoxLogOn
        '
        Me.CheckBoxLogOn.AutoSize = True
        Me.CheckBoxLogOn.Location = New System.Drawing.Point(153, 42)
        Me.CheckBoxLogOn.Text = "Sign in"
        Me.CheckBoxLogOn.UseVisualStyleBackColor = True
        Me.CheckBoxLogOn.Name = "CheckBoxLogOn"
        Me.CheckBoxLogOn.TabIndex = 2
        '
        'LabelUsername
        '
        Me.LabelUsername.AutoSize = True
        Me.LabelUsername.Location = New System.Drawing.Point(12, 70)
        Me.LabelUsername.Text = "User name:"
        Me.LabelUsername.Name = "LabelUsername"
        Me.LabelUsername.TabIndex = 3
        '
        'TextBoxUsername
        '
        Me.TextBoxUsername.Location = New System.Drawing.Point(150, 67)
        Me.TextBoxUsername.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxUsername.Name = "TextBoxUsername"
        Me.TextBoxUsername.TabIndex = 4
        '
        'LabelPassword
        '
        Me.LabelPassword.AutoSize = True
        Me.LabelPassword.Location = New System.Drawing.Point(12, 97)
        Me.LabelPassword.Text = "Password:"
        Me.LabelPassword.Name = "LabelPassword"
        Me.LabelPassword.TabIndex = 5
        '
        'TextBoxPassword
        '
        Me.TextBoxPassword.Location = New System.Drawing.Point(150, 94)
        Me.TextBoxPassword.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxPassword.UseSystemPasswordChar = True
        Me.TextBoxPassword.Name = "TextBoxPassword"
        Me.TextBoxPassword.TabIndex = 6
        '
        'LabelAuthenticationScheme
        '
        Me.LabelAuthenticationScheme.AutoSize = True
        Me.LabelAuthenticationScheme.Location = New System.Drawing.Point(12, 124)
        Me.LabelAuthenticationScheme.Text = "Scheme:"
        Me.LabelAuthenticationScheme.Name = "LabelAuthenticationScheme"
        Me.LabelAuthenticationScheme.TabIndex = 7
        '
        'ComboBoxAuthenticationScheme
        '
        Me.ComboBoxAuthenticationScheme.FormattingEnabled = True
        Me.ComboBoxAuthenticationScheme.Items.AddRange(New Object() {"Basic", "Digest", "NTLM", "Negotiate"})
        Me.ComboBoxAuthenticationScheme.Location = New System.Drawing.Point(150, 121)
        Me.ComboBoxAuthenticationScheme.Size = New System.Drawing.Size(300, 21)
        Me.ComboBoxAuthenticationScheme.Name = "ComboBoxAuthenticationScheme"
        Me.ComboBoxAuthenticationScheme.TabIndex = 8
        '
        'CheckBoxUseProxy
        '
        Me.CheckBoxUseProxy.AutoSize = True
        Me.CheckBoxUseProxy.Location = New System.Drawing.Point(153, 148)
        Me.CheckBoxUseProxy.Text = "Use a proxy server"
        Me.CheckBoxUseProxy.UseVisualStyleBackColor = True
        Me.CheckBoxUseProxy.Name = "CheckBoxUseProxy"
        Me.CheckBoxUseProxy.TabIndex = 9
        '
        'LabelProxyServer
        '
        Me.LabelProxyServer.AutoSize = True
        Me.LabelProxyServer.Location = New System.Drawing.Point(12, 176)
        Me.LabelProxyServer.Text = "Proxy server:"
        Me.LabelProxyServer.Name = "LabelProxyServer"
        Me.LabelProxyServer.TabIndex = 10
        '
        'TextBoxProxyServer
        '
        Me.TextBoxProxyServer.Location = New System.Drawing.Point(150, 173)
        Me.TextBoxProxyServer.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyServer.Name = "TextBoxProxyServer"
        Me.TextBoxProxyServer.TabIndex = 11
        '
        'LabelProxyPort
        '
        Me.LabelProxyPort.AutoSize = True
        Me.LabelProxyPort.Location = New System.Drawing.Point(12, 203)
        Me.LabelProxyPort.Text = "Proxy port:"
        Me.LabelProxyPort.Name = "LabelProxyPort"
        Me.LabelProxyPort.TabIndex = 12
        '
        'TextBoxProxyPort
        '
        Me.TextBoxProxyPort.Location = New System.Drawing.Point(150, 200)
        Me.TextBoxProxyPort.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyPort.Name = "TextBoxProxyPort"
        Me.TextBoxProxyPort.TabIndex = 13
        '
        'LabelProxyUsername
        '
        Me.LabelProxyUsername.AutoSize = True
        Me.LabelProxyUsername.Location = New System.Drawing.Point(12, 230)
        Me.LabelProxyUsername.Text = "Proxy user name:"
        Me.LabelProxyUsername.Name = "LabelProxyUsername"
        Me.LabelProxyUsername.TabIndex = 14
        '
        'TextBoxProxyUsername
        '
        Me.TextBoxProxyUsername.Location = New System.Drawing.Point(150, 227)
        Me.TextBoxProxyUsername.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyUsername.Name = "TextBoxProxyUsername"
        Me.TextBoxProxyUsername.TabIndex = 15
        '
        'LabelProxyPassword
        '
        Me.LabelProxyPassword.AutoSize = True
        Me.LabelProxyPassword.Location = New System.Drawing.Point(12, 257)
        Me.LabelProxyPassword.Text = "Proxy password:"
        Me.LabelProxyPassword.Name = "LabelProxyPassword"
        Me.LabelProxyPassword.TabIndex = 16
        '
        'TextBoxProxyPassword
        '
        Me.TextBoxProxyPassword.Location = New System.Drawing.Point(150, 254)
        Me.TextBoxProxyPassword.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyPassword.UseSystemPasswordChar = True
        Me.TextBoxProxyPassword.Name = "TextBoxProxyPassword"
        Me.TextBoxProxyPassword.TabIndex = 17
        '
        'ButtonTest
        '
        Me.ButtonTest.Location = New System.Drawing.Point(12, 297)
        Me.ButtonTest.Size = New System.Drawing.Size(90, 23)
        Me.ButtonTest.Text = "Test"
        Me.ButtonTest.UseVisualStyleBackColor = True
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.TabIndex = 18
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 297)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 19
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
        'oDataConnection
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 336)
        Me.Controls.Add(Me.LabelURI)
        Me.Controls.Add(Me.TextBoxURI)
        Me.Controls.Add(Me.CheckBoxLogOn)
        Me.Controls.Add(Me.LabelUsername)
        Me.Controls.Add(Me.TextBoxUsername)
        Me.Controls.Add(Me.LabelPassword)
        Me.Controls.Add(Me.TextBoxPassword)
        Me.Controls.Add(Me.LabelAuthenticationScheme)
        Me.Controls.Add(Me.ComboBoxAuthenticationScheme)
        Me.Controls.Add(Me.CheckBoxUseProxy)
        Me.Controls.Add(Me.LabelProxyServer)
        Me.Controls.Add(Me.TextBoxProxyServer)
        Me.Controls.Add(Me.LabelProxyPort)
        Me.Controls.Add(Me.TextBoxProxyPort)
        Me.Controls.Add(Me.LabelProxyUsername)
        Me.Controls.Add(Me.TextBoxProxyUsername)
        Me.Controls.Add(Me.LabelProxyPassword)
        Me.Controls.Add(Me.TextBoxProxyPassword)
        Me.Controls.Add(Me.ButtonTest)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "oDataConnection"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OData service"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelURI As System.Windows.Forms.Label
    Friend WithEvents TextBoxURI As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLogOn As System.Windows.Forms.CheckBox
    Friend WithEvents LabelUsername As System.Windows.Forms.Label
    Friend WithEvents TextBoxUsername As System.Windows.Forms.TextBox
    Friend WithEvents LabelPassword As System.Windows.Forms.Label
    Friend WithEvents TextBoxPassword As System.Windows.Forms.TextBox
    Friend WithEvents LabelAuthenticationScheme As System.Windows.Forms.Label
    Friend WithEvents ComboBoxAuthenticationScheme As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxUseProxy As System.Windows.Forms.CheckBox
    Friend WithEvents LabelProxyServer As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyServer As System.Windows.Forms.TextBox
    Friend WithEvents LabelProxyPort As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents LabelProxyUsername As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyUsername As System.Windows.Forms.TextBox
    Friend WithEvents LabelProxyPassword As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyPassword As System.Windows.Forms.TextBox
    Friend WithEvents ButtonTest As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
