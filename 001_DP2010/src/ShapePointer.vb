' Dialog for choosing a data connection, the two columns that give a pointer shape's X and Y slide
' position, optional columns for rotation, caption, font color and fill color, a 1-based row
' number and X/Y scale values. Callers set the public properties before showing the form. Most
' setters only fill backing fields, which ShapePointer_Shown reads once to fill the connection
' list and preselect items, while the getters read the live controls. Choosing a connection
' refetches that connection's table from the DataServer and rebuilds every column list, trying to
' keep earlier choices. Most control changes call ShowPreviewData, which shows the chosen row's
' values once the form has been shown.
Imports Microsoft.Office.Interop.PowerPoint

Public Class ShapePointer
    ''' <summary>
    ''' Set by Loaded after Bind and SetControls have run.
    ''' </summary>
    Dim _loaded As Boolean = False
    ''' <summary>
    ''' ShowPreviewData returns without doing any work while this is False, so control events raised
    ''' before the form is shown fetch no data.
    ''' </summary>
    Dim _shown As Boolean = False

    ''' <summary>
    ''' Run before the form is shown: Bind takes the scale defaults and ranges from the active
    ''' presentation, then SetControls runs.
    ''' </summary>
    Public Sub Loaded()

        Bind()
        SetControls()

        _loaded = True

    End Sub

    ''' <summary>
    ''' OK and Cancel only set DialogResult and close; the chosen values are exposed through the
    ''' property getters, which query the controls directly.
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
    ''' Server used to fetch a connection's table when the connection selection changes; both this
    ''' and DataServerName must be set, or the column lists keep only their placeholder items.
    ''' </summary>
    Public Property DataServer As DataServer.Server
        Get
            Return _dataserver
        End Get
        Set(ByVal value As DataServer.Server)
            _dataserver = value
        End Set
    End Property
    Dim _dataserver As DataServer.Server

    Public Property DataServerName As String
        Get
            Return _dataservername
        End Get
        Set(ByVal value As String)
            _dataservername = value
        End Set
    End Property
    Dim _dataservername As String

    ''' <summary>
    ''' Must be set before the form is shown: Shown adds one connection-list item per entry in list
    ''' order, so a combo index maps straight to the same index here, as DataConnectionID and
    ''' ShowPreviewData rely on.
    ''' </summary>
    Public Property DataConnections As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property
    Dim _DataConnections As List(Of DataServer.DataConnection)

    ''' <summary>
    ''' The getter returns the ID of the connection at the selected combo index; with no selection
    ''' it returns Nothing, which a Double reads as 0. The setter only stores a preferred ID that
    ''' Shown looks for and does not change the selection.
    ''' </summary>
    Public Property DataConnectionID As Double
        Get
            If Me.ComboBoxConnections.SelectedItem IsNot Nothing Then
                Return _DataConnections(Me.ComboBoxConnections.SelectedIndex).ID
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
    End Property
    ''' <summary>
    ''' -1 means no preferred connection, so Shown selects the first one.
    ''' </summary>
    Dim _ConnectionID As Double = -1

    ''' <summary>
    ''' Like the other column properties, the setter feeds only the preselection in Shown, while the
    ''' getter returns the live selection, or Nothing when none is selected.
    ''' </summary>
    Public Property ColumnX As String
        Get
            If Me.ComboBoxColumnsX.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return Me.ComboBoxColumnsX.SelectedItem.ToString
            End If
        End Get
        Set(ByVal value As String)
            _ColumnX = value
        End Set
    End Property
    Dim _ColumnX As String

    Public Property ColumnY As String
        Get
            If Me.ComboBoxColumnsY.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return Me.ComboBoxColumnsY.SelectedItem.ToString
            End If
        End Get
        Set(ByVal value As String)
            _ColumnY = value
        End Set
    End Property
    Dim _ColumnY As String

    ''' <summary>
    ''' Index 0 of the caption list is the "Do not change" placeholder, so choosing it, like having
    ''' no selection, yields Nothing; Rotation, FontColor and FillColor follow the same rule.
    ''' </summary>
    Public Property Caption As String
        Get
            If Me.ComboBoxCaption.SelectedItem Is Nothing Then
                Return Nothing
            Else
                If Me.ComboBoxCaption.SelectedIndex > 0 Then
                    Return Me.ComboBoxCaption.SelectedItem.ToString
                Else
                    Return Nothing
                End If
            End If
        End Get
        Set(ByVal value As String)
            _caption = value
        End Set
    End Property
    Dim _caption As String

    ''' <summary>
    ''' Enables or disables the caption and font-color lists together, so font color is usable only
    ''' when a caption can be set.
    ''' </summary>
    WriteOnly Property CanSetCaption As Boolean
        Set(value As Boolean)
            Me.ComboBoxCaption.Enabled = value
            Me.ComboBoxFontColor.Enabled = Me.ComboBoxCaption.Enabled
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores values outside the up-down's Minimum..Maximum instead of throwing; the
    ''' row is 1-based, as ShowPreviewData subtracts 1 to index the table.
    ''' </summary>
    Public Property RowNumber As Double
        Get
            Return Me.NumericUpDownRowNumber.Value
        End Get
        Set(ByVal value As Double)
            If Me.NumericUpDownRowNumber.Minimum <= value And value <= Me.NumericUpDownRowNumber.Maximum Then
                Me.NumericUpDownRowNumber.Value = value
            End If
        End Set
    End Property

    Public Property Rotation As String
        Get
            If Me.ComboBoxRotation.SelectedItem Is Nothing Then
                Return Nothing
            Else
                If ComboBoxRotation.SelectedIndex > 0 Then
                    Return Me.ComboBoxRotation.SelectedItem.ToString
                Else
                    Return Nothing
                End If
            End If
        End Get
        Set(ByVal value As String)
            _rotation = value
        End Set
    End Property
    Dim _rotation As String

    Public Property FontColor As String
        Get
            If Me.ComboBoxFontColor.SelectedItem Is Nothing Then
                Return Nothing
            Else
                If ComboBoxFontColor.SelectedIndex > 0 Then
                    Return Me.ComboBoxFontColor.SelectedItem.ToString
                Else
                    Return Nothing
                End If
            End If
        End Get
        Set(ByVal value As String)
            _fontcolor = value
        End Set
    End Property
    Dim _fontcolor As String

    Public Property FillColor As String
        Get
            If Me.ComboBoxFillColor.SelectedItem Is Nothing Then
                Return Nothing
            Else
                If ComboBoxFillColor.SelectedIndex > 0 Then
                    Return Me.ComboBoxFillColor.SelectedItem.ToString
                Else
                    Return Nothing
                End If
            End If
        End Get
        Set(ByVal value As String)
            _fillcolor = value
        End Set
    End Property
    Dim _fillcolor As String

    ''' <summary>
    ''' Out-of-range values are ignored; with the range Bind sets, that means anything below 1 or
    ''' above 65,535,000.
    ''' </summary>
    Public Property ScaleX As Double
        Get
            Return Me.NumericUpDownScaleX.Value
        End Get
        Set(ByVal value As Double)
            If Me.NumericUpDownScaleX.Minimum <= value And value <= Me.NumericUpDownScaleX.Maximum Then
                Me.NumericUpDownScaleX.Value = value
            End If
        End Set
    End Property

    Public Property ScaleY As Double
        Get
            Return Me.NumericUpDownScaleY.Value
        End Get
        Set(ByVal value As Double)
            If Me.NumericUpDownScaleY.Minimum <= value And value <= Me.NumericUpDownScaleY.Maximum Then
                Me.NumericUpDownScaleY.Value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the active PowerPoint presentation, so one must be open when Loaded runs.
    ''' </summary>
    Private Sub Bind()

        Dim pres As PowerPoint.Presentation = Globals.DataPoint.Application.ActivePresentation

        ' Comparing a Decimal to Nothing tests for 0, so an unset scale defaults to the slide
        ' width (and below, the height), covering the full slide.
        If Me.NumericUpDownScaleX.Value = Nothing Then
            Me.NumericUpDownScaleX.Value = pres.PageSetup.SlideWidth
        End If
        Me.NumericUpDownScaleX.Minimum = 1
        ' UInt16.MaxValue * 1000 = 65,535 * 1000 = 65,535,000.
        Me.NumericUpDownScaleX.Maximum = UInt16.MaxValue * 1000

        If Me.NumericUpDownScaleY.Value = Nothing Then
            Me.NumericUpDownScaleY.Value = pres.PageSetup.SlideHeight
        End If
        Me.NumericUpDownScaleY.Minimum = 1
        Me.NumericUpDownScaleY.Maximum = UInt16.MaxValue * 1000

    End Sub

    Private Sub SetControls()

    End Sub

    ''' <summary>
    ''' Widens the drop-down so the longest item fits. It starts from the current DropDownWidth, so
    ''' it only grows, and it adds the vertical scroll bar width when there are more items than
    ''' MaxDropDownItems. E.g. width 120, widest item measuring 180 pixels, 12 items with
    ''' MaxDropDownItems 8 and a 17-pixel scroll bar gives 197. The other DropDown handlers repeat
    ''' this for their own lists.
    ''' </summary>
    Private Sub ComboBoxConnections_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxConnections.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub

    ''' <summary>
    ''' Rebuilds every column list from the newly selected connection's table.
    ''' </summary>
    Private Sub ComboBoxConnections_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxConnections.SelectedIndexChanged

        Try
            ' Current selections are captured first because Clear wipes them. After refilling,
            ' each list reselects its old item if that column name still exists, picks index 0 if
            ' it had no selection, and otherwise stays unselected.
            Dim selectedColumnNameX As Object = Me.ComboBoxColumnsX.SelectedItem
            Dim selectedColumnNameY As Object = Me.ComboBoxColumnsY.SelectedItem
            Dim selectedRotation As Object = Me.ComboBoxRotation.SelectedItem
            Dim selectedFontColor As Object = Me.ComboBoxFontColor.SelectedItem
            Dim selectedFillColor As Object = Me.ComboBoxFillColor.SelectedItem
            Dim selectedCaption As Object = Me.ComboBoxCaption.SelectedItem

            ' The Finally block restores the cursor on every path.
            Me.Cursor = Cursors.WaitCursor

            Me.ComboBoxColumnsX.Items.Clear()
            Me.ComboBoxColumnsX.Refresh()

            Me.ComboBoxColumnsY.Items.Clear()
            Me.ComboBoxColumnsY.Refresh()

            Me.ComboBoxRotation.Items.Clear()
            Me.ComboBoxRotation.Refresh()

            Me.ComboBoxCaption.Items.Clear()
            Me.ComboBoxCaption.Refresh()

            Me.ComboBoxFontColor.Items.Clear()
            Me.ComboBoxFontColor.Refresh()

            Me.ComboBoxFillColor.Items.Clear()
            Me.ComboBoxFillColor.Refresh()

            ' These four lists start with a "Do not change" placeholder at index 0, so their
            ' column entries sit one place later than in the X and Y lists; the property getters
            ' treat index 0 as no choice.
            Me.ComboBoxRotation.Items.Add("Do not change")
            Me.ComboBoxCaption.Items.Add("Do not change")
            Me.ComboBoxFontColor.Items.Add("Do not change")
            Me.ComboBoxFillColor.Items.Add("Do not change")

            ' Without a server and server name the lists keep only the placeholders, and the
            ' preview is not refreshed here.
            If Not _dataserver Is Nothing AndAlso Not _dataservername Is Nothing Then

                ' Fetches the table for the selected connection's ID; only its column names are
                ' used, one entry per column in each of the six lists.
                Dim table = _dataserver.GetData(_dataservername, _DataConnections(Me.ComboBoxConnections.SelectedIndex).ID)

                For Each col As DataColumn In table.Columns
                    Me.ComboBoxColumnsX.Items.Add(col.ColumnName)
                    Me.ComboBoxColumnsY.Items.Add(col.ColumnName)
                    Me.ComboBoxRotation.Items.Add(col.ColumnName)
                    Me.ComboBoxFontColor.Items.Add(col.ColumnName)
                    Me.ComboBoxFillColor.Items.Add(col.ColumnName)
                    Me.ComboBoxCaption.Items.Add(col.ColumnName)
                Next

                ' Changing a selection here fires the SelectedIndexChanged handlers that call
                ' ShowPreviewData; the explicit call afterwards covers the case where no selection
                ' changed.
                If Me.ComboBoxColumnsX.Items.Count > 0 Then
                    If selectedColumnNameX Is Nothing Then
                        Me.ComboBoxColumnsX.SelectedIndex = 0
                    Else
                        If Me.ComboBoxColumnsX.Items.Contains(selectedColumnNameX) Then
                            Me.ComboBoxColumnsX.SelectedItem = selectedColumnNameX
                        End If
                    End If
                End If

                If Me.ComboBoxColumnsY.Items.Count > 0 Then
                    If selectedColumnNameY Is Nothing Then
                        Me.ComboBoxColumnsY.SelectedIndex = 0
                    Else
                        If Me.ComboBoxColumnsY.Items.Contains(selectedColumnNameY) Then
                            Me.ComboBoxColumnsY.SelectedItem = selectedColumnNameY
                        End If
                    End If
                End If

                If Me.ComboBoxRotation.Items.Count > 0 Then
                    If selectedRotation Is Nothing Then
                        Me.ComboBoxRotation.SelectedIndex = 0
                    Else
                        If Me.ComboBoxRotation.Items.Contains(selectedRotation) Then
                            Me.ComboBoxRotation.SelectedItem = selectedRotation
                        End If
                    End If
                End If

                If Me.ComboBoxFontColor.Items.Count > 0 Then
                    If selectedFontColor Is Nothing Then
                        Me.ComboBoxFontColor.SelectedIndex = 0
                    Else
                        If Me.ComboBoxFontColor.Items.Contains(selectedFontColor) Then
                            Me.ComboBoxFontColor.SelectedItem = selectedFontColor
                        End If
                    End If
                End If

                If Me.ComboBoxFillColor.Items.Count > 0 Then
                    If selectedFillColor Is Nothing Then
                        Me.ComboBoxFillColor.SelectedIndex = 0
                    Else
                        If Me.ComboBoxFillColor.Items.Contains(selectedFillColor) Then
                            Me.ComboBoxFillColor.SelectedItem = selectedFillColor
                        End If
                    End If
                End If

                If Me.ComboBoxCaption.Items.Count > 0 Then
                    If selectedCaption Is Nothing Then
                        Me.ComboBoxCaption.SelectedIndex = 0
                    Else
                        If Me.ComboBoxCaption.Items.Contains(selectedCaption) Then
                            Me.ComboBoxCaption.SelectedItem = selectedCaption
                        End If
                    End If
                End If

                ShowPreviewData()
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox("Failed to get a list of columns: " & ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub ComboBoxColumnsX_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxColumnsX.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub

    Private Sub ComboBoxColumnsY_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxColumnsY.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub
    Private Sub ComboBoxRotation_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxRotation.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub
    Private Sub ComboBoxFontColor_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxFontColor.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub
    Private Sub ComboBoxFillColor_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxFillColor.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub
    Private Sub ComboBoxCaption_DropDown(sender As Object, e As System.EventArgs) Handles ComboBoxCaption.DropDown

        Dim senderComboBox = CType(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g1 = senderComboBox.CreateGraphics
        Dim font = senderComboBox.Font
        Dim scrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
        Dim newWidth As Integer
        For Each s As String In CType(sender, System.Windows.Forms.ComboBox).Items
            newWidth = CInt(g1.MeasureString(s, font).Width) + scrollBarWidth
            If width < newWidth Then width = newWidth
        Next
        senderComboBox.DropDownWidth = width
        g1.Dispose()

    End Sub

    Private Sub ComboBoxColumnsX_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxColumnsX.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub ComboBoxColumnsY_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxColumnsY.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub ComboBoxCaption_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxCaption.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub ComboBoxFontColor_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxFontColor.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub ComboBoxFillColor_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBoxFillColor.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub NumericUpDownRowNumber_ValueChanged(sender As Object, e As System.EventArgs) Handles NumericUpDownRowNumber.ValueChanged
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' Despite its name, this handler is wired to the X scale control; it and the Y handler refresh
    ''' the preview although ShowPreviewData does not read the scale values.
    ''' </summary>
    Private Sub NumericUpDownMinimum_ValueChanged(sender As Object, e As System.EventArgs) Handles NumericUpDownScaleX.ValueChanged
        ShowPreviewData()
    End Sub

    Private Sub NumericUpDownMaximum_ValueChanged(sender As Object, e As System.EventArgs) Handles NumericUpDownScaleY.ValueChanged
        ShowPreviewData()
    End Sub

    ''' <summary>
    ''' Shows the tip dialog only when the product allows form tips, the saved setting still wants
    ''' the tip and the instance flag is still True. The flag is cleared before showing, so later
    ''' loads skip the tip while it stays False. The setting is turned off and saved only when the
    ''' user confirms with OK and ticks DoNotShowAnymore.
    ''' </summary>
    Private Sub ShapePointer_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Me.Icon = My.Resources.ProductIcon

        If _ProductCapabilities_ShowFormTips AndAlso (My.Settings.ShowTipShapePointer And Instance_ShowTipShapePointer) Then
            Instance_ShowTipShapePointer = False
            Dim tip As New FormTip
            tip.Tip = "A pointer is a shape on your slide that corresponds to a given point on your image, map or floor plan. You set its position by specifying the X and Y coordinate on your slide. " + vbNewLine
            If tip.ShowDialog(Me) = Windows.Forms.DialogResult.OK AndAlso tip.DoNotShowAnymore Then
                My.Settings.ShowTipShapePointer = False
                My.Settings.Save()
            End If
            tip.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Does the first real population of the form. _shown is set before anything is selected, so
    ''' the selection events below already produce a preview. Selecting a connection fires
    ''' ComboBoxConnections_SelectedIndexChanged, which fills the column lists, so it must happen
    ''' before the column preselection that follows.
    ''' </summary>
    Private Sub ShapePointer_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown

        Try

            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
            Me.UseWaitCursor = True

            _shown = True

            ' Repaints the form before the slower work of filling the lists.
            Me.Refresh()

            For Each connection As DataServer.DataConnection In _DataConnections
                ComboBoxConnections.Items.Add(connection.DisplayName)
            Next

            If Me.ComboBoxConnections.Items.Count > 0 Then
                ' If no connection has the preferred ID, nothing is selected, the column lists
                ' stay empty and the blocks below are skipped.
                If _ConnectionID = -1 Then
                    Me.ComboBoxConnections.SelectedIndex = 0
                Else
                    For i As Integer = 0 To Me._DataConnections.Count - 1
                        If Me._DataConnections(i).ID = _ConnectionID Then
                            Me.ComboBoxConnections.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Preselects from the values the caller set. A stored name not found in the list
            ' leaves whatever the connection handler chose. E.g. a _ColumnX of "Lon" present in
            ' the table selects it, while Nothing selects index 0, the first column.
            If Me.ComboBoxColumnsX.Items.Count > 0 Then
                If _ColumnX Is Nothing Then
                    Me.ComboBoxColumnsX.SelectedIndex = 0
                Else
                    If Me.ComboBoxColumnsX.Items.Contains(_ColumnX) Then
                        Me.ComboBoxColumnsX.SelectedItem = _ColumnX
                    End If
                End If
            End If

            If Me.ComboBoxColumnsY.Items.Count > 0 Then
                If _ColumnY Is Nothing Then
                    Me.ComboBoxColumnsY.SelectedIndex = 0
                Else
                    If Me.ComboBoxColumnsY.Items.Contains(_ColumnY) Then
                        Me.ComboBoxColumnsY.SelectedItem = _ColumnY
                    End If
                End If
            End If

            If Me.ComboBoxRotation.Items.Count > 0 Then
                If _rotation Is Nothing Then
                    Me.ComboBoxRotation.SelectedIndex = 0
                Else
                    If Me.ComboBoxRotation.Items.Contains(_rotation) Then
                        Me.ComboBoxRotation.SelectedItem = _rotation
                    End If
                End If
            End If

            If Me.ComboBoxFontColor.Items.Count > 0 Then
                If _fontcolor Is Nothing Then
                    Me.ComboBoxFontColor.SelectedIndex = 0
                Else
                    If Me.ComboBoxFontColor.Items.Contains(_fontcolor) Then
                        Me.ComboBoxFontColor.SelectedItem = _fontcolor
                    End If
                End If
            End If

            If Me.ComboBoxFillColor.Items.Count > 0 Then
                If _fillcolor Is Nothing Then
                    Me.ComboBoxFillColor.SelectedIndex = 0
                Else
                    If Me.ComboBoxFillColor.Items.Contains(_fillcolor) Then
                        Me.ComboBoxFillColor.SelectedItem = _fillcolor
                    End If
                End If
            End If

            ' For caption, index 0 is the "Do not change" placeholder, so a Nothing _caption
            ' selects no caption column.
            If Me.ComboBoxCaption.Items.Count > 0 Then
                If _caption Is Nothing Then
                    Me.ComboBoxCaption.SelectedIndex = 0
                Else
                    If _caption IsNot Nothing AndAlso Me.ComboBoxCaption.Items.Contains(_caption) Then
                        Me.ComboBoxCaption.SelectedItem = _caption
                    End If
                End If
            End If

            ' Ensures a preview even when no selection above changed.
            ShowPreviewData()

            ' Controls are enabled only after population succeeds; on an exception they keep
            ' whatever state they had.
            Me.ComboBoxConnections.Enabled = True
            Me.ComboBoxColumnsX.Enabled = True
            Me.ComboBoxColumnsY.Enabled = True
            Me.ComboBoxRotation.Enabled = True
            Me.ComboBoxFontColor.Enabled = True
            Me.ComboBoxFillColor.Enabled = True
            Me.ComboBoxCaption.Enabled = True
            Me.NumericUpDownRowNumber.Enabled = True

            SetControls()

            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False

        Catch ex As Exception
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the selected row's X and Y cell values as "x,y" in LabelPreview, or the caption cell
    ''' alone when a caption column is chosen. It needs a selected connection, X and Y column and a
    ''' row of at least 1; a row past the table's last row gives an empty preview. E.g. row 3 with X
    ''' column Lon = 12.5 and Y column Lat = 41.9 shows "12.5,41.9".
    ''' </summary>
    Private Sub ShowPreviewData()
        Try
            If _shown Then
                Dim previewText = ""
                Dim table As DataTable = Nothing
                System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
                Me.UseWaitCursor = True
                If Me.ComboBoxConnections.SelectedItem IsNot Nothing And Me.ComboBoxColumnsX.SelectedItem IsNot Nothing And Me.ComboBoxColumnsY.SelectedItem IsNot Nothing And Me.NumericUpDownRowNumber.Value > 0 Then
                    ' Fetches the table through the DataConnection itself, not through
                    ' DataServer.GetData as the connection handler does, and does so on every
                    ' call.
                    table = _DataConnections(Me.ComboBoxConnections.SelectedIndex).GetData()
                    If Me.NumericUpDownRowNumber.Value <= table.Rows.Count Then
                        ' Row numbers are 1-based, hence the -1; appending "" turns each cell
                        ' value into text.
                        previewText = table.Rows(NumericUpDownRowNumber.Value - 1).Item(ComboBoxColumnsX.SelectedItem.ToString) & ""
                        previewText = previewText & "," & table.Rows(NumericUpDownRowNumber.Value - 1).Item(ComboBoxColumnsY.SelectedItem.ToString) & ""
                        If ComboBoxCaption.SelectedIndex > 0 AndAlso Me.ComboBoxCaption.SelectedItem IsNot Nothing Then
                            ' Replaces the coordinate text rather than appending to it.
                            previewText = table.Rows(NumericUpDownRowNumber.Value - 1).Item(ComboBoxCaption.SelectedItem.ToString) & ""
                        End If
                    End If
                End If
                System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
                Me.UseWaitCursor = False
                Me.LabelPreview.Text = previewText
            End If

        Catch ex As Exception
            ' Errors, such as a column missing from the fetched table, only restore the cursor;
            ' the label keeps its previous text.
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Reruns SetControls and refreshes the preview.
    ''' </summary>
    Private Sub TextBoxMultiplier_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        SetControls()
        ShowPreviewData()
    End Sub

End Class
