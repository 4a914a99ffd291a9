' Writes the rows of a DataTable into the embedded data sheet of an Office chart shape, then
' resizes the sheet's first table so the chart covers the written block. The worksheet, workbook
' and chart handles are opened once and kept in class fields for later calls. If opening them
' fails, whatever was obtained is released before the error is rethrown. Data is written either
' whole or as a scrolling window of _ScrollSize rows starting at table row _ScrollPosition, and
' only cells whose text differs are touched. The table is resized only when the computed range
' address differs from the one stored by the previous call.
Imports System.Data

Namespace Runtime

Partial Public Class Chart

    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set; ws, wb and oChart are class-level
    ''' and persist between calls.
    ''' </summary>
    Public Sub Apply_v116()

        If Not _Shape Is Nothing Then
            modFunctions.LogMessageToFile("Chart Apply")
            If Not _DataTable Is Nothing Then


                Try
                    ' ws is cached across calls, so the chart's data workbook is opened only on
                    ' the first Apply, and later calls reuse the same worksheet object.
                    If ws Is Nothing Then
                        oChart = _Shape.Chart
                        wb = oChart.ChartData.Workbook

                        ws = wb.Worksheets(1)
                    End If

                Catch ex As Exception
                    LogMessageToFile("Failed to open chart's datasheet: " & ex.Message)
                    ' Cleanup runs worksheet, workbook, chart, innermost first, so no COM
                    ' reference from a failed open is kept. Errors during cleanup are swallowed so
                    ' that the original exception is the one rethrown.
                    Try
                        If Not ws Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
                            ws = Nothing
                        End If

                        If Not wb Is Nothing Then
                            wb.Close()
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(wb)
                            wb = Nothing
                        End If

                        If Not oChart Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oChart)
                            oChart = Nothing
                        End If

                    Catch ex2 As Exception

                    End Try

                    Throw ex
                End Try



                ' Header row: column names go into row 1 from _StartFillingColumnsAt (or column
                ' 1), one column per DataColumn, stopping at the sheet's last column. Cell A1 is
                ' never overwritten here.
                If _CopyColumnNameInFirstRow Then
                    modFunctions.LogMessageToFile("Chart Apply 6 ")
                    Dim x As Integer = 1
                    Dim y As Integer = 1

                    If _StartFillingColumnsAt > 0 Then
                        y = CInt(_StartFillingColumnsAt)
                    End If

                    For Each column As DataColumn In _DataTable.Columns
                        If y <= ws.Columns.Count Then
                            ' Equal text leaves the cell untouched, so unchanged headers cause no
                            ' write to the sheet.
                            If Convert.ToString(ws.Cells(x, y).value) = column.ColumnName Then

                            Else
                                If Not (x = 1 And y = 1) Then
                                    ws.Cells(x, y).value = column.ColumnName
                                End If

                            End If
                            y = y + 1
                            If y > ws.Columns.Count Then
                                Exit For
                            End If
                        End If

                    Next
                End If
                Dim i As Integer = 1
                Dim j As Integer = 1
                Dim changed As Boolean


                ' Start row and column default to 1, and values of 1 or less keep that default.
                If _StartFillingRowsAt > 1 Then
                    i = CInt(_StartFillingRowsAt)
                End If
                If _StartFillingColumnsAt > 1 Then
                    j = CInt(_StartFillingColumnsAt)
                End If

                ' ii walks the sheet rows while i keeps the start row, which the non-scrolling
                ' range calculation below depends on.
                Dim ii As Integer = i

                modFunctions.LogMessageToFile("Chart Apply 7 ")
                If Not _WillScroll Then
                    modFunctions.LogMessageToFile("Chart Apply 8 ")

                    ' Every table row is written from the start row down, and each column from the
                    ' start column across, stopping at the sheet's last row or column.
                    For Each row As DataRow In _DataTable.Rows
                        Dim jj As Integer = j
                        For Each column As DataColumn In _DataTable.Columns

                            Dim value As String = ""
                            If Not IsDBNull(row.Item(column.ColumnName)) Then
                                value = row.Item(column.ColumnName).ToString
                            End If

                            ' The cell's current text is compared with the value's text, with
                            ' DBNull counting as empty. Only mismatching cells are written and
                            ' flagged as changed.
                            If Convert.ToString(ws.Cells(ii, jj).value) = value Then
                            Else
                                ' When column names are not copied, A1 is left alone even if the
                                ' first data cell falls there.
                                If Not (_CopyColumnNameInFirstRow = False And (ii = 1 And jj = 1)) Then
                                    changed = True
                                    ' DateTime values are written as the raw object rather than
                                    ' its text.
                                    If Type.GetTypeCode(column.DataType) = TypeCode.DateTime Then
                                        If IsDBNull(row.Item(column.ColumnName)) Then
                                            ws.Cells(ii, jj).value = ""
                                        Else
                                            ws.Cells(ii, jj).value = row.Item(column.ColumnName)
                                        End If

                                    Else
                                        If IsDBNull(row.Item(column.ColumnName)) Then
                                            ws.Cells(ii, jj).value = ""
                                        Else
                                            ' Values that IsNumeric accepts are stored as Double;
                                            ' if the conversion throws, the value's text is
                                            ' written instead.
                                            Try
                                                If (IsNumeric(row.Item(column.ColumnName))) Then
                                                    ws.Cells(ii, jj).value = CDbl(row.Item(column.ColumnName))
                                                Else
                                                    ws.Cells(ii, jj).value = row.Item(column.ColumnName).ToString
                                                End If
                                            Catch ex As Exception
                                                ws.Cells(ii, jj).value = row.Item(column.ColumnName).ToString
                                            End Try

                                        End If
                                    End If

                                End If

                            End If
                            jj = jj + 1
                            If jj > ws.Columns.Count Then
                                Exit For
                            End If
                        Next
                        ii = ii + 1
                        If ii > ws.Rows.Count Then
                            Exit For
                        End If
                    Next

                Else
                    modFunctions.LogMessageToFile("Chart Apply 9 ")
                    ' Scroll window: sheet rows _StartFillingRowsAt through
                    ' _StartFillingRowsAt+_ScrollSize-1 show table rows from index
                    ' (i-ii+_ScrollPosition). With a start row of 2, position 3 and size 4, sheet
                    ' rows 2..5 show zero-based table rows 3..6.
                    For i = i To i + _ScrollSize - 1

                        ' Window rows past the end of the table take the Else branch below and are
                        ' blanked instead of filled.
                        If i - ii + _ScrollPosition < _DataTable.Rows.Count Then
                            Dim row = _DataTable.Rows(i - ii + _ScrollPosition)

                            Dim jj As Integer = j
                            For Each column As DataColumn In _DataTable.Columns


                                Dim value As String = ""
                                If Not IsDBNull(row.Item(column.ColumnName)) Then
                                    value = row.Item(column.ColumnName).ToString
                                End If

                                ' Same compare-then-write rules as the non-scrolling branch, but
                                ' addressed by the loop row i.
                                If Convert.ToString(ws.Cells(i, jj).value) = value Then

                                Else
                                    If Not (_CopyColumnNameInFirstRow = False And (i = 1 And jj = 1)) Then
                                        changed = True
                                        If Type.GetTypeCode(column.DataType) = TypeCode.DateTime Then
                                            If IsDBNull(row.Item(column.ColumnName)) Then
                                                ws.Cells(i, jj).value = ""
                                            Else
                                                ws.Cells(i, jj).value = row.Item(column.ColumnName)
                                            End If

                                        Else
                                            If IsDBNull(row.Item(column.ColumnName)) Then
                                                ws.Cells(i, jj).value = ""
                                            Else
                                                Try
                                                    If (IsNumeric(row.Item(column.ColumnName))) Then
                                                        ws.Cells(i, jj).value = CDbl(row.Item(column.ColumnName))
                                                    Else
                                                        ws.Cells(i, jj).value = row.Item(column.ColumnName).ToString
                                                    End If
                                                Catch ex As Exception
                                                    ws.Cells(i, jj).value = row.Item(column.ColumnName).ToString
                                                End Try

                                            End If
                                        End If

                                    End If

                                End If
                                jj = jj + 1
                                If jj > ws.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        Else
                            ' Trailing window rows are cleared: only non-empty cells are emptied,
                            ' and A1 is excepted. For example, with start row 2, position 3 and
                            ' size 4 over a 5-row table, sheet rows 2..3 are filled and rows 4..5
                            ' are blanked.
                            Dim jj As Integer = j
                            For Each column As DataColumn In _DataTable.Columns
                                If Not (i = 1 And jj = 1) Then
                                    If Convert.ToString(ws.Cells(i, jj).value) <> "" Then
                                        changed = True
                                        ws.Cells(i, jj).value = ""
                                    End If
                                End If

                                jj = jj + 1
                                If jj > ws.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                End If

                modFunctions.LogMessageToFile("Chart Apply 10 ")

                ' changed is set only by an actual cell write, so this line is logged only when
                ' the sheet content was altered.
                If changed Then
                    modFunctions.LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")
                End If

                modFunctions.LogMessageToFile("Chart Apply 11 ")

                ' The source range always starts at A1 and spans the start offsets plus the table
                ' size. For example, start row 2, start column 1, 3 rows and 4 columns give
                ' Cells(4,4), that is A1:D4. In scroll mode the height is _ScrollSize rows from
                ' the start row ii, because the loop has advanced i.
                Dim sourceRange
                If Not _WillScroll Then
                    sourceRange = ws.Range(ws.Cells(1, 1), ws.Cells(_DataTable.Rows.Count + i - 1, _DataTable.Columns.Count + j - 1))

                Else
                    sourceRange = ws.Range(ws.Cells(1, 1), ws.Cells(_ScrollSize + ii - 1, _DataTable.Columns.Count + j - 1))
                End If

                Dim fire As Boolean = False

                ' _LastSourceRange holds the previous address, so the table is resized only on the
                ' first call or when the block's extent changes.
                If _LastSourceRange Is Nothing Then
                    fire = True
                Else
                    If _LastSourceRange <> sourceRange.Address.ToString Then
                        fire = True
                    End If
                End If

                If fire Then

                    Dim s As String = sourceRange.Address.ToString
                    ' Dollar signs are stripped from the absolute address before it is passed back
                    ' to Range, so "$A$1:$D$4" becomes "A1:D4".
                    s = s.Replace("$", "")


                    ' The sheet must hold at least one ListObject, and the first one is resized to
                    ' the new block.
                    ws.ListObjects(1).Resize(ws.Range(s))

                End If
                ' The address is stored whether or not a resize happened, so the next call
                ' compares against the current extent.
                _LastSourceRange = sourceRange.Address.ToString

                Try
                    ' The control is moved left by one unit and back, which leaves its position as
                    ' before. Any error from this step is ignored and does not stop Apply.
                    If Not _SlideUpdateControl Is Nothing Then 'Update selection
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
