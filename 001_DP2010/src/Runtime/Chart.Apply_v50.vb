' Copies the rows of _DataTable into the first worksheet of the data workbook behind a PowerPoint
' chart shape, so the chart draws from the new values. Apply_v50 opens the chart's workbook and
' can resize the worksheet's first table to fit the data. It writes column names into row 1, then
' writes each data cell only when its text differs from the data. In scroll mode only a window of
' _ScrollSize data rows, starting at _ScrollPosition, is written and any unused window rows are
' blanked. The Static FirstRun flag and the _MakeDataSheetVisible field decide whether the
' datasheet is activated, hidden and closed around the writes.
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace Runtime
Partial Public Class Chart


    ''' <summary>
    ''' Does nothing when _Shape is Nothing, and only logs when _DataTable is Nothing. Cells are
    ''' addressed as Cells(row, column), so colNumber and currentColNumber hold worksheet rows,
    ''' while rowNumber, rowNumber2 and currentRowNumber hold worksheet columns.
    ''' </summary>
    Public Sub Apply_v50()
        ' Static keeps its value between calls on the same instance. It turns False only after the
        ' workbook window is minimized below, so if minimizing fails, the next call activates the
        ' datasheet again.
        Static FirstRun As Boolean = True
        If _Shape IsNot Nothing Then
            LogMessageToFile("Chart Apply")
            Dim dataValueChanged As Boolean
            If _DataTable IsNot Nothing Then
                Dim colNumber As Integer
                Dim rowNumber As Integer
                Dim rowsToFill As Integer
                Dim colsToFill As Integer
                Dim objChartData As Microsoft.Office.Interop.PowerPoint.ChartData = _Shape.Chart.ChartData

                ' On the first call for PowerPoint versions 14 to 16, the chart data is activated
                ' so its workbook can be reached, and _MakeDataSheetVisible is cleared. Because
                ' that is a field, later calls then neither activate, hide nor close the workbook.
                If (_PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16) AndAlso FirstRun = True Then
                    objChartData.Activate()
                    _MakeDataSheetVisible = False
                End If

                ' Activation opens Excel, and hiding the application keeps it off screen while
                ' cells are written. The workbook is closed again at the end of the method.
                If _MakeDataSheetVisible = True Then
                    objChartData.Activate()
                    objChartData.Workbook.application.visible = False
                End If

                ' This is declared without a type, so objWorkbook and objWorksheet are Object and
                ' every call on them is late bound. If the workbook or its first worksheet cannot
                ' be reached, the failure is logged, shown and recorded as the product settings
                ' allow, and the method returns before any cell is touched.
                Dim objWorkbook
                Try
                    objWorkbook = objChartData.Workbook
                Catch ex As Exception
                    Dim message As String = "Failed to open the Excel workbook: " & ex.Message
                    LogMessageToFile(message)
                    If _ProductCapabilities_ShowMessageBox Then
                        MsgBox(message, vbExclamation, "DataPoint Standard")
                    End If
                    If _ProductCapabilities_LogiPointErrors Then
                        AddiPointError("", message)
                    End If
                    Exit Sub
                End Try
                Dim objWorksheet
                Try
                    objWorksheet = objWorkbook.Worksheets(1)
                Catch ex As Exception
                    Dim message As String = "Failed to open the Excel worksheet: " & ex.Message
                    LogMessageToFile(message)
                    If _ProductCapabilities_ShowMessageBox Then
                        MsgBox(message, vbExclamation, "DataPoint Standard")
                    End If
                    If _ProductCapabilities_LogiPointErrors Then
                        AddiPointError("", message)
                    End If
                    Exit Sub
                End Try

                Try
                    ' A failure here is only logged, and the data is still written.
                    If _PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16 Then
                        _Shape.Chart.ChartData.Workbook.application.windowstate = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
                        FirstRun = False
                    End If
                Catch ex As Exception
                    LogMessageToFile("Failed to minimize workbook: " & ex.Message)
                End Try

                Dim fromrow As Integer
                ' Resizing is skipped in scroll mode, where the table keeps its current size.
                ' rowsToFill is the last worksheet row the data occupies: 5 data rows starting at
                ' row 2 give 6.
                If _AdjustNumberOfRows = True And _WillScroll = False Then
                    rowsToFill = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                    If objWorksheet.ListObjects.Count > 0 Then
                        Dim objTable = objWorksheet.ListObjects(1)
                        ' Cells on the table range count from its top-left cell, so relative row
                        ' rowsToFill - Row + 1 ends at worksheet row rowsToFill. A table starting
                        ' at row 1 with rowsToFill 6 ends at relative row 6. The table keeps its
                        ' column count and may grow or shrink.
                        objTable.Resize(objWorksheet.Range(objTable.Range.Cells(1, 1), objTable.Range.Cells(rowsToFill - objTable.Range.Row + 1, objTable.Range.Columns.Count)))
                    End If
                    fromrow = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                End If

                If _AdjustNumberOfColumns = True Then
                    colsToFill = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
                    Dim fromcolumn As Integer
                    fromcolumn = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
                    ' Trimming needs a table and a target column inside the worksheet. A table
                    ' that already ends at or left of fromcolumn is left as it is, because the
                    ' loop only removes columns.
                    If Not colsToFill > objWorksheet.Columns.Count AndAlso objWorksheet.ListObjects.Count > 0 Then
                        Dim objTable = objWorksheet.ListObjects(1)

                        ' The table is trimmed from its right edge, one whole worksheet column at
                        ' a time, until it ends at column fromcolumn. With 3 data columns starting
                        ' at column 2, fromcolumn is 4, so a table A:F loses columns 6 and 5.
                        While objTable.Range.Column + objTable.Range.Columns.Count - 1 > fromcolumn
                            objWorksheet.Columns(objTable.Range.Column + objTable.Range.Columns.Count - 1).Delete()
                        End While
                    End If
                End If

                ' Headers always go into worksheet row 1, starting at column
                ' _StartFillingColumnsAt, whatever row the data starts at. A cell is written only
                ' when its text differs from the column name, and writing stops at the worksheet's
                ' last column.
                If _CopyColumnNameInFirstRow = True Then
                    Dim objCells

                    colNumber = 1
                    Dim rowNumber2 = 1
                    ' A start of 0 or less keeps column 1.
                    If _StartFillingColumnsAt > 0 Then
                        rowNumber2 = _StartFillingColumnsAt
                    End If

                    For Each col As System.Data.DataColumn In _DataTable.Columns
                        If rowNumber2 <= objWorksheet.Columns.Count Then

                            objCells = objWorksheet.Cells(colNumber, rowNumber2)
                            If CStr(objCells.value) <> col.ColumnName Then
                                objCells = objWorksheet.Cells(colNumber, rowNumber2)
                                objCells.value = col.ColumnName
                            End If
                            rowNumber2 += 1
                            If rowNumber2 > objWorksheet.Columns.Count Then
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' colNumber becomes the first data row in the worksheet and rowNumber the first
                ' data column. Start values of 1 or less fall back to 1.
                colNumber = 1
                rowNumber = 1
                If _StartFillingRowsAt > 1 Then
                    colNumber = _StartFillingRowsAt
                End If
                If _StartFillingColumnsAt > 1 Then
                    rowNumber = _StartFillingColumnsAt
                End If

                Dim currentColNumber As Integer
                currentColNumber = colNumber
                Dim objCell

                Dim currentRowNumber As Integer
                If _WillScroll = False Then
                    ' Each DataRow fills one worksheet row, moving down from the start row, and
                    ' each DataColumn fills the next cell to the right. Rows past the worksheet's
                    ' last row and columns past its last column are dropped.
                    For Each dr As System.Data.DataRow In _DataTable.Rows
                        currentRowNumber = rowNumber
                        For Each dc As System.Data.DataColumn In _DataTable.Columns
                            Dim dataValue As String
                            dataValue = ""
                            ' dataValue is the text used for the comparison. DBNull becomes an
                            ' empty string, so a null over an empty cell counts as unchanged and
                            ' is not written.
                            If IsDBNull(dr(dc.ColumnName)) = False Then
                                dataValue = dr(dc.ColumnName).ToString
                            End If

                            'check if this is the same value as when applied before
                            objCell = objWorksheet.Cells(currentColNumber, currentRowNumber)
                            ' Only changed cells are written, and dataValueChanged records whether
                            ' any were, for the log entry below.
                            If CStr(objCell.value) <> dataValue Then
                                dataValueChanged = True
                                ' Dates pass through ConvertDateToLocalCulture as text, and nulls
                                ' become empty cells. Other values are written as Double when CDbl
                                ' accepts them, so numbers stay numeric for the chart; text that
                                ' CDbl rejects is written as a string.
                                If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then

                                    objCell = objWorksheet.Cells(currentColNumber, currentRowNumber)
                                    objCell.value = Me.ConvertDateToLocalCulture(dr(dc.ColumnName) & "")

                                ElseIf IsDBNull(dr(dc.ColumnName)) = True Then

                                    objCell = objWorksheet.Cells(currentColNumber, currentRowNumber)
                                    objCell.value = ""

                                Else
                                    Try
                                        objCell = objWorksheet.Cells(currentColNumber, currentRowNumber)
                                        objCell.value = CDbl(dr(dc.ColumnName))

                                    Catch ex As Exception
                                        objCell = objWorksheet.Cells(currentColNumber, currentRowNumber)
                                        objCell.value = dr(dc.ColumnName).ToString
                                    End Try
                                End If
                            End If

                            currentRowNumber += 1
                            If currentRowNumber > objWorksheet.Columns.Count Then
                                Exit For
                            End If
                        Next
                        currentColNumber += 1
                        If currentColNumber > objWorksheet.Rows.Count Then
                            Exit For
                        End If
                    Next
                Else
                    Dim currentRowInWorksheet As Integer
                    ' The scroll window covers worksheet rows colNumber to colNumber + _ScrollSize
                    ' - 1. With StartFillingRowsAt 2, ScrollSize 3 and ScrollPosition 5, rows 2 to
                    ' 4 show data rows 5 to 7 (zero-based), and row 1 keeps the headers.
                    For currentRowInWorksheet = colNumber To colNumber + _ScrollSize - 1
                        ' The data row index is the window offset plus _ScrollPosition. Window
                        ' rows past the end of the table are blanked instead: with 6 data rows,
                        ' ScrollPosition 5, ScrollSize 3 and start row 2, row 2 shows data row 5
                        ' and rows 3 and 4 are cleared.
                        If currentRowInWorksheet - colNumber + _ScrollPosition < _DataTable.Rows.Count Then
                            Dim dr As System.Data.DataRow
                            dr = _DataTable.Rows(currentRowInWorksheet - colNumber + _ScrollPosition)
                            currentRowNumber = rowNumber
                            For Each dc As System.Data.DataColumn In _DataTable.Columns
                                Dim dataValue As String
                                dataValue = ""
                                If IsDBNull(dr(dc.ColumnName)) = False Then
                                    dataValue = dr(dc.ColumnName).ToString
                                End If

                                'check if this is the same value as when applied before
                                objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                ' This uses the same compare-and-write rules as the branch without
                                ' scrolling, but the worksheet row comes from the window position
                                ' rather than a running counter.
                                If CStr(objCell.value) <> dataValue Then
                                    dataValueChanged = True
                                    If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then

                                        objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                        objCell.value = Me.ConvertDateToLocalCulture(dr(dc.ColumnName) & "")

                                    ElseIf IsDBNull(dr(dc.ColumnName)) = True Then

                                        objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                        objCell.value = ""

                                    Else
                                        Try
                                            objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                            objCell.value = CDbl(dr(dc.ColumnName))

                                        Catch ex As Exception

                                            objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                            objCell.value = dr(dc.ColumnName).ToString
                                        End Try
                                    End If
                                End If

                                currentRowNumber += 1
                                If currentRowNumber > objWorksheet.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        Else
                            'we should clear any value in excel if any
                            currentRowNumber = rowNumber

                            ' Clearing walks only as many columns as the data has, so cells right
                            ' of the last data column are left untouched.
                            For Each dc As System.Data.DataColumn In _DataTable.Columns
                                objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                If CStr(objCell.value) <> "" Then
                                    dataValueChanged = True
                                    objCell = objWorksheet.Cells(currentRowInWorksheet, currentRowNumber)
                                    objCell.value = ""
                                End If
                                currentRowNumber += 1
                                If currentRowNumber > objWorksheet.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                ' The flag affects nothing but this log entry.
                If dataValueChanged = True Then
                    LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")
                End If

                ' The workbook is closed only when this call activated and hid it. After a first
                ' run on versions 14 to 16 the flag is False, so the workbook stays open and
                ' minimized.
                If _MakeDataSheetVisible = True Then
                    objChartData.Workbook.close()
                End If

                If _SlideUpdateControl IsNot Nothing Then
                    ' The control moves one unit left and then back, so its final position is
                    ' unchanged.
                    _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                    _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
                End If
            End If
        End If
    End Sub

End Class
End Namespace
