''' <summary>
''' The connection to an OData service: its address, an optional sign-in with its scheme and an
''' optional proxy. OK reads the service and lists its tables before it closes.
''' </summary>
Public Class oDataConnection

    ''' <summary>
    ''' Set only by the DataConnection setter, so every connection the getter builds carries the id
    ''' of the last connection assigned.
    ''' </summary>
    Private _id As Double

    ''' <summary>
    ''' The form's controls are the only store of the settings: the getter copies them into a new
    ''' object and the setter copies the other way, so two reads give two separate objects and
    ''' changes made to a returned object never reach the form.
    ''' </summary>
    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            ' The type is fixed to oData whatever the type of the connection that was assigned.
            connection.Type = enumConnectionTypes.oData
            With connection.oData
                .URI = URI
                ' Every value is copied whether or not its box is ticked, so user name and
                ' password travel even with LogOn off.
                .LogOn = LogOn
                .Username = Username
                .Password = Password
                .AuthenticationScheme = AuthenticationScheme
                .UseProxy = UseProxy
                .ProxyServer = ProxyServer
                .ProxyPort = ProxyPort
                .ProxyUsername = ProxyUsername
                .ProxyPassword = ProxyPassword
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            ' The id is taken even when value.oData is Nothing, so assigning a connection of
            ' another type changes the id but leaves the controls as they were.
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.oData IsNot Nothing Then
                URI = value.oData.URI
                LogOn = value.oData.LogOn
                Username = value.oData.Username
                Password = value.oData.Password
                AuthenticationScheme = value.oData.AuthenticationScheme
                UseProxy = value.oData.UseProxy
                ProxyServer = value.oData.ProxyServer
                ProxyPort = value.oData.ProxyPort
                ProxyUsername = value.oData.ProxyUsername
                ProxyPassword = value.oData.ProxyPassword
            End If
        End Set
    End Property

#Region " Properties "

    Public Property URI() As String
        Get
            ' Read straight from the text box, untrimmed, so the value is whatever is on screen at
            ' the moment of the call.
            Return TextBoxURI.Text
        End Get
        Set(value As String)
            TextBoxURI.Text = value
        End Set
    End Property

    Public Property LogOn() As Boolean
        Get
            Return CheckBoxLogOn.Checked
        End Get
        Set(value As Boolean)
            CheckBoxLogOn.Checked = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return TextBoxUsername.Text
        End Get
        Set(value As String)
            TextBoxUsername.Text = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return TextBoxPassword.Text
        End Get
        Set(value As String)
            TextBoxPassword.Text = value
        End Set
    End Property

    Public Property AuthenticationScheme() As String
        Get
            ' The combo box's text, not a selected index, is what reaches the connection.
            Return ComboBoxAuthenticationScheme.Text
        End Get
        Set(value As String)
            ComboBoxAuthenticationScheme.Text = value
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
        ' Checks run in this order and the first failure wins: with an empty address and a proxy
        ' ticked but its server empty, only "Enter the service address." comes back. If(x, "")
        ' turns Nothing into "", and Trim makes a value of spaces count as empty.
        If If(URI, "").Trim = "" Then Return "Enter the service address."
        ' The password is never required, so an empty password passes.
        If LogOn AndAlso If(Username, "").Trim = "" Then Return "Enter the user name."
        If UseProxy AndAlso If(ProxyServer, "").Trim = "" Then Return "Enter the proxy server."
        If UseProxy AndAlso If(ProxyPort, "").Trim = "" Then Return "Enter the proxy port."
        Return ""
    End Function

    ''' <summary>
    ''' Reads the service and lists its tables; a service without any fails too.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            ' DataConnection builds a fresh connection from the current controls, so the test uses
            ' exactly what is on screen; a count of 0 is turned into an exception so an empty
            ' service fails like an unreachable one.
            If DataConnection.oData.DataObjects().Count = 0 Then Throw New Exception(URI & " offers no table.")
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            ' There is no path that returns False: the function returns True or throws, so a
            ' caller's If only ever sees True.
            Return True
        Catch ex As Exception
            ' The cursor is restored before the error goes to the caller's message.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            ' A bare Throw passes on the same exception with its stack trace unchanged.
            Throw
        End Try
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open, and so does a failed test.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            ' With message boxes turned off, the click does nothing visible and the dialog simply
            ' stays open.
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Try
            ' Only a test that returns without throwing sets OK and closes; any error goes to the
            ' Catch below and the dialog stays open.
            If TestConnection() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' DialogResult is set before Close so the caller's ShowDialog returns Cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Dim Missing As String = MissingValue()
        Try
            ' A missing value is thrown into the same Catch, so it shows as "Test failed. Enter
            ' the ...", unlike OK, which shows the request alone.
            If Missing <> "" Then Throw New Exception(Missing)
            ' The dialog stays open after a test either way; success is only reported when message
            ' boxes are allowed.
            If TestConnection() AndAlso _ProductCapabilities_ShowMessageBox Then MsgBox("Successfully tested.", MsgBoxStyle.Information, _ProgramName)
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub oDataConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
