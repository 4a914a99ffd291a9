' A dialog form for editing one OLE DB connection, where the text box holds the provider value and
' is passed as the whole connection string when testing. A caller loads it through the
' DataConnection setter, which copies the ID and provider and marks the form loaded. Reading
' DataConnection builds a connection object from those values. Validity is recomputed whenever the
' text changes or Loaded is set. OK closes the dialog only after a test connection opens and
' closes without error.
Imports System.Data.OleDb

Public Class DatabaseOLEDB

    Public Property DataConnection() As DP2010.DataServer.DataConnection
        Get
            ' Each read creates a new connection object from the stored _id and the text box text
            ' as it is at that moment.
            Dim connection As New DP2010.DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1)
            With connection
                .Type = enumConnectionTypes.OLEDB
                .OLEDB.Provider = Provider
            End With
            Return connection
        End Get
        Set(ByVal Value As DP2010.DataServer.DataConnection)
            _id = Value.ID
            ' If Value.OLEDB is Nothing, the text box keeps its previous text, and validity is
            ' then computed against that text.
            If Value.OLEDB IsNot Nothing Then
                Provider = Value.OLEDB.Provider
            End If
            ' Setting Loaded runs IsValid, so Valid reflects the copied provider immediately.
            Loaded = True
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try

            ' Close the form if the remainder of OK_Click succeeds.
            If TestConnection() Then
                DialogResult = DialogResult.OK
                Me.Close()
            End If

            ' Display any error message.
        Catch ex As Exception
            ' When message boxes are disabled, a failed OK leaves the form open with no visible
            ' feedback.
            If _ProductCapabilities_ShowMessageBox Then MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

#Region " Valid "

    Private _loaded As Boolean = False
    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(ByVal value As Boolean)
            _loaded = value
            IsValid()
        End Set
    End Property

    Private _valid As Boolean = False
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(ByVal value As Boolean)
            _valid = value
        End Set
    End Property

    Private Sub IsValid()
        Dim valid As Boolean = False

        ' Only checks for non-empty text: "" gives False and any character gives True. No
        ' connection is attempted here.
        If TextBoxProvider.Text.Length > 0 Then
            valid = True
        End If
        Me.Valid = valid
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return Provider
    End Function

    Public Property Provider() As String
        Get
            Return TextBoxProvider.Text
        End Get
        Set(ByVal Value As String)
            TextBoxProvider.Text = Value
        End Set
    End Property

#Region " Text Change Events "

    Private Sub TextBoxProvider_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxProvider.TextChanged
        IsValid()
    End Sub

    Private Sub TextBoxProvider_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxProvider.Validated
        IsValid()
    End Sub

#End Region

    Private _id As Double

    Private Function TestConnection() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True

            ' The provider text box content is used verbatim as the connection string.
            Dim c As New OleDbConnection(Provider)
            c.Open()
            c.Close()

            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

            Return True

        Catch ex As Exception
            ' The cursor is reset here as well, so the wait cursor is cleared before the exception
            ' propagates to the caller.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Throw ex
        End Try
    End Function

    Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Try
            ' Because of AndAlso, no test runs at all when message boxes are disabled.
            If _ProductCapabilities_ShowMessageBox AndAlso TestConnection() Then
                MsgBox("Successfully tested.", MsgBoxStyle.Information, "DataPoint Standard")
            End If
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub DatabaseOLEDB_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
