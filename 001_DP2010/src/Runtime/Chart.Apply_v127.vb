' Copies the rows of a DataTable into the first worksheet of a PowerPoint chart's embedded data
' workbook, then resizes that sheet's table so the chart takes in the new extent. Rows go in one
' of two ways. Either every row is written at once, or a window of _ScrollSize rows starting at
' data row _ScrollPosition is shown, with unused window rows blanked. A cell is written only when
' its text differs from the new value, and xlDataChanged records whether any write happened. The
' last source address is kept in _LastSourceRange between calls, so the table is resized only when
' its extent moves; afterwards the COM objects are released, Excel is quit and a slide control is
' nudged.
Imports Microsoft.Office.Interop

Namespace Runtime
Partial Public Class Chart

#Region "Members, Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set. If the chart's data workbook cannot
    ''' be opened, the failure is logged and the exception propagates to the caller.
    ''' </summary>
    Sub Apply_v127()

        Dim pptChart As PowerPoint.Chart
        Dim xlWorkbook As Excel.Workbook
        Dim xlWorksheet As Excel.Worksheet

        If Not (_Shape Is Nothing) Then

            LogMessageToFile("Chart Apply")

            If Not (_DataTable Is Nothing) Then
                ' Row 1 holds the chart's headers. By default data starts at row 2, column A, and
                ' both writing loops skip any cell in row 1.
                Dim xlStartRowCell As Integer = 2
                Dim xlStartColumnCell As Integer = 1

                Dim rowIndex As Integer
                Dim columnIndex As Integer

                Dim xlDataChanged As Boolean
                Dim v As Object

                If xlWorksheet Is Nothing Then

                    Try

                        pptChart = _Shape.Chart
                        xlWorkbook = pptChart.ChartData.Workbook
                        xlWorksheet = xlWorkbook.Worksheets(1)

                    Catch ex As Exception

                        LogMessageToFile("Failed to open chart's datasheet: " + ex.Message)

                        ' This cleanup releases whichever objects were obtained before the
                        ' exception, in reverse order of acquisition. Errors raised during cleanup
                        ' are swallowed, so the original exception is the one that propagates.
                        Try

                            If Not (xlWorksheet Is Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorksheet)
                                xlWorksheet = Nothing
                            End If

                            If Not (xlWorkbook Is Nothing) Then
                                xlWorkbook.Close()
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorkbook)
                                xlWorkbook = Nothing
                            End If


                            If Not (pptChart Is Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pptChart)
                                pptChart = Nothing
                            End If

                        Catch

                        End Try

                        Throw ex

                    End Try

                End If

                ' A setting of 1 or less keeps the default. For example, _StartFillingRowsAt = 3
                ' puts the first data row on sheet row 3, while a setting of 1 still starts at row
                ' 2.
                If _StartFillingRowsAt > 1 Then
                    xlStartRowCell = CInt(_StartFillingRowsAt)
                End If

                If _StartFillingColumnsAt > 1 Then
                    xlStartColumnCell = CInt(_StartFillingColumnsAt)
                End If

                rowIndex = xlStartRowCell

                If Not (_WillScroll) Then

                    LogMessageToFile("Chart Apply not scrolling ")

                    ' Zero-based data row n goes to sheet row start + n. With the defaults,
                    ' Rows(0) fills row 2 from column A and Rows(1) fills row 3.
                    For Each row As DataRow In _DataTable.Rows
                        Try
                            columnIndex = xlStartColumnCell
                            For Each column As DataColumn In _DataTable.Columns
                                Dim newvalue As String = ""

                                ' newvalue is only the string used to compare against the cell's
                                ' current text; DBNull compares as an empty string.
                                If Not (IsDBNull(row(column.ColumnName))) Then
                                    newvalue = row(column.ColumnName).ToString()
                                End If

                                If rowIndex <> 1 Then
                                    ' Comparing text first means unchanged data causes no writes
                                    ' to the sheet, and xlDataChanged stays False.
                                    If CStr(xlWorksheet.Cells(rowIndex, columnIndex).value) <> newvalue Then
                                        xlDataChanged = True

                                        ' Date columns are written as the raw value. Other
                                        ' non-null values are written as Double when IsNumeric
                                        ' accepts them, so the chart receives numbers; if that
                                        ' conversion throws, the value is written as text instead.
                                        If Type.GetTypeCode(column.DataType) = TypeCode.DateTime Then
                                            If IsDBNull(row(column.ColumnName)) Then
                                                xlWorksheet.Cells(rowIndex, columnIndex).value = ""
                                            Else
                                                xlWorksheet.Cells(rowIndex, columnIndex).value = row(column.ColumnName)
                                            End If
                                        ElseIf IsDBNull(row(column.ColumnName)) Then
                                            xlWorksheet.Cells(rowIndex, columnIndex).value = ""
                                        Else

                                            Try

                                                If IsNumeric(row(column.ColumnName)) Then
                                                    xlWorksheet.Cells(rowIndex, columnIndex).value = CDbl(row(column.ColumnName))
                                                Else
                                                    xlWorksheet.Cells(rowIndex, columnIndex).value = row(column.ColumnName).ToString()
                                                End If
                                            Catch ex As Exception
                                                xlWorksheet.Cells(rowIndex, columnIndex).value = row(column.ColumnName).ToString()
                                            End Try


                                        End If

                                    End If
                                End If

                                columnIndex += 1

                                ' Writing stops at the sheet's column limit here and at its row
                                ' limit below, so a large DataTable is truncated rather than
                                ' raising an error.
                                If columnIndex > xlWorksheet.Columns.Count Then
                                    Exit For
                                End If

                            Next column

                            rowIndex += 1

                            If rowIndex > xlWorksheet.Rows.Count Then
                                Exit For
                            End If

                        Catch ex As Exception
                            ' A failing row is logged and skipped. The extra increment keeps later
                            ' rows on their own sheet rows when the failure happens before the
                            ' normal increment is reached.
                            LogMessageToFile("Chart " + _Shape.Name + " update cell error: " + ex.Message)
                            rowIndex += 1
                        End Try

                    Next

                Else

                    LogMessageToFile("Chart Apply scrolling ")

                    ' Scrolling always rewrites exactly _ScrollSize sheet rows, whatever the
                    ' number of data rows.
                    For rowIndex = xlStartRowCell To CInt(xlStartRowCell + _ScrollSize - 1)
                        If rowIndex - xlStartRowCell + _ScrollPosition < _DataTable.Rows.Count Then
                            ' Sheet row r shows data row index r - start row + _ScrollPosition. With a
                            ' start row of 2, a scroll size of 3 and a position of 0, sheet rows 2
                            ' to 4 read Rows(0) to Rows(2). The check on the line above keeps that
                            ' index below Rows.Count.
                            Dim dr As DataRow = _DataTable.Rows(CInt(rowIndex - xlStartRowCell + _ScrollPosition))
                            ' The same compare-then-write rules apply as in the non-scrolling
                            ' branch. An error abandons only the rest of this row, and the For
                            ' loop advances rowIndex itself, so no extra increment is needed here.
                            Try
                                columnIndex = xlStartColumnCell
                                For Each column As DataColumn In _DataTable.Columns
                                    Dim newvalue As String = ""

                                    If Not (IsDBNull(dr(column.ColumnName))) Then
                                        newvalue = dr(column.ColumnName).ToString()
                                    End If

                                    If rowIndex <> 1 Then
                                        If CStr(xlWorksheet.Cells(rowIndex, columnIndex).value) <> newvalue Then
                                            xlDataChanged = True

                                            If Type.GetTypeCode(column.DataType) = TypeCode.DateTime Then
                                                If IsDBNull(dr(column.ColumnName)) Then
                                                    xlWorksheet.Cells(rowIndex, columnIndex).value = ""
                                                Else
                                                    xlWorksheet.Cells(rowIndex, columnIndex).value = dr(column.ColumnName)
                                                End If
                                            ElseIf IsDBNull(dr(column.ColumnName)) Then
                                                xlWorksheet.Cells(rowIndex, columnIndex).value = ""
                                            Else

                                                Try

                                                    If IsNumeric(dr(column.ColumnName)) Then
                                                        xlWorksheet.Cells(rowIndex, columnIndex).value = CDbl(dr(column.ColumnName))
                                                    Else
                                                        xlWorksheet.Cells(rowIndex, columnIndex).value = dr(column.ColumnName).ToString()
                                                    End If
                                                Catch ex As Exception
                                                    xlWorksheet.Cells(rowIndex, columnIndex).value = dr(column.ColumnName).ToString()
                                                End Try


                                            End If

                                        End If
                                    End If

                                    columnIndex += 1

                                    If columnIndex > xlWorksheet.Columns.Count Then
                                        Exit For
                                    End If

                                Next column
                            Catch ex As Exception
                                LogMessageToFile("Chart " + _Shape.Name + " update cell error: " + ex.Message)
                            End Try

                        Else

                            'this reset line
                            columnIndex = xlStartColumnCell
                            ' Window rows past the end of the data are blanked for as many columns
                            ' as the DataTable has, so values left from an earlier, longer view do
                            ' not linger in the chart.
                            For Each column As DataColumn In _DataTable.Columns
                                If Not (rowIndex = 1 And columnIndex = 1) Then
                                    If CStr(xlWorksheet.Cells(rowIndex, columnIndex).value) <> "" Then
                                        xlDataChanged = True
                                        xlWorksheet.Cells(rowIndex, columnIndex).value = ""
                                    End If

                                    columnIndex += 1

                                    If columnIndex > xlWorksheet.Columns.Count Then
                                        Exit For
                                    End If
                                End If

                            Next
                        End If

                    Next

                End If

                LogMessageToFile("Chart Apply 10 ")
                ' xlDataChanged only affects logging; the source range is checked below whether or
                ' not any cell changed.
                If xlDataChanged Then
                    LogMessageToFile("Chart " + _Shape.Name + " apply: new data values applied on datasheet")
                End If

                ' The source range spans every DataTable row, or the window's rows when scrolling, and uses
                ' the resolved start row and column. With 10 rows, 3 columns, rows starting at 2 and columns at
                ' 1, it is A1:C11.
                v = xlWorksheet.Range(xlWorksheet.Cells(1, 1), _
                                                        xlWorksheet.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + xlStartRowCell - 1, _DataTable.Columns.Count + xlStartColumnCell - 1))

                ' Logs the raw settings as well as the computed address, so a wrong range can be
                ' traced back to the counts and start positions.
                LogMessageToFile("Chart " + _Shape.Name + " range: " + CStr(_DataTable.Rows.Count) + " " + CStr(_StartFillingRowsAt) + " " + CStr(_DataTable.Columns.Count) + " " + CStr(_StartFillingColumnsAt))
                LogMessageToFile("Chart " + _Shape.Name + " range: " + v.Address.ToString())

                ' A resize is needed on the first run, when no address has been stored yet, or
                ' whenever the computed address differs from the stored one.
                Dim refreshSourceRange As Boolean = False
                If _LastSourceRange Is Nothing Then
                    LogMessageToFile("Chart " + _Shape.Name + " range: condition 1 ")
                    refreshSourceRange = True
                Else
                    LogMessageToFile("Chart " + _Shape.Name + " range: condition 2 ")
                    If _LastSourceRange <> v.Address.ToString() Then
                        LogMessageToFile("Chart " + _Shape.Name + " range: condition 3 ")
                        refreshSourceRange = True
                    End If

                End If

                If refreshSourceRange Then
                    ' Address returns absolute references such as "$A$1:$C$11". Stripping the
                    ' dollar signs gives "A1:C11", which is then passed back to Range.
                    Dim newrangestring As String = v.Address.ToString().Replace("$", "")

                    ' Only the sheet's first ListObject is resized. If the sheet has no table, the
                    ' run just logs and nothing is resized, although the new address is still
                    ' stored.
                    If xlWorksheet.ListObjects.Count > 0 Then
                        xlWorksheet.ListObjects(1).Resize(xlWorksheet.Range(newrangestring))
                    Else
                        LogMessageToFile("Chart " + _Shape.Name + " range: condition 4 ")
                    End If

                End If

                ' The address is stored on every run, so an unchanged extent on the next call
                ' skips the resize.
                _LastSourceRange = v.Address.ToString()

                ' The worksheet is released first, then the workbook, then the chart, which is the
                ' reverse of the order they were obtained.
                If Not (xlWorksheet Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorksheet)
                    xlWorksheet = Nothing
                End If

                If Not (xlWorkbook Is Nothing) Then
                    ' Quitting the workbook's Application closes the Excel instance that opened
                    ' the chart data; this happens before the workbook reference is released.
                    xlWorkbook.Application.Quit()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorkbook)
                    xlWorkbook = Nothing
                End If

                If Not (pptChart Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pptChart)
                    pptChart = Nothing
                End If

                ' There are two rounds of collect-and-wait. COM wrappers whose finalizers run in
                ' the first round are then reclaimed in the second.
                GC.Collect()
                GC.WaitForPendingFinalizers()

                GC.Collect()
                GC.WaitForPendingFinalizers()


                'attempt to update chart's data table
                Try
                    ' Moving the control one unit left and then back leaves its position
                    ' unchanged. Any error is ignored, so a failed nudge does not fail the whole
                    ' method.
                    If Not (_SlideUpdateControl Is Nothing) Then
                        _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                        _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
                    End If
                Catch ex As Exception
                End Try

            End If

        End If

    End Sub

#End Region

End Class
End Namespace
