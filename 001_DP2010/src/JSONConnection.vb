''' <summary>
''' The connection to a JSON file or web service: the address, how to sign in (the Authentication
''' dialog), and an optional proxy. OK reads the data and lists its tables before it closes.
''' </summary>
Public Class JSONConnection

    ''' <summary>
    ''' Taken from the assigned connection and passed on each time DataConnection is read, so a
    ''' rebuilt connection keeps the same id.
    ''' </summary>
    Private _id As Double
    ' The sign-in settings, edited in the Authentication dialog; a new connection has none.
    Private _Authentication As New Authentication With {.AuthenticationType = 0}

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.JSONFile
            With connection.JSONFile
                ' Each value is read from its control at the time of the call, so the connection
                ' reflects what is on screen, whether or not OK was pressed.
                .Filename = Filename
                .UseProxy = UseProxy
                .ProxyServer = ProxyServer
                .ProxyPort = ProxyPort
                .ProxyUsername = ProxyUsername
                .ProxyPassword = ProxyPassword
                ' The sign-in settings come from the Authentication dialog object, which keeps
                ' them between openings of that dialog.
                .AuthenticationType = _Authentication.AuthenticationType
                .Authentication_LogOn_Username = _Authentication.Authentication_LogOn_Username
                .Authentication_LogOn_Password = _Authentication.Authentication_LogOn_Password
                .Authentication_LogOn_SSLCertificationVerification = _Authentication.Authentication_LogOn_SSLCertificationVerification
                .Authentication_Bearer_AccessTokenURL = _Authentication.Authentication_Bearer_AccessTokenURL
                .Authentication_Bearer_Username = _Authentication.Authentication_Bearer_Username
                .Authentication_Bearer_Password = _Authentication.Authentication_Bearer_Password
                .Authentication_Bearer_Token = _Authentication.Authentication_Bearer_Token
                ' PostData and the three headers are kept in the Authentication dialog too, under
                ' Authentication_ names, while the connection stores them without that prefix.
                .PostData = _Authentication.Authentication_PostData
                .Header1Name = _Authentication.Authentication_Header1Name
                .Header1Value = _Authentication.Authentication_Header1Value
                .Header2Name = _Authentication.Authentication_Header2Name
                .Header2Value = _Authentication.Authentication_Header2Value
                .Header3Name = _Authentication.Authentication_Header3Name
                .Header3Value = _Authentication.Authentication_Header3Value
            End With
            ' A fresh object on each read, so changing it has no effect here unless it is assigned
            ' back through the setter.
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            ' value must not be Nothing, since its ID is read before anything else.
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.JSONFile IsNot Nothing Then
                ' These properties write straight into the text boxes and check box, which are the
                ' only copy kept.
                Filename = value.JSONFile.Filename
                UseProxy = value.JSONFile.UseProxy
                ProxyServer = value.JSONFile.ProxyServer
                ProxyPort = value.JSONFile.ProxyPort
                ProxyUsername = value.JSONFile.ProxyUsername
                ProxyPassword = value.JSONFile.ProxyPassword
                With value.JSONFile
                    ' The sign-in values are written into the existing Authentication object, the
                    ' one the Authentication button shows.
                    _Authentication.AuthenticationType = .AuthenticationType
                    _Authentication.Authentication_LogOn_Username = .Authentication_LogOn_Username
                    _Authentication.Authentication_LogOn_Password = .Authentication_LogOn_Password
                    _Authentication.Authentication_LogOn_SSLCertificationVerification = .Authentication_LogOn_SSLCertificationVerification
                    _Authentication.Authentication_Bearer_AccessTokenURL = .Authentication_Bearer_AccessTokenURL
                    _Authentication.Authentication_Bearer_Username = .Authentication_Bearer_Username
                    _Authentication.Authentication_Bearer_Password = .Authentication_Bearer_Password
                    _Authentication.Authentication_Bearer_Token = .Authentication_Bearer_Token
                    _Authentication.Authentication_PostData = .PostData
                    _Authentication.Authentication_Header1Name = .Header1Name
                    _Authentication.Authentication_Header1Value = .Header1Value
                    _Authentication.Authentication_Header2Name = .Header2Name
                    _Authentication.Authentication_Header2Value = .Header2Value
                    _Authentication.Authentication_Header3Name = .Header3Name
                    _Authentication.Authentication_Header3Value = .Header3Value
                End With
            End If
        End Set
    End Property

#Region " Properties "

    ''' <summary>
    ''' Backed by TextBoxFilename, so browsing and typing both land here.
    ''' </summary>
    Public Property Filename() As String
        Get
            Return TextBoxFilename.Text
        End Get
        Set(value As String)
            TextBoxFilename.Text = value
        End Set
    End Property

    Public Property UseProxy() As Boolean
        Get
            Return CheckBoxUseProxy.Checked
        End Get
        Set(value As Boolean)
            CheckBoxUseProxy.Checked = value
        End Set
    End Property

    Public Property ProxyServer() As String
        Get
            Return TextBoxProxyServer.Text
        End Get
        Set(value As String)
            TextBoxProxyServer.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, and only checked for being non-empty when a proxy is used.
    ''' </summary>
    Public Property ProxyPort() As String
        Get
            Return TextBoxProxyPort.Text
        End Get
        Set(value As String)
            TextBoxProxyPort.Text = value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return TextBoxProxyUsername.Text
        End Get
        Set(value As String)
            TextBoxProxyUsername.Text = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return TextBoxProxyPassword.Text
        End Get
        Set(value As String)
            TextBoxProxyPassword.Text = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        ' Nothing and whitespace count as empty, so "   " asks for the address.
        If If(Filename, "").Trim = "" Then Return "Enter the file or web address."
        ' The proxy fields are required only while UseProxy is checked.
        If UseProxy AndAlso If(ProxyServer, "").Trim = "" Then Return "Enter the proxy server."
        If UseProxy AndAlso If(ProxyPort, "").Trim = "" Then Return "Enter the proxy port."
        Return ""
    End Function

    ''' <summary>
    ''' Reads the data and lists its tables; data without any fails too.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            ' Cursor.Current changes the cursor at once, and UseWaitCursor keeps it over the form
            ' while the read runs on the UI thread.
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            ' DataConnection builds a new connection from the controls, so the test reads exactly
            ' what would be returned. An empty table list is turned into an error naming the
            ' address.
            If DataConnection.JSONFile.DataObjects().Count = 0 Then Throw New Exception(Filename & " holds no table.")
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            ' The function only returns True or throws, so callers get the reason from the
            ' exception.
            Return True
        Catch ex As Exception
            ' The cursor is restored before the error goes to the caller's message.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            ' Throw on its own rethrows the same exception with its original stack and message.
            Throw
        End Try
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open, and so does a failed test.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            ' When message boxes are off, the dialog stays open without any message.
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Try
            ' Closes with OK only after the data has been read with the current settings.
            If TestConnection() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            ' The reason shown is the exception's message after "Test failed.".
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' Cancel closes without reading any data.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Dim Missing As String = MissingValue()
        Try
            ' A missing value is raised as an exception, so it reaches the same "Test failed."
            ' message as a failed read.
            If Missing <> "" Then Throw New Exception(Missing)
            ' Unlike OK, a successful test leaves the dialog open.
            If TestConnection() AndAlso _ProductCapabilities_ShowMessageBox Then MsgBox("Successfully tested.", MsgBoxStyle.Information, _ProgramName)
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub ButtonBrowseFilename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowseFilename.Click
        With OpenFileDialog1
            .Title = "Select a JSON file"
            .Filter = "JSON files|*.json|All files|*.*"
            .Multiselect = False
            ' The dialog starts from the name now in the box.
            .FileName = TextBoxFilename.Text
            ' The box changes only when a file is picked.
            If .ShowDialog = DialogResult.OK Then TextBoxFilename.Text = .FileName
        End With
    End Sub

    ''' <summary>
    ''' The sign-in settings change only when the Authentication dialog returns OK.
    ''' </summary>
    Private Sub ButtonAuthentication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAuthentication.Click
        ' Snapshot of all current settings, taken before the dialog opens, because the
        ' Authentication dialog edits _Authentication itself.
        Dim Saved As DataServer.DataConnection = DataConnection
        If _Authentication.ShowDialog <> DialogResult.OK Then
            ' The edited object is dropped and a new one takes its place, and the setter then
            ' copies the saved sign-in values into it.
            _Authentication = New Authentication
            ' This also writes the saved address and proxy values back into their controls, which
            ' still hold the same values.
            DataConnection = Saved
        End If
    End Sub

    Private Sub JSONConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The form takes the product icon from the resources.
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
