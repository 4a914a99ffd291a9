' Keeps a PowerPoint table shape's data-fill settings, per-cell formatting and per-cell rules in
' the shape's own tags, so they travel with the shape. Simple settings live under SHAPETABLE tags.
' ReadTag reads them through a lazily filled NameValueCollection cache, and WriteTag writes them
' to both the shape and the cache. Per-cell formatting and rules live under "... SHAPE FORMAT row
' col" and "... SHAPE RULE row col n" tags; their setters load the whole table into a 2-D array,
' delete the old tags, put the new value in the slot of each selected cell and write the array
' back. Getters and setters find cells through the current selection, and several scans repeat
' while PowerPoint answers RPC_E_SERVERCALL_RETRYLATER.
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Collections.Specialized
Imports DP2010.Formatting

Namespace Design
''' <summary>
''' Stores the formatting, the rules and the fill settings of a table's cells in the tags of its shape
''' </summary>
Public Class Table
    Dim _Presentation As PowerPoint.Presentation
    ''' <summary>
    ''' The shape whose tags hold every setting; all reads and writes below go to its Tags
    ''' collection and, for cell loops, to its Table.
    ''' </summary>
    Dim _Shape As PowerPoint.Shape
    Dim _IsShapeOnMaster As Boolean
    ''' <summary>
    ''' Cache of the shape's tags keyed by tag name, Nothing until the first ReadTag. Only WriteTag
    ''' keeps it in step; methods that add or delete tags on _Shape directly leave it as it was.
    ''' </summary>
    Dim _ShapeTags As NameValueCollection
    ''' <summary>
    ''' Copies every tag name and value from the shape into a new _ShapeTags. The inner loop repeats
    ''' the copy while PowerPoint answers RPC_E_SERVERCALL_RETRYLATER; any other error is rethrown
    ''' and then swallowed by the outer Try, so the method never throws and the cache keeps whatever
    ''' was added before the error.
    ''' </summary>
    Private Sub FillTags()
        Try
            _ShapeTags = New NameValueCollection
            Dim fTagsFilled As Boolean = False
            While fTagsFilled = False
                Try
                    For i As Integer = 1 To _Shape.Tags.Count
                        Dim tname As String = _Shape.Tags.Name(i)
                        Dim tvalue As String = _Shape.Tags.Value(i)
                        _ShapeTags.Add(tname, tvalue)
                    Next
                    fTagsFilled = True
                Catch ex As Exception
                    If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                        ' dan opnieuw...
                    Else
                        Throw ex
                    End If
                End Try
            End While
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the cached value for TagName, filling the cache on first use, or Nothing when no
    ''' such tag exists. NameValueCollection compares keys without regard to case by default.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        If _ShapeTags Is Nothing Then
            FillTags()
        End If
        If _ShapeTags IsNot Nothing Then
            Return _ShapeTags(TagName)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks only at the cache and never fills it, so before the first ReadTag it returns False for
    ''' every name.
    ''' </summary>
    Private Function TagExists(ByVal TagName As String) As Boolean
        If _ShapeTags IsNot Nothing Then
            Return (_ShapeTags(TagName) IsNot Nothing)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Writes a tag to the shape and mirrors it into the cache. The value arrives as a String, so
    ''' callers' Doubles and CInt'd Booleans are converted implicitly: True is stored as "-1" and
    ''' False as "0".
    ''' </summary>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        ' This check depends on the cache, so while the cache is still unset no delete happens
        ' before the Add.
        If TagExists(TagName) Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)
        If _ShapeTags IsNot Nothing Then
            ' Remove before Add keeps a single value under the key; Add alone would append a
            ' second value to the same NameValueCollection entry.
            _ShapeTags.Remove(TagName)
            _ShapeTags.Add(TagName, TagValue)
        End If
    End Sub
    Public Function IsShapeOnMaster() As Boolean
        Return _IsShapeOnMaster
    End Function
    Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
        ' Evaluated once here, so IsShapeOnMaster reports the shape's state at construction time,
        ' not at call time.
        _IsShapeOnMaster = modFunctions.IsShapeOnMaster(_Shape)
    End Sub
    ''' <summary>
    ''' Defaults to -1 when the tag is absent; otherwise the stored string is converted to Double on
    ''' return, e.g. "12" gives 12.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE DATACONNECTIONID") Is Nothing Then Return -1
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE DATACONNECTIONID")

        End Get
        Set(ByVal value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE DATACONNECTIONID", value)

        End Set
    End Property
    ''' <summary>
    ''' Booleans are stored through CInt, so the tag holds "-1" for True or "0" for False; the
    ''' getter turns that string back into a Boolean and returns False when the tag is missing.
    ''' </summary>
    Public Property CopyColumnNameInFirstRow() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COPYCOLUMNNAMES") Is Nothing Then Return False
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COPYCOLUMNNAMES")

        End Get
        Set(ByVal value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COPYCOLUMNNAMES", CInt(value))

        End Set
    End Property
    Public Property AdjustNumberOfRows() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFROWS") Is Nothing Then Return False
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFROWS")

        End Get
        Set(ByVal value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFROWS", CInt(value))

        End Set
    End Property
    Public Property AdjustNumberOfColumns() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFCOLUMNS") Is Nothing Then Return False
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFCOLUMNS")

        End Get
        Set(ByVal value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFCOLUMNS", CInt(value))

        End Set
    End Property
    ''' <summary>
    ''' Defaults to 1 when unset, unlike DataConnectionID and the row selection settings, which
    ''' default to -1.
    ''' </summary>
    Public Property StartFillingRowsAt() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGROWSAT") Is Nothing Then Return 1
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGROWSAT")

        End Get
        Set(ByVal value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGROWSAT", value)

        End Set
    End Property
    Public Property StartFillingColumnsAt() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGCOLUMNSAT") Is Nothing Then Return 1
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGCOLUMNSAT")

        End Get
        Set(ByVal value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGCOLUMNSAT", value)

        End Set
    End Property

    ''' <summary>
    ''' Format of the first selected cell, read from the tag named with its row and column, e.g. row
    ''' 2, column 3 reads "... SHAPE FORMAT 2 3". Returns Nothing when that cell has no format tag.
    ''' Reads go through the ReadTag cache.
    ''' </summary>
    Public Property Formatting() As CellFormatting
        Get
            ' With no cell selected both helpers return 0, so the lookup uses row 0, column 0.
            Dim SelectedRow As Double = FirstSelectedCellRow()
            Dim SelectedCol As Double = FirstSelectedCellColumn()
            If SelectedRow <> -1 AndAlso SelectedCol <> -1 Then
                Dim formatstr As String = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT " & SelectedRow & " " & SelectedCol)
                If formatstr IsNot Nothing Then
                    Return New CellFormatting(_Shape, formatstr)

                End If
            End If
            Return Nothing
        End Get
        Set(ByVal value As CellFormatting)
            ' Nothing is written when every cell is selected.
            If AllTableCellsSelected() = False Then
                ' Must be read before the FORMAT tags are deleted below, since it is built from
                ' them; it keeps the formats of unselected cells so they can be written back.
                Dim CellFormattingArray(,) As CellFormatting = TableFormatLayout()
                ' Counting down keeps tag indices valid while tags are deleted. These deletes go
                ' straight to the shape and do not update _ShapeTags.
                For tg As Integer = _Shape.Tags.Count To 1 Step -1
                    Dim formattingSTag As String = _Shape.Tags.Name(tg)
                    Dim formattingSValue As String = _Shape.Tags.Value(tg)
                    If formattingSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ") Then
                        _Shape.Tags.Delete(formattingSTag)
                    End If
                Next
                For i1 As Double = 1 To _Shape.Table.Rows.Count
                    For i2 As Double = 1 To _Shape.Table.Columns.Count
                        ' Every selected cell gets the same CellFormatting instance.
                        If _Shape.Table.Cell(i1, i2).Selected Then
                            CellFormattingArray(i1, i2) = value
                        End If
                    Next
                Next
                For i1 As Double = 1 To _Shape.Table.Rows.Count
                    For i2 As Double = 1 To _Shape.Table.Columns.Count
                        If CellFormattingArray(i1, i2) IsNot Nothing Then
                            ' Because the shared instance is reused, Shape, Row and Col are set
                            ' right before each WriteTag so each write goes out under that cell's
                            ' position. Only cells inside the current table are written; stored
                            ' formats for rows or columns beyond it are dropped.
                            With CellFormattingArray(i1, i2)
                                .Shape = _Shape
                                .Row = i1
                                .Col = i2
                                .WriteTag()
                            End With
                        End If
                    Next
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index-based check used by the Formatting setter; returns False at the first unselected cell.
    ''' </summary>
    Private Function AllTableCellsSelected() As Boolean
        For i1 As Double = 1 To _Shape.Table.Rows.Count
            For i2 As Double = 1 To _Shape.Table.Columns.Count
                If _Shape.Table.Cell(i1, i2).Selected = False Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a 1-based array of CellFormatting from the FORMAT tags. A first pass sizes the array
    ''' to the larger of the table size and the highest row and column in tag names; a second pass
    ''' fills only entries inside the current table. E.g. a 3 by 4 table with tags "... FORMAT 2 3"
    ''' and "... FORMAT 5 1" gives upper bounds 5 and 4 with a format only at (2, 3). Index 0 and
    ''' untagged cells stay Nothing.
    ''' </summary>
    Public Function TableFormatLayout() As CellFormatting(,)
        Dim fOK As Boolean = False
        ' The whole scan repeats while PowerPoint answers RPC_E_SERVERCALL_RETRYLATER; other
        ' errors, such as a non-numeric index in a tag name, are rethrown.
        While fOK = False
            Try
                Dim NumberOfRows As Double = _Shape.Table.Rows.Count
                Dim NumberOfColumns As Double = _Shape.Table.Columns.Count
                Dim MaximumR As Double = NumberOfRows
                Dim MaximumC As Double = NumberOfColumns
                For tg As Integer = 1 To _Shape.Tags.Count
                    Dim formattingSTag As String = _Shape.Tags.Name(tg)
                    If formattingSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ") Then
                        formattingSTag = formattingSTag.Replace("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ", "")
                        Dim formattingSValue As String = _Shape.Tags.Value(tg)
                        ' After the prefix is removed the name is "row col", so the first two
                        ' space-separated parts are the indices.
                        Dim rowindex As Double = CDbl((formattingSTag.Split(" "))(0))
                        Dim columnindex As Double = CDbl((formattingSTag.Split(" "))(1))
                        If rowindex > MaximumR Then MaximumR = rowindex
                        If columnindex > MaximumC Then MaximumC = columnindex
                    End If
                Next
                NumberOfRows = MaximumR
                NumberOfColumns = MaximumC
                ' VB array bounds are upper limits, so indices 0 through each maximum are valid
                ' and 1-based cell positions fit directly.
                Dim CellFormattingArray(NumberOfRows, NumberOfColumns) As CellFormatting
                For tg As Integer = 1 To _Shape.Tags.Count
                    Dim formattingSTag As String = _Shape.Tags.Name(tg)
                    If formattingSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ") Then
                        Dim formattingSValue As String = _Shape.Tags.Value(tg)
                        If formattingSValue IsNot Nothing Then
                            formattingSTag = formattingSTag.Replace("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ", "")
                            Dim rowindex As Double = CDbl((formattingSTag.Split(" "))(0))
                            Dim columnindex As Double = CDbl((formattingSTag.Split(" "))(1))
                            If rowindex <= _Shape.Table.Rows.Count And columnindex <= _Shape.Table.Columns.Count Then
                                Dim theformatting As New CellFormatting(_Shape, formattingSValue)
                                CellFormattingArray(rowindex, columnindex) = theformatting
                            End If
                        End If
                    End If
                Next
                Return CellFormattingArray
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                    ' dan opnieuw...
                Else
                    Throw ex
                End If
            End Try
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Scans rows in order and returns the 1-based row of the first selected cell met, or 0 when
    ''' none is selected.
    ''' </summary>
    Public Function FirstSelectedCellRow() As Double
        Dim row = 0.0
        For Each table_row As Row In _Shape.Table.Rows
            row += 1
            For Each table_cell As Cell In table_row.Cells
                If table_cell.Selected Then
                    Return row
                End If
            Next
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Returns the column of the same cell FirstSelectedCellRow finds, because both scan row by
    ''' row; the count restarts for each row. E.g. with cells (2, 3) and (3, 1) selected, the pair
    ''' is row 2, column 3.
    ''' </summary>
    Public Function FirstSelectedCellColumn() As Double
        Dim col As Double = 0
        For Each table_row As Row In _Shape.Table.Rows
            col = 0
            For Each table_cell As Cell In table_row.Cells
                col += 1
                If table_cell.Selected Then
                    Return col
                End If
            Next
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Returns Nothing when there is no shape, the shape has no table or no cell is selected.
    ''' </summary>
    Public Function FirstSelectedCell() As Cell
        If _Shape IsNot Nothing Then
            If _Shape.HasTable Then
                For Each table_row As Row In _Shape.Table.Rows
                    For Each table_cell As Cell In table_row.Cells
                        If table_cell.Selected Then
                            Return table_cell
                        End If
                    Next
                Next
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True when there is no shape or no table, as there is then no unselected cell to
    ''' find.
    ''' </summary>
    Public Function AllCellsSelected() As Boolean
        If _Shape IsNot Nothing Then
            If _Shape.HasTable Then
                For Each table_row As Row In _Shape.Table.Rows
                    For Each table_cell As Cell In table_row.Cells
                        If table_cell.Selected = False Then
                            Return False
                        End If
                    Next
                Next
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rules of the first selected cell, read straight from the shape's tags through CellRules
    ''' rather than through the cache.
    ''' </summary>
    Public Property Rules() As List(Of Rule)
        Get
            Dim SelectedRow As Double = FirstSelectedCellRow()
            Dim SelectedCol As Double = FirstSelectedCellColumn()
            ' With nothing selected the helpers give 0, so the rules of row 0, column 0 are read.
            If SelectedRow <> -1 And SelectedCol <> -1 Then
                Return Me.CellRules(SelectedRow, SelectedCol)
            End If
            Return Nothing
        End Get
        Set(ByVal value As List(Of Rule))
            ' Read before the RULE tags are deleted below, because it is built from those tags; it
            ' keeps the rules of unselected cells. The List(Of Rule) array is held as Object(,).
            Dim tableCellRules(,) As Object = TableRulesLayout()
            ' Stops at the first unselected cell, leaving the flag False.
            Dim allcellsselected As Boolean = True
            For i1 As Integer = 1 To _Shape.Table.Rows.Count
                For i2 As Integer = 1 To _Shape.Table.Columns.Count
                    If _Shape.Table.Cell(i1, i2).Selected = False Then
                        allcellsselected = False
                        Exit For
                    End If
                Next
                If allcellsselected = False Then Exit For
            Next
            ' If at least one cell is selected, every RULE tag of the whole table is removed, not
            ' just those of the selected cells; later passes find none left to delete.
            For Each table_row As Row In _Shape.Table.Rows
                For Each table_cell As Cell In table_row.Cells
                    If table_cell.Selected Then
                        'remove all rules
                        For tg As Integer = _Shape.Tags.Count To 1 Step -1
                            Dim CellRuleSTag As String = _Shape.Tags.Name(tg)
                            Dim CellRuleSValue As String = _Shape.Tags.Value(tg)
                            If CellRuleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then
                                _Shape.Tags.Delete(CellRuleSTag)
                            End If
                        Next
                    End If
                Next
            Next
            ' When every cell is selected the value is not placed in the array, so the write loop
            ' below only restores the rules read before the deletion, renumbered from 1.
            If allcellsselected = False Then
                For i1 As Integer = 1 To _Shape.Table.Rows.Count
                    For i2 As Integer = 1 To _Shape.Table.Columns.Count
                        If _Shape.Table.Cell(i1, i2).Selected Then
                            tableCellRules(i1, i2) = value
                        End If
                    Next
                Next
            End If
            ' Each cell with an entry is rewritten through CellRules; cells outside the current
            ' table are not visited, so their rules, already deleted, are not restored.
            For i1 As Integer = 1 To _Shape.Table.Rows.Count
                For i2 As Integer = 1 To _Shape.Table.Columns.Count
                    If tableCellRules(i1, i2) IsNot Nothing Then
                        Me.CellRules(i1, i2) = tableCellRules(i1, i2)
                    End If
                Next
            Next
        End Set
    End Property
    ''' <summary>
    ''' Rules of one cell, held in tags named "... SHAPE RULE row col n", where n numbers the rules
    ''' from 1. Row and Column are Single, so 2 becomes "2" in the name.
    ''' </summary>
    Private Property CellRules(ByVal Row As Single, ByVal Column As Single) As List(Of Rule)
        Get
            ' Collects a Rule for every tag whose name starts with the cell's prefix, in tag
            ' order, repeating the scan while PowerPoint answers RPC_E_SERVERCALL_RETRYLATER.
            Dim fOK As Boolean = False
            While fOK = False
                Try
                    Dim rulestr As String
                    Dim ReturnList As New List(Of Rule)
                    For tg As Integer = 1 To _Shape.Tags.Count
                        If _Shape.Tags.Name(tg).StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE " & Row & " " & Column) Then
                            rulestr = _Shape.Tags.Value(tg)
                            Dim theRule As New Rule(rulestr)
                            ReturnList.Add(theRule)
                        End If
                    Next
                    Return ReturnList
                Catch ex As Exception
                    If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                        ' dan opnieuw...
                    Else
                        Throw ex
                    End If
                End Try
            End While
            Return Nothing
        End Get
        Set(ByVal value As List(Of Rule))
            Dim RuleSTag As String
            Dim RuleSValue As String
            ' Deletes the cell's existing rule tags, counting down so indices stay valid, before
            ' numbering new ones.
            For tg As Integer = _Shape.Tags.Count To 1 Step -1
                RuleSTag = _Shape.Tags.Name(tg)
                If RuleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE " & Row & " " & Column) Then
                    _Shape.Tags.Delete(RuleSTag)
                End If
            Next
            ' Writes one tag per rule numbered from 1, e.g. two rules for row 2, column 3 become
            ' "... RULE 2 3 1" and "... RULE 2 3 2". An empty list leaves the cell with no rule
            ' tags.
            Dim tel As Integer = 0
            For Each theRule As Rule In value
                tel += 1
                RuleSTag = "PRESENTATIONPOINT DATAPOINT SHAPE RULE " & Row & " " & Column & " " & tel
                RuleSValue = theRule.TagString
                _Shape.Tags.Add(RuleSTag, RuleSValue)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Groups the RULE tags into a 1-based array of lists, one list per cell holding its rules in
    ''' tag order; cells without rules stay Nothing. As in TableFormatLayout, a first pass sizes the
    ''' array to cover the table and every index in tag names, with retries on
    ''' RPC_E_SERVERCALL_RETRYLATER.
    ''' </summary>
    Public Function TableRulesLayout() As List(Of Rule)(,)
        Dim fOK As Boolean = False
        While fOK = False
            Try
                Dim NumberOfRows As Double = _Shape.Table.Rows.Count
                Dim NumberOfColumns As Double = _Shape.Table.Columns.Count
                Dim MaximumR As Double = NumberOfRows
                Dim MaximumC As Double = NumberOfColumns
                For tg As Integer = 1 To _Shape.Tags.Count
                    Dim cellruleSTag As String = _Shape.Tags.Name(tg)
                    If cellruleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then
                        cellruleSTag = cellruleSTag.Replace("PRESENTATIONPOINT DATAPOINT SHAPE RULE ", "")
                        Dim cellruleSValue As String = _Shape.Tags.Value(tg)
                        Dim rowindex As Double = CDbl((cellruleSTag.Split(" "))(0))
                        Dim columnindex As Double = CDbl((cellruleSTag.Split(" "))(1))
                        If rowindex > MaximumR Then MaximumR = rowindex
                        If columnindex > MaximumC Then MaximumC = columnindex
                    End If
                Next
                NumberOfRows = MaximumR
                NumberOfColumns = MaximumC
                Dim CellRulesArray(NumberOfRows, NumberOfColumns) As List(Of Rule)
                For tg As Integer = 1 To _Shape.Tags.Count
                    Dim cellruleSTag As String = _Shape.Tags.Name(tg)
                    Dim cellruleSValue As String = ""
                    If cellruleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then
                        cellruleSTag = cellruleSTag.Replace("PRESENTATIONPOINT DATAPOINT SHAPE RULE ", "")
                        cellruleSValue = _Shape.Tags.Value(tg)
                        ' Only the row and column parts are used; the trailing rule number is
                        ' ignored, so list order follows tag order.
                        Dim rowindex As Double = CDbl((cellruleSTag.Split(" "))(0))
                        Dim columnindex As Double = CDbl((cellruleSTag.Split(" "))(1))
                        Dim therule As New Rule(cellruleSValue)
                        ' The bound is the array size, which the first pass already stretched to
                        ' the highest index, so every RULE tag is kept, including those outside
                        ' the current table. E.g. tags "... RULE 2 3 1" and "... RULE 2 3 2" give
                        ' a two-item list at (2, 3).
                        If rowindex <= NumberOfRows And columnindex <= NumberOfColumns Then
                            If CellRulesArray(rowindex, columnindex) Is Nothing Then CellRulesArray(rowindex, columnindex) = New List(Of Rule)
                            CellRulesArray(rowindex, columnindex).Add(therule)
                        End If
                    End If
                Next
                Return CellRulesArray
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                    ' dan opnieuw...
                Else
                    Throw ex
                End If
            End Try
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the same "-1"/"0" tag encoding as the other flags, defaulting to False.
    ''' </summary>
    Public Property SpecialRowSelection() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALROWSELECTION") Is Nothing Then Return False
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALROWSELECTION")

        End Get
        Set(ByVal value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALROWSELECTION", CInt(value))

        End Set
    End Property
    ''' <summary>
    ''' Defaults to -1 when the tag has never been written.
    ''' </summary>
    Public Property RowSelectionStartPosition() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONSTARTPOSITION") Is Nothing Then Return -1
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONSTARTPOSITION")

        End Get
        Set(ByVal value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONSTARTPOSITION", value)

        End Set
    End Property
    Public Property RowSelectionNumberOfRows() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONNUMBEROFROWS") Is Nothing Then Return -1
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONNUMBEROFROWS")

        End Get
        Set(ByVal value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONNUMBEROFROWS", value)

        End Set
    End Property
    Public Property SpecialColumnSelection() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALCOLUMNSELECTION") Is Nothing Then Return False
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALCOLUMNSELECTION")

        End Get
        Set(ByVal value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALCOLUMNSELECTION", CInt(value))

        End Set
    End Property
    ''' <summary>
    ''' Stored and returned as plain text; returns an empty string when the tag is absent.
    ''' </summary>
    Public Property ColumnSelection() As String
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COLUMNSELECTION") Is Nothing Then Return ""
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COLUMNSELECTION")

        End Get
        Set(ByVal value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETABLE COLUMNSELECTION", value)

        End Set
    End Property


    ''' <summary>
    ''' Replaces this shape's FORMAT tags with copies of the reference shape's, keeping names and
    ''' values, so formats stay at the same row and column positions. Old tags are deleted first,
    ''' counting down so indices stay valid; the cache is not touched.
    ''' </summary>
    Public Sub CopyFormats(ByVal RefShape As PowerPoint.Shape)
        For tg As Integer = _Shape.Tags.Count To 1 Step -1
            Dim formattingSTag As String = _Shape.Tags.Name(tg)
            If formattingSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ") Then
                _Shape.Tags.Delete(formattingSTag)
            End If
        Next
        For tg As Integer = 1 To RefShape.Tags.Count
            Dim formattingSTag As String = RefShape.Tags.Name(tg)
            Dim formattingSValue As String = RefShape.Tags.Value(tg)
            If formattingSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT ") Then
                _Shape.Tags.Add(formattingSTag, formattingSValue)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Works like CopyFormats for the RULE tags: all of this shape's rules are deleted and the
    ''' reference shape's are added under unchanged names, so the rule numbering of each cell is
    ''' kept.
    ''' </summary>
    Public Sub CopyRules(ByVal RefShape As PowerPoint.Shape)
        For tg As Integer = _Shape.Tags.Count To 1 Step -1
            Dim cellruleSTag As String = _Shape.Tags.Name(tg)
            If cellruleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then
                _Shape.Tags.Delete(cellruleSTag)
            End If
        Next

        For tg As Integer = 1 To RefShape.Tags.Count
            Dim CellRuleSTag As String = RefShape.Tags.Name(tg)
            Dim CellRuleSValue As String = RefShape.Tags.Value(tg)
            If CellRuleSTag.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then
                _Shape.Tags.Add(CellRuleSTag, CellRuleSValue)
            End If
        Next
    End Sub
End Class
End Namespace
