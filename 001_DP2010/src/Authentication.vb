' A modal settings dialog for choosing an authentication method and entering its credentials, an
' optional body of post data, and up to three header name/value pairs. The caller fills the public
' properties before showing the form and reads them back after it closes, keeping the values only
' when the dialog result is OK. Every property reads and writes a control directly, so the
' controls themselves hold all of the state. The combo box index picks which of five panels is
' shown, and SetControl redraws that choice whenever the index changes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms

Public Class Authentication

    ''' <summary>
    ''' Makes exactly one of the five panels visible for indices 0 to 4. Any other index matches no
    ''' case and leaves the panels as they were, for example -1 when nothing is selected.
    ''' </summary>
    Private Sub SetControl()
        Select Case ComboBoxAuthenticationType.SelectedIndex
            Case 0
                PanelNoAuthentication.Visible = True
                PanelBasicAuthentication.Visible = False
                PanelBearerURL.Visible = False
                PanelBearerToken.Visible = False
                PanelPostData.Visible = False
            Case 1
                PanelNoAuthentication.Visible = False
                PanelBasicAuthentication.Visible = True
                PanelBearerURL.Visible = False
                PanelBearerToken.Visible = False
                PanelPostData.Visible = False
            Case 2
                PanelNoAuthentication.Visible = False
                PanelBasicAuthentication.Visible = False
                PanelBearerURL.Visible = True
                PanelBearerToken.Visible = False
                PanelPostData.Visible = False
            Case 3
                PanelNoAuthentication.Visible = False
                PanelBasicAuthentication.Visible = False
                PanelBearerURL.Visible = False
                PanelBearerToken.Visible = True
                PanelPostData.Visible = False
            Case 4
                PanelNoAuthentication.Visible = False
                PanelBasicAuthentication.Visible = False
                PanelBearerURL.Visible = False
                PanelBearerToken.Visible = False
                PanelPostData.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' WinForms raises this event only when the index actually changes. If the AuthenticationType
    ''' setter assigns the index the combo box already has, SetControl does not run and the panels
    ''' keep their current visibility.
    ''' </summary>
    Private Sub ComboBoxAuthenticationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxAuthenticationType.SelectedIndexChanged
        SetControl()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The caller's ShowDialog returns this value, which tells it whether to read the
        ' properties back.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Declared as Double but backed by an integer index. The setter converts with CType, which
    ''' rounds halves to even, so 2.5 selects 2 and 3.5 selects 4. A value outside the item range
    ''' makes the combo box throw. The getter widens the index, so it returns -1.0 when nothing is
    ''' selected.
    ''' </summary>
    Public Property AuthenticationType As Double
        Set(value As Double)
            ComboBoxAuthenticationType.SelectedIndex = CType(value, Int32)
        End Set
        Get
            Return ComboBoxAuthenticationType.SelectedIndex
        End Get
    End Property

    ''' <summary>
    ''' The text is returned exactly as typed, with no trimming or validation, and it is read
    ''' whichever panel is visible.
    ''' </summary>
    Public Property Authentication_LogOn_Username As String
        Set(value As String)
            TextBoxBasicAuthentication_Username.Text = value
        End Set
        Get
            Return TextBoxBasicAuthentication_Username.Text
        End Get
    End Property

    Public Property Authentication_LogOn_Password As String
        Set(value As String)
            TextBoxBasicAuthentication_Password.Text = value
        End Set
        Get
            Return TextBoxBasicAuthentication_Password.Text
        End Get
    End Property

    ''' <summary>
    ''' Round-trips the checkbox state. Unlike the text fields, it is never empty.
    ''' </summary>
    Public Property Authentication_LogOn_SSLCertificationVerification As Boolean
        Set(value As Boolean)
            CheckBoxSSLCertificateVerification.Checked = value
        End Set
        Get
            Return CheckBoxSSLCertificateVerification.Checked
        End Get
    End Property

    ''' <summary>
    ''' Used with index 2. The URL is stored as plain text and is not checked for form.
    ''' </summary>
    Public Property Authentication_Bearer_AccessTokenURL As String
        Set(value As String)
            TextBoxBearerURL_URL.Text = value
        End Set
        Get
            Return TextBoxBearerURL_URL.Text
        End Get
    End Property

    Public Property Authentication_Bearer_Username As String
        Set(value As String)
            TextBoxBearerURL_Username.Text = value
        End Set
        Get
            Return TextBoxBearerURL_Username.Text
        End Get
    End Property

    Public Property Authentication_Bearer_Password As String
        Set(value As String)
            TextBoxBearerURL_Password.Text = value
        End Set
        Get
            Return TextBoxBearerURL_Password.Text
        End Get
    End Property

    ''' <summary>
    ''' Used with index 3. An empty token comes back as an empty string, not as Nothing.
    ''' </summary>
    Public Property Authentication_Bearer_Token As String
        Set(value As String)
            TextBoxBearerToken_Token.Text = value
        End Set
        Get
            Return TextBoxBearerToken_Token.Text
        End Get
    End Property
    ''' <summary>
    ''' Used with index 4. Multi-line or structured content passes through unchanged.
    ''' </summary>
    Public Property Authentication_PostData As String
        Set(value As String)
            TextBoxPostData.Text = value
        End Set
        Get
            Return TextBoxPostData.Text
        End Get
    End Property

    ''' <summary>
    ''' SetControl never touches the three header pairs, so their values are kept and returned for
    ''' every authentication type. Each name and value is a separate text box, so the caller must
    ''' pair them itself and decide what to do when a name is blank.
    ''' </summary>
    Public Property Authentication_Header1Name As String
        Set(value As String)
            TextBoxHeader1Name.Text = value
        End Set
        Get
            Return TextBoxHeader1Name.Text
        End Get
    End Property
    Public Property Authentication_Header1Value As String
        Set(value As String)
            TextBoxHeader1Value.Text = value
        End Set
        Get
            Return TextBoxHeader1Value.Text
        End Get
    End Property
    Public Property Authentication_Header2Name As String
        Set(value As String)
            TextBoxHeader2Name.Text = value
        End Set
        Get
            Return TextBoxHeader2Name.Text
        End Get
    End Property
    Public Property Authentication_Header2Value As String
        Set(value As String)
            TextBoxHeader2Value.Text = value
        End Set
        Get
            Return TextBoxHeader2Value.Text
        End Get
    End Property
    Public Property Authentication_Header3Name As String
        Set(value As String)
            TextBoxHeader3Name.Text = value
        End Set
        Get
            Return TextBoxHeader3Name.Text
        End Get
    End Property
    Public Property Authentication_Header3Value As String
        Set(value As String)
            TextBoxHeader3Value.Text = value
        End Set
        Get
            Return TextBoxHeader3Value.Text
        End Get
    End Property

End Class
