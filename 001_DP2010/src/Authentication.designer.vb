<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Authentication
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Authentication))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.LabelType = New System.Windows.Forms.Label()
        Me.ComboBoxAuthenticationType = New System.Windows.Forms.ComboBox()
        Me.PanelNoAuthentication = New System.Windows.Forms.Panel()
        Me.PanelPostData = New System.Windows.Forms.Panel()
        Me.TextBoxHeader3Value = New System.Windows.Forms.TextBox()
        Me.TextBoxHeader3Name = New System.Windows.Forms.TextBox()
        Me.TextBoxHeader2Value = New System.Windows.Forms.TextBox()
        Me.TextBoxHeader2Name = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBoxHeader1Value = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBoxHeader1Name = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextBoxPostData = New System.Windows.Forms.TextBox()
        Me.LabelPostData = New System.Windows.Forms.Label()
        Me.PanelBearerURL = New System.Windows.Forms.Panel()
        Me.TextBoxBearerURL_URL = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxBearerURL_Password = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBoxBearerURL_Username = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PanelBasicAuthentication = New System.Windows.Forms.Panel()
        Me.CheckBoxSSLCertificateVerification = New System.Windows.Forms.CheckBox()
        Me.TextBoxBasicAuthentication_Password = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBoxBasicAuthentication_Username = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PanelBearerToken = New System.Windows.Forms.Panel()
        Me.TextBoxBearerToken_Token = New System.Windows.Forms.TextBox()
        Me.LabelToken = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.PanelPostData.SuspendLayout()
        Me.PanelBearerURL.SuspendLayout()
        Me.PanelBasicAuthentication.SuspendLayout()
        Me.PanelBearerToken.SuspendLayout()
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
        Me.TableLayoutPanel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(518, 248)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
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
        Me.Cancel_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'LabelType
        '
        Me.LabelType.AutoSize = True
        Me.LabelType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelType.Location = New System.Drawing.Point(12, 15)
        Me.LabelType.Name = "LabelType"
        Me.LabelType.Size = New System.Drawing.Size(34, 13)
        Me.LabelType.TabIndex = 27
        Me.LabelType.Text = "Type:"
        '
        'ComboBoxAuthenticationType
        '
        Me.ComboBoxAuthenticationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxAuthenticationType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ComboBoxAuthenticationType.FormattingEnabled = True
        Me.ComboBoxAuthenticationType.Items.AddRange(New Object() {"No authentication", "Basic authentication", "Bearer authentication", "Bearer Token", "Post Data"})
        Me.ComboBoxAuthenticationType.Location = New System.Drawing.Point(109, 12)
        Me.ComboBoxAuthenticationType.Name = "ComboBoxAuthenticationType"
        Me.ComboBoxAuthenticationType.Size = New System.Drawing.Size(243, 21)
        Me.ComboBoxAuthenticationType.TabIndex = 0
        '
        'PanelNoAuthentication
        '
        Me.PanelNoAuthentication.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.PanelNoAuthentication.Location = New System.Drawing.Point(10, 48)
        Me.PanelNoAuthentication.Name = "PanelNoAuthentication"
        Me.PanelNoAuthentication.Size = New System.Drawing.Size(656, 190)
        Me.PanelNoAuthentication.TabIndex = 1
        '
        'PanelPostData
        '
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader3Value)
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader3Name)
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader2Value)
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader2Name)
        Me.PanelPostData.Controls.Add(Me.Label8)
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader1Value)
        Me.PanelPostData.Controls.Add(Me.Label6)
        Me.PanelPostData.Controls.Add(Me.TextBoxHeader1Name)
        Me.PanelPostData.Controls.Add(Me.Label7)
        Me.PanelPostData.Controls.Add(Me.TextBoxPostData)
        Me.PanelPostData.Controls.Add(Me.LabelPostData)
        Me.PanelPostData.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.PanelPostData.Location = New System.Drawing.Point(10, 48)
        Me.PanelPostData.Name = "PanelPostData"
        Me.PanelPostData.Size = New System.Drawing.Size(656, 190)
        Me.PanelPostData.TabIndex = 28
        '
        'TextBoxHeader3Value
        '
        Me.TextBoxHeader3Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader3Value.Location = New System.Drawing.Point(253, 159)
        Me.TextBoxHeader3Value.Name = "TextBoxHeader3Value"
        Me.TextBoxHeader3Value.Size = New System.Drawing.Size(399, 20)
        Me.TextBoxHeader3Value.TabIndex = 7
        '
        'TextBoxHeader3Name
        '
        Me.TextBoxHeader3Name.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader3Name.Location = New System.Drawing.Point(99, 159)
        Me.TextBoxHeader3Name.Name = "TextBoxHeader3Name"
        Me.TextBoxHeader3Name.Size = New System.Drawing.Size(148, 20)
        Me.TextBoxHeader3Name.TabIndex = 6
        '
        'TextBoxHeader2Value
        '
        Me.TextBoxHeader2Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader2Value.Location = New System.Drawing.Point(253, 133)
        Me.TextBoxHeader2Value.Name = "TextBoxHeader2Value"
        Me.TextBoxHeader2Value.Size = New System.Drawing.Size(399, 20)
        Me.TextBoxHeader2Value.TabIndex = 5
        '
        'TextBoxHeader2Name
        '
        Me.TextBoxHeader2Name.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader2Name.Location = New System.Drawing.Point(99, 133)
        Me.TextBoxHeader2Name.Name = "TextBoxHeader2Name"
        Me.TextBoxHeader2Name.Size = New System.Drawing.Size(148, 20)
        Me.TextBoxHeader2Name.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label8.Location = New System.Drawing.Point(252, 90)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(37, 13)
        Me.Label8.TabIndex = 45
        Me.Label8.Text = "Value:"
        '
        'TextBoxHeader1Value
        '
        Me.TextBoxHeader1Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader1Value.Location = New System.Drawing.Point(253, 107)
        Me.TextBoxHeader1Value.Name = "TextBoxHeader1Value"
        Me.TextBoxHeader1Value.Size = New System.Drawing.Size(399, 20)
        Me.TextBoxHeader1Value.TabIndex = 3
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label6.Location = New System.Drawing.Point(97, 90)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(38, 13)
        Me.Label6.TabIndex = 43
        Me.Label6.Text = "Name:"
        '
        'TextBoxHeader1Name
        '
        Me.TextBoxHeader1Name.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxHeader1Name.Location = New System.Drawing.Point(99, 107)
        Me.TextBoxHeader1Name.Name = "TextBoxHeader1Name"
        Me.TextBoxHeader1Name.Size = New System.Drawing.Size(148, 20)
        Me.TextBoxHeader1Name.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label7.Location = New System.Drawing.Point(2, 90)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(50, 13)
        Me.Label7.TabIndex = 40
        Me.Label7.Text = "Headers:"
        '
        'TextBoxPostData
        '
        Me.TextBoxPostData.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxPostData.Location = New System.Drawing.Point(99, 2)
        Me.TextBoxPostData.Multiline = True
        Me.TextBoxPostData.Name = "TextBoxPostData"
        Me.TextBoxPostData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxPostData.Size = New System.Drawing.Size(554, 80)
        Me.TextBoxPostData.TabIndex = 1
        '
        'LabelPostData
        '
        Me.LabelPostData.AutoSize = True
        Me.LabelPostData.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelPostData.Location = New System.Drawing.Point(3, 5)
        Me.LabelPostData.Name = "LabelPostData"
        Me.LabelPostData.Size = New System.Drawing.Size(55, 13)
        Me.LabelPostData.TabIndex = 39
        Me.LabelPostData.Text = "Post data:"
        '
        'PanelBearerURL
        '
        Me.PanelBearerURL.Controls.Add(Me.TextBoxBearerURL_URL)
        Me.PanelBearerURL.Controls.Add(Me.Label3)
        Me.PanelBearerURL.Controls.Add(Me.TextBoxBearerURL_Password)
        Me.PanelBearerURL.Controls.Add(Me.Label1)
        Me.PanelBearerURL.Controls.Add(Me.TextBoxBearerURL_Username)
        Me.PanelBearerURL.Controls.Add(Me.Label2)
        Me.PanelBearerURL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.PanelBearerURL.Location = New System.Drawing.Point(10, 48)
        Me.PanelBearerURL.Name = "PanelBearerURL"
        Me.PanelBearerURL.Size = New System.Drawing.Size(656, 82)
        Me.PanelBearerURL.TabIndex = 29
        '
        'TextBoxBearerURL_URL
        '
        Me.TextBoxBearerURL_URL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBearerURL_URL.Location = New System.Drawing.Point(99, 3)
        Me.TextBoxBearerURL_URL.Name = "TextBoxBearerURL_URL"
        Me.TextBoxBearerURL_URL.Size = New System.Drawing.Size(554, 20)
        Me.TextBoxBearerURL_URL.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label3.Location = New System.Drawing.Point(3, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 42
        Me.Label3.Text = "Token URL:"
        '
        'TextBoxBearerURL_Password
        '
        Me.TextBoxBearerURL_Password.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBearerURL_Password.Location = New System.Drawing.Point(99, 57)
        Me.TextBoxBearerURL_Password.Name = "TextBoxBearerURL_Password"
        Me.TextBoxBearerURL_Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxBearerURL_Password.Size = New System.Drawing.Size(303, 20)
        Me.TextBoxBearerURL_Password.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label1.Location = New System.Drawing.Point(3, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 40
        Me.Label1.Text = "Password:"
        '
        'TextBoxBearerURL_Username
        '
        Me.TextBoxBearerURL_Username.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBearerURL_Username.Location = New System.Drawing.Point(99, 31)
        Me.TextBoxBearerURL_Username.Name = "TextBoxBearerURL_Username"
        Me.TextBoxBearerURL_Username.Size = New System.Drawing.Size(303, 20)
        Me.TextBoxBearerURL_Username.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label2.Location = New System.Drawing.Point(3, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 39
        Me.Label2.Text = "Username:"
        '
        'PanelBasicAuthentication
        '
        Me.PanelBasicAuthentication.Controls.Add(Me.CheckBoxSSLCertificateVerification)
        Me.PanelBasicAuthentication.Controls.Add(Me.TextBoxBasicAuthentication_Password)
        Me.PanelBasicAuthentication.Controls.Add(Me.Label4)
        Me.PanelBasicAuthentication.Controls.Add(Me.TextBoxBasicAuthentication_Username)
        Me.PanelBasicAuthentication.Controls.Add(Me.Label5)
        Me.PanelBasicAuthentication.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.PanelBasicAuthentication.Location = New System.Drawing.Point(10, 48)
        Me.PanelBasicAuthentication.Name = "PanelBasicAuthentication"
        Me.PanelBasicAuthentication.Size = New System.Drawing.Size(656, 82)
        Me.PanelBasicAuthentication.TabIndex = 30
        '
        'CheckBoxSSLCertificateVerification
        '
        Me.CheckBoxSSLCertificateVerification.AutoSize = True
        Me.CheckBoxSSLCertificateVerification.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.CheckBoxSSLCertificateVerification.Location = New System.Drawing.Point(99, 59)
        Me.CheckBoxSSLCertificateVerification.Name = "CheckBoxSSLCertificateVerification"
        Me.CheckBoxSSLCertificateVerification.Size = New System.Drawing.Size(149, 17)
        Me.CheckBoxSSLCertificateVerification.TabIndex = 37
        Me.CheckBoxSSLCertificateVerification.Text = "SSL certificate verification"
        Me.CheckBoxSSLCertificateVerification.UseVisualStyleBackColor = True
        '
        'TextBoxBasicAuthentication_Password
        '
        Me.TextBoxBasicAuthentication_Password.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBasicAuthentication_Password.Location = New System.Drawing.Point(99, 29)
        Me.TextBoxBasicAuthentication_Password.Name = "TextBoxBasicAuthentication_Password"
        Me.TextBoxBasicAuthentication_Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxBasicAuthentication_Password.Size = New System.Drawing.Size(303, 20)
        Me.TextBoxBasicAuthentication_Password.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label4.Location = New System.Drawing.Point(3, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 13)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "Password:"
        '
        'TextBoxBasicAuthentication_Username
        '
        Me.TextBoxBasicAuthentication_Username.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBasicAuthentication_Username.Location = New System.Drawing.Point(99, 3)
        Me.TextBoxBasicAuthentication_Username.Name = "TextBoxBasicAuthentication_Username"
        Me.TextBoxBasicAuthentication_Username.Size = New System.Drawing.Size(303, 20)
        Me.TextBoxBasicAuthentication_Username.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label5.Location = New System.Drawing.Point(3, 6)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Username:"
        '
        'PanelBearerToken
        '
        Me.PanelBearerToken.Controls.Add(Me.TextBoxBearerToken_Token)
        Me.PanelBearerToken.Controls.Add(Me.LabelToken)
        Me.PanelBearerToken.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.PanelBearerToken.Location = New System.Drawing.Point(10, 48)
        Me.PanelBearerToken.Name = "PanelBearerToken"
        Me.PanelBearerToken.Size = New System.Drawing.Size(656, 82)
        Me.PanelBearerToken.TabIndex = 31
        '
        'TextBoxBearerToken_Token
        '
        Me.TextBoxBearerToken_Token.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TextBoxBearerToken_Token.Location = New System.Drawing.Point(99, 3)
        Me.TextBoxBearerToken_Token.Name = "TextBoxBearerToken_Token"
        Me.TextBoxBearerToken_Token.Size = New System.Drawing.Size(303, 20)
        Me.TextBoxBearerToken_Token.TabIndex = 0
        '
        'LabelToken
        '
        Me.LabelToken.AutoSize = True
        Me.LabelToken.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabelToken.Location = New System.Drawing.Point(3, 6)
        Me.LabelToken.Name = "LabelToken"
        Me.LabelToken.Size = New System.Drawing.Size(71, 13)
        Me.LabelToken.TabIndex = 37
        Me.LabelToken.Text = "Bearer token:"
        '
        'Authentication
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(676, 289)
        Me.Controls.Add(Me.PanelPostData)
        Me.Controls.Add(Me.PanelBearerToken)
        Me.Controls.Add(Me.PanelBasicAuthentication)
        Me.Controls.Add(Me.PanelBearerURL)
        Me.Controls.Add(Me.ComboBoxAuthenticationType)
        Me.Controls.Add(Me.LabelType)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.PanelNoAuthentication)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Authentication"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Authentication"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.PanelPostData.ResumeLayout(False)
        Me.PanelPostData.PerformLayout()
        Me.PanelBearerURL.ResumeLayout(False)
        Me.PanelBearerURL.PerformLayout()
        Me.PanelBasicAuthentication.ResumeLayout(False)
        Me.PanelBasicAuthentication.PerformLayout()
        Me.PanelBearerToken.ResumeLayout(False)
        Me.PanelBearerToken.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents ComboBoxAuthenticationType As System.Windows.Forms.ComboBox
    Friend WithEvents PanelNoAuthentication As System.Windows.Forms.Panel
    Friend WithEvents PanelPostData As System.Windows.Forms.Panel
    Friend WithEvents TextBoxHeader3Value As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxHeader3Name As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxHeader2Value As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxHeader2Name As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBoxHeader1Value As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBoxHeader1Name As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBoxPostData As System.Windows.Forms.TextBox
    Friend WithEvents LabelPostData As System.Windows.Forms.Label
    Friend WithEvents PanelBearerURL As System.Windows.Forms.Panel
    Friend WithEvents TextBoxBearerURL_URL As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxBearerURL_Password As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxBearerURL_Username As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PanelBasicAuthentication As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxSSLCertificateVerification As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxBasicAuthentication_Password As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxBasicAuthentication_Username As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents PanelBearerToken As System.Windows.Forms.Panel
    Friend WithEvents TextBoxBearerToken_Token As System.Windows.Forms.TextBox
    Friend WithEvents LabelToken As System.Windows.Forms.Label
End Class
