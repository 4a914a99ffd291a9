''' <summary>
''' The connection to an ODBC data source (DSN) of this machine, with an optional sign-in. The
''' caller fills DataSources first. OK opens the source and lists its tables before it closes.
''' </summary>
Public Class DatabaseODBC

    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.ODBC
            With connection.ODBC
                .Server = Server
                .Username = Username
                .Password = Password
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.ODBC IsNot Nothing Then
                Server = value.ODBC.Server
                Username = value.ODBC.Username
                Password = value.ODBC.Password
            End If
        End Set
    End Property

#Region " Properties "

    Public Property Server() As String
        Get
            Return ComboBoxServer.Text
        End Get
        Set(value As String)
            ComboBoxServer.Text = value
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

    ''' <summary>
    ''' The data source names the list offers.
    ''' </summary>
    Public WriteOnly Property DataSources() As List(Of String)
        Set(value As List(Of String))
            ComboBoxServer.Items.Clear()
            If value IsNot Nothing Then ComboBoxServer.Items.AddRange(value.ToArray)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(Server, "").Trim = "" Then Return "Select the data source."
        Return ""
    End Function

    ''' <summary>
    ''' Opens the source and lists its tables; any failure is thrown to the caller.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            DataConnection.ODBC.DataObjects()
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

    Private Sub DatabaseODBC_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
