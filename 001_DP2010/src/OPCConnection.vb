''' <summary>
''' The connection to an OPC UA server: its endpoint and whether to use a secure channel. OK
''' connects before it closes.
''' </summary>
Public Class OPCConnection

    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.OPC
            With connection.OPC
                .Server = Server
                .UseSecurity = UseSecurity
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.OPC IsNot Nothing Then
                Server = value.OPC.Server
                UseSecurity = value.OPC.UseSecurity
            End If
        End Set
    End Property

#Region " Properties "

    Public Property Server() As String
        Get
            Return TextBoxServer.Text
        End Get
        Set(value As String)
            TextBoxServer.Text = value
        End Set
    End Property

    Public Property UseSecurity() As Boolean
        Get
            Return CheckBoxUseSecurity.Checked
        End Get
        Set(value As Boolean)
            CheckBoxUseSecurity.Checked = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(Server, "").Trim = "" Then Return "Enter the server endpoint."
        Return ""
    End Function

    ''' <summary>
    ''' Connects to the server; any failure is thrown to the caller.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            If Not DataConnection.OPC.TestConnection() Then Throw New Exception("No connection to " & Server & ".")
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

    Private Sub OPCConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
