''' <summary>
''' A query on one node of the connection's OPC UA server: the node path, the attribute to read
''' and how often to refresh. The paths are read from the server.
''' </summary>
Public Class OPCProperty

    Private _id As Double
    ' The provider's settings as handed in (its TagString), so that those this dialog does not
    ' show, the advanced options among them, are kept.
    Private _Saved As String = ""

    Public Property DataConnection() As DataServer.DataConnection
        Get
            ' Each read builds a new query from the stored id and the saved settings, read as a
            ' stored tag is read (after its five header lines), then the values of this dialog.
            Dim connection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Query, -1)
            connection.Type = enumConnectionTypes.OPC
            If _Saved <> "" Then connection.OPC.TagString = _id & vbLf & vbLf & vbLf & vbLf & vbLf & _Saved
            With connection.OPC
                .Server = Server
                .Path = Path
                .Attribute = Attribute
                .RefreshRate = RefreshRate
            End With
            Return connection
        End Get
        Set(value As DataServer.DataConnection)
            _id = value.ID
            ' Without settings of this type only the id is taken.
            If value.OPC IsNot Nothing Then
                _Saved = value.OPC.TagString
                Server = value.OPC.Server
                Path = value.OPC.Path
                Attribute = value.OPC.Attribute
                RefreshRate = value.OPC.RefreshRate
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

    Public Property Path() As String
        Get
            Return ComboBoxPath.Text
        End Get
        Set(value As String)
            ComboBoxPath.Text = value
        End Set
    End Property

    Public Property Attribute() As String
        Get
            Return ComboBoxAttribute.Text
        End Get
        Set(value As String)
            ComboBoxAttribute.Text = value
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
        If If(Path, "").Trim = "" Then Return "Select the node."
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
            Columns = Query.OPC.Columns()
        Catch ex As Exception
            ' Without the data the options open with no columns to sort on.
        Finally
            Cursor.Current = Cursors.Default
        End Try
        If ConnectionOptions.EditProviderOptions(Query.OPC, Columns) Then _Saved = Query.OPC.TagString
    End Sub

    Private Sub OPCProperty_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' The nodes are read from the server; one that cannot be reached leaves the list empty.
        Try
            For Each NodePath As String In DataConnection.OPC.DataObjects()
                ComboBoxPath.Items.Add(NodePath)
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
