''' <summary>
''' The connection to Yammer through an access token; the caller remembers the token. OK checks
''' the token with the service before it closes.
''' </summary>
Public Class MicrosoftYammer

    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.MicrosoftYammer
            With connection.MicrosoftYammer
                .AccessToken = AccessToken
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.MicrosoftYammer IsNot Nothing Then
                ' An empty stored value keeps what the caller filled in before.
                If value.MicrosoftYammer.AccessToken & "" <> "" Then AccessToken = value.MicrosoftYammer.AccessToken
            End If
        End Set
    End Property

#Region " Properties "

    Public Property AccessToken() As String
        Get
            Return TextBoxAccessToken.Text
        End Get
        Set(value As String)
            TextBoxAccessToken.Text = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(AccessToken, "").Trim = "" Then Return "Enter the access token."
        Return ""
    End Function

    ''' <summary>
    ''' Asks the service with the token; any failure is thrown to the caller.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            If Not DataConnection.MicrosoftYammer.TestConnection() Then Throw New Exception("The token was not accepted.")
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

    Private Sub MicrosoftYammer_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
