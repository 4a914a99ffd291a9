' Keeps audio data-binding settings for one PowerPoint shape as tags on that shape, so the
' settings are saved with the presentation. Each property reads or writes one fixed, uppercase tag
' name through ReadTag and WriteTag. WriteTag checks TagExists first, so a new value replaces any
' earlier tag of that name. Translate builds a full audio file path from a cell value, based on
' how much of the path the column holds.
Namespace Design
Public Class Action

End Class
Public Class Audio
    Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    ''' <summary>
    ''' Shape whose Tags collection holds every setting. The parameterless constructor leaves it
    ''' unset, so the tag-backed properties need the other constructor.
    ''' </summary>
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape

    Public Sub New()

    End Sub

    Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Shape As Microsoft.Office.Interop.PowerPoint.Shape, Optional Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
    End Sub

    ''' <summary>
    ''' Scans the shape's tags by index and returns the value whose name equals the requested name
    ''' in uppercase, or Nothing if none matches. A busy-server COM error restarts the whole scan,
    ''' with no limit on retries. Any other error returns Nothing.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        Do While True
            Try
                Dim TagCount As Integer = _Shape.Tags.Count
                For t As Integer = 1 To TagCount
                    Dim name As String = _Shape.Tags.Name(t)
                    Dim value As String = _Shape.Tags.Value(t)
                    If name = TagName.ToUpper Then
                        Return value
                    End If
                Next
                Exit Do
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") = True Then
                    'do nothing. Just try again.
                Else
                    Return Nothing
                End If
            End Try
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same uppercase name match as ReadTag, but with no retry.
    ''' </summary>
    Private Function TagExists(ByVal TagName As String) As Boolean
        For t As Integer = 1 To _Shape.Tags.Count
            Dim name As String = _Shape.Tags.Name(t)
            Dim value As String = _Shape.Tags.Value(t)
            If name = TagName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes any existing tag of this name, then adds the new value. Numbers and enum values
    ''' reach this method already converted to strings.
    ''' </summary>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        If TagExists(TagName) Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)
    End Sub

    Public Property DataConnectionID As Double
        Get
            ' A missing tag yields -1 to mark an unset connection. Otherwise the stored string is
            ' read a second time and converted to Double.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO DATACONNECTIONID") Is Nothing Then
                Return -1
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO DATACONNECTIONID")
            End If
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO DATACONNECTIONID", value)
        End Set
    End Property

    Public Property Column As String
        Get
            ' Nothing when the tag is missing.
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMN")
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMN", value)
        End Set
    End Property

    Public Property RowNumber As Double
        Get
            ' Returns the tag's string converted to Double. A missing tag gives Nothing, which
            ' converts to 0.
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO ROWNUMBER")
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO ROWNUMBER", value)
        End Set
    End Property

    ''' <summary>
    ''' Members are numbered 0 to 3 in declaration order, and the tag stores that number.
    ''' </summary>
    Public Enum enumAudioColumnContains
        FolderFilenameExtension
        FolderFilename
        FilenameExtension
        FilenameOnly
    End Enum

    Public Property AudioColumnContains As enumAudioColumnContains
        Get
            ' -1 marks an unset value. It matches no member, so Translate returns Nothing for it.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINS") Is Nothing Then
                Return -1
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINS")
            End If
        End Get
        Set(value As enumAudioColumnContains)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINS", value)
        End Set
    End Property

    Public Property AudioColumnContainsFolder As String
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSFOLDER")
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSFOLDER", value)
        End Set
    End Property

    Public Property AudioColumnContainsExtension As String
        Get
            Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSEXTENSION")
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSEXTENSION", value)
        End Set
    End Property

	Public Function Translate(ByVal Value As String, ByVal AudioColumnContains As enumAudioColumnContains, ByVal AudioColumnContainsFolder As String, ByVal AudioColumnContainsExtension As String) As String
		Try

			' Adds a trailing backslash to a non-empty folder and a leading dot to a non-empty
			' extension, so the cases below can simply concatenate.
			If AudioColumnContainsFolder IsNot Nothing AndAlso AudioColumnContainsFolder <> "" AndAlso AudioColumnContainsFolder.EndsWith("\") = False Then AudioColumnContainsFolder = AudioColumnContainsFolder & "\"
			If AudioColumnContainsExtension IsNot Nothing AndAlso AudioColumnContainsExtension <> "" AndAlso AudioColumnContainsExtension.StartsWith(".") = False Then AudioColumnContainsExtension = "." & AudioColumnContainsExtension

			' With folder C:\Audio and extension mp3: FilenameOnly turns song into
			' C:\Audio\song.mp3, FilenameExtension turns song.mp3 into C:\Audio\song.mp3, and
			' FolderFilename turns C:\Audio\song into C:\Audio\song.mp3. FolderFilenameExtension
			' returns Value as is.
			Select Case AudioColumnContains
				Case enumAudioColumnContains.FolderFilenameExtension
					Return Value
				Case enumAudioColumnContains.FilenameExtension
					Return AudioColumnContainsFolder & Value
				Case enumAudioColumnContains.FilenameOnly
					Return AudioColumnContainsFolder & Value & AudioColumnContainsExtension
				Case enumAudioColumnContains.FolderFilename
					Return Value & AudioColumnContainsExtension
			End Select

		Catch ex As Exception
			Return Nothing
		End Try

		' Reached when AudioColumnContains matches no member, such as the -1 unset marker.
		Return Nothing

	End Function

	Public Function Translate(ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ByVal AudioColumnContains As enumAudioColumnContains, ByVal AudioColumnContainsFolder As String, ByVal AudioColumnContainsExtension As String) As String
		Try
			Return Nothing
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

End Class
End Namespace
