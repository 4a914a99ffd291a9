' Reads and writes the video settings of one shape as string tags and turns a column value into a
' full file path. Each property goes straight to ReadTag or WriteTag, so values are stored as
' strings and converted back to Double or the enum on read. Nothing is cached in the object. The
' first Translate combines a cell value with the stored folder and extension according to what the
' column holds.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace Design
''' <summary>
''' Video settings are stored as shape tags named "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO ...", so they are
''' saved with the presentation and any wrapper over the same shape sees them.
''' </summary>
Public Class Video
    Private _Presentation As PowerPoint.Presentation
    Private _Shape As PowerPoint.Shape

    Sub New()
    End Sub

    Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
    End Sub

#Region "Read/Write Tags"
    ''' <summary>
    ''' Looks up a tag by the upper-case form of the name and returns its value, or Nothing when no
    ''' tag matches. If the interop call fails with RPC_E_SERVERCALL_RETRYLATER, which signals a
    ''' busy application, the whole scan is repeated until it completes. Any other error returns
    ''' Nothing.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        Dim Finished As Boolean = False
        While Finished = False
            Try
                Dim TagNameTemp As String
                Dim TagValue As String
                Dim c As Integer = _Shape.Tags.Count
                For i As Integer = 1 To c
                    TagNameTemp = _Shape.Tags.Name(i)
                    TagValue = _Shape.Tags.Value(i)
                    If TagNameTemp = TagName.ToUpper Then
                        Return TagValue
                    End If
                Next
                Finished = True
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then

                Else
                    Return Nothing
                End If
            End Try
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Same scan as ReadTag but without the retry, so a busy-application error reaches the caller.
    ''' </summary>
    Private Function TagExists(ByVal TagName As String) As Boolean
        Dim TagNameTemp As String
        Dim TagValue As String
        Dim c As Integer = _Shape.Tags.Count
        For i As Integer = 1 To c
            TagNameTemp = _Shape.Tags.Name(i)
            TagValue = _Shape.Tags.Value(i)
            If TagNameTemp = TagName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Deletes any existing tag of that name before adding, so each setting is held by a single
    ''' tag.
    ''' </summary>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        If TagExists(TagName) Then _Shape.Tags.Delete(TagName)
        _Shape.Tags.Add(TagName, TagValue)
    End Sub
#End Region

    Public Property DataConnectionID() As Double
        Get
            ' A missing tag reads as -1; otherwise the stored string is converted to Double. The
            ' tag is read twice, once for the test and once for the value.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO DATACONNECTIONID") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO DATACONNECTIONID")
        End Get
        Set(ByVal Value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO DATACONNECTIONID", Value)
        End Set
    End Property
    Public Property Column() As String
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMN")
        End Get
        Set(ByVal Value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMN", Value)
        End Set
    End Property
    Public Property RowNumber() As Double
        Get
            ' A missing tag converts from Nothing to 0, which RowNumberMinusOne in Shape leaves
            ' unchanged.
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO ROWNUMBER")
        End Get
        Set(ByVal Value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO ROWNUMBER", Value)
        End Set
    End Property

    ''' <summary>
    ''' What the data column holds for each video: a full path, a path without extension, a file
    ''' name with extension, or a bare file name. Translate fills in the missing parts.
    ''' </summary>
    Enum enumVideoColumnContains
        FolderFilenameExtension
        FolderFilename
        FilenameExtension
        FilenameOnly
    End Enum

    Public Property VideoColumnContains() As enumVideoColumnContains
        Get
            ' A missing tag reads as -1, which matches none of the four members, so Translate
            ' returns Nothing for it.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINS") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINS")
        End Get
        Set(ByVal Value As enumVideoColumnContains)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINS", Value)
        End Set
    End Property
    Public Property VideoColumnContainsFolder() As String
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSFOLDER")
        End Get
        Set(ByVal Value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSFOLDER", Value)
        End Set
    End Property
    Public Property VideoColumnContainsExtension() As String
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSEXTENSION")
        End Get
        Set(ByVal Value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSEXTENSION", Value)
        End Set
    End Property
    ''' <summary>
    ''' Adds a trailing backslash to the folder and a leading dot to the extension when they are
    ''' given without them, then joins only the parts the column lacks. For example, value clip,
    ''' folder media and extension mp4 with FilenameOnly give media\clip.mp4. With FolderFilename,
    ''' the value media\clip and the same extension give media\clip.mp4. Any exception, or a mode
    ''' outside the enum, returns Nothing.
    ''' </summary>
    Public Function Translate(ByVal Value As String, ByVal VideoColumnContains As enumVideoColumnContains, ByVal VideoColumnContainsFolder As String, ByVal VideoColumnContainsExtension As String) As String
        Try
            If Not (VideoColumnContainsFolder Is Nothing Or VideoColumnContainsFolder = "") Then If Not VideoColumnContainsFolder.EndsWith("\") Then VideoColumnContainsFolder = VideoColumnContainsFolder & "\"
            If Not (VideoColumnContainsExtension Is Nothing Or VideoColumnContainsExtension = "") Then If Not VideoColumnContainsExtension.StartsWith(".") Then VideoColumnContainsExtension = "." & VideoColumnContainsExtension
            Select Case VideoColumnContains
                Case enumVideoColumnContains.FolderFilenameExtension
                    Return Value
                Case enumVideoColumnContains.FilenameExtension
                    Return VideoColumnContainsFolder & Value
                Case enumVideoColumnContains.FilenameOnly
                    Return VideoColumnContainsFolder & Value & VideoColumnContainsExtension
                Case enumVideoColumnContains.FolderFilename
                    Return Value & VideoColumnContainsExtension
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
    Public Function Translate(ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ByVal VideoColumnContains As enumVideoColumnContains, ByVal VideoColumnContainsFolder As String, ByVal VideoColumnContainsExtension As String) As String
        Try
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
