' Copies the contents of _DataTable into the first worksheet of the chart's embedded Excel
' workbook, then points the chart at the filled range. It opens the chart data, activating and
' minimizing its window only while designing without the generator, and fetches the workbook and
' its first worksheet. It can then delete surplus list-object columns, write column names to row
' 1, and write cell values either for every table row or for a scroll window. A cell is written
' only when its text differs from the new value, and the chart's source range is reset only when
' its address differs from _LastSourceRange, which persists between calls. Once the fill finishes
' or fails, the workbook is closed and its COM references are released.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop


Namespace Runtime
Partial Public Class Chart

    ''' <summary>
    ''' Settings come from class fields: fill offsets, adjust flags, scroll window and design state.
    ''' Failures are reported by log, message box or iPoint error rather than a return value.
    ''' </summary>
    Public Sub Apply_v70()

' refresh data sheet data with _datatable

        If _Shape Is Nothing Then Exit Sub

        ' A missing shape returns before this log line, so it leaves no log entry. A missing table
        ' is logged and then returns.
        LogMessageToFile("Chart Apply")

        If _DataTable Is Nothing Then Exit Sub

        Dim iRowCounter As Integer

        Dim iColumnCounter, i_MostRecentRow, i_MostRecentColumn As Integer

        Dim rr, cc, r, c As Integer

        Dim b_ValuesChanged As Boolean

        Dim oChart As PowerPoint.Chart
        Dim oChartData As PowerPoint.ChartData
        Dim oExcelWorkbook

        ' These two lookups sit outside any Try, so a failure to reach the chart or its chart data
        ' throws to the caller.
        oChart = _Shape.Chart

        oChartData = oChart.ChartData


        Try
            LogMessageToFile("Chart Apply 1 ")
            ' Not binds to the comparison, so the workbook is activated only while designing and
            ' when GeneratorActive is not True. A failure to minimize the Excel window is ignored,
            ' and a failure to activate is only logged.
            If _Designing And Not GeneratorActive = True Then
                oChartData.Activate()
                Try
                    oChartData.Workbook.application.windowstate = PowerPoint.PpWindowState.ppWindowMinimized
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            LogMessageToFile("Chart " & _Shape.Name & " failed to activate workbook: " & ex.Message)
        End Try


        Try
            ' Turning off Excel alerts keeps prompts, such as one raised by Close, from blocking
            ' the fill. Any error here is ignored.
            If Not oChartData Is Nothing Then oChartData.Workbook.application.DisplayAlerts = False

        Catch ex As Exception

        End Try

        Try
            LogMessageToFile("Chart Apply 2 ")
            ' If the workbook cannot be reached, the method reports and returns before the main
            ' Try, so the cleanup in its Finally does not run.
            oExcelWorkbook = oChartData.Workbook

        Catch ex As Exception
            Dim sErrorMessage As String = "Chart " & _Shape.Name & " failed to open the Excel workbook: " & ex.Message
            LogMessageToFile(sErrorMessage)
            If _ProductCapabilities_ShowMessageBox Then
                MsgBox(sErrorMessage, vbExclamation, "DataPoint Standard")
            End If
            If _ProductCapabilities_LogiPointErrors Then
                AddiPointError("", sErrorMessage)
            End If
            Exit Sub
        End Try

        Dim oExcelWorksheet
        Try
            LogMessageToFile("Chart Apply 3 ")

            ' Only the first worksheet is used. This exit also comes before the main Try, so on
            ' failure the catch must close and release the workbook, chart data and chart itself.
            oExcelWorksheet = oExcelWorkbook.Worksheets(1)

        Catch ex As Exception
            Try
                oExcelWorkbook.Close()
                Marshal.ReleaseComObject(oExcelWorkbook)
                Marshal.ReleaseComObject(oChartData)
                Marshal.ReleaseComObject(oChart)
            Catch
            End Try
            Dim sErrorMessage As String = "Chart " & _Shape.Name & " failed to open the Excel worksheet: " & ex.Message
            LogMessageToFile(sErrorMessage)
            If _ProductCapabilities_ShowMessageBox Then
                MsgBox(sErrorMessage, vbExclamation, "DataPoint Standard")
            End If
            If _ProductCapabilities_LogiPointErrors Then
                AddiPointError("", sErrorMessage)
            End If
            Exit Sub
        End Try

        ' The fill runs inside one Try whose Finally closes the workbook and releases the COM
        ' objects, whether the fill returns normally or throws.
        Try
        If _AdjustNumberOfRows And Not _WillScroll Then
            If oExcelWorksheet.ListObjects.Count > 0 Then
                LogMessageToFile("Chart Apply 4 " & _Shape.Name)
                r = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                oExcelWorksheet.ListObjects(1)
                i_MostRecentRow = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
            End If
        End If


        Dim oRange
        If _AdjustNumberOfColumns Then
            ' delete extra columns

            LogMessageToFile("Chart Apply 5 ")

            ' c and i_MostRecentColumn both hold the last sheet column the table occupies; for
            ' example, 3 table columns starting at column 2 give 4. Trimming is skipped when that
            ' number exceeds the sheet's column count.
            c = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
            i_MostRecentColumn = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
            If Not c > oExcelWorksheet.Columns.Count() Then
                If oExcelWorksheet.ListObjects.Count > 0 Then
                    Dim oListObject = oExcelWorksheet.ListObjects(1)
                    ' Columns are removed from the right until the list object ends at the table's
                    ' width plus the column offset. The deleted column is the sheet column
                    ' holding the list's last column.
                    Do While oListObject.Range.Column + oListObject.Range.Columns.Count - 1 > i_MostRecentColumn
                        oExcelWorksheet.Columns(oListObject.Range.Column + oListObject.Range.Columns.Count - 1).Delete
                    Loop
                End If
            End If
        End If

        ' Column names go to row 1, starting at _StartFillingColumnsAt when it is positive and at
        ' column 1 otherwise. A cell already holding the name is left alone, cell A1 is never
        ' written, and the loop stops at the sheet's last column.
        If _CopyColumnNameInFirstRow Then

            LogMessageToFile("Chart Apply 6 ")
            rr = 1 : cc = 1
            If _StartFillingColumnsAt > 0 Then cc = _StartFillingColumnsAt
            For Each dCol1 As DataColumn In _DataTable.Columns
                If cc <= oExcelWorksheet.Columns.Count Then
                    If Not CStr(oExcelWorksheet.Cells(rr, cc).value) = dCol1.ColumnName Then
                        If Not (rr = 1 And cc = 1) Then
                            oExcelWorksheet.Cells(rr, cc).value = dCol1.ColumnName
                        End If
                    End If
                    cc += 1
                    If cc > oExcelWorksheet.Columns.Count() Then ' exit if no more columns in df
                        Exit For
                    End If
                End If
            Next
        End If

        ' Data starts at row _StartFillingRowsAt and column _StartFillingColumnsAt, each raised to
        ' at least 1. With _StartFillingRowsAt = 2, the first table row lands in sheet row 2,
        ' below the header.
        rr = 1 : cc = 1
        If _StartFillingRowsAt > 1 Then rr = _StartFillingRowsAt
        If _StartFillingColumnsAt > 1 Then cc = _StartFillingColumnsAt

        iRowCounter = rr
        LogMessageToFile("Chart Apply 7 ")

        If _WillScroll = False Then
            LogMessageToFile("Chart Apply 8 ")
            ' Non-scroll mode writes every table row in order, one sheet row each, stopping early
            ' at the sheet's last row or column.
            For Each dRow1 As DataRow In _DataTable.Rows
                iColumnCounter = cc
                For Each dCol1 As DataColumn In _DataTable.Columns
                    Dim sContents As String = ""
                    If Not IsDBNull(dRow1(dCol1.ColumnName)) Then
                        sContents = dRow1(dCol1.ColumnName).ToString
                    End If
                    ' The cell and the new value are compared as text, with a null cell counting
                    ' as empty, so unchanged cells are not rewritten. b_ValuesChanged records
                    ' whether anything was written, and cell (1, 1) is skipped here as in the
                    ' header loop.
                    If Not CStr(oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value) = sContents Then
                        If Not (iRowCounter = 1 And iColumnCounter = 1) Then
                            b_ValuesChanged = True
                            ' Dates are written as text in month/day/year 24-hour form. Other
                            ' values that IsNumeric accepts are written as Double so Excel stores
                            ' numbers, and if that conversion throws, the value is written as its
                            ' string instead.
                            If System.Type.GetTypeCode(dCol1.DataType) = TypeCode.DateTime Then
                                oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                    Format(dRow1(dCol1.ColumnName), "MM/dd/yyyy HH:mm:ss")
                            ElseIf IsDBNull(dRow1(dCol1.ColumnName)) Then
                                oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value = ""
                            Else
                                Try
                                    If IsNumeric(dRow1(dCol1.ColumnName)) Then
                                        oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                            CDbl(dRow1(dCol1.ColumnName))
                                    Else
                                        oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                            dRow1(dCol1.ColumnName).ToString
                                    End If
                                Catch ex As Exception
                                    oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                        dRow1(dCol1.ColumnName).ToString
                                End Try


                            End If
                        End If
                    End If
                    iColumnCounter += 1
                    If iColumnCounter > oExcelWorksheet.Columns.Count() Then ' exit if no more columns in df
                        Exit For
                    End If
                Next
                iRowCounter += 1 ' adding the rows to the spreadsheet
                If iRowCounter > oExcelWorksheet.Rows.Count() Then ' exit if no more rows in df
                    Exit For
                End If
            Next
        Else
            LogMessageToFile("Chart Apply 9 ")

            ' Scroll mode fills sheet rows rr to rr + _ScrollSize - 1 from table rows shifted by
            ' _ScrollPosition. For example, with rr = 2, _ScrollPosition = 5 and _ScrollSize = 3,
            ' sheet rows 2 to 4 show table rows at indexes 5 to 7.
            For iRowCounter = rr To rr + _ScrollSize - 1

                ' This test matches the index below: row index iRowCounter - rr + _ScrollPosition
                ' exists only while it is below Rows.Count.
                If iRowCounter - rr + _ScrollPosition < _DataTable.Rows.Count Then
                    Dim dRow1 As DataRow = _DataTable.Rows(iRowCounter - rr + _ScrollPosition)


                    iColumnCounter = cc
                    For Each dCol1 As DataColumn In _DataTable.Columns
                        Dim sContents As String = ""
                        If Not IsDBNull(dRow1(dCol1.ColumnName)) Then
                            sContents = dRow1(dCol1.ColumnName).ToString
                        End If
                        If Not CStr(oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value) = sContents Then
                            If Not (iRowCounter = 1 And iColumnCounter = 1) Then
                                b_ValuesChanged = True
                                If System.Type.GetTypeCode(dCol1.DataType) = TypeCode.DateTime Then
                                    oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                        Format(dRow1(dCol1.ColumnName), "MM/dd/yyyy HH:mm:ss")
                                ElseIf IsDBNull(dRow1(dCol1.ColumnName)) Then
                                    oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value = ""
                                Else
                                    Try
                                        If IsNumeric(dRow1(dCol1.ColumnName)) Then
                                            oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                                CDbl(dRow1(dCol1.ColumnName))
                                        Else
                                            oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                                dRow1(dCol1.ColumnName).ToString
                                        End If
                                    Catch ex As Exception
                                        oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value =
                                            dRow1(dCol1.ColumnName).ToString
                                    End Try

                                End If
                            End If
                        End If
                        iColumnCounter += 1
                        If iColumnCounter > oExcelWorksheet.Columns.Count() Then ' exit if no more columns in df
                            Exit For
                        End If
                    Next

                Else

                    ' Sheet rows in the window that fall past the table's end are blanked. Only
                    ' cells that are not already empty are touched, and each one cleared also sets
                    ' b_ValuesChanged.
                    iColumnCounter = cc
                    For Each dCol1 As DataColumn In _DataTable.Columns
                        If Not (iRowCounter = 1 And iColumnCounter = 1) Then

                            If CStr(oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value) <> "" Then
                                b_ValuesChanged = True
                                oExcelWorksheet.Cells(iRowCounter, iColumnCounter).value = ""
                            End If

                        End If
                        iColumnCounter += 1
                        If iColumnCounter > oExcelWorksheet.Columns.Count() Then
                            Exit For
                        End If
                    Next

                End If

            Next
        End If

        LogMessageToFile("Chart Apply 10 ")
        ' The flag only decides whether this log line is written.
        If b_ValuesChanged Then LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")
        LogMessageToFile("Chart Apply 11 ")
        If _AdjustNumberOfRows Or _AdjustNumberOfColumns Then

            ' The source range always starts at A1, so it includes the header row and any columns
            ' left of the fill start. For example, rr = 2, cc = 1 and a 5-row, 3-column table give
            ' Cells(1,1) to Cells(6,3). In scroll mode the height comes from _ScrollSize instead,
            ' so rr = 2 and _ScrollSize = 3 end at row 4.
            Dim iLastRow As Integer = _DataTable.Rows.Count + rr - 1
            If _WillScroll Then iLastRow = _ScrollSize + rr - 1
            oRange = oExcelWorksheet.Range(oExcelWorksheet.Cells(1, 1), oExcelWorksheet.Cells(iLastRow, _DataTable.Columns.Count + cc - 1))
            LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)
            LogMessageToFile("Chart " & _Shape.Name & " range: " & oRange.Address.ToString)
            ' SetSourceData is called on the first apply, and afterwards only when the address
            ' differs from the stored one. The stored text is the address alone, while the call
            ' prefixes the sheet name as "Sheet!address".
            If _LastSourceRange Is Nothing Then
                LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")
                _Shape.Chart.SetSourceData(oExcelWorksheet.Name.ToString & "!" & oRange.Address.ToString, Missing.Value)
            Else
                LogMessageToFile("Chart " & _Shape.Name & " range: condition 2 ")
                If Not _LastSourceRange = oRange.Address.ToString Then
                    LogMessageToFile("Chart " & _Shape.Name & " range: condition 3 ")
                    _Shape.Chart.SetSourceData(oExcelWorksheet.Name.ToString & "!" & oRange.Address.ToString, Missing.Value)
                End If
            End If

            ' The address is stored after every apply that adjusts rows or columns, for the
            ' comparison on the next call.
            _LastSourceRange = oRange.Address.ToString
        End If


        Try

            ' The control is moved left by one and then back, so its final position is unchanged.
            ' Errors here are ignored.
            If Not _SlideUpdateControl Is Nothing Then
                _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
            End If

        Catch ex As Exception

        End Try

        Finally
        Try
            ' The workbook is closed before its COM references are released, also after an error above.
            If Not oExcelWorkbook Is Nothing Then oExcelWorkbook.Close()

        Catch ex As Exception
            LogMessageToFile("Chart " & _Shape.Name & " cleanup error (2): " & ex.Message)
        End Try


        ' Release runs after Close. If one release throws, the later ones in this block are
        ' skipped and the error is logged.
        Try
            Marshal.ReleaseComObject(oExcelWorksheet)
            Marshal.ReleaseComObject(oExcelWorkbook)
            Marshal.ReleaseComObject(oChartData)
            Marshal.ReleaseComObject(oChart)

        Catch ex As Exception
            LogMessageToFile("Chart " & _Shape.Name & " cleanup error (3): " & ex.Message)
        End Try

        ' Clearing the locals drops the last managed references to the COM wrappers.
        Try
            oExcelWorksheet = Nothing
            oExcelWorkbook = Nothing
            oChartData = Nothing
            oChart = Nothing

        Catch ex As Exception
            LogMessageToFile("Chart " & _Shape.Name & " cleanup error: " & ex.Message)
        End Try
        End Try

    End Sub


End Class
End Namespace
