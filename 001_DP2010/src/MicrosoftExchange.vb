''' <summary>
''' Dialog form that edits the settings of a Microsoft Exchange data connection and checks them
''' before accepting. The values live only in the server, username and password text boxes and the
''' platform and authentication combo boxes, and the public properties read and write those controls
''' directly. Assigning DataConnection fills the controls and marks the form loaded, which
''' recomputes Valid; reading it builds a new connection from the current control values. Leaving a
''' text box or changing a combo selection also recomputes Valid. OK and Test both run
''' TestConnection, which opens a real Exchange connection, and OK closes the dialog only when that
''' test succeeds.
''' </summary>
Public Class MicrosoftExchange
    Private _loaded As Boolean = False
    Private _valid As Boolean = False
    ''' <summary>
    ''' Connection ID taken from the assigned DataConnection and written back into every connection
    ''' the getter builds, so the caller's identity survives an edit; it stays 0 if DataConnection
    ''' was never assigned.
    ''' </summary>
    Private _id As Double
    Public Property DataConnection() As DP2010.DataServer.DataConnection
        Set(value As DP2010.DataServer.DataConnection)
            _id = value.ID
            ' When the incoming connection has no Exchange settings, the controls keep their
            ' current contents and only the ID is taken over.
            If Not value.MicrosoftExchange Is Nothing Then
                Me.Server = value.MicrosoftExchange.Server
                Me.Username = value.MicrosoftExchange.Username
                Me.Password = value.MicrosoftExchange.Password
                Me.Platform = value.MicrosoftExchange.Platform
                Me.AuthenticationScheme = value.MicrosoftExchange.AuthenticationScheme
            End If
            ' Setting Loaded runs IsValid, so Valid reflects the values just copied in.
            Me.Loaded = True
        End Set
        Get
            ' Each read creates a fresh connection object from what the controls show right now,
            ' so edits made after assignment are included and the object passed in is not reused.
            Return New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1) With {
                .Type = enumConnectionTypes.MicrosoftExchange,
                .MicrosoftExchange = New DP2010.DataProvider.MicrosoftExchange With {
                    .Server = Me.Server,
                    .Username = Me.Username,
                    .Password = Me.Password,
                    .Platform = Me.Platform,
                    .AuthenticationScheme = Me.AuthenticationScheme
                }
            }
        End Get
    End Property
    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Try
            ' TestConnection throws rather than returning False on failure, so a failed test goes
            ' to the Catch and the dialog stays open for correction.
            Dim blnSuccess As Boolean = Me.TestConnection
            If blnSuccess Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox(ex.Message, vbExclamation, "DataPoint Standard")
        End Try
    End Sub
    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(value As Boolean)
            _loaded = value
            ' Every assignment, including False, re-evaluates Valid from the controls.
            Me.IsValid()
        End Set
    End Property
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(value As Boolean)
            _valid = value
        End Set
    End Property
    Private Sub IsValid()
        Dim blnIsValid As Boolean = False
        ' Password is not required. For example, server "srv", username "bob" and any selected
        ' platform and scheme give True, while an empty server gives False.
        If (Me.TextBoxServer.Text.Length > 0) And (Me.TextBoxUsername.Text.Length > 0) And (Not Me.ComboBoxPlatform.SelectedIndex = -1) And (Not Me.ComboBoxAuthentication.SelectedIndex = -1) Then
            blnIsValid = True
        End If
        Me.Valid = blnIsValid
    End Sub
    Public Overrides Function ToString() As String
        ' For example, server "srv" and username "bob" give "srv - bob", and an empty username
        ' gives "srv - " because an empty string is not Nothing.
        If Not Server Is Nothing Then
            If Not Username Is Nothing Then
                Return Server & " - " & Username
            Else
                Return Server
            End If
        Else
            Return "Unknown"
        End If
    End Function
    Public Property Server() As String
        Get
            Return TextBoxServer.Text
        End Get
        Set(value As String)
            TextBoxServer.Text = value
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
    Public Property Platform() As String
        Get
            If Me.ComboBoxPlatform.SelectedIndex = -1 Then
                Return Nothing
            Else
                Return Me.ComboBoxPlatform.SelectedItem.ToString
            End If
        End Get
        Set(value As String)
            Dim intIndex As Integer
            ' The comparison ignores case, the first match wins, and with no match the current
            ' selection stays unchanged; "EXCHANGE_ONLINE" would select an item "exchange_online".
            For Each item In Me.ComboBoxPlatform.Items
                If CStr(item).ToLower = value.ToLower Then
                    Me.ComboBoxPlatform.SelectedIndex = intIndex
                    Exit Property
                End If
                intIndex = intIndex + 1
            Next

        End Set
    End Property
    Public Property AuthenticationScheme() As String
        Get
            If Me.ComboBoxAuthentication.SelectedIndex = -1 Then
                Return Nothing
            Else
                Return Me.ComboBoxAuthentication.SelectedItem.ToString
            End If
        End Get
        Set(value As String)
            Dim intIndex As Integer
            For Each item In Me.ComboBoxAuthentication.Items
                ' Same case-insensitive lookup as Platform: first match selected, otherwise
                ' selection untouched.
                If CStr(item).ToLower = value.ToLower Then
                    Me.ComboBoxAuthentication.SelectedIndex = intIndex
                    Exit Property
                End If
                intIndex = intIndex + 1
            Next

        End Set
    End Property
    Private Function TestConnection() As Boolean
        Try
            ' These checks throw with a readable message so the caller's message box can say which
            ' field is missing before any network work starts.
            If Me.Server.Length = 0 Then
                Throw New Exception("Server not specified. ")
            End If
            If Me.Username.Length = 0 Then
                Throw New Exception("Username not specified. ")
            End If
            If Me.Platform.Length = 0 Then
                Throw New Exception("Platform not specified. ")
            End If
            If Me.AuthenticationScheme.Length = 0 Then
                Throw New Exception("Authentication scheme not specified. ")
            End If

            ' Both the global cursor and the form's wait cursor are set, and both are reset on the
            ' success path and in the Catch.
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            ' ID -1 makes this a throwaway connection, used only to produce a connection string
            ' from the current control values; the edited connection's ID is not involved.
            Dim con As New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, -1, "", enumConnectionLevel.Connection, -1) With {.Type = enumConnectionTypes.MicrosoftExchange}
            With con.MicrosoftExchange
                .Server = Me.Server
                .Username = Me.Username
                .Password = Me.Password
                .Platform = Me.Platform
                .AuthenticationScheme = Me.AuthenticationScheme

            End With
            Dim strConnection As String = con.MicrosoftExchange.ConnectionString
            Dim strLogFile As String = IO.Path.Combine(PPLIB.Logging.LogFolder, "Microsoft Exchange.log")
            ' Verbosity 3 and a log file path in the shared logging folder are appended, so each
            ' test writes its diagnostics to "Microsoft Exchange.log".
            strConnection = strConnection & ";Verbosity=" & 3 & ";Logfile=" & strLogFile
            ' The Using block disposes the connection even when Open or TestConnection throws.
            Using cn As New System.Data.CData.Exchange.ExchangeConnection(strConnection)
            cn.RuntimeLicense = "YOUR_CDATA_RUNTIME_LICENSE"
            cn.Open()
            cn.TestConnection()
            End Using
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Return True
        Catch ex As Exception
            ' The cursor is restored before rethrowing, so callers only need to show the message.
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Throw ex
        End Try
    End Function

    Private Sub TextBoxServer_Validated(sender As Object, e As EventArgs) Handles TextBoxServer.Validated
        Me.IsValid()
    End Sub

    Private Sub TextBoxUsername_Validated(sender As Object, e As EventArgs) Handles TextBoxUsername.Validated
        Me.IsValid()
    End Sub

    Private Sub TextBoxPassword_Validated(sender As Object, e As EventArgs) Handles TextBoxPassword.Validated
        Me.IsValid()
    End Sub

    Private Sub ComboBoxPlatform_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxPlatform.SelectedIndexChanged
        Me.IsValid()
    End Sub

    Private Sub ComboBoxAuthentication_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxAuthentication.SelectedIndexChanged
        Me.IsValid()
    End Sub

    Private Sub MicrosoftExchange_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The platform defaults to the last entry in the list on every load.
            If Me.ComboBoxPlatform.Items.Count > 0 Then
                Me.ComboBoxPlatform.SelectedIndex = Me.ComboBoxPlatform.Items.Count - 1
            End If
            ' A default server endpoint is filled in only when the server box is still empty and
            ' the chosen platform is "exchange_online", so a server that is already set is kept.
            If (Me.TextBoxServer.Text.Length = 0) AndAlso (Not Me.ComboBoxPlatform.SelectedItem Is Nothing) Then
                If Me.ComboBoxPlatform.SelectedItem.ToString.ToLower = "exchange_online" Then
                    Me.TextBoxServer.Text = "https://outlook.office365.com/EWS/Exchange.asmx"
                End If
            End If
            ' The authentication scheme falls back to the first entry only when nothing is
            ' selected yet.
            If (Me.ComboBoxAuthentication.Items.Count > 0) And (Me.ComboBoxAuthentication.SelectedIndex = -1) Then
                Me.ComboBoxAuthentication.SelectedIndex = 0
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonTest_Click(sender As Object, e As EventArgs) Handles ButtonTest.Click
        Try
            ' With message boxes disabled the test is skipped entirely, since its result could not
            ' be reported.
            If _ProductCapabilities_ShowMessageBox Then
                If Me.TestConnection Then
                    MsgBox("Successfully tested.", vbInformation, "DataPoint Standard")
                End If
            End If
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, vbExclamation, "DataPoint Standard")
        End Try
    End Sub
End Class
