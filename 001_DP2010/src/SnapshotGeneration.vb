' Shows the progress of a multi-stage snapshot generation job in a dialog. Setting NumberOfSteps
' sizes ProgressBar1, and SlidesToDataScrolling can then enlarge its maximum. Each stage property
' ticks its checkbox and moves the bar one step. WorkProgress jumps the bar to an absolute
' position. Completed ends the run: it stops the busy indicator, enables OK and disables Cancel.
' Every setter moves the shared bar only forward and only within its range, and redraws the form
' right away.
Imports System.Windows.Forms

Public Class SnapshotGeneration
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Setting this resets the bar to the range 0..Value, puts it at 0 and restarts the busy
    ''' indicator. The Double is converted to the bar's Integer maximum, so 7.6 becomes 8.
    ''' </summary>
    Public Property NumberOfSteps As Double
        Get
            Return ProgressBar1.Maximum
        End Get
        Set
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = Value
            ProgressBar1.Value = ProgressBar1.Minimum
            BusyIndicatorControl1.Start()
            Me.Refresh()

        End Set
    End Property
    Public WriteOnly Property SlidesToDataScrolling As Double
        Set
            ' Adds to whatever maximum is already there, so it must follow NumberOfSteps, which
            ' replaces the maximum. For example, 5 steps plus 3 gives a maximum of 8.
            ProgressBar1.Maximum = ProgressBar1.Maximum + Value
        End Set
    End Property

    Public Property WorkProgress As Double
        Get
            Return ProgressBar1.Value
        End Get
        Set
            ' Values outside the range are ignored, and the bar never moves backward. With a
            ' maximum of 10 and the bar at 4, setting 3 leaves it at 4.
            If ProgressBar1.Minimum <= Value And Value <= ProgressBar1.Maximum Then
                If Value > ProgressBar1.Value Then ProgressBar1.Value = Value
            End If
            ' This check runs even when the value was out of range. Setting 12 against a maximum
            ' of 10 leaves the bar unchanged but still stops the indicator.
            If Value >= ProgressBar1.Maximum Then
                BusyIndicatorControl1.Stop()
            End If
            Me.Refresh()
        End Set
    End Property

    Public Sub Completed(WithSuccess As Boolean)
        ' On failure the bar stays where it stopped, so the user sees how far the run got.
        If WithSuccess Then ProgressBar1.Value = ProgressBar1.Maximum
        BusyIndicatorControl1.Stop()
        OK_Button.Enabled = True
        Cancel_Button.Enabled = False
        Me.Refresh()

    End Sub

    Public WriteOnly Property ConnectionsRefreshed As Boolean
        Set
            CheckBoxConnectionRefreshed.Checked = Value
        End Set
    End Property

    Public WriteOnly Property ShapesPopulated As Boolean
        Set
            CheckBoxShapesPopulated.Checked = Value
            ' Advances one step, unless this would pass the maximum, in which case the bar stays
            ' put. The other stage setters below repeat this pattern.
            Dim pv As Integer = ProgressBar1.Value + 1
            If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                If pv > ProgressBar1.Value Then
                    ProgressBar1.Value = pv
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property SavedAsTemporaryPresentation As Boolean
        Set
            CheckBoxSavedAsTemporaryPresentation.Checked = Value
            Dim pv As Integer = ProgressBar1.Value + 1
            If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                If pv > ProgressBar1.Value Then
                    ProgressBar1.Value = pv
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property OpenedTemporaryPresentation As Boolean
        Set
            CheckBoxOpenedAsTemporaryPresentation.Checked = Value
            Dim pv As Integer = ProgressBar1.Value + 1
            If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                If pv > ProgressBar1.Value Then
                    ProgressBar1.Value = pv
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property DataScrollingWorkProgressReported As Boolean
        Set
            ' False is ignored, and this property has no checkbox, so it only counts steps.
            If Value Then
                Dim pv As Integer = ProgressBar1.Value + 1
                If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                    If pv > ProgressBar1.Value Then
                        ProgressBar1.Value = pv
                        Me.Refresh()
                    End If
                End If
            End If
        End Set
    End Property
    Public WriteOnly Property DataScrollingCompleted As Boolean
        Set
            CheckBoxDataScrollingCompleted.Checked = Value
            Dim pv As Integer = ProgressBar1.Value + 1
            If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                If pv > ProgressBar1.Value Then
                    ProgressBar1.Value = pv
                    Me.Refresh()
                End If
            End If
        End Set
    End Property
    Public WriteOnly Property DataPointSettingsRemoved As Boolean
        Set
            CheckBoxDataPointSettingsRemoved.Checked = Value
            Dim pv As Integer = ProgressBar1.Value + 1
            If ProgressBar1.Minimum <= pv And pv <= ProgressBar1.Maximum Then
                If pv > ProgressBar1.Value Then
                    ProgressBar1.Value = pv
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    Private Sub SnapshotGeneration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        ' Turns off the framework check that throws when controls are used from a thread other
        ' than the one that created them. This lets the progress setters be called from code
        ' running off the UI thread.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        BusyIndicatorControl1.Start()

        ' Puts "DataPoint" in place of the "%1" placeholder in the checkbox caption.
        CheckBoxDataPointSettingsRemoved.Text = CheckBoxDataPointSettingsRemoved.Text.Replace("%1", "DataPoint")
    End Sub

    Private Sub SnapshotGeneration_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub
End Class
