' Dialog for the settings of a table shape. The caller sets values through properties before
' showing it and reads them back after OK. These values include the data server and server name,
' the connection list, a preselected connection ID, the formatting, the rules, a sample value, the
' fill positions and the row and column selection options. When the form is shown it lists the
' connections in the combo box and selects the preselected one by ID. Each selection change asks
' the data server for that connection's table and keeps its columns, which the rules tab receives
' when it is entered. Checkbox handlers enable the dependent controls and keep the first fill row
' in step with the header-row option.
Imports DP2010.DataServer
Public Class ShapeTable

    Private _loaded As Boolean = False
    ''' <summary>
    ''' Becomes True in ShapeTable_Shown. Until then the header-row checkbox handler does nothing,
    ''' so values assigned through properties before display do not move the row minimum.
    ''' </summary>
    Private _shown As Boolean = False

    Private _DataConnections As List(Of DataConnection)

    ''' <summary>
    ''' -1 means no connection was preselected, and ShapeTable_Shown then selects the first combo
    ''' item. Only the DataConnectionID setter changes it.
    ''' </summary>
    Private _ConnectionID As Double = -1

    Private _WillScroll As Boolean = False

    Private _SampleData As Object

    ''' <summary>
    ''' Columns of the table fetched for the most recently selected connection. Every selection
    ''' change empties and refills it, and TabPage3 hands it to Rules1 on entry.
    ''' </summary>
    Private _Columns As New List(Of System.Data.DataColumn)

    Private _dataservername As String
    Private _dataserver As DataServer.Server

    ''' <summary>
    ''' When True, switching to the second or third tab may show the range-selection tip.
    ''' </summary>
    Private _RangeSelected As Boolean

    ''' <summary>
    ''' Runs Bind and then SetControls, so the dependent labels and inputs match the current
    ''' checkbox states, then records that loading has run.
    ''' </summary>
    Public Sub Loaded()
        Bind()
        SetControls()
        _loaded = True
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Property DataServer() As Server
        Get
            Return _dataserver
        End Get
        Set(value As Server)
            _dataserver = value
        End Set

    End Property

    Public Property DataServerName() As String
        Get
            Return _dataservername
        End Get
        Set(value As String)
            _dataservername = value
        End Set
    End Property

    Public Property DataConnections() As List(Of DataConnection)
        Get
            Return _DataConnections
        End Get
        Set(value As List(Of DataConnection))
            _DataConnections = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the combo box, not _ConnectionID. It returns the ID at the selected index,
    ''' which relies on the items having been added in the same order as _DataConnections. With no
    ''' selection it returns 0. The setter only stores the preselection, and ShapeTable_Shown
    ''' applies it.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            If Me.ComboBoxConnections.SelectedItem IsNot Nothing Then
                Return _DataConnections.Item(Me.ComboBoxConnections.SelectedIndex).ID
            Else
                Return 0
            End If
        End Get
        Set(value As Double)
            _ConnectionID = value
        End Set
    End Property

    Public WriteOnly Property WillScroll() As Boolean
        Set(value As Boolean)
            _WillScroll = value
        End Set
    End Property

    Public Property CopyColumnNameInFirstRow() As Boolean
        Get
            Return Me.CheckBoxCopyColumnNameInFirstRow.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxCopyColumnNameInFirstRow.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' NumericUpDown holds a Decimal, which is converted to Double here. Assigning a value outside
    ''' Minimum..Maximum makes the control throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Property StartFillingRowsAt() As Double
        Get
            Return Me.NumericUpDownStartFillingRows.Value
        End Get
        Set(value As Double)
            Me.NumericUpDownStartFillingRows.Value = value
        End Set
    End Property

    Public Property StartFillingColumnsAt() As Double
        Get
            Return Me.NumericUpDownStartFillingColumns.Value
        End Get
        Set(value As Double)
            Me.NumericUpDownStartFillingColumns.Value = value
        End Set
    End Property

    Public Property AdjustNumberOfRows() As Boolean
        Get
            Return Me.CheckBoxAdjustNumberOfRows.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxAdjustNumberOfRows.Checked = value
        End Set
    End Property

    Public Property AdjustNumberOfColumns() As Boolean
        Get
            Return Me.CheckBoxAdjustNumberOfColumns.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxAdjustNumberOfColumns.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' After assigning, the sample value is pushed again so the formatting preview shows the
    ''' caller's sample under the new formatting.
    ''' </summary>
    Public Property Formatting() As DP2010.Design.Formatting.CellFormatting
        Get
            Return Me.Formatting1.CellFormatting
        End Get
        Set(value As DP2010.Design.Formatting.CellFormatting)
            Me.Formatting1.CellFormatting = value
            SetSampleData()
        End Set
    End Property

    Public Property Rules() As List(Of DP2010.Design.Rule)
        Get
            Return Me.Rules1.Rules
        End Get
        Set(value As List(Of DP2010.Design.Rule))
            Me.Rules1.Rules = value
        End Set
    End Property

    Public WriteOnly Property SampleData() As Object
        Set(value As Object)
            _SampleData = value
        End Set
    End Property

    Public WriteOnly Property RangeSelected() As Boolean
        Set(value As Boolean)
            _RangeSelected = value
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return Me.CheckBoxSpecialRowSelection.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxSpecialRowSelection.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the fill-position setters, out-of-range values are ignored here, and the control
    ''' keeps its previous value. For example, if Maximum were 100, assigning 150 would change
    ''' nothing.
    ''' </summary>
    Public Property RowSelectionStartPosition() As Double
        Get
            Return Me.NumericUpDownStartSelectionAt.Value
        End Get
        Set(value As Double)
            If value >= Me.NumericUpDownStartSelectionAt.Minimum And value <= Me.NumericUpDownStartSelectionAt.Maximum Then
                Me.NumericUpDownStartSelectionAt.Value = value
            End If
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return Me.NumericUpDownMaximumRows.Value
        End Get
        Set(value As Double)
            If value >= Me.NumericUpDownMaximumRows.Minimum And value <= Me.NumericUpDownMaximumRows.Maximum Then
                Me.NumericUpDownMaximumRows.Value = value
            End If
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return Me.CheckBoxSpecialColumnSelection.Checked
        End Get
        Set(value As Boolean)
            Me.CheckBoxSpecialColumnSelection.Checked = value
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return Me.TextBoxColumnSelection.Text
        End Get
        Set(value As String)
            Me.TextBoxColumnSelection.Text = value
        End Set
    End Property

#Region "Form"

    Private Sub Bind()


    End Sub

    ''' <summary>
    ''' Both special selection checkboxes drive their own labels and inputs. Both checkbox handlers
    ''' and Loaded call this so the enabled states follow the checks.
    ''' </summary>
    Private Sub SetControls()
        Me.LabelStartSelection.Enabled = Me.CheckBoxSpecialRowSelection.Checked
        Me.NumericUpDownStartSelectionAt.Enabled = Me.CheckBoxSpecialRowSelection.Checked
        Me.LabelMaximumRows.Enabled = Me.CheckBoxSpecialRowSelection.Checked
        Me.NumericUpDownMaximumRows.Enabled = Me.CheckBoxSpecialRowSelection.Checked
        Me.LabelMaximumRowsSuffix.Enabled = Me.CheckBoxSpecialRowSelection.Checked

        Me.LabelUseColumns.Enabled = Me.CheckBoxSpecialColumnSelection.Checked
        Me.TextBoxColumnSelection.Enabled = Me.CheckBoxSpecialColumnSelection.Checked
    End Sub

    Private Sub CheckBoxSpecialRowSelection_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxSpecialRowSelection.CheckedChanged
        SetControls()
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' The table tip appears only when the capability flag, the saved setting and the instance flag
    ''' are all True. The instance flag is cleared before showing, so the tip does not return while
    ''' it stays False. The do-not-show choice is saved only when the tip dialog returns OK.
    ''' </summary>
    Private Sub ShapeTable_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon

        If _ProductCapabilities_ShowFormTips Then
            If My.Settings.ShowTipShapeTable And Instance_ShowTipShapeTable Then
                Instance_ShowTipShapeTable = False
                Dim frmTip As New FormTip
                frmTip.Tip = "A table can hold and display your data at once.  " & _
                    "If you want you can set your column headers at the first row and let DataPoint start filling the data from row number two. " & vbCrLf & vbCrLf & _
                    "You can define formatting on the global table or on range of cells.  " & _
                    "You can also define rules to modify in real-time the colors of the table cell. " & vbCrLf
                If frmTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    If frmTip.DoNotShowAnymore Then
                        My.Settings.ShowTipShapeTable = False
                        My.Settings.Save()
                    End If
                End If
                frmTip.Dispose()
            End If
        End If

    End Sub

    Private Sub ShapeTable_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.UseWaitCursor = True
            ' Set before the header-row checkbox can change again, so later toggles adjust the
            ' fill row.
            _shown = True

            ' Applies a header-row value set before display, which the checkbox handler skipped.
            ' Raising Minimum to 2 also lifts a Value of 1 to 2, because NumericUpDown clamps
            ' Value to Minimum.
            If Me.CheckBoxCopyColumnNameInFirstRow.Checked Then
                Me.NumericUpDownStartFillingRows.Minimum = 2
            End If

            Me.Refresh()
            ' Items are added in list order, so combo index i matches _DataConnections index i.
            ' DataConnectionID and the selection handler depend on this. Setting SelectedIndex
            ' below raises SelectedIndexChanged, which fetches the columns.
            For Each datacon As DataConnection In _DataConnections
                ComboBoxConnections.Items.Add(datacon.DisplayName)
            Next

            If ComboBoxConnections.Items.Count > 0 Then
                If _ConnectionID = -1 Then
                    ComboBoxConnections.SelectedIndex = 0
                Else
                    ' Example: with IDs 5, 7 and 9 and _ConnectionID 7, index 1 is selected. If no
                    ' ID matches, nothing is selected and DataConnectionID returns 0.
                    For i As Integer = 0 To _DataConnections.Count - 1
                        If _DataConnections.Item(i).ID = _ConnectionID Then
                            ComboBoxConnections.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If

            ComboBoxConnections.Enabled = True
            Me.CheckBoxCopyColumnNameInFirstRow.Enabled = True

            Me.NumericUpDownStartFillingRows.Enabled = True
            Me.NumericUpDownStartFillingColumns.Enabled = True

            Me.CheckBoxAdjustNumberOfRows.Enabled = True
            Me.CheckBoxAdjustNumberOfColumns.Enabled = True

            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False

        Catch ex As Exception
            ' Any exception restores the cursor and shows its message, and the enabling steps
            ' after the failing line are skipped.
            Cursor.Current = Cursors.Default
            Me.UseWaitCursor = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "DataPoint Standard")
        End Try

    End Sub

    Private Sub CheckBoxCopyColumnNameInFirstRow_CheckedChanged(sender As Object, e As System.EventArgs) Handles CheckBoxCopyColumnNameInFirstRow.CheckedChanged

        ' Only reacts after Shown. ShapeTable_Shown applies a value set through
        ' CopyColumnNameInFirstRow before showing.
        If _shown Then
            ' Checking sets the minimum to 2 and moves a value of 1 to 2. Unchecking sets the
            ' minimum back to 1 and moves a value of 2 to 1. Any other value, for example 5, is
            ' kept in both directions.
            If CheckBoxCopyColumnNameInFirstRow.Checked Then

                Me.NumericUpDownStartFillingRows.Minimum = 2

                If Me.NumericUpDownStartFillingRows.Value = 1 Then
                    Me.NumericUpDownStartFillingRows.Value = 2
                End If
            Else

                If CheckBoxCopyColumnNameInFirstRow.Checked = False Then
                    Me.NumericUpDownStartFillingRows.Minimum = 1

                    If Me.NumericUpDownStartFillingRows.Value = 2 Then
                        Me.NumericUpDownStartFillingRows.Value = 1
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entering TabPage2 refreshes the formatting preview with the current sample value.
    ''' </summary>
    Private Sub TabPage3_Enter(sender As Object, e As System.EventArgs) Handles TabPage2.Enter
        SetSampleData()
    End Sub

    ''' <summary>
    ''' Uses the caller's sample when one was given, otherwise 12345.98. If assigning the sample
    ''' throws, the same number is used as a fallback.
    ''' </summary>
    Private Sub SetSampleData()
        Try

            If _SampleData IsNot Nothing Then
                Me.Formatting1.SampleValue = _SampleData
            Else
                Me.Formatting1.SampleValue = 12345.98
            End If

        Catch ex As Exception
            Me.Formatting1.SampleValue = 12345.98
        End Try
    End Sub

    ''' <summary>
    ''' Rules1 receives the columns on each entry, so it sees those of the latest selected
    ''' connection.
    ''' </summary>
    Private Sub TabPage3_Enter1(sender As Object, e As System.EventArgs) Handles TabPage3.Enter
        Me.Rules1.Columns = _Columns
    End Sub

    ''' <summary>
    ''' Widens the dropdown to fit the longest item text. The width never shrinks below its current
    ''' value. When there are more items than MaxDropDownItems, room for the scroll bar is added.
    ''' Example: with a width of 120, a longest text measuring 150 and a 17-pixel scroll bar, the
    ''' new width is 167.
    ''' </summary>
    Private Sub ComboBoxConnections_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxConnections.DropDown
        ' Based on: http://support.microsoft.com/kb/312987 with small changes ;)
        Dim senderComboBox As ComboBox = CType(sender, ComboBox)
        Dim width As Integer = senderComboBox.DropDownWidth
        Dim g As Graphics = senderComboBox.CreateGraphics()
        Dim font As Font = senderComboBox.Font
        Dim vertScrollBarWidth As Integer = CType(IIf((senderComboBox.Items.Count > senderComboBox.MaxDropDownItems),
        System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0), Integer)

        Dim newWidth As Integer
        ' The loop casts each item to String, which holds because ShapeTable_Shown adds only
        ' display names.
        For Each s As String In CType(sender, ComboBox).Items
            newWidth = CType(g.MeasureString(s, font).Width, Integer) + vertScrollBarWidth
            If width < newWidth Then
                width = newWidth
            End If
        Next
        g.Dispose()
        senderComboBox.DropDownWidth = width
    End Sub

    Private Sub ComboBoxConnections_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBoxConnections.SelectedIndexChanged

        ' Columns are fetched only when both a server and a server name were given. Otherwise
        ' _Columns keeps its previous contents.
        If _dataserver IsNot Nothing AndAlso _dataservername IsNot Nothing Then
            Dim table As System.Data.DataTable = _dataserver.GetData(_dataservername, Me._DataConnections(Me.ComboBoxConnections.SelectedIndex).ID)

            _Columns.Clear()
            For Each column As System.Data.DataColumn In table.Columns
                _Columns.Add(column)
            Next
        End If

    End Sub

#End Region


    ''' <summary>
    ''' The range-selection tip is considered only when a range, not the whole table, was selected,
    ''' and only for the second and third tabs. Like the load tip, it is gated by the saved setting
    ''' and an instance flag cleared before showing.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        If _ProductCapabilities_ShowFormTips Then
            If _RangeSelected Then
                Select Case TabControl1.SelectedIndex

                    Case 1, 2
                        If My.Settings.ShowTipShapeTableRangeSelection And Instance_ShowTipShapeTableRangeSelection Then
                            Instance_ShowTipShapeTableRangeSelection = False
                            Dim frmTip As New FormTip
                            frmTip.Tip = "You did not select the entire table before opening these properties.  It is important to know that you only have a range of cells selected. " & vbCrLf & vbCrLf & _
                                "It is important to understand that the formatting and rules you set here, are not applied to all cells of the table but only applied to the cells of your selection. " & vbCrLf
                            If frmTip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                                If frmTip.DoNotShowAnymore Then
                                    My.Settings.ShowTipShapeTableRangeSelection = False
                                    My.Settings.Save()
                                End If
                            End If
                            frmTip.Dispose()
                        End If

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the column label and text box enabled only while the special column selection is
    ''' checked.
    ''' </summary>
    Private Sub CheckBoxSpecialColumnSelection_CheckedChanged(sender As Object, e As System.EventArgs) Handles CheckBoxSpecialColumnSelection.CheckedChanged
        SetControls()
    End Sub

End Class
