' Copies a chart's DataTable into the first worksheet of the chart's embedded data workbook, one
' cell at a time. It reaches the workbook through ChartData, and for some PowerPoint versions it
' first activates the data, hides it and minimizes it. It can trim the sheet's first list object
' to the table's width and can write a header row of column names. Data is then written either in
' full from the start row and column, or, when scrolling, as a window of _ScrollSize rows from
' _ScrollPosition, with unused window rows blanked. A cell is written only when its text differs
' from the table value.
Namespace Runtime
    Partial Public Class Chart
        Public Sub Apply_v57()
            ' Static in an instance method, so each Chart object keeps its own flag across calls.
            ' The flag is cleared only after the window-state write succeeds, so activating and
            ' hiding repeat on each call until minimizing has worked once.
            Static workbook_is_to_be_minimized As Boolean = True
            ' Without a shape nothing happens at all; without a DataTable only the log line is
            ' written.
            If Not Me._Shape Is Nothing Then
                LogMessageToFile("Chart Apply")

                If Not Me._DataTable Is Nothing Then
                    Dim chart_ As Microsoft.Office.Interop.PowerPoint.Chart
                    chart_ = _Shape.Chart
                    Dim chartData_ As Microsoft.Office.Interop.PowerPoint.ChartData
                    chartData_ = _Shape.Chart.ChartData

                    Dim workbook_, worksheet_ As Object

                    Dim columnOffset_EndingColumn As Integer
                    Dim rowOffset_EndingRow As Integer

                    ' ChartData.Activate opens the data workbook so its Application can be
                    ' reached. For any other version both this step and the minimize step are
                    ' skipped, and the workbook is read directly below.
                    If (_PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16) AndAlso workbook_is_to_be_minimized Then
                        chartData_.Activate()
                        Try
                            ' Any error while hiding the application is swallowed, so the update
                            ' still goes ahead.
                            chartData_.Workbook.application.visible = False

                        Catch ex As Exception

                        End Try
                    End If

                    Try
                        If (_PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16) Then
                            ' If this write throws, the flag stays True and the next call
                            ' activates again.
                            _Shape.Chart.ChartData.Workbook.application.windowstate = -4140 'workbook minimized
                            workbook_is_to_be_minimized = False
                        End If
                    Catch ex As Exception
                        LogMessageToFile("Failed to minimize workbook: " & ex.Message)
                    End Try

                    ' This lookup and the worksheet lookup below handle failure the same way. Each
                    ' logs the error, shows a message box if _ProductCapabilities_ShowMessageBox
                    ' is set and adds an AddiPointError entry if
                    ' _ProductCapabilities_LogiPointErrors is set. Each then returns with no cells
                    ' written.
                    Try
                        workbook_ = chartData_.Workbook

                    Catch ex As Exception 'fails if workbook has been closed

                        Dim str1 As String = "Failed to open the Excel workbook: " & ex.Message
                        LogMessageToFile(str1)

                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox(str1, 48, "DataPoint Standard")
                        End If

                        If _ProductCapabilities_LogiPointErrors Then

                            AddiPointError("", str1)

                        End If

                        Return
                    End Try

                    Try
                        ' Only the first worksheet is used, and every cell read and write below
                        ' goes to it.
                        worksheet_ = workbook_.Worksheets(1)

                    Catch ex As Exception 'fails if workbook has been closed
                        Dim str1 As String = "Failed to open the Excel worksheet: " & ex.Message
                        LogMessageToFile(str1)

                        If _ProductCapabilities_ShowMessageBox Then
                            MsgBox(str1, 48, "DataPoint Standard")
                        End If

                        If _ProductCapabilities_LogiPointErrors Then

                            AddiPointError("", str1)

                        End If

                        Return
                    End Try

                    ' This block only computes the ending row; no sheet rows are added or removed
                    ' here. It is skipped when scrolling.
                    If Me._AdjustNumberOfRows And Not Me._WillScroll Then
                        Dim newEndingRow As Integer = Me._DataTable.Rows.Count + (Me._StartFillingRowsAt - 1)

                        Dim listobject_ = If(worksheet_.ListObjects.Count > 0, worksheet_.ListObjects(1), Nothing)

                        rowOffset_EndingRow = Me._DataTable.Rows.Count + (Me._StartFillingRowsAt - 1)

                    End If

                    ' The ending column is the last sheet column the table fills. Example:
                    ' _StartFillingColumnsAt 2 with 3 table columns gives 3 + (2 - 1) = 4.
                    If Me._AdjustNumberOfColumns Then
                        Dim newEndingColumn As Integer = Me._DataTable.Columns.Count + (Me._StartFillingColumnsAt - 1)
                        columnOffset_EndingColumn = Me._DataTable.Columns.Count + (Me._StartFillingColumnsAt - 1)
                        ' Trimming runs only when the ending column lies within the sheet and the
                        ' sheet has a list object. Only the first list object is considered.
                        If Not (newEndingColumn > worksheet_.Columns.Count) AndAlso worksheet_.ListObjects.Count > 0 Then
                            Dim listobject_ = worksheet_.ListObjects(1)
                            ' The width is re-read on every pass, so one sheet column is deleted
                            ' per pass. The column deleted is the sheet column holding the table's
                            ' last column.
                            While listobject_.Range.Column + listobject_.Range.Columns.Count - 1 > columnOffset_EndingColumn
                                ' Continuing the example, a list object starting at column 2 and 5
                                ' columns wide ends at column 6. Columns 6 and then 5 are deleted,
                                ' and the loop stops once the table ends at 4. A table already
                                ' that narrow or narrower is left alone.
                                worksheet_.Columns(listobject_.Range.Column + listobject_.Range.Columns.Count - 1).Delete()
                            End While
                        End If
                    End If

                    Dim applyRow As Integer
                    Dim applyColumn As Integer

                    ' The header row always goes to sheet row 1, whatever _StartFillingRowsAt is.
                    ' It starts at _StartFillingColumnsAt when that is positive, otherwise at
                    ' column 1.
                    If _CopyColumnNameInFirstRow Then

                        Dim columnNameRowOffset As Integer = 1
                        Dim columnNameColumnOffset As Integer = 1
                        If Me._StartFillingColumnsAt > 0 Then
                            columnNameColumnOffset = Me._StartFillingColumnsAt
                        End If

                        For Each column_ As DataColumn In Me._DataTable.Columns
                            If columnNameColumnOffset <= worksheet_.Columns.Count Then

                                ' Cells are compared as text, so a header that is already correct
                                ' causes no write.
                                If CStr(worksheet_.Cells(columnNameRowOffset, columnNameColumnOffset).value) <> column_.ColumnName Then
                                    worksheet_.Cells(columnNameRowOffset, columnNameColumnOffset).value = column_.ColumnName
                                End If

                                columnNameColumnOffset = columnNameColumnOffset + 1

                                ' Writing stops at the sheet's last column, and any further table
                                ' columns get no header.
                                If columnNameColumnOffset > worksheet_.Columns.Count Then
                                    Exit For
                                End If

                            End If

                        Next

                    End If

                    applyRow = 1
                    applyColumn = 1


                    ' Start values of 1 or less leave the data origin at row 1 or column 1. A
                    ' start row of 2 or more is what keeps data below the header row.
                    If Me._StartFillingRowsAt > 1 Then applyRow = CInt(Me._StartFillingRowsAt)
                    If Me._StartFillingColumnsAt > 1 Then applyColumn = CInt(Me._StartFillingColumnsAt)

                    Dim applyValueToExcel As Object

                    ' Set by any cell write in either branch and used only for the log line at the
                    ' end.
                    Dim dataChanged As Boolean

                    Dim rowOffset As Integer = applyRow

                    ' Each table row goes to the next sheet row from applyRow, and each column to
                    ' the next sheet column from applyColumn.
                    If Not Me._WillScroll Then
                        For Each row_ As DataRow In Me._DataTable.Rows
                            Dim columnOffset As Integer = applyColumn
                            For Each column_ As DataColumn In Me._DataTable.Columns

                                Dim cellValue As String = ""

                                ' A null value compares as empty text, so a null against an empty
                                ' cell causes no write.
                                If Not IsDBNull(row_(column_.ColumnName)) Then cellValue = row_(column_.ColumnName).ToString

                                applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)

                                ' CStr of the cell's current value is compared with the table
                                ' value's text. Only a mismatch causes a write and sets
                                ' dataChanged.
                                If CStr(applyValueToExcel.value) <> cellValue Then
                                    dataChanged = True

                                    ' Date-typed columns are written through
                                    ' ConvertDateToLocalCulture using the value's text. Nulls in
                                    ' other columns become an empty string, and every other value
                                    ' is tried as a Double first.
                                    If Type.GetTypeCode(column_.DataType) = TypeCode.DateTime Then

                                        applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)

                                        applyValueToExcel.value = ConvertDateToLocalCulture(row_(column_.ColumnName) & "")

                                    ElseIf IsDBNull(row_(column_.ColumnName)) Then
                                        'set the cell to the empty string
                                        applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                        applyValueToExcel.value = ""
                                    Else

                                        Try
                                            applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                            ' CDbl throws for non-numeric text, and the catch then
                                            ' writes the value's text instead. For example, 12 is
                                            ' stored as a number and "abc" as text.
                                            applyValueToExcel.value = CDbl(row_(column_.ColumnName))
                                        Catch ex As Exception
                                            'just try the general case
                                            applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                            applyValueToExcel.value = row_(column_.ColumnName).ToString
                                        End Try

                                    End If

                                End If

                                columnOffset = columnOffset + 1
                                ' Table columns past the sheet's width are skipped for this row.
                                If columnOffset > worksheet_.Columns.Count Then
                                    Exit For
                                End If

                            Next
                            rowOffset = rowOffset + 1
                            ' Table rows past the sheet's last row are not written.
                            If rowOffset > worksheet_.Rows.Count Then
                                Exit For
                            End If

                        Next
                    Else 'the data set is scrolling

                        ' The window covers sheet rows applyRow through applyRow + _ScrollSize -
                        ' 1. Example: applyRow 2 and _ScrollSize 4 give rows 2 to 5.
                        Dim minScrollingCellOffset As Integer = applyRow
                        Dim maxScrollingCellOffset As Integer = applyRow + Me._ScrollSize - 1
                        For rowOffset = minScrollingCellOffset To maxScrollingCellOffset
                            ' Checks that the table index rowOffset - applyRow + _ScrollPosition
                            ' is below Rows.Count. Continuing the example with _ScrollPosition 3
                            ' and 5 table rows: sheet rows 2 and 3 show Rows(3) and Rows(4), while
                            ' rows 4 and 5 fail the check and are blanked.
                            If rowOffset - applyRow + 1 + Me._ScrollPosition <= Me._DataTable.Rows.Count Then
                                Dim row_ As DataRow
                                ' The index depends on the sheet row as well as the scroll
                                ' position. Example: with _StartFillingRowsAt 2 and
                                ' _ScrollPosition 0, sheet row 2 shows Rows(0); with
                                ' _ScrollPosition 3, it shows Rows(3).
                                row_ = Me._DataTable.Rows(rowOffset - applyRow + Me._ScrollPosition)
                                Dim columnOffset As Integer = applyColumn
                                For Each column_ As DataColumn In Me._DataTable.Columns

                                    Dim cellValue As String = ""

                                    If Not IsDBNull(row_(column_.ColumnName)) Then cellValue = row_(column_.ColumnName).ToString

                                    ' The compare-and-write rules here match the non-scrolling
                                    ' branch.
                                    applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)

                                    If CStr(applyValueToExcel.value) <> cellValue Then
                                        dataChanged = True

                                        If Type.GetTypeCode(column_.DataType) = TypeCode.DateTime Then

                                            applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)

                                            applyValueToExcel.value = ConvertDateToLocalCulture(row_(column_.ColumnName) & "")

                                        ElseIf IsDBNull(row_(column_.ColumnName)) Then
                                            'set the cell to the empty string
                                            applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                            applyValueToExcel.value = ""
                                        Else

                                            Try
                                                applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                                applyValueToExcel.value = CDbl(row_(column_.ColumnName))
                                            Catch ex As Exception
                                                'just try the general case
                                                applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                                applyValueToExcel.value = row_(column_.ColumnName).ToString
                                            End Try

                                        End If

                                    End If

                                    columnOffset = columnOffset + 1
                                    If columnOffset > worksheet_.Columns.Count Then
                                        Exit For
                                    End If

                                Next
                            Else 'just clear the remaining rows out
                                ' Blanking covers one cell per table column from applyColumn, so
                                ' cells further right are untouched. Cells that are already empty
                                ' are not rewritten.
                                Dim columnOffset As Integer = applyColumn
                                For Each column_ As DataColumn In Me._DataTable.Columns

                                    applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)

                                    If CStr(applyValueToExcel.value) <> "" Then
                                        dataChanged = True
                                        applyValueToExcel = worksheet_.Cells(rowOffset, columnOffset)
                                        applyValueToExcel.value = ""

                                    End If

                                    columnOffset = columnOffset + 1
                                    If columnOffset > worksheet_.Columns.Count Then
                                        Exit For
                                    End If

                                Next
                            End If
                        Next
                    End If

                    ' dataChanged only decides whether this log line is written; it has no other
                    ' effect.
                    If dataChanged Then LogMessageToFile("Chart " & Me._Shape.Name & " apply: New data values applied on datasheet")

                    If Not Me._SlideUpdateControl Is Nothing Then
                        ' The two writes leave Left at its original value.
                        Me._SlideUpdateControl.Left = Me._SlideUpdateControl.Left - 1
                        Me._SlideUpdateControl.Left = Me._SlideUpdateControl.Left + 1
                    End If
                End If
            End If
        End Sub
    End Class
End Namespace
