' Provides a dialog for setting, per data connection, whether and how the rows shown on a slide
' scroll as virtual pages during a slide show. The caller sets OnSlideMaster and Slide, then
' DataConnections (which fills the list box and builds a default SlideDataConnection per listed
' connection), optionally SlideDataConnections to overlay saved settings, and finally calls
' Loaded. The list box's SelectedIndex indexes both _DataConnections and _SlideDataConnections, so
' the two lists and the list items must stay in the same order. _loaded gates the event handlers,
' and _copying marks when values are being pushed from the list into the controls.
Imports Microsoft.Office.Interop
Imports DP2010.Design

Public Class SlideScrolling

    ''' <summary>
    ''' Stays False until Loaded runs; handlers that index _SlideDataConnections check it, so
    ''' control events raised while the form is built or the property setters fill the list box do
    ''' nothing.
    ''' </summary>
    Private _loaded As Boolean = False

    ''' <summary>
    ''' Must be called after DataConnections (and SlideDataConnections if used), because Bind reads
    ''' the entry at the list box's selected index.
    ''' </summary>
    Public Sub Loaded()
        _loaded = True
        Bind()
        SetControls()
    End Sub

    ''' <summary>
    ''' True only while CopyDataFromListToUI writes into controls, so
    ''' CheckBoxMasterConnection_CheckedChanged stores the value but does not clear the master flag
    ''' on other connections just because the selection moved.
    ''' </summary>
    Private _copying As Boolean = False
    ''' <summary>
    ''' Must be set before DataConnections, whose setter branches on it.
    ''' </summary>
    Private _OnSlideMaster As Boolean = False
    ''' <summary>
    ''' Needed before DataConnections when not on the slide master, since the setter scans its
    ''' shapes; ButtonSnapshot_Click also reads its SlideIndex.
    ''' </summary>
    Private _Slide As PowerPoint.Slide

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public WriteOnly Property Slide As PowerPoint.Slide
        Set(ByVal value As PowerPoint.Slide)
            _Slide = value
        End Set
    End Property

    Public WriteOnly Property OnSlideMaster As Boolean
        Set(ByVal value As Boolean)
            _OnSlideMaster = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the connections listed in the dialog, in list box order; on a normal slide it is
    ''' filtered to the connections its shapes actually use.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    Public Property DataConnections As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            ' The incoming list is copied into a new list, so the removals below leave the
            ' caller's list intact; a Nothing value fails at ToArray.
            _DataConnections = New List(Of DataServer.DataConnection)
            _DataConnections.AddRange(value.ToArray)

            ' On the slide master no shapes are inspected, so every connection is listed.
            If _OnSlideMaster = True Then
                For Each DataConnection In _DataConnections
                    Me.ListBoxAvailableConnections.Items.Add(DataConnection.DisplayName)
                Next

                _SlideDataConnections = New List(Of SlideDataConnection)
                For Each DataConnection In _DataConnections
                    ' Defaults for every connection: scrolling off, not master, one page, step 1,
                    ' time 5, advance on click and after, no grouping.
                    Dim NewSlideDataConnection As SlideDataConnection = New SlideDataConnection(Globals.DataPoint.Application.ActivePresentation)
                    NewSlideDataConnection.ID = DataConnection.ID
                    NewSlideDataConnection.MasterScroll = False
                    NewSlideDataConnection.ScrollEnabled = False
                    NewSlideDataConnection.ScrollOverPages = 1
                    NewSlideDataConnection.AdvanceSlideOnMouseClick = True
                    NewSlideDataConnection.AdvanceSlideAfter = True
                    NewSlideDataConnection.ScrollStep = 1
                    NewSlideDataConnection.ScrollTime = 5
                    NewSlideDataConnection.GroupBy = False
                    NewSlideDataConnection.GroupByColumn = ""
                    _SlideDataConnections.Add(NewSlideDataConnection)
                Next
            Else
                ' Keys are the string form of each connection ID; Contains with an Integer
                ' converts it to the same string, so lookups match the CStr keys.
                Dim UsedConnections As Collection = New Collection
                ' Grouped shapes are checked through their GroupItems, other shapes directly.
                For Each sh As PowerPoint.Shape In _Slide.Shapes
                    If sh.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        For Each gsh As PowerPoint.Shape In sh.GroupItems
                            ShapeInUse(gsh, UsedConnections)
                        Next
                    Else
                        ShapeInUse(sh, UsedConnections)
                    End If
                Next

                ' Walks backwards so a removal does not shift items not yet visited. Example: IDs
                ' 1, 2, 3 with only 2 used: i=2 removes 3, i=1 keeps 2, i=0 removes 1.
                For i As Integer = _DataConnections.Count - 1 To 0 Step -1
                    Dim DataConnection = _DataConnections.Item(i)
                    If UsedConnections.Contains(DataConnection.ID) = False Then
                        _DataConnections.Remove(DataConnection)
                    End If
                Next

                For Each dp In _DataConnections
                    Me.ListBoxAvailableConnections.Items.Add(dp.DisplayName)
                Next

                _SlideDataConnections = New List(Of SlideDataConnection)
                ' The entries are tied to the slide at the active window's current slide index.
                Dim sl As PowerPoint.Slide = Globals.DataPoint.Application.ActivePresentation.Slides.Item(Globals.DataPoint.Application.ActiveWindow.View.Slide.Slideindex)
                For Each dp In _DataConnections
                    Dim dr As SlideDataConnection = New SlideDataConnection(sl, Globals.DataPoint.Application.ActiveWindow.View.Slide.Slideindex)
                    dr.ID = dp.ID
                    dr.MasterScroll = False
                    dr.ScrollEnabled = False
                    dr.ScrollOverPages = 1
                    dr.AdvanceSlideOnMouseClick = True
                    dr.AdvanceSlideAfter = True
                    dr.ScrollStep = 1
                    dr.ScrollTime = 5
                    dr.GroupBy = False
                    dr.GroupByColumn = ""
                    _SlideDataConnections.Add(dr)
                Next
            End If

            'Select first item
            If Me.ListBoxAvailableConnections.Items.Count > 0 Then
                ' Selecting raises SelectedIndexChanged; CopyDataFromListToUI does nothing yet
                ' because _loaded is False, but SetControls still runs.
                Me.ListBoxAvailableConnections.SelectedIndex = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wraps the shape to learn whether it is enabled and of which kind, then builds the matching
    ''' Design type to read its DataConnectionID and records it once. Disabled shapes and kinds not
    ''' listed add nothing. The Contains check is required because Collection.Add throws on a
    ''' duplicate key.
    ''' </summary>
    Private Sub ShapeInUse(sh As PowerPoint.Shape, ByRef UsedConnections As Collection)
        Dim s = New Design.Shape(Nothing, sh, "")
        If s.DataPointEnabled Then
            Select Case s.ShapeType
                Case Design.Shape.enumShapeType.Textbox
                    Dim t As Design.Textbox = New Design.Textbox(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Table
                    Dim t As Design.Table = New Design.Table(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Image
                    Dim t As Design.Image = New Design.Image(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Chart
                    Dim t As Design.Chart = New Design.Chart(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Graph
                    Dim t As Design.Graph = New Design.Graph(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Object
                    Dim t As Design.[Object] = New Design.[Object](Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Meter
                    Dim t As Design.Meter = New Design.Meter(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Pointer
                    Dim t As Design.Pointer = New Design.Pointer(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Audio
                    Dim t As Design.Audio = New Design.Audio(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If

                Case Design.Shape.enumShapeType.Video
                    Dim t As Design.Video = New Design.Video(Nothing, sh, "")
                    Dim cid As Integer = t.DataConnectionID
                    If Not UsedConnections.Contains(cid) Then
                        UsedConnections.Add(cid, CStr(cid))
                    End If
            End Select
        End If
    End Sub


    ''' <summary>
    ''' One entry per list box item, in the same order, built by the DataConnections setter.
    ''' </summary>
    Private _SlideDataConnections As List(Of SlideDataConnection)
    Public Property SlideDataConnections As List(Of SlideDataConnection)
        Get
            Return _SlideDataConnections
        End Get
        Set(ByVal value As List(Of SlideDataConnection))
            ' Overlays saved settings by ID: each incoming entry whose ID matches an existing
            ' entry copies all its settings into it; incoming entries with no match are ignored
            ' and unmatched existing entries keep their defaults. Needs DataConnections set first,
            ' or _SlideDataConnections is Nothing.
            For Each v In value
                For Each d In _SlideDataConnections
                    If v.ID = d.ID Then
                        d.ID = v.ID
                        d.MasterScroll = v.MasterScroll
                        d.ScrollEnabled = v.ScrollEnabled
                        d.ScrollOverPages = v.ScrollOverPages
                        d.AdvanceSlideOnMouseClick = v.AdvanceSlideOnMouseClick
                        d.AdvanceSlideAfter = v.AdvanceSlideAfter
                        d.ScrollStep = v.ScrollStep
                        d.ScrollTime = v.ScrollTime
                        d.GroupBy = v.GroupBy
                        d.GroupByColumn = v.GroupByColumn
                    End If
                Next
            Next
            'Copy from list to UI
            CopyDataFromListToUI()
        End Set
    End Property

    ''' <summary>
    ''' Does nothing until _loaded is True, which Loaded sets just before calling this.
    ''' </summary>
    Private Sub Bind()
        'Copy from list to UI
        CopyDataFromListToUI()
    End Sub

    ''' <summary>
    ''' Only CheckBoxEnabled follows the selection; with nothing selected the other controls keep
    ''' their previous enabled state. The master box also needs more than one listed connection, and
    ''' the column combo follows only the grouping box.
    ''' </summary>
    Private Sub SetControls()
        Me.CheckBoxEnabled.Enabled = Me.ListBoxAvailableConnections.SelectedItem IsNot Nothing
        If Me.ListBoxAvailableConnections.SelectedItem IsNot Nothing Then
            Me.CheckBoxMasterConnection.Enabled = Me.CheckBoxEnabled.Checked And Me.ListBoxAvailableConnections.Items.Count > 1
            Me.NumericUpDownStepSize.Enabled = Me.CheckBoxEnabled.Checked
            Me.NumericUpDownStepTime.Enabled = Me.CheckBoxEnabled.Checked
            Me.CheckBoxGroupingEnabled.Enabled = Me.CheckBoxEnabled.Checked
            Me.ComboBoxGroupOnColumn.Enabled = Me.CheckBoxGroupingEnabled.Checked
        End If
    End Sub

    Private Sub ListBoxAvailableConnections_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBoxAvailableConnections.SelectedIndexChanged
        'Copy from list to UI
        CopyDataFromListToUI()

        'Update GUI
        SetControls()
    End Sub

    ''' <summary>
    ''' Loads the selected entry into the controls. Setting Checked or Value raises their change
    ''' handlers, which write the same values back; _copying stops the master handler from clearing
    ''' other entries meanwhile. A saved ScrollStep or ScrollTime outside a NumericUpDown's
    ''' Minimum/Maximum makes the Value assignment throw.
    ''' </summary>
    Private Sub CopyDataFromListToUI()
        If _loaded Then
            _copying = True
            If Me.ListBoxAvailableConnections.SelectedItem IsNot Nothing Then
                'Find current dp
                Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)

                'Copy data from list to UI
                Me.CheckBoxEnabled.Checked = dr.ScrollEnabled
                ' With _copying set, the master handler only stores this value and refreshes the
                ' controls.
                Me.CheckBoxMasterConnection.Checked = dr.MasterScroll
                Me.NumericUpDownStepSize.Value = dr.ScrollStep
                Me.NumericUpDownStepTime.Value = dr.ScrollTime
                Me.CheckBoxGroupingEnabled.Checked = dr.GroupBy
                ' The column list is rebuilt from the matching DataConnection's Columns each time
                ' the selection changes.
                Dim items As ComboBox.ObjectCollection = Me.ComboBoxGroupOnColumn.Items
                items.Clear()
                If Me._DataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex).Columns IsNot Nothing Then
                    For Each col As String In Me._DataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex).Columns
                        items.Add(col)
                    Next
                End If
                ' The saved grouping column is reselected only if it is still among that
                ' connection's columns.
                If Not dr.GroupByColumn Is Nothing Then
                    If Me.ComboBoxGroupOnColumn.Items.Contains(dr.GroupByColumn) Then
                        Me.ComboBoxGroupOnColumn.SelectedItem = dr.GroupByColumn
                    End If
                End If
            End If
            _copying = False
        End If
    End Sub

    ''' <summary>
    ''' Handles Click rather than CheckedChanged, so it runs on user clicks and not when
    ''' CopyDataFromListToUI sets Checked.
    ''' </summary>
    Private Sub CheckBoxEnabled_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEnabled.Click
        If _loaded Then
            ' Set to False if any entry, checked before the current one is updated, already has
            ' scrolling enabled.
            Dim NoOtherMasters As Boolean = True
            SetControls()
            If CheckBoxEnabled.Checked Then
                For Each d In _SlideDataConnections
                    If d.ScrollEnabled Then
                        NoOtherMasters = False
                        Exit For
                    End If
                Next
            End If
            ' Example: enabling A when no entry scrolls makes A master; enabling B afterwards
            ' finds A enabled and leaves B's master box unchanged.
            _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex).ScrollEnabled = CheckBoxEnabled.Checked
            If CheckBoxEnabled.Checked And NoOtherMasters Then
                ' Setting Checked raises CheckedChanged, which stores MasterScroll and clears it
                ' on the other entries.
                CheckBoxMasterConnection.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the master flag for the selected entry. On a user change while scrolling is enabled,
    ''' every other entry, compared by ID, has MasterScroll cleared, so at most one stays master.
    ''' </summary>
    Private Sub CheckBoxMasterConnection_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxMasterConnection.CheckedChanged
        If _loaded Then
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
            dr.MasterScroll = CheckBoxMasterConnection.Checked
            If Not _copying Then
                If CheckBoxEnabled.Checked Then
                    For Each d In _SlideDataConnections
                        If Not d.ID = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex).ID Then
                            d.MasterScroll = False
                        End If
                    Next
                End If
            End If
            SetControls()
        End If
    End Sub

    ''' <summary>
    ''' Also runs when CopyDataFromListToUI sets Value, writing back the value just read.
    ''' </summary>
    Private Sub NumericUpDownStepSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownStepSize.ValueChanged
        If _loaded Then
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
            dr.ScrollStep = NumericUpDownStepSize.Value
        End If
    End Sub

    Private Sub NumericUpDownStepTime_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownStepTime.ValueChanged
        If _loaded Then
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
            dr.ScrollTime = NumericUpDownStepTime.Value
        End If
    End Sub

    ''' <summary>
    ''' Opens a second dialog for the page-advance settings of the selected connection; with nothing
    ''' selected it is created and disposed without being shown.
    ''' </summary>
    Private Sub ButtonSnapshot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSnapshot.Click
        Dim f = New SlideScrollingSnapshot
        If Me.ListBoxAvailableConnections.SelectedItem IsNot Nothing Then
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)

            f.CheckBoxAdvanceSlideOnMouseClick.Checked = dr.AdvanceSlideOnMouseClick
            f.CheckBoxAdvanceSlideAfter.Checked = dr.AdvanceSlideAfter
            f.NumericUpDownScrollOverPages.Value = dr.ScrollOverPages
            ' Counts the slides from this one to the end, inclusive. Example: 10 slides with this
            ' as slide 4 gives 10 - 4 + 1 = 7.
            f.NumericUpDownScrollOverPages.Maximum = Globals.DataPoint.Application.ActivePresentation.Slides.Count - _Slide.SlideIndex + 1

            ' Advance options are editable only when scrolling is on and this connection is master
            ' or the only one listed.
            f.CheckBoxAdvanceSlideOnMouseClick.Enabled = Me.CheckBoxEnabled.Checked And (Me.CheckBoxMasterConnection.Checked Or Me.ListBoxAvailableConnections.Items.Count = 1)
            f.CheckBoxAdvanceSlideAfter.Enabled = Me.CheckBoxEnabled.Checked And (Me.CheckBoxMasterConnection.Checked Or Me.ListBoxAvailableConnections.Items.Count = 1)
            ' Spanning pages needs scrolling on, this connection as master, and more than one
            ' slide.
            f.NumericUpDownScrollOverPages.Enabled = Me.CheckBoxEnabled.Checked And Me.CheckBoxMasterConnection.Checked And Globals.DataPoint.Application.ActivePresentation.Slides.Count > 1
            ' Only OK writes back; Cancel leaves the entry unchanged.
            If f.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                'Update dr 
                With _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
                    .ScrollOverPages = f.NumericUpDownScrollOverPages.Value
                    .AdvanceSlideAfter = f.CheckBoxAdvanceSlideAfter.Checked
                    .AdvanceSlideOnMouseClick = f.CheckBoxAdvanceSlideOnMouseClick.Checked
                End With
            End If
        End If
        f.Dispose()
    End Sub

    ''' <summary>
    ''' SetControls runs first so the column combo's enabled state follows the box at once.
    ''' </summary>
    Private Sub CheckBoxGroupingEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxGroupingEnabled.CheckedChanged
        If _loaded Then
            SetControls()
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
            dr.GroupBy = CheckBoxGroupingEnabled.Checked
        End If
    End Sub

    ''' <summary>
    ''' Widens the drop-down to fit the longest column name, adding the scrollbar width when there
    ''' are more items than MaxDropDownItems; it never shrinks below the current DropDownWidth.
    ''' Example: width 100, longest name 130 pixels, scrollbar 17 gives 147.
    ''' </summary>
    Private Sub ComboBoxGroupOnColumn_DropDown(sender As Object, e As EventArgs) Handles ComboBoxGroupOnColumn.DropDown
        Dim senderComboBox = DirectCast(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g = senderComboBox.CreateGraphics()
        Dim font = senderComboBox.Font
        Dim vertScrollBarWidth = If((senderComboBox.Items.Count > senderComboBox.MaxDropDownItems), System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        For Each s As String In CType(sender, ComboBox).Items
            ' MeasureString returns a Single, which is converted to Integer here.
            Dim newWidth As Integer = g.MeasureString(s, font).Width + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    ''' <summary>
    ''' SelectedItem is stored as the grouping column and is Nothing when no item is selected.
    ''' </summary>
    Private Sub ComboBoxGroupOnColumn_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxGroupOnColumn.SelectedIndexChanged
        If _loaded Then
            SetControls()
            Dim dr As SlideDataConnection = _SlideDataConnections.Item(Me.ListBoxAvailableConnections.SelectedIndex)
            dr.GroupByColumn = ComboBoxGroupOnColumn.SelectedItem
        End If
    End Sub

    ''' <summary>
    ''' Any exception raised in the tip or layout code is caught and ignored, so the dialog still
    ''' opens.
    ''' </summary>
    Private Sub SlideScrolling_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            Me.Icon = My.Resources.ProductIcon
            ' The tip shows only if the product capability, the saved setting and the per-instance
            ' flag all allow it.
            If _ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipSlideScrolling AndAlso Instance_ShowTipSlideScrolling Then
                ' Cleared before showing, so the tip does not appear again while this flag stays
                ' False.
                Instance_ShowTipSlideScrolling = False
                Dim f As New FormTip
                f.Tip = "Use data scrolling when you want to handle more information than can be displayed on this slide. " & vbCrLf & vbCrLf & "When your database is returning 8 data rows and you can only display 3 data rows on this slide, then just activate data scrolling and DataPoint will display your data in 3 steps, as different virtual pages. " & vbCrLf & vbCrLf & "When the last data row of the master scrolling connection was displayed then the slide show will jump to the next slide. " & vbCrLf
                If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    If f.DoNotShowAnymore Then
                        ' Only OK together with the tip's do-not-show option persists the choice
                        ' to settings.
                        My.Settings.ShowTipSlideScrolling = False
                        My.Settings.Save()
                    End If
                End If
                f.Dispose()
            End If

            Dim lbox As ListBox = Me.ListBoxAvailableConnections
            Dim cb As Button = Me.ButtonSnapshot
            ' If the list box overlaps the snapshot button it is shrunk to end 20 pixels above it.
            ' Example: Top 10, Height 200, button Top 180 gives Height 180 - 20 - 10 = 150.
            If lbox.Top + lbox.Height > cb.Top Then
                lbox.Height = cb.Top - 20 - lbox.Top
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub SlideScrolling_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    End Sub
End Class
