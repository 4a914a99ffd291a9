' Copies the rows of a DataTable into the worksheet behind a chart shape, then fits the
' worksheet's first table to the written area and saves and releases the workbook. The worksheet,
' workbook and chart are held in the class fields ws, wb and oChart, opened on entry when ws is
' Nothing and released and cleared at the end, so each call reopens the datasheet. Data is written
' either as the whole table or as a window of _ScrollSize rows starting at _ScrollPosition. The
' address of the written range is kept in _LastSourceRange so the table is resized only when that
' address changes.
Imports System.Linq
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Runtime.InteropServices


Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports DP2010.Runtime.DP15STD.PresentationPoint

Namespace Runtime
Partial Public Class Chart


    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set. A cell is written only when its
    ''' current text differs from the new value, so unchanged data leaves the sheet unchanged.
    ''' </summary>
    Public Sub Apply_v124()

        If _Shape IsNot Nothing Then
            modFunctions.LogMessageToFile("Chart Apply")
            If _DataTable IsNot Nothing Then
                Try
                    ' An already held ws is reused; otherwise the chart data is activated, its
                    ' workbook's application is hidden, and the first worksheet is taken.
                    If ws Is Nothing Then
                        oChart = _Shape.Chart
                        oChart.ChartData.Activate()
                        wb = oChart.ChartData.Workbook
                        wb.Application.Visible = False
                        ws = wb.Worksheets(1)
                    End If
                Catch ex As Exception
                    ' On failure, whatever was acquired is released and cleared. Errors during
                    ' this cleanup are swallowed so that the open error is the one passed on.
                    LogMessageToFile("Failed to open chart's datasheet: " + ex.Message)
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
                    Catch ex1 As Exception

                    End Try
                    ' Rethrowing keeps the code below from running without a worksheet.
                    Throw ex
                End Try
                ' Set when any cell changes; it is used only to decide whether the change message
                ' is logged.
                Dim applied As Boolean

                ' The header always goes on row 1, whatever _StartFillingRowsAt is. It starts at
                ' _StartFillingColumnsAt when that is positive, otherwise at column 1.
                If _CopyColumnNameInFirstRow Then
                    Dim r As Integer = 1
                    Dim c As Integer = 1

                    If _StartFillingColumnsAt > 0 Then
                        c = _StartFillingColumnsAt
                    End If

                    For Each dc As DataColumn In _DataTable.Columns
                        ' Columns past the sheet's last column are skipped, and the loop stops
                        ' once that limit is reached.
                        If c <= ws.Columns.Count Then
                            If CStr(ws.Cells(r, c).value) <> dc.ColumnName Then
                                ws.Cells(r, c).value = dc.ColumnName
                            End If

                            c = c + 1
                            If c > ws.Columns.Count Then
                                Exit For
                            End If
                        End If

                    Next
                End If

                Dim rowIndex As Integer = 1
                Dim columnIndex As Integer = 1

                ' Start values of 1 or less keep row and column 1. For example,
                ' _StartFillingRowsAt = 2 puts the data directly under the header row.
                If _StartFillingRowsAt > 1 Then
                    rowIndex = _StartFillingRowsAt
                End If
                If _StartFillingColumnsAt > 1 Then
                    columnIndex = _StartFillingColumnsAt
                End If

                ' xr is the sheet row being written. The scrolling branch reuses it as its loop
                ' variable.
                Dim xr As Integer = rowIndex

                If _WillScroll = False Then
                    modFunctions.LogMessageToFile("Chart Apply not scrolling ")
                    ' Without scrolling, every table row is written to consecutive sheet rows from
                    ' rowIndex, stopping at the sheet's last row.
                    For Each dr As DataRow In _DataTable.Rows
                        Try
                            Dim xc As Integer = columnIndex
                            For Each dc As DataColumn In _DataTable.Columns
                                Dim xData As String = ""
                                ' DBNull is compared as an empty string, so a null value over an
                                ' empty cell causes no write.
                                If IsDBNull(dr(dc.ColumnName)) = False Then
                                    xData = dr(dc.ColumnName).ToString
                                End If

                                ' Both sides are compared as text. A cell holding 3 and a value of
                                ' "3" match, so the cell is not rewritten.
                                If CStr(ws.Cells(xr, xc).value) <> xData Then
                                    applied = True

                                    ' Date values are written as the value itself rather than as
                                    ' text, so the sheet holds a date.
                                    If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                                        If IsDBNull(dr(dc.ColumnName)) Then
                                            ws.Cells(xr, xc).value = ""
                                        Else
                                            ws.Cells(xr, xc).value = dr(dc.ColumnName)
                                        End If
                                    Else
                                        If IsDBNull(dr(dc.ColumnName)) Then
                                            ws.Cells(xr, xc).value = ""
                                        Else
                                            Try
                                                ' Numeric values are written as Double so the sheet
                                                ' holds numbers. If the conversion throws, the text
                                                ' form is written instead.
                                                If IsNumeric(dr(dc.ColumnName)) Then
                                                    ws.Cells(xr, xc).value = CDbl(dr(dc.ColumnName))
                                                Else
                                                    ws.Cells(xr, xc).value = dr(dc.ColumnName).ToString
                                                End If
                                            Catch ex As Exception
                                                ws.Cells(xr, xc).value = dr(dc.ColumnName).ToString
                                            End Try
                                        End If
                                    End If
                                End If
                                xc = xc + 1
                                If xc > ws.Columns.Count Then
                                    Exit For
                                End If

                            Next

                        Catch ex As Exception
                            ' An error stops only the current row; its remaining cells stay as
                            ' they were, and the loop continues with the next row.
                            modFunctions.LogMessageToFile("Chart " + _Shape.Name + " update cell error: " + ex.Message)
                        End Try
                        xr = xr + 1
                        If xr > ws.Rows.Count Then
                            Exit For
                        End If
                    Next
                Else
                    modFunctions.LogMessageToFile("Chart Apply scrolling ")
                    ' When scrolling, exactly _ScrollSize sheet rows are written. Sheet row xr
                    ' shows table row xr - rowIndex + _ScrollPosition. For example, with rowIndex
                    ' 2, _ScrollSize 3 and _ScrollPosition 5, sheet rows 2 to 4 show table rows 5,
                    ' 6 and 7.
                    For xr = rowIndex To (rowIndex + _ScrollSize - 1)
                        ' Window rows past the end of the table are cleared instead of filled. In
                        ' the example above, with a 6-row table, only table row 5 exists, so sheet
                        ' rows 3 and 4 are blanked.
                        If xr - rowIndex + _ScrollPosition < _DataTable.Rows.Count Then
                            Dim dr As DataRow = _DataTable.Rows(xr - rowIndex + _ScrollPosition)

                            Try
                                Dim xc As Integer = columnIndex
                                For Each dc As DataColumn In _DataTable.Columns
                                    Dim xData As String = ""
                                    If IsDBNull(dr(dc.ColumnName)) = False Then
                                        xData = dr(dc.ColumnName).ToString
                                    End If

                                    If CStr(ws.Cells(xr, xc).value) <> xData Then
                                        applied = True

                                        If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                                            If IsDBNull(dr(dc.ColumnName)) Then
                                                ws.Cells(xr, xc).value = ""
                                            Else
                                                ws.Cells(xr, xc).value = dr(dc.ColumnName)
                                            End If
                                        Else
                                            If IsDBNull(dr(dc.ColumnName)) Then
                                                ws.Cells(xr, xc).value = ""
                                            Else
                                                Try
                                                    If IsNumeric(dr(dc.ColumnName)) Then
                                                        ws.Cells(xr, xc).value = CDbl(dr(dc.ColumnName))
                                                    Else
                                                        ws.Cells(xr, xc).value = dr(dc.ColumnName).ToString
                                                    End If
                                                Catch ex As Exception
                                                    ws.Cells(xr, xc).value = dr(dc.ColumnName).ToString
                                                End Try
                                            End If
                                        End If
                                    End If
                                    xc = xc + 1
                                    If xc > ws.Columns.Count Then
                                        Exit For
                                    End If
                                Next
                            Catch ex As Exception
                                modFunctions.LogMessageToFile("Chart " + _Shape.Name + " update cell error: " + ex.Message)
                            End Try
                        Else


                            ' Clearing covers the same column span as a data row, so stale values
                            ' from an earlier, longer window do not remain.
                            Dim xc As Integer = columnIndex
                            For Each dc As DataColumn In _DataTable.Columns
                                If CStr(ws.Cells(xr, xc).value) <> "" Then
                                    applied = True
                                    ws.Cells(xr, xc).value = ""
                                End If
                                xc = xc + 1
                                If xc > ws.Columns.Count Then
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                modFunctions.LogMessageToFile("Chart Apply 10 ")

                If applied = True Then
                    modFunctions.LogMessageToFile("Chart " + _Shape.Name + " apply: new data values applied on datasheet")
                End If

                ' The range always starts at A1, so it covers the header row and any columns
                ' before columnIndex. For example, 4 rows and 3 columns with rowIndex 2 and
                ' columnIndex 1 end at Cells(5, 3), giving $A$1:$C$5. When scrolling, _ScrollSize
                ' replaces the table's row count.
                Dim range As Object = ws.Range(ws.Cells(1, 1), ws.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + rowIndex - 1, _DataTable.Columns.Count + columnIndex - 1))
                modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: " + CStr(_DataTable.Rows.Count) + " " + CStr(_StartFillingRowsAt) + " " + CStr(_DataTable.Columns.Count) + " " + CStr(_StartFillingColumnsAt))
                modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: " + range.Address.ToString)

                Dim updateRange As Boolean = False
                ' The table is resized on the first call and whenever the range address differs
                ' from the one stored by the previous call.
                If _LastSourceRange Is Nothing Then
                    modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: condition 1 ")
                    updateRange = True
                Else
                    modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: condition 2 ")
                    If _LastSourceRange <> range.Address.ToString Then
                        modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: condition 3 ")
                        updateRange = True
                    End If
                End If
                If updateRange Then
                    Dim rangeStr As String = range.Address.ToString
                    ' The $ signs are removed, so the address is passed to ws.Range in relative
                    ' form.
                    rangeStr = rangeStr.Replace("$", "")
                    ' Only the first table on the sheet is resized. A sheet without a table keeps
                    ' its current range, and this is only logged.
                    If ws.ListObjects.Count > 0 Then
                        ws.ListObjects(1).Resize(ws.Range(rangeStr))
                    Else
                        modFunctions.LogMessageToFile("Chart " + _Shape.Name + " range: condition 4 ")
                    End If
                End If
                ' The address is stored even when no resize happened, so the next call compares
                ' against this call's range.
                _LastSourceRange = range.Address.ToString


                ' Errors from saving or closing are ignored so that the COM objects below are
                ' still released.
                Try
                    If wb IsNot Nothing Then
                        wb.Save()
                        wb.Close()
                    End If

                Catch ex As Exception
                End Try
                Try
                    If ws IsNot Nothing Then Marshal.ReleaseComObject(ws)
                    If wb IsNot Nothing Then Marshal.ReleaseComObject(wb)
                    If oChart IsNot Nothing Then Marshal.ReleaseComObject(oChart)
                Catch ex As Exception
                End Try
                ' Clearing the fields makes the next call reopen the datasheet through the branch
                ' that tests ws Is Nothing.
                ws = Nothing
                wb = Nothing
                oChart = Nothing
                Try
                    If _SlideUpdateControl IsNot Nothing Then
                        ' The two assignments return Left to its original value. Any error from
                        ' them is ignored.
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
