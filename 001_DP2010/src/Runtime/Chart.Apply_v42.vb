' Fills the Excel worksheet behind a PowerPoint chart shape with the rows and columns of a
' DataTable, then points the chart at the filled range. Apply_v42 gets the chart's workbook and
' first worksheet with retries. It can trim extra sheet columns and write header names, then
' writes cell values for the whole table or for a scrolling window of rows. A cell is written only
' when its text differs from the new value. The chart's source data is reset only when the range
' address differs from _LastSourceRange, which is kept between calls.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace Runtime
Partial Public Class Chart

#Region "Public Subs"

    ''' <summary>
    ''' Does nothing unless both _Shape and _DataTable are set. Every later step works on the first
    ''' worksheet of the chart's embedded workbook. The two retry loops can end the method early,
    ''' and then the COM cleanup at the end is skipped.
    ''' </summary>
    Public Sub Apply_v42()
        ' A Static local keeps its value across calls, so Activate and hiding Excel happen on each
        ' call until the minimize step below succeeds once and sets this to False.
        Static oPreviousPowerPointVersion As Boolean = True
        'apply the data to the chart

        If Not _Shape Is Nothing Then

            LogMessageToFile("Chart Apply")

            If Not _DataTable Is Nothing Then

                Dim r As Integer
                Dim c As Integer
                Dim lColumns As Integer
                Dim lRows As Integer
                Dim WorkbookObj As Microsoft.Office.Interop.PowerPoint.ChartData
                Dim xlWorkbook As Object
                Dim xlWorksheet As Object

                ' ChartData is the bridge to the embedded workbook. Its Workbook property is read
                ' inside the retry loop below because it may not be ready straight after
                ' activation.
                WorkbookObj = Me._Shape.Chart.ChartData

                'activate the chartdata so we can get to the underlying workbook object
                If _PowerPointVersion = 14 Then
                    If oPreviousPowerPointVersion Then
                        WorkbookObj.Activate()
                        WorkbookObj.Workbook.application.visible = False 'hide the excel instance
                    End If
                End If

                ' Up to 20 attempts with 100 ms sleeps in between, so about two seconds at most,
                ' before giving up.
                For i = 1 To 20 '20 retries
                    Try
                        xlWorkbook = WorkbookObj.Workbook

                        Exit For
                    Catch ex As Exception
                        LogMessageToFile("Chart open Excel workbook " & i & " " & ex.Message)
                        ' On the last failed attempt the error is logged, optionally shown and
                        ' optionally recorded, and the method returns without changing the chart.
                        If i = 20 Then
                            Dim msg = "Failed to open the Excel workbook: " & ex.Message
                            LogMessageToFile(msg)
                            If _ProductCapabilities_ShowMessageBox Then
                                MsgBox(msg, MsgBoxStyle.Exclamation, "DataPoint Standard")
                            End If
                            If _ProductCapabilities_LogiPointErrors Then
                                AddiPointError("", msg)
                            End If
                            Exit Sub
                        End If
                        System.Threading.Thread.Sleep(100)
                    End Try
                Next

                'now even for worksheet
                For i = 1 To 20 '20 retries
                    Try
                        ' This loop matches the workbook loop above, but it logs only the final
                        ' failure, not each attempt.
                        xlWorksheet = xlWorkbook.Worksheets(1) 'default the worksheet to 1
                        Exit For
                    Catch ex As Exception
                        If i = 20 Then
                            Dim msg = "Failed to open the Excel worksheet: " & ex.Message
                            LogMessageToFile(msg)
                            If _ProductCapabilities_ShowMessageBox Then
                                MsgBox(msg, MsgBoxStyle.Exclamation, "DataPoint Standard")
                            End If
                            If _ProductCapabilities_LogiPointErrors Then
                                AddiPointError("", msg)
                            End If
                            Exit Sub
                        End If
                        System.Threading.Thread.Sleep(100)
                    End Try
                Next

                ' A failure here only gets logged, so in that case the static flag stays True and
                ' the next call activates the chart data again.
                Try
                    If _PowerPointVersion = 14 Then
                        _Shape.Chart.ChartData.Workbook.application.windowstate = -4140 'minimize the excel instance
                        oPreviousPowerPointVersion = False
                    End If
                Catch ex As Exception
                    LogMessageToFile("Failed to minimize workbook: " & ex.Message)
                End Try

                Dim listObject As Object
                Dim iColumnCount As Integer
                ' With 10 data rows and filling starting at row 2, the row bound is 10 + (2 - 1) =
                ' 11.
                If _AdjustNumberOfRows And _WillScroll = False Then
                    lRows = CInt(_DataTable.Rows.Count + (_StartFillingRowsAt - 1))
                    listObject = If(xlWorksheet.ListObjects.Count > 0, xlWorksheet.ListObjects(1), Nothing)
                    Dim count As Integer = CInt(_DataTable.Rows.Count + (_StartFillingRowsAt - 1))

                End If
                'Store the DataTable Column Count
                If _AdjustNumberOfColumns Then
                    ' The last sheet column the data will use. For example, 3 table columns
                    ' starting at column 2 give 3 + (2 - 1) = 4, which is column D.
                    lColumns = CInt(_DataTable.Columns.Count + (_StartFillingColumnsAt - 1))
                    iColumnCount = CInt(_DataTable.Columns.Count + (_StartFillingColumnsAt - 1))
                    'if excel datasheet columns are greater than requested
                    'then delete the extraneous columns
                    If lColumns <= xlWorksheet.Columns.Count AndAlso xlWorksheet.ListObjects.Count > 0 Then
                        ' Only the first ListObject on the sheet is trimmed.
                        listObject = xlWorksheet.ListObjects(1)
                        ' Each pass deletes the whole sheet column holding the table's last
                        ' column.
                        While listObject.Range.Column + listObject.Range.Columns.Count - 1 > iColumnCount
                            ' Example: the table spans A:F (start 1, 6 columns) and iColumnCount
                            ' is 4. Deleting F and then E brings the end down to D and stops the
                            ' loop. This needs the ListObject to shrink as its columns are
                            ' deleted.
                            xlWorksheet.Columns(listObject.Range.Column + listObject.Range.Columns.Count - 1).Delete()
                        End While


                    End If


                End If

                'copy the column names
                If _CopyColumnNameInFirstRow Then
                    ' Headers always go on sheet row 1, from _StartFillingColumnsAt onward. A name
                    ' is written only if the cell's text differs, and writing stops at the sheet's
                    ' last column.
                    r = 1
                    c = 1
                    If _StartFillingColumnsAt > 0.0F Then
                        c = CInt(_StartFillingColumnsAt)
                    End If
                    For Each col As System.Data.DataColumn In _DataTable.Columns
                        If c <= xlWorksheet.Columns.Count() Then
                            If CStr(xlWorksheet.Cells(r, c).value) <> col.ColumnName Then
                                xlWorksheet.Cells(r, c).value = col.ColumnName
                            End If

                            c += 1
                            If c > xlWorksheet.Columns.Count() Then Exit For
                        End If

                    Next
                End If
                ' The data start defaults to A1. The start settings take effect only when above 1,
                ' and CInt rounds any fractional value.
                r = 1
                c = 1

                'jump to cell A2
                If _StartFillingRowsAt > 1.0F Then
                    r = CInt(_StartFillingRowsAt)

                End If
                If _StartFillingColumnsAt > 1.0F Then
                    c = CInt(_StartFillingColumnsAt)
                End If
                Dim rowfactor As Integer
                ' rowfactor and colfactor hold the first data cell. The loops move r and c, and
                ' the source range below is built from these starting values.
                rowfactor = r
                Dim colfactor As Integer
                colfactor = c
                Dim datacheck As Boolean
                datacheck = False
                Dim insertedValue As String

                If Not _WillScroll Then

                    'puke out the values
                    For Each row As System.Data.DataRow In _DataTable.Rows
                        c = colfactor

                        For Each col As System.Data.DataColumn In _DataTable.Columns

                            ' The new value is compared as text with CStr of the current cell,
                            ' where an empty cell reads as "". The cell is written only on a
                            ' mismatch, which avoids rewriting unchanged cells.
                            insertedValue = ""

                            If Not IsDBNull(row(col.ColumnName)) Then
                                insertedValue = row(col.ColumnName).ToString
                            Else
                                insertedValue = ""
                            End If

                            If Not CStr(xlWorksheet.Cells(r, c).value) = insertedValue Then
                                datacheck = True

                                ' DateTime columns go through ConvertDateToLocalCulture. Other
                                ' values are stored as numbers when CDbl succeeds and as text
                                ' otherwise, so a numeric string such as "12" lands as the number
                                ' 12.
                                Select Case System.Type.GetTypeCode(col.DataType)
                                    Case TypeCode.DateTime
                                        xlWorksheet.Cells(r, c).value = ConvertDateToLocalCulture(row(col.ColumnName) & "")
                                    Case Else
                                        If IsDBNull(row(col.ColumnName)) Then
                                            xlWorksheet.Cells(r, c).value = ""
                                        Else
                                            Try
                                                xlWorksheet.Cells(r, c).value = CDbl(row(col.ColumnName))
                                            Catch ex As Exception

                                                xlWorksheet.Cells(r, c).value = row(col.ColumnName).ToString
                                            End Try
                                        End If
                                End Select

                            End If
                            c += 1
                            If c > xlWorksheet.Columns.Count() Then Exit For
                        Next
                        r += 1
                        ' Writing stops at the sheet's row and column limits instead of failing on
                        ' cells past the edge.
                        If r > xlWorksheet.Rows.Count() Then Exit For
                    Next
                Else

                    'handle scrolling here
                    For r = rowfactor To (rowfactor + _ScrollSize) - 1
                        ' Example: rowfactor 2, _ScrollSize 5, _ScrollPosition 3 and 6 data rows.
                        ' Sheet rows 2 to 4 get data rows 3 to 5, and at row 5 the test reads 7 >
                        ' 6, so rows 5 and 6 are blanked.
                        If r - rowfactor + 1 + _ScrollPosition <= _DataTable.Rows.Count Then
                            Dim row As System.Data.DataRow
                            row = _DataTable.Rows(r - rowfactor + _ScrollPosition)
                            c = colfactor
                            For Each col As System.Data.DataColumn In _DataTable.Columns

                                insertedValue = ""

                                If Not IsDBNull(row(col.ColumnName)) Then
                                    insertedValue = row(col.ColumnName).ToString
                                Else
                                    insertedValue = ""
                                End If

                                If Not CStr(xlWorksheet.Cells(r, c).value) = insertedValue Then
                                    datacheck = True

                                    Select Case System.Type.GetTypeCode(col.DataType)
                                        Case TypeCode.DateTime
                                            xlWorksheet.Cells(r, c).value = ConvertDateToLocalCulture(row(col.ColumnName) & "")
                                        Case Else
                                            If IsDBNull(row(col.ColumnName)) Then
                                                xlWorksheet.Cells(r, c).value = ""
                                            Else
                                                Try
                                                    xlWorksheet.Cells(r, c).value = CDbl(row(col.ColumnName))
                                                Catch ex As Exception

                                                    xlWorksheet.Cells(r, c).value = row(col.ColumnName).ToString
                                                End Try
                                            End If

                                    End Select

                                End If
                                c += 1
                                If c > xlWorksheet.Columns.Count() Then Exit For
                            Next
                        Else
                            ' Window rows past the end of the data are cleared across the table's
                            ' column width, so values from an earlier scroll position do not
                            ' linger.
                            c = colfactor
                            For Each col As System.Data.DataColumn In _DataTable.Columns

                                If CStr(xlWorksheet.Cells(r, c).value) <> "" Then
                                    datacheck = True

                                    'blank the contents of this cell to eliminate old data
                                    xlWorksheet.Cells(r, c).value = ""
                                End If

                                c += 1
                                If c > xlWorksheet.Columns.Count() Then Exit For

                            Next

                        End If

                    Next r


                End If
                ' datacheck only controls this log line and has no effect on the chart.
                If datacheck Then
                    LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")

                End If

                If _AdjustNumberOfRows Or _AdjustNumberOfColumns Then
                    ' The range runs from A1 to the last filled cell. For example, 10 rows from
                    ' row 2 and 3 columns from column 2 give A1:D11. When scrolling it counts the
                    ' window's rows only.
                    Dim range As Object = xlWorksheet.Range(xlWorksheet.Cells(1, 1), xlWorksheet.Cells(If(_WillScroll, _ScrollSize, _DataTable.Rows.Count) + rowfactor - 1, _DataTable.Columns.Count + colfactor - 1))

                    LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & range.Address.ToString())
                    ' The first call always sets the source data. Later calls set it only when the
                    ' address string differs from the cached one, which avoids rebinding the chart
                    ' when the size is unchanged.
                    If _LastSourceRange Is Nothing Then
                        LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")
                        _Shape.Chart.SetSourceData(xlWorksheet.Name.ToString & "!" & range.Address.ToString())
                    Else
                        LogMessageToFile("Chart " & _Shape.Name & " range: condition 2 ")
                        If Not _LastSourceRange = range.Address.ToString Then
                            LogMessageToFile("Chart " & _Shape.Name & " range: condition 3 ")
                            _Shape.Chart.SetSourceData(xlWorksheet.Name.ToString & "!" & range.Address.ToString())
                        End If
                    End If
                    ' The address is cached without the sheet name, so the comparison assumes the
                    ' sheet stays the same.
                    _LastSourceRange = range.Address.ToString
                End If

                'bug 13357 , In PP 2010 Flash runtime -'Invalid argument' error is seen.
                Try
                    LogMessageToFile("Chart " & _Shape.Name & " cleanup 1 ")
                    ' Releasing the three COM wrappers and then forcing a collection lets the
                    ' workbook references go right away. Any error here is only logged, so the
                    ' chart update is not undone.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(WorkbookObj)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorkbook)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(xlWorksheet)
                    LogMessageToFile("Chart " & _Shape.Name & " cleanup 2 ")
                    WorkbookObj = Nothing
                    xlWorkbook = Nothing
                    xlWorksheet = Nothing
                    LogMessageToFile("Chart " & _Shape.Name & " cleanup 3 ")
                    GC.Collect()
                    LogMessageToFile("Chart " & _Shape.Name & " cleanup 4 ")
                Catch exCleanup As Exception
                    LogMessageToFile("Chart " & _Shape.Name & " cleanup error: " & exCleanup.Message)
                End Try

                If Not _SlideUpdateControl Is Nothing Then
                    ' The control is moved one point left and back, so its position ends up
                    ' unchanged. The only effect is two writes to Left.
                    _SlideUpdateControl.Left -= 1.0!
                    _SlideUpdateControl.Left += 1.0!
                End If


            End If
        End If
    End Sub

#End Region

End Class
End Namespace
