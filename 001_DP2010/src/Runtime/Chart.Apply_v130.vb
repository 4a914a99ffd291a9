' Copies a DataTable into the worksheet behind a PowerPoint chart and rebinds the chart to the
' filled range. Apply_v130 opens the chart's embedded workbook through ChartData and may trim
' table columns. It writes a header row, then writes either every data row or a window of
' _ScrollSize rows starting at _ScrollPosition, each row through ApplyData. It calls SetSourceData
' only when the range address differs from _LastSourceRange, closes the workbook in a Finally
' block, then nudges _SlideUpdateControl. The workbook stays open until the chart has been bound,
' and _LastSourceRange and the static flag bb carry state between calls.
#If VBC_VER >= 12.0 Then
Imports System.Drawing.Imaging

Imports DataPoint.Library
Imports System.Runtime.InteropServices
Imports DP2010.Runtime
Imports Office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint

#Else
Imports System.Drawing.Imaging

Imports DataPoint.Library
Imports System.Runtime.InteropServices
Imports DP2010.Runtime
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint
#End If




#Disable Warning BC42016 ' Conversie van "Double" naar "Integer". 

Namespace Runtime

Partial Public Class Chart


    Public Sub Apply_v130()

        ' Static local, so it keeps its value between calls on the same Chart object. On
        ' PowerPoint 14 to 16 the data sheet is activated on each call until the window-state step
        ' below succeeds and sets it False.
        Static bb As Boolean = True

        ' Without a shape there is no chart to update, so nothing is logged or changed.
        If _Shape Is Nothing Then
            Exit Sub
        End If

        LogMessageToFile("Chart Apply " & _Shape.Name & " on slide " & _SlideNumber)

        Dim LogInfo As Boolean, Skipped As Integer

        ' With no DataTable the method only logs; every workbook step lies inside this block.
        If Not _DataTable Is Nothing Then
            LogMessageToFile("Chart Apply 1 " & _Shape.Name)

            Dim ChartData As Microsoft.Office.Interop.PowerPoint.ChartData
            Dim XlsApp As Object
            Dim XlsSheet As Object
            Dim ListObject As Object
            Dim i, j, Count As Integer

            ChartData = _Shape.Chart.ChartData
            LogMessageToFile("Chart Apply 2" & _Shape.Name)

            ' Only versions 14, 15 and 16 get the activation and window-state handling; other
            ' versions go straight to opening the workbook.
            If _PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16 Then
                LogMessageToFile("Chart Apply 2z KXD 1 " & _Shape.Name)

                If bb Then
                    LogMessageToFile("Chart Apply 2z KXD 2 " & _Shape.Name)

                    ' Activate runs only when the setting asks for it, but _MakeDataSheetVisible
                    ' is set either way while bb is True.
                    If _ActivateDataSheetWhenUpdating = True Then
                        LogMessageToFile("Chart Apply 2z KXD 3 " & _Shape.Name)

                        ChartData.Activate()
                        LogMessageToFile("Chart Apply 2z KXD 4 " & _Shape.Name)

                    End If
                    LogMessageToFile("Chart Apply 2z KXD 5 " & _Shape.Name)

                    _MakeDataSheetVisible = True
                    LogMessageToFile("Chart Apply 2z KXD 6 " & _Shape.Name)

                End If
                LogMessageToFile("Chart Apply 2z KXD 7 " & _Shape.Name)

            End If
            LogMessageToFile("Chart Apply 2z KXD 8 " & _Shape.Name)


            LogMessageToFile("Chart Apply 3" & _Shape.Name)


            ' Once that flag is set, an Excel application that is visible is hidden again, so the
            ' update runs without showing Excel.
            If _MakeDataSheetVisible Then
                If ChartData.Workbook.application.visible Then
                    LogMessageToFile("Chart Apply 3b" & _Shape.Name)
                    ChartData.Workbook.application.visible = False
                    LogMessageToFile("Chart Apply 4" & _Shape.Name)

                End If
            End If
            LogMessageToFile("Chart Apply 3c" & _Shape.Name)

            Try
                LogMessageToFile(">>> Chart Apply 5 " & _Shape.Name)

                ' Despite its name, XlsApp holds the workbook object; the worksheet is read from
                ' it below.
                XlsApp = ChartData.Workbook
                LogMessageToFile(">>> Chart Apply 5b " & _Shape.Name)

            Catch ex As Exception
                ' The failure is logged, then shown or recorded as an iPoint error according to
                ' the product flags. The method returns before the Try whose Finally closes the
                ' workbook.
                Dim Message = "Failed to open the Excel workbook: " & ex.Message
                LogMessageToFile(Message)
                If _ProductCapabilities_ShowMessageBox Then
                    MsgBox(Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
                End If
                If _ProductCapabilities_LogiPointErrors Then
                    Call AddiPointError("", Message)
                End If
                LogMessageToFile("Chart Apply KXD 5" & _Shape.Name)

                Exit Sub
            End Try

            ' Everything from here to the Finally runs with the workbook open. The Finally closes
            ' it on normal completion, on an exception, and on the Exit Sub in the worksheet catch
            ' below.
            Try
            Try
                LogMessageToFile(">>> Chart Apply 6" & _Shape.Name)

                ' Only the first worksheet is used, both for the data and for the chart's source
                ' range.
                XlsSheet = XlsApp.Worksheets(1)
                LogMessageToFile(">>> Chart Apply 6b" & _Shape.Name)

            Catch ex As Exception
                Dim Message = "Failed to open the Excel worksheet: " & ex.Message
                LogMessageToFile(Message)
                If _ProductCapabilities_ShowMessageBox Then
                    MsgBox(Message, MsgBoxStyle.Exclamation, "DataPoint Standard")
                End If
                If _ProductCapabilities_LogiPointErrors Then
                    Call AddiPointError("", Message)
                End If
                LogMessageToFile("Chart Apply KXD 6" & _Shape.Name)

                Exit Sub
            End Try

            LogMessageToFile(">>> Chart Apply 6c" & _Shape.Name)

            Try
                If _PowerPointVersion = 14 Or _PowerPointVersion = 15 Or _PowerPointVersion = 16 Then
                    LogMessageToFile(">>> Chart Apply 6d" & _Shape.Name)

                    ' Sets the Excel window state to -4140, which the catch reports as minimizing.
                    ' Only after this succeeds is bb cleared, so a failure here repeats the
                    ' activation on the next call.
                    _Shape.Chart.ChartData.Workbook.application.windowstate = -4140
                    LogMessageToFile(">>> Chart Apply 6e" & _Shape.Name)

                    bb = False
                End If
            Catch ex As Exception
                LogMessageToFile("Failed to minimize workbook: " & ex.Message)
            End Try


            LogMessageToFile(">>> Chart Apply 6f" & _Shape.Name)

            If _AdjustNumberOfRows And Not _WillScroll Then
                Dim AdjustedNumberOfRows As Integer
                AdjustedNumberOfRows = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
                AdjustedNumberOfRows = _DataTable.Rows.Count + (_StartFillingRowsAt - 1)
            End If
            LogMessageToFile(">>> Chart Apply 6g" & _Shape.Name)

            ' Trimming only removes columns from the first table on the sheet; it never adds any.
            If _AdjustNumberOfColumns Then
                Dim AdjustedNumberOfColumns As Integer
                AdjustedNumberOfColumns = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)
                AdjustedNumberOfColumns = _DataTable.Columns.Count + (_StartFillingColumnsAt - 1)

                ' Trimming needs at least one table on the sheet and a target column that fits the
                ' sheet. For example, 3 data columns with _StartFillingColumnsAt 2 give column
                ' 4.
                If Not (AdjustedNumberOfColumns > XlsSheet.Columns.Count) AndAlso XlsSheet.ListObjects.Count > 0 Then
                    ListObject = XlsSheet.ListObjects(1)
                    LogMessageToFile(">>> Chart Apply 6h" & _Shape.Name)

                    ' The sheet column holding the table's last column is deleted until the table
                    ' ends at the target column.
                    Do While ListObject.Range.Column + ListObject.Range.Columns.Count - 1 > AdjustedNumberOfColumns
                        XlsSheet.Columns(ListObject.Range.Column + ListObject.Range.Columns.Count - 1).Delete()
                    Loop
                End If
            End If

            Dim Column As System.Data.DataColumn
            LogMessageToFile("Chart Apply KXD A " & _Shape.Name)

            ' Column names go into row 1 starting at _StartFillingColumnsAt, or at column 1 when
            ' that is 0 or less. With start 2 and three columns they land in B1, C1 and D1. Cell
            ' A1 is never written, and a cell is written only when its text differs.
            If _CopyColumnNameInFirstRow Then
                i = 1
                j = 1
                If _StartFillingColumnsAt > 0 Then
                    j = _StartFillingColumnsAt
                End If
                For Each Column In _DataTable.Columns
                    ' Columns past the sheet's last column are dropped, and the loop ends once the
                    ' next column would fall off the sheet.
                    If j <= XlsSheet.Columns.Count Then
                        If Not (i = 1 And j = 1) Then
                            If CStr(XlsSheet.Cells(i, j).value) <> Column.ColumnName Then
                                XlsSheet.Cells(i, j).value = Column.ColumnName
                            End If
                        End If
                        j = j + 1
                        If j > XlsSheet.Columns.Count Then Exit For
                    End If
                Next Column
            End If


            ' Count is the 1-based output slot; the sheet row it maps to is Count +
            ' _StartFillingRowsAt - 1.
            i = 1
            j = 1
            Count = i
            LogMessageToFile("Chart Apply KXD B " & _Shape.Name)

            If _WillScroll = False Then
                Dim Row As DataRow
                If _StartFillingRowsAt > 1 Then
                    i = _StartFillingRowsAt
                End If
                If _StartFillingColumnsAt > 1 Then
                    j = _StartFillingColumnsAt
                End If
                ' Each data row goes to the next sheet row, with its first value in column
                ' _StartFillingColumnsAt. With _StartFillingRowsAt 2, the first data row fills
                ' sheet row 2 under the header.
                For Each Row In _DataTable.Rows
                    Try
                        Skipped = 1
                        LogMessageToFile("Chart Apply 10a")

                        ApplyData(Row, XlsSheet, Count + _StartFillingRowsAt - 1, Skipped + _StartFillingColumnsAt - 1)
                        LogMessageToFile("Chart Apply 10b")

                        Count = Count + 1
                        If Count > XlsSheet.Rows.Count Then Exit For
                    Catch ex As Exception
                        ' A failing row is logged and Count still advances, so later rows keep
                        ' their own sheet rows instead of shifting up.
                        LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                        Count = Count + 1
                    End Try
                Next Row
            Else
                LogMessageToFile("Chart Apply scrolling ")

                ' In scroll mode only _ScrollSize slots are written, and slot Count takes the
                ' zero-based data row Count - 1 + _ScrollPosition. With 5 rows, _ScrollPosition 4
                ' and _ScrollSize 3, slot 1 shows row index 4, and slots 2 and 3 fall past the
                ' end.
                For Count = i To i + _ScrollSize - 1
                    If Count + _ScrollPosition <= _DataTable.Rows.Count Then
                        Dim ScrollRow As DataRow = _DataTable.Rows(Count - 1 + _ScrollPosition)
                        Try
                            Skipped = j
                            ApplyData(ScrollRow, XlsSheet, Count + _StartFillingRowsAt - 1, Skipped + _StartFillingColumnsAt - 1)
                        Catch ex As Exception
                            LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                        End Try
                    Else
                        ' Slots past the end of the data are blanked across the table's width,
                        ' again skipping A1 and stopping at the sheet's last column, so values
                        ' from an earlier scroll position do not linger.
                        Skipped = j
                        For Each Column In _DataTable.Columns
                            If Not (Count + _StartFillingRowsAt - 1 = 1 And Skipped + _StartFillingColumnsAt - 1 = 1) Then
                                Try

                                    If CStr(XlsSheet.Cells(Count + _StartFillingRowsAt - 1, Skipped + _StartFillingColumnsAt - 1).value) <> "" Then
                                        XlsSheet.Cells(Count + _StartFillingRowsAt - 1, Skipped + _StartFillingColumnsAt - 1).value = ""
                                    End If
                                Catch ex As Exception
                                    LogMessageToFile("Chart " & _Shape.Name & " update cell error: " & ex.Message)
                                End Try
                            End If
                            Skipped = Skipped + 1
                            If Skipped + _StartFillingColumnsAt - 1 > XlsSheet.Columns.Count Then Exit For
                        Next Column

                    End If


                Next Count
            End If

            If LogInfo Then
                LogMessageToFile("Chart " & _Shape.Name & " apply: new data values applied on datasheet")
            End If

            LogMessageToFile("Chart Apply " & _Shape.Name & " of slide " & _SlideNumber)

            If Not _ManualDataSelection Then
                Dim FullRange

                ' in this case only the number of rows to be scrolled can be selected

                Dim DefaultPlotBy = _Shape.Chart.PlotBy
                If _WillScroll Then
                    ' The range always starts at A1 so it includes the header row and the first
                    ' column. Here its height is the scroll window, so the chart covers
                    ' _ScrollSize rows whatever the position.
                    FullRange = XlsSheet.Range(XlsSheet.Cells(1, 1), XlsSheet.Cells(_ScrollSize + _StartFillingRowsAt - 1, _DataTable.Columns.Count + _StartFillingColumnsAt - 1))
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & FullRange.Address.ToString())
                    ' SetSourceData is skipped when the address matches the one last bound. The
                    ' chart's current PlotBy is passed back, so rebinding keeps the series
                    ' orientation.
                    If _LastSourceRange Is Nothing Then
                        _Shape.Chart.SetSourceData(XlsSheet.Name.ToString & "!" & FullRange.Address.ToString(), DefaultPlotBy)
                    ElseIf _LastSourceRange <> FullRange.Address.ToString() Then
                        _Shape.Chart.SetSourceData(XlsSheet.Name.ToString & "!" & FullRange.Address.ToString(), DefaultPlotBy)
                    End If
                    _LastSourceRange = FullRange.Address.ToString()
                    ' Only this scrolling branch clears _ResetRange.
                    _ResetRange = False
                Else
                    ' The range covers every data row: 10 rows from _StartFillingRowsAt 2, with 3
                    ' columns from column 1, give A1 to C11.
                    FullRange = XlsSheet.Range(XlsSheet.Cells(1, 1), XlsSheet.Cells(_DataTable.Rows.Count + _StartFillingRowsAt - 1, _DataTable.Columns.Count + _StartFillingColumnsAt - 1))
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & _DataTable.Rows.Count & " " & _StartFillingRowsAt & " " & _DataTable.Columns.Count & " " & _StartFillingColumnsAt)
                    LogMessageToFile("Chart " & _Shape.Name & " range: " & FullRange.Address.ToString())

                    If _LastSourceRange Is Nothing Then
                        LogMessageToFile("Chart " & _Shape.Name & " range: condition 1 ")

                        _Shape.Chart.SetSourceData(XlsSheet.Name.ToString & "!" & FullRange.Address.ToString(), DefaultPlotBy)
                    ElseIf _LastSourceRange <> FullRange.Address.ToString() Then
                        _Shape.Chart.SetSourceData(XlsSheet.Name.ToString & "!" & FullRange.Address.ToString(), DefaultPlotBy)
                    End If
                    ' Storing the address lets the next call skip rebinding when the table's size
                    ' has not changed.
                    _LastSourceRange = FullRange.Address.ToString()
                End If
            End If

            LogMessageToFile("Chart Apply KXD E " & _Shape.Name)

            LogMessageToFile("Chart Apply 15")

            ' The workbook is closed only after the chart has been bound, because SetSourceData
            ' refers to this sheet by name, and also when a step above failed.
            Finally
            ChartData.Workbook.close()
            End Try
            LogMessageToFile("Chart Apply 16")


            Try
                ' Moving the control left by one and back leaves its position unchanged. Any error
                ' here is ignored, since the data has already been written and the workbook
                ' closed.
                If _SlideUpdateControl IsNot Nothing Then
                    _SlideUpdateControl.Left = _SlideUpdateControl.Left - 1
                    _SlideUpdateControl.Left = _SlideUpdateControl.Left + 1
                End If
                LogMessageToFile("Chart Apply 15")

            Catch ex As Exception

            End Try


        End If

    End Sub
End Class


End Namespace
