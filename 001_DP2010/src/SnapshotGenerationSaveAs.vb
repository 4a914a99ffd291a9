Imports Microsoft.Office.Tools
Imports DP2010.Runtime
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports System.IO

Public Class SnapshotGenerationSaveAs

    ''' <summary>
    ''' The caller sets these before showing the form. When DataServer is Nothing, Shown skips
    ''' loading and OK stays disabled; ActiveApplication is always dereferenced.
    ''' </summary>
    Public DataServer As DataServer.Server
    Public SelectedDataTable As DataTable
    Public ActiveApplication As Microsoft.Office.Interop.PowerPoint.Application

    ''' <summary>
    ''' Holds copies of the dialog values, taken on the UI thread before the form closes, so the
    ''' worker does not have to read controls that may already be gone.
    ''' </summary>
    Friend Class GenerateSaveAsThread
        Friend hoster As SnapshotGenerationSaveAs 'to get access to all properties of the host
        Friend PPTApplication As PowerPoint.Application
        Friend pres As PowerPoint.Presentation
        Friend DataServer As DataServer.Server
        Friend RaiseEvents As Boolean
        Friend DeleteFiles As Boolean
        Friend filenamecolumnname As String
        Friend workingfolder As String
        Friend fileformat As PowerPoint.PpSaveAsFileType
        Friend prefixtext As String
        Friend suffixtext As String

        Friend Sub Start()
            Try
                'we can do it here
                Dim sp As New DP2010.Runtime.Snapshot
                ' This runs on the worker thread after the dialog has closed, so completion and
                ' errors are reported here with their own message boxes.
                sp.GenerateSnapshotSaveAs(hoster, PPTApplication, pres, Me.DataServer, True, DeleteFiles, filenamecolumnname, workingfolder, fileformat, prefixtext, suffixtext)
                MsgBox("Done", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "DataPoint Standard")
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "DataPoint Standard")
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A file counts as in use when opening it for shared append fails; a missing file counts as
    ''' not in use.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Function FileIsInUse(ByVal sFile As String) As Boolean
        If System.IO.File.Exists(sFile) = True Then
            Try
                ' FreeFile hands out the next unused VB file number for FileOpen.
                Dim iFilehandle As Short = FreeFile()
                FileOpen(iFilehandle, sFile, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                FileClose(iFilehandle)
            Catch
                Return True
            End Try
        End If
        Return False
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        'this button has two states: OK and Close. So we need to check the caption first
        Try
            ' The caption doubles as the state: it becomes "Close" after a synchronous run, and a
            ' second click then only closes.
            If OK_Button.Text.ToLower = "ok" Then

                Dim sres As MsgBoxResult
                If CheckBoxClearTargetFolder.Checked = True Then
                    ' OkCancel (1) plus AbortRetryIgnore (2) gives style 3, which is YesNoCancel,
                    ' so only a Yes answer lets generation continue.
                    sres = MsgBox("Are you sure to delete all files and possible subfolders of folder " & TextBoxTargetFolder.Text & "? ", _
                                  CInt(MsgBoxStyle.OkCancel) + CInt(MsgBoxStyle.AbortRetryIgnore) + CInt(MsgBoxStyle.Question), "DataPoint Standard")
                    If sres <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If

                ProgressBar1.Visible = True

                ' The default covers SelectedIndex -1. The index order must match the designer
                ' Items list, SaveSettings, ReadSettings and SetFilenamePreview.
                Dim fileformat As PowerPoint.PpSaveAsFileType = PowerPoint.PpSaveAsFileType.ppSaveAsPresentation
                Select Case ComboBoxFileFormat.SelectedIndex
                    Case 0
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsPresentation
                    Case 1
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsShow
                    Case 2
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsPDF
                    Case 3
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsJPG
                    Case 4
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsPNG
                    Case 5
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsMP4
                    Case 6
                        fileformat = PowerPoint.PpSaveAsFileType.ppSaveAsWMV
                End Select

                Me.Refresh()
                'let us save our settings
                SaveSettings(ActiveApplication.ActivePresentation)

                ' Video formats run on a worker thread and the form closes at once; every other
                ' format runs synchronously here and keeps the dialog open.
                If fileformat <> PowerPoint.PpSaveAsFileType.ppSaveAsMP4 And fileformat <> PowerPoint.PpSaveAsFileType.ppSaveAsWMV Then
                    Dim sp As New DP2010.Runtime.Snapshot
                    sp.GenerateSnapshotSaveAs(Me, ActiveApplication, ActiveApplication.ActivePresentation, Me.DataServer, True, CheckBoxClearTargetFolder.Checked, ComboBoxFilenameColumn.SelectedItem.ToString(), TextBoxTargetFolder.Text, fileformat, TextBoxFilenamePrefix.Text, TextBoxFilenameSuffix.Text)
                    OK_Button.Text = "Close"
                    MsgBox("Done", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "DataPoint Standard")
                Else
                    'the problem here is that when using a background thread and checking the hoster.panelprogressvisible property we don't get false
                    'when using threads, the thread gets false, but we not get this back here. I don't know why. So we do it without thread and without this 
                    'checking. 
                    MsgBox("For video processing we are closing this form now. A message will be shown when the generation process is ready. Please be patient. ", MsgBoxStyle.Information, "DataPoint Standard")
                    Dim gt As New GenerateSaveAsThread
                    gt.hoster = Me
                    gt.PPTApplication = ActiveApplication
                    gt.pres = ActiveApplication.ActivePresentation
                    gt.DataServer = Me.DataServer
                    gt.RaiseEvents = True
                    ' All control values are copied before Close below; after that the controls
                    ' must not be relied on.
                    gt.DeleteFiles = CheckBoxClearTargetFolder.Checked
                    gt.filenamecolumnname = ComboBoxFilenameColumn.SelectedItem.ToString()
                    gt.workingfolder = TextBoxTargetFolder.Text
                    gt.fileformat = fileformat
                    gt.prefixtext = TextBoxFilenamePrefix.Text
                    gt.suffixtext = TextBoxFilenameSuffix.Text

                    Dim sp As New DP2010.Runtime.Snapshot
                    Dim th As New Thread(AddressOf gt.Start)
                    th.Start()
                    ' The form closes while the thread keeps running; the caller sees OK before
                    ' generation has finished.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()

                End If

            Else
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception
            ' Filling the bar on error shows the run as ended rather than stuck part way.
            ProgressBar1.Value = ProgressBar1.Maximum
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "DataPoint Standard")
        End Try

    End Sub

    Private Sub ReadSettings(ByVal pres As PowerPoint.Presentation)
        'this reads the settings from the currently selected powerpoint file
        Try

            Dim source As String

            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS COLUMNFORFILENAME"
            If TagExists(pres, source) Then
                Dim s As String
                ' Appending "" turns a Nothing result into an empty string before comparison.
                s = ReadTag(pres, source) & ""
                'before selection, check if this column actually exists
                If Not SelectedDataTable Is Nothing Then
                    ' A stored column is applied only if it still exists in both the table and the
                    ' list; otherwise the first entry chosen in Shown stays selected.
                    If SelectedDataTable.Columns.Contains(s) = True Then
                        If ComboBoxFilenameColumn.Items.Contains(s) Then
                            ComboBoxFilenameColumn.SelectedItem = s
                        End If

                    End If
                End If

            End If

            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS TARGETFOLDER"
            If TagExists(pres, source) Then
                Dim s As String
                s = ReadTag(pres, source) & ""
                ' A stored folder that no longer exists is ignored, so the text box keeps its
                ' current value.
                If Directory.Exists(s) = True Then
                    TextBoxTargetFolder.Text = s
                End If
            End If

            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT"
            If TagExists(pres, source) Then
                Dim s As String
                s = ReadTag(pres, source) & ""
                Select Case s
                    Case "PPTX"
                        ComboBoxFileFormat.SelectedIndex = 0
                    Case "PPSX"
                        ComboBoxFileFormat.SelectedIndex = 1
                    Case "PDF"
                        ComboBoxFileFormat.SelectedIndex = 2
                    Case "JPG"
                        ComboBoxFileFormat.SelectedIndex = 3
                    Case "PNG"
                        ComboBoxFileFormat.SelectedIndex = 4
                    Case "MP4"
                        ComboBoxFileFormat.SelectedIndex = 5
                    Case "WMV"
                        ComboBoxFileFormat.SelectedIndex = 6
                End Select
            End If

            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS CLEARDELETEFOLDER"
            If TagExists(pres, source) Then
                Dim s As String
                s = ReadTag(pres, source) & ""
                CheckBoxClearTargetFolder.Checked = s = "-1"
            End If

            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMEPREFIX"
            If TagExists(pres, source) Then
                Dim s As String
                s = ReadTag(pres, source) & ""
                TextBoxFilenamePrefix.Text = s
            End If

            ' This key must match the one written in SaveSettings letter for letter, odd spelling
            ' included, or the suffix is never restored.
            source = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMESUFFIXFIX"
            If TagExists(pres, source) Then
                Dim s As String
                s = ReadTag(pres, source) & ""
                TextBoxFilenameSuffix.Text = s
            End If

        Catch ex As Exception
            'silently ignore
        End Try
    End Sub

    Private Sub SaveSettings(ByVal pres As PowerPoint.Presentation)
        'this saves the dialog values to the file
        Try

            WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS COLUMNFORFILENAME", ComboBoxFilenameColumn.SelectedItem.ToString())
            WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS TARGETFOLDER", TextBoxTargetFolder.Text)

            Select Case ComboBoxFileFormat.SelectedIndex
                Case 0
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "PPTX")
                Case 1
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "PPSX")
                Case 2
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "PDF")
                Case 3
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "JPG")
                Case 4
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "PNG")
                Case 5
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "MP4")
                Case 6
                    WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT", "WMV")
            End Select

            ' CInt(True) is -1 in VB, so a checked box is stored as "-1" and an unchecked one as
            ' "0"; ReadSettings only tests for "-1".
            WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS CLEARDELETEFOLDER", CStr(CInt(CheckBoxClearTargetFolder.Checked)))
            WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMEPREFIX", TextBoxFilenamePrefix.Text)
            WriteTag(pres, "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMESUFFIXFIX", TextBoxFilenameSuffix.Text)

        Catch ex As Exception
            'silently ignore
        End Try

    End Sub

    ''' <summary>
    ''' Retries the whole scan for as long as the call fails with RPC_E_SERVERCALL_RETRYLATER; any
    ''' other error returns Nothing. A missing tag also returns Nothing.
    ''' </summary>
    Private Function ReadTag(ByVal pres As PowerPoint.Presentation, ByVal TagName As String) As Object
        'silently ignores errors and simply returns nothing
        Dim TagReadOK As Boolean = True
        'try to read. Problem here might be the call from the taskpane which we receive as RPC_E_SERVERCALL_RETRYLATER
        'so we need to retry until it works. bummer. 
        While TagReadOK
            Try
                ' Presentation tags are indexed from 1.
                For i = 1 To pres.Tags.Count
                    Dim tn As String = pres.Tags.Name(i)
                    Dim tv As String = pres.Tags.Value(i)
                    ' Names are compared in upper case, so callers may pass mixed-case keys.
                    If tn = TagName.ToUpper Then
                        'return
                        Return tv
                    End If
                Next
                'we only end up here if we did not find the value, which means we can now set the control to stop (otherwise exits with return)
                TagReadOK = False
            Catch ex As Exception
                'we could end up with RPC_E_SERVERCALL_RETRYLATER without much of a problem 
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                    'in this case, we just retry, so don't do anything.

                Else
                    'a real error, silently return nothing
                    Return Nothing
                End If
            End Try
        End While
        'return, although this value is not yet set (error case)
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike ReadTag, this makes no retry, so a busy-server error propagates to the caller.
    ''' </summary>
    Private Function TagExists(ByVal pres As PowerPoint.Presentation, ByVal TagName As String) As Boolean
        For i = 1 To pres.Tags.Count
            Dim tn As String = pres.Tags.Name(i)
            Dim tv As String = pres.Tags.Value(i)
            If tn = TagName.ToUpper Then
                'return
                Return True
            End If
        Next
        Return False
    End Function


    Private Sub WriteTag(ByVal pres As PowerPoint.Presentation, ByVal TagName As String, ByVal TagValue As String)
        'this sub writes a tag and replaces any existing tag.
        'to change a tag, we need to delete and then (re)add
        'all (powerpoint) tags are in UPPER case. And all my tags start with PRESENTATIONPOINT
        Dim te As Boolean = TagExists(pres, TagName)
        If te Then
            pres.Tags.Delete(TagName)
        End If
        pres.Tags.Add(TagName, TagValue)
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub SnapshotGeneration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' This is a static setting, so it turns off cross-thread checks for every control in the
        ' process, not just this form.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Private Sub SnapshotGeneration_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Try
            TextBoxMasterConnection.Enabled = False
            ComboBoxFilenameColumn.Enabled = False

            If Not Me.DataServer Is Nothing AndAlso Not ActiveApplication.ActivePresentation Is Nothing Then
                Dim CurrentPresentation As PowerPoint.Presentation = ActiveApplication.ActivePresentation

                ' FullName also serves as the data server key below, so a presentation without a
                ' saved path cannot be used.
                If Path.GetExtension(CurrentPresentation.FullName).Length = 0 Then
                    Throw New Exception("Presentation is not saved. Cannot continue. ")
                End If

                If ComboBoxFileFormat.Items.Count > 0 Then
                    ComboBoxFileFormat.SelectedIndex = 0
                End If

                'first, enumerate all slides, and for each slide create a slide object that is internally linked
                'to its defined connections. Then we find the master connection of the presentation 
                Dim MasterConnection As DP2010.Design.SlideDataConnection = Nothing
                ' When several slides have a master scrolling connection, the last one in slide
                ' order wins.
                For Each s As PowerPoint.Slide In CurrentPresentation.Slides
                    Dim DpSlide As New Slide(CurrentPresentation, s.SlideIndex, "")
                    'for this Connection type, use the master connection
                    If Not DpSlide.MasterScrollingConnection Is Nothing Then
                        MasterConnection = DpSlide.MasterScrollingConnection
                    End If
                Next

                'now define a Presentation object, which will read all connections and refill their data. This won't happen
                'automatically. this will re-open the master connection and fill SelectedDataTable var with the full table
                Dim DpPresentation As New DP2010.Presentation(CurrentPresentation, Me.DataServer)

                'first show the name of the master connection then get its data. The result will be 
                'placed in the DataSERver, not within this object
                For Each dc As DataServer.DataConnection In DpPresentation.DataQueries
                    If Not MasterConnection Is Nothing AndAlso dc.ID = MasterConnection.ID Then
                        'this is our master connection, show the display name in the textbox
                        TextBoxMasterConnection.Text = dc.DisplayName
                    End If
                Next

                'does the server still know this presetnation? If not, add it. 
                If Me.DataServer.Exists(CurrentPresentation.FullName) = False Then
                    'not yet exist, so add this presentation. This (re)opens all connections, but uses sheet data. 
                    Me.DataServer.AddServer(DpPresentation)
                End If

                'copy the data from the connection, stored in our presentation object or the data server, to the DataTable
                'because if we select from a data connection, the dataserver has no knowledge yet of the connection data)
                'take data of the master table

                If Not MasterConnection Is Nothing Then
                    SelectedDataTable = Me.DataServer.GetData(CurrentPresentation.FullName, MasterConnection.ID)
                End If

                'copy this to the combobox
                If Not SelectedDataTable Is Nothing Then
                    ' With Sorted on, index 0 below is the alphabetically first column, not the
                    ' table's first column.
                    ComboBoxFilenameColumn.Sorted = True
                    For Each dc As DataColumn In SelectedDataTable.Columns
                        ComboBoxFilenameColumn.Items.Add(dc.ColumnName)
                    Next

                    'enable
                    If ComboBoxFilenameColumn.Items.Count > 0 Then
                        ComboBoxFilenameColumn.SelectedIndex = 0
                        ComboBoxFilenameColumn.Enabled = True
                    End If

                End If

                'also make the last selected options persist. So read last options
                ReadSettings(ActiveApplication.ActivePresentation)
            End If
            'this routine must be called here because we need the selected table for validation
            SetFilenamePreview()
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "DataPoint Standard")
        End Try
    End Sub

    Private Sub SetFilenamePreview()
        'preview the file name
        Try
            Dim firstfilename As String = ""
            Dim fileextension As String = ""
            Dim firstfolder As String = ""

            firstfolder = TextBoxTargetFolder.Text
            ' A backslash is added only to a non-empty folder, so an empty folder yields a bare
            ' file name.
            If firstfolder.Length > 0 Then
                If Not firstfolder.EndsWith("\") Then
                    firstfolder = firstfolder & "\"
                End If
            End If

            If ComboBoxFilenameColumn.SelectedIndex <> -1 Then
                'read the data from the configured column for the REAL first name
                'it is not necessarily the second row in the table
                If Not SelectedDataTable Is Nothing Then
                    If SelectedDataTable.Columns.Contains(ComboBoxFilenameColumn.SelectedItem.ToString) Then

                        ' Uses the first row whose value is non-empty; a DBNull value becomes ""
                        ' through the concatenation and is skipped.
                        For Each dr As DataRow In SelectedDataTable.Rows
                            If dr(ComboBoxFilenameColumn.SelectedItem.ToString) & "" <> "" Then
                                firstfilename = dr(ComboBoxFilenameColumn.SelectedItem.ToString) & ""
                                Exit For 'after FIRST record
                            End If
                        Next
                    End If
                End If
            End If

            fileextension = ".pptx"
            Select Case ComboBoxFileFormat.SelectedIndex
                Case 0
                    fileextension = ".pptx"
                Case 1
                    fileextension = ".ppsx"
                Case 2
                    fileextension = ".pdf"
                Case 3
                    fileextension = ".jpg"
                Case 4
                    fileextension = ".png"
                Case 5
                    fileextension = ".mp4"
                Case 6
                    fileextension = ".wmv"
            End Select

            Select Case ComboBoxFileFormat.SelectedIndex
                ' For images the name becomes a folder holding one file per slide. Example: folder
                ' "C:\Out", prefix "Q1_", value "Berlin", suffix "_v2" gives
                ' "C:\Out\Q1_Berlin_v2\Slide1.jpg" instead of "C:\Out\Q1_Berlin_v2.pptx".
                Case 3, 4
                    'for images to be exported, add a Slide1 folder which powerpoint will add. No extra filename
                    LabelFileNamePreviewValue.Text = firstfolder & TextBoxFilenamePrefix.Text & firstfilename & TextBoxFilenameSuffix.Text & "\Slide1" & fileextension
                Case Else
                    LabelFileNamePreviewValue.Text = firstfolder & TextBoxFilenamePrefix.Text & firstfilename & TextBoxFilenameSuffix.Text & fileextension
            End Select


        Catch ex As Exception
            ' Any failure while building the preview leaves the sample empty rather than showing a
            ' partial path.
            LabelFileNamePreviewValue.Text = ""
        End Try


    End Sub

    Private Sub ButtonBrowseTargetFolder_Click(sender As Object, e As EventArgs) Handles ButtonBrowseTargetFolder.Click
        'browse the working folder
        Try
            ' The stored path is preset only if it exists, so the browser does not open on a
            ' missing folder.
            If TextBoxTargetFolder.Text.Length > 0 Then
                If Directory.Exists(TextBoxTargetFolder.Text) Then
                    FolderBrowserDialog1.SelectedPath = TextBoxTargetFolder.Text
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                TextBoxTargetFolder.Text = FolderBrowserDialog1.SelectedPath
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TextBoxFilenamePrefix_TextChanged(sender As Object, e As EventArgs) Handles TextBoxFilenamePrefix.TextChanged
        SetFilenamePreview()
    End Sub

    Private Sub TextBoxFilenameSuffix_TextChanged(sender As Object, e As EventArgs) Handles TextBoxFilenameSuffix.TextChanged
        SetFilenamePreview()
    End Sub

    Private Sub ComboBoxFilenameColumn_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxFilenameColumn.SelectedIndexChanged
        'recalc the frilename preview
        SetFilenamePreview()
        SetControls()
    End Sub

    Private Sub TextBoxTargetFolder_TextChanged(sender As Object, e As EventArgs) Handles TextBoxTargetFolder.TextChanged
        SetFilenamePreview()
        SetControls()
    End Sub

    ''' <summary>
    ''' Enables OK only when all conditions hold. If an exception is raised first, for example with
    ''' no column selected, the button keeps its previous state.
    ''' </summary>
    Private Sub SetControls()

        Try
            Dim bOkEnabled As Boolean = False

            'enable or disable the ok button, depending on the selection controls
            'first a list of conditions that should be true
            If TextBoxTargetFolder.Text.Length > 0 Then
                If ComboBoxFileFormat.SelectedIndex <> -1 Then
                    If Directory.Exists(TextBoxTargetFolder.Text) = True Then
                        ' The master connection name is filled in Shown only when a data
                        ' connection matches its ID, so an empty box keeps OK disabled.
                        If TextBoxMasterConnection.Text.Length > 0 Then
                            If Not SelectedDataTable Is Nothing Then
                                If SelectedDataTable.Columns.Count > 0 Then
                                    ' A table with columns but no rows gives no file names, so it
                                    ' also keeps OK disabled.
                                    If SelectedDataTable.Rows.Count > 0 Then
                                        If SelectedDataTable.Columns.Contains(ComboBoxFilenameColumn.SelectedItem.ToString) Then
                                            bOkEnabled = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If bOkEnabled = True Then
                OK_Button.Enabled = True
            Else
                OK_Button.Enabled = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ComboBoxFileFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxFileFormat.SelectedIndexChanged
        'changing the file format changes the file name preview example
        SetFilenamePreview()
    End Sub
End Class
