' Fills a PowerPoint table shape from a DataTable and keeps it refreshed during a slide show. The
' constructor copies the data, applies the optional row selection, prunes the per-cell rules and
' parses the column selection; the DataTable setter repeats grouping (Bind), row filtering and
' column selection whenever new data arrives. Apply does the drawing: it resizes the table to the
' data or to one scroll page, writes the header and cell text, and runs formatting and rules for
' each cell through ApplyTableCell. A one-shot timer re-runs Apply when the table's slide is shown
' or comes next, while ScrollNextWorker pages through the rows in steps of the connection's scroll
' size. SlideProperties must be set before the first Apply or Alive, because the scrolling
' settings are read from it only once.
Imports System.Timers
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Namespace Runtime
Public Class Table
    ''' <summary>
    ''' One-shot timer behind AutoRefresh. _tmr_Elapsed restarts it when each tick finishes, so a
    ''' new tick cannot begin while the previous one is still running.
    ''' </summary>
    Private WithEvents _tmr As System.Timers.Timer
    Private _Shape As PowerPoint.Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Index of the slide that holds the shape, or -1 when the shape sits on the slide master;
    ''' _tmr_Elapsed treats -1 as showing on every slide.
    ''' </summary>
    Private _SlideNumber As Double
    Private _Designing As Boolean
    Private _SlideProperties As Slide
    Private _DataConnectionID As Double
    Private _CopyColumnNameInFirstRow As Boolean
    Private _AdjustNumberOfRows As Boolean
    Private _AdjustNumberOfColumns As Boolean
    Private _StartFillingRowsAt As Double
    Private _StartFillingColumnsAt As Double
    ''' <summary>
    ''' Per-cell formatting indexed by table row and column, both counted from 1. Apply grows this
    ''' array together with the table, so it stays at least as large as the rows and columns it
    ''' adds.
    ''' </summary>
    Private _Formatting(,) As DP2010.Design.Formatting.CellFormatting
    ''' <summary>
    ''' Per-cell rule lists, indexed like _Formatting. After CleanUpRules they hold only enabled
    ''' rules with an action, and no Otherwise rules once data is present.
    ''' </summary>
    Private _Rules(,) As System.Collections.Generic.List(Of DP2010.Design.Rule)
    ''' <summary>
    ''' At most one fallback rule per cell, filled by CleanUpRules from the rules marked Otherwise.
    ''' </summary>
    Private _OtherwiseRules(,) As DP2010.Design.Rule
    ''' <summary>
    ''' Rows and columns that are actually drawn, after grouping, row selection and column
    ''' selection.
    ''' </summary>
    Private _DataTable As DataTable
    ''' <summary>
    ''' Every row of the data, grouped by Bind but not cut by the row or column selection; rules are
    ''' evaluated against this table.
    ''' </summary>
    Private _FullDataTable As DataTable
    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted toward the next page step; ScrollNextWorker adds 1000 per call.
    ''' </summary>
    Private _ScrollWaited As Integer
    ''' <summary>
    ''' Time between page steps in milliseconds, taken from the connection's scroll time in seconds.
    ''' </summary>
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Zero-based index of the first data row on the current scroll page.
    ''' </summary>
    Private _ScrollPosition As Double
    ''' <summary>
    ''' Rows per page, which is also the number of rows each page step moves forward.
    ''' </summary>
    Private _ScrollSize As Double
    Private _ScrollingInfoCalculated As Boolean = False
    Private _SlideUpdateControl As PowerPoint.Shape
    ''' <summary>
    ''' Set by the caller. When True, this table advances the slide show after its scrolling wraps
    ''' back to the first page.
    ''' </summary>
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As PowerPoint.SlideShowWindow
    ''' <summary>
    ''' Timer interval in milliseconds; the setter turns 0 into this default.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
    Private _SpecialRowSelection As Boolean = False
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    ''' <summary>
    ''' Raw selection text of comma-separated column numbers and ranges, such as "1,3-5".
    ''' </summary>
    Private _ColumnSelection As String
    Private _ColumnSelectionApplied As Boolean = False
    ''' <summary>
    ''' Parsed selection: 1-based column numbers stored as strings, in the order given and without
    ''' duplicates.
    ''' </summary>
    Private _SelectedColumns As New System.Collections.Generic.List(Of String)
    Private _IntelligentRefreshing As Boolean = True

    ''' <summary>
    ''' The data is copied before any filtering, so the caller's table is never changed.
    ''' _FullDataTable keeps every row, while _DataTable may be cut down to the row selection.
    ''' </summary>
    Public Sub New(ByVal Designing As Boolean, ByRef Shape As PowerPoint.Shape, ByVal DataConnectionID As Double, ByVal CopyColumnNameInFirstRow As Boolean, ByVal AdjustNumberOfRows As Boolean, ByVal AdjustNumberOfColumns As Boolean, ByVal StartFillingRowsAt As Double, ByVal StartFillingColumnsAt As Double, SpecialRowSelection As Boolean, RowSelectionStartPosition As Double, RowSelectionNumberOfRows As Double, SpecialColumnSelection As Boolean, ColumnSelection As String, ByVal Formatting(,) As DP2010.Design.Formatting.CellFormatting, ByVal Rules(,) As System.Collections.Generic.List(Of DP2010.Design.Rule), ByVal DataTable As DataTable)
        _Designing = Designing

        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _CopyColumnNameInFirstRow = CopyColumnNameInFirstRow
        _AdjustNumberOfRows = AdjustNumberOfRows
        _AdjustNumberOfColumns = AdjustNumberOfColumns
        _StartFillingRowsAt = StartFillingRowsAt
        _StartFillingColumnsAt = StartFillingColumnsAt
        _SpecialRowSelection = SpecialRowSelection
        _RowSelectionStartPosition = RowSelectionStartPosition
        _RowSelectionNumberOfRows = RowSelectionNumberOfRows
        _SpecialColumnSelection = SpecialColumnSelection
        _ColumnSelection = ColumnSelection
        _Formatting = Formatting
        _Rules = Rules
        If DataTable IsNot Nothing Then
            _DataTable = DataTable.Copy
            _FullDataTable = DataTable.Copy
        End If
        ' The row selection is applied only to _DataTable. Rules still see all rows through
        ' _FullDataTable.
        If _SpecialRowSelection Then
            _DataTable = FilterSpecialRowSelection(_DataTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
        End If
        ' This must run after _DataTable is set, because CleanUpRules skips its column checks
        ' while the data is Nothing. It also requires _Rules to be at least as large as the
        ' shape's table.
        CleanUpRules()
        ' A shape on a slide records its slide index. A master shape records -1, so the timer
        ' refreshes it on any slide.
        If Not IsShapeOnMaster(_Shape) Then
            Dim objSlide As PowerPoint.Slide
            objSlide = _Shape.Parent
            _SlideNumber = objSlide.SlideIndex
        Else
            _SlideNumber = -1
        End If
        ' Worked example: "1,3-5,3" becomes "1","3","4","5". Non-numeric parts are ignored, and a
        ' repeated number is added only once.
        If _ColumnSelection <> "" Then
            _SelectedColumns = New System.Collections.Generic.List(Of String)
            For Each Selection In _ColumnSelection.Split(",")
                If Not Selection.Contains("-") Then
                    If IsNumeric(Selection) Then
                        Dim NewColumn As Integer = Convert.ToInt32(Selection)
                        If Not _SelectedColumns.Contains(NewColumn.ToString) Then _SelectedColumns.Add(NewColumn.ToString)
                    End If
                Else
                    Dim NewColumns = Selection.Split("-")
                    ' Only "a-b" with exactly one dash counts, and both ends must be positive
                    ' numbers. "0-2" and "x-3" add nothing, and a reversed range such as "5-3"
                    ' runs no loop passes.
                    If NewColumns.GetUpperBound(0) = 1 Then
                        Dim BeginColumn As Integer = -1
                        Dim EndColumn As Integer = -1
                        If IsNumeric(NewColumns(0)) Then BeginColumn = Convert.ToInt32(NewColumns(0))
                        If IsNumeric(NewColumns(1)) Then EndColumn = Convert.ToInt32(NewColumns(1))
                        If BeginColumn > 0 And EndColumn > 0 Then
                            For NewColumn = BeginColumn To EndColumn
                                If Not _SelectedColumns.Contains(NewColumn.ToString) Then _SelectedColumns.Add(NewColumn.ToString)
                            Next
                        End If
                    End If
                End If
            Next
        End If
        ' Reads the presentation's IntelligentRefreshing setting. When it is False, _tmr_Elapsed
        ' refreshes even when this slide is neither shown nor next.
        Dim objPresentation As PowerPoint.Presentation = _Shape.Parent.parent
        Dim PresentationA As New Presentation(objPresentation, Nothing)
        _IntelligentRefreshing = PresentationA.IntelligentRefreshing
    End Sub

    ''' <summary>
    ''' Replaces both tables with the grouped form of _FullDataTable for the matching connection. It
    ''' does nothing while the data is empty or SlideProperties has not been set.
    ''' </summary>
    Public Sub Bind()
        If _DataTable IsNot Nothing AndAlso _SlideProperties IsNot Nothing AndAlso _DataTable.Rows.Count > 0 Then
            If _SlideProperties.SlideDataConnections IsNot Nothing Then
                For Each Connection In _SlideProperties.SlideDataConnections
                    If _DataConnectionID = Connection.ID Then
                        _DataTable = GroupByDataTable(_DataConnectionID, _FullDataTable, Connection)
                        ' The grouped result becomes the new full table, so the later row
                        ' selection and the rules both work on grouped rows.
                        _FullDataTable = _DataTable.Copy
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prunes each cell's rule list in place and moves Otherwise rules into _OtherwiseRules.
    ''' </summary>
    Private Sub CleanUpRules()
        ' Upper bounds equal the row and column counts, so 1-based table positions fit and index 0
        ' stays unused.
        ReDim _OtherwiseRules(_Shape.Table.Rows.Count, _Shape.Table.Columns.Count)
        For RowNr = 1 To _Shape.Table.Rows.Count
            For ColNr = 1 To _Shape.Table.Columns.Count
                Dim Rules As System.Collections.Generic.List(Of DP2010.Design.Rule) = _Rules(RowNr, ColNr)
                If Rules IsNot Nothing Then
                    ' The list is walked backward, so removing an entry never shifts an entry that
                    ' has not been visited yet.
                    For n = Rules.Count - 1 To 0 Step -1
                        Dim Rule As DP2010.Design.Rule = Rules(n)
                        If Not Rule.Enabled Then
                            Rules.Remove(Rule)
                            Continue For
                        End If
                        ' Without data, only disabled rules are removed, and Otherwise rules stay
                        ' in the ordinary list.
                        If _DataTable IsNot Nothing Then
                            ' A rule whose condition names a column that is absent from the data
                            ' is dropped.
                            If Not _DataTable.Columns.Contains(Rule.RuleCondition.Column) Then
                                Rules.Remove(Rule)
                                Continue For
                            End If
                            ' A rule that sets neither back colour, fore colour nor visibility
                            ' would have no effect, so it is dropped.
                            If Rule.RuleAction.SetBackColor = False And Rule.RuleAction.SetForeColor = False And Rule.RuleAction.SetVisibility = False Then
                                Rules.Remove(Rule)
                                Continue For
                            End If
                            ' Because the walk runs backward, when a cell has several Otherwise
                            ' rules, the one earliest in the list is written last and is the one
                            ' kept.
                            If Rule.Otherwise Then
                                _OtherwiseRules(RowNr, ColNr) = Rule
                                Rules.Remove(Rule)
                                Continue For
                            End If
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    Public WriteOnly Property SlideProperties() As Slide
        Set(ByVal value As Slide)
            _SlideProperties = value
        End Set
    End Property
    Public WriteOnly Property SlideShowWindow() As PowerPoint.SlideShowWindow
        Set(ByVal value As PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    Public WriteOnly Property SlideUpdateControl() As PowerPoint.Shape
        Set(ByVal value As PowerPoint.Shape)
            _SlideUpdateControl = value
        End Set
    End Property

    Public ReadOnly Property DataConnectionID As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    ''' <summary>
    ''' The steps run in order: store the new data, keep a full copy, group it (Bind), apply the row
    ''' selection, then redo the column selection. value must not be Nothing, because Copy is called
    ''' on it.
    ''' </summary>
    Public WriteOnly Property DataTable As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value
            _FullDataTable = value.Copy
            Bind()
            If _SpecialRowSelection Then
                _DataTable = FilterSpecialRowSelection(_DataTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
            End If
            ' Column numbers refer to the new table, so the selection has to run again even if it
            ' already ran on the old data.
            _ColumnSelectionApplied = False
            ApplyColumnSelection()
        End Set
    End Property

    Public Property Shape() As PowerPoint.Shape
        Get
            Return _Shape
        End Get
        Set(value As PowerPoint.Shape)
            _Shape = value
        End Set
    End Property

    ''' <summary>
    ''' Refresh interval in milliseconds. It takes effect only when AutoRefresh is next set to True,
    ''' because the interval is passed in when the timer is created.
    ''' </summary>
    Public Property AutoRefreshRate() As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(ByVal value As Double)
            _AutoRefreshRate = value
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property

    ''' <summary>
    ''' With AutoReset off, the timer reports Enabled as False from the moment it fires until
    ''' _tmr_Elapsed restarts it. During a refresh this property can therefore read False.
    ''' </summary>
    Public Property AutoRefresh() As Boolean
        Get
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(value As Boolean)
            If value = True Then
                ' Setting True again throws away the old timer and builds a new one, so a changed
                ' AutoRefreshRate is picked up.
                If _tmr IsNot Nothing Then _tmr.Dispose()
                If AutoRefreshRate = 0 Then
                    _tmr = New System.Timers.Timer(1000)
                Else
                    _tmr = New System.Timers.Timer(AutoRefreshRate)
                End If
                ' One-shot: each tick is rescheduled by the Finally block of _tmr_Elapsed rather
                ' than by the timer itself.
                _tmr.AutoReset = False
                _tmr.Start()
            Else
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property

    Public Property FirstShapeOnSlideOfMasterScrollingConnection As Boolean
        Get
            Return _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(ByVal value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new table that holds only the selected columns, in selection order; "3,1" puts the
    ''' third column first. A number past the last column, or a duplicate column name, throws inside
    ''' the empty Catch and is skipped.
    ''' </summary>
    Private Sub ApplyColumnSelection()
        If _DataTable IsNot Nothing AndAlso _DataTable.Columns.Count > 0 Then
            If _SpecialColumnSelection And Not _ColumnSelectionApplied Then
                If _SelectedColumns IsNot Nothing AndAlso _SelectedColumns.Count > 0 Then
                    Dim NewDataTable As New DataTable
                    For Each SelectedColumn In _SelectedColumns
                        Try
                            Dim Column As DataColumn = _DataTable.Columns(CInt(SelectedColumn) - 1)
                            NewDataTable.Columns.Add(Column.ColumnName, Column.DataType)
                        Catch ex As Exception
                        End Try
                    Next
                    ' Values are copied by column name into the narrower table. A row that fails
                    ' to copy is left out.
                    For Each ExistingRow As DataRow In _DataTable.Rows
                        Try
                            Dim NewRow As DataRow = NewDataTable.NewRow
                            For Each Column As DataColumn In NewDataTable.Columns
                                Try
                                    NewRow(Column.ColumnName) = ExistingRow(Column.ColumnName)
                                Catch ex As Exception
                                End Try
                            Next
                            NewDataTable.Rows.Add(NewRow)
                        Catch ex As Exception
                        End Try
                    Next
                    _DataTable = NewDataTable
                End If
            End If
        End If
        ' The flag is set even when no selection was made, so this work runs once per data load.
        ' The DataTable setter clears it again.
        _ColumnSelectionApplied = True
    End Sub

    ''' <summary>
    ''' Empties the cells the data fills, from StartFillingRowsAt and StartFillingColumnsAt to the
    ''' table's end, so the saved file holds no data; the next Apply fills them again.
    ''' </summary>
    Public Sub BlankOnSave_Set()
        If _Shape Is Nothing OrElse Not CBool(_Shape.HasTable) Then Exit Sub
        ' Math.Max treats a start of 0 or less as the first row or column. CInt rounds the stored
        ' Double start values.
        For r As Integer = Math.Max(1, CInt(_StartFillingRowsAt)) To _Shape.Table.Rows.Count
            For c As Integer = Math.Max(1, CInt(_StartFillingColumnsAt)) To _Shape.Table.Columns.Count
                _Shape.Table.Cell(r, c).Shape.TextFrame.TextRange.Text = ""
            Next
        Next
    End Sub

    ''' <summary>
    ''' Redraws the table from _DataTable. Every failure is logged rather than thrown, which can
    ''' leave the table partly updated.
    ''' </summary>
    Public Sub Apply()
        ' The position is read once at the start, so the row count, the rows drawn and the rule
        ' row numbers all come from one page.
        Dim OldScollPosition = _ScrollPosition

        Try
            If _Shape IsNot Nothing Then
                ' Locks on the shape object, so timer ticks and other callers of Apply for the
                ' same shape run one at a time.
                SyncLock _Shape
                    ' Filled lazily, so a table that was never made Alive still picks up its
                    ' scroll settings and column selection on its first Apply.
                    If _ScrollingInfoCalculated = False Then CalculateScrollingInfo()
                    If _ColumnSelectionApplied = False Then ApplyColumnSelection()
                    LogMessageToFile("Table " & _Shape.Name & " Apply ")
                    If _DataTable IsNot Nothing Then
                        ' A table with neither rows nor columns is skipped by throwing; the outer
                        ' Catch logs the message.
                        If _DataTable.Rows.Count = 0 And _DataTable.Columns.Count = 0 Then
                            Throw New Exception("Table " & _Shape.Name & " contains no rows and no columns. Skipping shape. ")
                        End If
                        Dim ShapeID As String = Shape.Name
                        If Not IsShapeOnMaster(Shape) Then
                            ShapeID = Shape.Name & " at slide " & Shape.Parent.slideindex
                        Else
                            ShapeID = Shape.Name & " at slide master "
                        End If

                        Dim CountOfTableRows As Integer = _Shape.Table.Rows.Count
                        Dim CountOfTableCols As Integer = _Shape.Table.Columns.Count

                        ' The table height is set either to one scroll page or to all the data
                        ' rows, in both cases plus the rows above StartFillingRowsAt.
                        If _AdjustNumberOfRows Or Me._WillScroll Then
                            Dim NewCount As Integer
                            Dim ct As Integer
                            If Me._WillScroll Then
                                ' Worked example: with a page size of 5 and data starting in row
                                ' 2, the table needs 5 + 1 = 6 rows.
                                NewCount = _ScrollSize + (_StartFillingRowsAt - 1)
                                ' On the last, partial page the height shrinks to the rows that
                                ' remain. With 12 rows and a page size of 5, at position 10 we get
                                ' 10 + 5 > 12 and 12 Mod 5 = 2, so NewCount = 2 + 1 = 3.
                                If ((OldScollPosition + _ScrollSize) > _DataTable.Rows.Count) And _DataTable.Rows.Count Mod _ScrollSize > 0 Then
                                    NewCount = (_DataTable.Rows.Count Mod _ScrollSize) + (_StartFillingRowsAt - 1)
                                End If

                                If _DataTable.Rows.Count = 0 Then
                                    NewCount = _StartFillingRowsAt - 1
                                End If

                                ' In design mode the shape is always kept visible. During a show
                                ' it is shown again once at least one row is needed.
                                If _Designing Then
                                    If _Shape.Visible <> MsoTriState.msoTrue Then
                                        _Shape.Visible = MsoTriState.msoTrue
                                    End If
                                ElseIf NewCount >= 1 And _Shape.Visible = MsoTriState.msoFalse Then
                                    _Shape.Visible = MsoTriState.msoTrue
                                End If

                                ' Each added table row also adds a row to _Formatting, _Rules and
                                ' _OtherwiseRules, so the per-cell arrays keep pace with the
                                ' table.
                                If NewCount > _Shape.Table.Rows.Count Then
                                    'aantal te kort
                                    While _Shape.Table.Rows.Count < NewCount
                                        _Shape.Table.Rows.Add()
                                        _Formatting = AddFormattingRow(_Formatting)
                                        _Rules = AddRulesRow(_Rules)
                                        _OtherwiseRules = AddOtherwiseRulesRow(_OtherwiseRules)
                                    End While
                                ElseIf _Shape.Table.Rows.Count <> NewCount Then
                                    ' Rows are deleted from the bottom up. Row 1 is never deleted;
                                    ' when it would be, the shape is hidden instead, except in
                                    ' design mode.
                                    For ct = _Shape.Table.Rows.Count To NewCount + 1 Step -1
                                        'aantal te lang
                                        If ct > 1 Then
                                            _Shape.Table.Rows(ct).Delete()
                                        ElseIf ct = 1 Then
                                            If _Designing Then
                                                If _Shape.Visible <> MsoTriState.msoTrue Then
                                                    _Shape.Visible = MsoTriState.msoTrue
                                                End If
                                            Else
                                                _Shape.Visible = MsoTriState.msoFalse
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' Worked example: 8 data rows starting in row 2 give 8 + 1 = 9
                                ' table rows. Empty data leaves only the rows above the start.
                                NewCount = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                                If _DataTable.Rows.Count = 0 Then
                                    NewCount = _StartFillingRowsAt - 1
                                End If

                                If _Designing Then
                                    If _Shape.Visible <> MsoTriState.msoTrue Then
                                        _Shape.Visible = MsoTriState.msoTrue
                                    End If
                                ElseIf NewCount >= 1 And _Shape.Visible = MsoTriState.msoFalse Then
                                    _Shape.Visible = MsoTriState.msoTrue
                                End If


                                If NewCount > _Shape.Table.Rows.Count Then
                                    'aantal te kort
                                    While _Shape.Table.Rows.Count < NewCount
                                        _Shape.Table.Rows.Add()
                                        _Formatting = AddFormattingRow(_Formatting)
                                        _Rules = AddRulesRow(_Rules)
                                        _OtherwiseRules = AddOtherwiseRulesRow(_OtherwiseRules)
                                    End While
                                ElseIf _Shape.Table.Rows.Count <> NewCount Then
                                    For ct = _Shape.Table.Rows.Count To NewCount + 1 Step -1
                                        'aantal te lang
                                        If ct > 1 Then
                                            _Shape.Table.Rows(ct).Delete()
                                        ElseIf ct = 1 Then
                                            If _Designing Then
                                                If _Shape.Visible <> MsoTriState.msoTrue Then
                                                    _Shape.Visible = MsoTriState.msoTrue
                                                End If
                                            Else
                                                _Shape.Visible = MsoTriState.msoFalse
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' Columns follow the data column count plus the columns before
                        ' StartFillingColumnsAt. Deleting stops at one column. The arrays do not
                        ' shrink, which the bounds checks in the fill loops allow for.
                        If _AdjustNumberOfColumns Then
                            Dim NewCount As Integer
                            NewCount = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)

                            If NewCount > _Shape.Table.Columns.Count Then
                                'aantal te kort
                                While _Shape.Table.Columns.Count < NewCount
                                    _Shape.Table.Columns.Add()
                                    _Formatting = AddFormattingColumn(_Formatting)
                                    _Rules = AddRulesColumn(_Rules)
                                    _OtherwiseRules = AddOtherwiseRulesColumn(_OtherwiseRules)
                                End While
                            Else
                                While _Shape.Table.Columns.Count > NewCount And _Shape.Table.Columns.Count > 1
                                    _Shape.Table.Columns(_Shape.Table.Columns.Count).Delete()
                                End While
                            End If
                        End If

                        ' Column names go into row 1 from StartFillingColumnsAt to the right, and
                        ' stop at the table's last column. A cell is written only when its text
                        ' differs.
                        If _CopyColumnNameInFirstRow Then
                            Dim RowNr As Integer = 1
                            Dim ColNr As Integer = 1
                            If _StartFillingColumnsAt > 0 Then ColNr = _StartFillingColumnsAt
                            For Each Column As DataColumn In _DataTable.Columns
                                If ColNr <= _Shape.Table.Columns.Count Then
                                    If Not _Shape.Table.Cell(RowNr, ColNr).Shape.TextFrame.TextRange.Text = Column.ColumnName Then _Shape.Table.Cell(RowNr, ColNr).Shape.TextFrame.TextRange.Text = Column.ColumnName
                                    ColNr += 1
                                    If ColNr > _Shape.Table.Columns.Count Then Exit For
                                End If
                            Next
                        End If

                        ' Start positions below 1 are treated as 1.
                        Dim StartRowNr As Integer = 1
                        Dim StartColNr As Integer = 1
                        If _StartFillingRowsAt > 1 Then StartRowNr = _StartFillingRowsAt
                        If _StartFillingColumnsAt > 1 Then StartColNr = _StartFillingColumnsAt

                        Dim j As Integer = StartRowNr
                        ' Without scrolling, every data row is drawn from StartRowNr down until
                        ' the data or the table runs out.
                        If Not _WillScroll Then
                            For Each Row As DataRow In _DataTable.Rows
                                Dim k As Integer = StartColNr
                                For Each Column As DataColumn In _DataTable.Columns
                                    Dim RowNr2 As Double = j
                                    Dim ColNr2 As Double = k
                                    ' When the rows are adjusted, every data row takes its
                                    ' formatting and rules from the template row
                                    ' StartFillingRowsAt, not from its own table row.
                                    If _AdjustNumberOfRows Then
                                        RowNr2 = _StartFillingRowsAt
                                    End If
                                    Dim Formattin As DP2010.Design.Formatting.CellFormatting = Nothing
                                    Dim Rules As System.Collections.Generic.List(Of DP2010.Design.Rule) = Nothing
                                    ' Each lookup is checked against the array bounds first. An
                                    ' empty cell falls back to column StartFillingColumnsAt of the
                                    ' same row for formatting, and to row StartFillingRowsAt of
                                    ' the same column for rules.
                                    If RowNr2 <= _Formatting.GetUpperBound(0) And ColNr2 <= _Formatting.GetUpperBound(1) Then
                                        Formattin = _Formatting(RowNr2, ColNr2)
                                    End If
                                    If RowNr2 <= _Rules.GetUpperBound(0) And ColNr2 <= _Rules.GetUpperBound(1) Then
                                        Rules = _Rules(RowNr2, ColNr2)
                                    End If
                                    If Formattin Is Nothing AndAlso RowNr2 <= _Formatting.GetUpperBound(0) And _StartFillingColumnsAt <= _Formatting.GetUpperBound(1) Then
                                        Formattin = _Formatting(RowNr2, _StartFillingColumnsAt)
                                    End If
                                    If Rules Is Nothing AndAlso _StartFillingRowsAt <= _Rules.GetUpperBound(0) And ColNr2 <= _Rules.GetUpperBound(1) Then
                                        Rules = _Rules(_StartFillingRowsAt, ColNr2)
                                    End If

                                    ' The last argument is the 1-based data row number: with data
                                    ' starting in row 2, table row 2 passes 1. The & "" turns a
                                    ' missing value into an empty string.
                                    ApplyTableCell(j, k, j, k, _Shape.Table.Cell(j, k), Row(Column.ColumnName).ToString & "", Formattin, Rules, j - (_StartFillingRowsAt - 1))
                                    k = k + 1
                                    If k > _Shape.Table.Columns.Count Then Exit For
                                Next

                                j = j + 1
                                ' Data rows beyond the table's last row are not drawn.
                                If j > _Shape.Table.Rows.Count Then Exit For
                            Next

                            ' Clears the rows below the data. Formatting and rules still run on
                            ' each emptied cell, but only across as many columns as the data has.
                            For EmptyRowNr As Double = j To _Shape.Table.Rows.Count
                                Dim k As Integer = StartColNr
                                For Each Column As DataColumn In _DataTable.Columns
                                    If Not _Shape.Table.Cell(EmptyRowNr, k).Shape.TextFrame.TextRange.Text = "" Then _Shape.Table.Cell(EmptyRowNr, k).Shape.TextFrame.TextRange.Text = "" 'LeeghalenIndienNoodzakelijk
                                    Dim Formattin As DP2010.Design.Formatting.CellFormatting = Nothing
                                    Dim Rules As System.Collections.Generic.List(Of DP2010.Design.Rule) = Nothing
                                    If EmptyRowNr <= _Formatting.GetUpperBound(0) And k <= _Formatting.GetUpperBound(1) Then
                                        Formattin = _Formatting(EmptyRowNr, k)
                                    End If
                                    If EmptyRowNr <= _Rules.GetUpperBound(0) And k <= _Rules.GetUpperBound(1) Then
                                        Rules = _Rules(EmptyRowNr, k)
                                    End If
                                    If Formattin Is Nothing AndAlso EmptyRowNr <= _Formatting.GetUpperBound(0) And _StartFillingColumnsAt <= _Formatting.GetUpperBound(1) Then
                                        Formattin = _Formatting(EmptyRowNr, _StartFillingColumnsAt)
                                    End If
                                    If Rules Is Nothing AndAlso _StartFillingRowsAt <= _Rules.GetUpperBound(0) And k <= _Rules.GetUpperBound(1) Then
                                        Rules = _Rules(_StartFillingRowsAt, k)
                                    End If

                                    ' The row number keeps counting past the last data row, offset
                                    ' by the scroll position.
                                    ApplyTableCell(EmptyRowNr, k, EmptyRowNr, k, _Shape.Table.Cell(EmptyRowNr, k), "", Formattin, Rules, EmptyRowNr - (_StartFillingRowsAt - 1) + OldScollPosition)

                                    k = k + 1
                                    If k > _Shape.Table.Columns.Count Then Exit For
                                Next

                            Next
                        Else
                            ' Draws one page. Worked example with a page size of 5, data starting
                            ' in row 2, 12 rows and position 10: j runs from 2 to 6. j = 2 and j =
                            ' 3 read data indexes 10 and 11, and j = 4 fails the check because 4 +
                            ' 10 > 12 + 1.
                            For j = StartRowNr To StartRowNr - 1 + _ScrollSize
                                If j + OldScollPosition <= _DataTable.Rows.Count + (_StartFillingRowsAt - 1) Then
                                    ' Maps the table row to a zero-based data index: j minus the
                                    ' rows above the data, minus 1, plus the scroll position.
                                    Dim row As DataRow = _DataTable.Rows(j - (_StartFillingRowsAt - 1) - 1 + OldScollPosition)
                                    Dim k As Integer = StartColNr
                                    For Each Column As DataColumn In _DataTable.Columns
                                        Dim RowNr2 As Double = j
                                        Dim ColNr2 As Double = k
                                        ' Always true in this branch, so every page row uses the
                                        ' template row's formatting and rules.
                                        If _WillScroll Then
                                            RowNr2 = _StartFillingRowsAt
                                        End If
                                        Dim format As DP2010.Design.Formatting.CellFormatting = Nothing
                                        Dim rules As System.Collections.Generic.List(Of DP2010.Design.Rule) = Nothing
                                        If RowNr2 <= _Formatting.GetUpperBound(0) And ColNr2 <= _Formatting.GetUpperBound(1) Then
                                            format = _Formatting(RowNr2, ColNr2)
                                        End If
                                        If RowNr2 <= _Rules.GetUpperBound(0) And ColNr2 <= _Rules.GetUpperBound(1) Then
                                            rules = _Rules(RowNr2, ColNr2)
                                        End If
                                        If format Is Nothing AndAlso RowNr2 <= _Formatting.GetUpperBound(0) And _StartFillingColumnsAt <= _Formatting.GetUpperBound(1) Then
                                            format = _Formatting(RowNr2, _StartFillingColumnsAt)
                                        End If
                                        If rules Is Nothing AndAlso _StartFillingRowsAt <= _Rules.GetUpperBound(0) And ColNr2 <= _Rules.GetUpperBound(1) Then
                                            rules = _Rules(_StartFillingRowsAt, ColNr2)
                                        End If

                                        ' The cell itself is at (j, k), while formatting and rules
                                        ' come from the template position (RowNr2, ColNr2). The
                                        ' row number is the absolute 1-based row in the data.
                                        ApplyTableCell(j, k, RowNr2, ColNr2, _Shape.Table.Cell(j, k), row(Column.ColumnName).ToString & "", format, rules, j - (_StartFillingRowsAt - 1) + OldScollPosition)

                                        k = k + 1
                                        If k > _Shape.Table.Columns.Count Then Exit For
                                    Next
                                End If
                            Next
                        End If
                    End If
                End SyncLock
            End If
            LogMessageToFile("Table " & _Shape.Name & " Apply done ")
            ' The control is moved left by one and back, so its final position does not change.
            If _SlideUpdateControl IsNot Nothing Then
                _SlideUpdateControl.Left -= 1
                _SlideUpdateControl.Left += 1
            End If

        Catch ex As Exception
            LogMessageToFile("Table Apply error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Holds every input of one cell update as its own fields and repeats ApplyTableCell's work in
    ''' Start. It does not read the Table's fields: it uses its own OtherwiseRules and data, finds
    ''' the shape from the cell, and passes 1 as the row selection start.
    ''' </summary>
    Friend Class ApplyTableCellThread

        Friend Row As Integer
        Friend Col As Integer
        Friend RefRow As Integer
        Friend RefCol As Integer
        Friend cell As PowerPoint.Cell
        Friend value As Object
        Friend format As DP2010.Design.Formatting.CellFormatting
        Friend rules As System.Collections.Generic.List(Of DP2010.Design.Rule)
        Friend TableRowNumber As Integer
        Friend OtherwiseRules(,) As DP2010.Design.Rule
        Friend designing As Boolean
        Friend datatable As DataTable
        Friend fulldatatable As DataTable
        Friend SlideUpdateControl As PowerPoint.Shape

        Friend Sub Start()
            Try
                Dim originalvalue As String = cell.Shape.TextFrame.TextRange.Text 'Debug 15-09-2010
                ' The & "" turns a Nothing value into an empty string before formatting is
                ' applied.
                Dim sValue As String = value & ""
                If format IsNot Nothing Then sValue = format.FormatValue(sValue)
                ' The formatted text is compared with the cell's current text, so the cell is
                ' written only when the text changes.
                If Not originalvalue = sValue Then
                    cell.Shape.TextFrame.TextRange.Text = sValue
                End If

                If rules IsNot Nothing Then
                    Dim OtherwiseRule As DP2010.Design.Rule
                    ' Outside the array's bounds, OtherwiseRule stays Nothing.
                    If RefRow <= OtherwiseRules.GetUpperBound(0) And RefCol <= OtherwiseRules.GetUpperBound(1) Then
                        OtherwiseRule = OtherwiseRules(RefRow, RefCol)
                    End If
                    Dim o As PowerPoint.Shape
                    ' The table shape is taken from the cell's Parent. If that access throws, the
                    ' parent's parent is used instead.
                    Try
                        o = cell.Parent
                    Catch ex As Exception
                        o = cell.Parent.parent
                    End Try

                    DP2010.Runtime.Rules.Apply(designing, DP2010.Runtime.Rules.enumRuleShapeType.Table, o, Row, Col, rules, OtherwiseRule, fulldatatable, TableRowNumber, 1)
                End If

                Finished()
            Catch ex As Exception
                LogMessageToFile("ApplyTableCell error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Moves SlideUpdateControl by one and back, ignoring any error, so the cell update is
        ''' never reported as failed for this step.
        ''' </summary>
        Private Sub Finished()
            Try
                If SlideUpdateControl IsNot Nothing Then
                    SlideUpdateControl.Left -= 1
                    SlideUpdateControl.Left += 1
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class

    Private Shared _sync As New Object
    ''' <summary>
    ''' Writes one cell's text, then runs its rules. The arguments are declared ByRef but are not
    ''' changed here.
    ''' </summary>
    Private Sub ApplyTableCell(ByRef Row As Integer, ByRef Col As Integer, ByRef RefRow As Integer, ByRef RefCol As Integer, ByRef cell As PowerPoint.Cell, ByRef value As Object, ByRef format As DP2010.Design.Formatting.CellFormatting, ByRef rules As System.Collections.Generic.List(Of DP2010.Design.Rule), ByRef TableRowNumber As Integer)
        Try
            Dim originalvalue As String = cell.Shape.TextFrame.TextRange.Text 'Debug 15-09-2010
            Dim sValue As String = value & ""
            Dim p = format
            If p IsNot Nothing Then sValue = p.FormatValue(sValue)
            ' Only changed text is written, which saves writes to cells whose formatted text
            ' already matches.
            If Not originalvalue = sValue Then
                cell.Shape.TextFrame.TextRange.Text = sValue
            End If

            If rules IsNot Nothing Then
                Dim OtherwiseRule As DP2010.Design.Rule
                ' When rows are adjusted, the Otherwise rule comes from the template row with no
                ' bounds check. This relies on _OtherwiseRules growing with the table in Apply.
                If _AdjustNumberOfRows Then
                    OtherwiseRule = _OtherwiseRules(_StartFillingRowsAt, RefCol)
                ElseIf RefRow <= _OtherwiseRules.GetUpperBound(0) And RefCol <= _OtherwiseRules.GetUpperBound(1) Then
                    OtherwiseRule = _OtherwiseRules(RefRow, RefCol)
                End If
                ' Passes the full data, the 1-based row number and the row selection start
                ' position to the shared rule engine, along with this Table's shape.
                DP2010.Runtime.Rules.Apply(_Designing, DP2010.Runtime.Rules.enumRuleShapeType.Table, _Shape, Row, Col, rules, OtherwiseRule, _FullDataTable, TableRowNumber, _RowSelectionStartPosition)
            End If
        Catch ex As Exception
            LogMessageToFile("ApplyTableCell error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes on a tick when the slide show is on this table's slide, or on any slide for a
    ''' master shape (-1).
    ''' </summary>
    Private Sub _tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        Try
            If _SlideShowWindow IsNot Nothing Then
                If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Or _SlideNumber = -1 Then
                    ' While scrolling, Apply is driven by ScrollNextWorker instead, so the timer
                    ' does not redraw the page a second time.
                    If _WillScroll = False Then
                        LogMessageToFile("_tmr_Elapsed table apply 1 ")
                        Apply()
                    End If
                Else
                    ' Also refreshes when this slide is the next visible one, so the data is ready
                    ' before the slide appears. With IntelligentRefreshing off, it refreshes on
                    ' every tick.
                    If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
                        If _WillScroll = False Then
                            LogMessageToFile("_tmr_Elapsed table apply 2")

                            Apply()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            ' Restarting in Finally reschedules the timer even after a failed tick. AutoRefresh =
            ' False sets _tmr to Nothing, which ends the chain.
            If _tmr IsNot Nothing Then _tmr.Start()
        End Try
    End Sub

    ''' <summary>
    ''' False sends scrolling back to the first page and resets the wait counter. True redraws at
    ''' once when the slide has data connections; _SlideProperties must already be set, or the check
    ''' itself throws.
    ''' </summary>
    Public WriteOnly Property Alive() As Boolean
        Set(ByVal value As Boolean)
            _Alive = value
            ' The first call reads the scroll settings, so SlideProperties should be set before
            ' Alive.
            If _ScrollingInfoCalculated = False Then CalculateScrollingInfo()
            If Not value Then
                _ScrollPosition = 0
                _ScrollWaited = 0
            Else
                If _SlideProperties.SlideDataConnections IsNot Nothing Then
                    Apply()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the scroll settings of the matching connection. Worked example: a scroll time of 2.5
    ''' gives 2500 ms. A timer that already exists gets this as its interval.
    ''' </summary>
    Private Sub CalculateScrollingInfo()
        If _SlideProperties IsNot Nothing Then
            If _SlideProperties.SlideDataConnections IsNot Nothing Then
                For Each Connection In _SlideProperties.SlideDataConnections
                    If _DataConnectionID = Connection.ID Then
                        If Connection.ScrollEnabled Then
                            _WillScroll = True
                            _ScrollTime = CInt(Connection.ScrollTime * 1000)
                            _ScrollSize = Connection.ScrollStep
                            LogMessageToFile("_ScrollPosition = 0 CalculateScrollingInfo")
                            _ScrollPosition = 0
                            If _tmr IsNot Nothing Then _tmr.Interval = _ScrollTime
                        End If
                    End If
                Next
            End If
        End If
        ' The flag is set even when SlideProperties was still Nothing, so in that case scrolling
        ' stays off for the life of this object.
        _ScrollingInfoCalculated = True
    End Sub

    Dim _ScrollNextThread As System.Threading.Thread
    ''' <summary>
    ''' Pages forward only while the table is alive.
    ''' </summary>
    Public Sub ScrollNext()
        If _Alive Then ScrollNextWorker()
    End Sub

    ''' <summary>
    ''' Each call counts as 1000 ms. With a scroll time of 3 s, every third call moves one page
    ''' forward and redraws the table.
    ''' </summary>
    Public Sub ScrollNextWorker()
        Try
            _ScrollWaited += 1000

            If _ScrollWaited >= _ScrollTime Then
                _ScrollWaited = 0
                _ScrollPosition += _ScrollSize
                LogMessageToFile("_ScrollPosition B = " & _ScrollPosition & " ScrollNextWorker")

                If _DataTable IsNot Nothing Then
                    ' Worked example: with 12 rows and a page size of 5, the position goes 0, 5,
                    ' 10, then 15 > 11 sends it back to 0.
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0
                        LogMessageToFile("_ScrollPosition = " & _ScrollPosition & " ScrollNextWorker 000")
                        ' Only the shape flagged as first for the master scrolling connection
                        ' advances the show. It does so only when the presentation has more than
                        ' one visible slide, and any error is ignored.
                        If _FirstShapeOnSlideOfMasterScrollingConnection Then
                            Try
                                If _SlideShowWindow IsNot Nothing AndAlso NumberOfVisibleSlides(_Shape.Parent.parent) > 1 Then
                                    LogMessageToFile("View.Next in Table ScrollNextWorker")
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                    End If
                End If
                ' Redraws only when the position has moved one page, including the wrap back to
                ' the first page.
                Apply()
            End If

        Catch ex As Exception
        Finally
            _ScrollNextThread = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy with one extra row. Each column of the new row takes the last non-Nothing
    ''' entry found while scanning rows downward, which is the lowest filled row in that column; a
    ''' column with no entries stays Nothing. Worked example: entries in rows 1 and 3 of column 2
    ''' put the row 3 entry in the new row. The new row holds the same object references as that
    ''' row.
    ''' </summary>
    Private Function AddFormattingRow(ByVal arr(,) As DP2010.Design.Formatting.CellFormatting) As DP2010.Design.Formatting.CellFormatting(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper + 1, ColUpper) As DP2010.Design.Formatting.CellFormatting
        Dim NewCols(ColUpper) As DP2010.Design.Formatting.CellFormatting

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
                If arr(RowNr, ColNr) IsNot Nothing Then
                    NewCols(ColNr) = arr(RowNr, ColNr)
                End If
            Next
        Next

        For ColNr As Single = 0 To ColUpper
            NewArr(RowUpper + 1, ColNr) = NewCols(ColNr)
        Next

        AddFormattingRow = NewArr
    End Function

    ''' <summary>
    ''' Same scheme as AddFormattingRow for rule lists. The new row shares the List instances of the
    ''' row it copies from, so later changes to one of those lists affect both rows.
    ''' </summary>
    Private Function AddRulesRow(ByVal arr(,) As System.Collections.Generic.List(Of DP2010.Design.Rule)) As System.Collections.Generic.List(Of DP2010.Design.Rule)(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper + 1, ColUpper) As System.Collections.Generic.List(Of DP2010.Design.Rule)
        Dim NewCols(ColUpper) As System.Collections.Generic.List(Of DP2010.Design.Rule)

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
                If arr(RowNr, ColNr) IsNot Nothing Then
                    NewCols(ColNr) = arr(RowNr, ColNr)
                End If
            Next
        Next

        For ColNr As Single = 0 To ColUpper
            NewArr(RowUpper + 1, ColNr) = NewCols(ColNr)
        Next

        AddRulesRow = NewArr
    End Function

    ''' <summary>
    ''' Same scheme as AddFormattingRow, applied to the Otherwise rules.
    ''' </summary>
    Private Function AddOtherwiseRulesRow(ByVal arr(,) As DP2010.Design.Rule) As DP2010.Design.Rule(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper + 1, ColUpper) As DP2010.Design.Rule
        Dim NewCols(ColUpper) As DP2010.Design.Rule

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
                If arr(RowNr, ColNr) IsNot Nothing Then
                    NewCols(ColNr) = arr(RowNr, ColNr)
                End If
            Next
        Next

        For ColNr As Single = 0 To ColUpper
            NewArr(RowUpper + 1, ColNr) = NewCols(ColNr)
        Next

        AddOtherwiseRulesRow = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy with one extra column. Each row of the new column takes the rightmost
    ''' non-Nothing entry of that row, or Nothing when the row is empty.
    ''' </summary>
    Private Function AddFormattingColumn(ByVal arr(,) As DP2010.Design.Formatting.CellFormatting) As DP2010.Design.Formatting.CellFormatting(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper + 1) As DP2010.Design.Formatting.CellFormatting
        Dim NewRows(RowUpper) As DP2010.Design.Formatting.CellFormatting

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
                If arr(RowNr, ColNr) IsNot Nothing Then
                    NewRows(RowNr) = arr(RowNr, ColNr)
                End If
            Next
        Next

        For RowNr As Single = 0 To RowUpper
            NewArr(RowNr, ColUpper + 1) = NewRows(RowNr)
        Next

        AddFormattingColumn = NewArr
    End Function

    ''' <summary>
    ''' Same scheme as AddFormattingColumn for rule lists, sharing the List instances.
    ''' </summary>
    Private Function AddRulesColumn(ByVal arr(,) As System.Collections.Generic.List(Of DP2010.Design.Rule)) As System.Collections.Generic.List(Of DP2010.Design.Rule)(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper + 1) As System.Collections.Generic.List(Of DP2010.Design.Rule)
        Dim NewRows(RowUpper) As System.Collections.Generic.List(Of DP2010.Design.Rule)

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
                If arr(RowNr, ColNr) IsNot Nothing Then
                    NewRows(RowNr) = arr(RowNr, ColNr)
                End If
            Next
        Next

        For RowNr As Single = 0 To RowUpper
            NewArr(RowNr, ColUpper + 1) = NewRows(RowNr)
        Next

        AddRulesColumn = NewArr
    End Function

    ''' <summary>
    ''' Copies every entry, then fills only the bottom cell of the new column, from the bottom-right
    ''' cell of the old array. Every other cell of the new column stays Nothing.
    ''' </summary>
    Private Function AddOtherwiseRulesColumn(ByVal arr(,) As DP2010.Design.Rule) As DP2010.Design.Rule(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper + 1) As DP2010.Design.Rule
        Dim NewRows(RowUpper) As DP2010.Design.Rule

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next


        NewArr(RowUpper, ColUpper + 1) = NewArr(RowUpper, ColUpper)

        AddOtherwiseRulesColumn = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy without the last row. The remaining entries keep the same object references.
    ''' </summary>
    Private Function RemoveFormattingRow(ByVal arr(,) As DP2010.Design.Formatting.CellFormatting) As DP2010.Design.Formatting.CellFormatting(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper - 1, ColUpper) As DP2010.Design.Formatting.CellFormatting

        For RowNr As Single = 0 To RowUpper - 1
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveFormattingRow = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy without the last column. The remaining entries keep the same object
    ''' references.
    ''' </summary>
    Private Function RemoveFormattingColumn(ByVal arr(,) As DP2010.Design.Formatting.CellFormatting) As DP2010.Design.Formatting.CellFormatting(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper - 1) As DP2010.Design.Formatting.CellFormatting

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper - 1
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveFormattingColumn = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy of the rule lists without the last row.
    ''' </summary>
    Private Function RemoveRulesRow(ByVal arr(,) As System.Collections.Generic.List(Of DP2010.Design.Rule)) As System.Collections.Generic.List(Of DP2010.Design.Rule)(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper - 1, ColUpper) As System.Collections.Generic.List(Of DP2010.Design.Rule)

        For RowNr As Single = 0 To RowUpper - 1
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveRulesRow = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy of the rule lists without the last column.
    ''' </summary>
    Private Function RemoveRulesColumn(ByVal arr(,) As System.Collections.Generic.List(Of DP2010.Design.Rule)) As System.Collections.Generic.List(Of DP2010.Design.Rule)(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper - 1) As System.Collections.Generic.List(Of DP2010.Design.Rule)

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper - 1
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveRulesColumn = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy of the Otherwise rules without the last row.
    ''' </summary>
    Private Function RemoveOtherwiseRulesRow(ByVal arr(,) As DP2010.Design.Rule) As DP2010.Design.Rule(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper - 1, ColUpper) As DP2010.Design.Rule

        For RowNr As Single = 0 To RowUpper - 1
            For ColNr As Single = 0 To ColUpper
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveOtherwiseRulesRow = NewArr
    End Function

    ''' <summary>
    ''' Returns a copy of the Otherwise rules without the last column.
    ''' </summary>
    Private Function RemoveOtherwiseRulesColumn(ByVal arr(,) As DP2010.Design.Rule) As DP2010.Design.Rule(,)
        Dim RowUpper As Single = arr.GetUpperBound(0)
        Dim ColUpper As Single = arr.GetUpperBound(1)
        Dim NewArr(RowUpper, ColUpper - 1) As DP2010.Design.Rule

        For RowNr As Single = 0 To RowUpper
            For ColNr As Single = 0 To ColUpper - 1
                NewArr(RowNr, ColNr) = arr(RowNr, ColNr)
            Next
        Next

        RemoveOtherwiseRulesColumn = NewArr
    End Function
End Class
End Namespace
