''' <summary>
''' The connection to an Excel workbook: its file, absolute or relative to the presentation.
''' OK refuses a file that does not exist.
''' </summary>
Public Class ExcelConnection

    Private _id As Double

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new connection from the stored id and the current values. The id is
            ' 0 if no connection was ever assigned.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            connection.Type = enumConnectionTypes.Excel
            With connection.Excel
                .Filename = Filename
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.Excel IsNot Nothing Then
                Filename = value.Excel.Filename
            End If
        End Set
    End Property

#Region " Properties "

    Public Property Filename() As String
        Get
            Return TextBoxFilename.Text
        End Get
        Set(value As String)
            TextBoxFilename.Text = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(Filename, "").Trim = "" Then Return "Select the workbook."
        Return ""
    End Function

    ''' <summary>
    ''' The workbook must exist; a name without a folder is looked up beside the presentation.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            If Not IO.File.Exists(ReplaceSystemFolders(Filename, Globals.DataPoint.Application.ActivePresentation.FullName)) Then Throw New Exception("File " & Filename & " does not exist.")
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

    Private Sub ButtonBrowseFilename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowseFilename.Click
        With OpenFileDialog1
            .Title = "Select an Excel workbook"
            .Filter = "Excel workbooks|*.xlsx;*.xlsm;*.xls|All files|*.*"
            .Multiselect = False
            .FileName = TextBoxFilename.Text
            If .ShowDialog = DialogResult.OK Then TextBoxFilename.Text = .FileName
        End With
    End Sub

    Private Sub ExcelConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
