' Copies the rows of a DataTable into the embedded data sheet of a chart shape, then resizes the
' sheet's table so the chart covers the written range. The chart, its workbook and the first
' worksheet are held in the fields oChart, wb and ws. They are opened on the first call and reused
' on later calls, and they are released and cleared if opening fails, so the next call tries
' again. Series names come from the DataTable column names and are set both before the data is
' written and after the range is resized. Data is written either in full or as one scrolling page.
Imports System.Runtime.InteropServices


Namespace Runtime
Partial Public Class Chart

    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set. The only exception that leaves this
    ''' method is a failure to open the datasheet; cell errors are logged and skipped.
    ''' </summary>
    Public Sub Apply_v125()
        If _Shape IsNot Nothing Then

            modFunctions.LogMessageToFile("Chart Apply")

            If _DataTable IsNot Nothing Then
                ' Set to True whenever any cell is written or blanked, and used only to decide
                ' whether to log that new values were applied.
                Dim DidChangeData As Boolean

                Try
                    ' The worksheet is opened only while ws is Nothing, so later calls skip this
                    ' block and reuse the cached COM objects.
                    If ws Is Nothing Then
                        oChart = _Shape.Chart
                        'Grab Chart object
                        wb = oChart.ChartData.Workbook
                        ' Hides the application window that hosts the chart's data workbook.
                        wb.Application.Visible = False
                        'Open datasheet/workbook of chart
                        ws = wb.Worksheets(1)
                        'grab worksheet as default woksheet 1

                    End If
                Catch ex As Exception
                    modFunctions.LogMessageToFile("Failed to open chart's datasheet: " & ex.Message)
                    ' Releases whatever was acquired, in reverse order: worksheet, then workbook
                    ' (closed first), then chart. Each field is reset to Nothing so the ws guard
                    ' reopens everything on the next call. Any cleanup error is swallowed so that
                    ' the original exception is the one raised.
                    Try


                        If ws IsNot Nothing Then
                            Marshal.ReleaseComObject(ws)
                            ws = Nothing
                        End If
                        If wb IsNot Nothing Then
                            wb.Close()
                            Marshal.ReleaseComObject(wb)
                            wb = Nothing
                        End If
                        If oChart IsNot Nothing Then
                            Marshal.ReleaseComObject(oChart)
                            oChart = Nothing
                        End If
                    Catch ex2 As Exception

                    End Try


                    Throw ex
                End Try


                ' Column names are not written to cells here; they become series names. Sheet
                ' column N maps to series N-1, and sheet column 1 is never renamed. With
                ' _StartFillingColumnsAt 0 and columns X, Y, Z, X lands on column 1 and is
                ' skipped, then Y and Z name series 1 and 2.
                If _CopyColumnNameInFirstRow = True Then
                    Dim CurrentRow As Integer = 1
                    Dim CurrentColumn As Integer = 1
                    If _StartFillingColumnsAt > 0 Then
                        CurrentColumn = _StartFillingColumnsAt
                    End If
                    For Each dc As DataColumn In _DataTable.Columns
                        ' Stops renaming once the sheet's column count is reached, so a wide table
                        ' cannot index past the sheet.
                        If CurrentColumn <= ws.Columns.Count Then
                            If CurrentColumn > 1 Then
                                If CStr(oChart.SeriesCollection(CurrentColumn - 1).Name) <> dc.ColumnName Then
                                    oChart.SeriesCollection(CurrentColumn - 1).Name = dc.ColumnName
                                End If
                            End If
                            CurrentColumn += 1
                            If CurrentColumn > ws.Columns.Count Then
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' Any start value of 1 or less, including 0 and negatives, leaves the fill start
                ' at row 1 or column 1.
                Dim StartRow As Integer = 1
                Dim StartColumn As Integer = 1
                If (_StartFillingRowsAt > 1) Then
                    StartRow = _StartFillingRowsAt
                End If
                If (_StartFillingColumnsAt > 1) Then
                    StartColumn = _StartFillingColumnsAt
                End If
                ' Sheet row for the current data row, advanced once per DataRow.
                Dim StartRowData As Integer = StartRow
                If Not _WillScroll Then
                    'all the data
                    modFunctions.LogMessageToFile("Chart Apply not scrolling ")
                    For Each dr As DataRow In _DataTable.Rows
                        Try
                            Dim StartColumnData As Integer = StartColumn
                            For Each dc As DataColumn In _DataTable.Columns
                                ' String form of the value, used only for comparison with the
                                ' cell's current text; DBNull compares as an empty string.
                                Dim sData As String = ""
                                If IsDBNull(dr(dc.ColumnName)) = False Then
                                    sData = dr(dc.ColumnName).ToString()
                                End If
                                ' Only cells whose text differs are written, so unchanged data
                                ' causes no sheet writes. Cell A1 is never written in either
                                ' branch.
                                If CStr(ws.Cells(StartRowData, StartColumnData).value) <> sData AndAlso Not (StartRowData = 1 And StartColumnData = 1) Then
                                    DidChangeData = True
                                    ' Date columns are written as the DateTime value itself rather
                                    ' than as text, so the cell keeps a date value.
                                    If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                                        If IsDBNull(dr(dc.ColumnName)) Then
                                            ws.Cells(StartRowData, StartColumnData).value = ""
                                        Else
                                            ws.Cells(StartRowData, StartColumnData).value = dr(dc.ColumnName)
                                        End If
                                    ElseIf IsDBNull(dr(dc.ColumnName)) Then
                                        ws.Cells(StartRowData, StartColumnData).value = ""
                                    Else
                                        Try
                                            ' Numeric values, including numeric strings such as
                                            ' "12", are stored as Double. Anything else, or a
                                            ' failed conversion, falls back to the value's text.
                                            If IsNumeric(dr(dc.ColumnName)) Then
                                                ws.Cells(StartRowData, StartColumnData).value = CDbl(dr(dc.ColumnName))
                                            Else
                                                ws.Cells(StartRowData, StartColumnData).value = dr(dc.ColumnName).ToString()
                                            End If

                                        Catch ex As Exception

                                            ws.Cells(StartRowData, StartColumnData).value = dr(dc.ColumnName).ToString()

                                        End Try


                                    End If
                                End If
                                ' Remaining columns are dropped once the sheet's last column is
                                ' passed.
                                StartColumnData = StartColumnData + 1
                                If StartColumnData > ws.Columns.Count Then
                                    Exit For
                                End If
                            Next
                            ' The row is advanced only after the whole row has been written, and
                            ' filling stops at the sheet's last row.
                            StartRowData = StartRowData + 1
                            If StartRowData > ws.Rows.Count Then
                                Exit For
                            End If
                        Catch ex As Exception
                            ' A failing row is logged, its remaining columns are skipped, and the
                            ' row counter still advances. Following DataRows therefore keep their
                            ' own sheet rows.
                            modFunctions.LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                            StartRowData = StartRowData + 1
                        End Try

                    Next
                Else ' A scrolling data
                    modFunctions.LogMessageToFile("Chart Apply scrolling ")
                    ' Sheet rows StartRow to StartRow+_ScrollSize-1 show one page. For example,
                    ' with StartRow 2, _ScrollSize 5 and _ScrollPosition 10, rows 2 to 6 take data
                    ' rows 10 to 14 (zero-based).
                    For RowPosition As Integer = StartRow To StartRow + _ScrollSize - 1
                        ' This keeps the data index within range. The index
                        ' RowPosition-StartRow+_ScrollPosition is at most Rows.Count-1.
                        If RowPosition - StartRow + _ScrollPosition < _DataTable.Rows.Count Then
                            Dim dr As DataRow = _DataTable.Rows(RowPosition - StartRow + _ScrollPosition)
                            ' Errors on one page row are logged. The For loop still moves to the
                            ' next sheet row.
                            Try
                                Dim StartColumnData As Integer = StartColumn
                                For Each dc As DataColumn In _DataTable.Columns
                                    Dim sData As String = ""
                                    If IsDBNull(dr(dc.ColumnName)) = False Then
                                        sData = dr(dc.ColumnName).ToString()
                                    End If
                                    If CStr(ws.Cells(RowPosition, StartColumnData).value) <> sData AndAlso Not (RowPosition = 1 And StartColumnData = 1) Then
                                        DidChangeData = True
                                        If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                                            If IsDBNull(dr(dc.ColumnName)) Then
                                                ws.Cells(RowPosition, StartColumnData).value = ""
                                            Else
                                                ws.Cells(RowPosition, StartColumnData).value = dr(dc.ColumnName)
                                            End If
                                        ElseIf IsDBNull(dr(dc.ColumnName)) Then
                                            ws.Cells(RowPosition, StartColumnData).value = ""
                                        Else
                                            Try
                                                If IsNumeric(dr(dc.ColumnName)) Then
                                                    ws.Cells(RowPosition, StartColumnData).value = CDbl(dr(dc.ColumnName))
                                                Else
                                                    ws.Cells(RowPosition, StartColumnData).value = dr(dc.ColumnName).ToString()
                                                End If

                                            Catch ex As Exception
                                                ws.Cells(RowPosition, StartColumnData).value = dr(dc.ColumnName).ToString()
                                            End Try
                                        End If
                                    End If
                                    StartColumnData = StartColumnData + 1
                                    If StartColumnData > ws.Columns.Count Then
                                        Exit For
                                    End If
                                Next
                            Catch ex As Exception
                                modFunctions.LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                            End Try
                        Else 'if the page is the last if the records dont fill the SizeScroll then blank the cell
                            ' Sheet rows past the end of the data are blanked so that values from
                            ' a previous page do not remain. For example, with 12 data rows,
                            ' _ScrollPosition 10 and _ScrollSize 5, indices 10 and 11 are written
                            ' and the three following page rows are cleared.
                            Dim StartColumnData As Integer = StartColumn
                            For Each dc As DataColumn In _DataTable.Columns
                                If Not (RowPosition = 1 And StartColumnData = 1) Then
                                    If CStr(ws.Cells(RowPosition, StartColumnData).value) <> "" Then
                                        DidChangeData = True
                                        ws.Cells(RowPosition, StartColumnData).value = ""
                                    End If
                                End If
                                StartColumnData = StartColumnData + 1
                                If StartColumnData > ws.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                modFunctions.LogMessageToFile("Chart Apply 10 ")
                ' The change flag only produces a log entry; the range and resize steps below run
                ' whether or not data changed.
                If DidChangeData Then
                    modFunctions.LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")
                End If
                ' The range always starts at A1 and covers the start offset plus the table, or one
                ' page of it when scrolling. For
                ' example, 10 rows with _StartFillingRowsAt 2 and 3 columns with
                ' _StartFillingColumnsAt 1 give A1:C11.
                Dim r = ws.Range(ws.Cells(1, 1), ws.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + StartRow - 1, _DataTable.Columns.Count + StartColumn - 1))
                modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)
                modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: " & r.Address.ToString())
                Dim UpdateSize As Boolean = False

                ' _LastSourceRange is the range address from the previous call. When it is Nothing
                ' on the first call, a resize is always attempted; after that, a resize happens
                ' only when the address changes.
                If _LastSourceRange Is Nothing Then
                    modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")
                    UpdateSize = True
                Else
                    modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: condition 2 ")
                    If _LastSourceRange <> r.Address.ToString() Then
                        modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: condition 3 ")
                        UpdateSize = True
                    End If
                End If


                If UpdateSize Then
                    Dim a1 As String = r.Address.ToString()
                    ' Removes the absolute markers, so "$A$1:$C$11" becomes "A1:C11" before it is
                    ' passed to Range.
                    a1 = a1.Replace("$", "")

                    ' Only the first ListObject on the sheet is resized. Without one, the mismatch
                    ' is only logged.
                    If ws.ListObjects.Count > 0 Then
                        ws.ListObjects(1).Resize(ws.Range(a1))
                    Else
                        modFunctions.LogMessageToFile("Chart " & _Shape.Name & " range: condition 4 ")
                    End If
                End If

                ' The address is recorded even when no table was resized, so the same range is not
                ' retried on the next call.
                _LastSourceRange = r.Address.ToString()

                ' Series names are set again after the resize, so they apply to the series present
                ' once the table covers the new range. The index mapping is the same as before the
                ' data write.
                If _CopyColumnNameInFirstRow = True Then
                    Dim CurrentRow As Integer = 1
                    Dim CurrentColumn As Integer = 1
                    If _StartFillingColumnsAt > 0 Then
                        CurrentColumn = _StartFillingColumnsAt
                    End If
                    For Each dc As DataColumn In _DataTable.Columns
                        If CurrentColumn <= ws.Columns.Count Then
                            If CurrentColumn > 1 Then
                                If CStr(oChart.SeriesCollection(CurrentColumn - 1).Name) <> dc.ColumnName Then
                                    oChart.SeriesCollection(CurrentColumn - 1).Name = dc.ColumnName
                                End If
                            End If
                            CurrentColumn += 1
                            If CurrentColumn > ws.Columns.Count Then
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Just refresh the chart object within the Slide
                Try
                    ' Moves the shape one unit left and straight back, so its final position is
                    ' unchanged. Errors from this step are ignored.
                    If _SlideUpdateControl IsNot Nothing Then
                        _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                        _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
                    End If
                Catch ex As Exception

                End Try
            End If

        End If
    End Sub

End Class
End Namespace
