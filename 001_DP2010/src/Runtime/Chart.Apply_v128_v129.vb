' Copies the rows of the class's DataTable into the first worksheet of the workbook behind a
' PowerPoint chart shape, then saves and closes that workbook and nudges a slide control so the
' slide redraws. Both methods place data from a start row and column (by default row 2, column 1).
' They write either the whole table or, when scrolling is on, a window of _ScrollSize rows
' beginning at data row _ScrollPosition, blanking sheet rows past the table's end. Apply_v128
' writes cells itself, rewriting only cells whose text differs, and can also add or delete chart
' series to match the column count and resize the sheet's first list object when the written
' range's address changes. Apply_v129 hands each row to ApplyData and does neither series nor
' range adjustment. Both return without touching the chart when _Shape or _DataTable is not set.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Drawing.Printing
Imports System
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Linq

Namespace Runtime
Partial Public Class Chart



    ''' <summary>
    ''' Once the worksheet is obtained, the Finally block closes the workbook with saving even if
    ''' writing throws; the lookups before the Try are not covered by it.
    ''' </summary>
    Public Sub Apply_v128()

        If _Shape Is Nothing Then Exit Sub

        LogMessageToFile("Chart Apply")

        If _DataTable Is Nothing Then
            Exit Sub
        End If

        Dim theChart As PowerPoint.Chart = _Shape.Chart
        Dim wb As Excel.Workbook = CType(theChart.ChartData.Workbook, Excel.Workbook)
        Dim sh As Excel.Worksheet = CType(wb.Worksheets(1), Excel.Worksheet)
        Dim r As Integer, c As Integer
        Try

        If _AdjustNumberOfColumns Then

            ' The target series count is the table's column count plus the column offset minus
            ' one, so 3 columns starting at column 2 give 4 series.
            Dim maxcol As Integer = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
            Dim curcol As Integer = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)

            If maxcol > theChart.SeriesCollection.Count Then
                ' Series are added one at a time until the count reaches the target, and each new
                ' one is named with a fixed prefix followed by its position.
                Do While theChart.SeriesCollection.Count < curcol
                    theChart.SeriesCollection.NewSeries()
                    theChart.SeriesCollection(theChart.SeriesCollection.Count).Name = "Contoso-" & CStr(theChart.SeriesCollection.Count)
                Loop
            Else
                ' Extra series are removed only when the sheet holds a list object, deleting from
                ' the last series backwards until the count equals the target.
                If sh.ListObjects.Count > 0 Then
                    Dim oTab As Object = sh.ListObjects(1)


                    Do While theChart.SeriesCollection.Count > curcol
                        theChart.SeriesCollection(theChart.SeriesCollection.Count).Delete()
                    Loop
                End If
            End If

        End If

        ' A start value of 1 or less keeps these defaults, so data rows never begin above row 2.
        Dim lastrow As Integer = 2
        Dim lastcolumn As Integer = 1


        If _StartFillingRowsAt > 1 Then
            lastrow = _StartFillingRowsAt
        End If
        If _StartFillingColumnsAt > 1 Then
            lastcolumn = _StartFillingColumnsAt
        End If

        ' Set when any cell is written or blanked; it only decides whether the "new data values"
        ' message is logged.
        Dim x As Boolean


        r = lastrow

        If Not _WillScroll Then
            LogMessageToFile("Chart Apply not scrolling ")

            For Each row As DataRow In _DataTable.Rows

                Try
                    c = lastcolumn
                    For Each Col As DataColumn In _DataTable.Columns

                        Dim cellval As String = ""
                        ' The new value's text, with DBNull treated as empty, is compared with the
                        ' cell's current text so unchanged cells are not rewritten.
                        If Not IsDBNull(row(Col.ColumnName)) Then cellval = row(Col.ColumnName).ToString()

                        If r <> 1 Then

                            If CStr(sh.Cells(r, c).value) <> cellval Then
                                x = True
                                ' DateTime columns get the raw value. Other columns get a Double
                                ' when the value looks numeric, otherwise its text, and the text
                                ' is also the fallback if the conversion throws.
                                If Type.GetTypeCode(Col.DataType) = TypeCode.DateTime Then
                                    If IsDBNull(row(Col.ColumnName)) Then
                                        sh.Cells(r, c).value = ""
                                    Else
                                        sh.Cells(r, c).value = row(Col.ColumnName)
                                    End If
                                Else
                                    If IsDBNull(row(Col.ColumnName)) Then
                                        sh.Cells(r, c).value = ""
                                    Else
                                        Try
                                            If IsNumeric(row(Col.ColumnName)) Then
                                                sh.Cells(r, c).value = CDbl(row(Col.ColumnName))
                                            Else
                                                sh.Cells(r, c).value = row(Col.ColumnName).ToString()
                                            End If
                                        Catch ex As Exception
                                            sh.Cells(r, c).value = row(Col.ColumnName).ToString()
                                        End Try
                                    End If
                                End If
                            End If

                        End If
                        c = c + 1
                        ' Writing stops at the worksheet's last column; the rest of that row's
                        ' columns are dropped.
                        If c > sh.Columns.Count Then
                            Exit For
                        End If
                    Next
                    r = r + 1
                    ' Filling stops once the row counter passes the worksheet's last row.
                    If r > sh.Rows.Count Then
                        Exit For
                    End If

                Catch exrow As Exception
                    ' A failing row is logged and r still advances, so the rows after it stay in
                    ' their own sheet rows.
                    LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & exrow.Message)
                    r = r + 1
                End Try
            Next

        Else
            LogMessageToFile("Chart Apply scrolling ")

            ' The sheet shows a window of _ScrollSize rows. The guard keeps the index r - lastrow +
            ' _ScrollPosition below Rows.Count. For example, with lastrow 2 and _ScrollPosition 5,
            ' sheet row 2 takes Rows(5).
            For r = lastrow To lastrow + _ScrollSize - 1
                If r - lastrow + _ScrollPosition < _DataTable.Rows.Count Then

                    Dim row As DataRow = _DataTable.Rows(r - lastrow + _ScrollPosition)

                    Try
                        c = lastcolumn
                        For Each Col As DataColumn In _DataTable.Columns

                            Dim cellval As String = ""
                            If Not IsDBNull(row(Col.ColumnName)) Then cellval = row(Col.ColumnName).ToString()

                            If r <> 1 Then

                                If CStr(sh.Cells(r, c).value) <> cellval Then
                                    x = True
                                    If Type.GetTypeCode(Col.DataType) = TypeCode.DateTime Then
                                        If IsDBNull(row(Col.ColumnName)) Then
                                            sh.Cells(r, c).value = ""
                                        Else
                                            sh.Cells(r, c).value = row(Col.ColumnName)
                                        End If
                                    Else
                                        If IsDBNull(row(Col.ColumnName)) Then
                                            sh.Cells(r, c).value = ""
                                        Else
                                            Try
                                                If IsNumeric(row(Col.ColumnName)) Then
                                                    sh.Cells(r, c).value = CDbl(row(Col.ColumnName))
                                                Else
                                                    sh.Cells(r, c).value = row(Col.ColumnName).ToString()
                                                End If
                                            Catch ex As Exception
                                                sh.Cells(r, c).value = row(Col.ColumnName).ToString()
                                            End Try
                                        End If
                                    End If
                                End If

                            End If
                            c = c + 1
                            If c > sh.Columns.Count Then
                                Exit For
                            End If
                        Next
                    Catch exrow As Exception
                        LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & exrow.Message)
                    End Try


                Else
                    ' Sheet rows in the window that have no table row behind them are blanked
                    ' across the table's column span, so values left by an earlier scroll position
                    ' disappear.
                    c = lastcolumn
                    For Each Col As DataColumn In _DataTable.Columns
                        If Not (r = 1 And c = 1) Then
                            ' Only non-empty cells are cleared, and clearing also marks the sheet
                            ' as changed.
                            If CStr(sh.Cells(r, c).value) <> "" Then
                                x = True
                                sh.Cells(r, c).value = ""
                            End If


                            c = c + 1
                            If c > sh.Columns.Count Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next


        End If


        LogMessageToFile("Chart Apply 10 ")

        If x Then

            LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")


        End If

        ' The range covers the whole table, or the scroll window when scrolling. For example, 10 rows
        ' starting at row 2 with 3 columns starting at column 1 give A1:C11.
        Dim xs As Object = sh.Range(sh.Cells(1, 1), sh.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + lastrow - 1, _DataTable.Columns.Count + lastcolumn - 1))
        ' The logged numbers are the table's row count, the start row setting, the column count
        ' and the start column setting that produced the range above.
        LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)

        LogMessageToFile("Chart " & _Shape.Name & " range: " & xs.Address.ToString())

        Dim resize As Boolean = False

        ' The list object is resized when no address was recorded yet or the address differs from
        ' the last one, for example A1:C11 becoming A1:C6 when the table shrinks from 10 rows to
        ' 5.
        If _LastSourceRange Is Nothing Then
            LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")
            resize = True
        Else
            LogMessageToFile("Chart " & _Shape.Name & " range: condition 2 ")
            If _LastSourceRange <> xs.Address.ToString() Then
                LogMessageToFile("Chart " & _Shape.Name & " range: condition 3 ")
                resize = True
            End If
        End If
        If resize = True Then
            Dim xx As String = xs.Address.ToString()
            ' Excel returns an absolute address such as $A$1:$C$11; stripping the dollar signs
            ' gives A1:C11, which is passed back through sh.Range.
            xx = xx.Replace("$", "")


            If sh.ListObjects.Count > 0 Then

                ' Only the first list object is resized to the new range; without one, nothing is
                ' resized and only a log entry is made.
                sh.ListObjects(1).Resize(sh.Range(xx))
            Else
                LogMessageToFile("Chart " & _Shape.Name & " range: condition 4 ")
            End If


        End If
        ' The address is stored on every run, resized or not, so the next call compares against
        ' the range just written.
        _LastSourceRange = xs.Address.ToString()

        Finally
            ' Closing with True saves the written values into the chart's data.
            wb.Close(True)
        End Try

        ' The workbook, sheet and chart references are dropped only after the Finally block has
        ' closed the workbook.
        sh = Nothing
        wb = Nothing
        theChart = Nothing


        ' Moving the control left by one and back leaves its position unchanged; any failure here
        ' is ignored so it cannot break the update.
        Try


            If _SlideUpdateControl IsNot Nothing Then
                'Perform a useless action on the _SlideUpdateControl to update Slide
                _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The workbook and sheet are late-bound Objects here. There is no series adjustment, no
    ''' list-object resize and no change tracking, and _LastSourceRange is neither read nor updated.
    ''' </summary>
    Public Sub Apply_v129()

        If _Shape Is Nothing Then Exit Sub

        LogMessageToFile("Chart Apply")

        If _DataTable Is Nothing Then
            Exit Sub
        End If

        Dim ws As Object = _Shape.Chart.ChartData.Workbook
        Dim sh As Object = ws.Worksheets(1)
        Try

        Dim lastrow As Integer = 2
        Dim lastcolumn As Integer = 1

        If _StartFillingRowsAt > 1 Then
            lastrow = _StartFillingRowsAt
        End If
        If _StartFillingColumnsAt > 1 Then
            lastcolumn = _StartFillingColumnsAt
        End If

        Dim r As Integer

        If Not _WillScroll Then
            LogMessageToFile("Chart Apply not scrolling ")
            r = lastrow
            For Each row As DataRow In _DataTable.Rows
                Try
                    Dim col As Integer = lastcolumn
                    ' ApplyData receives the table row, the sheet, the target sheet row and the
                    ' start column, and does the writing for that row.
                    ApplyData(row, sh, r, col)

                    r += 1
                    ' Filling stops once the row counter passes the worksheet's last row.
                    If r > sh.Rows.Count Then Exit For
                Catch exrow As Exception
                    LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & exrow.Message)
                    ' A failing row is logged and the counter still advances, so the following
                    ' rows stay in their own sheet rows.
                    r += 1
                End Try
            Next
        Else
            LogMessageToFile("Chart Apply scrolling ")
            For r = lastrow To lastrow + _ScrollSize - 1
                ' Same window mapping as in Apply_v128: sheet row r shows table row r - lastrow +
                ' _ScrollPosition while that index is inside the table.
                If r - lastrow + _ScrollPosition < _DataTable.Rows.Count Then
                    Dim row As DataRow = _DataTable.Rows(r - lastrow + _ScrollPosition)
                    Try
                        Dim col As Integer = lastcolumn
                        ApplyData(row, sh, r, col)

                    Catch exrow As Exception
                        LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & exrow.Message)
                    End Try
                Else
                    ' Window rows past the table's end are cleared across the table's column span,
                    ' skipping cell A1 and leaving cells that are already empty untouched.
                    Dim c As Integer = lastcolumn
                    For Each Col As DataColumn In _DataTable.Columns
                        If Not (r = 1 And c = 1) Then
                            If CStr(sh.Cells(r, c).value) <> "" Then sh.Cells(r, c).value = ""
                            c = c + 1
                            If c > sh.Columns.Count Then Exit For
                        End If
                    Next
                End If
            Next
        End If

        ' Saves the written values into the chart before the redraw nudge, also after an error.
        Finally
        ws.Close(True)
        End Try
        sh = Nothing
        ws = Nothing

        ' Any error from nudging the slide control is swallowed, so it cannot undo the data
        ' already saved.
        Try
            If _SlideUpdateControl IsNot Nothing Then
                'Perform a useless action on the _SlideUpdateControl to update Slide
                _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
            End If
        Catch : End Try

    End Sub

End Class
End Namespace
