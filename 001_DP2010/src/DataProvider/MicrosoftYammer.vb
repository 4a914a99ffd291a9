' Pulls Yammer group messages through the Yammer REST API into a DataTable and keeps it refreshed
' for a PowerPoint presentation. Settings live in fields and are saved and restored through the
' line-feed-separated TagString, and most setters raise _NeedsRefresh so the next GetData reloads.
' GetData, Refresh and the refresh timer all lead to OpenData. OpenData honours a daily no-refresh
' window, calls OpenDataWork to fetch and post-process rows, and only when DataTableModified
' reports a change does it swap the table, write the cache and raise NewData. HTTP goes through
' the shared Make_Get_Request and Make_Post_Request helpers, which keep the last request and
' response in thread-static fields and cookies in a container shared by every instance.
Imports System.IO
Imports DP2010.YammerAPIInt.Data
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Threading


Namespace DataProvider
''' <summary>
''' One instance serves one query; GetData and the timer handler both take _SyncRoot, so their
''' fetches on the same instance never overlap.
''' </summary>
Public Class MicrosoftYammer

    'Interfaces
    Public Event LogEvent(ByVal Type As EventLogEntryType, ByVal Message As String)
    ''' <summary>
    ''' Raised at the start of every OpenData call with the password-masked connection string.
    ''' </summary>
    Public Event LogDebug(ByVal Message As String)
    ''' <summary>
    ''' Raised with the current table by OpenData after a changed fetch when rows are not
    ''' randomized; when Randomize is on, RandomizeRows raises it instead after shuffling.
    ''' </summary>
    Public Event NewData(ByVal Data As DataTable)

    'Base values
    Private _QueryID As String
    ''' <summary>
    ''' Passed with GUID and the presentation file name to every cache read and write.
    ''' </summary>
    Private _GUID As String

    'Properties to remember for changes
    Const ccRetries As Integer = 1

    ''' <summary>
    ''' Set by nearly every setter and by Refresh; GetData reloads while it is True, and it is
    ''' cleared by a cache hit in GetData or by a completed OpenData.
    ''' </summary>
    Private _NeedsRefresh As Boolean = False
    ''' <summary>
    ''' Starts far in the past so the first non-forced Refresh in continuous mode always finds the
    ''' interval elapsed; afterwards it holds the UTC time of the last completed fetch.
    ''' </summary>
    Private _LastRefresh As Date = New Date(2000, 1, 1)
    ''' <summary>
    ''' Latched True by OpenData on changed data and cleared only by ResetNewData, so HasNewData
    ''' reports any change since the last reset.
    ''' </summary>
    Private _NewData As Boolean = False

    'BASE
    Private _ID As Double
    Private _Name As String
    Private _Level As enumConnectionLevel
    Private _Type As enumConnectionTypes
    Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    Private _PresentationFilename As String = ""
    Private _ContinuousRefresh As Boolean = True
    ''' <summary>
    ''' Seconds; used by Refresh for the staleness check and, multiplied by 1000, as the timer
    ''' interval when AutoRefresh is switched on.
    ''' </summary>
    Private _RefreshRate As Double = 60
    Private _AutoRefresh As Boolean = False

    'LEVEL 1 - Data properties
    Private _Data As DataTable
    Private _QueryName As String = ""
    Private _Server As String = ""
    Private _Username As String = ""
    Private _Password As String = ""
    Private _AccessToken As String = ""
    Private _Group As String = ""
    Private _ServerSideFirstRows As Double

    'LEVEL 3 - Formatting options
    Private _AddRowNumbers As Boolean = False
    Private _DoNotRefreshBetween As Boolean = False
    ''' <summary>
    ''' Minutes after midnight, compared in OpenData with Now.Hour * 60 + Now.Minute.
    ''' </summary>
    Private _DoNotRefreshBetweenBegin As Double
    Private _DoNotRefreshBetweenEnd As Double
    Private _RemoveHTML As Boolean = False
    Private _RemoveLineFeeds As Boolean = False
    Private _SortData As Boolean
    Private _SortColumn1 As String
    Private _SortColumn2 As String
    Private _SortColumn3 As String
    Private _SortAD1 As String
    Private _SortAD2 As String
    Private _SortAD3 As String
    Private _SpecialRowSelection As Boolean
    Private _RowSelectionStartPosition As Double
    Private _RowSelectionNumberOfRows As Double
    Private _SpecialColumnSelection As Boolean
    Private _ColumnSelection As String
    Private _ColumnsRightToLeft As Boolean
    Private _FilterData As Boolean
    Private _FilterString As String
    ''' <summary>
    ''' A stored 0 is read back as 30 by the QueryTimeOut getter.
    ''' </summary>
    Private _QueryTimeout As Integer = 30
    Private _UseDataCaching As Boolean
    Private _Randomize As Boolean
    ''' <summary>
    ''' Passed to FilterDataTable together with the filter string.
    ''' </summary>
    Private _Variables As System.Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Declared WithEvents, so each new Timer assigned in AutoRefresh is wired to
    ''' _tmrRefresh_Elapsed through its Handles clause.
    ''' </summary>
    Private WithEvents _tmrRefresh As System.Timers.Timer
    Private ReadOnly _SyncRoot As New Object
    ''' <summary>
    ''' Kept per thread; each request on a thread overwrites these fields, and
    ''' CookiesSettings reads that thread's response from here.
    ''' </summary>
    <ThreadStatic> Private Shared objHttpWebResponse As HttpWebResponse
    <ThreadStatic> Private Shared objHttpWebRequest As HttpWebRequest
    ''' <summary>
    ''' Shared by all instances and threads; CookiesSettings overwrites this and the next field from
    ''' the latest Set-Cookie header it parses.
    ''' </summary>
    Private Shared str_Cookie_Session As String = String.Empty
    Private Shared yammer_Track_Cookie As String = String.Empty
    ''' <summary>
    ''' The initial capacity of 2 matches the two cookies CookiesSettings adds, although that method
    ''' swaps in a new default-sized container whenever it runs.
    ''' </summary>
    Private Shared objCookieContainer As Net.CookieContainer = New CookieContainer(2)

    ''' <summary>
    ''' Presentation may be Nothing, which leaves the file name empty. A non-empty Tag restores
    ''' saved settings through the TagString setter, and that setter runs after the presentation,
    ''' caching flag and variables are stored.
    ''' </summary>
    Public Sub New(ByVal Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal UseDataCaching As Boolean, ByVal PresentationProperties As System.Collections.Specialized.NameValueCollection, ByVal Tag As String)

        MyBase.New()

        If Not Presentation Is Nothing Then _PresentationFilename = Presentation.FullName

        _Presentation = Presentation
        _UseDataCaching = UseDataCaching
        _Variables = PresentationProperties

        If Tag <> "" Then
            Me.TagString = Tag
        End If

    End Sub

    Public Property Variables As System.Collections.Specialized.NameValueCollection
        Get
            Return _Variables
        End Get
        Set(ByVal Value As System.Collections.Specialized.NameValueCollection)
            _Variables = Value
        End Set
    End Property

    ''' <summary>
    ''' Serializes the settings into one line-feed-separated string for storage. Booleans go through
    ''' CInt, so True is written as -1 and False as 0, and CBool turns both back into the same
    ''' values.
    ''' </summary>
    Public Property TagString() As String
        Get
            ' Reading GUID here creates an identifier if none exists yet, so the first save fixes
            ' it. The password is passed through EncryptString and the filter through
            ' EncodeSQLOneLine before joining.
            Return CInt(_ContinuousRefresh) & vbLf & _RefreshRate.ToString & vbLf & _QueryName & vbLf & _Server & vbLf & _Username & vbLf & EncryptString(_Password) & vbLf & _AccessToken & vbLf & _Group & vbLf & CInt(_AddRowNumbers) & vbLf & CInt(_DoNotRefreshBetween) & vbLf & _DoNotRefreshBetweenBegin & vbLf & _DoNotRefreshBetweenEnd & vbLf & CInt(_RemoveHTML) & vbLf & CInt(_SortData) & vbLf & _SortColumn1 & vbLf & _SortColumn2 & vbLf & _SortColumn3 & vbLf & _SortAD1 & vbLf & _SortAD2 & vbLf & _SortAD3 & vbLf & CInt(_SpecialRowSelection) & vbLf & _RowSelectionStartPosition & vbLf & _RowSelectionNumberOfRows & vbLf & CInt(_RemoveLineFeeds) & vbLf & CInt(_FilterData) & vbLf & EncodeSQLOneLine(_FilterString) & vbLf & _QueryTimeout & vbLf & _ServerSideFirstRows & vbLf & GUID & vbLf & CInt(_SpecialColumnSelection) & vbLf & _ColumnSelection & vbLf & CInt(_ColumnsRightToLeft) & vbLf & CInt(_Randomize)
        End Get
        Set(ByVal Value As String)
            ' Split returns a single part for a string without line feeds, and in that case only
            ' _QueryID is assigned.
            Dim Parts() As String = Split(Value, vbLf)
            Dim StartAt As Integer

            _QueryID = Parts(0)

            ' Settings are read from index 5 onward, and each one is assigned only if the string
            ' has that many parts, so a shorter string leaves the remaining fields at their
            ' current values. For example, an upper bound of 6 sets _ContinuousRefresh from part 5
            ' and _RefreshRate from part 6 and touches nothing else.
            StartAt = 4

            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                ' CBool, CDbl and CInt throw on text they cannot convert, which aborts the setter:
                ' fields already read keep their new values and later fields keep their old ones.
                _ContinuousRefresh = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _RefreshRate = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _QueryName = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _Server = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _Username = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _Password = EncryptString(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _AccessToken = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _Group = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _AddRowNumbers = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _DoNotRefreshBetween = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _DoNotRefreshBetweenBegin = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _DoNotRefreshBetweenEnd = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _RemoveHTML = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortData = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortColumn1 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortColumn2 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortColumn3 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortAD1 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortAD2 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SortAD3 = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SpecialRowSelection = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _RowSelectionStartPosition = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _RowSelectionNumberOfRows = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _RemoveLineFeeds = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _FilterData = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _FilterString = DecodeSQLOneLine(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _QueryTimeout = CInt(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _ServerSideFirstRows = CDbl(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                ' A restored value stops the GUID getter from generating a new identifier, so
                ' cache calls keep passing the same one across sessions.
                _GUID = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _SpecialColumnSelection = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _ColumnSelection = Parts(StartAt)
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _ColumnsRightToLeft = CBool(Parts(StartAt))
            End If
            StartAt = StartAt + 1
            If Parts.GetUpperBound(0) >= StartAt Then
                _Randomize = CBool(Parts(StartAt))
            End If
        End Set
    End Property

    Public Function TestConnection() As Boolean

        Try
            ' True only means the groups request returned a response; an empty group list
            ' still counts as success.
            Return Make_Get_Request("https://www.yammer.com/api/v1/groups.json", Me.AccessToken) <> String.Empty
        Catch ex As Exception
            ' Make_Get_Request catches its own errors and returns an empty string, so request
            ' failures normally show up as the empty-string comparison above rather than here.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Shared, so groups can be listed for a token without an instance. GetPagedData handles its
    ''' own errors, so this normally returns a list, which can be partial; Nothing is returned only
    ''' if that call itself throws.
    ''' </summary>
    Public Shared Function GetGroups(accessToken As String) As List(Of YammerGroup)
        Try
            Return GetPagedData(Of YammerGroup)("https://www.yammer.com/api/v1/groups.json", accessToken)
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one typed row per message across every group the token can see: one paged groups
    ''' request, then one unpaged in_group request per group. Rows.Add converts each value to its
    ''' column type, including the string group ID into the Double column, and a value that cannot
    ''' be converted throws.
    ''' </summary>
    Private Shared Function GetAllGroupsMessages(accessToken As String) As DataTable
        Dim data As New DataTable()

        Try
            Dim groups As List(Of YammerGroup) = GetPagedData(Of YammerGroup)("https://www.yammer.com/api/v1/groups.json", accessToken)
            data.Columns.Add("MsgID", System.Type.GetType("System.Double"))
            data.Columns.Add("GroupID", System.Type.GetType("System.Double"))
            data.Columns.Add("GroupName", System.Type.GetType("System.String"))
            data.Columns.Add("DateTime", System.Type.GetType("System.DateTime"))
            data.Columns.Add("Text", System.Type.GetType("System.String"))
            data.Columns.Add("Type", System.Type.GetType("System.String"))
            data.Columns.Add("Url", System.Type.GetType("System.String"))
            data.Columns.Add("Attachment", System.Type.GetType("System.String"))
            data.Columns.Add("RepliedToID", System.Type.GetType("System.Double"))

            For i As Integer = 0 To groups.Count - 1
                Dim groupName As String = groups(i).FullName
                Dim groupId As String = groups(i).ID
                ' The token travels both in the query string and as a bearer header. If the
                ' request fails, the empty body goes to GetInstanceFromJson, and any error raised
                ' from that propagates out of this method.
                Dim msgs As YammerMessages = SerializedJson(Of YammerMessages).GetInstanceFromJson(Make_Get_Request("https://www.yammer.com/api/v1/messages/in_group/" & groupId & ".json?access_token=" & accessToken, accessToken))
                Dim Lnk As String = String.Empty
                Dim Msg As String = String.Empty
                Dim Lnk2 As String = String.Empty
                For Each message As YammerMessage In msgs.Messages
                    ' Resets both Lnk and Lnk2 to empty before each message, so one message's
                    ' attachment link is not carried into the next row.
                    Lnk2 = InlineAssignHelper(Lnk, String.Empty)
                    If message.Attachments.Count > 0 Then
                        ' Only the first attachment's web URL is kept.
                        Lnk = message.Attachments(0).WebUrl
                    End If
                    Dim Mlist As String() = Nothing
                    If Not message.MessageContent.PlainText.ToLower.Contains("http") Then
                        Msg = message.MessageContent.PlainText
                    Else
                        Mlist = message.MessageContent.PlainText.Split(New String() {"http"}, StringSplitOptions.None)
                        If Mlist.Length > 0 Then Msg = Mlist(0)
                        If Mlist.Length > 1 Then Lnk2 = Mlist(1)

                        If Lnk2 <> String.Empty AndAlso Not Lnk2.ToLower.Contains("http") Then
                            Lnk2 = "http" & Lnk2
                        End If
                    End If

                    data.Rows.Add(message.ID, groupId, groupName, message.CreatedAt, Msg, message.MessageType, message.Url, Lnk, message.RepliedToID)
                Next
            Next
        Catch ex As Exception
            ' As in GetGroupMessages, errors propagate from here, so a failure in any group
            ' returns no table and reaches the retry in OpenData.
            Throw ex
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Variant with untyped columns, which default to String, that also records the raw text and
    ''' the attachment count. Errors are only written to the console, so a failure returns whatever
    ''' rows were added so far.
    ''' </summary>
    Private Shared Function GetAllGroupsMessages1(accessToken As String) As DataTable
        Dim data As New DataTable()
        Try
            Dim groups As List(Of YammerGroup) = GetPagedData(Of YammerGroup)("https://www.yammer.com/api/v1/groups.json", accessToken)
            data.Columns.Add("GroupID")
            data.Columns.Add("GroupName")
            data.Columns.Add("DateTime")
            data.Columns.Add("Text")
            data.Columns.Add("TextField2")
            data.Columns.Add("Type")
            data.Columns.Add("Url")
            data.Columns.Add("Attachment1")
            data.Columns.Add("TotalAttachment")
            data.Columns.Add("RepliedToID")

            For i As Integer = 0 To groups.Count - 1
                Dim groupName As String = groups(i).FullName
                Dim groupId As String = groups(i).ID
                Dim msgs As YammerMessages = SerializedJson(Of YammerMessages).GetInstanceFromJson(Make_Get_Request("https://www.yammer.com/api/v1/messages/in_group/" & groupId & ".json?access_token=" & accessToken, accessToken))
                Dim Lnk As String = String.Empty
                Dim MsgF As String = String.Empty
                For Each message As YammerMessage In msgs.Messages
                    ' Clears Lnk and MsgF together before each message.
                    MsgF = InlineAssignHelper(Lnk, String.Empty)
                    If message.Attachments.Count > 0 Then
                        Lnk = message.Attachments(0).WebUrl
                    End If
                    ' When the text contains "http", MsgF takes the part before the first
                    ' case-sensitive "http" and gets "http" prefixed unless it already contains
                    ' it; otherwise MsgF stays empty.
                    If message.MessageContent.PlainText.ToLower.Contains("http") Then
                        Dim Msg As String() = message.MessageContent.PlainText.Split(New String() {"http"}, StringSplitOptions.None)
                        If Msg.Length > 0 Then
                            MsgF = Msg(0)
                        End If
                        If MsgF <> String.Empty AndAlso Not MsgF.ToLower.Contains("http") Then
                            MsgF = "http" & MsgF
                        End If
                    End If

                    data.Rows.Add(groupId, groupName, message.CreatedAt, message.MessageContent.PlainText, MsgF, message.MessageType, message.Url, Lnk, message.Attachments.Count, message.RepliedToID)
                Next
            Next
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Assigns value to target through ByRef and returns it, so one statement can reset two
    ''' variables.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Minimal variant with one untyped row per message holding group ID, time, text, type and URL.
    ''' Errors go to the console and the partial table is returned.
    ''' </summary>
    Private Shared Function GetAllGroupsMessages2(accessToken As String) As DataTable
        Dim data As New DataTable()

        Try
            Dim groups As List(Of YammerGroup) = GetPagedData(Of YammerGroup)("https://www.yammer.com/api/v1/groups.json", accessToken)
            data.Columns.Add("GroupID")
            data.Columns.Add("DateTime")
            data.Columns.Add("Text")
            data.Columns.Add("Type")
            data.Columns.Add("Url")

            For i As Integer = 0 To groups.Count - 1
                Dim groupId As String = groups(i).ID
                Dim msgs As YammerMessages = SerializedJson(Of YammerMessages).GetInstanceFromJson(Make_Get_Request("https://www.yammer.com/api/v1/messages/in_group/" & groupId & ".json?access_token=" & accessToken, accessToken))
                For Each message As YammerMessage In msgs.Messages
                    data.Rows.Add(groupId, message.CreatedAt, message.MessageContent.PlainText, message.MessageType, message.Url)
                Next
            Next
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Reads a single page of the general message feed, with no group filter and no paging. Errors
    ''' go to the console and the partial table is returned.
    ''' </summary>
    Private Shared Function GetAllMessages(accessToken As String) As DataTable
        Dim data As New DataTable()

        Try
            Dim messagesUrl As String = "https://www.yammer.com/api/v1/messages"
            data.Columns.Add("DateTime")
            data.Columns.Add("Text")
            data.Columns.Add("Type")
            data.Columns.Add("Url")
            Dim msgs As YammerMessages = SerializedJson(Of YammerMessages).GetInstanceFromJson(Make_Get_Request(messagesUrl & ".json", accessToken))
            For Each message As YammerMessage In msgs.Messages
                data.Rows.Add(message.CreatedAt, message.MessageContent.PlainText, message.MessageType, message.Url)
            Next
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Same row logic as GetAllGroupsMessages for one group, without the group columns. Errors are
    ''' written to the console and rethrown.
    ''' </summary>
    Private Shared Function GetGroupMessages(accessToken As String, GroupID As String) As DataTable
        Dim data As New DataTable()
        Try
            data.Columns.Add("MsgID", System.Type.GetType("System.Double"))
            data.Columns.Add("DateTime", System.Type.GetType("System.DateTime"))
            data.Columns.Add("Text", System.Type.GetType("System.String"))
            data.Columns.Add("Type", System.Type.GetType("System.String"))
            data.Columns.Add("Url", System.Type.GetType("System.String"))
            data.Columns.Add("Attachment", System.Type.GetType("System.String"))
            data.Columns.Add("RepliedToID", System.Type.GetType("System.Double"))

            ' Unlike the all-groups path, GroupID comes straight from the Group setting and is
            ' inserted into the URL exactly as given.
            Dim msgs As YammerMessages = SerializedJson(Of YammerMessages).GetInstanceFromJson(Make_Get_Request("https://www.yammer.com/api/v1/messages/in_group/" & GroupID & ".json?access_token=" & accessToken, accessToken))
            Dim Lnk As String = String.Empty
            Dim Msg As String = String.Empty
            Dim Lnk2 As String = String.Empty
            For Each message As YammerMessage In msgs.Messages
                Lnk2 = String.Empty
                ' Both links are cleared for every message, so an attachment URL never carries
                ' over to a message that has none.
                Lnk = String.Empty
                If message.Attachments.Count > 0 Then
                    Lnk = message.Attachments(0).WebUrl
                End If
                Dim sss As String() = Nothing
                ' As in GetAllGroupsMessages, only the text before the first lowercase "http" goes
                ' into the Text column.
                If Not message.MessageContent.PlainText.ToLower.Contains("http") Then
                    Msg = message.MessageContent.PlainText
                Else
                    sss = message.MessageContent.PlainText.Split(New String() {"http"}, StringSplitOptions.None)
                    If sss.Length > 0 Then Msg = sss(0)
                    If sss.Length > 1 Then Lnk2 = sss(1)

                    If Lnk2 <> String.Empty AndAlso Not Lnk2.ToLower.Contains("http") Then
                        Lnk2 = "http" & Lnk2
                    End If
                End If
                data.Rows.Add(message.ID,
                              message.CreatedAt,
                              Msg,
                              message.MessageType,
                              message.Url,
                              Lnk,
                              message.RepliedToID)
            Next
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
            Throw
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Requests page=1, 2, and so on until a page body is exactly "[]", appending each page's
    ''' deserialized items. Any exception from a request, a parse or an append ends the loop, and
    ''' the items gathered so far are returned.
    ''' </summary>
    Private Shared Function GetPagedData(Of T)(Url As String, accessToken As String) As List(Of T)
        Dim returnList As New List(Of T)()
        Try
            Dim pageNum As Integer = 0
            Dim content As String = "start"
            ' Example: ".../groups.json" gets "?page=1", while a URL that already holds "?a=b"
            ' gets "&page=1".
            Dim sep As String = If(Url.IndexOf("?") > -1, "&", "?")
            While content <> "[]"
                ' Waits one second before every page, including the final empty one, so three
                ' pages of groups take at least four seconds.
                Thread.Sleep(1000)
                pageNum += 1
                content = Make_Get_Request(Url & sep & "page=" & pageNum.ToString(), accessToken)
                Dim temp As List(Of T) = JsonConvert.DeserializeObject(Of List(Of T))(content)
                returnList.AddRange(temp)
            End While
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try
        Return returnList
    End Function

    ''' <summary>
    ''' Extracts the content attribute of the authenticity_token meta tag from raw HTML. It returns
    ''' an empty string when the tag is absent or the parsing throws.
    ''' </summary>
    Private Shared Function GetAuth_Token(rawHtml As String) As String
        Dim auth_Token As String = String.Empty
        Try
            Dim sStart As Integer = rawHtml.IndexOf("<meta name=""authenticity_token"" id=""authenticity_token""")
            If sStart > -1 Then
                ' The slice runs from the start of the tag up to its closing "/>"; if no "/>"
                ' follows, the negative length makes Substring throw and the catch returns an
                ' empty string.
                Dim sEnd As Integer = rawHtml.IndexOf("/>", sStart + 1)
                Dim Meta_Content As String = rawHtml.Substring(sStart, sEnd - sStart)
                Dim iContent_Index As Integer = Meta_Content.IndexOf("content=")
                Dim lastSlash As Integer = Meta_Content.LastIndexOf("""")
                ' The 9 skips the text content= (eight characters) plus its opening quote, and the
                ' value ends at the last double quote before "/>". For example, content="abc"
                ' yields a three-character substring starting at the a.
                auth_Token = Meta_Content.Substring(iContent_Index + 9, lastSlash - iContent_Index - 9)
            End If
        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try

        Return auth_Token
    End Function

    ''' <summary>
    ''' Rebuilds the shared cookie container from the Set-Cookie header of this thread's last
    ''' response, adding the yamtrak_id and _workfeed_session_id values. An empty header resets the
    ''' container to an empty one.
    ''' </summary>
    Private Shared Sub CookiesSettings()
        Try
            ' Reads the Set-Cookie header of the request that finished last on this thread, since
            ' objHttpWebResponse is kept per thread. If no response exists yet, the NullReferenceException
            ' is caught and the container is left as it was.
            Dim Cookie_Header As String = objHttpWebResponse.Headers.Item("Set-Cookie")
            If String.IsNullOrEmpty(Cookie_Header) Then
                objCookieContainer = New CookieContainer()
            Else
                ' Example: for "a=1; path=/; HttpOnly, b=2; path=/", iStart is 1. The first slice
                ' runs to just before the comma after HttpOnly and is cut at its first ";" to give
                ' "1", and the first "=" after iEnd yields "2".
                Dim iStart As Integer = Cookie_Header.IndexOf("=") 'index of substring "="
                Dim iEnd As Integer = Cookie_Header.IndexOf("HttpOnly,") 'index of substring HttpOnly.
                ' When the slice up to "HttpOnly," still contains one of the two cookie names, the
                ' end marker moves to "secure," instead.
                If Cookie_Header.Substring(iStart + 1, iEnd + 8 - iStart - 1).IndexOf("yamtrak_id") > -1 OrElse Cookie_Header.Substring(iStart + 1, iEnd + 8 - iStart - 1).IndexOf("_workfeed_session_id") > -1 Then
                    iEnd = Cookie_Header.IndexOf("secure,")
                End If

                Dim Cookie_Sub As String = Cookie_Header.Substring(iStart + 1, iEnd + 8 - iStart - 1)
                Cookie_Sub = Cookie_Sub.Remove(Cookie_Sub.IndexOf(";"))

                iStart = Cookie_Header.IndexOf("=", iEnd)
                Dim Cookie_Sub_Session As String = Cookie_Header.Substring(iStart + 1)
                Cookie_Sub_Session = Cookie_Sub_Session.Remove(Cookie_Sub_Session.IndexOf(";"))

                ' The order of the two values depends on whether the header starts with yamtrak:
                ' if it does, the first value is the tracking cookie, otherwise the first value is
                ' the session.
                If Cookie_Header.StartsWith("yamtrak") Then
                    yammer_Track_Cookie = Cookie_Sub
                    str_Cookie_Session = Cookie_Sub_Session
                Else
                    str_Cookie_Session = Cookie_Sub
                    yammer_Track_Cookie = Cookie_Sub_Session
                End If

                objCookieContainer = New CookieContainer()
                objCookieContainer.Add(New Net.Cookie("yamtrak_id", yammer_Track_Cookie, "/", "www.yammer.com"))
                objCookieContainer.Add(New Net.Cookie("_workfeed_session_id", str_Cookie_Session, "/", "www.yammer.com"))
            End If

        Catch ex As Exception
            Console.WriteLine("Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' POSTs postBody with the shared cookies and an optional bearer token. It returns the response
    ''' body, or an empty string after writing any error to the console.
    ''' </summary>
    Private Shared Function Make_Post_Request(postBody As String, url As String, Optional authHeader As String = Nothing, Optional contentType As String = Nothing) As String
        Dim returnContent As String = String.Empty
        Try
            ' Runs before the new request is created, so it parses the Set-Cookie header of the
            ' previous response on this thread, not the response to this request.
            CookiesSettings()
            objHttpWebRequest = HttpWebRequest.CreateHttp(url)
            objHttpWebRequest.Method = "POST"
            objHttpWebRequest.CookieContainer = objCookieContainer
            If Not String.IsNullOrEmpty(authHeader) Then
                objHttpWebRequest.Headers.Add("Authorization", $"Bearer {authHeader}")
            End If
            objHttpWebRequest.PreAuthenticate = True
            Dim bodyBytes = Encoding.UTF8.GetBytes(postBody)
            If String.IsNullOrEmpty(contentType) Then
                objHttpWebRequest.ContentType = "application/x-www-form-urlencoded"
            Else
                objHttpWebRequest.ContentType = contentType
            End If

            ' ContentLength counts UTF-8 bytes, not characters; for example, "é" is one character
            ' but two bytes.
            objHttpWebRequest.ContentLength = bodyBytes.Length
            Dim oStream = objHttpWebRequest.GetRequestStream()
            oStream.Write(bodyBytes, 0, bodyBytes.Length)
            oStream.Close()

            ' Stored in the thread-static field so the next CookiesSettings call on this thread
            ' can read its headers.
            objHttpWebResponse = objHttpWebRequest.GetResponse()

            oStream = objHttpWebResponse.GetResponseStream()
            Dim oStreamReader As New StreamReader(oStream)
            returnContent = oStreamReader.ReadToEnd()
            oStreamReader.Close()
            oStream.Close()
        Catch ex As Exception
            Console.WriteLine($"Error:{ex.Message}")
        End Try

        Return returnContent
    End Function

    ''' <summary>
    ''' GETs Url and returns the body as text, or an empty string after writing any error to the
    ''' console, so callers see a failure only as an empty result. Cookies are attached only when
    ''' AddCookies is True, and no caller in this class passes that.
    ''' </summary>
    Private Shared Function Make_Get_Request(Url As String, Optional authHeader As String = Nothing, Optional AddCookies As Boolean = False) As String
        Dim returnContent As String = String.Empty
        Try
            objHttpWebRequest = HttpWebRequest.CreateHttp(Url)
            objHttpWebRequest.Method = "GET"
            If AddCookies Then
                CookiesSettings()
                objHttpWebRequest.CookieContainer = objCookieContainer
            End If
            If Not String.IsNullOrEmpty(authHeader) Then
                objHttpWebRequest.Headers.Add("Authorization", $"Bearer {authHeader}")
                objHttpWebRequest.AuthenticationLevel = Net.Security.AuthenticationLevel.MutualAuthRequested
            End If
            ' GetResponse throws for HTTP error statuses, which lands in the catch and yields the
            ' empty string.
            objHttpWebResponse = objHttpWebRequest.GetResponse()

            Dim oStream As Stream = objHttpWebResponse.GetResponseStream()
            Dim oStreamReader As New StreamReader(oStream)
            returnContent = oStreamReader.ReadToEnd()
            oStreamReader.Close()
        Catch ex As Exception
            Console.WriteLine($"Error:{ex.Message}")
        End Try

        Return returnContent
    End Function

#Region "Properties"

    ''' <summary>
    ''' Generated on first read and fixed from then on, unless it is replaced by this setter or by
    ''' TagString.
    ''' </summary>
    Public Property GUID() As String
        Get
            If Me._GUID Is Nothing Then
                Me._GUID = System.Guid.NewGuid.ToString()
            End If
            Return Me._GUID
        End Get
        Set(ByVal Value As String)
            Me._GUID = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most setters in this class, this one does not flag a reload.
    ''' </summary>
    Public Property QueryName() As String
        Get
            Return _QueryName
        End Get
        Set(ByVal Value As String)
            _QueryName = Value

        End Set
    End Property

    ''' <summary>
    ''' Does not flag a reload either; the new name only affects later cache and filter calls.
    ''' </summary>
    Public Property PresentationFilename() As String
        Get
            Return _PresentationFilename
        End Get
        Set(ByVal Value As String)
            _PresentationFilename = Value
        End Set
    End Property

    Public Property RefreshContinuously() As Boolean
        Get
            Return _ContinuousRefresh
        End Get
        Set(ByVal Value As Boolean)
            _ContinuousRefresh = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property RefreshRate() As Double
        Get
            Return _RefreshRate
        End Get
        Set(ByVal Value As Double)
            _RefreshRate = Value

            _NeedsRefresh = True
        End Set
    End Property

    ''' <summary>
    ''' Switching it on disposes any earlier timer and starts a new one at _RefreshRate seconds, so
    ''' 60 gives 60000 ms. The interval is read only here, so a later RefreshRate change reaches the
    ''' timer only when AutoRefresh is set to True again. Switching it off stops the timer without
    ''' disposing it.
    ''' </summary>
    Public Property AutoRefresh() As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            _AutoRefresh = Value

            If _AutoRefresh = True Then

                If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
                _tmrRefresh = New System.Timers.Timer
                _tmrRefresh.Interval = _RefreshRate * 1000
                _tmrRefresh.Start()
            Else
                If _tmrRefresh IsNot Nothing Then
                    _tmrRefresh.Stop()
                End If
            End If

        End Set
    End Property

    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal Value As String)
            _Server = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property AccessToken() As String
        Get
            Return _AccessToken
        End Get
        Set(ByVal Value As String)
            _AccessToken = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal Value As String)
            _Group = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property ServerSideFirstRows() As Double
        Get
            Return _ServerSideFirstRows
        End Get
        Set(ByVal Value As Double)
            _ServerSideFirstRows = Value

            _NeedsRefresh = True
        End Set
    End Property
    Public Property AddRowNumbers() As Boolean
        Get
            Return _AddRowNumbers
        End Get
        Set(ByVal Value As Boolean)
            _AddRowNumbers = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetween() As Boolean
        Get
            Return _DoNotRefreshBetween
        End Get
        Set(ByVal Value As Boolean)
            _DoNotRefreshBetween = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenBegin() As Double
        Get
            Return _DoNotRefreshBetweenBegin
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenBegin = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property DoNotRefreshBetweenEnd() As Double
        Get
            Return _DoNotRefreshBetweenEnd
        End Get
        Set(ByVal Value As Double)
            _DoNotRefreshBetweenEnd = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveHTML() As Boolean
        Get
            Return _RemoveHTML
        End Get
        Set(ByVal Value As Boolean)
            _RemoveHTML = Value

            _NeedsRefresh = True
        End Set
    End Property

    Public Property RemoveLineFeeds() As Boolean
        Get
            Return _RemoveLineFeeds
        End Get
        Set(ByVal Value As Boolean)
            _RemoveLineFeeds = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortData() As Boolean
        Get
            Return _SortData
        End Get
        Set(ByVal Value As Boolean)
            _SortData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn1() As String
        Get
            Return _SortColumn1
        End Get
        Set(ByVal Value As String)
            _SortColumn1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn2() As String
        Get
            Return _SortColumn2
        End Get
        Set(ByVal Value As String)
            _SortColumn2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortColumn3() As String
        Get
            Return _SortColumn3
        End Get
        Set(ByVal Value As String)
            _SortColumn3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD1() As String
        Get
            Return _SortAD1
        End Get
        Set(ByVal Value As String)
            _SortAD1 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD2() As String
        Get
            Return _SortAD2
        End Get
        Set(ByVal Value As String)
            _SortAD2 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SortAD3() As String
        Get
            Return _SortAD3
        End Get
        Set(ByVal Value As String)
            _SortAD3 = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialRowSelection() As Boolean
        Get
            Return _SpecialRowSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialRowSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionStartPosition() As Double
        Get
            Return _RowSelectionStartPosition
        End Get
        Set(ByVal Value As Double)
            _RowSelectionStartPosition = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property RowSelectionNumberOfRows() As Double
        Get
            Return _RowSelectionNumberOfRows
        End Get
        Set(ByVal Value As Double)
            _RowSelectionNumberOfRows = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property SpecialColumnSelection() As Boolean
        Get
            Return _SpecialColumnSelection
        End Get
        Set(ByVal Value As Boolean)
            _SpecialColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnSelection() As String
        Get
            Return _ColumnSelection
        End Get
        Set(ByVal Value As String)
            _ColumnSelection = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property ColumnsRightToLeft() As Boolean
        Get
            Return _ColumnsRightToLeft
        End Get
        Set(ByVal Value As Boolean)
            _ColumnsRightToLeft = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterData() As Boolean
        Get
            Return _FilterData
        End Get
        Set(ByVal Value As Boolean)
            _FilterData = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal Value As String)
            _FilterString = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property QueryTimeOut() As Integer
        Get
            ' The 0-to-30 substitution is written back to the field, so later reads and the
            ' TagString getter also see 30.
            If _QueryTimeout = 0 Then _QueryTimeout = 30

            Return _QueryTimeout
        End Get
        Set(ByVal Value As Integer)
            _QueryTimeout = Value
            _NeedsRefresh = True
        End Set
    End Property

    Public Property Randomize() As Boolean
        Get
            Return _Randomize
        End Get
        Set(ByVal Value As Boolean)
            _Randomize = Value
            _NeedsRefresh = True
        End Set
    End Property

#End Region

#Region "Public functions"

    Public Function ConnectionString() As String
        ' Includes the plain password; ConnectionStringForLogging is the variant used for log
        ' messages.
        Return "user=" & Username & ";Password=" & Password & ";;group=" & _Group & ";"
    End Function

    Public Function ConnectionStringForLogging() As String
        ' Masks the password so the string can go to the log file and the LogDebug event.
        Return "user=" & Username & ";Password=;Password=###REMOVED###;;group=" & _Group & ";"
    End Function

    Public Function Level1Completed() As Boolean
        ' Only the access token decides whether level 1 is complete; the user name and password
        ' are not checked.
        If Me.AccessToken.Length > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Lists distinct group names for the current token. Exceptions, including the
    ''' NullReferenceException when GetGroups returns Nothing, are rewrapped with only their
    ''' message, so callers lose the original type and stack.
    ''' </summary>
    Public Function DataObjects() As List(Of String)

        Try

            Dim lstDataObjects As List(Of String) = New List(Of String)

            Dim groups = GetGroups(_AccessToken)

            For Each dastuff In groups
                If Not lstDataObjects.Contains(dastuff.Name) Then
                    lstDataObjects.Add(dastuff.Name)
                End If
            Next

            Return lstDataObjects
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct TABLE_NAME values from the connection's TABLES schema whose TABLE_TYPE
    ''' equals type, in schema order.
    ''' </summary>
    Private Function GetTablesName(ByVal conn As System.Data.CData.Exchange.ExchangeConnection, ByVal type As String) As List(Of String)

        Dim result As New List(Of String)

        Dim dt As DataTable = conn.GetSchema("TABLES", Nothing)
        Dim rows() As DataRow = dt.Select("TABLE_TYPE='" & type & "'")
        Dim index As Integer = dt.Columns.IndexOf("TABLE_NAME")
        Dim tables(rows.Length - 1) As String
        For i As Integer = 0 To rows.Length - 1
            tables(i) = DirectCast(rows(i).ItemArray(index), String)

            If Not result.Contains(tables(i)) Then result.Add(tables(i))
        Next

        Return result

    End Function


    ''' <summary>
    ''' Opens data when none is loaded, then returns the column names sorted alphabetically, or an
    ''' empty list if there is still no table. The names reflect OpenDataWork's post-processing,
    ''' such as column selection and added row numbers.
    ''' </summary>
    Public Function Columns() As List(Of String)

        Try

            Dim lstColumns As New List(Of String)
            If _Data Is Nothing Then Me.OpenData()

            If _Data IsNot Nothing Then
                'Data is open

                For Each column As DataColumn In _Data.Columns
                    lstColumns.Add(column.ColumnName)

                Next

                lstColumns.Sort()

            End If

            Return lstColumns
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the current table, loading it from the cache or the server as needed, under
    ''' _SyncRoot so the timer handler cannot fetch at the same time. If OpenData throws, the
    ''' exception leaves this method and the lock is released.
    ''' </summary>
    Public Function GetData() As DataTable
        SyncLock _SyncRoot

        ' The cache is consulted only when no table is loaded, caching is on and continuous
        ' refresh is on. A hit clears _NeedsRefresh, so no server request follows even if a setter
        ' flagged one earlier.
        If _Data Is Nothing And _UseDataCaching = True And _ContinuousRefresh = True Then
            'Get data from the cache if it is set and no dataset is loaded.
            Dim cDataCache As New Cache
            Dim udtData As DataTable = cDataCache.ReadCache(Me.GUID, _PresentationFilename, Me._QueryID, _ContinuousRefresh, _RefreshRate)
            If udtData IsNot Nothing Then
                _Data = udtData
                _NeedsRefresh = False
            End If
        End If

        If _Data Is Nothing Or _NeedsRefresh = True Then
            OpenData()

            ' Rows are shuffled after every OpenData call made here when Randomize is on, whether
            ' or not OpenData replaced the table, and RandomizeRows then raises NewData.
            If _Randomize = True Then
                RandomizeRows()
            End If

        End If

        Return _Data
        End SyncLock
    End Function

    Public Sub Refresh(ByVal Forced As Boolean)

        ' The flag is not cleared here, so a change flagged earlier by a property setter still
        ' causes a reload even when the call is not forced and the interval has not passed.
        If Forced = True Then
            _NeedsRefresh = True
        Else
            'Check if connection needs a refresh based on if we are continious refreshing and the timing
            If _ContinuousRefresh = True Then
                ' Both sides use UTC. Example: with _LastRefresh at 12:00:00 and RefreshRate 60, a
                ' call at 12:01:30 sets the flag, while a call at 12:00:45 leaves it as it was.
                If _LastRefresh.AddSeconds(_RefreshRate) < Now.ToUniversalTime() Then
                    'Forcing a refresh
                    _NeedsRefresh = True
                End If
            End If
        End If

        GetData()

    End Sub

    ''' <summary>
    ''' Replaces _Data with the table returned by RandomizeDataTable and raises NewData. Failures
    ''' are logged to the file and not rethrown, so the old table stays in place.
    ''' </summary>
    Public Sub RandomizeRows()
        Try
            If _Randomize = True AndAlso Not _Data Is Nothing Then
                _Data = RandomizeDataTable(_Data)

                RaiseEvent NewData(_Data)
            End If
        Catch ex As Exception
            LogMessageToFile("Randomize rows failed: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches and post-processes fresh rows, keeping the old table when DataTableModified reports
    ''' no change, and records the time of each completed fetch.
    ''' </summary>
    Public Sub OpenData()

        RaiseEvent LogDebug("OpenData " & Me.ConnectionStringForLogging)

        Dim retryCount As Integer = 1

        Do While (retryCount <= ccRetries)
            Try
                ' The window applies only once data exists, so the first load always runs. It uses
                ' local time, while _LastRefresh is kept in UTC.
                If _DoNotRefreshBetween = True And Not _Data Is Nothing Then

                    Dim dbCurrentTime As Double = Now.Hour * 60 + Now.Minute
                    Dim dbDoNotRefreshFrom As Double = DoNotRefreshBetweenBegin
                    Dim dbDoNotRefreshTill As Double = DoNotRefreshBetweenEnd
                    ' A window that crosses midnight is unrolled onto a 48-hour scale. Example:
                    ' 22:00 to 06:00 is 1320 to 360, so the end becomes 1800, and at 02:00 the
                    ' current value 120 becomes 1560, which falls inside the window and skips the
                    ' fetch.
                    If dbDoNotRefreshTill < dbDoNotRefreshFrom Then
                        dbDoNotRefreshTill += 24 * 60
                        If dbCurrentTime < dbDoNotRefreshFrom Then dbCurrentTime += 24 * 60
                    End If

                    If dbDoNotRefreshFrom <= dbCurrentTime And dbCurrentTime <= dbDoNotRefreshTill Then
                        'Do not refresh.
                        LogMessageToFile("Not refreshing the data because of refresh sleep setting. ")
                        ' Returning here leaves _NeedsRefresh and _LastRefresh unchanged, so the
                        ' next GetData tries again.
                        Return
                    End If
                End If

                LogMessageToFile("OpenData " & _Username & " " & _Group)

                ' The old table is kept only for comparison. When nothing changed, _Data is not
                ' replaced, the cache is not rewritten and NewData is not raised.
                Dim udtOldData As DataTable = _Data
                Dim udtData As DataTable = OpenDataWork(Me.Username, Me.Password, Me.Group)

                If DataTableModified(udtOldData, udtData) = True Then
                    'Store the data

                    LogMessageToFile("OpenData " & Me.ConnectionStringForLogging() & " New data detected.")

                    _NewData = True

                    _Data = udtData
                    If _UseDataCaching = True Then
                        'Write to cache
                        Dim cDataCache As New Cache
                        cDataCache.WriteCache(Me.GUID, _PresentationFilename, Me._QueryID, _ContinuousRefresh, _RefreshRate, _Data)

                    End If

                    ' With Randomize on, NewData is left to RandomizeRows, which GetData and the
                    ' timer handler call after this method.
                    If _Randomize = False Then
                        'New data must be communicated if in continuous refresh

                        RaiseEvent NewData(_Data)

                    End If


                Else
                    'Data was not modified. 

                    LogMessageToFile("OpenData " & Me.ConnectionStringForLogging() & " no updates found.")

                End If

                ' Cleared after any completed fetch, changed or not, so the staleness check in
                ' Refresh counts from this moment.
                _NeedsRefresh = False
                _LastRefresh = Now.ToUniversalTime()

            Catch exT As Threading.ThreadAbortException
                'Do nothing
            Catch ex As Exception
                ' With ccRetries at 1 this rethrows on the first failure; with larger values,
                ' earlier failures sleep 25 ms and retry.
                If retryCount = ccRetries Then
                    Throw ex
                End If
                System.Threading.Thread.Sleep(25)
            End Try

            retryCount += 1
        Loop

    End Sub

    ''' <summary>
    ''' An empty or Nothing group fetches every group's messages, and any other value fetches only
    ''' that group's. The table then passes through the enabled steps in a fixed order, each
    ''' returning a replacement DataSet: text replacements, filter, sort, row range, column
    ''' selection, row numbers, HTML removal and line-feed removal.
    ''' </summary>
    Private Function OpenDataWork(ByVal Username As String, ByVal Password As String, ByVal group As String) As DataTable

        Try
            Dim udsData As New DataSet
            Dim udtNewData As DataTable

            ' If(group, "") treats Nothing the same as an empty string.
            If If(group, "") = "" Then
                ' Get group messages for all groups 
                udtNewData = GetAllGroupsMessages(_AccessToken)
            Else
                ' Get group messages for a specific group
                udtNewData = GetGroupMessages(_AccessToken, group)
            End If

            udsData.Tables.Add(udtNewData)

            If udsData.Tables.Count > 0 Then

                udsData = TextReplacements(udsData)

                If _FilterData Then
                    udsData = FilterDataTable(Me._PresentationFilename, udsData, _FilterString, _Variables)
                End If

                If _SortData Then
                    udsData = SortDataLocal(udsData, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3)
                End If

                ' Row selection runs after sorting, so the start position and count pick from the
                ' sorted order, and row numbers are added only after filtering and both
                ' selections.
                If _SpecialRowSelection = True Then
                    udsData = FilterSpecialRowSelection(udsData, _RowSelectionStartPosition, _RowSelectionNumberOfRows)
                End If

                If _SpecialColumnSelection = True Then
                    udsData = FilterSpecialColumnSelection(udsData, _ColumnSelection)
                End If

                If _AddRowNumbers = True Then
                    udsData = AddRowNumber(udsData)
                End If

                If _RemoveHTML = True Then
                    udsData = RemoveHTMLTags(udsData)
                End If

                If _RemoveLineFeeds = True Then
                    udsData = RemoveLineFeedTags(udsData)
                End If

                ' Commits the edits made by the steps, so the returned rows carry no pending row
                ' states into DataTableModified or the cache.
                udsData.AcceptChanges()

                Return udsData.Tables(0)

            Else
                Return Nothing
            End If

        Catch exT As Threading.ThreadAbortException
            'Do nothing
        Catch ex As Exception
            ' Rewraps the error with only its message before it reaches OpenData's retry handling.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs OpenData under the same lock as GetData. Rows are shuffled only when OpenData actually
    ''' replaced the table, which is detected by reference comparison with the previous table.
    ''' </summary>
    Private Sub _tmrRefresh_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrRefresh.Elapsed

        Try
            SyncLock _SyncRoot
                Dim previousData As DataTable = _Data
                OpenData()
                If _Randomize AndAlso _Data IsNot previousData Then RandomizeRows()
            End SyncLock
        Catch ex As Exception
            LogMessageToFile("Timed refresh failed: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            ' The timer is restarted only while AutoRefresh is on, so Dispose, which clears that
            ' flag before disposing, stops a running handler from restarting the timer.
            If Not _tmrRefresh Is Nothing Then
                If _AutoRefresh = True Then
                    _tmrRefresh.Start()
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Stops the refresh timer for good; DataConnection.Dispose calls this when the connection goes.
    ''' </summary>
    Public Sub Dispose()
        _AutoRefresh = False
        If _tmrRefresh IsNot Nothing Then _tmrRefresh.Dispose()
    End Sub

    ''' <summary>
    ''' Acknowledges a change reported by HasNewData; only the next OpenData that finds modified
    ''' data sets the flag again.
    ''' </summary>
    Public Sub ResetNewData()
        _NewData = False
    End Sub

    Public Function HasNewData() As Boolean
        Return _NewData
    End Function

#End Region

End Class
End Namespace
