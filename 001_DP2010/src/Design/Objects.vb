' Stores DataPoint settings for a PowerPoint shape in the shape's own tags, for two kinds of
' shape: Object, which points a shape at a column holding file names, and Pointer, which places a
' shape by X and Y columns with scale, rotation, colors and a caption. Nothing is cached, so each
' property get or set goes straight to the shape's tag collection under a fixed uppercase key.
' Both classes must be built with the constructor that takes a shape before any property is used.
' Object.Translate turns a cell value into a file path from the stored folder, extension and mode,
' and Pointer.ClearOtherTags removes settings of other DataPoint kinds from the shape.
#If osPowerPointADDIN Then
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
#Else
Imports PresentationPoint.Library.Shared
Imports PresentationPoint.Library.Windows
#End If

Namespace Design
    ''' <summary>
    ''' Reads and writes its settings as tags named "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT ..." on
    ''' the wrapped shape.
    ''' </summary>
    Public Class [Object]
        Private _Presentation As PowerPoint.Presentation
        Private _Shape As PowerPoint.Shape

        Public Sub New()

        End Sub
        ''' <summary>
        ''' The Tag argument is accepted but not stored.
        ''' </summary>
        Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")
            _Presentation = Presentation
            _Shape = Shape
        End Sub

        ''' <summary>
        ''' Scans the tags by index and returns the value whose name equals the request uppercased,
        ''' or Nothing when no name matches. If a call throws with RPC_E_SERVERCALL_RETRYLATER in
        ''' its message, the whole scan restarts with no delay and no retry limit; any other error
        ''' returns Nothing.
        ''' </summary>
        Private Function ReadTag(ByVal TagName As String) As Object
            Dim boolRetry As Boolean = True
            Do While boolRetry
                Try
                    For i1 As Integer = 1 To _Shape.Tags.Count
                        Dim tagName1 As String = _Shape.Tags.Name(i1)
                        Dim tagValue1 As String = _Shape.Tags.Value(i1)
                        If tagName1 = TagName.ToUpper Then
                            Return tagValue1
                        End If
                    Next
                    boolRetry = False
                Catch ex As Exception
                    If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then

                    Else
                        Return Nothing
                    End If
                End Try
            Loop
            Return Nothing
        End Function
        ''' <summary>
        ''' Uses the same uppercase name match as ReadTag but has no retry, so a busy-server error
        ''' reaches the caller.
        ''' </summary>
        Private Function TagExists(ByVal TagName As String) As Boolean
            For i1 As Integer = 1 To _Shape.Tags.Count
                Dim tagName1 As String = _Shape.Tags.Name(i1)
                Dim tagvalue1 As String = _Shape.Tags.Value(i1)
                If tagName1 = TagName.ToUpper Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Deleting before adding keeps at most one tag per name, so a later ReadTag finds only the
        ''' newest value.
        ''' </summary>
        Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
            If TagExists(TagName) Then
                _Shape.Tags.Delete(TagName)
            End If
            _Shape.Tags.Add(TagName, TagValue)
        End Sub

        Public Property DataConnectionID As Double
            Get
                ' A missing tag reads as -1; the tag is looked up twice, once for the test and
                ' once for the value.
                If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT DATACONNECTIONID") Is Nothing Then
                    Return -1
                Else
                    Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT DATACONNECTIONID"))
                End If
            End Get
            Set(value As Double)
                ' The Double is turned into the tag string implicitly when it is passed in.
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT DATACONNECTIONID", value)
            End Set
        End Property
        Public Property Column As String
            Get
                Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMN"))
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMN", value)
            End Set
        End Property
        Public Property RowNumber As Double
            Get
                ' No missing-tag check here: CDbl of Nothing gives 0, so an unset row number reads
                ' as 0.
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT ROWNUMBER"))
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT ROWNUMBER", value)
            End Set
        End Property

        ''' <summary>
        ''' Says which parts of a full path the column's cell values hold; Translate adds whatever
        ''' is missing.
        ''' </summary>
        Public Enum enumObjectColumnContains
            FolderFilenameExtension
            FolderFilename
            FilenameExtension
            FilenameOnly
        End Enum
        Public Property ObjectColumnContains As enumObjectColumnContains
            Get
                ' Returns -1 when the tag is missing, which matches none of the enum members, so
                ' callers must check for it before using the value.
                If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINS") Is Nothing Then
                    Return -1
                Else
                    Return CInt(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINS"))
                End If
            End Get
            Set(value As enumObjectColumnContains)
                ' Stored as the member's integer code, for example "2" for FilenameExtension, and
                ' read back with CInt.
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINS", CStr(value))
            End Set
        End Property
        Public Property ObjectColumnContainsFolder As String
            Get
                Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSFOLDER"))
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSFOLDER", value)
            End Set
        End Property
        Public Property ObjectColumnContainsExtension As String
            Get
                Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSEXTENSION"))
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSEXTENSION", value)
            End Set
        End Property

        ''' <summary>
        ''' Builds a file path from a cell value. The folder gets a trailing "\" and the extension a
        ''' leading "." if they lack them; these changes stay local because the arguments are passed
        ''' ByVal. For example, with Value "logo", FilenameOnly, folder "Images" and extension
        ''' "png", the result is "Images\logo.png". A Nothing folder or extension adds nothing to
        ''' the result, any mode outside the four members returns Nothing, and so does any
        ''' exception.
        ''' </summary>
        Public Overloads Function Translate(ByVal Value As String, ByVal ObjectColumnContains As enumObjectColumnContains, ByVal ObjectColumnContainsFolder As String, ByVal ObjectColumnContainsExtension As String) As String
            Try

                If Not ObjectColumnContainsFolder Is Nothing Then
                    If ObjectColumnContainsFolder <> "" Then
                        If Not ObjectColumnContainsFolder.EndsWith("\") Then
                            ObjectColumnContainsFolder += "\"
                        End If
                    End If
                End If
                If Not ObjectColumnContainsExtension Is Nothing Then
                    If ObjectColumnContainsExtension <> "" Then
                        If Not ObjectColumnContainsExtension.StartsWith(".") Then
                            ObjectColumnContainsExtension = "." + ObjectColumnContainsExtension
                        End If
                    End If
                End If

                Select Case ObjectColumnContains
                    Case enumObjectColumnContains.FolderFilenameExtension
                        Translate = Value
                    Case enumObjectColumnContains.FilenameExtension
                        ' Only the folder is added; under FolderFilename below, only the extension
                        ' is added.
                        Translate = ObjectColumnContainsFolder + Value
                    Case enumObjectColumnContains.FilenameOnly
                        Translate = ObjectColumnContainsFolder + Value + ObjectColumnContainsExtension
                    Case enumObjectColumnContains.FolderFilename
                        Translate = Value + ObjectColumnContainsExtension
                End Select
            Catch ex As Exception
                Translate = Nothing
            End Try
        End Function
        Public Overloads Function Translate(ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ByVal ObjectColumnContains As enumObjectColumnContains, ByVal ObjectColumnContainsFolder As String, ByVal ObjectColumnContainsExtension As String) As String
            Try

                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Reads and writes its settings as tags named "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ..."
    ''' on the wrapped shape.
    ''' </summary>
    Public Class Pointer
        Private _Presentation As PowerPoint.Presentation
        Private _Shape As PowerPoint.Shape

        Public Sub New()

        End Sub
        Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")
            _Presentation = Presentation
            _Shape = Shape
        End Sub

        ''' <summary>
        ''' Same lookup as Object.ReadTag: a busy-server error restarts the scan, any other error
        ''' returns Nothing.
        ''' </summary>
        Private Function ReadTag(ByVal TagName As String) As Object
            Dim boolRetry As Boolean = True
            Do While boolRetry
                Try
                    For i1 As Integer = 1 To _Shape.Tags.Count
                        Dim tagName1 As String = _Shape.Tags.Name(i1)
                        Dim tagValue1 As String = _Shape.Tags.Value(i1)
                        If tagName1 = TagName.ToUpper Then
                            Return tagValue1
                        End If
                    Next
                    boolRetry = False
                Catch ex As Exception
                    If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then

                    Else
                        Return Nothing
                    End If
                End Try
            Loop
            Return Nothing
        End Function
        Private Function TagExists(ByVal TagName As String) As Boolean
            For i1 As Integer = 1 To _Shape.Tags.Count
                Dim tagName1 As String = _Shape.Tags.Name(i1)
                Dim tagvalue1 As String = _Shape.Tags.Value(i1)
                If tagName1 = TagName.ToUpper Then
                    Return True
                End If
            Next
            Return False
        End Function
        Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
            If TagExists(TagName) Then
                _Shape.Tags.Delete(TagName)
            End If
            _Shape.Tags.Add(TagName, TagValue)
        End Sub

        ''' <summary>
        ''' Removes every DataPoint tag that is not a pointer setting, so the shape keeps only
        ''' pointer settings. For example, "...SHAPEOBJECT COLUMN" is deleted while "...SHAPEPOINTER
        ''' SCALEX" and any tag without the DataPoint prefix stay. Looping from Count down to 1
        ''' keeps the indices not yet visited valid after each delete.
        ''' </summary>
        Public Sub ClearOtherTags()
            For i1 As Integer = _Shape.Tags.Count To 1 Step -1
                Dim strName As String = _Shape.Tags.Name(i1)
                If strName.StartsWith("PRESENTATIONPOINT DATAPOINT ") And Not strName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ") Then
                    _Shape.Tags.Delete(strName)
                End If
            Next
        End Sub
        Public Property DataConnectionID As Double
            Get
                ' A missing tag reads as -1.
                If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER DATACONNECTIONID") Is Nothing Then
                    Return -1
                Else
                    Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER DATACONNECTIONID"))
                End If
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER DATACONNECTIONID", value)
            End Set
        End Property
        Public Property ColumnX As String
            Get
                Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNX"))
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNX", value)
            End Set
        End Property
        Public Property ColumnY As String
            Get
                Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNY"))
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNY", value)
            End Set
        End Property
        Public Property RowNumber As Double
            Get
                ' These numeric getters have no missing-tag check, so an unset row number, ScaleX
                ' or ScaleY reads as 0.
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROWNUMBER"))
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROWNUMBER", value)
            End Set
        End Property
        Public Property ScaleX As Double
            Get
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEX"))
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEX", value)
            End Set
        End Property
        Public Property ScaleY As Double
            Get
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEY"))
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEY", value)
            End Set
        End Property
        Public Property Rotation As String
            Get
                ' Rotation and the settings below are returned exactly as stored, with no
                ' conversion, and are Nothing when the tag is missing.
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROTATION")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROTATION", value)
            End Set
        End Property
        Public Property FontColor As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FONTCOLOR")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FONTCOLOR", value)
            End Set
        End Property
        Public Property FillColor As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FILLCOLOR")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FILLCOLOR", value)
            End Set
        End Property
        Public Property Caption As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER CAPTION")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER CAPTION", value)
            End Set
        End Property

    End Class
End Namespace
