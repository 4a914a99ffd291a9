<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XMLConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(XMLConnection))
        Me.LabelFilename = New System.Windows.Forms.Label()
        Me.TextBoxFilename = New System.Windows.Forms.TextBox()
        Me.ButtonBrowseFilename = New System.Windows.Forms.Button()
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
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelFilename
        '
        Me.LabelFilename.AutoSize = True
        Me.LabelFilename.Location = New System.Drawing.Point(12, 18)
        Me.LabelFilename.Text = "File or web address:"
        Me.LabelFilename.Name = "LabelFilename"
        Me.LabelFilename.TabIndex = 0
        '
        'TextBoxFilename
        '
        Me.TextBoxFilename.Location = New System.Drawing.Point(150, 15)
        Me.TextBoxFilename.Size = New System.Drawing.Size(219, 20)
        Me.TextBoxFilename.Name = "TextBoxFilename"
        Me.TextBoxFilename.TabIndex = 1
        '
        'ButtonBrowseFilename
        '
        Me.ButtonBrowseFilename.Location = New System.Drawing.Point(375, 13)
        Me.ButtonBrowseFilename.Size = New System.Drawing.Size(75, 23)
        Me.ButtonBrowseFilename.Text = "Browse..."
        Me.ButtonBrowseFilename.UseVisualStyleBackColor = True
        Me.ButtonBrowseFilename.Name = "ButtonBrowseFilename"
        Me.ButtonBrowseFilename.TabIndex = 2
        '
        'CheckBoxUseProxy
        '
        Me.CheckBoxUseProxy.AutoSize = True
        Me.CheckBoxUseProxy.Location = New System.Drawing.Point(153, 42)
        Me.CheckBoxUseProxy.Text = "Use a proxy server"
        Me.CheckBoxUseProxy.UseVisualStyleBackColor = True
        Me.CheckBoxUseProxy.Name = "CheckBoxUseProxy"
        Me.CheckBoxUseProxy.TabIndex = 3
        '
        'LabelProxyServer
        '
        Me.LabelProxyServer.AutoSize = True
        Me.LabelProxyServer.Location = New System.Drawing.Point(12, 70)
        Me.LabelProxyServer.Text = "Proxy server:"
        Me.LabelProxyServer.Name = "LabelProxyServer"
        Me.LabelProxyServer.TabIndex = 4
        '
        'TextBoxProxyServer
        '
        Me.TextBoxProxyServer.Location = New System.Drawing.Point(150, 67)
        Me.TextBoxProxyServer.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyServer.Name = "TextBoxProxyServer"
        Me.TextBoxProxyServer.TabIndex = 5
        '
        'LabelProxyPort
        '
        Me.LabelProxyPort.AutoSize = True
        Me.LabelProxyPort.Location = New System.Drawing.Point(12, 97)
        Me.LabelProxyPort.Text = "Proxy port:"
        Me.LabelProxyPort.Name = "LabelProxyPort"
        Me.LabelProxyPort.TabIndex = 6
        '
        'TextBoxProxyPort
        '
        Me.TextBoxProxyPort.Location = New System.Drawing.Point(150, 94)
        Me.TextBoxProxyPort.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyPort.Name = "TextBoxProxyPort"
        Me.TextBoxProxyPort.TabIndex = 7
        '
        'LabelProxyUsername
        '
        Me.LabelProxyUsername.AutoSize = True
        Me.LabelProxyUsername.Location = New System.Drawing.Point(12, 124)
        Me.LabelProxyUsername.Text = "Proxy user name:"
        Me.LabelProxyUsername.Name = "LabelProxyUsername"
        Me.LabelProxyUsername.TabIndex = 8
        '
        'TextBoxProxyUsername
        '
        Me.TextBoxProxyUsername.Location = New System.Drawing.Point(150, 121)
        Me.TextBoxProxyUsername.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyUsername.Name = "TextBoxProxyUsername"
        Me.TextBoxProxyUsername.TabIndex = 9
        '
        'LabelProxyPassword
        '
        Me.LabelProxyPassword.AutoSize = True
        Me.LabelProxyPassword.Location = New System.Drawing.Point(12, 151)
        Me.LabelProxyPassword.Text = "Proxy password:"
        Me.LabelProxyPassword.Name = "LabelProxyPassword"
        Me.LabelProxyPassword.TabIndex = 10
        '
        'TextBoxProxyPassword
        '
        Me.TextBoxProxyPassword.Location = New System.Drawing.Point(150, 148)
        Me.TextBoxProxyPassword.Size = New System.Drawing.Size(300, 20)
        Me.TextBoxProxyPassword.UseSystemPasswordChar = True
        Me.TextBoxProxyPassword.Name = "TextBoxProxyPassword"
        Me.TextBoxProxyPassword.TabIndex = 11
        '
        'ButtonTest
        '
        Me.ButtonTest.Location = New System.Drawing.Point(12, 191)
        Me.ButtonTest.Size = New System.Drawing.Size(90, 23)
        Me.ButtonTest.Text = "Test"
        Me.ButtonTest.UseVisualStyleBackColor = True
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.TabIndex = 12
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(302, 191)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 13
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
        'OpenFileDialog1
        '
        '
        'XMLConnection
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(460, 230)
        Me.Controls.Add(Me.LabelFilename)
        Me.Controls.Add(Me.TextBoxFilename)
        Me.Controls.Add(Me.ButtonBrowseFilename)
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
        Me.Name = "XMLConnection"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "XML file"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFilename As System.Windows.Forms.Label
    Friend WithEvents TextBoxFilename As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowseFilename As System.Windows.Forms.Button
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
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

End Class
