' Copies a DataTable into the Excel datasheet behind a PowerPoint chart shape and then points the
' chart at the filled range. Apply_v61 activates the chart's workbook on PowerPoint 14 to 16,
' opens the first worksheet, may trim table columns, and writes header names and cell values only
' where the cell text differs. It then resets the chart's source data when the computed address
' differs from the one cached in _LastSourceRange. Its behaviour depends on class fields such as
' _StartFillingRowsAt, _StartFillingColumnsAt, _WillScroll, _ScrollPosition and _ScrollSize, which
' must be set before the call.
Namespace Runtime
Partial Public Class Chart

#Region "Members"
#End Region


    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set, and returns early when the workbook
    ''' or its first worksheet can't be reached.
    ''' </summary>
    Public Sub Apply_v61()

        ' A Static local in an instance method is kept per Chart instance, so activation repeats
        ' on each call until minimizing the window succeeds once.
        Static Activate_chart As Boolean = True
        If _Shape IsNot Nothing Then

            LogMessageToFile("Chart Apply")
            If _DataTable IsNot Nothing Then

                ' One ChartData reference serves both the activation below and the workbook
                ' lookup, so both act on the same embedded data.
                Dim _ChartData As Microsoft.Office.Interop.PowerPoint.ChartData = _Shape.Chart.ChartData

                ''
                ''
                '' Activate chart data
                ''
                ''
                If _PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16 Then
                    ' Activation failures are only logged, and the code still goes on to read the
                    ' workbook, which may then fail and end the method.
                    Try
                        '' Activate chart data
                        If Activate_chart Then
                            _ChartData.Activate()

                            Try
                                ' Errors while hiding the Excel application are swallowed without
                                ' logging, so a failure here never stops activation.
                                _ChartData.Workbook.application.visible = False
                            Catch ex As Exception
                            End Try

                        End If
                    Catch ex As Exception
                        LogMessageToFile("Failed to activate workbook: " & ex.Message)
                    End Try

                    '' Change window state   
                    Try
                        ' The flag is cleared only here, after minimizing succeeds, so a failed
                        ' minimize makes the next call activate again.
                        _Shape.Chart.ChartData.Workbook.application.windowstate = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
                        Activate_chart = False
                    Catch ex As Exception
                        LogMessageToFile("Failed to change windowstate workbook: " & ex.Message)
                    End Try
                End If


                ''
                ''
                '' Open excel
                ''
                ''
                Dim ExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook
                ' When the workbook can't be reached, the method logs the error, optionally shows
                ' it or records it, and returns before changing any cell or the chart.
                Try
                    ExcelWorkbook = _ChartData.Workbook
                Catch ex As Exception
                    Dim ErrorMessage As String = "Failed to open the Excel workbook: " & ex.Message
                    LogMessageToFile(ErrorMessage)

                    If _ProductCapabilities_ShowMessageBox Then
                        MsgBox(ErrorMessage, MsgBoxStyle.Exclamation, "DataPoint Standard")
                    End If
                    If _ProductCapabilities_LogiPointErrors Then
                        AddiPointError("", ErrorMessage)
                    End If

                    Exit Sub
                End Try

                ''
                ''
                '' Open worksheet
                ''
                ''
                Dim ExcelWorksheet As Microsoft.Office.Interop.Excel.Worksheet
                Try
                    ' Excel collections are 1-based, so index 1 is the first sheet; every later
                    ' step reads and writes only this sheet.
                    ExcelWorksheet = CType(ExcelWorkbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
                Catch ex As Exception
                    Dim ErrorMessage As String = "Failed to open the Excel worksheet: " & ex.Message
                    LogMessageToFile(ErrorMessage)

                    If _ProductCapabilities_ShowMessageBox Then
                        MsgBox(ErrorMessage, MsgBoxStyle.Exclamation, "DataPoint Standard")
                    End If
                    If _ProductCapabilities_LogiPointErrors Then
                        AddiPointError("", ErrorMessage)
                    End If

                    Exit Sub
                End Try

                ''
                ''
                '' Adjust number of rows
                ''
                ''
                If _AdjustNumberOfRows And Not _WillScroll Then

                    Dim DesiredRowsCount As Integer

                    DesiredRowsCount = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)

                    Dim _ListObject As Microsoft.Office.Interop.Excel.ListObject
                    _ListObject = If(ExcelWorksheet.ListObjects.Count > 0, ExcelWorksheet.ListObjects(1), Nothing)

                    Dim CurrentRowsCount As Integer
                    CurrentRowsCount = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)

                End If

                If _AdjustNumberOfColumns Then

                    Dim DesiredColumnsCount As Integer
                    DesiredColumnsCount = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)

                    Dim CurrentColumnsCount As Integer
                    CurrentColumnsCount = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)

                    ' Trimming runs only when the wanted width fits within the sheet's column
                    ' count.
                    If DesiredColumnsCount <= ExcelWorksheet.Columns.Count Then

                        If ExcelWorksheet.ListObjects.Count > 0 Then
                            ' Declared as Object, so Range and its members are resolved late-bound
                            ' at run time.
                            Dim _ListObject As Object = ExcelWorksheet.ListObjects(1)
                            ' Deletes sheet columns until the first table is no wider than the
                            ' data columns plus the starting offset. Example: 3 data columns
                            ' starting at column 2 give 4, so a table A:F loses two. The
                            ' deleted column is the sheet column holding the table's last column.
                            Do While _ListObject.Range.Column + _ListObject.Range.Columns.Count - 1 > CurrentColumnsCount

                                ' The range is read again on each pass because every delete
                                ' shrinks the table; the loop ends once the table's right edge
                                ' reaches CurrentColumnsCount.
                                ExcelWorksheet.Columns(_ListObject.Range.Column + _ListObject.Range.Columns.Count - 1).Delete()

                            Loop
                        End If

                    End If

                End If

                ''
                ''
                '' Copy column name
                ''
                ''
                Dim Row, Column As Integer    'The row/column counter
                ' Header names always go to sheet row 1, whatever _StartFillingRowsAt says.
                If _CopyColumnNameInFirstRow Then
                    Row = 1    'Always row 1 in case of column names
                    Column = 1

                    ' A start column of 0 or below leaves the headers starting at column 1.
                    If _StartFillingColumnsAt > 0 Then Column = _StartFillingColumnsAt

                    For Each _DataColumn As DataColumn In _DataTable.Columns

                        If Column <= ExcelWorksheet.Columns.Count Then

                            ' CStr turns an empty cell into an empty string, so only headers that
                            ' actually differ are written and unchanged cells are left as they
                            ' are.
                            If CStr(ExcelWorksheet.Cells(Row, Column).value) <> _DataColumn.ColumnName Then
                                ExcelWorksheet.Cells(Row, Column).value = _DataColumn.ColumnName
                            End If

                            Column = Column + 1

                            If Column > ExcelWorksheet.Columns.Count Then Exit For

                        End If

                    Next _DataColumn

                End If

                ''
                ''
                '' Copy values into datasheet
                ''
                ''
                Row = 1
                Column = 1

                Dim ValueChanged As Boolean

                ' Start values of 1 or less keep row and column at 1, so a zero or negative start
                ' never makes an invalid cell index.
                If _StartFillingRowsAt > 1 Then Row = _StartFillingRowsAt
                If _StartFillingColumnsAt > 1 Then Column = _StartFillingColumnsAt

                Dim CurrentRow As Integer
                Dim CurrentColumn As Integer

                ' CurrentRow walks down the sheet, while Row keeps the first data row for the
                ' range calculation at the end.
                CurrentRow = Row

                If Not _WillScroll Then  '' 2013-05-15 Code added to support scroll chart controls
                    '' convert datatable to datasheet
                    For Each _DataRow As DataRow In _DataTable.Rows    'Loop through all rows

                        CurrentColumn = Column

                        For Each _DataColumn As DataColumn In _DataTable.Columns

                            Dim _Value As String = ""
                            ' DBNull is compared as an empty string, so a null value matches an
                            ' empty cell and causes no write.
                            If Not IsDBNull(_DataRow(_DataColumn.ColumnName)) Then
                                _Value = _DataRow(_DataColumn.ColumnName).ToString
                            End If

                            ' The comparison is textual, for example a cell holding the number 3
                            ' matches a value whose text is "3", so only cells that really changed
                            ' are written and counted in ValueChanged.
                            If CStr(ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value) <> _Value Then
                                ValueChanged = True
                                If Type.GetTypeCode(_DataColumn.DataType) = TypeCode.DateTime Then
                                    ' Dates are turned into text by the concatenation and then
                                    ' passed to ConvertDateToLocalCulture before being written.
                                    ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = ConvertDateToLocalCulture(_DataRow(_DataColumn.ColumnName) & "")
                                Else
                                    If IsDBNull(_DataRow(_DataColumn.ColumnName)) Then
                                        ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = ""
                                    Else
                                        Try
                                            ' Writing a Double lets the chart treat the value as
                                            ' numeric; text such as "12.5" is parsed under the
                                            ' current culture, and anything that won't parse falls
                                            ' back to its string form.
                                            ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = CType(_DataRow(_DataColumn.ColumnName), Double)
                                        Catch ex As Exception
                                            ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = _DataRow(_DataColumn.ColumnName).ToString
                                        End Try
                                    End If

                                End If
                            End If

                            CurrentColumn = CurrentColumn + 1
                            ' Extra data columns beyond the sheet's last column are dropped for
                            ' this row.
                            If CurrentColumn > ExcelWorksheet.Columns.Count Then Exit For

                        Next _DataColumn

                        CurrentRow = CurrentRow + 1

                        ' Rows beyond the sheet's last row are dropped by leaving the row loop.
                        If CurrentRow > ExcelWorksheet.Rows.Count Then
                            Exit For
                        End If

                    Next _DataRow   'End loop all rows

                Else

                    ' Scrolling shows a fixed window of ScrollSize sheet rows starting at Row.
                    ' Each sheet row maps to data row index CurrentRow - Row + ScrollPosition.
                    ' Example: Row 2, ScrollPosition 5, ScrollSize 3 fills sheet rows 2 to 4 from
                    ' data indexes 5 to 7.
                    For CurrentRow = Row To Row + _ScrollSize - 1

                        ' Window rows past the end of the table go to the clearing branch; for
                        ' example, 6 data rows with ScrollPosition 5 and ScrollSize 3 fill one row
                        ' from index 5 and clear the next two.
                        If CurrentRow - Row + _ScrollPosition < _DataTable.Rows.Count Then
                            Dim _DataRow As DataRow = _DataTable.Rows(CurrentRow - Row + _ScrollPosition)

                            CurrentColumn = Column

                            For Each _DataColumn As DataColumn In _DataTable.Columns

                                Dim _Value As String = ""
                                If Not IsDBNull(_DataRow(_DataColumn.ColumnName)) Then
                                    _Value = _DataRow(_DataColumn.ColumnName).ToString
                                End If

                                ' Same changed-only write as in the non-scrolling loop, but CDbl
                                ' is used for the numeric attempt.
                                If CStr(ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value) <> _Value Then
                                    ValueChanged = True
                                    If Type.GetTypeCode(_DataColumn.DataType) = TypeCode.DateTime Then
                                        ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = ConvertDateToLocalCulture(_DataRow(_DataColumn.ColumnName) & "")
                                    Else
                                        If IsDBNull(_DataRow(_DataColumn.ColumnName)) Then
                                            ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = ""
                                        Else
                                            Try
                                                ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = CDbl(_DataRow(_DataColumn.ColumnName))
                                            Catch ex As Exception
                                                ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = _DataRow(_DataColumn.ColumnName).ToString
                                            End Try
                                        End If

                                    End If
                                End If

                                CurrentColumn = CurrentColumn + 1
                                If CurrentColumn > ExcelWorksheet.Columns.Count Then Exit For

                            Next _DataColumn
                        Else
                            ' Clearing rows past the data keeps values from an earlier scroll
                            ' position from staying visible in the window.
                            CurrentColumn = Column

                            For Each _DataColumn As DataColumn In _DataTable.Columns
                                ' Only cells that hold text are blanked, so ValueChanged stays
                                ' False when the row is already empty.
                                If CStr(ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value) <> "" Then
                                    ValueChanged = True
                                    ExcelWorksheet.Cells(CurrentRow, CurrentColumn).value = ""
                                End If
                                CurrentColumn = CurrentColumn + 1
                                If CurrentColumn > ExcelWorksheet.Columns.Count Then Exit For

                            Next _DataColumn
                        End If

                    Next
                End If

                ' One log line per call no matter how many cells changed; nothing is logged when
                ' the sheet already matched.
                If ValueChanged Then LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")

                '' check if the range is changed (only if number of rows/columns can be changed then we check the data range)
                If _AdjustNumberOfRows Or _AdjustNumberOfColumns Then
                    ' The range always starts at A1 and ends at the last data cell. Example: 10
                    ' rows starting at row 2 and 3 columns starting at column 1 give Cells(11, 3),
                    ' which is $A$1:$C$11. In scroll mode it covers the window's rows only.
                    Dim NewRange As Object = ExcelWorksheet.Range(ExcelWorksheet.Cells(1, 1), ExcelWorksheet.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + Row - 1, _DataTable.Columns.Count + Column - 1))
                    ' Logs the raw counts and start offsets that feed the range calculation, next
                    ' to the resulting address on the next line.
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & NewRange.Address.ToString)

                    ' The first call always sets the source data; later calls set it only when the
                    ' address differs from the cached one.
                    If _LastSourceRange Is Nothing Then
                        LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")
                        ' The source reference has the form SheetName!$A$1:$C$11, that is the
                        ' sheet name, an exclamation mark and the absolute address.
                        _Shape.Chart.SetSourceData(ExcelWorksheet.Name.ToString & "!" & NewRange.Address.ToString)
                    Else
                        LogMessageToFile("Chart " & _Shape.Name & " range: condition 2 ")
                        If _LastSourceRange <> NewRange.Address.ToString Then
                            LogMessageToFile("Chart " & _Shape.Name & " range: condition 3 ")
                            _Shape.Chart.SetSourceData(ExcelWorksheet.Name.ToString & "!" & NewRange.Address.ToString)
                        End If
                    End If
                    ' The cache is updated on every pass through this block, even when the address
                    ' didn't change.
                    _LastSourceRange = NewRange.Address.ToString

                End If

                '' chart update control
                Try
                    ' Moves the control one unit left and then back, so its final position is
                    ' unchanged; any error here is ignored.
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
