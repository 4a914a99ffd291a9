''' <summary>
''' A query on a Facebook page: the page address and its id (found with the Find dialog), and how
''' often to refresh.
''' </summary>
Public Class DynamicLikes

    Private _id As Double
    ' The provider's settings as handed in (its TagString), so that those this dialog does not
    ' show, the advanced options among them, are kept.
    Private _Saved As String = ""

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new query from the stored id and the saved settings, read as a
            ' stored tag is read (after its five header lines), then the values of this dialog.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            connection.Type = enumConnectionTypes.DynamicLikes
            If _Saved <> "" Then connection.DynamicLikes.TagString = _id & vbLf & vbLf & vbLf & vbLf & vbLf & _Saved
            With connection.DynamicLikes
                .FacebookURL = FacebookURL
                .FacebookID = FacebookID
                .RefreshRate = RefreshRate
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.DynamicLikes IsNot Nothing Then
                _Saved = value.DynamicLikes.TagString
                FacebookURL = value.DynamicLikes.FacebookURL
                ' An empty stored value keeps what the caller filled in before.
                If value.DynamicLikes.FacebookID & "" <> "" Then FacebookID = value.DynamicLikes.FacebookID
                RefreshRate = value.DynamicLikes.RefreshRate
            End If
        End Set
    End Property

#Region " Properties "

    Public Property FacebookURL() As String
        Get
            Return TextBoxFacebookURL.Text
        End Get
        Set(value As String)
            TextBoxFacebookURL.Text = value
        End Set
    End Property

    Public Property FacebookID() As String
        Get
            Return TextBoxFacebookID.Text
        End Get
        Set(value As String)
            TextBoxFacebookID.Text = value
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            ' A stored value outside the box's range is brought within it.
            NumericUpDownRefreshRate.Value = Math.Min(NumericUpDownRefreshRate.Maximum, Math.Max(NumericUpDownRefreshRate.Minimum, CDec(value)))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The message asking for the first required value left empty; "" when all are there.
    ''' </summary>
    Private Function MissingValue() As String
        If If(FacebookURL, "").Trim = "" Then Return "Enter the page, or find it."
        Return ""
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A required value left empty keeps the dialog open.
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The advanced options are the provider's own; they change only when that dialog returns OK.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        Dim Query As DataServer.DataConnection = DataConnection
        Dim Columns As List(Of String) = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            Columns = Query.DynamicLikes.Columns()
        Catch ex As Exception
            ' Without the data the options open with no columns to sort on.
        Finally
            Cursor.Current = Cursors.Default
        End Try
        If ConnectionOptions.EditProviderOptions(Query.DynamicLikes, Columns) Then _Saved = Query.DynamicLikes.TagString
    End Sub

    Private Sub ButtonFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFind.Click
        Dim f As New DynamicLikesFind
        If f.ShowDialog() = DialogResult.OK Then
            FacebookURL = f.FacebookURL
            FacebookID = f.FacebookID
        End If
    End Sub

    Private Sub DynamicLikes_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
