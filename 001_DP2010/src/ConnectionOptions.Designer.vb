<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConnectionOptions))
        Me.GroupBoxRows = New System.Windows.Forms.GroupBox()
        Me.LabelServerSideFirstRows = New System.Windows.Forms.Label()
        Me.NumericUpDownServerSideFirstRows = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxSpecialRowSelection = New System.Windows.Forms.CheckBox()
        Me.NumericUpDownRowSelectionStartPosition = New System.Windows.Forms.NumericUpDown()
        Me.LabelRowSelectionNumberOfRows = New System.Windows.Forms.Label()
        Me.NumericUpDownRowSelectionNumberOfRows = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxAddRowNumbers = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRandomizeRows = New System.Windows.Forms.CheckBox()
        Me.GroupBoxColumns = New System.Windows.Forms.GroupBox()
        Me.CheckBoxSpecialColumnSelection = New System.Windows.Forms.CheckBox()
        Me.TextBoxColumnSelection = New System.Windows.Forms.TextBox()
        Me.CheckBoxColumnsRightToLeft = New System.Windows.Forms.CheckBox()
        Me.GroupBoxSort = New System.Windows.Forms.GroupBox()
        Me.CheckBoxSortData = New System.Windows.Forms.CheckBox()
        Me.ComboBoxSortColumn1 = New System.Windows.Forms.ComboBox()
        Me.ComboBoxSortAD1 = New System.Windows.Forms.ComboBox()
        Me.ComboBoxSortColumn2 = New System.Windows.Forms.ComboBox()
        Me.ComboBoxSortAD2 = New System.Windows.Forms.ComboBox()
        Me.ComboBoxSortColumn3 = New System.Windows.Forms.ComboBox()
        Me.ComboBoxSortAD3 = New System.Windows.Forms.ComboBox()
        Me.GroupBoxFilter = New System.Windows.Forms.GroupBox()
        Me.CheckBoxFilter = New System.Windows.Forms.CheckBox()
        Me.TextBoxFilterText = New System.Windows.Forms.TextBox()
        Me.GroupBoxText = New System.Windows.Forms.GroupBox()
        Me.CheckBoxRemoveHTML = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRemoveLineFeeds = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDoNotRefreshBetween = New System.Windows.Forms.CheckBox()
        Me.DateTimePickerDoNotRefreshBetweenBegin = New System.Windows.Forms.DateTimePicker()
        Me.LabelAnd = New System.Windows.Forms.Label()
        Me.DateTimePickerDoNotRefreshBetweenEnd = New System.Windows.Forms.DateTimePicker()
        Me.GroupBoxQuery = New System.Windows.Forms.GroupBox()
        Me.LabelTimeOut = New System.Windows.Forms.Label()
        Me.NumericUpDownTimeOut = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxIncludeBodies = New System.Windows.Forms.CheckBox()
        Me.CheckBoxIncludeRecurrences = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GroupBoxRows.SuspendLayout()
        Me.GroupBoxColumns.SuspendLayout()
        Me.GroupBoxSort.SuspendLayout()
        Me.GroupBoxFilter.SuspendLayout()
        Me.GroupBoxText.SuspendLayout()
        Me.GroupBoxQuery.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.NumericUpDownServerSideFirstRows, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRowSelectionStartPosition, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownRowSelectionNumberOfRows, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownTimeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBoxRows
        '
        Me.GroupBoxRows.Controls.Add(Me.LabelServerSideFirstRows)
        Me.GroupBoxRows.Controls.Add(Me.NumericUpDownServerSideFirstRows)
        Me.GroupBoxRows.Controls.Add(Me.CheckBoxSpecialRowSelection)
        Me.GroupBoxRows.Controls.Add(Me.NumericUpDownRowSelectionStartPosition)
        Me.GroupBoxRows.Controls.Add(Me.LabelRowSelectionNumberOfRows)
        Me.GroupBoxRows.Controls.Add(Me.NumericUpDownRowSelectionNumberOfRows)
        Me.GroupBoxRows.Controls.Add(Me.CheckBoxAddRowNumbers)
        Me.GroupBoxRows.Controls.Add(Me.CheckBoxRandomizeRows)
        Me.GroupBoxRows.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxRows.Size = New System.Drawing.Size(460, 118)
        Me.GroupBoxRows.TabStop = False
        Me.GroupBoxRows.Text = "Rows"
        Me.GroupBoxRows.Name = "GroupBoxRows"
        Me.GroupBoxRows.TabIndex = 0
        '
        'LabelServerSideFirstRows
        '
        Me.LabelServerSideFirstRows.AutoSize = True
        Me.LabelServerSideFirstRows.Location = New System.Drawing.Point(6, 22)
        Me.LabelServerSideFirstRows.Text = "Read only the first rows (0 reads all):"
        Me.LabelServerSideFirstRows.Name = "LabelServerSideFirstRows"
        Me.LabelServerSideFirstRows.TabIndex = 0
        '
        'NumericUpDownServerSideFirstRows
        '
        Me.NumericUpDownServerSideFirstRows.Location = New System.Drawing.Point(300, 20)
        Me.NumericUpDownServerSideFirstRows.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.NumericUpDownServerSideFirstRows.Size = New System.Drawing.Size(80, 20)
        Me.NumericUpDownServerSideFirstRows.Name = "NumericUpDownServerSideFirstRows"
        Me.NumericUpDownServerSideFirstRows.TabIndex = 1
        '
        'CheckBoxSpecialRowSelection
        '
        Me.CheckBoxSpecialRowSelection.AutoSize = True
        Me.CheckBoxSpecialRowSelection.Location = New System.Drawing.Point(9, 47)
        Me.CheckBoxSpecialRowSelection.Text = "Keep only the rows from"
        Me.CheckBoxSpecialRowSelection.UseVisualStyleBackColor = True
        Me.CheckBoxSpecialRowSelection.Name = "CheckBoxSpecialRowSelection"
        Me.CheckBoxSpecialRowSelection.TabIndex = 2
        '
        'NumericUpDownRowSelectionStartPosition
        '
        Me.NumericUpDownRowSelectionStartPosition.Location = New System.Drawing.Point(160, 46)
        Me.NumericUpDownRowSelectionStartPosition.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.NumericUpDownRowSelectionStartPosition.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowSelectionStartPosition.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRowSelectionStartPosition.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownRowSelectionStartPosition.Name = "NumericUpDownRowSelectionStartPosition"
        Me.NumericUpDownRowSelectionStartPosition.TabIndex = 3
        '
        'LabelRowSelectionNumberOfRows
        '
        Me.LabelRowSelectionNumberOfRows.AutoSize = True
        Me.LabelRowSelectionNumberOfRows.Location = New System.Drawing.Point(226, 48)
        Me.LabelRowSelectionNumberOfRows.Text = "number of rows (0 keeps all):"
        Me.LabelRowSelectionNumberOfRows.Name = "LabelRowSelectionNumberOfRows"
        Me.LabelRowSelectionNumberOfRows.TabIndex = 4
        '
        'NumericUpDownRowSelectionNumberOfRows
        '
        Me.NumericUpDownRowSelectionNumberOfRows.Location = New System.Drawing.Point(380, 46)
        Me.NumericUpDownRowSelectionNumberOfRows.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.NumericUpDownRowSelectionNumberOfRows.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownRowSelectionNumberOfRows.Name = "NumericUpDownRowSelectionNumberOfRows"
        Me.NumericUpDownRowSelectionNumberOfRows.TabIndex = 5
        '
        'CheckBoxAddRowNumbers
        '
        Me.CheckBoxAddRowNumbers.AutoSize = True
        Me.CheckBoxAddRowNumbers.Location = New System.Drawing.Point(9, 72)
        Me.CheckBoxAddRowNumbers.Text = "Add a column with row numbers"
        Me.CheckBoxAddRowNumbers.UseVisualStyleBackColor = True
        Me.CheckBoxAddRowNumbers.Name = "CheckBoxAddRowNumbers"
        Me.CheckBoxAddRowNumbers.TabIndex = 6
        '
        'CheckBoxRandomizeRows
        '
        Me.CheckBoxRandomizeRows.AutoSize = True
        Me.CheckBoxRandomizeRows.Location = New System.Drawing.Point(9, 94)
        Me.CheckBoxRandomizeRows.Text = "Put the rows in random order"
        Me.CheckBoxRandomizeRows.UseVisualStyleBackColor = True
        Me.CheckBoxRandomizeRows.Name = "CheckBoxRandomizeRows"
        Me.CheckBoxRandomizeRows.TabIndex = 7
        '
        'GroupBoxColumns
        '
        Me.GroupBoxColumns.Controls.Add(Me.CheckBoxSpecialColumnSelection)
        Me.GroupBoxColumns.Controls.Add(Me.TextBoxColumnSelection)
        Me.GroupBoxColumns.Controls.Add(Me.CheckBoxColumnsRightToLeft)
        Me.GroupBoxColumns.Location = New System.Drawing.Point(12, 136)
        Me.GroupBoxColumns.Size = New System.Drawing.Size(460, 70)
        Me.GroupBoxColumns.TabStop = False
        Me.GroupBoxColumns.Text = "Columns"
        Me.GroupBoxColumns.Name = "GroupBoxColumns"
        Me.GroupBoxColumns.TabIndex = 1
        '
        'CheckBoxSpecialColumnSelection
        '
        Me.CheckBoxSpecialColumnSelection.AutoSize = True
        Me.CheckBoxSpecialColumnSelection.Location = New System.Drawing.Point(9, 20)
        Me.CheckBoxSpecialColumnSelection.Text = "Keep only the columns (e.g. 1, 3, 5-7):"
        Me.CheckBoxSpecialColumnSelection.UseVisualStyleBackColor = True
        Me.CheckBoxSpecialColumnSelection.Name = "CheckBoxSpecialColumnSelection"
        Me.CheckBoxSpecialColumnSelection.TabIndex = 0
        '
        'TextBoxColumnSelection
        '
        Me.TextBoxColumnSelection.Location = New System.Drawing.Point(250, 18)
        Me.TextBoxColumnSelection.Size = New System.Drawing.Size(190, 20)
        Me.TextBoxColumnSelection.Name = "TextBoxColumnSelection"
        Me.TextBoxColumnSelection.TabIndex = 1
        '
        'CheckBoxColumnsRightToLeft
        '
        Me.CheckBoxColumnsRightToLeft.AutoSize = True
        Me.CheckBoxColumnsRightToLeft.Location = New System.Drawing.Point(9, 44)
        Me.CheckBoxColumnsRightToLeft.Text = "Columns from right to left"
        Me.CheckBoxColumnsRightToLeft.UseVisualStyleBackColor = True
        Me.CheckBoxColumnsRightToLeft.Name = "CheckBoxColumnsRightToLeft"
        Me.CheckBoxColumnsRightToLeft.TabIndex = 2
        '
        'GroupBoxSort
        '
        Me.GroupBoxSort.Controls.Add(Me.CheckBoxSortData)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortColumn1)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortAD1)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortColumn2)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortAD2)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortColumn3)
        Me.GroupBoxSort.Controls.Add(Me.ComboBoxSortAD3)
        Me.GroupBoxSort.Location = New System.Drawing.Point(12, 212)
        Me.GroupBoxSort.Size = New System.Drawing.Size(460, 110)
        Me.GroupBoxSort.TabStop = False
        Me.GroupBoxSort.Text = "Sort"
        Me.GroupBoxSort.Name = "GroupBoxSort"
        Me.GroupBoxSort.TabIndex = 2
        '
        'CheckBoxSortData
        '
        Me.CheckBoxSortData.AutoSize = True
        Me.CheckBoxSortData.Location = New System.Drawing.Point(9, 20)
        Me.CheckBoxSortData.Text = "Sort the data on"
        Me.CheckBoxSortData.UseVisualStyleBackColor = True
        Me.CheckBoxSortData.Name = "CheckBoxSortData"
        Me.CheckBoxSortData.TabIndex = 0
        '
        'ComboBoxSortColumn1
        '
        Me.ComboBoxSortColumn1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortColumn1.FormattingEnabled = True
        Me.ComboBoxSortColumn1.Location = New System.Drawing.Point(130, 18)
        Me.ComboBoxSortColumn1.Size = New System.Drawing.Size(200, 21)
        Me.ComboBoxSortColumn1.Name = "ComboBoxSortColumn1"
        Me.ComboBoxSortColumn1.TabIndex = 1
        '
        'ComboBoxSortAD1
        '
        Me.ComboBoxSortAD1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortAD1.FormattingEnabled = True
        Me.ComboBoxSortAD1.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.ComboBoxSortAD1.Location = New System.Drawing.Point(340, 18)
        Me.ComboBoxSortAD1.Size = New System.Drawing.Size(100, 21)
        Me.ComboBoxSortAD1.Name = "ComboBoxSortAD1"
        Me.ComboBoxSortAD1.TabIndex = 2
        '
        'ComboBoxSortColumn2
        '
        Me.ComboBoxSortColumn2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortColumn2.FormattingEnabled = True
        Me.ComboBoxSortColumn2.Location = New System.Drawing.Point(130, 45)
        Me.ComboBoxSortColumn2.Size = New System.Drawing.Size(200, 21)
        Me.ComboBoxSortColumn2.Name = "ComboBoxSortColumn2"
        Me.ComboBoxSortColumn2.TabIndex = 3
        '
        'ComboBoxSortAD2
        '
        Me.ComboBoxSortAD2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortAD2.FormattingEnabled = True
        Me.ComboBoxSortAD2.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.ComboBoxSortAD2.Location = New System.Drawing.Point(340, 45)
        Me.ComboBoxSortAD2.Size = New System.Drawing.Size(100, 21)
        Me.ComboBoxSortAD2.Name = "ComboBoxSortAD2"
        Me.ComboBoxSortAD2.TabIndex = 4
        '
        'ComboBoxSortColumn3
        '
        Me.ComboBoxSortColumn3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortColumn3.FormattingEnabled = True
        Me.ComboBoxSortColumn3.Location = New System.Drawing.Point(130, 72)
        Me.ComboBoxSortColumn3.Size = New System.Drawing.Size(200, 21)
        Me.ComboBoxSortColumn3.Name = "ComboBoxSortColumn3"
        Me.ComboBoxSortColumn3.TabIndex = 5
        '
        'ComboBoxSortAD3
        '
        Me.ComboBoxSortAD3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortAD3.FormattingEnabled = True
        Me.ComboBoxSortAD3.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.ComboBoxSortAD3.Location = New System.Drawing.Point(340, 72)
        Me.ComboBoxSortAD3.Size = New System.Drawing.Size(100, 21)
        Me.ComboBoxSortAD3.Name = "ComboBoxSortAD3"
        Me.ComboBoxSortAD3.TabIndex = 6
        '
        'GroupBoxFilter
        '
        Me.GroupBoxFilter.Controls.Add(Me.CheckBoxFilter)
        Me.GroupBoxFilter.Controls.Add(Me.TextBoxFilterText)
        Me.GroupBoxFilter.Location = New System.Drawing.Point(12, 328)
        Me.GroupBoxFilter.Size = New System.Drawing.Size(460, 50)
        Me.GroupBoxFilter.TabStop = False
        Me.GroupBoxFilter.Text = "Filter"
        Me.GroupBoxFilter.Name = "GroupBoxFilter"
        Me.GroupBoxFilter.TabIndex = 3
        '
        'CheckBoxFilter
        '
        Me.CheckBoxFilter.AutoSize = True
        Me.CheckBoxFilter.Location = New System.Drawing.Point(9, 20)
        Me.CheckBoxFilter.Text = "Keep the rows where"
        Me.CheckBoxFilter.UseVisualStyleBackColor = True
        Me.CheckBoxFilter.Name = "CheckBoxFilter"
        Me.CheckBoxFilter.TabIndex = 0
        '
        'TextBoxFilterText
        '
        Me.TextBoxFilterText.Location = New System.Drawing.Point(150, 18)
        Me.TextBoxFilterText.Size = New System.Drawing.Size(290, 20)
        Me.TextBoxFilterText.Name = "TextBoxFilterText"
        Me.TextBoxFilterText.TabIndex = 1
        '
        'GroupBoxText
        '
        Me.GroupBoxText.Controls.Add(Me.CheckBoxRemoveHTML)
        Me.GroupBoxText.Controls.Add(Me.CheckBoxRemoveLineFeeds)
        Me.GroupBoxText.Controls.Add(Me.CheckBoxDoNotRefreshBetween)
        Me.GroupBoxText.Controls.Add(Me.DateTimePickerDoNotRefreshBetweenBegin)
        Me.GroupBoxText.Controls.Add(Me.LabelAnd)
        Me.GroupBoxText.Controls.Add(Me.DateTimePickerDoNotRefreshBetweenEnd)
        Me.GroupBoxText.Location = New System.Drawing.Point(12, 384)
        Me.GroupBoxText.Size = New System.Drawing.Size(460, 82)
        Me.GroupBoxText.TabStop = False
        Me.GroupBoxText.Text = "Text and refresh"
        Me.GroupBoxText.Name = "GroupBoxText"
        Me.GroupBoxText.TabIndex = 4
        '
        'CheckBoxRemoveHTML
        '
        Me.CheckBoxRemoveHTML.AutoSize = True
        Me.CheckBoxRemoveHTML.Location = New System.Drawing.Point(9, 20)
        Me.CheckBoxRemoveHTML.Text = "Remove HTML tags"
        Me.CheckBoxRemoveHTML.UseVisualStyleBackColor = True
        Me.CheckBoxRemoveHTML.Name = "CheckBoxRemoveHTML"
        Me.CheckBoxRemoveHTML.TabIndex = 0
        '
        'CheckBoxRemoveLineFeeds
        '
        Me.CheckBoxRemoveLineFeeds.AutoSize = True
        Me.CheckBoxRemoveLineFeeds.Location = New System.Drawing.Point(200, 20)
        Me.CheckBoxRemoveLineFeeds.Text = "Remove line feeds"
        Me.CheckBoxRemoveLineFeeds.UseVisualStyleBackColor = True
        Me.CheckBoxRemoveLineFeeds.Name = "CheckBoxRemoveLineFeeds"
        Me.CheckBoxRemoveLineFeeds.TabIndex = 1
        '
        'CheckBoxDoNotRefreshBetween
        '
        Me.CheckBoxDoNotRefreshBetween.AutoSize = True
        Me.CheckBoxDoNotRefreshBetween.Location = New System.Drawing.Point(9, 50)
        Me.CheckBoxDoNotRefreshBetween.Text = "Do not refresh between"
        Me.CheckBoxDoNotRefreshBetween.UseVisualStyleBackColor = True
        Me.CheckBoxDoNotRefreshBetween.Name = "CheckBoxDoNotRefreshBetween"
        Me.CheckBoxDoNotRefreshBetween.TabIndex = 2
        '
        'DateTimePickerDoNotRefreshBetweenBegin
        '
        Me.DateTimePickerDoNotRefreshBetweenBegin.CustomFormat = "HH:mm"
        Me.DateTimePickerDoNotRefreshBetweenBegin.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerDoNotRefreshBetweenBegin.Location = New System.Drawing.Point(160, 48)
        Me.DateTimePickerDoNotRefreshBetweenBegin.ShowUpDown = True
        Me.DateTimePickerDoNotRefreshBetweenBegin.Size = New System.Drawing.Size(70, 20)
        Me.DateTimePickerDoNotRefreshBetweenBegin.Name = "DateTimePickerDoNotRefreshBetweenBegin"
        Me.DateTimePickerDoNotRefreshBetweenBegin.TabIndex = 3
        '
        'LabelAnd
        '
        Me.LabelAnd.AutoSize = True
        Me.LabelAnd.Location = New System.Drawing.Point(238, 51)
        Me.LabelAnd.Text = "and"
        Me.LabelAnd.Name = "LabelAnd"
        Me.LabelAnd.TabIndex = 4
        '
        'DateTimePickerDoNotRefreshBetweenEnd
        '
        Me.DateTimePickerDoNotRefreshBetweenEnd.CustomFormat = "HH:mm"
        Me.DateTimePickerDoNotRefreshBetweenEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerDoNotRefreshBetweenEnd.Location = New System.Drawing.Point(268, 48)
        Me.DateTimePickerDoNotRefreshBetweenEnd.ShowUpDown = True
        Me.DateTimePickerDoNotRefreshBetweenEnd.Size = New System.Drawing.Size(70, 20)
        Me.DateTimePickerDoNotRefreshBetweenEnd.Name = "DateTimePickerDoNotRefreshBetweenEnd"
        Me.DateTimePickerDoNotRefreshBetweenEnd.TabIndex = 5
        '
        'GroupBoxQuery
        '
        Me.GroupBoxQuery.Controls.Add(Me.LabelTimeOut)
        Me.GroupBoxQuery.Controls.Add(Me.NumericUpDownTimeOut)
        Me.GroupBoxQuery.Controls.Add(Me.CheckBoxIncludeBodies)
        Me.GroupBoxQuery.Controls.Add(Me.CheckBoxIncludeRecurrences)
        Me.GroupBoxQuery.Location = New System.Drawing.Point(12, 472)
        Me.GroupBoxQuery.Size = New System.Drawing.Size(460, 46)
        Me.GroupBoxQuery.TabStop = False
        Me.GroupBoxQuery.Text = "Query"
        Me.GroupBoxQuery.Name = "GroupBoxQuery"
        Me.GroupBoxQuery.TabIndex = 5
        '
        'LabelTimeOut
        '
        Me.LabelTimeOut.AutoSize = True
        Me.LabelTimeOut.Location = New System.Drawing.Point(6, 20)
        Me.LabelTimeOut.Text = "Time-out (seconds):"
        Me.LabelTimeOut.Name = "LabelTimeOut"
        Me.LabelTimeOut.TabIndex = 0
        '
        'NumericUpDownTimeOut
        '
        Me.NumericUpDownTimeOut.Location = New System.Drawing.Point(120, 18)
        Me.NumericUpDownTimeOut.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.NumericUpDownTimeOut.Size = New System.Drawing.Size(60, 20)
        Me.NumericUpDownTimeOut.Name = "NumericUpDownTimeOut"
        Me.NumericUpDownTimeOut.TabIndex = 1
        '
        'CheckBoxIncludeBodies
        '
        Me.CheckBoxIncludeBodies.AutoSize = True
        Me.CheckBoxIncludeBodies.Location = New System.Drawing.Point(200, 19)
        Me.CheckBoxIncludeBodies.Text = "Include bodies"
        Me.CheckBoxIncludeBodies.UseVisualStyleBackColor = True
        Me.CheckBoxIncludeBodies.Name = "CheckBoxIncludeBodies"
        Me.CheckBoxIncludeBodies.TabIndex = 2
        '
        'CheckBoxIncludeRecurrences
        '
        Me.CheckBoxIncludeRecurrences.AutoSize = True
        Me.CheckBoxIncludeRecurrences.Location = New System.Drawing.Point(310, 19)
        Me.CheckBoxIncludeRecurrences.Text = "Include recurrences"
        Me.CheckBoxIncludeRecurrences.UseVisualStyleBackColor = True
        Me.CheckBoxIncludeRecurrences.Name = "CheckBoxIncludeRecurrences"
        Me.CheckBoxIncludeRecurrences.TabIndex = 3
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(326, 523)
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.Text = "OK"
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.TabIndex = 1
        '
        'ConnectionOptions
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(484, 562)
        Me.Controls.Add(Me.GroupBoxRows)
        Me.Controls.Add(Me.GroupBoxColumns)
        Me.Controls.Add(Me.GroupBoxSort)
        Me.Controls.Add(Me.GroupBoxFilter)
        Me.Controls.Add(Me.GroupBoxText)
        Me.Controls.Add(Me.GroupBoxQuery)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConnectionOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Advanced connection options"
        CType(Me.NumericUpDownServerSideFirstRows, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRowSelectionStartPosition, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownRowSelectionNumberOfRows, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownTimeOut, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRows.ResumeLayout(False)
        Me.GroupBoxRows.PerformLayout()
        Me.GroupBoxColumns.ResumeLayout(False)
        Me.GroupBoxColumns.PerformLayout()
        Me.GroupBoxSort.ResumeLayout(False)
        Me.GroupBoxSort.PerformLayout()
        Me.GroupBoxFilter.ResumeLayout(False)
        Me.GroupBoxFilter.PerformLayout()
        Me.GroupBoxText.ResumeLayout(False)
        Me.GroupBoxText.PerformLayout()
        Me.GroupBoxQuery.ResumeLayout(False)
        Me.GroupBoxQuery.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBoxRows As System.Windows.Forms.GroupBox
    Friend WithEvents LabelServerSideFirstRows As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownServerSideFirstRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxSpecialRowSelection As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDownRowSelectionStartPosition As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelRowSelectionNumberOfRows As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownRowSelectionNumberOfRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxAddRowNumbers As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRandomizeRows As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxColumns As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxSpecialColumnSelection As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxColumnSelection As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxColumnsRightToLeft As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxSort As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxSortData As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxSortColumn1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxSortAD1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxSortColumn2 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxSortAD2 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxSortColumn3 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxSortAD3 As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBoxFilter As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxFilter As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxFilterText As System.Windows.Forms.TextBox
    Friend WithEvents GroupBoxText As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxRemoveHTML As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRemoveLineFeeds As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDoNotRefreshBetween As System.Windows.Forms.CheckBox
    Friend WithEvents DateTimePickerDoNotRefreshBetweenBegin As System.Windows.Forms.DateTimePicker
    Friend WithEvents LabelAnd As System.Windows.Forms.Label
    Friend WithEvents DateTimePickerDoNotRefreshBetweenEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents GroupBoxQuery As System.Windows.Forms.GroupBox
    Friend WithEvents LabelTimeOut As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTimeOut As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxIncludeBodies As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxIncludeRecurrences As System.Windows.Forms.CheckBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
