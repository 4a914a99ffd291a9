' Keeps query results as XML files in a folder under the user's temp directory, with each file
' named by a GUID and holding two tables: a one-row info table with an expiry time in UTC and the
' cached data table. The constructor finds or creates the folder and, at most once per six-hour
' window, deletes expired cache files. WriteCache stores a table with its expiry, ReadCache
' returns it only while it has not expired, and ClearCache deletes every file that has the cache
' shape. Only files whose two tables carry both cache table names are touched.
Imports System.IO

Public Class Cache

    ''' <summary>
    ''' Holds the resolved cache folder path; it is set to Nothing when folder setup throws, which
    ''' makes the cleanup and ClearCache skip their folder scans.
    ''' </summary>
    Private _CacheFolder As String = Nothing
    ''' <summary>
    ''' These two table names mark an XML file as a cache file; the reader, the cleanup and
    ''' ClearCache check them before they use or delete a file.
    ''' </summary>
    Private Const ccDataCacheInfo As String = "Data Cache Info"
    Private Const ccDataCacheData As String = "Data Cache Data"

    Public Sub New()
        'Initialize
        Try
            'Retrieve the temporary files location
            _CacheFolder = My.Computer.FileSystem.SpecialDirectories.Temp

            ' Each subfolder level is appended only after its parent is confirmed to exist. If the
            ' temp directory is missing, the path stays as the bare temp path.
            If System.IO.Directory.Exists(_CacheFolder) Then
                'Check if our cache folder exists, if not, create it.
                _CacheFolder = _CacheFolder & "\" & "NorthwindSoft"
                If Not System.IO.Directory.Exists(_CacheFolder) Then
                    System.IO.Directory.CreateDirectory(_CacheFolder)
                End If

                If System.IO.Directory.Exists(_CacheFolder) Then
                    'Check if our cache folder exists, if not, create it.
                    _CacheFolder = _CacheFolder & "\" & "DataPoint Standard"
                    If Not System.IO.Directory.Exists(_CacheFolder) Then
                        System.IO.Directory.CreateDirectory(_CacheFolder)
                    End If

                    'Does our data cache folder exist.
                    If System.IO.Directory.Exists(_CacheFolder) Then
                        'Check if our cache folder exists, if not, create it.
                        _CacheFolder = _CacheFolder & "\" & "data cache"
                        If Not System.IO.Directory.Exists(_CacheFolder) Then
                            System.IO.Directory.CreateDirectory(_CacheFolder)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            LogMessageToFile("Error creating cache: " & ex.Message)
            _CacheFolder = Nothing
        End Try

        'Clean up cache files
        Try
            ' DataCache_NextCleanup throttles the cleanup across instances. For example, a cleanup
            ' at 08:00 sets the next one to 14:00, so objects built before then skip the folder
            ' scan.
            If Now > DataCache_NextCleanup Then
                LogMessageToFile("Cache folder: " & _CacheFolder)
                LogMessageToFile("Clean up of data cache files. ")

                'Clean up the cache
                If _CacheFolder IsNot Nothing Then
                    '
                    'Loop over all the file
                    '
                    Dim di As New IO.DirectoryInfo(_CacheFolder)
                    ' Each file has its own Try, so one locked or malformed XML file is skipped
                    ' silently and the rest of the folder is still checked.
                    For Each aFile As IO.FileInfo In di.GetFiles("*.xml")
                        'Clean up the cache file if needed. Do not use the cache object, because that will result in a re-entrance loop.
                        Try
                            '
                            'Load the cache data in memory so we can re-use everything. Is the cache file still present
                            '
                            If File.Exists(aFile.FullName) Then
                                Dim FileStream As New FileStream(aFile.FullName, FileMode.Open)
                                Dim _CacheData As New DataSet

                                ' The stream is closed in Finally so the handle is released before
                                ' File.Delete runs on the same path; an open stream would make the
                                ' delete fail.
                                Try
                                    _CacheData.ReadXml(FileStream)
                                Finally
                                    FileStream.Close()
                                    FileStream.Dispose()
                                End Try

                                'Does the loaded data have our default form
                                If _CacheData.Tables.Count = 2 Then
                                    Dim dtInfo As DataTable = _CacheData.Tables(0)
                                    Dim dtData As DataTable = _CacheData.Tables(1)
                                    ' The name check accepts either table order, but the expiry
                                    ' test below still reads table 0 as the info table.
                                    If (dtInfo.TableName = ccDataCacheInfo And dtData.TableName = ccDataCacheData) Or (dtInfo.TableName = ccDataCacheData And dtData.TableName = ccDataCacheInfo) Then
                                        'Yes, info is present
                                        If dtInfo.Rows.Count > 0 And dtInfo.Columns.Contains("Expires") Then
                                            'It does have an expiration data
                                            If Not (Now.ToUniversalTime <= dtInfo.Rows(0).Item("Expires")) Then
                                                'The cache is old. remove it...
                                                File.Delete(aFile.FullName)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Catch arg As Exception
                        End Try

                    Next aFile
                End If

                ' The next cleanup is scheduled even when the folder is Nothing, so a failed setup
                ' does not retry the scan on every construction.
                DataCache_NextCleanup = Now.AddHours(6)
            End If
        Catch ex As Exception
            'Don't care
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every cache-shaped XML file in either table order, whether or not it has expired.
    ''' Other XML files in the folder are left alone, and errors on a single file are swallowed.
    ''' </summary>
    Public Sub ClearCache()
        Try
            If _CacheFolder IsNot Nothing Then
                '
                'Loop over all the file
                '
                Dim di As New IO.DirectoryInfo(_CacheFolder)
                For Each aFile As IO.FileInfo In di.GetFiles("*.xml")
                    Try
                        '
                        'Load the cache data in memory so we can re-use everything. Is the cache file still present
                        '
                        If File.Exists(aFile.FullName) Then
                            Dim FileStream As New FileStream(aFile.FullName, FileMode.Open)
                            Dim _CacheData As New DataSet

                            Try
                                _CacheData.ReadXml(FileStream)
                            Finally
                                FileStream.Close()
                                FileStream.Dispose()
                            End Try

                            'Does the loaded data have our default form
                            If _CacheData.Tables.Count = 2 Then
                                Dim dtInfo As DataTable = _CacheData.Tables(0)
                                Dim dtData As DataTable = _CacheData.Tables(1)
                                If (dtInfo.TableName = ccDataCacheInfo And dtData.TableName = ccDataCacheData) Or (dtInfo.TableName = ccDataCacheData And dtData.TableName = ccDataCacheInfo) Then
                                    'Yes, info is present
                                    File.Delete(aFile.FullName)
                                End If
                            End If
                        End If
                    Catch arg As Exception
                    End Try

                Next aFile
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Maps a GUID to its file path, for example "abc" to the cache folder plus "\abc.xml". An
    ''' empty GUID gives Nothing, which makes ReadCache and WriteCache do nothing.
    ''' </summary>
    Private Function CacheFilename(ByVal GUID As String) As String
        Try
            If GUID <> "" Then
                CacheFilename = _CacheFolder & "\" & GUID & ".xml"
            Else
                CacheFilename = Nothing
            End If
        Catch ex As Exception
            CacheFilename = Nothing
        End Try
    End Function

    Public Function IsCached(ByVal GUID As String, ByVal ContinuousRefresh As Boolean, ByVal RefreshRate As Double) As Boolean
        Try
            Dim CacheFile As String = CacheFilename(GUID)
            If CacheFile IsNot Nothing Then
                Dim CacheExists As Boolean = File.Exists(CacheFile)

            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on a miss: no file, the wrong shape, no Expires column, an expired entry or
    ''' any error. The caller must then fetch fresh data and call WriteCache.
    ''' </summary>
    Public Function ReadCache(ByVal GUID As String, ByVal Presentation As String, ByVal QueryName As String, ByVal ContinuousRefresh As Boolean, ByVal RefreshRate As Double) As DataTable
        Try
            Dim CacheFile As String = CacheFilename(GUID)
            If CacheFile IsNot Nothing Then
                If File.Exists(CacheFile) Then
                    LogMessageToFile("Reading cache file for query " & QueryName & " from " & CacheFile.ToString)
                    Dim FileStream As New FileStream(CacheFile, FileMode.Open)
                    Dim _CacheData As New DataSet
                    LogMessageToFile("Reading cache from file " & CacheFile)
                    Try
                        _CacheData.ReadXml(FileStream)
                    Finally
                        FileStream.Close()
                        FileStream.Dispose()
                    End Try

                    'Does the loaded data have our default form
                    If _CacheData.Tables.Count = 2 Then
                        Dim dtInfo As DataTable = _CacheData.Tables(0)
                        Dim dtData As DataTable = _CacheData.Tables(1)
                        ' Unlike the cleanup, reading requires the info table first, which is the
                        ' order WriteCache adds the tables.
                        If dtInfo.TableName = ccDataCacheInfo And dtData.TableName = ccDataCacheData Then
                            'Yes, info is present
                            If dtInfo.Rows.Count > 0 And dtInfo.Columns.Contains("Expires") Then
                                'It does have an expiration data
                                If Now.ToUniversalTime <= dtInfo.Rows(0).Item("Expires") Then
                                    'It is still valid
                                    LogMessageToFile("Data from cache is still valid. " & dtInfo.Rows(0).Item("Expires").ToString)
                                    ' The returned table still belongs to the DataSet loaded from
                                    ' the file.
                                    Return dtData
                                Else
                                    LogMessageToFile("Data from cache expired. " & dtInfo.Rows(0).Item("Expires").ToString)
                                End If
                            End If
                        End If
                    End If


                End If
            End If
            Return Nothing
        Catch ex As Exception
            LogMessageToFile("Error while reading cache: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Public Sub WriteCache(ByVal GUID As String, ByVal Presentation As String, ByVal QueryName As String, ByVal ContinuousRefresh As Boolean, ByVal RefreshRate As Double, ByVal dt As DataTable)
        Try
            Dim CacheFile As String = CacheFilename(GUID)
            If CacheFile IsNot Nothing Then
                '
                'Calculate the expiration
                '
                Dim Expires As DateTime = Now.ToUniversalTime
                ' Without continuous refresh the entry gets a far-future expiry, so only
                ' ClearCache or an overwrite removes it. Otherwise RefreshRate is a count of
                ' seconds added to the current UTC time.
                If ContinuousRefresh = False Then
                    Expires = #1/1/9999#
                Else
                    Expires = Expires.AddSeconds(RefreshRate)
                End If

                '
                'Create the data set which we will write to the file
                '
                Dim CacheDS As DataSet = New DataSet()
                ' The info table always gets exactly one row, because ReadCache and the cleanup
                ' read only row 0.
                Dim InfoDT As New DataTable(ccDataCacheInfo)
                InfoDT.Columns.Add(New DataColumn("Presentation", Type.GetType("System.String")))
                InfoDT.Columns.Add(New DataColumn("QueryName", Type.GetType("System.String")))
                InfoDT.Columns.Add(New DataColumn("Expires", Type.GetType("System.DateTime")))

                Dim InfoRow = InfoDT.NewRow()
                InfoRow.Item("Presentation") = Presentation
                InfoRow.Item("QueryName") = QueryName
                ' Expires is stored in UTC, while the cleanup schedule uses local time.
                InfoRow.Item("Expires") = Expires
                InfoDT.Rows.Add(InfoRow)
                CacheDS.Tables.Add(InfoDT)

                ' This renames the caller's table as well, because the name is set on dt itself
                ' before it is copied.
                dt.TableName = ccDataCacheData
                ' A copy is added because a DataTable can belong to only one DataSet, and this
                ' keeps the caller's table out of CacheDS.
                CacheDS.Tables.Add(dt.Copy)
                ' Writing the schema makes Expires load back as a DateTime, so the date
                ' comparisons in ReadCache and the cleanup are typed. An existing file for the
                ' same GUID is overwritten.
                CacheDS.WriteXml(CacheFile, XmlWriteMode.WriteSchema)
                LogMessageToFile("Cache file for query " & QueryName & " written as " & CacheFile.ToString & ". Expires: " & Expires.ToString & " (UTC)")


            End If
        Catch ex As Exception
            ' Write failures are only logged. The next ReadCache for this GUID then misses or
            ' returns the older file's data.
            LogMessageToFile("Error while write cache: " & ex.Message)
        End Try
    End Sub

End Class
