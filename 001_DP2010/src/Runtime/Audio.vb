' Binds a PowerPoint media shape to one cell of a DataTable and swaps in a linked audio file
' whenever the cell's path changes. The constructor records the shape's slide and a zero-based
' row. Apply builds a file path from the cell, the folder and the extension, compares it with the
' path kept in a shape tag, and replaces the shape with a newly linked one when they differ. Apply
' is driven by the Alive setter, by an optional timer that acts only for the current or next
' visible slide, and by ScrollNext, which steps a row offset through the table.
Option Explicit On

Imports System.Data
Imports System.Threading
Imports Microsoft.Office
Imports Microsoft.Office.Interop.PowerPoint

Namespace Runtime
Public Class Audio
    ''' <summary>
    ''' WithEvents lets the Handles clause on _tmr_Elapsed follow whichever timer is currently
    ''' assigned, including ones recreated by AutoRefresh.
    ''' </summary>
    Private WithEvents _tmr As System.Timers.Timer
    Private _Shape As Shape
    Private _Alive As Boolean
    ''' <summary>
    ''' Index of the slide holding the shape, compared against slide show positions.
    ''' </summary>
    Private _SlideNumber As Double
    Private _Designing As Boolean
    Private _ActivePresentationFilename As String

    Private _SlideProperties As Slide
    Private _DataConnectionID As Double
    Private _Column As String
    Private _RowNumber As Double
    Private _AudioColumnContains As Design.Audio.enumAudioColumnContains
    Private _AudioColumnContainsFolder As String
    Private _AudioColumnContainsExtension As String
    Private _DataTable As DataTable
    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted by ScrollNextWorker since the last step, 1000 per call.
    ''' </summary>
    Private _ScrollWaited As Integer
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Row offset added to _RowNumber; reset to 0 when Alive goes False or the offset passes the
    ''' last row.
    ''' </summary>
    Private _ScrollPosition As Double
    Private _ScrollSize As Double
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
    Private _SlideShowWindow As SlideShowWindow
    Private _AutoRefreshRate As Double = 1000

    Private _ScrollNextThread As Thread
    ''' <summary>
    ''' Guards timer ticks so an Elapsed event that overlaps a running one is dropped rather than
    ''' run twice.
    ''' </summary>
    Private ReadOnly _TickLock As New Object

    Public Sub New(ByVal Designing As Boolean, ByVal PresentationFileName As String, ByVal Shape As Shape, ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ByVal AudioColumnContains As Design.Object.enumObjectColumnContains, ByVal AudioColumnContainsFolder As String, ByVal AudioColumnContainsExtension As String, ByVal DataTable As DataTable)
        _Designing = Designing
        _ActivePresentationFilename = PresentationFileName
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _Column = Column
        _RowNumber = RowNumber
        ' The value arrives as the general object enumeration and is converted by its numeric
        ' value to the audio enumeration.
        _AudioColumnContains = CType(AudioColumnContains, Design.Audio.enumAudioColumnContains)
        _AudioColumnContainsFolder = AudioColumnContainsFolder
        _AudioColumnContainsExtension = AudioColumnContainsExtension
        _DataTable = DataTable

        ' Callers pass a one-based row number; for example 1 becomes index 0, the first DataRow.
        _RowNumber -= 1

        ' DirectCast needs the shape to sit directly on a slide; any other parent makes the
        ' constructor throw.
        Dim pptSlide As Microsoft.Office.Interop.PowerPoint.Slide = DirectCast(_Shape.Parent, Microsoft.Office.Interop.PowerPoint.Slide)
        _SlideNumber = pptSlide.SlideIndex
    End Sub

    Public WriteOnly Property SlideProperties() As Slide
        Set(ByVal value As Slide)
            _SlideProperties = value
        End Set
    End Property

    Public WriteOnly Property SlideShowWindow() As SlideShowWindow
        Set(ByVal value As SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    Public ReadOnly Property DataConnectionID() As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    Public WriteOnly Property DataTable() As DataTable
        Set(ByVal value As DataTable)
            _DataTable = value
        End Set
    End Property

    Public Property Shape() As Shape
        Get
            Return _Shape
        End Get
        Set(ByVal value As Shape)
            _Shape = value
        End Set
    End Property

    Public Property AutoRefreshRate() As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(ByVal value As Double)
            _AutoRefreshRate = value
            ' Zero falls back to 1000 ms; a new rate takes effect only the next time AutoRefresh
            ' is set to True.
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property

    Public Property AutoRefresh() As Boolean
        Get
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' The previous timer is disposed before a new one is built, so setting True twice
                ' never leaves two timers firing.
                If _tmr IsNot Nothing Then _tmr.Dispose()
                _tmr = New Timers.Timer(AutoRefreshRate)
                _tmr.AutoReset = True
                _tmr.Start()
            Else
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property

    Public Property FirstShapeOnSlideOfMasterScrollingConnection() As Boolean
        Get
            Return _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(ByVal value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property

    Public Sub Apply()
        If _Shape IsNot Nothing Then
            If _DataTable IsNot Nothing Then
                If _DataTable.Columns.Contains(_Column) Then

                    Dim NewPath As String = ""
                    ' Row index is the zero-based row plus the scroll offset; row 3 (index 2) with
                    ' offset 2 reads index 4, which in a four-row table is past index 3, so the
                    ' path stays empty.
                    If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
                        ' Concatenating with an empty string turns a DBNull cell into an empty
                        ' string; CInt rounds a fractional offset to a whole row.
                        NewPath = CStr(_DataTable.Rows(CInt(_RowNumber + _ScrollPosition))(_Column) & "")
                    End If
                    If NewPath <> "" Then
                        ' The folder and extension fields are normalised in place to end with a
                        ' backslash and start with a dot, so later calls find them already fixed.
                        If _AudioColumnContainsFolder IsNot Nothing AndAlso _AudioColumnContainsFolder <> "" AndAlso _AudioColumnContainsFolder.EndsWith("\") = False Then _AudioColumnContainsFolder = _AudioColumnContainsFolder & "\"
                        If _AudioColumnContainsExtension IsNot Nothing AndAlso _AudioColumnContainsExtension <> "" AndAlso _AudioColumnContainsExtension.StartsWith(".") = False Then _AudioColumnContainsExtension = "." & _AudioColumnContainsExtension
                        ' The setting says which parts the cell already holds; folder C:\Audio,
                        ' extension mp3 and cell intro under FilenameOnly give C:\Audio\intro.mp3.
                        Select Case _AudioColumnContains

                            Case Design.Audio.enumAudioColumnContains.FolderFilenameExtension
                                NewPath = NewPath

                            Case Design.Audio.enumAudioColumnContains.FilenameExtension
                                NewPath = _AudioColumnContainsFolder & NewPath

                            Case Design.Audio.enumAudioColumnContains.FilenameOnly
                                NewPath = _AudioColumnContainsFolder & NewPath & _AudioColumnContainsExtension

                            Case Design.Audio.enumAudioColumnContains.FolderFilename
                                NewPath = NewPath & _AudioColumnContainsExtension

                        End Select

                        NewPath = ReplaceSystemFolders(NewPath, _ActivePresentationFilename)
                    End If

                    ' The tag holds the path last applied, so the shape is rebuilt only when the
                    ' table yields a different path, not on every refresh.
                    Dim CurrentPath As String = CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO VALUE"))
                    If CurrentPath <> NewPath Then
                        LogMessageToFile("Audio " & _Shape.Name & " apply: " & CurrentPath & " becomes " & NewPath)
                        Dim newShape As Shape = Nothing
                        Try
                            Dim pptSlide As Microsoft.Office.Interop.PowerPoint.Slide = DirectCast(_Shape.Parent, Microsoft.Office.Interop.PowerPoint.Slide)
                            Dim left As Integer = CInt(_Shape.Left)
                            Dim top As Integer = CInt(_Shape.Top)
                            Dim width As Integer = CInt(_Shape.Width)
                            Dim height As Integer = CInt(_Shape.Height)

                            ' The file is linked (msoTrue), not saved with the document
                            ' (msoFalse), and placed over the old shape's rounded position and
                            ' size.
                            newShape = pptSlide.Shapes.AddMediaObject2(NewPath, Core.MsoTriState.msoTrue, Core.MsoTriState.msoFalse, left, top, width, height)

                            ' Copied tags keep the old shape's settings on the new one, including
                            ' the old VALUE tag that WriteTag overwrites below.
                            For x As Integer = 1 To _Shape.Tags.Count
                                newShape.Tags.Add(_Shape.Tags.Name(x), _Shape.Tags.Value(x))
                            Next x


                            With newShape.AnimationSettings.PlaySettings
                                .PlayOnEntry = _Shape.AnimationSettings.PlaySettings.PlayOnEntry
                                .PauseAnimation = _Shape.AnimationSettings.PlaySettings.PauseAnimation
                            End With

                            ' The old shape is deleted only after its replacement is fully
                            ' prepared.
                            _Shape.Delete()
                            _Shape = newShape
                            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO VALUE", NewPath)
                            ' Selection can fail, for example during a slide show, and that must
                            ' not undo the swap.
                            Try
                                _Shape.Select(Core.MsoTriState.msoTrue)
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception
                            LogMessageToFile("Failed to update source of " & _Shape.Name & " apply: " & ex.Message)
                            ' Removes a half-built replacement so it is not left on the slide; the
                            ' old shape stays.
                            If newShape IsNot Nothing AndAlso newShape IsNot _Shape Then
                                Try
                                    newShape.Delete()
                                Catch
                                End Try
                            End If
                        End Try
                    End If
                End If
            End If
        End If

    End Sub

    Public Sub BlankOnSave_Set()
        If _Shape IsNot Nothing Then
            If _DataTable IsNot Nothing Then
                _Shape.LinkFormat.SourceFullName = ""
            End If
        End If
    End Sub

    Private Sub _tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        ' TryEnter returns at once instead of waiting; Exit Sub comes before the Try, so Finally
        ' only releases a lock that was taken.
        If Not Monitor.TryEnter(_TickLock) Then Exit Sub
        Try
            If _SlideShowWindow IsNot Nothing Then
                ' Also applies when this is the next visible slide, so the audio is ready before
                ' the slide appears.
                If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                    Apply()
                Else
                    If NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Then
                        Apply()
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            Monitor.Exit(_TickLock)
        End Try
    End Sub

    Public WriteOnly Property Alive() As Boolean
        Set(ByVal value As Boolean)
            _Alive = value
            _WillScroll = value
            ' Going dead resets the offset and wait counter so the next activation starts at the
            ' first row.
            If value = False Then
                _ScrollPosition = 0
                _ScrollWaited = 0
            Else
                _WillScroll = False
                If _SlideProperties IsNot Nothing Then
                    If _SlideProperties.SlideDataConnections IsNot Nothing Then
                        For Each SD As Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = SD.ID Then
                                If SD.ScrollEnabled Then
                                    _WillScroll = True
                                    ' ScrollTime is in seconds; 2.5 becomes 2500 ms, which also
                                    ' becomes the timer interval when a timer exists.
                                    _ScrollTime = CInt(SD.ScrollTime * 1000)
                                    _ScrollSize = SD.ScrollStep
                                    _ScrollPosition = 0
                                    If _tmr IsNot Nothing Then _tmr.Interval = _ScrollTime
                                End If
                                ' Leaves the loop on the first match; the Apply below then runs.
                                Exit For
                            End If
                        Next SD
                        ' Runs whether or not a matching connection was found.
                        Apply()
                    End If
                End If
            End If
        End Set
    End Property

    Public Sub ScrollNext()
        If _Alive Then
            ScrollNextWorker()
        End If
    End Sub

    Public Sub ScrollNextWorker()
        Try
            ' Each call counts as one second; with a ScrollTime of 3000 ms the offset moves on
            ' every third call.
            _ScrollWaited = CInt(_ScrollWaited + 1000)
            If _ScrollWaited >= _ScrollTime Then
                _ScrollWaited = 0
                _ScrollPosition = _ScrollPosition + _ScrollSize
                If _DataTable IsNot Nothing Then
                    ' For example, 10 rows with a step of 4 give offsets 0, 4, 8, then 12, which
                    ' passes index 9 and wraps to 0.
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0
                        ' Only the shape flagged first for the master scrolling connection
                        ' advances the slide show, so shapes wrapping together do not each move it
                        ' on.
                        If _FirstShapeOnSlideOfMasterScrollingConnection Then
                            Try
                                If _SlideShowWindow IsNot Nothing Then
                                    _SlideShowWindow.View.Next()
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

                Apply()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function ReadTag(ByVal TagName As String) As Object
        ' A COM call rejected with RPC_E_SERVERCALL_RETRYLATER restarts the scan; any other error
        ' returns Nothing.
        While True
            Try
                For i As Integer = 1 To _Shape.Tags.Count
                    Dim NamePossibleMixedCase As String = _Shape.Tags.Name(i)
                    Dim ValuePossibleMixedCase As String = _Shape.Tags.Value(i)
                    ' The stored name is compared with the upper-cased search name.
                    If NamePossibleMixedCase = TagName.ToUpper() Then
                        Return ValuePossibleMixedCase
                    End If
                Next i
                Return Nothing
            Catch ex As Exception
                If Not ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                    Return Nothing
                End If
            End Try
        End While
        Return Nothing 'Keep the compiler happy
    End Function

    ''' <summary>
    ''' Same upper-cased name match as ReadTag, without the retry loop.
    ''' </summary>
    Private Function TagExists(ByVal TagName As String) As Boolean
        For i As Integer = 1 To _Shape.Tags.Count
            Dim NamePossibleMixedCase As String = _Shape.Tags.Name(i)
            Dim ValuePossibleMixedCase As String = _Shape.Tags.Value(i)
            If NamePossibleMixedCase = TagName.ToUpper() Then
                Return True
            End If

        Next i
        Return False
    End Function
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        ' Deleting first makes the write a replacement rather than a second tag.
        If TagExists(TagName) Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)
    End Sub


End Class
End Namespace
