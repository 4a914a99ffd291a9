''' <summary>
''' A per-slide settings dialog that chooses whether the slide is shown regardless of data, hidden
''' when no data comes back (from all connections or from one chosen connection), or shown based on
''' a chosen connection. The caller assigns DataConnections to fill both combo boxes and sets the
''' option properties. It then calls Loaded so SetControls can derive which controls are enabled,
''' and after OK it reads the properties back. Each radio button change re-runs SetControls.
''' Connection IDs are turned into combo positions by list index, so combo order must match the
''' DataConnections list.
''' </summary>
Public Class SlideProperties

    ''' <summary>
    ''' Call this after DataConnections and the option properties are set, because SetControls reads
    ''' the combo item counts; with empty combos the hide and show options stay disabled.
    ''' </summary>
    Public Sub Loaded()

        SetControls()

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' An OK result tells the caller to read the option and ID properties back from this form.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Backing list whose positions line up with the items of both combo boxes, which lets a
    ''' selected index be mapped back to a connection ID.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(value As List(Of DataServer.DataConnection))
            _DataConnections = value

            ' Fill combobox
            For Each con As DataServer.DataConnection In value
                ' Both combos receive the display names in list order, so combo index N refers to
                ' _DataConnections(N).
                ComboBoxConnectionObjects.Items.Add(con.DisplayName)
                ComboBoxShowConnectionObjects.Items.Add(con.DisplayName)
            Next

            ' Select first item if present
            If ComboBoxConnectionObjects.Items.Count > 0 Then
                ' Preselecting the first entry makes the ID getters return a real connection ID
                ' instead of 0 whenever at least one connection exists.
                ComboBoxConnectionObjects.SelectedIndex = 0
            End If

            If ComboBoxShowConnectionObjects.Items.Count > 0 Then
                ComboBoxShowConnectionObjects.SelectedIndex = 0
            End If
        End Set
    End Property

    Public Property AlwaysShow() As Boolean
        Get
            Return (RadioButtonAlwaysShow.Checked)
        End Get
        Set(ByVal value As Boolean)
            RadioButtonAlwaysShow.Checked = value
        End Set
    End Property

    Public Property HideWhenNoDataAll() As Boolean
        Get
            ' True only when the hide option and the all-connections scope are both selected.
            Return (RadioButtonHideOption.Checked And RadioButtonFromAllConnections.Checked)
        End Get
        Set(ByVal value As Boolean)
            ' Only True changes anything; assigning False leaves the radio buttons as they are.
            If value = True Then
                RadioButtonFromAllConnections.Checked = True
                RadioButtonHideOption.Checked = True
            End If
        End Set
    End Property

    Public Property HideWhenNoDataThisConnection() As Boolean
        Get
            Return (RadioButtonHideOption.Checked And RadioButtonFromThisConnection.Checked)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                RadioButtonFromThisConnection.Checked = True
                RadioButtonHideOption.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when nothing is selected, for example with an empty list. With IDs {5, 9} and the
    ''' second item selected, index 1 gives 9.
    ''' </summary>
    Public Property HideWhenNoDataConnectionID() As Double
        Get
            If ComboBoxConnectionObjects.SelectedItem Is Nothing Then
                Return 0
            Else
                Return _DataConnections(ComboBoxConnectionObjects.SelectedIndex).ID
            End If
        End Get
        Set(ByVal value As Double)
            ' Linear search that counts positions. For value 9 with IDs {5, 9}, index 1 is
            ' selected. The first match wins on duplicate IDs, and an unknown ID leaves the
            ' selection unchanged.
            Dim id As Integer = 0
            For Each con As DataServer.DataConnection In _DataConnections
                If con.ID = value Then
                    ComboBoxConnectionObjects.SelectedIndex = id
                    Return
                End If
                id += 1
            Next
        End Set
    End Property

    Public Property ShowWhenNoDataThisConnection() As Boolean
        Get
            ' Reads only the show option radio button; the connection is given separately by
            ' ShowWhenNoDataConnectionID.
            Return (RadioButtonShowOption.Checked)
        End Get
        Set(ByVal value As Boolean)
            RadioButtonShowOption.Checked = value
        End Set
    End Property

    Public Property ShowWhenNoDataConnectionID() As Double
        Get
            If ComboBoxShowConnectionObjects.SelectedItem Is Nothing Then
                Return 0
            Else
                ' Same index-to-ID mapping as HideWhenNoDataConnectionID, but for the show combo.
                Return _DataConnections(ComboBoxShowConnectionObjects.SelectedIndex).ID
            End If
        End Get
        Set(ByVal value As Double)
            Dim id As Integer = 0
            For Each con As DataServer.DataConnection In _DataConnections
                If con.ID = value Then
                    ComboBoxShowConnectionObjects.SelectedIndex = id
                    Return
                End If
                id += 1
            Next
        End Set
    End Property

    ''' <summary>
    ''' Derives every control's enabled state from the slide count, combo item counts and current
    ''' selections. A presentation with one slide disables hide and show, so only the always-show
    ''' choice stays usable.
    ''' </summary>
    Private Sub SetControls()
        Dim NumberOfSlides As Integer
        NumberOfSlides = Globals.DataPoint.Application.ActivePresentation.Slides.Count

        RadioButtonShowOption.Enabled = ((NumberOfSlides > 1) And (ComboBoxConnectionObjects.Items.Count > 0))
        RadioButtonHideOption.Enabled = ((NumberOfSlides > 1) And (ComboBoxConnectionObjects.Items.Count > 0))

        ' Scope choices are usable only while the hide option is both enabled and checked.
        RadioButtonFromAllConnections.Enabled = RadioButtonHideOption.Enabled And RadioButtonHideOption.Checked And (ComboBoxConnectionObjects.Items.Count > 0)
        RadioButtonFromThisConnection.Enabled = RadioButtonHideOption.Enabled And RadioButtonHideOption.Checked And (ComboBoxConnectionObjects.Items.Count > 0)

        ' The connection combo is usable only when the hide scope is "from this connection" and
        ' that option is checked.
        ComboBoxConnectionObjects.Enabled = RadioButtonHideOption.Enabled And RadioButtonFromThisConnection.Enabled And RadioButtonFromThisConnection.Checked And (ComboBoxConnectionObjects.Items.Count > 0)

        ' The show option's enabled state is recomputed here from the show combo's count. Both
        ' combos are filled from the same list, so this matches the earlier assignment.
        RadioButtonShowOption.Enabled = ((NumberOfSlides > 1) And (ComboBoxShowConnectionObjects.Items.Count > 0))
        ' Label and show combo follow the show option, becoming usable only while it is checked.
        LabelShowFromThisConnection.Enabled = RadioButtonShowOption.Enabled And RadioButtonShowOption.Checked And (ComboBoxShowConnectionObjects.Items.Count > 0)
        ComboBoxShowConnectionObjects.Enabled = RadioButtonShowOption.Enabled And RadioButtonShowOption.Checked And (ComboBoxShowConnectionObjects.Items.Count > 0)

    End Sub

    Private Sub SlideProperties_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load


        Me.Icon = My.Resources.ProductIcon

        ' The tip appears when form tips are a product capability, the saved setting allows it,
        ' and it has not yet been shown in this run. The per-run flag is cleared before showing.
        ' Ticking "do not show" and pressing OK persists the setting.
        If _ProductCapabilities_ShowFormTips = True Then If My.Settings.ShowTipSlideProperties = True And Instance_ShowTipSlideProperties = True Then Instance_ShowTipSlideProperties = False : Dim ft As New FormTip : ft.Tip = "Specify here when you want to hide or show this slide in the event that no dynamic information is returned from your data connection. " & vbCrLf & vbCrLf & "Hiding a slide can only be done when you have at least 2 slides in your presentation.  Also note that at least one slide should be visible in a slide show or it will result in unwanted situations. " & vbCrLf : If ft.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then If ft.DoNotShowAnymore = True Then My.Settings.ShowTipSlideProperties = False : My.Settings.Save()

    End Sub

    Private Sub SlideProperties_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
    End Sub

    Private Sub ComboBoxConnectionObjects_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxConnectionObjects.DropDown
        ' Widens the drop-down to fit its longest entry. It starts from the current width, so the
        ' list never shrinks.
        Dim control As ComboBox = CType(sender, ComboBox)
        Dim maxWidth As Integer = control.DropDownWidth
        Dim temp As Integer = 0

        'Create System.Drawing.Graphics object to measure the text.
        Dim g As Graphics = control.CreateGraphics()
        Dim f As Font = control.Font

        ' With more items than MaxDropDownItems a scrollbar appears, so its width is added to
        ' every measurement. For example, 12 items with a maximum of 8 adds the scrollbar width.
        Dim vertScrollBarWidth As Integer = IIf((control.Items.Count > control.MaxDropDownItems), SystemInformation.VerticalScrollBarWidth, 0)

        'Checks if a scrollbar will be displayed.
        'If yes, then get its width to adjust the size of the drop down list.
        For Each s As String In CType(sender, ComboBox).Items

            'Checks x-coordinate of the string s.
            temp = CInt(g.MeasureString(s, f).Width) + vertScrollBarWidth
            If maxWidth < temp Then
                maxWidth = temp
            End If

        Next
        ' Releases the Graphics created by CreateGraphics for measuring.
        g.Dispose()
        'Set the width of the drop down list to the maximum x-coordinate, i.e., the length of the longest string.
        control.DropDownWidth = maxWidth

    End Sub

    Private Sub ComboBoxShowConnectionObjects_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxShowConnectionObjects.DropDown
        ' Same width calculation as the hide combo, applied to the show combo.
        Dim control As ComboBox = CType(sender, ComboBox)
        Dim maxWidth As Integer = control.DropDownWidth
        Dim temp As Integer = 0

        'Create System.Drawing.Graphics object to measure the text.
        Dim g As Graphics = control.CreateGraphics()
        Dim f As Font = control.Font

        Dim vertScrollBarWidth As Integer = IIf((control.Items.Count > control.MaxDropDownItems), SystemInformation.VerticalScrollBarWidth, 0)

        'Checks if a scrollbar will be displayed.
        'If yes, then get its width to adjust the size of the drop down list.
        For Each s As String In CType(sender, ComboBox).Items

            'Checks x-coordinate of the string s.
            temp = CInt(g.MeasureString(s, f).Width) + vertScrollBarWidth
            If maxWidth < temp Then
                maxWidth = temp
            End If

        Next
        g.Dispose()
        'Set the width of the drop down list to the maximum x-coordinate, i.e., the length of the longest string.
        control.DropDownWidth = maxWidth

    End Sub

    Private Sub RadioButtonAlwaysShow_CheckedChanged(sender As Object, e As System.EventArgs) Handles RadioButtonAlwaysShow.CheckedChanged
        ' Every radio button change re-runs SetControls so enabled states follow the new choice. A
        ' switch fires for both the checked and unchecked buttons, so it runs twice.
        SetControls()
    End Sub

    Private Sub RadioButtonHideOption_CheckedChanged(sender As Object, e As System.EventArgs) Handles RadioButtonHideOption.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonShowOption_CheckedChanged(sender As Object, e As System.EventArgs) Handles RadioButtonShowOption.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonFromAllConnections_CheckedChanged(sender As Object, e As System.EventArgs) Handles RadioButtonFromAllConnections.CheckedChanged
        SetControls()
    End Sub

    Private Sub RadioButtonFromThisConnection_CheckedChanged(sender As Object, e As System.EventArgs) Handles RadioButtonFromThisConnection.CheckedChanged
        SetControls()
    End Sub
End Class
