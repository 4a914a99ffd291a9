''' <summary>
''' A dialog collects settings for copying a data connection's values into a graph's datasheet:
''' which connection to use, whether column names go in the first row, the starting row and column,
''' and whether rows, columns or both are adjusted or switched. The caller must set DataConnections,
''' and may set DataConnectionID and WillScroll, before the form is shown. The Shown handler then
''' fills the connection list, preselects a connection and enables the controls. After the dialog
''' closes, the caller reads the choices back through the properties, which read and write the
''' controls directly.
''' </summary>
Public Class ShapeGraph


    Private _loaded As Boolean = False
    ''' <summary>
    ''' This flag makes the CheckedChanged handler ignore changes made before the form is shown, so
    ''' the caller can set CopyColumnNameInFirstRow first. The Shown handler applies the row minimum
    ''' itself.
    ''' </summary>
    Private _shown As Boolean = False


    Public Sub Loaded()

        Bind()
        SetControls()

        _loaded = True

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private _DataConnections As List(Of DataServer.DataConnection)
    ''' <summary>
    ''' A value of -1 means no connection is preselected, and Shown then selects the first list
    ''' entry.
    ''' </summary>
    Private _ConnectionID As Double = -1

    Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(ByVal value As List(Of DataServer.DataConnection))
            _DataConnections = value
        End Set
    End Property

    Property DataConnectionID() As Double
        Get
            ' The getter reads the live combo selection, not _ConnectionID. It relies on the combo
            ' items having been added in the same order as _DataConnections, and it returns 0 when
            ' nothing is selected.
            If ComboBoxConnections.SelectedItem IsNot Nothing Then
                Return _DataConnections(ComboBoxConnections.SelectedIndex).ID
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Double)
            ' The value is only stored here. The Shown handler later matches it against the
            ' connection IDs.
            _ConnectionID = value
        End Set
    End Property

    Private _WillScroll As Boolean = False

    WriteOnly Property WillScroll() As Boolean
        Set(ByVal value As Boolean)
            ' When this is true, Shown disables the adjust-rows checkbox.
            _WillScroll = value
        End Set
    End Property

    Property CopyColumnNameInFirstRow() As Boolean
        Get
            Return CheckBoxCopyColumnNameInFirstRow.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxCopyColumnNameInFirstRow.Checked = value
        End Set
    End Property

    Property StartFillingRowsAt() As Double
        Get
            Return NumericUpDownStartFillingRows.Value
        End Get
        Set(ByVal value As Double)
            ' NumericUpDown throws ArgumentOutOfRangeException for values outside its Minimum and
            ' Maximum, so callers must stay within the control's range.
            NumericUpDownStartFillingRows.Value = value
        End Set
    End Property

    Property StartFillingColumnsAt() As Double
        Get
            Return NumericUpDownStartFillingColumns.Value
        End Get
        Set(ByVal value As Double)
            NumericUpDownStartFillingColumns.Value = value
        End Set
    End Property

    Property AdjustNumberOfRows() As Boolean
        Get
            Return CheckBoxAdjustNumberOfRows.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxAdjustNumberOfRows.Checked = value
        End Set
    End Property

    Property AdjustNumberOfColumns() As Boolean
        Get
            Return CheckBoxAdjustNumberOfColumns.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxAdjustNumberOfColumns.Checked = value
        End Set
    End Property

    Property SwitchRowsColumns() As Boolean
        Get
            Return CheckBoxSwitchRowsColumns.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckBoxSwitchRowsColumns.Checked = value
        End Set
    End Property

#Region " Private Methods "

    Private Sub Bind()

    End Sub

#End Region

    Private Sub SetControls()

    End Sub

    Private Sub ShapeChart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Icon = My.Resources.ProductIcon
        If _ProductCapabilities_ShowFormTips Then
            ' The tip appears only when the product capability, the saved setting and the
            ' per-instance flag all allow it. The flag is cleared before the tip is shown.
            If My.Settings.ShowTipShapeGraph And Instance_ShowTipShapeGraph Then
                Instance_ShowTipShapeGraph = False
                Dim formTip As New FormTip
                formTip.Tip = "A graph linked to a data connection will display real-time information.  DataPoint will copy the collected information of your connection to the graph's datasheet." & _
                              " A graph is a perfect shape to display a kind of chart without the worksheet flashing, so ideal for online presentations. " & vbCrLf
                If formTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    ' The opt-out is saved only when the tip dialog returns OK with its checkbox
                    ' ticked.
                    If formTip.DoNotShowAnymore Then
                        My.Settings.ShowTipShapeGraph = False
                        My.Settings.Save()
                    End If
                End If
                formTip.Dispose()
            End If
        End If
    End Sub

    Private Sub ShapeChart_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        Try
            Cursor.Current = Cursors.WaitCursor
            UseWaitCursor = True

            _shown = True
            ' The minimum is set here because the CheckedChanged handler skipped any change made
            ' before _shown was set.
            If CheckBoxCopyColumnNameInFirstRow.Checked Then
                NumericUpDownStartFillingRows.Minimum = 2
            End If
            ' Repaints so the wait cursor and current state are visible while the list fills.
            Refresh()

            ' DataConnections must be set beforehand. If it is Nothing, the loop throws, and the
            ' error ends up in the message box below.
            For Each dataConnection As DataServer.DataConnection In _DataConnections
                ComboBoxConnections.Items.Add(dataConnection.DisplayName)
            Next

            If ComboBoxConnections.Items.Count > 0 Then
                If _ConnectionID = -1 Then
                    ComboBoxConnections.SelectedIndex = 0
                Else
                    ' For example, with IDs 5, 7 and 9 and _ConnectionID 7, index 1 is selected.
                    ' If no ID matches, nothing is selected and DataConnectionID returns 0.
                    For i As Integer = 0 To _DataConnections.Count - 1
                        If _DataConnections(i).ID = _ConnectionID Then
                            ComboBoxConnections.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If

            ComboBoxConnections.Enabled = True

            CheckBoxCopyColumnNameInFirstRow.Enabled = True
            NumericUpDownStartFillingRows.Enabled = True
            NumericUpDownStartFillingColumns.Enabled = True
            CheckBoxAdjustNumberOfRows.Enabled = Not _WillScroll
            CheckBoxAdjustNumberOfColumns.Enabled = True
            CheckBoxSwitchRowsColumns.Enabled = True

            Cursor.Current = Cursors.Default
            UseWaitCursor = False

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
        End Try

    End Sub

    Private Sub CheckBoxCopyColumnNameInFirstRow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxCopyColumnNameInFirstRow.CheckedChanged
        If _shown Then
            ' Checking the box with the start row at 1 sets both the minimum and the value to 2.
            ' If the start row is already 3, neither branch runs and the minimum stays unchanged.
            If CheckBoxCopyColumnNameInFirstRow.Checked And NumericUpDownStartFillingRows.Value = 1 Then
                NumericUpDownStartFillingRows.Minimum = 2
                NumericUpDownStartFillingRows.Value = 2
            ElseIf Not CheckBoxCopyColumnNameInFirstRow.Checked Then
                ' Unchecking lowers the minimum back to 1 but leaves the current value as it is.
                NumericUpDownStartFillingRows.Minimum = 1
            End If
        End If
    End Sub

    Private Sub ComboBoxConnections_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.DropDown
        ' auto adjust width of combo box based on longest string in list
        Dim senderComboBox = DirectCast(sender, ComboBox)
        Dim width As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics
        Dim font As Font = senderComboBox.Font
        ' Room for the scrollbar is added only when the list holds more items than
        ' MaxDropDownItems. IIf returns Object, which is converted to Integer here.
        Dim vertScrollBarWidth As Integer = IIf(senderComboBox.Items.Count > senderComboBox.MaxDropDownItems, SystemInformation.VerticalScrollBarWidth, 0)

        Dim newWidth As Integer
        ' The loop only widens the list, never narrowing it below its current DropDownWidth. For
        ' example, a widest string of 180.6 pixels becomes 181 after CInt, and with a 17-pixel
        ' scrollbar the result is 198, used only if the current width is smaller.
        For Each s As String In DirectCast(sender, ComboBox).Items
            newWidth = CInt(g.MeasureString(s, font).Width) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        ' Graphics objects from CreateGraphics must be disposed by the caller.
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

End Class
