''' <summary>
''' A dialog that collects the settings for linking a chart to a data connection: which connection
''' to use, the row and column where filling starts, whether column names take the first row, and
''' several option checkboxes. Callers set DataConnections and the other properties, then show the
''' form. The Shown handler fills the combo box from DataConnections in list order, selects the
''' preset connection and enables the controls. Most properties read and write the controls
''' directly, so the caller reads the same properties back after OK. When manual data selection is
''' checked, both adjust checkboxes are disabled.
''' </summary>
Public Class ShapeChart

    Private _loaded As Boolean = False
    Private _shown As Boolean = False
    ''' <summary>
    ''' Call this after setting ManualDataSelection so the adjust checkboxes' enabled state matches
    ''' it. Bind also calls SetControls, so SetControls runs twice.
    ''' </summary>
    Public Sub Loaded()
        Me.Bind()
        Me.SetControls()
        _loaded = True
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult lets a caller of ShowDialog tell OK from Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Must be set before the form is shown. Shown loops over it, and the DataConnectionID getter
    ''' indexes it by combo position, so its order must match the item order. If it is Nothing, the
    ''' Shown loop throws and the Catch reports the message.
    ''' </summary>
    Public Property DataConnections As List(Of DataServer.DataConnection)
    ''' <summary>
    ''' -1 means no preset, and Shown then selects the first connection.
    ''' </summary>
    Private _ConnectionID As Double = -1

    ''' <summary>
    ''' The setter only stores the wanted ID, which Shown uses to pick an item. The getter returns
    ''' the ID of the selected connection, or 0 when nothing is selected. Example: set 7 with IDs
    ''' {3, 7}; Shown selects index 1 and the getter returns 7. Read before Shown, it returns 0.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Set(ByVal value As Double)
            _ConnectionID = value
        End Set
        Get
            If ComboBoxConnections.SelectedItem IsNot Nothing Then
                Return _DataConnections(ComboBoxConnections.SelectedIndex).ID
            Else
                Return 0
            End If
        End Get
    End Property

    Private _WillScroll As Boolean = False

    ''' <summary>
    ''' Read only in Shown, where True disables the adjust-rows checkbox.
    ''' </summary>
    Public Property WillScroll As Boolean
        Set(value As Boolean)
            Me._WillScroll = value
        End Set
        Get
            Return Me._WillScroll
        End Get
    End Property

    Public Property CopyColumnNameInFirstRow() As Boolean
        Set(ByVal value As Boolean)
            CheckBoxCopyColumnNameInFirstRow.Checked = value
        End Set
        Get
            Return CheckBoxCopyColumnNameInFirstRow.Checked
        End Get
    End Property

    ''' <summary>
    ''' Set CopyColumnNameInFirstRow first so the bump applies. Example: setting 1 while names fill
    ''' row 1 stores 2. A value outside the control's Minimum/Maximum makes NumericUpDown throw.
    ''' </summary>
    Public Property StartFillingRowsAt() As Double
        Set(ByVal value As Double)
            NumericUpDownStartFillingRows.Value = value
            If NumericUpDownStartFillingRows.Value = 1 And CopyColumnNameInFirstRow Then
                NumericUpDownStartFillingRows.Value = 2
            End If
        End Set
        Get
            Return NumericUpDownStartFillingRows.Value
        End Get
    End Property

    Public Property StartFillingColumnsAt() As Double
        Set(ByVal value As Double)
            NumericUpDownStartFillingColumns.Value = value
        End Set
        Get
            Return NumericUpDownStartFillingColumns.Value
        End Get
    End Property

    Public Property AdjustNumberOfRows() As Boolean
        Set(ByVal value As Boolean)
            Me.CheckBoxAdjustNumberOfRows.Checked = value
        End Set
        Get
            Return Me.CheckBoxAdjustNumberOfRows.Checked
        End Get
    End Property

    Public Property AdjustNumberOfColumns() As Boolean
        Set(ByVal value As Boolean)
            Me.CheckBoxAdjustNumberOfColumns.Checked = value
        End Set
        Get
            Return Me.CheckBoxAdjustNumberOfColumns.Checked
        End Get
    End Property

    Public Property SwitchRowsColumns() As Boolean
        Set(ByVal value As Boolean)
            Me.CheckBoxSwitchRowsColumns.Checked = value
        End Set
        Get
            Return Me.CheckBoxSwitchRowsColumns.Checked
        End Get
    End Property

    Public Property ActivateDatasheetWhenUpdating() As Boolean
        Set(ByVal value As Boolean)
            Me.CheckBoxActivateDatasheet.Checked = value
        End Set
        Get
            Return Me.CheckBoxActivateDatasheet.Checked
        End Get
    End Property

    Public Property ManualDataSelection() As Boolean
        Set(ByVal value As Boolean)
            Me.CheckBoxManualDataSelection.Checked = value
        End Set
        Get
            Return Me.CheckBoxManualDataSelection.Checked
        End Get
    End Property

    Private Sub Bind()
        Me.SetControls()
    End Sub

    ''' <summary>
    ''' Manual data selection disables both adjust checkboxes.
    ''' </summary>
    Private Sub SetControls()
        CheckBoxAdjustNumberOfRows.Enabled = Not CheckBoxManualDataSelection.Checked
        CheckBoxAdjustNumberOfColumns.Enabled = Not CheckBoxManualDataSelection.Checked

    End Sub

    Private Sub ShapeChart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon

        ' The tip appears only when the capability flag, the saved setting and the session flag
        ' are all true. The session flag is cleared first, so the tip does not reappear during
        ' this run. Only OK with the box ticked saves the opt-out.
        If _ProductCapabilities_ShowFormTips AndAlso (My.Settings.ShowTipShapeChart And Instance_ShowTipShapeChart) Then
            Instance_ShowTipShapeChart = False
            Dim tip As New FormTip
            tip.Tip = "A chart linked to a data connection will display real-time information.  " & _
                "DataPoint will copy the collected information of your connection to the chart's datasheet. Caution: the worksheet will flash when we update the data, so not ideal for online presentations. " & vbCrLf
            If tip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                If tip.DoNotShowAnymore Then
                    My.Settings.ShowTipShapeChart = False
                    My.Settings.Save()
                End If
            End If
            tip.Dispose()
        End If


    End Sub

    Private Sub ShapeChart_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Me.UseWaitCursor = True
            _shown = True
            ' The CheckedChanged handler ignores changes made before _shown, so the minimum is
            ' applied here. Raising Minimum above a Value of 1 moves Value up to 2.
            If CheckBoxCopyColumnNameInFirstRow.Checked Then
                NumericUpDownStartFillingRows.Minimum = 2
            End If
            Me.Refresh()

            ' Items are added in list order, so combo index i maps to _DataConnections(i).
            For Each conn As DataServer.DataConnection In _DataConnections
                ComboBoxConnections.Items.Add(conn.DisplayName)
            Next
            If ComboBoxConnections.Items.Count > 0 Then
                If _ConnectionID = -1 Then
                    ComboBoxConnections.SelectedIndex = 0
                Else

                    ' The connection is matched by ID. If no ID matches, nothing is selected and
                    ' DataConnectionID returns 0.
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
            ' Unlike SetControls, this also takes WillScroll into account for the rows checkbox.
            CheckBoxAdjustNumberOfRows.Enabled = Not _WillScroll AndAlso Not CheckBoxManualDataSelection.Checked
            CheckBoxAdjustNumberOfColumns.Enabled = Not CheckBoxManualDataSelection.Checked
            CheckBoxSwitchRowsColumns.Enabled = True
            CheckBoxActivateDatasheet.Enabled = True
            CheckBoxManualDataSelection.Enabled = True

            Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
        Catch ex As Exception
            ' The cursor is restored before the message so the form is not left looking busy.
            Cursor.Current = System.Windows.Forms.Cursors.Default
            Me.UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DataPoint Standard")

        End Try
    End Sub

    Private Sub CheckBoxCopyColumnNameInFirstRow_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCopyColumnNameInFirstRow.CheckedChanged
        ' The guard keeps property setters called before Shown from changing the minimum.
        If _shown Then
            ' Raising Minimum to 2 stops the user from choosing row 1 while names fill it.
            ' Unchecking lowers it back to 1.
            If CheckBoxCopyColumnNameInFirstRow.Checked = True And NumericUpDownStartFillingRows.Value = 1 Then
                NumericUpDownStartFillingRows.Minimum = 2
                NumericUpDownStartFillingRows.Value = 2
            ElseIf CheckBoxCopyColumnNameInFirstRow.Checked = False Then
                NumericUpDownStartFillingRows.Minimum = 1
            End If
        End If
    End Sub

    Private Sub ComboBoxConnections_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.DropDown
        'for a dynamic list of connections
        Dim senderComboBox As ComboBox = DirectCast(sender, ComboBox)
        ' Starting from the current width means the drop-down only ever widens.
        Dim width As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim font As Drawing.Font = senderComboBox.Font
        ' A scroll bar appears once the items exceed MaxDropDownItems, so its width is added to
        ' keep the longest name from being clipped.
        Dim vertScrollBarWidth As Integer = _
            If((senderComboBox.Items.Count > senderComboBox.MaxDropDownItems), _
            System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)

        Dim newWidth As Integer

        ' Items are the DisplayName strings added in Shown, so each one casts to String.
        For Each s As String In DirectCast(sender, ComboBox).Items
            newWidth = CInt(g.MeasureString(s, font).Width) _
                + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    Private Sub CheckBoxManualDataSelection_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxManualDataSelection.CheckedChanged
        ' Toggling re-applies the rule that disables the adjust checkboxes.
        Me.SetControls()
    End Sub
End Class
