''' <summary>
''' Configures a shape that shows an image picked from a data-connection value: the user chooses a
''' connection, a column and a one-based row, says which parts of a path the cell holds, and may
''' pick a notification sound. DataServer, DataServerName, DataConnections and any presets must be
''' set before the form is shown, because the Shown handler reads them. Shown fills the connection
''' list, and selecting a connection fills the column list and refreshes the preview. Most
''' properties read and write the controls directly, but the connection ID and column setters only
''' store presets that Shown applies once. The _shown flag keeps ShowPreviewData idle until then, so
''' control events raised while presets are applied do no data work.
''' </summary>
Public Class ShapeImage

    Private _loaded As Boolean = False
    ''' <summary>
    ''' Becomes True in the Shown handler; until then ShowPreviewData returns at once, so
    ''' CheckedChanged and TextChanged events raised by property setters before showing do not load
    ''' data.
    ''' </summary>
    Private _shown As Boolean = False
    Private _DataConnections As List(Of DataServer.DataConnection)
    ''' <summary>
    ''' Preset connection ID from the DataConnectionID setter; -1 means no preset, so Shown selects
    ''' the first connection instead.
    ''' </summary>
    Private _ConnectionID As Double = -1
    ''' <summary>
    ''' Preset column name from the Column setter, applied in Shown once the column list exists;
    ''' Nothing makes Shown select the first column.
    ''' </summary>
    Private _Column As String
    ''' <summary>
    ''' Makes the enabled state of the folder, extension and sound controls match the preset radio
    ''' and checkbox values before the form is shown.
    ''' </summary>
    Public Sub Loaded()
        Me.Bind()
        Me.SetControls()
        _loaded = True
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' DialogResult is set before Close so a modal caller can tell OK from Cancel; both buttons
        ' otherwise close the form the same way.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private _dataserver As DataServer.Server
    Public Property DataServer() As DataServer.Server
        Get
            DataServer = _dataserver
        End Get
        Set(ByVal value As DataServer.Server)
            _dataserver = value
        End Set
    End Property

    Private _dataservername As String
    Public Property DataServerName() As String
        Get
            DataServerName = _dataservername
        End Get
        Set(ByVal value As String)
            _dataservername = value
        End Set
    End Property

    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            DataConnections = _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports the live selection, mapped by list position because combo entries are
    ''' added in the same order as DataConnections, and returns 0 when nothing is selected. The
    ''' setter only records a preset for Shown, so setting it after the form is shown changes
    ''' nothing.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            If ComboBoxConnections.SelectedItem Is Nothing Then
                DataConnectionID = 0
            Else
                DataConnectionID = _DataConnections(Me.ComboBoxConnections.SelectedIndex).ID
            End If
        End Get
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the selected column name or Nothing; the setter stores a preset that
    ''' Shown applies only if the loaded column list contains that name.
    ''' </summary>
    Public Property Column() As String
        Get
            If ComboBoxColumns.SelectedItem Is Nothing Then
                Column = Nothing
            Else
                Column = ComboBoxColumns.SelectedItem.ToString
            End If
        End Get
        Set(ByVal value As String)
            _Column = value
        End Set
    End Property

    ''' <summary>
    ''' One-based row from the spinner; ShowPreviewData reads table row Value - 1. The setter
    ''' ignores values outside Minimum to Maximum and keeps the current value.
    ''' </summary>
    Public Property RowNumber() As Double
        Get
            RowNumber = Me.NumericUpDownRowNumber.Value
        End Get
        Set(ByVal value As Double)
            If Me.NumericUpDownRowNumber.Minimum <= value And value <= Me.NumericUpDownRowNumber.Maximum Then
                Me.NumericUpDownRowNumber.Value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to FolderFilenameExtension when no radio is checked; the setter leaves
    ''' the radios as they are for a value outside the four cases. Checking a radio raises its
    ''' CheckedChanged handler, which re-runs SetControls and the preview.
    ''' </summary>
    Public Property ImageColumnContains() As Design.Image.enumImageColumnContains
        Get
            If Me.RadioButtonFolderFilenameExtension.Checked = True Then
                ImageColumnContains = Design.Image.enumImageColumnContains.FolderFilenameExtension
            ElseIf Me.RadioButtonFolderFilename.Checked = True Then
                ImageColumnContains = Design.Image.enumImageColumnContains.FolderFilename
            ElseIf Me.RadioButtonFilenameExtension.Checked = True Then
                ImageColumnContains = Design.Image.enumImageColumnContains.FilenameExtension
            ElseIf Me.RadioButtonFilenameOnly.Checked = True Then
                ImageColumnContains = Design.Image.enumImageColumnContains.FilenameOnly
            Else
                ImageColumnContains = Design.Image.enumImageColumnContains.FolderFilenameExtension
            End If
        End Get
        Set(ByVal value As Design.Image.enumImageColumnContains)
            Select Case value
                Case Design.Image.enumImageColumnContains.FolderFilenameExtension
                    Me.RadioButtonFolderFilenameExtension.Checked = True
                Case Design.Image.enumImageColumnContains.FolderFilename
                    Me.RadioButtonFolderFilename.Checked = True
                Case Design.Image.enumImageColumnContains.FilenameExtension
                    Me.RadioButtonFilenameExtension.Checked = True
                Case Design.Image.enumImageColumnContains.FilenameOnly
                    Me.RadioButtonFilenameOnly.Checked = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The folder and extension text feed Translate in ShowPreviewData; editing either box re-runs
    ''' the preview through its TextChanged handler.
    ''' </summary>
    Public Property ImageColumnContainsFolder() As String
        Get
            ImageColumnContainsFolder = Me.TextBoxFolder.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxFolder.Text = value
        End Set
    End Property

    Public Property ImageColumnContainsExtension() As String
        Get
            ImageColumnContainsExtension = Me.TextBoxExtension.Text
        End Get
        Set(ByVal value As String)
            Me.TextBoxExtension.Text = value
        End Set
    End Property

    Public Property ResizeAfterUpdate() As Boolean
        Get
            ResizeAfterUpdate = Me.CheckBoxResizeAfterUpdate.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxResizeAfterUpdate.Checked = value
        End Set
    End Property

    Private Sub Bind()

    End Sub

    ''' <summary>
    ''' Enables the folder box only in modes where the cell holds no folder (FilenameExtension,
    ''' FilenameOnly), and the extension box only where it holds no extension (FolderFilename,
    ''' FilenameOnly). The browse button follows the folder box, and the three sound controls follow
    ''' the notification checkbox.
    ''' </summary>
    Private Sub SetControls()
        If Me.RadioButtonFolderFilenameExtension.Checked Then
            'Folder, Filename and Extension
            Me.TextBoxFolder.Enabled = False
            Me.TextBoxExtension.Enabled = False
            Me.ButtonBrowse.Enabled = Me.TextBoxFolder.Enabled
        ElseIf Me.RadioButtonFolderFilename.Checked Then
            'Folder and Filename
            Me.TextBoxFolder.Enabled = False
            Me.TextBoxExtension.Enabled = True
            Me.ButtonBrowse.Enabled = Me.TextBoxFolder.Enabled
        ElseIf Me.RadioButtonFilenameExtension.Checked Then
            'Filename and Extension
            Me.TextBoxFolder.Enabled = True
            Me.TextBoxExtension.Enabled = False
            Me.ButtonBrowse.Enabled = Me.TextBoxFolder.Enabled
        ElseIf Me.RadioButtonFilenameOnly.Checked Then
            'Filename Only
            Me.TextBoxFolder.Enabled = True
            Me.TextBoxExtension.Enabled = True
            Me.ButtonBrowse.Enabled = Me.TextBoxFolder.Enabled
        Else
            'Unknown (Folder, Filename and Extension)
            Me.TextBoxFolder.Enabled = False
            Me.TextBoxExtension.Enabled = False
            Me.ButtonBrowse.Enabled = Me.TextBoxFolder.Enabled
        End If
        Me.TextBoxNotificationSound.Enabled = Me.CheckBoxUseNotification.Checked
        Me.ButtonNotificationBrowse.Enabled = Me.CheckBoxUseNotification.Checked
        Me.ButtonTest.Enabled = Me.CheckBoxUseNotification.Checked
    End Sub

    ''' <summary>
    ''' Widens the drop-down so the longest item fits; it never shrinks below the current
    ''' DropDownWidth. Example: an item measuring 180.4 px, in a list longer than MaxDropDownItems
    ''' with a 17 px scroll bar, gives CInt(180.4) + 17 = 197.
    ''' </summary>
    Private Sub ComboBoxConnections_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.DropDown
        Dim senderComboBox As ComboBox = DirectCast(sender, ComboBox)
        Dim width As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim comboFont As Font = senderComboBox.Font
        ' The scroll bar width is added only when there are more items than the list shows at
        ' once, because only then does a vertical bar take space from the text.
        Dim vertScrollBarWidth As Integer = CInt(IIf((senderComboBox.Items.Count > senderComboBox.MaxDropDownItems), SystemInformation.VerticalScrollBarWidth, 0))
        Dim newWidth As Integer
        For Each itemText As String In DirectCast(sender, ComboBox).Items
            newWidth = CInt(g.MeasureString(itemText, comboFont).Width) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    ''' <summary>
    ''' Rebuilds the column list from the server's table for the newly selected connection and tries
    ''' to keep the column that was selected before. Both DataServer and DataServerName must be set;
    ''' if either is missing, the column list stays empty.
    ''' </summary>
    Private Sub ComboBoxConnections_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.SelectedIndexChanged

        Dim DataTable As System.Data.DataTable

        Dim OldSelectedItem As Object

        Try
            ' Captured before Clear, because clearing the items also clears the selection.
            OldSelectedItem = ComboBoxColumns.SelectedItem
            Me.Cursor = Cursors.WaitCursor

            ComboBoxColumns.Items.Clear()
            ComboBoxColumns.Refresh()

            If _dataserver Is Nothing OrElse _dataservername Is Nothing Then
                'Cannot open
            Else
                ' Looks up the connection by the combo's position, which matches DataConnections
                ' because Shown adds the items in list order.
                DataTable = _dataserver.GetData(_dataservername, Me._DataConnections(Me.ComboBoxConnections.SelectedIndex).ID)
                For Each DataColumn As System.Data.DataColumn In DataTable.Columns
                    ComboBoxColumns.Items.Add(DataColumn.ColumnName)
                Next

                ' With no previous column, the first one is selected. If the previous name is
                ' absent from the new table, nothing is selected and Column returns Nothing until
                ' the user picks one.
                If Me.ComboBoxColumns.Items.Count > 0 Then
                    If OldSelectedItem Is Nothing Then
                        ComboBoxColumns.SelectedIndex = 0
                    Else
                        If Me.ComboBoxColumns.Items.Contains(OldSelectedItem) Then
                            ComboBoxColumns.SelectedItem = OldSelectedItem
                        Else
                            'Do nothing
                        End If
                    End If
                End If

                ' Refreshes the preview for the new connection even when no column selection
                ' change fired above, for example when no column ends up selected.
                Me.ShowPreviewData()

            End If

        Catch ex As Exception
            ' The wait cursor is reset before the message box opens, so it does not stay up while
            ' the message is shown; Finally resets it again on every path.
            Me.Cursor = Cursors.Default
            MsgBox("Failed to get a list of columns: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Same width calculation as the connection drop-down, applied to the column list.
    ''' </summary>
    Private Sub ComboBoxColumns_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxColumns.DropDown
        Dim senderComboBox As ComboBox = DirectCast(sender, ComboBox)
        Dim width As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim comboFont As Font = senderComboBox.Font
        Dim vertScrollBarWidth As Integer = CInt(IIf((senderComboBox.Items.Count > senderComboBox.MaxDropDownItems), SystemInformation.VerticalScrollBarWidth, 0))
        Dim newWidth As Integer
        For Each itemText As String In DirectCast(sender, ComboBox).Items
            newWidth = CInt(g.MeasureString(itemText, comboFont).Width) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    ''' <summary>
    ''' Column, row and mode changes all lead to ShowPreviewData, which does nothing until the form
    ''' has been shown.
    ''' </summary>
    Private Sub ComboBoxColumns_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxColumns.SelectedIndexChanged

        Me.ShowPreviewData()

    End Sub

    Private Sub NumericUpDownRowNumber_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumericUpDownRowNumber.ValueChanged

        Me.ShowPreviewData()

    End Sub

    ''' <summary>
    ''' Clears the label and the picture. The old image is detached before Dispose so the box never
    ''' paints a disposed bitmap, and disposing it releases the file lock that Image.FromFile holds
    ''' on a previewed file.
    ''' </summary>
    Private Sub CancelPreviewData()
        Me.LabelPreview.Text = ""
        Dim oldImage As Image = Me.PictureBoxPreview.Image
        Me.PictureBoxPreview.Image = Nothing
        If oldImage IsNot Nothing Then oldImage.Dispose()
        Me.LabelPreview.Refresh()
        Me.PictureBoxPreview.Refresh()
    End Sub

    ''' <summary>
    ''' Reads the cell at the chosen row and column from the selected connection's data, turns it
    ''' into a full path or URL, and loads that image. Each call first clears the previous preview,
    ''' so a failure leaves an empty picture rather than an old one.
    ''' </summary>
    Private Sub ShowPreviewData()

        Dim _Image As Design.Image
        Dim Preview As String
        Dim Value As String
        Dim ImageColumnContains As Design.Image.enumImageColumnContains

        Try
            If Me._shown = True Then
                Preview = ""

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True
                Me.CancelPreviewData()

                ' The lookup runs only when a connection and a column are selected and the row is
                ' at least 1; otherwise the label is left empty.
                If Me.ComboBoxConnections.SelectedItem Is Nothing = False And Me.ComboBoxColumns.SelectedItem Is Nothing = False And Me.NumericUpDownRowNumber.Value > 0 Then

                    _Image = New Design.Image
                    If Me.RadioButtonFolderFilenameExtension.Checked = True Then
                        ImageColumnContains = Design.Image.enumImageColumnContains.FolderFilenameExtension
                    ElseIf Me.RadioButtonFolderFilename.Checked = True Then
                        ImageColumnContains = Design.Image.enumImageColumnContains.FolderFilename
                    ElseIf Me.RadioButtonFilenameExtension.Checked = True Then
                        ImageColumnContains = Design.Image.enumImageColumnContains.FilenameExtension
                    ElseIf Me.RadioButtonFilenameOnly.Checked = True Then
                        ImageColumnContains = Design.Image.enumImageColumnContains.FilenameOnly
                    End If

                    ' The row number is one-based, so row 3 reads Rows(2). The data comes from the
                    ' connection's own GetData, not the server call used to build the column list.
                    Value = Me._DataConnections(Me.ComboBoxConnections.SelectedIndex).GetData.Rows(Me.NumericUpDownRowNumber.Value - 1).Item(Me.ComboBoxColumns.SelectedItem.ToString) & "" 'Get and force to string
                    ' Translate combines the cell value with the folder and extension boxes
                    ' according to the selected mode to produce the path to load.
                    Value = _Image.Translate(Value, ImageColumnContains, Me.ImageColumnContainsFolder, Me.ImageColumnContainsExtension)

                    Try
                        ' Expands system-folder placeholders relative to the active presentation's
                        ' path; if that fails, the translated value is kept as it is.
                        Value = ReplaceSystemFolders(Value, Globals.DataPoint.Application.ActivePresentation.FullName)
                    Catch ex As Exception

                    End Try
                    Preview = Value

                End If

                System.Windows.Forms.Cursor.Current = Cursors.Default
                Me.UseWaitCursor = False

                Me.LabelPreview.Text = Preview

                'Try loading the file.  It could be a local file or a url
                Try
                    ' The lowercase http prefix test also matches https; such values are
                    ' downloaded into memory. A local path is loaded only if the file exists. Any
                    ' other value, or any load error, leaves the picture empty.
                    If Value.ToLower.StartsWith("http") Then
                        Using wc As New Net.WebClient
                            Me.PictureBoxPreview.Image = Image.FromStream(New IO.MemoryStream(wc.DownloadData(Value)))
                        End Using
                    ElseIf IO.File.Exists(Value) Then
                        Me.PictureBoxPreview.Image = Image.FromFile(Value)
                    Else
                        Me.PictureBoxPreview.Image = Nothing
                    End If
                Catch ex As Exception
                    Me.PictureBoxPreview.Image = Nothing
                Finally
                    Me.PictureBoxPreview.Refresh()
                End Try

            End If


        Catch ex As Exception
            System.Windows.Forms.Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

        End Try

    End Sub

    ''' <summary>
    ''' Shows the picture tip at most once per run of the program, and only while the product allows
    ''' tips and the saved setting is on; the run-wide flag is cleared before the tip opens. The
    ''' do-not-show choice is saved only when the tip closes with OK.
    ''' </summary>
    Private Sub ShapeImage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon

        If modVersionSpecific._ProductCapabilities_ShowFormTips Then
            If My.Settings.ShowTipShapePicture = True And modVariables.Instance_ShowTipShapePicture Then
                modVariables.Instance_ShowTipShapePicture = False
                Dim _FormTip As New FormTip
                _FormTip.Tip = "A real-time image will display dynamic images based on the value that was found at the data connection.  The field or cell of the data table is returning the full path or filename of the image that should be shown here. " + Chr(13) + Chr(10)
                If _FormTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    If _FormTip.DoNotShowAnymore Then
                        My.Settings.ShowTipShapePicture = False
                        My.Settings.Save()
                    End If
                End If
                _FormTip.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the connection list and selects the preset connection, or the first one when there is
    ''' no preset. That selection raises the connections handler, which loads the columns, so the
    ''' column preset can be applied right after. If the preset ID matches no connection, nothing is
    ''' selected and the column list stays empty.
    ''' </summary>
    Private Sub ShapeTextbox_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True

            ' Set before the selections below so the previews they trigger actually run.
            _shown = True

            Me.Refresh()

            ' DataConnections must already be set; any error here is shown in a message box and
            ' the enabling steps below are skipped.
            For Each DataConnection As DataServer.DataConnection In _DataConnections
                ComboBoxConnections.Items.Add(DataConnection.DisplayName)
            Next

            If Me.ComboBoxConnections.Items.Count > 0 Then
                If _ConnectionID = -1 Then
                    ComboBoxConnections.SelectedIndex = 0
                Else
                    For intIndex As Integer = 0 To Me._DataConnections.Count - 1
                        If _DataConnections(intIndex).ID = _ConnectionID Then
                            ComboBoxConnections.SelectedIndex = intIndex
                            Exit For
                        End If
                    Next
                End If
            End If

            If Me.ComboBoxColumns.Items.Count > 0 Then
                If _Column Is Nothing Then
                    ComboBoxColumns.SelectedIndex = 0
                Else
                    If Me.ComboBoxColumns.Items.Contains(_Column) Then
                        ComboBoxColumns.SelectedItem = _Column
                    Else
                        'Do nothing
                    End If
                End If
            End If
            Me.ShowPreviewData()

            ' The selection controls are enabled only after the lists have loaded without error.
            Me.ComboBoxConnections.Enabled = True
            Me.ComboBoxColumns.Enabled = True
            Me.NumericUpDownRowNumber.Enabled = True
            Me.RadioButtonFolderFilenameExtension.Enabled = True
            Me.RadioButtonFolderFilename.Enabled = True
            Me.RadioButtonFilenameOnly.Enabled = True
            Me.RadioButtonFilenameExtension.Enabled = True
            Me.SetControls()

            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try
    End Sub

    Private Sub RadioButtonFilenameExtension_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonFilenameExtension.CheckedChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub RadioButtonFilenameOnly_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonFilenameOnly.CheckedChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub RadioButtonFolderFilename_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonFolderFilename.CheckedChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub RadioButtonFolderFilenameExtension_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonFolderFilenameExtension.CheckedChanged
        SetControls()
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' Opens the folder dialog at the current folder when that folder exists; choosing a folder
    ''' sets the text box, whose TextChanged handler refreshes the preview.
    ''' </summary>
    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        Dim fbd As New FolderBrowserDialog
        fbd.Description = "Select a folder"
        If Me.TextBoxFolder.Text.Length > 0 Then
            If IO.Directory.Exists(Me.TextBoxFolder.Text) Then
                fbd.SelectedPath = Me.TextBoxFolder.Text
            End If
        End If
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.TextBoxFolder.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub TextBoxFolder_TextChanged(sender As Object, e As EventArgs) Handles TextBoxFolder.TextChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub TextBoxExtension_TextChanged(sender As Object, e As EventArgs) Handles TextBoxExtension.TextChanged
        SetControls()
        ShowPreviewData()
    End Sub

    Private Sub CheckBoxResizeAfterUpdate_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxResizeAfterUpdate.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' Opens the file dialog at the current sound path; the inner Try ignores a current name the
    ''' dialog rejects, and any other error is dropped without a message.
    ''' </summary>
    Private Sub ButtonNotificationBrowse_Click(sender As Object, e As EventArgs) Handles ButtonNotificationBrowse.Click
        Try
            Try
                Me.OpenFileDialog1.FileName = Me.TextBoxNotificationSound.Text
            Catch ex As Exception

            End Try
            If Me.OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                Me.TextBoxNotificationSound.Text = Me.OpenFileDialog1.FileName
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub CheckBoxUseNotification_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxUseNotification.CheckedChanged
        SetControls()
    End Sub

    ''' <summary>
    ''' Resolves system-folder placeholders against the active presentation's path, the same
    ''' expansion the preview uses, and then plays the sound; an empty box does nothing and any
    ''' failure is silent.
    ''' </summary>
    Private Sub ButtonTest_Click(sender As Object, e As EventArgs) Handles ButtonTest.Click
        Dim AbsoluteOrRelativeFilename As String
        Try
            'Play the sound
            If Me.TextBoxNotificationSound.Text.Length > 0 Then
                AbsoluteOrRelativeFilename = ReplaceSystemFolders(Me.TextBoxNotificationSound.Text, Globals.DataPoint.Application.ActivePresentation.FullName)
                My.Computer.Audio.Play(AbsoluteOrRelativeFilename)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Backed by the checkbox, so setting it raises CheckedChanged and updates which sound controls
    ''' are enabled.
    ''' </summary>
    Public Property PlayNotification As Boolean
        Get
            PlayNotification = Me.CheckBoxUseNotification.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxUseNotification.Checked = value
        End Set
    End Property
    ''' <summary>
    ''' Backed directly by the text box; the text is stored unexpanded, and ButtonTest expands
    ''' system-folder placeholders only when it plays the sound.
    ''' </summary>
    Public Property NotificationSound As String
        Get
            NotificationSound = Me.TextBoxNotificationSound.Text
        End Get
        Set(value As String)
            Me.TextBoxNotificationSound.Text = value
        End Set
    End Property

End Class
