' Shows a modal dialog for per-presentation DataPoint settings. Callers set the properties before
' ShowDialog and read them back after an OK result, because nearly every property reads and writes
' a form control directly. Variables and the auto-open flag live in fields instead and change only
' through the nested PresentationVariables dialog, which also clears the cache when accepted. Two
' buttons act on the active PowerPoint presentation straight away rather than through the
' properties: one removes every tag carrying the DataPoint prefix, and the other blanks dynamic
' values and saves.
Imports Microsoft.Office
Imports System.Windows.Forms

Public Class PresentationProperties

    ''' <summary>
    ''' OK and Cancel set DialogResult before closing, so a caller using ShowDialog gets the
    ''' matching result and knows whether to read the properties back.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each Boolean property below wraps one check box, so a value set before showing becomes the
    ''' initial check state and the getter returns whatever the user left checked.
    ''' </summary>
    Public Property ShowOpenDialog() As Boolean
        Get
            Return (Me.CheckBoxShowOpenDialog.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxShowOpenDialog.Checked = value
        End Set
    End Property

    Public Property RefreshOnSlideShowStart() As Boolean
        Get
            Return (Me.CheckBoxRefreshStartingSlideshow.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxRefreshStartingSlideshow.Checked = value
        End Set
    End Property


    Public Property RefreshAfterOpening() As Boolean
        Get
            Return (Me.CheckBoxRefreshAfterOpening.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxRefreshAfterOpening.Checked = value
        End Set
    End Property


    Public Property IntelligentRefreshing() As Boolean
        Get
            Return (Me.CheckBoxIntelligentUpdating.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxIntelligentUpdating.Checked = value
        End Set
    End Property
    Public Property UseDataCaching() As Boolean
        Get
            Return (Me.CheckBoxUseDataCaching.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxUseDataCaching.Checked = value
        End Set
    End Property


    Public Property BlankOnSave() As Boolean
        Get
            Return (Me.CheckBoxBlankOnSave.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxBlankOnSave.Checked = value
        End Set
    End Property

    Public Property ShowErrorsAtSlideShowEnd() As Boolean
        Get
            Return (Me.CheckBoxShowErrorsAtSlideShowEnd.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxShowErrorsAtSlideShowEnd.Checked = value
        End Set
    End Property


    Public Property RefreshLinkedObjects() As Boolean
        Get
            Return (Me.CheckBoxRefreshLinkedObjects.Checked)
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxRefreshLinkedObjects.Checked = value
        End Set
    End Property


    ''' <summary>
    ''' NumericUpDown.Value is Decimal, so the getter narrows it to Integer. Setting a value outside
    ''' the control's Minimum to Maximum range throws ArgumentOutOfRangeException, so a stored
    ''' interval must fall within that range.
    ''' </summary>
    Public Property RefreshLinkedObjectsInterval() As Integer
        Get
            Return (Me.NumericUpDownRefreshLinkedObjectsInterval.Value)
        End Get
        Set(ByVal value As Integer)
            Me.NumericUpDownRefreshLinkedObjectsInterval.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Held in a field rather than a control; after the caller sets it, only ButtonVariables_Click
    ''' replaces it, with whatever the variables dialog returns on OK.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection
    Public Property Variables() As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            _Variables = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the three radio buttons into one integer code, checked in order: synchronous first,
    ''' then asynchronous, otherwise 0.
    ''' </summary>
    Public Property RefreshOption() As Integer
        Get

            If RadioButtonRefreshOptionSynchronousRefresh.Checked = True Then
                '1: synchronous refresh
                RefreshOption = 1
            ElseIf RadioButtonRefreshOptionAsynchronousRefresh.Checked = True Then
                '2: asynchronous refresh
                RefreshOption = 2
            Else
                '0: let datapoint decide
                RefreshOption = 0
            End If

        End Get
        Set(ByVal value As Integer)

            ' Any value other than 1 or 2 selects the DataPoint-decides button, so writing 5 and
            ' reading it back yields 0.
            Select Case value
                Case 1
                    RadioButtonRefreshOptionSynchronousRefresh.Checked = True
                Case 2
                    RadioButtonRefreshOptionAsynchronousRefresh.Checked = True
                Case Else
                    '0, or other: let datapoint decide
                    RadioButtonRefreshOptionDataPointDecides.Checked = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Stored only in a field, like _Variables, and passed to and from PresentationVariables.
    ''' </summary>
    Private _AutoOpenVariables As Boolean
    Public Property AutoOpenVariables() As Boolean
        Get
            AutoOpenVariables = _AutoOpenVariables
        End Get
        Set(ByVal value As Boolean)
            _AutoOpenVariables = value
        End Set
    End Property



    ''' <summary>
    ''' Enables the interval spinner and its two labels only while linked-object refreshing is
    ''' checked. It runs from the CheckedChanged handler, so it fires only when the check state
    ''' actually changes, including a change made through the RefreshLinkedObjects setter.
    ''' </summary>
    Private Sub SetControls()
        NumericUpDownRefreshLinkedObjectsInterval.Enabled = CheckBoxRefreshLinkedObjects.Checked
        LabelRefreshEvery.Enabled = CheckBoxRefreshLinkedObjects.Checked
        LabelRefreshIntervalSeconds.Enabled = CheckBoxRefreshLinkedObjects.Checked
    End Sub

    Private Sub ButtonDisableDataPoint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDisableDataPoint.Click

        ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, the Yes/No/Cancel button set, which is why
        ' the result is tested against Yes. DefaultButton2 makes No the default, so pressing Enter
        ' removes nothing.
        If MsgBox("Are you sure to remove all DataPoint properties from this shape?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.DefaultButton2, "DataPoint Standard") = MsgBoxResult.Yes Then
            Try
                Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation
                'get the active presentation
                presentation = Globals.DataPoint.Application.ActivePresentation

                'delete all DataPoint tags on the presentation itself
                For i As Integer = presentation.Tags.Count To 1 Step -1
                    ' Tags are walked from Count down to 1 because deleting a tag shifts later
                    ' indexes down. With three tags, deleting index 1 in a forward loop would move
                    ' the old index 2 into slot 1 and skip it.
                    Dim tagname As String
                    tagname = presentation.Tags.Name(i)
                    ' Only names starting with this exact prefix are removed, so other tags stay;
                    ' the comparison is case-sensitive.
                    If tagname.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                        presentation.Tags.Delete(tagname)                       'delete
                    End If
                Next

                'delete all DataPoint tags on slide master shapes
                If presentation.SlideMaster IsNot Nothing Then
                    ' Only shapes placed directly on the slide master are scanned here; slides and
                    ' their shapes are handled in the loop that follows.
                    For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In presentation.SlideMaster.Shapes
                        For i As Integer = shape.Tags.Count To 1 Step -1
                            Dim tagname As String
                            tagname = shape.Tags.Name(i)
                            If tagname.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                                shape.Tags.Delete(tagname)                       'delete
                            End If
                        Next
                    Next
                End If

                'delete all DataPoint tags on slides and slide shapes
                For Each slide As Microsoft.Office.Interop.PowerPoint.Slide In presentation.Slides

                    'delete the datapoint tags on slide
                    For i As Integer = slide.Tags.Count To 1 Step -1
                        Dim tagname As String
                        tagname = slide.Tags.Name(i)
                        If tagname.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                            slide.Tags.Delete(tagname)                       'delete
                        End If
                    Next

                    'delete datapoint tags on slide shapes
                    For Each shape As Microsoft.Office.Interop.PowerPoint.Shape In slide.Shapes
                        For i As Integer = shape.Tags.Count To 1 Step -1
                            Dim tagname As String
                            tagname = shape.Tags.Name(i)
                            If tagname.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                                shape.Tags.Delete(tagname)                       'delete
                            End If
                        Next
                    Next
                Next

                If _ProductCapabilities_ShowMessageBox = True Then MsgBox("All settings were removed and this form will be closed now. ", MsgBoxStyle.Information, "DataPoint Standard")
                ' Setting DialogResult on the modal form closes it, and Cancel keeps the caller
                ' from treating the shown values as accepted.
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

            Catch ex As Exception
                ' A failure stops the sweep partway, so tags already deleted stay deleted. This
                ' message appears only when the capability flag allows message boxes.
                If _ProductCapabilities_ShowMessageBox = True Then MsgBox("Failed to delete all settings: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Sets the icon and overrides three control texts in code, then may show an explanatory tip
    ''' dialog.
    ''' </summary>
    Private Sub PresentationProperties_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon

        'replace the texts
        Me.CheckBoxBlankOnSave.Text = "Blank values of all DataPoint shapes when saving presentation"
        Me.LabelDisableDataPoint.Text = "Delete all DataPoint settings from this presentation"
        Me.RadioButtonRefreshOptionDataPointDecides.Text = "Let DataPoint decide (recommended)"

        'explain settings of this slide
        If _ProductCapabilities_ShowFormTips = True Then
            ' Both the saved setting and the in-memory instance flag must be True. The instance
            ' flag is cleared first, so the tip is not shown again while that flag stays False,
            ' even if the user never ticks the box that suppresses it for good.
            If My.Settings.ShowTipPresentationProperties = True And Instance_ShowTipPresentationProperties = True Then
                Instance_ShowTipPresentationProperties = False

                'show form tip
                Dim FormTip = New FormTip
                FormTip.Tip = "Here you can maintain the general properties of this presentation." & " " & _
                                " Indicate that you want to see a status window when opening a presentation, " & _
                                "show errors messages etc. "
                If FormTip.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    If FormTip.DoNotShowAnymore = True Then
                        My.Settings.ShowTipPresentationProperties = False
                        My.Settings.Save()
                    End If
                End If
                ' Disposed explicitly because a form shown with ShowDialog is not disposed when it
                ' closes.
                FormTip.Dispose()
            End If
        End If

    End Sub

    Private Sub CheckBoxRefreshLinkedObjects_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRefreshLinkedObjects.CheckedChanged
        SetControls()
    End Sub

    Private Sub PresentationProperties_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub

    Private Sub ButtonVariables_Click(sender As Object, e As EventArgs) Handles ButtonVariables.Click
        ' Any exception from creating or showing the variables dialog is swallowed here, with no
        ' message and no log.
        Try

            Using f As New PresentationVariables
            ' Both values are handed to the nested dialog and taken back only when it returns OK;
            ' on any other result the fields are not reassigned.
            f.Variables = _Variables
            f.AutoOpenVariables = _AutoOpenVariables

            If f.ShowDialog = DialogResult.OK Then
                _Variables = f.Variables
                _AutoOpenVariables = f.AutoOpenVariables

                'clear the cache, in case the user chnaged rows not expressions, the linked objects of this presentation will have to be refreshed.
                Try
                    Dim oCache As New Cache()
                    ' Clearing the cache makes the linked objects refresh when the variables
                    ' change. A failure is only logged and does not undo the accepted variables.
                    oCache.ClearCache()
                Catch ex As Exception
                    LogMessageToFile("Error on clear cache: " & ex.Message)
                End Try

            End If
            End Using

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonBlankNow_Click(sender As Object, e As EventArgs) Handles ButtonBlankNow.Click
        Try

            'blank out
            Dim ppPresentation As New Presentation(Globals.DataPoint.Application.ActivePresentation, Nothing)
            ppPresentation.BlankOnSave_Set()

            'save
            Globals.DataPoint.Application.ActivePresentation.Save()


            MsgBox("Dynamic information of this presentation has been blanked out, and the presentation was saved. ", MsgBoxStyle.Information, "DataPoint Standard")

        Catch ex As Exception
            ' Unlike the delete handler, both messages here appear regardless of
            ' _ProductCapabilities_ShowMessageBox.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")

        End Try
    End Sub

End Class
