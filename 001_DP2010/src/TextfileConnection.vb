' Provides a dialog for editing a text-file data connection: the file path, header-row flag, quote
' flag, separator and refresh rate live directly in the form's controls, while the advanced
' options live in private fields. Callers load the dialog by assigning DataConnection, which fills
' controls and fields and sets Loaded, which in turn runs IsValid. ButtonAdvanced copies the
' fields into a ConnectionOptions dialog and copies them back only on OK. OK closes the form only
' when TestConnection finds the file, and the caller then reads DataConnection, which builds a
' fresh connection from the controls and fields.
Imports System.Net

Public Class TextfileConnection
    Private _loaded As Boolean = False
    Private _valid As Boolean = False

    ''' <summary>
    ''' Holds the last separator assigned through the Separator setter (tab until then), so
    ''' TextfileConnection_Shown can reapply it after the Load handler has reset the radio buttons
    ''' to tab.
    ''' </summary>
    Private _separator As String = vbTab

    ''' <summary>
    ''' Copied from the incoming connection and passed back into each new DataConnection, so an
    ''' edited connection keeps the ID it was loaded with.
    ''' </summary>
    Private _id As Double

    ''' <summary>
    ''' The advanced options from here on have no controls on this form; they move only between the
    ''' incoming DataConnection, the ConnectionOptions dialog and the outgoing DataConnection.
    ''' </summary>
    Private _ServerSideFirstRows As Double
    Private _AddRowNumbers As Boolean

    Private _DoNotRefreshBetween As Boolean
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double

    Private _RemoveHTML As Boolean
    Private _RemoveLinefeeds As Boolean
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _Randomize As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String

    ''' <summary>
    ''' The getter builds a new DataConnection on every read instead of keeping one, so changes made
    ''' to a returned object are not seen by this form.
    ''' </summary>
    Public Property DataConnection() As DataServer.DataConnection
        Get
            Dim _DataConnection As New DataServer.DataConnection(Globals.DataPoint.Application.ActivePresentation, _id, "", enumConnectionLevel.Connection, -1) With {.Type = enumConnectionTypes.TextFile}

            With _DataConnection.TextFile
                .FileName = File
                .FirstRowFieldNames = FirstRowContainsFieldNames
                .EnclosedInQuotes = EnclosedInQuotes
                .Separator = Separator
                ' Set to True regardless of the loaded value, because the setter below never reads
                ' RefreshContinuously.
                .RefreshContinuously = True
                .RefreshRate = RefreshRate
                .ServerSideFirstRows = _ServerSideFirstRows
                .AddRowNumbers = _AddRowNumbers
                .DoNotRefreshBetween = _DoNotRefreshBetween
                .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin
                .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd
                .RemoveHTML = _RemoveHTML
                .RemoveLineFeeds = _RemoveLinefeeds
                .SortData = _SortData
                .SortColumn1 = _SortColumn1
                .SortColumn2 = _SortColumn2
                .SortColumn3 = _SortColumn3
                .SortAD1 = _SortAD1
                .SortAD2 = _SortAD2
                .SortAD3 = _SortAD3
                .SpecialRowSelection = _SpecialRowSelection
                .RowSelectionStartPosition = _RowSelectionStartPosition
                .RowSelectionNumberOfRows = _RowSelectionNumberOfRows
                .SpecialColumnSelection = _SpecialColumnSelection
                .ColumnSelection = _ColumnSelection
                .ColumnsRightToLeft = _ColumnsRightToLeft
                .Randomize = _Randomize
                .FilterData = _FilterData
                .FilterString = _FilterString
            End With

            Return _DataConnection
        End Get
        Set(value As DataServer.DataConnection)
            ' The ID is taken even when TextFile is Nothing; in that case every control and field
            ' keeps its previous value.
            _id = value.ID

            If value.TextFile IsNot Nothing Then
                File = value.TextFile.FileName
                FirstRowContainsFieldNames = value.TextFile.FirstRowFieldNames
                EnclosedInQuotes = value.TextFile.EnclosedInQuotes
                ' Goes through the Separator setter, which also stores _separator and checks the
                ' matching radio button.
                Separator = value.TextFile.Separator
                ' A NumericUpDown throws when Value lies outside its Minimum and Maximum, so a
                ' stored rate outside that range stops the copy here and leaves the later fields
                ' unset.
                RefreshRate = value.TextFile.RefreshRate
                _ServerSideFirstRows = value.TextFile.ServerSideFirstRows
                _AddRowNumbers = value.TextFile.AddRowNumbers
                _DoNotRefreshBetween = value.TextFile.DoNotRefreshBetween
                _DoNotRefreshBetweenBegin = value.TextFile.DoNotRefreshBetweenBegin
                _DoNotRefreshBetweenEnd = value.TextFile.DoNotRefreshBetweenEnd
                _RemoveHTML = value.TextFile.RemoveHTML
                _RemoveLinefeeds = value.TextFile.RemoveLineFeeds
                _SortData = value.TextFile.SortData
                _SortColumn1 = value.TextFile.SortColumn1
                _SortColumn2 = value.TextFile.SortColumn2
                _SortColumn3 = value.TextFile.SortColumn3
                _SortAD1 = value.TextFile.SortAD1
                _SortAD2 = value.TextFile.SortAD2
                _SortAD3 = value.TextFile.SortAD3
                _SpecialRowSelection = value.TextFile.SpecialRowSelection
                _RowSelectionStartPosition = value.TextFile.RowSelectionStartPosition
                _RowSelectionNumberOfRows = value.TextFile.RowSelectionNumberOfRows
                _SpecialColumnSelection = value.TextFile.SpecialColumnSelection
                _ColumnSelection = value.TextFile.ColumnSelection
                _ColumnsRightToLeft = value.TextFile.ColumnsRightToLeft
                _Randomize = value.TextFile.Randomize
                _FilterData = value.TextFile.FilterData
                _FilterString = value.TextFile.FilterString
            End If

            ' Setting Loaded runs IsValid, so Valid reflects the loaded file as soon as the
            ' connection is assigned.
            Loaded = True
        End Set
    End Property

    ''' <summary>
    ''' The setter revalidates on every assignment, including False, so Valid is recomputed even
    ''' when a caller only clears the flag.
    ''' </summary>
    Public Property Loaded() As Boolean
        Get
            Return _loaded
        End Get
        Set(value As Boolean)
            _loaded = value
            IsValid()
        End Set
    End Property

    ''' <summary>
    ''' Holds the result of the most recent IsValid run; the public setter lets callers override it
    ''' until the next validation.
    ''' </summary>
    Public Property Valid() As Boolean
        Get
            Return _valid
        End Get
        Set(value As Boolean)
            _valid = value
        End Set
    End Property

    ''' <summary>
    ''' Tries three lookups in order and stops treating the file as missing at the first that
    ''' succeeds: an existing path as typed, a rootless path resolved against the active
    ''' presentation's folder, then a download over the network. The outcome goes only into Valid;
    ''' no message is shown, unlike TestConnection, which repeats the same checks.
    ''' </summary>
    Private Sub IsValid()
        Dim fileValid As Boolean = False

        ' An empty text box skips every check, so Valid ends up False.
        If File.Length() > 0 Then
            'is file reference local
            If System.IO.File.Exists(File) Then
                fileValid = True
            Else   'is file reference relative
                ' Reads the same text box as File, so path and File start out equal.
                Dim path As String = TextBoxFile.Text

                If path <> "" Then
                    ' GetPathRoot returns an empty string for rootless paths, so both "data.txt"
                    ' and "sub\data.txt" are joined to the presentation folder, for example
                    ' C:\Reports plus data.txt becomes C:\Reports\data.txt.
                    Dim document As String = System.IO.Path.GetPathRoot(path)

                    'check to see that name only is given
                    If document = "" Then
                        'build relative path
                        path = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Globals.DataPoint.Application.ActivePresentation.FullName), path)

                        If System.IO.File.Exists(path) Then
                            fileValid = True
                        End If
                    End If
                End If
            End If

            'is it internet
            If Not fileValid AndAlso IsInternetFile(File) Then
                ' The check downloads the whole remote body on the UI thread, so the dialog waits
                ' for it; any exception, such as a bad URL or a refused connection, is swallowed
                ' and leaves fileValid False.
                Try
                    Using client As New WebClient
                        ' ServicePointManager settings are process-wide, so these two assignments
                        ' also apply to every later request made by the process.
                        Net.ServicePointManager.Expect100Continue = True
                        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                        Using reader As New IO.StreamReader(client.OpenRead(File))
                            reader.ReadToEnd()
                        End Using
                        fileValid = True
                    End Using
                Catch : End Try
            End If
        End If

        ' Assigns through the property so the result is stored exactly like an external
        ' assignment.
        Me.Valid = fileValid
    End Sub

    ''' <summary>
    ''' Returns the path text, so any list or message showing this object displays the file name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.File()
    End Function

#Region " Properties "

    ''' <summary>
    ''' Reads and writes the text box directly with no trimming, so surrounding spaces become part
    ''' of the checked path.
    ''' </summary>
    Public Property File() As String
        Get
            Return TextBoxFile.Text
        End Get
        Set(value As String)
            TextBoxFile.Text = value
        End Set
    End Property

    Public Property FirstRowContainsFieldNames() As Boolean
        Get
            Return CheckBoxFirstRowContainsFieldNames.Checked
        End Get
        Set(value As Boolean)
            CheckBoxFirstRowContainsFieldNames.Checked = value
        End Set
    End Property

    Public Property EnclosedInQuotes() As Boolean
        Get
            Return CheckBoxHasFieldsEnclosedInQuotes.Checked
        End Get
        Set(value As Boolean)
            CheckBoxHasFieldsEnclosedInQuotes.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The radio buttons are tested in order; if none is checked, tab is returned, and a checked
    ''' custom option with an empty box returns an empty string.
    ''' </summary>
    Public Property Separator() As String
        Get
            If RadioButtonTabSeparated.Checked Then
                Return vbTab
            ElseIf RadioButtonCommaSeparated.Checked Then
                Return ","
            ElseIf RadioButtonCustomSeparator.Checked Then
                Return TextBoxCustomSeparator.Text
            Else
                Return vbTab
            End If
        End Get
        Set(value As String)
            _separator = value

            ' Only an exact tab or comma selects a fixed option; any other value, for example ";",
            ' selects the custom option and is copied into the box, which also raises
            ' TextBoxCustomSeparator_TextChanged.
            Select Case value
                Case vbTab
                    RadioButtonTabSeparated.Checked = True
                Case ","
                    RadioButtonCommaSeparated.Checked = True
                Case Else
                    RadioButtonCustomSeparator.Checked = True
                    TextBoxCustomSeparator.Text = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' NumericUpDown stores a Decimal, so values are converted to and from Double on each access.
    ''' </summary>
    Public Property RefreshRate() As Double
        Get
            Return NumericUpDownRefreshRate.Value
        End Get
        Set(value As Double)
            NumericUpDownRefreshRate.Value = value
        End Set
    End Property

#End Region

#Region " EventHandlers "

    ''' <summary>
    ''' When the test fails, TestConnection has already shown its message and the dialog stays open
    ''' for correction.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If TestConnection() Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Seeds the file dialog with the current text so it opens on the present file; after a pick,
    ''' IsValid is called explicitly because setting Text in code does not raise the Validated
    ''' event.
    ''' </summary>
    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        OpenFileDialog1.FileName = TextBoxFile.Text

        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            TextBoxFile.Text = OpenFileDialog1.FileName
            IsValid()
        End If
    End Sub

    ''' <summary>
    ''' Validated fires when focus leaves the box after an edit, so typed paths are rechecked
    ''' without pressing OK.
    ''' </summary>
    Private Sub TextBoxFile_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFile.Validated
        IsValid()
    End Sub

    Private Sub TextfileConnection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.ProductIcon

        ' This resets the choice made by the Separator setter when DataConnection was assigned
        ' before the form loaded; TextfileConnection_Shown restores it.
        RadioButtonTabSeparated.Checked = True

        With OpenFileDialog1
            .Title = "Select a text file"
            .Multiselect = False
            .Filter = "Text files|*.txt|CSV files|*.csv|All Files|*.*"
        End With
    End Sub

    Private Sub TextfileConnection_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Shown fires after Load, so reapplying _separator here brings back, for example, a comma
        ' loaded from the connection.
        Separator = _separator 'just to init the radiobuttons
    End Sub

    ''' <summary>
    ''' Typing a custom separator selects the custom option automatically, and revalidation runs on
    ''' each keystroke.
    ''' </summary>
    Private Sub TextBoxCustomSeparator_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxCustomSeparator.TextChanged
        RadioButtonCustomSeparator.Checked = True
        IsValid()
    End Sub

#End Region

    ''' <summary>
    ''' Repeats IsValid's three lookups, but with a wait cursor and user feedback, returning True or
    ''' False to OK_Button_Click. A missing file is reported by throwing into its own Catch, so one
    ''' block restores the cursor and shows "Test failed. File ... does not exist.".
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            ' Cursor.Current changes the pointer immediately, and UseWaitCursor keeps it while the
            ' pointer moves over the form during the check.
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            Dim fileValid As Boolean = False

            If File.Length() > 0 Then
                'is file reference local
                If System.IO.File.Exists(File) Then
                    fileValid = True
                Else   'is file reference relative
                    Dim path As String = TextBoxFile.Text

                    If path <> "" Then
                        Dim document As String = System.IO.Path.GetPathRoot(path)

                        'check to see that name only is given
                        If document = "" Then
                            'build relative path
                            path = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Globals.DataPoint.Application.ActivePresentation.FullName), path)

                            If System.IO.File.Exists(path) Then
                                fileValid = True
                            End If
                        End If
                    End If
                End If

                'is it internet
                If Not fileValid AndAlso IsInternetFile(File) Then
                    ' Download errors are swallowed here, so a network failure reaches the user
                    ' only as the generic does-not-exist message below.
                    Try
                        Using client As New WebClient
                            Net.ServicePointManager.Expect100Continue = True
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                            Using reader As New IO.StreamReader(client.OpenRead(File))
                                reader.ReadToEnd()
                            End Using
                            fileValid = True
                        End Using
                    Catch : End Try
                End If
            End If

            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

            If Not fileValid Then
                ' Caught by the Catch of this same function, never by the caller.
                Throw New Exception("File " & File & " does not exist. ")
            Else
                Return True
            End If
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

            MsgBox("Test failed. " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the stored advanced fields into a ConnectionOptions dialog, gives it the current
    ''' file's column names, reselects the saved sort settings, and copies every value back only
    ''' when the dialog returns OK, so Cancel leaves the fields unchanged.
    ''' </summary>
    Private Sub ButtonAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdvanced.Click
        Dim _ConnectionOptions As New ConnectionOptions With {
            .ServerSideFirstRows = _ServerSideFirstRows,
            .AddRowNumbers = _AddRowNumbers,
            .DoNotRefreshBetween = _DoNotRefreshBetween,
            .DoNotRefreshBetweenBegin = _DoNotRefreshBetweenBegin,
            .DoNotRefreshBetweenEnd = _DoNotRefreshBetweenEnd,
            .RemoveHTML = _RemoveHTML,
            .RemoveLineFeeds = _RemoveLinefeeds,
            .SortData = _SortData,
            .SortColumn1 = _SortColumn1,
            .SortColumn2 = _SortColumn2,
            .SortColumn3 = _SortColumn3,
            .SortAD1 = _SortAD1,
            .SortAD2 = _SortAD2,
            .SortAD3 = _SortAD3,
            .SpecialRowSelection = _SpecialRowSelection,
            .RowSelectionStartPosition = _RowSelectionStartPosition,
            .RowSelectionNumberOfRows = _RowSelectionNumberOfRows,
            .SpecialColumnSelection = _SpecialColumnSelection,
            .ColumnSelection = _ColumnSelection,
            .ColumnsRightToLeft = _ColumnsRightToLeft,
            .RandomizeRows = _Randomize,
            .Filter = _FilterData,
            .FilterText = _FilterString
        }

        ' Any failure while reading columns, such as a missing file or wrong separator, is
        ' swallowed; the options dialog still opens, and the Finally block restores the cursor
        ' either way.
        Try
            Cursor = Cursors.WaitCursor

            ' The provider uses the form's current file, separator and header choice, not the last
            ' saved connection, so unsaved edits affect which columns appear.
            Dim _TextFileProvider As New DataProvider.TextFile(Globals.DataPoint.Application.ActivePresentation, True, Nothing, "")

            _TextFileProvider.FileName = Me.File
            _TextFileProvider.Separator = Me.Separator
            _TextFileProvider.FirstRowFieldNames = Me.FirstRowContainsFieldNames

            With _ConnectionOptions
                ' Columns is assigned before the sort selections are restored below, which test
                ' membership with Items.Contains.
                .Columns = _TextFileProvider.Columns()

                ' A saved column that the combo does not list, for example after a header was
                ' renamed, is simply left unselected.
                If _SortColumn1 IsNot Nothing AndAlso .ComboBoxSortColumn1.Items.Contains(_SortColumn1) Then
                    .ComboBoxSortColumn1.SelectedItem = _SortColumn1
                End If

                If _SortColumn2 IsNot Nothing AndAlso .ComboBoxSortColumn2.Items.Contains(_SortColumn2) Then
                    .ComboBoxSortColumn2.SelectedItem = _SortColumn2
                End If

                If _SortColumn3 IsNot Nothing AndAlso .ComboBoxSortColumn3.Items.Contains(_SortColumn3) Then
                    .ComboBoxSortColumn3.SelectedItem = _SortColumn3
                End If

                ' "D" selects index 1 and any other non-null value index 0; Nothing leaves the
                ' dialog's default selection.
                If _SortAD1 IsNot Nothing Then
                    If _SortAD1 = "D" Then
                        .ComboBoxSortAD1.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD1.SelectedIndex = 0
                    End If
                End If

                If _SortAD2 IsNot Nothing Then
                    If _SortAD2 = "D" Then
                        .ComboBoxSortAD2.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD2.SelectedIndex = 0
                    End If
                End If

                If _SortAD3 IsNot Nothing Then
                    If _SortAD3 = "D" Then
                        .ComboBoxSortAD3.SelectedIndex = 1
                    Else
                        .ComboBoxSortAD3.SelectedIndex = 0
                    End If
                End If
            End With
        Catch : Finally
            Cursor = Cursors.Default
        End Try

        ' Only OK copies values back; the form's own controls are not touched here.
        If _ConnectionOptions.ShowDialog = DialogResult.OK Then
            _ServerSideFirstRows = _ConnectionOptions.ServerSideFirstRows
            _AddRowNumbers = _ConnectionOptions.AddRowNumbers

            _DoNotRefreshBetween = _ConnectionOptions.DoNotRefreshBetween
            _DoNotRefreshBetweenBegin = _ConnectionOptions.DoNotRefreshBetweenBegin
            _DoNotRefreshBetweenEnd = _ConnectionOptions.DoNotRefreshBetweenEnd

            _RemoveHTML = _ConnectionOptions.RemoveHTML
            _RemoveLinefeeds = _ConnectionOptions.RemoveLineFeeds
            _SortData = _ConnectionOptions.SortData
            _SortColumn1 = _ConnectionOptions.SortColumn1
            _SortColumn2 = _ConnectionOptions.SortColumn2
            _SortColumn3 = _ConnectionOptions.SortColumn3
            _SortAD1 = _ConnectionOptions.SortAD1
            _SortAD2 = _ConnectionOptions.SortAD2
            _SortAD3 = _ConnectionOptions.SortAD3
            _SpecialRowSelection = _ConnectionOptions.SpecialRowSelection
            _RowSelectionStartPosition = _ConnectionOptions.RowSelectionStartPosition
            _RowSelectionNumberOfRows = _ConnectionOptions.RowSelectionNumberOfRows
            _SpecialColumnSelection = _ConnectionOptions.SpecialColumnSelection
            _ColumnSelection = _ConnectionOptions.ColumnSelection
            _ColumnsRightToLeft = _ConnectionOptions.ColumnsRightToLeft
            _Randomize = _ConnectionOptions.RandomizeRows
            _FilterData = _ConnectionOptions.Filter
            _FilterString = _ConnectionOptions.FilterText
        End If
        ' Forms shown with ShowDialog are not disposed when closed, so the dialog is disposed
        ' explicitly once its values have been read.
        _ConnectionOptions.Dispose()
    End Sub
End Class
