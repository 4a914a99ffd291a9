' Lets the user link a PowerPoint shape to one cell of a data connection and choose whether that
' cell's value drives the shape's rotation, height or width, each mode having its own value and
' size ranges. The caller sets Shape, DataServer, DataServerName, DataConnections and, if wanted,
' DataConnectionID and Column before showing the dialog, then reads the public properties back
' after OK. Most of those properties read and write the form's controls directly instead of
' fields. When the form is shown, the connection list is filled and the requested connection and
' column are reselected; choosing a connection reloads its column names from the data server. Any
' change to connection, column, row or mode refreshes a preview label with the chosen cell, and
' the _shown flag keeps that preview from running until the form is on screen.
Imports System.ComponentModel
Imports DP2010.Design.Meter

Public Class ShapeMeter

    Dim _loaded As Boolean = False

    ''' <summary>
    ''' Meant to be called by the owner after the properties are set: Bind runs first, then
    ''' SetControls shows the group box matching the checked radio button, and only then is _loaded
    ''' set.
    ''' </summary>
    Public Sub Loaded()

        Me.Bind()
        Me.SetControls()
        _loaded = True

    End Sub

    ''' <summary>
    ''' Shape whose current Width, Height or Rotation the Set buttons copy into the size and
    ''' rotation fields.
    ''' </summary>
    Private _shape As Microsoft.Office.Interop.PowerPoint.Shape

    Public Property Shape As Microsoft.Office.Interop.PowerPoint.Shape
        Get
            Return _shape
        End Get
        Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Shape)
            _shape = value
        End Set
    End Property

    ''' <summary>
    ''' Setting DialogResult before Close makes ShowDialog return OK to the caller, which then reads
    ''' the properties from the still-existing form.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Read only in ComboBoxConnections_SelectedIndexChanged; it and DataServerName must both be
    ''' non-Nothing, otherwise the column list is cleared and left empty.
    ''' </summary>
    Private _dataserver As DP2010.DataServer.Server
    Public Property DataServer As DP2010.DataServer.Server
        Get
            Return _dataserver
        End Get
        Set(ByVal value As DP2010.DataServer.Server)
            _dataserver = value
        End Set
    End Property

    Private _dataservername As String
    Public Property DataServerName As String
        Get
            Return _dataservername
        End Get
        Set(ByVal value As String)
            _dataservername = value
        End Set
    End Property

    ''' <summary>
    ''' The order of this list must match ComboBoxConnections, because the combo box's SelectedIndex
    ''' is used directly as an index into it; ShapeMeter_Shown adds the DisplayName of each entry in
    ''' list order.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    Public Property DataConnections As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' Getter and setter use different sources: get maps the live combo selection to that
    ''' connection's ID, or 0 when nothing is selected, while set only stores a wanted ID for
    ''' ShapeMeter_Shown to preselect. Example: set 7 before showing with connection IDs [3, 7],
    ''' Shown selects index 1 and the getter then returns 7.
    ''' </summary>
    Public Property DataConnectionID As Double
        Get
            Dim _ConnectionID As Double
            If Me.ComboBoxConnections.SelectedItem IsNot Nothing Then
                _ConnectionID = _DataConnections.Item(Me.ComboBoxConnections.SelectedIndex).ID
            Else
                _ConnectionID = 0
            End If
            Return _ConnectionID
        End Get
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
    End Property
    ''' <summary>
    ''' -1 means no connection was requested, so ShapeMeter_Shown selects the first one instead.
    ''' </summary>
    Dim _ConnectionID As Double = -1


    ''' <summary>
    ''' Same split as DataConnectionID: set stores _Column for ShapeMeter_Shown to reselect if that
    ''' name exists, get returns the selected column name or Nothing.
    ''' </summary>
    Public Property Column As String
        Get
            If Me.ComboBoxColumns.SelectedItem Is Nothing Then Return Nothing
            Return Me.ComboBoxColumns.SelectedItem.ToString
        End Get
        Set(ByVal value As String)
            _Column = value
        End Set
    End Property
    Dim _Column As String

    ''' <summary>
    ''' The row number is 1-based: ShowPreviewData reads Rows(value - 1) and shows nothing when it
    ''' is 0. The setter silently ignores values outside the control's Minimum..Maximum instead of
    ''' clamping, so the control keeps its old value; for example with Maximum 100, setting 250
    ''' changes nothing.
    ''' </summary>
    Public Property RowNumber As Double
        Get
            Return CType(Me.NumericUpDownRowNumber.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownRowNumber
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property MinimumValue As Double
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property MaximumValue As Double
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property Multiplier As Double
        Get

        End Get
        Set(ByVal value As Double)

        End Set
    End Property

    Public Property SetCaption As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to Rotation when no radio button is checked. Checking a button in the
    ''' setter raises its CheckedChanged handler, so setting this also runs SetControls and
    ''' ShowPreviewData.
    ''' </summary>
    Public Property SetProperty As Design.Meter.enumMeterSetProperty
        Get
            If Me.RadioButtonRotation.Checked = True Then Return enumMeterSetProperty.Rotation
            If Me.RadioButtonHeight.Checked = True Then Return enumMeterSetProperty.Height
            If Me.RadioButtonWidth.Checked = True Then Return enumMeterSetProperty.Width
            Return enumMeterSetProperty.Rotation
        End Get
        Set(ByVal value As Design.Meter.enumMeterSetProperty)
            Select Case value
                Case enumMeterSetProperty.Rotation
                    Me.RadioButtonRotation.Checked = True
                Case enumMeterSetProperty.Height
                    Me.RadioButtonHeight.Checked = True
                Case enumMeterSetProperty.Width
                    Me.RadioButtonWidth.Checked = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Like the other numeric range properties, this converts between the caller's Double and the
    ''' control's Decimal and drops out-of-range values without raising an error.
    ''' </summary>
    Public Property WidthMinimumValue As Double
        Get
            Return CType(Me.NumericUpDownWidthMinimumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownWidthMinimumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property WidthMaximumValue As Double
        Get
            Return CType(Me.NumericUpDownWidthMaximumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownWidthMaximumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Target width range upper bound; ButtonSetWidthMaximum fills it from the shape's current
    ''' Width.
    ''' </summary>
    Public Property WidthMaximumSize As Double
        Get
            Return CType(Me.NumericUpDownWidthMaximumSize.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownWidthMaximumSize
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' The caption flags map one-to-one onto their check boxes, with no range checks.
    ''' </summary>
    Public Property WidthSetCaption As Boolean
        Get
            Return Me.CheckBoxWidthSetCaption.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxWidthSetCaption.Checked = value
        End Set
    End Property

    Public Property HeightMinimumValue As Double
        Get
            Return CType(Me.NumericUpDownHeightMinimumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownHeightMinimumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property HeightMaximumValue As Double
        Get
            Return CType(Me.NumericUpDownHeightMaximumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownHeightMaximumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Target height range upper bound; ButtonSetHeightMaximum fills it from the shape's current
    ''' Height.
    ''' </summary>
    Public Property HeightMaximumSize As Double
        Get
            Return CType(Me.NumericUpDownHeightMaximumSize.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownHeightMaximumSize
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property HeightSetCaption As Boolean
        Get
            Return Me.CheckBoxHeightSetCaption.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.CheckBoxHeightSetCaption.Checked = value
        End Set
    End Property

    Public Property RotationMinimumValue As Double
        Get
            Return CType(Me.NumericUpDownRotationMinimumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownRotationMinimumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property RotationMaximumValue As Double
        Get
            Return CType(Me.NumericUpDownRotationMaximumValue.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownRotationMaximumValue
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' The rotation bounds are filled by ButtonSetRotationMinimum and ButtonSetRotationMaximum from
    ''' the shape's current Rotation.
    ''' </summary>
    Public Property RotationMinimumRotation As Double
        Get
            Return CType(Me.NumericUpDownRotationMinimumRotation.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownRotationMinimumRotation
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Public Property RotationMaximumRotation As Double
        Get
            Return CType(Me.NumericUpDownRotationMaximumRotation.Value, Double)
        End Get
        Set(ByVal value As Double)
            With Me.NumericUpDownRotationMaximumRotation
                If CType(.Minimum, Double) <= value And value <= CType(.Maximum, Double) Then
                    .Value = CType(value, Decimal)
                End If
            End With
        End Set
    End Property

    Private Sub Bind()

    End Sub

    ''' <summary>
    ''' Each group box is visible exactly when its radio button is checked; with none checked all
    ''' three are hidden.
    ''' </summary>
    Private Sub SetControls()

        Me.GroupBoxRotation.Visible = Me.RadioButtonRotation.Checked
        Me.GroupBoxWidth.Visible = Me.RadioButtonWidth.Checked
        Me.GroupBoxHeight.Visible = Me.RadioButtonHeight.Checked

    End Sub

#Region "Data connection, column and row number"

    ''' <summary>
    ''' Measures every item with the combo box's own font and adds the scroll bar width when there
    ''' are more items than MaxDropDownItems. It only widens, never shrinks. Example: DropDownWidth
    ''' 120, widest item 150 px, 10 items with MaxDropDownItems 8 and a 17 px scroll bar gives 167.
    ''' </summary>
    Private Sub ComboBoxConnections_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.DropDown
        ' this event sets the width of the drop-down ComboBox as wide as its widest item 

        ' Get the ComboBox and DropDownWidth
        Dim senderComboBox = DirectCast(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        ' The Graphics object from CreateGraphics is disposed after the loop, once all items are
        ' measured.
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim font As Font = senderComboBox.Font

        ' Determine if the vertical scroll bar will be present
        Dim vertScrollBarWidth As Integer = If(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, SystemInformation.VerticalScrollBarWidth, 0)

        ' If the text extends beyond the right edge of the dropdown, 
        '  enlarge the drop down
        Dim newWidth As Integer
        For Each s As String In CType(sender, ComboBox).Items
            newWidth = CType(g.MeasureString(s, font).Width, Integer) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    ''' <summary>
    ''' The previous column is remembered before clearing, so switching to a connection with the
    ''' same column names keeps the chosen column; otherwise the first column is selected.
    ''' </summary>
    Private Sub ComboBoxConnections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxConnections.SelectedIndexChanged
        ' update the columns of the selected data server and connection

        Try
            Dim selectedcolumn As Object = ComboBoxColumns.SelectedItem
            Cursor = Cursors.WaitCursor
            Me.ComboBoxColumns.Items.Clear()
            Me.ComboBoxColumns.Refresh()

            ' Both the server and its name are required for GetData; without them the column list
            ' stays empty and no preview runs.
            If Me._dataserver IsNot Nothing _
                    AndAlso Me._dataservername IsNot Nothing Then

                ' get the table for this data connection
                Dim _Table As DataTable = Me._dataserver.GetData(Me._dataservername, Me._DataConnections.Item(Me.ComboBoxConnections.SelectedIndex).ID)

                ' add the columns to the ComboBox
                Dim _Column As DataColumn
                For Each _Column In _Table.Columns
                    ComboBoxColumns.Items.Add(_Column.ColumnName)
                Next

                If Me.ComboBoxColumns.Items.Count > 0 Then
                    If selectedcolumn Is Nothing Then
                        Me.ComboBoxColumns.SelectedIndex = 0
                    Else
                        If ComboBoxColumns.Items.Contains(selectedcolumn) Then
                            ComboBoxColumns.SelectedItem = selectedcolumn
                        End If
                    End If
                End If

                ' The preview runs only after the column list is refilled, so it reads the column
                ' that is now selected.
                ShowPreviewData()
            End If

        Catch Ex As Exception
            ' The cursor is reset here as well as in Finally so it is normal while the message box
            ' is open; the column list stays cleared or partly filled.
            Cursor = Cursors.Default
            MsgBox("Failed to get a list of columns: " & Ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "DataPoint Standard")
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Same width calculation as the connections drop-down, applied to the column names.
    ''' </summary>
    Private Sub ComboBoxColumns_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxColumns.DropDown
        ' this event sets the width of the drop-down ComboBox as wide as its widest item 

        ' Get the ComboBox and DropDownWidth
        Dim senderComboBox = DirectCast(sender, ComboBox)
        Dim width = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim font As Font = senderComboBox.Font

        ' Determine if the vertical scroll bar will be present
        Dim vertScrollBarWidth As Integer = If(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, SystemInformation.VerticalScrollBarWidth, 0)

        ' If the text extends beyond the right edge of the dropdown, 
        '  enlarge the drop down
        Dim newWidth As Integer
        For Each s As String In CType(sender, ComboBox).Items
            newWidth = CType(g.MeasureString(s, font).Width, Integer) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    ''' <summary>
    ''' Changing the column, the row number or the mode all lead to ShowPreviewData, so the label
    ''' always follows the current choice.
    ''' </summary>
    Private Sub ComboBoxColumns_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxColumns.SelectedIndexChanged
        ShowPreviewData()
    End Sub

    Private Sub NumericUpDownRowNumber_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDownRowNumber.ValueChanged
        ShowPreviewData()
    End Sub

    Private Sub NumericUpDownMinimum_ValueChanged(sender As Object, e As EventArgs)
        ShowPreviewData()
    End Sub

    Private Sub NumericUpDownMaximum_ValueChanged(sender As Object, e As EventArgs)
        ShowPreviewData()
    End Sub

#End Region

    Private _shown As Boolean = False

    ''' <summary>
    ''' The tip is shown only when the product capability, the saved user setting and the
    ''' per-instance flag are all true. The instance flag is cleared first so the tip shows once per
    ''' run, while the saved setting is cleared and saved only when the user confirms OK with
    ''' DoNotShowAnymore checked.
    ''' </summary>
    Private Sub ShapeMeter_Load(sender As Object, e As EventArgs) Handles Me.Load

        Icon = My.Resources.ProductIcon

        If _ProductCapabilities_ShowFormTips _
                    AndAlso My.Settings.ShowTipShapeMeter _
                        AndAlso Instance_ShowTipShapeMeter Then

            Instance_ShowTipShapeMeter = False
            Dim FormTip As New FormTip
            FormTip.Tip = "A meter can be set on a needle of a gauge or tachymeter to indicate the rotation based on a given value of your data source. You can also change the height and width of a shape to express its value. " & vbNewLine
            If FormTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK _
                        AndAlso FormTip.DoNotShowAnymore = True Then

                My.Settings.ShowTipShapeMeter = False
                My.Settings.Save()

            End If
            FormTip.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' _shown is set first so the ShowPreviewData calls raised while selecting items actually run.
    ''' Refresh paints the form before the slow loading starts. The inputs are enabled only at the
    ''' end, so after an exception they stay disabled.
    ''' </summary>
    Private Sub ShapeMeter_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' refresh connections, enable inputs

        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            _shown = True
            Me.Refresh()

            ' add the connection to the combo box
            For Each Connection As DataServer.DataConnection In _DataConnections
                Me.ComboBoxConnections.Items.Add(Connection.DisplayName)
            Next

            If Me.ComboBoxConnections.Items.Count > 0 Then
                If _ConnectionID = -1 Then
                    ' Setting SelectedIndex raises ComboBoxConnections_SelectedIndexChanged, which
                    ' loads the columns, so the column block below sees a filled list.
                    Me.ComboBoxConnections.SelectedIndex = 0
                Else
                    ' Linear search by ID; if no ID matches, no connection is selected and the
                    ' column list stays empty.
                    For i As Integer = 0 To _DataConnections.Count - 1
                        If _DataConnections.Item(i).ID = _ConnectionID Then
                            Me.ComboBoxConnections.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Runs after the columns are reloaded and replaces the selection the handler made with
            ' the requested _Column when that name exists.
            If Me.ComboBoxColumns.Items.Count > 0 Then
                If _Column Is Nothing Then
                    Me.ComboBoxColumns.SelectedIndex = 0
                Else
                    If Me.ComboBoxColumns.Items.Contains(_Column) Then
                        Me.ComboBoxColumns.SelectedItem = _Column
                    End If
                End If
            End If

            Me.ShowPreviewData()

            Me.ComboBoxConnections.Enabled = True
            Me.ComboBoxColumns.Enabled = True
            Me.NumericUpDownRowNumber.Enabled = True

            Me.RadioButtonRotation.Enabled = True
            Me.RadioButtonHeight.Enabled = True
            Me.RadioButtonWidth.Enabled = True

            Me.SetControls()

            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try

    End Sub

    Private Sub RadioButtonWidth_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonWidth.CheckedChanged

        Me.SetControls()
        Me.ShowPreviewData()

    End Sub

    Private Sub RadioButtonHeight_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonHeight.CheckedChanged

        Me.SetControls()
        Me.ShowPreviewData()

    End Sub

    Private Sub RadioButtonRotation_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonRotation.CheckedChanged

        Me.SetControls()
        Me.ShowPreviewData()

    End Sub
    ''' <summary>
    ''' Reads the cell at row RowNumber - 1 of the selected column from the selected connection's
    ''' GetData table; appending "" turns a Nothing value into empty text. Example: row 3 reads
    ''' Rows(2). Any error, such as a row past the end or a missing column, is swallowed and the
    ''' label keeps its previous text.
    ''' </summary>
    Private Sub ShowPreviewData()
        Try
            If Me._shown = True Then

                Dim _PreviewData As String = ""

                Cursor.Current = Cursors.WaitCursor
                Me.UseWaitCursor = True

                If Me.ComboBoxConnections.SelectedItem IsNot Nothing And Me.ComboBoxColumns.SelectedItem IsNot Nothing And Me.NumericUpDownRowNumber.Value > 0 Then

                    _PreviewData = Me._DataConnections.Item(Me.ComboBoxConnections.SelectedIndex).GetData.Rows(Me.NumericUpDownRowNumber.Value - 1).Item(Me.ComboBoxColumns.SelectedItem.ToString()) & ""

                End If

                Cursor.Current = Cursors.Default
                Me.UseWaitCursor = False

                Me.LabelPreview.Text = _PreviewData
            End If

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Only digits, backspace and at most one "." and one "," get through; every other key is
    ''' suppressed. Example: with text "1.5" typing "." finds an existing "." at index 1, so Handled
    ''' becomes True and the key is dropped.
    ''' </summary>
    Private Sub TextBoxMultiplier_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxMultiplier.KeyPress

        Select Case e.KeyChar

            Case "."c
                e.Handled = Not CType(sender, TextBox).Text.IndexOf("."c) = -1
            Case ","c
                e.Handled = Not CType(sender, TextBox).Text.IndexOf(","c) = -1
            Case ControlChars.Back
            Case Else
                e.Handled = "0123456789".IndexOf(e.KeyChar) = -1
        End Select

    End Sub

    ''' <summary>
    ''' When focus leaves the multiplier box, the group visibility and the preview are recalculated.
    ''' </summary>
    Private Sub TextBoxMultiplier_Validating(sender As Object, e As CancelEventArgs) Handles TextBoxMultiplier.Validating

        Me.SetControls()
        Me.ShowPreviewData()

    End Sub

    ''' <summary>
    ''' Copies through the property setter, so a shape width outside the control's range is ignored;
    ''' for example width 800 with Maximum 500 leaves the field unchanged.
    ''' </summary>
    Private Sub ButtonSetWidthMaximum_Click(sender As Object, e As EventArgs) Handles ButtonSetWidthMaximum.Click
        If _shape IsNot Nothing Then
            Me.WidthMaximumSize = _shape.Width
        End If
    End Sub

    Private Sub ButtonSetHeightMaximum_Click(sender As Object, e As EventArgs) Handles ButtonSetHeightMaximum.Click
        If _shape IsNot Nothing Then
            Me.HeightMaximumSize = _shape.Height
        End If
    End Sub

    ''' <summary>
    ''' Both rotation buttons copy the same current Rotation, so minimum and maximum differ only if
    ''' the shape's rotation changes between the two clicks.
    ''' </summary>
    Private Sub ButtonSetRotationMinimum_Click(sender As Object, e As EventArgs) Handles ButtonSetRotationMinimum.Click
        If _shape IsNot Nothing Then
            Me.RotationMinimumRotation = _shape.Rotation
        End If

    End Sub

    Private Sub ButtonSetRotationMaximum_Click(sender As Object, e As EventArgs) Handles ButtonSetRotationMaximum.Click
        If _shape IsNot Nothing Then
            Me.RotationMaximumRotation = _shape.Rotation
        End If
    End Sub
End Class
