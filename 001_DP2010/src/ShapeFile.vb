''' <summary>
''' Dialog for a shape whose value names a file (object, audio, video): the connection, column and
''' row of the value, and how the file name is completed. Each of those shapes' dialogs derives from
''' it with the properties of its Design class.
''' </summary>
Public Class ShapeFile

#Region " Data "

    Private _loaded As Boolean = False
    Private _shown As Boolean = False
    Private _DataConnections As List(Of DataServer.DataConnection)
    Private _ConnectionID As Double = -1
    Private _Column As String

    Private _dataserver As DataServer.Server
    Public Property DataServer() As DataServer.Server
        Get
            Return _dataserver
        End Get
        Set(ByVal value As DataServer.Server)
            _dataserver = value
        End Set
    End Property

    Private _dataservername As String
    Public Property DataServerName() As String
        Get
            Return _dataservername
        End Get
        Set(ByVal value As String)
            _dataservername = value
        End Set
    End Property

    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' The id of the selected connection, 0 with none; set, it is the one to select when shown.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            If ComboBoxConnections.SelectedIndex < 0 Then Return 0
            Return _DataConnections(ComboBoxConnections.SelectedIndex).ID
        End Get
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
    End Property

    Public Property Column() As String
        Get
            If ComboBoxColumns.SelectedItem Is Nothing Then Return _Column
            Return ComboBoxColumns.SelectedItem.ToString
        End Get
        Set(ByVal value As String)
            _Column = value
        End Set
    End Property

    Public Property RowNumber() As Double
        Get
            Return NumericUpDownRowNumber.Value
        End Get
        Set(ByVal value As Double)
            ' A row outside the box's range, which starts at 1, keeps the current row.
            If NumericUpDownRowNumber.Minimum <= value And value <= NumericUpDownRowNumber.Maximum Then NumericUpDownRowNumber.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Called once the caller has set the properties.
    ''' </summary>
    Public Sub Loaded()
        SetControls()
        _loaded = True
    End Sub

    ''' <summary>
    ''' The data of the selected connection, or Nothing when there is no server to ask.
    ''' </summary>
    Private Function SelectedData() As DataTable
        If _dataserver Is Nothing OrElse _dataservername Is Nothing OrElse ComboBoxConnections.SelectedIndex < 0 Then Return Nothing
        Return _dataserver.GetData(_dataservername, _DataConnections(ComboBoxConnections.SelectedIndex).ID)
    End Function

    ''' <summary>
    ''' The value at the selected column and row, as text; "" when there is none.
    ''' </summary>
    Private Function SelectedValue() As String
        Try
            Dim Data As DataTable = SelectedData()
            If Data Is Nothing OrElse ComboBoxColumns.SelectedItem Is Nothing OrElse RowNumber > Data.Rows.Count Then Return ""
            ' Rows count from 1 for the user.
            Return Data.Rows(CInt(RowNumber) - 1).Item(ComboBoxColumns.SelectedItem.ToString) & ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub ComboBoxConnections_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.SelectedIndexChanged
        ' The column keeps its name when the new connection has it too.
        Dim OldColumn As Object = If(ComboBoxColumns.SelectedItem, _Column)
        ComboBoxColumns.Items.Clear()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim Data As DataTable = SelectedData()
            If Data IsNot Nothing Then
                For Each DataColumn As System.Data.DataColumn In Data.Columns
                    ComboBoxColumns.Items.Add(DataColumn.ColumnName)
                Next
            End If
            If OldColumn IsNot Nothing AndAlso ComboBoxColumns.Items.Contains(OldColumn) Then
                ComboBoxColumns.SelectedItem = OldColumn
            ElseIf ComboBoxColumns.Items.Count > 0 Then
                ComboBoxColumns.SelectedIndex = 0
            End If
            ColumnsChanged(Data)
        Catch ex As Exception
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Failed to get a list of columns: " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ShowPreviewData()
    End Sub

    Private Sub Selection_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxColumns.SelectedIndexChanged, NumericUpDownRowNumber.ValueChanged
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' Fills the connections once the dialog is up, and selects the one and the column it was
    ''' given.
    ''' </summary>
    Private Sub Shape_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        _shown = True
        If _DataConnections Is Nothing Then Exit Sub
        For Each DataConnection As DataServer.DataConnection In _DataConnections
            ComboBoxConnections.Items.Add(DataConnection.DisplayName & "")
        Next
        If ComboBoxConnections.Items.Count = 0 Then Exit Sub
        Dim Index As Integer = _DataConnections.FindIndex(Function(c) c.ID = _ConnectionID)
        ComboBoxConnections.SelectedIndex = If(Index >= 0, Index, 0)
    End Sub

    ''' <summary>
    ''' A connection and a column are needed: without them the shape has no value to show.
    ''' </summary>
    Private Function MissingValue() As String
        If ComboBoxConnections.SelectedIndex < 0 Then Return "Select a data connection. Add one in the connections list first when there is none."
        If ComboBoxColumns.SelectedItem Is Nothing Then Return "Select a column."
        Return ""
    End Function

#End Region

#Region " File name "

    ''' <summary>
    ''' How the column's value names the file, in the order of the Design classes' ColumnContains
    ''' enums: folder, name and extension; folder and name; name and extension; name only.
    ''' </summary>
    Protected Property ColumnContains() As Integer
        Get
            If RadioButtonFolderFilename.Checked Then Return 1
            If RadioButtonFilenameExtension.Checked Then Return 2
            If RadioButtonFilenameOnly.Checked Then Return 3
            Return 0
        End Get
        Set(ByVal value As Integer)
            Select Case value
                Case 1
                    RadioButtonFolderFilename.Checked = True
                Case 2
                    RadioButtonFilenameExtension.Checked = True
                Case 3
                    RadioButtonFilenameOnly.Checked = True
                Case Else
                    RadioButtonFolderFilenameExtension.Checked = True
            End Select
        End Set
    End Property

    Protected Property ColumnContainsFolder() As String
        Get
            Return TextBoxFolder.Text
        End Get
        Set(ByVal value As String)
            TextBoxFolder.Text = value
        End Set
    End Property

    Protected Property ColumnContainsExtension() As String
        Get
            Return TextBoxExtension.Text
        End Get
        Set(ByVal value As String)
            TextBoxExtension.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The file name the value gives, completed by the shape's Design class.
    ''' </summary>
    Protected Overridable Function Translate(ByVal Value As String) As String
        Return Value
    End Function

    ''' <summary>
    ''' The shape's tip, shown once a session when the dialog loads.
    ''' </summary>
    Protected Overridable Sub ShowTip()
    End Sub

    ''' <summary>
    ''' The folder is asked for only when the column lacks it, and so is the extension.
    ''' </summary>
    Private Sub SetControls()
        Dim NeedsFolder As Boolean = RadioButtonFilenameExtension.Checked Or RadioButtonFilenameOnly.Checked
        Dim NeedsExtension As Boolean = RadioButtonFolderFilename.Checked Or RadioButtonFilenameOnly.Checked
        TextBoxFolder.Enabled = NeedsFolder
        ButtonBrowse.Enabled = NeedsFolder
        TextBoxExtension.Enabled = NeedsExtension
    End Sub

    Private Sub ColumnsChanged(ByVal Data As DataTable)
    End Sub

    ''' <summary>
    ''' Shows the file the selected value names, completed with the folder and extension.
    ''' </summary>
    Private Sub ShowPreviewData()
        If Not _shown Then Exit Sub
        Dim Value As String = SelectedValue()
        If Value <> "" Then
            Value = Translate(Value)
            Try
                Value = ReplaceSystemFolders(Value, Globals.DataPoint.Application.ActivePresentation.FullName)
            Catch ex As Exception
            End Try
        End If
        LabelPreview.Text = Value
    End Sub

    Private Sub ColumnContains_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonFolderFilenameExtension.CheckedChanged, RadioButtonFolderFilename.CheckedChanged, RadioButtonFilenameExtension.CheckedChanged, RadioButtonFilenameOnly.CheckedChanged, TextBoxFolder.TextChanged, TextBoxExtension.TextChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub ButtonBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonBrowse.Click
        Dim fbd As New FolderBrowserDialog
        fbd.Description = "Select a folder"
        If IO.Directory.Exists(TextBoxFolder.Text) Then fbd.SelectedPath = TextBoxFolder.Text
        If fbd.ShowDialog() = DialogResult.OK Then TextBoxFolder.Text = fbd.SelectedPath
    End Sub

#End Region

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Dim Missing As String = MissingValue()
        If Missing <> "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox(Missing, MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ShapeFile_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ShowTip()
    End Sub

End Class
