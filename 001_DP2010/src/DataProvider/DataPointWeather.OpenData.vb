' Keeps a weather data point up to date by fetching a forecast over HTTP, turning it into a
' DataTable and passing it through the optional transforms. OpenData runs one refresh at a time
' under a lock and makes up to three attempts. It skips the refresh during a configured quiet
' window, and otherwise stores changed data in _Data, optionally caches it and raises NewData. The
' refresh timer's Elapsed handler calls OpenData and restarts the timer while auto refresh is on.
' Dispose turns auto refresh off and disposes the timer.
Imports System.Resources
Imports System.Threading
Imports System.Xml
Imports DataPresenter
Imports DP2010.DataProvider.Common

Namespace DataProvider
    Partial Public Class DataPointWeather

        '++++++++++++++++++++++++++++++
        'Get Data
        '++++++++++++++++++++++++++++++

        Private ReadOnly _OpenDataLock As New Object
        ''' <summary>
        ''' The lock keeps timer-driven and direct calls from running at the same time and
        ''' overwriting _Data or the refresh flags.
        ''' </summary>
        Public Sub OpenData()
            SyncLock _OpenDataLock

            RaiseEvent LogDebug("OpenData " & _WeatherLocation)

            ' i counts attempts. A success or a skip reaches Exit Do. A failure jumps to Bottom
            ' and tries again, and the third failure is rethrown.
            Dim i As Integer = 1
            Do
                Try
                    'exit sub if desired
                    If _DoNotRefreshBetween And _Data IsNot Nothing Then
                        'time
                        Dim x As Double = Now.Hour * 60 + Now.Minute
                        'interval
                        Dim b As Double = DoNotRefreshBetweenBegin
                        ' Times are minutes since midnight, and the quiet window applies only once
                        ' _Data already holds data, so the first load is never skipped.
                        Dim e As Double = DoNotRefreshBetweenEnd
                        ' A window that crosses midnight is shifted onto a second day. With begin
                        ' 1320 (22:00) and end 360 (06:00), end becomes 1800. At 02:00, x is 120,
                        ' becomes 1560 and falls inside, so the refresh is skipped. At 12:00, x is
                        ' 720, becomes 2160 and falls outside.
                        If e < b Then
                            e += 1440
                            If x < b Then x += 1440
                        End If
                        If b <= x And x <= e Then
                            LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                            ' Exit Try leads to Exit Do, so a skipped refresh leaves _NeedsRefresh
                            ' and _LastRefresh unchanged.
                            Exit Try
                        End If
                    End If

                    LogMessageToFile("OpenData " & _WeatherLocation)

                    ' The previous table is kept only to compare it with the new result.
                    Dim currenttable As DataTable = _Data

                    'actual work
                    Dim filltable As DataTable = OpenDataWork()

                    If DataTableModified(currenttable, filltable) Then
                        LogMessageToFile("OpenData " & _WeatherLocation & " new data detected.")
                        ' _NewData stays True until ResetNewData clears it.
                        _NewData = True

                        _Data = filltable

                        'cache
                        If _UseDataCaching Then
                            Dim cache As New Cache
                            cache.WriteCache(GUID, _PresentationFilename, _QueryID, _ContinuousRefresh, RefreshRate, _Data)
                        End If

                        RaiseEvent NewData(_Data)

                    Else
                        LogMessageToFile("OpenData " & _WeatherLocation & " no updates found.")
                    End If

                    ' These are updated even when nothing changed, and the timestamp is stored in
                    ' UTC.
                    _NeedsRefresh = False
                    _LastRefresh = Now.ToUniversalTime

                Catch ex As ThreadAbortException
                Catch ex As Exception
                    'retries
                    If i = 3 Then Throw ex
                    System.Threading.Thread.Sleep(25)
                    ' GoTo Bottom jumps past Exit Do, so a failure retries instead of leaving the
                    ' loop.
                    GoTo Bottom
                End Try
                Exit Do
Bottom:
                i += 1
            Loop While i <= 3

            End SyncLock
        End Sub

        Private Function OpenDataWork() As DataTable
            Try
                Dim fillTable As New DataTable

                ' With no location set, no request is made and Nothing is returned.
                If _WeatherLocation <> "" Then
                    ' Asks for 14 days of forecast in the configured language.
                    Dim result As String = GetWeatherInfo2(WeatherAPI & "&q=" & _WeatherLocation & "&num_of_days=14&tp=24" & "&lang=" & _Language)
                    Dim weatherinfo As New XmlDocument
                    weatherinfo.LoadXml(result)

                    ' An unknown location is reported inside the returned text rather than as an
                    ' error, so the text itself is searched.
                    If weatherinfo.InnerText.ToLower.Contains("unable to find any matching weather location to the query submitted") Then
                        Throw New Exception("Could not locate city " & _WeatherLocation)
                    End If

                    Dim w As DP2010.DataProvider.DataPointWeather.WeatherInfo
                    w = New WeatherInfo(weatherinfo, _CorF, _IorM, _Language, _IconSet)
                    fillTable = w.ToDataTable
                    ' The transforms run in a fixed order. Row selection comes after sorting, so
                    ' it picks rows by their sorted position, and row numbers are added after
                    ' both.
                    fillTable = TextReplacements(fillTable)
                    If _FilterData = True Then
                        fillTable = FilterDataTable(_PresentationFilename, fillTable, _FilterString, _Variables)
                    End If
                    If _SortData = True Then
                        fillTable = SortDataLocal(fillTable, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                    End If
                    If _SpecialRowSelection = True Then
                        fillTable = FilterSpecialRowSelection(fillTable, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                    End If
                    If _SpecialColumnSelection = True Then
                        fillTable = FilterSpecialColumnSelection(fillTable, _ColumnSelection)
                    End If
                    If _AddRowNumbers Then fillTable = AddRowNumber(fillTable)
                    If _RemoveHTML Then fillTable = RemoveHTMLTags(fillTable)
                    If _RemoveLineFeeds Then fillTable = RemoveLineFeedTags(fillTable)

                    fillTable.AcceptChanges()
                    ' Changes are accepted and a copy is returned, so the result carries no
                    ' pending row states.
                    Return fillTable.Copy
                Else
                    Return Nothing
                End If

            Catch ex As ThreadAbortException
            Catch ex As Exception
                ' Every failure, including an unknown city, is rethrown with only its message plus
                ' a hint about the API, which is what OpenData's retry logic catches.
                Throw New Exception(ex.Message & ". The Weather API might be down. ")
            End Try
        End Function

        Private Shared Function GetWeatherInfo2(ByVal url As String) As String
            Dim strOutput As String = ""
            ' GetResponse throws for an unsuccessful HTTP status, and that exception reaches the
            ' wrapper in OpenDataWork.
            Using wrsResponse As System.Net.HttpWebResponse = CType(CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest).GetResponse(), System.Net.HttpWebResponse)
                Using sMyStream As System.IO.Stream = wrsResponse.GetResponseStream()
                    Using sMyReader As New System.IO.StreamReader(sMyStream)
                        strOutput = sMyReader.ReadToEnd()
                        sMyReader.Close()
                        wrsResponse.Close()
                        Return strOutput
                    End Using
                End Using
            End Using

        End Function

        ''' <summary>
        ''' The Finally block restarts the timer even when OpenData throws, as long as the timer
        ''' exists and auto refresh is on.
        ''' </summary>
        Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed
            Try
                OpenData()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                If Not _tmrRefresh Is Nothing Then
                    If _AutoRefresh Then
                        _tmrRefresh.Start()
                    End If
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
        ''' </summary>
        Public Sub Dispose()
            ' Clearing _AutoRefresh first stops a running Elapsed handler from starting the timer
            ' again.
            _AutoRefresh = False
            If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
        End Sub

        Public Sub ResetNewData()
            _NewData = False
        End Sub

        Public Function HasNewData() As Boolean
            Return _NewData
        End Function

    End Class

End Namespace
