' Wraps one PowerPoint slide, or the whole presentation when the index is 0, and keeps the
' add-in's settings in tags whose names start with "PRESENTATIONPOINT DATAPOINT ". Boolean flags
' are stored as the text of CInt(value), so True becomes "-1" and False becomes "0", and a missing
' flag tag reads as False. The list of slide data connections is rebuilt from tags on every read
' and replaced as a whole on write. The scrolling members build on that list:
' MasterScrollingConnection picks a connection, IsDataScrolling checks whether any shape uses a
' scrolling connection, and MasterShape finds the bound shape with the lowest row number through
' CheckShapeForMasterShape.
Imports DP2010.Design
Imports DP2010.Design.Shape

Public Class Slide

    Private _Presentation As PowerPoint.Presentation
    Private _Slide As PowerPoint.Slide
    ''' <summary>
    ''' Position in Presentation.Slides. SlideDataConnections treats 0 as the presentation level,
    ''' and in that case _Slide is left Nothing.
    ''' </summary>
    Private _SlideIndex As Double
    ''' <summary>
    ''' Stores the fields and resolves the slide object. The whole body repeats for as long as
    ''' PowerPoint answers with RPC_E_SERVERCALL_RETRYLATER, the COM error a busy server returns,
    ''' and any other error is rethrown. The Tag argument is not used here.
    ''' </summary>
    Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal SlideIndex As Double, Optional ByVal Tag As String = "")
        ' True means "not done yet". It becomes False only after the body runs without an error.
        Dim Completed As Boolean = True
        While (Completed)
            Try
                _Presentation = Presentation
                _SlideIndex = SlideIndex
                If _SlideIndex <> 0 Then
                    _Slide = _Presentation.Slides(_SlideIndex)
                End If
                Completed = False
            Catch ex As Exception
                ' The retry has no delay, so the loop calls PowerPoint again at once until the
                ' call is accepted.
                If (ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER")) Then
                    'Retry
                Else
                    Throw ex
                End If
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Removes every tag with the add-in's prefix from this slide and leaves all other tags. It
    ''' works on _Slide, so it needs a non-zero slide index.
    ''' </summary>
    Public Sub Clear()
        ' Walks from the last index down, so a deletion does not shift the tags still to be
        ' visited. For example, with 3 tags, deleting tag 3 leaves tags 1 and 2 at their
        ' positions.
        For i = _Slide.Tags.Count To 1 Step -1
            Dim TagName As String = _Slide.Tags.Name(i)
            If TagName.StartsWith("PRESENTATIONPOINT DATAPOINT ") Then
                _Slide.Tags.Delete(TagName)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the value of the first tag whose name equals TagName in upper case, or Nothing if
    ''' none matches. The comparison is case-sensitive, so callers may pass any case. On
    ''' RPC_E_SERVERCALL_RETRYLATER the scan starts again from tag 1.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        Dim Completed As Boolean = True
        While (Completed)
            Try
                For i = 1 To _Presentation.Slides(_SlideIndex).Tags.Count
                    Dim TagFound As String = _Presentation.Slides(_SlideIndex).Tags.Name(i)
                    Dim TagValue As String = _Presentation.Slides(_SlideIndex).Tags.Value(i)
                    If TagFound = TagName.ToUpper Then Return TagValue
                Next
                Completed = False
            Catch ex As Exception
                If (ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER")) Then
                    'Retry
                Else
                    Throw ex
                End If
            End Try
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the same upper-case name match as ReadTag but has no retry loop, so a busy-server error
    ''' reaches the caller.
    ''' </summary>
    Private Function TagExists(ByVal TagName As String) As Boolean
        For i = 1 To _Presentation.Slides(_SlideIndex).Tags.Count
            Dim TagFound As String = _Presentation.Slides(_SlideIndex).Tags.Name(i)
            Dim TagValue As String = _Presentation.Slides(_SlideIndex).Tags.Value(i)
            If TagFound = TagName.ToUpper Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Deletes any tag with the same name before adding the new value. TagValue arrives as text, so
    ''' Booleans come in as "-1" or "0" and Doubles in their string form.
    ''' </summary>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        If TagExists(TagName) Then
            _Presentation.Slides(_SlideIndex).Tags.Delete(TagName)
        End If
        _Presentation.Slides(_SlideIndex).Tags.Add(TagName, TagValue)
    End Sub
    ''' <summary>
    ''' The getter returns False when the tag is missing. Otherwise the stored text is converted to
    ''' Boolean, so "-1" gives True and "0" gives False. The setter stores CInt(value), which is -1
    ''' for True.
    ''' </summary>
    Public Property HideWhenNoDataAll() As Boolean
        Get
            'if tag doesnt exist, yield false
            If ReadTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATAALL") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATAALL")
            End If

        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATAALL", CInt(value))
        End Set
    End Property
    ''' <summary>
    ''' Uses the same storage rule as HideWhenNoDataAll, under its own tag name.
    ''' </summary>
    Public Property HideWhenNoDataThisConnection() As Boolean
        Get
            'if tag doesnt exist, yield false
            If ReadTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATATHISCONNECTION") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATATHISCONNECTION")
            End If

        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATATHISCONNECTION", CInt(value))
        End Set
    End Property
    ''' <summary>
    ''' A missing tag makes ReadTag return Nothing, which converts to 0 for this Double property.
    ''' The setter stores the number as text.
    ''' </summary>
    Public Property HideWhenNoDataConnectionID() As Double
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATACONNECTIONID")
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT HIDEWHENNODATACONNECTIONID", value)
        End Set
    End Property
    ''' <summary>
    ''' Uses the same Boolean storage rule as HideWhenNoDataAll: a missing tag reads as False, and
    ''' True is stored as "-1".
    ''' </summary>
    Public Property ShowWhenNoDataThisConnection() As Boolean
        Get
            'if tag doesnt exist, yield false
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHOWWHENNODATATHISCONNECTION") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHOWWHENNODATATHISCONNECTION")
            End If

        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHOWWHENNODATATHISCONNECTION", CInt(value))
        End Set
    End Property
    ''' <summary>
    ''' Like HideWhenNoDataConnectionID, a missing tag reads as 0.
    ''' </summary>
    Public Property ShowWhenNoDataConnectionID() As Double
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHOWWHENNODATACONNECTIONID")
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHOWWHENNODATACONNECTIONID", value)
        End Set
    End Property
    ''' <summary>
    ''' Builds a fresh list from the tags on every read, so two reads give separate objects.
    ''' </summary>
    Public Property SlideDataConnections() As List(Of Design.SlideDataConnection)
        Get

            Dim SDClist As New List(Of Design.SlideDataConnection)
            Dim TagName As String
            Dim TagValue As String
            '#9274. In some corrupted PPT's, there may be duplicate entries in the SLIDE or PRESENTATION level TAG collection.
            'To be able for this to be handled without Error, store the data in a HASHTABLE that will robustly ignore duplicates
            'This happens on SLIDE level DataConnections, and PRESENTATION level ScrollConnections. In both cases log an error

            Dim TagCol As New Hashtable

            ' With index 0 the presentation-level tags are read, and each connection is built from
            ' the presentation with its ID set afterwards. Otherwise the slide's tags are read,
            ' and each connection is built from the slide object together with its ID.
            If _SlideIndex = 0 Then
                For i = 1 To _Presentation.Tags.Count
                    TagName = _Presentation.Tags.Name(i)
                    TagValue = _Presentation.Tags.Value(i)
                    ' When a tag name appears more than once, the first entry wins and later ones
                    ' are logged and skipped.
                    If Not TagCol.Contains(TagName) Then
                        TagCol.Add(TagName, TagValue)
                    Else
                        LogMessageToFile("Slide.SlideDataConnections: Duplicate entry found: " & TagName & ". Ignoring this entry. ")
                    End If
                Next
                ' Hashtable enumeration does not follow tag order, so the returned list has no
                ' fixed order. This matters to MasterScrollingConnection, which takes the first
                ' match.
                For Each kvp As DictionaryEntry In TagCol
                    TagName = kvp.Key
                    TagValue = kvp.Value
                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION" Then
                        ' Strips the prefix and converts the rest to the ID. For example,
                        ' "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION12" leaves "12", which
                        ' gives ID 12. If the rest is not numeric, CInt throws.
                        TagName = TagName.Remove(0, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION"))
                        Dim DataConnectionID As Double = CInt(TagName)
                        Dim sdc As New Design.SlideDataConnection(_Presentation)
                        sdc.ID = DataConnectionID
                        sdc.Tag = TagValue
                        SDClist.Add(sdc)
                    End If
                Next
            Else
                For i = 1 To _Presentation.Slides(_SlideIndex).Tags.Count
                    TagName = _Presentation.Slides(_SlideIndex).Tags.Name(i)
                    TagValue = _Presentation.Slides(_SlideIndex).Tags.Value(i)
                    ' This is the same first-wins duplicate handling as the presentation branch,
                    ' applied to the slide's own tags.
                    If Not TagCol.Contains(TagName) Then
                        TagCol.Add(TagName, TagValue)
                    Else
                        LogMessageToFile("Slide.SlideDataConnections: Duplicate entry found: " & TagName & ". Ignoring this entry. ")
                    End If
                Next
                For Each kvp As DictionaryEntry In TagCol
                    TagName = kvp.Key
                    TagValue = kvp.Value
                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION" Then
                        TagName = TagName.Remove(0, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION"))
                        Dim DataConnectionID As Double = CInt(TagName)
                        Dim sdc As New Design.SlideDataConnection(_Slide, DataConnectionID)
                        sdc.Tag = TagValue
                        SDClist.Add(sdc)
                    End If
                Next
            End If
            Return SDClist
        End Get
        Set(value As List(Of Design.SlideDataConnection))
            Dim TagName As String
            ' First deletes every existing connection tag at the level the getter reads:
            ' presentation tags for index 0, otherwise the slide's tags. It walks backwards so
            ' deletions do not shift indices not yet visited.
            If _SlideIndex = 0 Then
                'Clear the List of Slide Data Connections, and then add from the list
                For i = _Presentation.Tags.Count To 1 Step -1
                    TagName = _Presentation.Tags.Name(i)
                    Dim TagValue As String = _Presentation.Tags.Value(i)
                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION" Then
                        _Presentation.Tags.Delete(TagName)
                    End If
                Next
            Else
                'Clear the List of Slide Data Connections, and then add from the list
                For i = _Presentation.Slides(_SlideIndex).Tags.Count To 1 Step -1
                    TagName = _Presentation.Slides(_SlideIndex).Tags.Name(i)
                    Dim TagValue As String = _Presentation.Slides(_SlideIndex).Tags.Value(i)
                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION" Then
                        _Presentation.Slides(_SlideIndex).Tags.Delete(TagName)
                    End If
                Next
            End If


            ' New tags appear only through each item's own WriteTag call, so an empty list leaves
            ' no connection tags at this level.
            For Each sdc As Design.SlideDataConnection In value
                sdc.WriteTag()
            Next
        End Set
    End Property
    ''' <summary>
    ''' Prefers a scroll-enabled connection flagged as MasterScroll. Failing that, it takes the
    ''' first scroll-enabled connection, and it returns Nothing if none scrolls. Each loop reads
    ''' SlideDataConnections again, rebuilding the list from tags, and "first" follows the Hashtable
    ''' order of that list.
    ''' </summary>
    Public ReadOnly Property MasterScrollingConnection() As Design.SlideDataConnection
        Get

            For Each scc As Design.SlideDataConnection In SlideDataConnections
                If scc.ScrollEnabled = True Then
                    'first try to find the explicit MASTER scroll Connection
                    If scc.MasterScroll = True Then
                        Return scc
                    End If
                End If
            Next
            'if no MASTER is found, look for the first scrollable connection
            For Each scc As Design.SlideDataConnection In SlideDataConnections
                If scc.ScrollEnabled Then
                    Return scc
                End If
            Next

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' True when a scrolling connection exists and at least one shape on the slide, including
    ''' shapes inside a group, is bound to a scroll-enabled connection. The master connection only
    ''' acts as a gate: the matching shape may use a different scroll-enabled connection. This uses
    ''' _Slide, so it needs a non-zero slide index.
    ''' </summary>
    Public ReadOnly Property IsDataScrolling() As Boolean

        Get
            If MasterScrollingConnection Is Nothing Then

                Return False
            Else
                ' Groups are opened one level through GroupItems, and each member is tested by the
                ' single-shape overload.
                For Each sh As PowerPoint.Shape In _Slide.Shapes
                    If sh.Type = Office.MsoShapeType.msoGroup Then
                        For Each ShapeInGroup As PowerPoint.Shape In sh.GroupItems
                            If Me.IsDataScrolling(ShapeInGroup) Then Return True
                        Next

                    Else
                        If Me.IsDataScrolling(sh) Then Return True
                    End If
                Next
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' Wraps the shape to learn its type, then builds the matching typed wrapper only to read its
    ''' DataConnectionID. It returns the ScrollEnabled flag of the connection with that ID. Shapes
    ''' not enabled for the add-in, shapes of an unlisted type, and IDs with no matching connection
    ''' all give False.
    ''' </summary>
    Public ReadOnly Property IsDataScrolling(ByVal sh As PowerPoint.Shape) As Boolean
        Get
            ' -1 means no ID has been read, and it stays -1 for shape types with no case below.
            Dim ConnID As Double = -1
            Dim DP2010_Shape As New Shape(_Presentation, sh, Nothing)
            If DP2010_Shape.DataPointEnabled Then
                Select Case DP2010_Shape.ShapeType
                    Case Is = Shape.enumShapeType.Textbox
                        Dim txt As New Textbox(_Presentation, sh, Nothing)
                        ConnID = txt.DataConnectionID
                    Case Is = Shape.enumShapeType.Table
                        Dim Tbl As New Table(_Presentation, sh, Nothing)
                        ConnID = Tbl.DataConnectionID
                    Case Is = Shape.enumShapeType.Image
                        Dim Pic As New Image(_Presentation, sh)
                        ConnID = Pic.DataConnectionID
                    Case Is = Shape.enumShapeType.Chart
                        Dim Chart As New Chart(_Presentation, sh, Nothing)
                        ConnID = Chart.DataConnectionID
                    Case Is = Shape.enumShapeType.Graph
                        Dim Chart As New Graph(_Presentation, sh, Nothing)
                        ConnID = Chart.DataConnectionID
                    Case Is = Shape.enumShapeType.Object
                        Dim Obj As New [Object](_Presentation, sh)
                        ConnID = Obj.DataConnectionID
                    Case Is = Shape.enumShapeType.Meter
                        Dim Met As New Meter(_Presentation, sh)
                        ConnID = Met.DataConnectionID
                    Case Is = Shape.enumShapeType.Pointer
                        Dim myPointer As New Pointer(_Presentation, sh)
                        ConnID = myPointer.DataConnectionID
                    Case Is = Shape.enumShapeType.Audio
                        Dim myAudio As New Audio(_Presentation, sh)
                        ConnID = myAudio.DataConnectionID
                    Case Is = Shape.enumShapeType.Video
                        Dim myVideo As New Video(_Presentation, sh)
                        ConnID = myVideo.DataConnectionID
                End Select
                If ConnID <> -1 Then
                    ' SlideDataConnections is rebuilt from tags for each shape tested, so the tags
                    ' are read again for every call.
                    For Each sdc As Design.SlideDataConnection In SlideDataConnections
                        If sdc.ID = ConnID Then
                            Return sdc.ScrollEnabled
                        End If
                    Next
                End If
            End If
            'just in case nothing found
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Finds the shape bound to the master scrolling connection. A bound table, chart or graph is
    ''' taken as is; otherwise the bound row-based shape with the lowest RowNumber wins. For
    ''' example, textboxes on rows 3 and 1 bound to the master give the row 1 textbox. Returns
    ''' Nothing when there is no master connection or no bound shape.
    ''' </summary>
    Public ReadOnly Property MasterShape() As PowerPoint.Shape
        Get
            Dim MasterSDC As Design.SlideDataConnection = MasterScrollingConnection
            If MasterSDC Is Nothing Then
                Return Nothing
            Else

                'now compare all the shapes on the slide, find the one with the lowest rownumber
                Dim Candidate As PowerPoint.Shape = Nothing
                ' The start value is large enough that the first bound row-based shape, whatever
                ' its smaller row number, becomes the candidate.
                Dim LowestRowNumber As Integer = 999999999
                For Each s As PowerPoint.Shape In _Slide.Shapes
                    If s.Type = Office.MsoShapeType.msoGroup Then
                        For Each ShapeInGroup As PowerPoint.Shape In s.GroupItems
                            ' Candidate is passed in and taken back from the helper, so it changes
                            ' only when the helper finds a better shape.
                            Candidate = CheckShapeForMasterShape(ShapeInGroup, MasterSDC, LowestRowNumber, Candidate)
                        Next

                    Else
                        Candidate = CheckShapeForMasterShape(s, MasterSDC, LowestRowNumber, Candidate)
                    End If
                Next
                If Candidate IsNot Nothing Then
                    Return Candidate
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Tests one shape against the master connection and returns the best candidate so far. For
    ''' row-based types, LowestRownumber and ReturnCandidateShape are updated in the caller's
    ''' variables through ByRef when the row is strictly lower, so on equal rows the earlier shape
    ''' stays. Table, Chart and Graph return the shape at once without changing LowestRownumber, so
    ''' a later row-based shape with a row below the current minimum can still replace it.
    ''' </summary>
    Private Function CheckShapeForMasterShape(ByRef sh As PowerPoint.Shape, ByRef MasterConn As Design.SlideDataConnection, _
                                               ByRef LowestRownumber As Integer, ByRef ReturnCandidateShape As PowerPoint.Shape) As PowerPoint.Shape
        Dim s As Shape = New Shape(_Presentation, sh, Nothing)
        If s.DataPointEnabled Then
            Select Case s.ShapeType
                Case Is = Shape.enumShapeType.Textbox
                    Dim Txt As Textbox = New Textbox(_Presentation, sh, Nothing)
                    If Txt.DataConnectionID = MasterConn.ID Then
                        If Txt.RowNumber < LowestRownumber Then
                            LowestRownumber = Txt.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Table
                    Dim Table As Table = New Table(_Presentation, sh, Nothing)
                    If Table.DataConnectionID = MasterConn.ID Then
                        Return sh
                    End If
                Case Is = Shape.enumShapeType.Image
                    Dim Img As Image = New Image(_Presentation, sh, Nothing)
                    If Img.DataConnectionID = MasterConn.ID Then
                        If Img.RowNumber < LowestRownumber Then
                            LowestRownumber = Img.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Chart
                    Dim Cht As Chart = New Chart(_Presentation, sh, Nothing)
                    If Cht.DataConnectionID = MasterConn.ID Then
                        Return sh
                    End If
                Case Is = Shape.enumShapeType.Graph
                    Dim Cht As Graph = New Graph(_Presentation, sh, Nothing)
                    If Cht.DataConnectionID = MasterConn.ID Then
                        Return sh
                    End If
                Case Is = Shape.enumShapeType.Object
                    Dim O As Design.Object = New Design.Object(_Presentation, sh, Nothing)
                    If O.DataConnectionID = MasterConn.ID Then
                        If O.RowNumber < LowestRownumber Then
                            LowestRownumber = O.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Meter
                    Dim O As Meter = New Meter(_Presentation, sh, Nothing)
                    If O.DataConnectionID = MasterConn.ID Then
                        If O.RowNumber < LowestRownumber Then
                            LowestRownumber = O.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Pointer
                    Dim myPointer As Pointer = New Pointer(_Presentation, sh, Nothing)
                    If myPointer.DataConnectionID = MasterConn.ID Then
                        If myPointer.RowNumber < LowestRownumber Then
                            LowestRownumber = myPointer.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Audio
                    Dim myaudio As Audio = New Audio(_Presentation, sh, Nothing)
                    If myaudio.DataConnectionID = MasterConn.ID Then
                        If myaudio.RowNumber < LowestRownumber Then
                            LowestRownumber = myaudio.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
                Case Is = Shape.enumShapeType.Video
                    Dim myvideo As Video = New Video(_Presentation, sh, Nothing)
                    If myvideo.DataConnectionID = MasterConn.ID Then
                        If myvideo.RowNumber < LowestRownumber Then
                            LowestRownumber = myvideo.RowNumber
                            ReturnCandidateShape = sh
                        End If
                    End If
            End Select

        End If
        ' ReturnCandidateShape is the caller's own Candidate, so returning it keeps any earlier
        ' choice. The result is Nothing only if no candidate exists yet.
        If ReturnCandidateShape IsNot Nothing Then
            Return ReturnCandidateShape
        End If
        Return Nothing
    End Function
End Class
