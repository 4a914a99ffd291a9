' Keeps a PowerPoint chart's embedded Excel data in step with a DataTable during a slide show and
' scrolls through the table's rows. A timer handler, the Alive setter and the scrolling methods
' decide when to call Apply, and each of them calls it inside SyncLock _Shape so only one refresh
' at a time touches the shape. ScrollNext counts seconds toward the scroll time, moves
' _ScrollPosition by _ScrollSize, wraps at the end of the table and may advance the show.
' BlankOnSave_Set empties the worksheet range the data fills, and Dispose releases the COM
' objects.
Imports System.Timers
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace Runtime
    Partial Public Class Chart

        ''' <summary>
        ''' Writes one DataRow into worksheet row iLoopRow, one column of _DataTable per cell,
        ''' starting at iLoopColumn. iLoopColumn is ByRef and comes back advanced by the number of
        ''' columns written, e.g. starting at 3 with 4 columns it returns 7, while iLoopRow is left
        ''' for the caller to move.
        ''' </summary>
        Private Sub ApplyData(ByVal dr As DataRow, ByRef ws As Object, ByRef iLoopRow As Int32, ByRef iLoopColumn As Int32)
            Dim dc As DataColumn, s As String, sDate As Date
            For Each dc In _DataTable.Columns
                s = ""
                ' A null value compares as "", so a null field over an already empty cell causes
                ' no write, and only cells whose text differs are rewritten.
                If Not IsDBNull(dr.Item(dc.ColumnName)) Then s = dr.Item(dc.ColumnName).ToString

                If CStr(ws.Cells(iLoopRow, iLoopColumn).value) <> s Then
                    ' Date columns get the value itself rather than its string, so the cell holds
                    ' a real date and not text shaped by the current culture.
                    If Type.GetTypeCode(dc.DataType) = TypeCode.DateTime Then
                        If IsDBNull((dr.Item(dc.ColumnName))) Then
                            ws.Cells(iLoopRow, iLoopColumn).value = ""
                        Else
                            ws.Cells(iLoopRow, iLoopColumn).value = dr.Item(dc.ColumnName)
                        End If
                    Else 'value is not a date
                        If IsDBNull((dr.Item(dc.ColumnName))) Then
                            ws.Cells(iLoopRow, iLoopColumn).value = ""
                        Else
                            Try
                                ' Numeric values go in as Double so Excel stores a number the
                                ' chart can plot; anything else, or a conversion that throws, is
                                ' written as its string.
                                If IsNumeric(dr.Item(dc.ColumnName)) Then
                                    ws.Cells(iLoopRow, iLoopColumn).value = CDbl(dr.Item(dc.ColumnName))
                                Else
                                    ws.Cells(iLoopRow, iLoopColumn).value = (dr.Item(dc.ColumnName)).ToString
                                End If
                            Catch exc As Exception
                                ws.Cells(iLoopRow, iLoopColumn).value = (dr.Item(dc.ColumnName)).ToString
                            End Try
                        End If
                    End If

                End If

                ' Stops once the next column would lie past the sheet's column count, so a wide
                ' table is cut off instead of failing on an invalid cell.
                iLoopColumn = iLoopColumn + 1
                If iLoopColumn > ws.Columns.Count Then Exit Sub
            Next
        End Sub

        ''' <summary>
        ''' Parses with fixed en-US rules, month before day, whatever the machine's culture is; a
        ''' string that does not parse throws from DateTime.Parse.
        ''' </summary>
        Private Function ConvertDateToLocalCulture(ByVal d As String) As DateTime
            Dim ci As New Globalization.CultureInfo("en-US", False)
            Return DateTime.Parse(d, ci)
        End Function

        Public Sub BlankOnSave_Set()
            If _Shape Is Nothing Then Exit Sub
            If _DataTable Is Nothing Then Exit Sub

            Dim l As Int32, c As Int32
            Dim oChartData As Microsoft.Office.Interop.PowerPoint.ChartData

            oChartData = _Shape.Chart.ChartData

            ' For PowerPoint version 14 the chart data is activated before its Workbook property
            ' is read.
            If _PowerPointVersion = 14 Then
                oChartData.Activate()
            End If

            Dim wb As Object

            Try
                Dim attempt As Boolean = True
                ' Keeps retrying every 50 ms for as long as Excel answers
                ' RPC_E_SERVERCALL_RETRYLATER (busy); any other error is rethrown to the outer
                ' handler, which logs it, optionally shows a message box and records an error, and
                ' then leaves the method with nothing cleared.
                While attempt = True
                    Try
                        wb = oChartData.Workbook
                        attempt = False
                    Catch ex As Exception
                        LogMessageToFile(ex.ToString)
                        If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                            Thread.Sleep(50)
                        Else
                            Throw ex
                        End If
                    End Try
                End While
            Catch ex As Exception
                Dim message As String = "Failed to open the Excel workbook: " & ex.Message
                LogMessageToFile(message)
                If _ProductCapabilities_ShowMessageBox Then
                    MsgBox(message, MsgBoxStyle.Exclamation, "DataPoint Standard")
                End If
                If _ProductCapabilities_LogiPointErrors Then
                    AddiPointError("", message)
                End If
                Exit Sub
            End Try

            Dim ws As Object
            Try
                Dim attempt As Boolean = True
                While attempt = True
                    Try
                        ' Same retry scheme as for the workbook, applied to getting the first
                        ' worksheet.
                        ws = wb.Worksheets(1)
                        attempt = False
                    Catch ex As Exception
                        LogMessageToFile(ex.ToString)
                        If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                            Thread.Sleep(50)
                        Else
                            Throw ex
                        End If
                    End Try
                End While
            Catch ex As Exception
                Dim message As String = "Failed to open the Excel worksheet: " & ex.Message
                LogMessageToFile(message)
                If _ProductCapabilities_ShowMessageBox Then
                    MsgBox(message, MsgBoxStyle.Exclamation, "DataPoint Standard")
                End If
                If _ProductCapabilities_LogiPointErrors Then
                    AddiPointError("", message)
                End If
                Exit Sub
            End Try

            Dim iStartRow As Int32 = 1
            Dim iStartColumn As Int32 = 1
            ' Values of 1 or less fall back to row 1 and column 1.
            If _StartFillingRowsAt > 1 Then iStartRow = _StartFillingRowsAt
            If _StartFillingColumnsAt > 1 Then iStartColumn = _StartFillingColumnsAt
            l = iStartRow
            Dim lLoopMax As Double
            ' The last cleared row is lLoopMax - 1, counted from row 1 rather than from the start
            ' row: 10 data rows give lLoopMax 35 and clear rows up to 34, an empty table clears up
            ' to row 99, and a start row of 35 or more with 10 rows clears nothing.
            If _DataTable.Rows.Count = 0 Then
                lLoopMax = 100
            Else
                lLoopMax = _DataTable.Rows.Count + 25
            End If
            While l <= lLoopMax - 1
                c = iStartColumn
                ' Clears as many columns as the table has, starting at the start column, e.g.
                ' start column 2 with 3 columns clears columns 2 to 4.
                While c <= iStartColumn + _DataTable.Columns.Count - 1
                    ws.Cells(l, c).value = ""
                    c = c + 1
                End While
                l = l + 1
            End While
        End Sub

        ''' <summary>
        ''' Refreshes when the show is on this chart's slide, or on the slide just before it so the
        ''' data is ready when it appears, or on any slide when intelligent refreshing is off;
        ''' nothing happens without a slide show window.
        ''' </summary>
        Private Sub _tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
            Try
                SyncLock _Shape
                    If Not _SlideShowWindow Is Nothing Then
                        If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                            Apply()
                        Else
                            If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
                                Apply()
                            End If
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
            Finally
                ' Runs even after an error, so the timer is started again after each elapsed event
                ' for as long as _tmr exists.
                If Not _tmr Is Nothing Then
                    _tmr.Start()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Setting false stops scrolling and resets the position and the wait counter. Setting true
        ''' turns scrolling on only when this chart's connection on the slide has scrolling enabled.
        ''' ScrollTime is in seconds and becomes milliseconds here, e.g. 5 gives 5000. A matching
        ''' connection leaves the loop, and Apply then runs in either case.
        ''' </summary>
        Public WriteOnly Property Alive() As Boolean
            Set(ByVal value As Boolean)
                _Alive = value
                _WillScroll = value
                If _WillScroll = False Then
                    _ScrollPosition = 0
                    _ScrollWaited = 0
                    Exit Property
                End If
                _WillScroll = False
                If Not _SlideProperties Is Nothing Then
                    If Not _SlideProperties.SlideDataConnections Is Nothing Then
                        For Each sdc As DP2010.Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = sdc.ID Then
                                If sdc.ScrollEnabled = True Then
                                    _WillScroll = True
                                    _ScrollTime = sdc.ScrollTime * 1000
                                    _ScrollSize = sdc.ScrollStep
                                    _ScrollPosition = 0
                                    If Not _tmr Is Nothing Then _tmr.Interval = _ScrollTime
                                End If

                                Exit For
                            End If
                        Next
                        SyncLock _Shape
                            Apply()
                        End SyncLock
                    End If
                End If
            End Set
        End Property


        ''' <summary>
        ''' Does nothing unless Alive was last set to True; ScrollNextWorker itself does not check
        ''' this.
        ''' </summary>
        Public Sub ScrollNext()
            If _Alive = False Then Exit Sub
            ScrollNextWorker()
        End Sub
        Public Sub ScrollNextWorker()

            Try
                ' Each call counts as one second, e.g. with a ScrollTime of 5000 ms the first four
                ' calls only add to _ScrollWaited and the fifth resets it and scrolls.
                _ScrollWaited = _ScrollWaited + 1000
                If _ScrollWaited < _ScrollTime Then Exit Sub
                _ScrollWaited = 0

                _ScrollPosition = _ScrollPosition + _ScrollSize
                If Not _DataTable Is Nothing Then
                    ' Positions past the last row wrap to 0, e.g. 10 rows with step 4 go 0, 4, 8,
                    ' then 12 becomes 0.
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        ' now go to next slide
                        _ScrollPosition = 0
                        ' Only a shape with this flag set moves the slide show on after a wrap,
                        ' and a failure there is ignored so the refresh below still runs.
                        If _FirstShapeOnSlideOfMasterScrollingConnection = True Then
                            Try
                                If Not _SlideShowWindow Is Nothing Then
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch exc As Exception
                                'ignore
                            End Try
                        End If

                    End If
                End If

                SyncLock _Shape
                    Apply()
                End SyncLock
            Catch

            End Try
        End Sub

        ''' <summary>
        ''' Loads the scroll settings of the matching slide connection like the Alive setter, but
        ''' does not clear _WillScroll first, does not stop at the first match and does not call
        ''' Apply. It marks the work done even when no connection matches.
        ''' </summary>
        Private Sub CalculateScrollingInfo()

            If Not _SlideProperties Is Nothing Then
                If Not _SlideProperties.SlideDataConnections Is Nothing Then
                    For Each sdc As DP2010.Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                        If _DataConnectionID = sdc.ID Then
                            If sdc.ScrollEnabled = True Then
                                _WillScroll = True
                                _ScrollTime = sdc.ScrollTime * 1000
                                _ScrollSize = sdc.ScrollStep
                                LogMessageToFile("_ScrollPosition = 0 CalculateScrollingInfo")
                                _ScrollPosition = 0
                                If Not _tmr Is Nothing Then _tmr.Interval = _ScrollTime
                            End If
                        End If
                    Next
                End If
            End If
            _ScrollingInfoCalculated = True

        End Sub

        ''' <summary>
        ''' Releases the worksheet, workbook and chart COM references in that order, ignoring errors
        ''' on each so the rest are still released.
        ''' </summary>
        Public Sub Dispose()
            Try
                If Not ws Is Nothing Then
                    Marshal.ReleaseComObject(ws)
                    ws = Nothing
                End If
            Catch exc As Exception

            End Try
            Try
                If Not wb Is Nothing Then
                    Marshal.ReleaseComObject(wb)
                    wb = Nothing
                End If
            Catch exc As Exception

            End Try
            Try
                If Not oChart Is Nothing Then
                    Marshal.ReleaseComObject(oChart)
                    oChart = Nothing
                End If
            Catch exc As Exception

            End Try

            ' Two collect-and-wait rounds let wrappers freed by finalizers in the first round be
            ' collected in the second, so the runtime callable wrappers actually go away.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Sub

    End Class
End Namespace
