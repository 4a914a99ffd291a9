''' <summary>
''' The connection to an Access database file: the file, an optional workgroup file with its
''' user, and the database password. OK opens the database to list its tables before it closes.
''' </summary>
Public Class DatabaseAccess

    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.MicrosoftAccess
            With connection.MicrosoftAccess
                .File = File
                .WorkgroupFile = WorkgroupFile
                .Username = Username
                .Password = Password
                .DatabasePassword = DatabasePassword
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.MicrosoftAccess IsNot Nothing Then
                File = value.MicrosoftAccess.File
                WorkgroupFile = value.MicrosoftAccess.WorkgroupFile
                Username = value.MicrosoftAccess.Username
                Password = value.MicrosoftAccess.Password
                DatabasePassword = value.MicrosoftAccess.DatabasePassword
            End If
        End Set
    End Property

#Region " Properties "

    Public Property File() As String
        Get
            Return TextBoxFile.Text
        End Get
        Set(value As String)
            TextBoxFile.Text = value
        End Set
    End Property

    Public Property WorkgroupFile() As String
        Get
            Return TextBoxWorkgroupFile.Text
        End Get
        Set(value As String)
            TextBoxWorkgroupFile.Text = value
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

    Public Property DatabasePassword() As String
        Get
            Return TextBoxDatabasePassword.Text
        End Get
        Set(value As String)
            TextBoxDatabasePassword.Text = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(File, "").Trim = "" Then Return "Select the database file."
        Return ""
    End Function

    ''' <summary>
    ''' Opens the database and lists its tables; any failure is thrown to the caller.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            DataConnection.MicrosoftAccess.DataObjects()
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Return True
        Catch ex As Exception
            ' The cursor is restored before the error goes to the caller's message.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Throw
        End Try
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open, and so does a failed test.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Try
            If TestConnection() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Dim Missing As String = MissingValue()
        Try
            If Missing <> "" Then Throw New Exception(Missing)
            If TestConnection() AndAlso _ProductCapabilities_ShowMessageBox Then MsgBox("Successfully tested.", MsgBoxStyle.Information, _ProgramName)
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub ButtonBrowseFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowseFile.Click
        With OpenFileDialog1
            .Title = "Select an Access database"
            .Filter = "Access databases|*.mdb;*.accdb|All files|*.*"
            .Multiselect = False
            .FileName = TextBoxFile.Text
            If .ShowDialog = DialogResult.OK Then TextBoxFile.Text = .FileName
        End With
    End Sub

    Private Sub ButtonBrowseWorkgroupFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowseWorkgroupFile.Click
        With OpenFileDialog1
            .Title = "Select a workgroup file"
            .Filter = "Workgroup files|*.mdw|All files|*.*"
            .Multiselect = False
            .FileName = TextBoxWorkgroupFile.Text
            If .ShowDialog = DialogResult.OK Then TextBoxWorkgroupFile.Text = .FileName
        End With
    End Sub

    Private Sub DatabaseAccess_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
