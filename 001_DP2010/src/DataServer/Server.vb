' Keeps, for each presentation name, that presentation's data connections and a DataSet holding
' one table per connection, named by the connection ID. Connections are refreshed in one of two
' ways. Refresh runs them one after another on the caller's thread. RefreshAsync starts one thread
' per connection and caps how many run at once. Refresh, RefreshAsync and GetData all refresh
' through RefreshDataConnection, which raises the progress events, swaps the new table into the
' DataSet under a lock on that DataSet, and counts down WorkCount under WorkLock so WorkEnded
' fires once the batch is done.
Imports System.Threading

Namespace DataServer
Public Class Server

  ''' <summary>
  ''' Names stay unique here because AddServer removes any entry with the same name before adding.
  ''' </summary>
  Private _Servers As New List(Of DPServer)

  ''' <summary>
  ''' The DataSet's tables are named by connection ID, so GetData and RefreshDataConnection can find
  ''' a connection's table by that ID turned into a string.
  ''' </summary>
  Private Class DPServer
    Friend Server As String
    Friend DataConnections As New List(Of DataConnection)
    Friend DataSet As New DataSet

    ''' <summary>
    ''' Each connection's failure is swallowed so the rest still get disposed. Setting
    ''' DataConnections to Nothing makes any later loop over this entry throw, and callers catch
    ''' that.
    ''' </summary>
    Friend Sub Dispose()
      Try
        For Each DCD As DataConnection In Me.DataConnections
          Try
            DCD.Dispose()
            DCD = Nothing
          Catch ex As Exception
          End Try
        Next
        Me.DataConnections = Nothing
      Catch
      End Try
    End Sub
  End Class


  ''' <summary>
  ''' Removing first means adding a name that already exists replaces its entry rather than
  ''' duplicating it.
  ''' </summary>
  Public Sub AddServer(ByVal server As Presentation)
    Try
      RemoveServer(server.Name)
      Dim DPSDS As New DPServer
      DPSDS.Server = server.Name
      Dim DDCs As List(Of DataConnection) = server.DataQueries
      DPSDS.DataConnections = DDCs
      For Each DNCD As DataConnection In DDCs
        ' The Double ID becomes the table name through string conversion, so ID 3 gives table "3",
        ' the same string GetData builds with CStr. These tables start with no columns, which
        ' GetData treats as never loaded.
        Dim DT As New DataTable(DNCD.ID)
        DPSDS.DataSet.Tables.Add(DT)
      Next
      _Servers.Add(DPSDS)
    Catch ex As Exception
      LogMessageToFile("Error AddServer: " & ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' The walk runs backwards so removing an entry doesn't shift the indices still to be visited.
  ''' Every entry with the name is removed, and a failed Dispose still lets the Remove run.
  ''' </summary>
  Public Sub RemoveServer(ByVal name As String)
    Try
      For i As Integer = _Servers.Count - 1 To 0 Step -1
        Dim Svr As DPServer = _Servers.Item(i)
        Try
          If Svr.Server = name Then
            Try
              Svr.Dispose()
            Catch ex As Exception
              LogMessageToFile("Error RemoveServer(1): " & ex.Message)
            End Try
            Try
              _Servers.Remove(Svr)
            Catch ex As Exception
              LogMessageToFile("Error RemoveServer(2): " & ex.Message)
            End Try
          End If
        Catch ex As Exception
          LogMessageToFile("Error RemoveServer(3): " & ex.Message)
        End Try
      Next
    Catch ex As Exception
      LogMessageToFile("Error RemoveServer(4): " & ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' Counts the connection refreshes still outstanding in the current batch. A batch sets it to the
  ''' connection count, each finished refresh lowers it by one, and WorkEnded is raised when it
  ''' reaches zero or less.
  ''' </summary>
  Private WorkCount As Double
  Public Event WorkStarts(ByVal id As Double, ByVal message As String)
  Public Event WorkStopsWithSuccess(ByVal id As Double, ByVal message As String)
  Public Event WorkStopsWithError(ByVal id As Double, ByVal message As String)
  Public Event Busy(ByVal id As Double, ByVal Busy As Boolean)

  Public Event WorkEnded()

  ''' <summary>
  ''' Cap on worker threads that RefreshAsync lets run at the same time.
  ''' </summary>
  Private WorkMaxThreads As Integer = 5
  Private WorkRunningThreads As Integer
  Private ReadOnly WorkLock As New Object

  ''' <summary>
  ''' Once True, Refresh, Randomize and RefreshAsync only log and do nothing.
  ''' </summary>
  Private StopRefreshing As Boolean = False
  ''' <summary>
  ''' Returns True if any connection reports new data after its refresh; if an exception escapes,
  ''' the function falls through and returns False. With three connections, WorkCount starts at 3
  ''' and the third RefreshDataConnection call raises WorkEnded.
  ''' </summary>
  Public Function Refresh(ByVal server As String, ByVal Forced As Boolean) As Boolean
    Try
      Dim RetVal As Boolean = False

      If Me.StopRefreshing Then
        LogMessageToFile("No more data refresh will be executed due to a limitation of the installed DataPoint edition.")
      Else

        For Each Svr As DPServer In Me._Servers
          If Svr.Server = server Then
            Me.WorkCount = Svr.DataConnections.Count
            For Each DC As DataConnection In Svr.DataConnections
              Try
                ' A non-forced refresh clears each connection's new-data state before refreshing,
                ' so HasNewData reflects only this pass.
                If Not Forced Then DC.ResetNewData()
                If Me.RefreshDataConnection(server, DC.ID, Forced) Then RetVal = True
              Catch ex As Exception
              End Try
            Next
          End If
        Next

        ' When the edition lacks continuous refresh, the first batch is also the last.
        If Not modVersionSpecific._ProductCapabilities_ContinuousConnectionsRefresh Then
          Me.StopRefreshing = True
        End If

      End If

      Return RetVal
    Catch ex As Exception
    End Try
  End Function


  ''' <summary>
  ''' Only calls Randomize on each connection and raises none of the work events; it still counts as
  ''' the batch that trips StopRefreshing.
  ''' </summary>
  Public Sub Randomize(ByVal server As String)
    Try

      If Me.StopRefreshing Then
        LogMessageToFile("No more data refresh will be executed due to a limitation of the installed DataPoint edition.")
      Else
        For Each Svr As DPServer In _Servers
          If Svr.Server = server Then
            Me.WorkCount = Svr.DataConnections.Count
            For Each DC As DataConnection In Svr.DataConnections
              Try
                DC.Randomize()
              Catch ex As Exception
              End Try
            Next
          End If
        Next

        If Not modVersionSpecific._ProductCapabilities_ContinuousConnectionsRefresh Then
          Me.StopRefreshing = True
        End If

      End If

    Catch ex As Exception
    End Try

  End Sub


  Private _DataServerRefreshThread As Thread

  ''' <summary>
  ''' Returns as soon as the last thread has started, and completion is signalled only through
  ''' WorkEnded. With 7 connections and a cap of 5, the first five start at once and the sixth waits
  ''' in 50 ms sleeps until a worker's RefreshDataConnection lowers WorkRunningThreads.
  ''' </summary>
  Public Sub RefreshAsync(ByVal server As String)
    Try

      If Me.StopRefreshing Then
        LogMessageToFile("No more data refresh will be executed due to a limitation of the installed DataPoint edition.")
      Else

        For Each Svr As DPServer In Me._Servers
          Try
            If Svr.Server = server Then
              Me.WorkCount = Svr.DataConnections.Count

              ' The running count is reset at the start of each batch.
              Me.WorkRunningThreads = 0

              For Each DC As DataConnection In Svr.DataConnections
                Try

                  ' temporary simple solution! queue WorkMaxThreads

                  While Me.WorkRunningThreads >= Me.WorkMaxThreads
                    Threading.Thread.Sleep(50)
                    LogMessageToFile("waiting for free thread")
                  End While

                  LogMessageToFile("starting new thread ")

                  Dim ThreadWorker As New RefreshAsyncWorker
                  ThreadWorker.DataServer = Me
                  ThreadWorker.Server = server
                  ThreadWorker.DataConnectionID = DC.ID

                  ' This field keeps only the most recently started thread.
                  _DataServerRefreshThread = New System.Threading.Thread(AddressOf ThreadWorker.Start)
                  _DataServerRefreshThread.Priority = ThreadPriority.Normal
                  _DataServerRefreshThread.Start()

                  SyncLock Me.WorkLock
                    Me.WorkRunningThreads += 1
                  End SyncLock
                Catch ex As Exception
                End Try
              Next
            End If
          Catch ex As Exception
          End Try
        Next

        If Not modVersionSpecific._ProductCapabilities_ContinuousConnectionsRefresh Then
          Me.StopRefreshing = True
        End If

      End If

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Carries one connection's server name and ID onto its own thread. The refresh it runs is always
  ''' forced.
  ''' </summary>
  Public Class RefreshAsyncWorker
    Public DataServer As Server
    Public Server As String
    Public DataConnectionID As Double
    Public Sub Start()
      Me.DataServer.RefreshDataConnection(Me.Server, Me.DataConnectionID, True)
    End Sub
  End Class


  ''' <summary>
  ''' Returns the HasNewData of the matching connection, or False if none matches. Busy True, then
  ''' WorkStarts, are raised before the refresh, and Busy False is raised in every case through
  ''' Finally.
  ''' </summary>
  Public Function RefreshDataConnection(ByVal server As String, ByVal DataConnectionID As Double, ByVal Forced As Boolean) As Boolean
    Try
      Dim RetVal As Boolean = False

      For Each Svr As DPServer In _Servers
        If Svr.Server = server Then
          For Each DC As DataConnection In Svr.DataConnections
            Try
              If DC.ID = DataConnectionID Then
                Try
                  RaiseEvent Busy(DC.ID, True)
                  RaiseEvent WorkStarts(DC.ID, "Running...")
                  Dim DT As DataTable

                  DC.Refresh(Forced)

                  DT = DC.GetData
                  RetVal = DC.HasNewData

                  If DT IsNot Nothing Then
                    SyncLock Svr.DataSet
                      ' The old table is removed before the copy is added, which keeps one table
                      ' per ID. The copy means the DataSet never holds the very table the
                      ' connection returned.
                      If Svr.DataSet.Tables.Contains(DC.ID) Then Svr.DataSet.Tables.Remove(DC.ID)
                      DT.TableName = DC.ID
                      Svr.DataSet.Tables.Add(DT.Copy)
                    End SyncLock
                  End If

                  ' A refresh that returns no table raises neither a success nor an error event,
                  ' but the counters below still move.
                  If DT IsNot Nothing Then
                    RaiseEvent WorkStopsWithSuccess(DC.ID, DT.Rows.Count & " record(s)")
                  End If
                  Dim Ended As Boolean
                  ' Several worker threads can finish together, so the decrement and the end check
                  ' happen in one lock; only the thread that brings WorkCount to zero or below
                  ' sees Ended as True.
                  SyncLock WorkLock
                    WorkCount -= 1
                    WorkRunningThreads -= 1
                    Ended = WorkCount <= 0
                  End SyncLock

                  LogMessageToFile("WorkRunningThreads - 1 ")

                  ' The counters move once per refresh, whether or not a table came back.
                  If Ended Then
                    RaiseEvent WorkEnded()
                  End If
                Catch ex As Exception
                  ' A failed refresh is counted the same way as a successful one, so a batch still
                  ' reaches WorkEnded when some connections fail.
                  RaiseEvent WorkStopsWithError(DC.ID, ex.Message)
                  Dim ErrEnded As Boolean
                  SyncLock WorkLock
                    WorkCount -= 1
                    WorkRunningThreads -= 1
                    ErrEnded = WorkCount <= 0
                  End SyncLock

                  LogMessageToFile("WorkRunningThreads - 1 (b)")

                  If ErrEnded Then
                    RaiseEvent WorkEnded()
                  End If
                Finally
                  RaiseEvent Busy(DC.ID, False)
                End Try
              End If
            Catch ex As Exception
            End Try
          Next
        End If
      Next

      Return RetVal

    Catch ex As Exception
      LogMessageToFile("RefreshDataConnection error: " & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the stored list itself, or Nothing for an unknown name.
  ''' </summary>
  Public Function DataConnections(ByVal server As String) As List(Of DataConnection)
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          Return Svr.DataConnections
        End If
      Catch ex As Exception
      End Try
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns Nothing for an unknown name or ID. A table with no columns has never been loaded, so
  ''' it is refreshed synchronously before being returned.
  ''' </summary>
  Public Function GetData(ByVal server As String, ByVal DataConnectionID As Double) As DataTable
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          SyncLock Svr.DataSet
            If Svr.DataSet.Tables.Contains(CStr(DataConnectionID)) Then
              If Svr.DataSet.Tables(CStr(DataConnectionID)).Columns.Count = 0 Then
                ' Both counters are raised first so the decrement inside RefreshDataConnection
                ' leaves them where they were.
                SyncLock Me.WorkLock
                  Me.WorkCount += 1
                  Me.WorkRunningThreads += 1
                End SyncLock
                ' The same thread already holds the DataSet lock, and SyncLock is re-entrant, so
                ' the nested lock in RefreshDataConnection doesn't block.
                Me.RefreshDataConnection(server, DataConnectionID, True)
              End If
              ' After a refresh this is the newly added copy, not the empty placeholder.
              Return Svr.DataSet.Tables(CStr(DataConnectionID))
            End If
          End SyncLock
        End If
      Catch ex As Exception
      End Try
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Get reports only the first connection's setting, and False when there are none; Set writes the
  ''' value to every connection of the server.
  ''' </summary>
  Public Property AutoRefresh(ByVal server As String) As Boolean
    Get
      For Each Svr As DPServer In _Servers
        Try
          If Svr.Server = server Then
            For Each DC As DataConnection In Svr.DataConnections
              Return DC.AutoRefresh
            Next
          End If
        Catch ex As Exception
        End Try
      Next
      Return False
    End Get
    Set(ByVal value As Boolean)
      For Each Svr As DPServer In _Servers
        Try
          If Svr.Server = server Then
            For Each DC As DataConnection In Svr.DataConnections
              DC.AutoRefresh = value
            Next
          End If
        Catch ex As Exception
        End Try
      Next
    End Set
  End Property

  ''' <summary>
  ''' Falls off the end and returns False when no entry matches.
  ''' </summary>
  Public Function Exists(ByVal name As String) As Boolean
    For i As Integer = _Servers.Count - 1 To 0 Step -1
      If _Servers.Item(i).Server = name Then
        Return True
      End If
    Next
  End Function

  ''' <summary>
  ''' Exit Sub stops at the first matching connection across all servers. This is the same pattern
  ''' as the three methods below.
  ''' </summary>
  Public Sub AddConnectionRuntimeShape(ByVal server As String, ByVal DataConnectionID As Double, ByVal control As Runtime.SlideShowControl)
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          For Each DC As DataConnection In Svr.DataConnections
            If DC.ID = DataConnectionID Then
              DC.AddRuntimeShape(control)
              Exit Sub
            End If
          Next
        End If
      Catch ex As Exception
      End Try
    Next
  End Sub

  Public Sub RemoveConnectionRuntimeShape(ByVal server As String, ByVal DataConnectionID As Double, ByVal key As String)
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          For Each DC As DataConnection In Svr.DataConnections
            If DC.ID = DataConnectionID Then
              DC.RemoveRuntimeShape(key)
              Exit Sub
            End If
          Next
        End If
      Catch ex As Exception
      End Try
    Next
  End Sub

  Public Sub AddConnectionRuntimeSlide(ByVal server As String, ByVal DataConnectionID As Double, ByVal slide As Runtime.SlideShowSlide)
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          For Each DC As DataConnection In Svr.DataConnections
            If DC.ID = DataConnectionID Then
              DC.AddRuntimeSlide(slide)
              Exit Sub
            End If
          Next
        End If
      Catch ex As Exception
      End Try
    Next
  End Sub

  Public Sub RemoveConnectionRuntimeSlide(ByVal server As String, ByVal DataConnectionID As Double, ByVal key As String)
    For Each Svr As DPServer In _Servers
      Try
        If Svr.Server = server Then
          For Each DC As DataConnection In Svr.DataConnections
            If DC.ID = DataConnectionID Then
              DC.RemoveRuntimeSlide(key)
              Exit Sub
            End If
          Next
        End If
      Catch ex As Exception
      End Try
    Next
  End Sub

End Class
End Namespace
