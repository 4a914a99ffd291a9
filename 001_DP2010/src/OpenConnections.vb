''' <summary>
''' A dialog that lists data connections in a three-column grid (name, busy indicator, status) and
''' updates each row as work on that connection starts, succeeds or fails. Setting DataConnections
''' builds a header row and then one row per connection, and keeps the list. Busy, WorkStarts,
''' WorkStopsWithSuccess and WorkStopsWithError find a connection by ID and reach its row as list
''' index plus one, because row 0 is the header. The name label's Tag holds the tick count at row
''' creation, and the success message measures elapsed time from it. The OK button refreshes the
''' active presentation with the DataServer property, so DataServer should be set first, and the
''' dialog closes with OK whether or not the refresh fails.
''' </summary>
Public Class OpenConnections

    ''' <summary>
    ''' Handed to the Presentation built in OK_Button_Click; it stays Nothing unless the DataServer
    ''' property is set.
    ''' </summary>
    Private _dataserver As DataServer.Server

    ''' <summary>
    ''' Connections in display order: entry i is shown in grid row i + 1. While this is Nothing, all
    ''' four update methods do nothing.
    ''' </summary>
    Private _list As List(Of DataServer.DataConnection)

    Public Property DataServer As DataServer.Server
        Get
            Return _dataserver
        End Get
        Set(ByVal value As DataServer.Server)
            _dataserver = value
        End Set
    End Property

    ''' <summary>
    ''' Shows a wait cursor while the refresh runs, reports any failure, then always closes the
    ''' dialog through the Finally block.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True

            Call New Presentation(Globals.DataPoint.Application.ActivePresentation, _dataserver).Refresh()

        Catch ex As Exception
            ' The cursor is reset before the message box so the box does not appear under a wait
            ' cursor; Finally resets it again for the success path.
            System.Windows.Forms.Cursor.Current = Cursors.Arrow
            Me.UseWaitCursor = False

            Dim msg As String = "Error while refreshing presentation: " + ex.Message

            ' The capability flag chooses between a message box and the log file, and the iPoint
            ' error report below is decided separately, so an error can take both routes.
            If _ProductCapabilities_ShowMessageBox Then
                MsgBox(msg, MsgBoxStyle.Exclamation, "DataPoint Standard")
            Else
                LogMessageToFile(msg)
            End If

            If _ProductCapabilities_LogiPointErrors Then
                ' Failures while reporting to iPoint are swallowed so they cannot replace the
                ' original error or stop the Finally block from closing the form.
                Try
                    AddiPointError(Globals.DataPoint.Application.ActivePresentation.FullName, msg)
                Catch ex2 As Exception
                    ' do nothing
                End Try
            End If

        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Arrow
            Me.UseWaitCursor = False

            ' Because this runs in Finally, the dialog result is OK even after a failed refresh,
            ' so callers cannot tell success from this value.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()

        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starts True and becomes False when WorkStopsWithError runs, even for an ID that matches no
    ''' row, so callers can check whether any error was reported.
    ''' </summary>
    Private _nothingtomessage As Boolean = True

    Public Property NothingToMessage As Boolean
        Get
            Return _nothingtomessage
        End Get
        Set(ByVal value As Boolean)
            _nothingtomessage = value
        End Set
    End Property

    ''' <summary>
    ''' Set this once. Each set appends a new header and new rows without clearing existing
    ''' controls, which would shift every row away from the i + 1 mapping used by the update
    ''' methods.
    ''' </summary>
    Public WriteOnly Property DataConnections As List(Of DataServer.DataConnection)

        Set(ByVal value As List(Of DataServer.DataConnection))

            ' The header row is heightcells + bottomballoon = 45 px tall, while data rows start at
            ' heightcells = 35 px.
            Dim heightcells = 35
            Dim bottomballoon = 10
            Dim heightBusyIndicator = 25

            Dim j As Integer = 0

            TableLayoutPanelDataConnections.RowStyles.Add(New RowStyle())
            TableLayoutPanelDataConnections.RowStyles(TableLayoutPanelDataConnections.RowStyles.Count - 1).SizeType = SizeType.AutoSize

            ' The right padding reserves room for a vertical scroll bar, and horizontal scrolling
            ' is turned off so only vertical scrolling remains.
            TableLayoutPanelDataConnections.Padding = New Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0)
            TableLayoutPanelDataConnections.HorizontalScroll.Enabled = False

            Dim control As Label = New Label()
            control.Text = "Connection"
            control.Dock = DockStyle.Fill
            control.TextAlign = ContentAlignment.MiddleLeft
            control.Tag = Now.Ticks
            control.Height = heightcells + bottomballoon
            control.Font = New Font(control.Font, FontStyle.Bold)
            ' The widths are 50% and 45% of the panel. For example, a 400 px panel gives 200 px
            ' and 180 px, and the Double result is rounded when it is assigned to the Integer
            ' Width.
            control.Width = TableLayoutPanelDataConnections.Width * 0.5

            TableLayoutPanelDataConnections.Controls.Add(control, 0, j)

            ' The header's indicator is never started and stays hidden, so row 0 column 1 holds a
            ' control but shows nothing.
            Dim busycontrol As BusyIndicatorControl = New BusyIndicatorControl()
            busycontrol.Anchor = AnchorStyles.Left Or AnchorStyles.Top
            ' The negative top margin pulls the 25 px indicator up by 30 px within its cell.
            busycontrol.Margin = New Padding(0, -30, 0, 0)
            busycontrol.Interval = 60
            busycontrol.Height = heightBusyIndicator
            busycontrol.Width = 25
            busycontrol.TickColor = Color.Green
            busycontrol.Visible = False
            TableLayoutPanelDataConnections.Controls.Add(busycontrol, 1, j)

            control = New Label()
            control.Text = "Status"
            control.Dock = DockStyle.Fill
            control.TextAlign = ContentAlignment.MiddleLeft
            control.Font = New Font(control.Font, FontStyle.Bold)
            control.Width = TableLayoutPanelDataConnections.Width * 0.45
            control.Height = heightcells + bottomballoon
            TableLayoutPanelDataConnections.Controls.Add(control, 2, j)

            j += 1

            ' Save the list
            '
            _list = value

            ' Add labels
            '
            TableLayoutPanelDataConnections.SuspendLayout()

            ' Each connection gets row j, and j equals its list index + 1 here, which the update
            ' methods rely on. A Nothing value throws on For Each after the header has already
            ' been added.
            For Each dcc As DataServer.DataConnection In value

                TableLayoutPanelDataConnections.RowStyles.Add(New RowStyle())
                TableLayoutPanelDataConnections.RowStyles(TableLayoutPanelDataConnections.RowStyles.Count - 1).SizeType = SizeType.AutoSize

                control = New Label()
                control.Text = dcc.DisplayName
                control.Dock = DockStyle.Fill
                control.AutoSize = True ' Usable if multi-line info
                control.TextAlign = ContentAlignment.MiddleLeft
                ' This tick count is the start time for the elapsed seconds in
                ' WorkStopsWithSuccess, so it measures from row creation and not from WorkStarts.
                control.Tag = Now.Ticks
                control.Height = heightcells
                control.Width = TableLayoutPanelDataConnections.Width * 0.5
                TableLayoutPanelDataConnections.Controls.Add(control, 0, j)

                busycontrol = New BusyIndicatorControl()
                busycontrol.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                busycontrol.Margin = New Padding(0, -30, 0, 0)
                busycontrol.Interval = 60
                busycontrol.Height = heightBusyIndicator
                busycontrol.Width = 25
                busycontrol.TickColor = Color.Green
                ' Every data row's indicator spins as soon as it is created; Busy(id, False) stops
                ' and hides it.
                busycontrol.Start()
                TableLayoutPanelDataConnections.Controls.Add(busycontrol, 1, j)

                ' The status cell stays empty until WorkStarts or one of the WorkStops methods
                ' writes to it.
                control = New Label()
                control.Dock = DockStyle.Fill
                control.AutoSize = True ' Usable if multi-line info
                control.TextAlign = ContentAlignment.MiddleLeft
                control.Height = heightcells
                control.Width = TableLayoutPanelDataConnections.Width * 0.45
                TableLayoutPanelDataConnections.Controls.Add(control, 2, j)

                j += 1

            Next

            TableLayoutPanelDataConnections.ResumeLayout()

            ' An empty label goes into the row after the last connection, and no RowStyle is added
            ' for that row.
            control = New Label()
            control.Text = ""
            control.Visible = True
            TableLayoutPanelDataConnections.Controls.Add(control, 0, j)

            ' Make sure the form is visible
            '
            Me.Refresh()

        End Set

    End Property

    ''' <summary>
    ''' Compares IDs with = on Double and does not exit after a match, so every entry with that ID
    ''' is updated. isbusy True only calls Start and does not set Visible.
    ''' </summary>
    Public Sub Busy(id As Double, isbusy As Boolean)
        Try

            If _list IsNot Nothing Then

                ' Find corresponding data connection
                '
                For i As Integer = 0 To _list.Count - 1
                    If _list(i).ID = id Then
                        ' Row 0 is the header, so the third connection (i = 2) is in row 3.
                        Dim rowcount As Integer = i + 1
                        Dim control As Control = TableLayoutPanelDataConnections.GetControlFromPosition(1, rowcount)
                        If control IsNot Nothing Then
                            Dim busycontrol As BusyIndicatorControl = CType(control, BusyIndicatorControl)
                            If isbusy Then
                                busycontrol.Start()
                            Else
                                busycontrol.Stop()
                                busycontrol.Visible = False
                            End If
                            ' A failed repaint is ignored so the loop goes on. Other errors reach
                            ' the outer Catch, which logs them with the id.
                            Try
                                busycontrol.Refresh()
                            Catch

                            End Try
                        End If
                    End If
                Next

                ' Make sure the form is visible
                '
                Try
                    Me.Refresh()
                Catch

                End Try

            End If

        Catch ex As Exception

            LogMessageToFile("Error open connections (1): " & id & " " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes message into the status cell (column 2). CType of a missing cell gives Nothing, hence
    ''' the check, while a control that is not a Label throws and is logged.
    ''' </summary>
    Public Sub WorkStarts(id As Double, message As String)
        Try

            If _list IsNot Nothing Then

                ' Find corresponding data connection
                '
                For i As Integer = 0 To _list.Count - 1
                    If _list(i).ID = id Then
                        Dim rowcount As Integer = i + 1
                        Dim control As Label = CType(TableLayoutPanelDataConnections.GetControlFromPosition(2, rowcount), Label)
                        If control IsNot Nothing Then
                            control.Text = message
                        End If
                    End If
                Next

                ' Make sure the form is visible
                '
                Me.Refresh()

            End If

        Catch ex As Exception

            LogMessageToFile("Error open connections (2): " & id & " " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Status becomes "message in X.XX second(s).". For example, a Tag 25,000,000 ticks older than
    ''' now gives 2.5, shown as "2.50", since a second is 10,000,000 ticks.
    ''' </summary>
    Public Sub WorkStopsWithSuccess(id As Double, message As String)
        Try

            If _list IsNot Nothing Then

                ' Find corresponding data connection
                '
                For i As Integer = 0 To _list.Count - 1
                    If _list(i).ID = id Then

                        Dim rowcount As Integer = i + 1
                        Dim control As Label = CType(TableLayoutPanelDataConnections.GetControlFromPosition(2, rowcount), Label)

                        If control IsNot Nothing Then

                            Dim lbl As Label = CType(TableLayoutPanelDataConnections.GetControlFromPosition(0, rowcount), Label)
                            Dim now As Long = Date.Now.Ticks
                            ' Tag holds the boxed Long from Now.Ticks set in DataConnections. A
                            ' missing name label throws here, and the error is logged by the
                            ' Catch.
                            Dim before As Long = CType(lbl.Tag, Long)
                            control.Text = message & " in " & Format((now - before) / 10000000, "0.00") & " second(s)."

                        End If

                    End If
                Next

                ' Make sure the form is visible
                '
                Me.Refresh()

            End If

        Catch ex As Exception

            LogMessageToFile("Error open connections (3): " + ex.Message)

        End Try
    End Sub

    Public Sub WorkStopsWithError(id As Double, message As String)

        Try

            ' This is set before the lookup, so an error for an unknown ID still counts.
            NothingToMessage = False

            If _list IsNot Nothing Then

                ' Find corresponding data connection
                '
                For i As Integer = 0 To _list.Count - 1

                    If _list(i).ID = id Then

                        ' Label

                        Dim lbl As Label = CType(TableLayoutPanelDataConnections.GetControlFromPosition(0, i + 1), Label)

                        If lbl IsNot Nothing Then

                            ' The status label autosizes to fit multi-line error text, and top
                            ' alignment keeps the name level with the first line of a taller row.
                            lbl.TextAlign = ContentAlignment.TopLeft

                        End If

                        ' Message

                        Dim control As Label = CType(TableLayoutPanelDataConnections.GetControlFromPosition(2, i + 1), Label)

                        If control IsNot Nothing Then

                            control.Text = message
                            ' Red text marks the failure. Nothing here resets the colour, so the
                            ' row stays red for the rest of this form's life.
                            control.ForeColor = Color.Red

                        End If

                    End If

                Next

                ' Make sure the form is visible
                '
                Me.Refresh()

            End If

        Catch ex As Exception

            LogMessageToFile("Error open connections (4): " + ex.Message)

        End Try
    End Sub

    Private Sub OpenConnections_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub


    ''' <summary>
    ''' CheckForIllegalCrossThreadCalls is Shared, so this turns off the cross-thread check for
    ''' every control in the process, not only this form. Calls from other threads then do not raise
    ''' InvalidOperationException.
    ''' </summary>
    Private Sub OpenConnections_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = My.Resources.ProductIcon
        ' need this for multi-thread form updating?
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Private Sub OpenConnections_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' The tip appears only if the capability allows it, the saved setting is on and it has not
        ' been shown this session; And evaluates both settings operands.
        If _ProductCapabilities_ShowFormTips AndAlso (My.Settings.ShowTipConnectionsRefresh And Instance_ShowTipConnectionsRefresh) Then
            ' Cleared before the dialog opens, so the tip is offered at most once per session
            ' whatever the user picks.
            Instance_ShowTipConnectionsRefresh = False
            Dim frm As FormTip = New FormTip
            frm.Tip = "This action will refresh all content from your data connections and the information of your dynamic shapes.  This is a manual action that you can perform while in design mode of a presentation. " & vbNewLine & vbNewLine & "DataPoint will run this process automatically during a slide show based on the refresh interval that you have set per data connection. " & vbNewLine
            ' Suppression is saved to settings only when the user confirms with OK and ticks the
            ' option.
            If frm.ShowDialog(Me) = DialogResult.OK AndAlso frm.DoNotShowAnymore Then
                My.Settings.ShowTipConnectionsRefresh = False
                My.Settings.Save()
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            frm.Dispose()
        End If

    End Sub


End Class
