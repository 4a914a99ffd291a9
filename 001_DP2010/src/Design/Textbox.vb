' Exposes the settings of one PowerPoint shape as typed properties, keeping each setting as a
' shape tag whose name begins with a fixed PRESENTATIONPOINT DATAPOINT prefix. Most getters go
' through ReadTag, which copies all of the shape's tags into an in-memory collection on first use.
' Most setters go through WriteTag, which replaces the tag and marks that copy stale so the next
' read rebuilds it. Values are stored as text, so getters rely on Visual Basic's late conversion
' back to Double, Boolean or the ticker enum, and a few getters put in defaults when a tag is
' missing. Formatting and Rules keep their own tag layouts: one format tag parsed by
' CellFormatting, and a numbered series of rule tags that is rewritten as a whole.
Imports System.Collections.Specialized
Imports Formatting

Namespace Design

    Public Class Textbox

        Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
        ''' <summary>
        ''' Worked out once in the constructor and returned unchanged by IsShapeOnMaster afterwards.
        ''' </summary>
        Private _IsShapeOnMaster As Boolean
        ''' <summary>
        ''' True only while _TagCache mirrors the shape's tags; WriteTag and the Formatting setter
        ''' set it back to False.
        ''' </summary>
        Private _CacheRead As Boolean = False
        Private _TagCache As Specialized.NameValueCollection

        ''' <summary>
        ''' Only stores the presentation and shape; no tags are read until the first property
        ''' access.
        ''' </summary>
        Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Shape As Microsoft.Office.Interop.PowerPoint.Shape, Optional ByVal Tag As String = "")

            _Presentation = Presentation
            _Shape = Shape
            _IsShapeOnMaster = modFunctions.IsShapeOnMaster(_Shape)

        End Sub

        ''' <summary>
        ''' Returns the tag's text, or Nothing when the shape has no such tag or when copying the
        ''' tags fails with an error other than the busy message.
        ''' </summary>
        Private Function ReadTag(TagName As String) As Object

            ' The first read copies every tag of the shape into _TagCache, and later reads use
            ' that copy until a write clears _CacheRead.
            If Not _CacheRead Then

                ' A NameValueCollection made this way matches keys without regard to case and
                ' yields Nothing for an absent key, which several getters below turn into their
                ' defaults.
                _TagCache = New Specialized.NameValueCollection

                Dim CacheReadComplete As Boolean = False

                ' Each pass starts from an emptied collection, so a pass that fails partway leaves
                ' no duplicate entries; the whole copy repeats for as long as failures carry the
                ' COM RPC_E_SERVERCALL_RETRYLATER text, which PowerPoint raises while busy.
                While Not CacheReadComplete

                    Try

                        _TagCache.Clear()

                        For i As Integer = 1 To _Shape.Tags.Count

                            Dim tn As String = _Shape.Tags.Name(i)
                            Dim tv As String = _Shape.Tags.Value(i)
                            _TagCache.Add(tn, tv)

                        Next

                        CacheReadComplete = True

                    Catch ex As Exception

                        ' Any other failure returns Nothing without setting _CacheRead, so the
                        ' next call tries the full copy again.
                        If Not ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then

                            Return Nothing

                        End If

                    End Try

                End While

                _CacheRead = True

            End If

            Return _TagCache(TagName)

        End Function

        ''' <summary>
        ''' Scans the live tags rather than the cache, so it sees writes made since the cache was
        ''' built; the name is compared in uppercase, on the basis that names read back from the
        ''' shape are uppercase.
        ''' </summary>
        Private Function TagExists(TagName As String) As Boolean

            For i As Integer = 1 To _Shape.Tags.Count
                Dim tn As String = _Shape.Tags.Name(i)
                Dim tv As String = _Shape.Tags.Value(i)
                If tn = TagName.ToUpper Then

                    Return True

                End If
            Next

            Return False

        End Function

        ''' <summary>
        ''' Deleting first leaves the shape with a single tag of this name, and clearing _CacheRead
        ''' makes the next ReadTag copy the new value; non-string values reach TagValue by Visual
        ''' Basic's implicit conversion to text.
        ''' </summary>
        Private Sub WriteTag(TagName As String, TagValue As String)

            If TagExists(TagName) Then

                _Shape.Tags.Delete(TagName)

            End If

            _Shape.Tags.Add(TagName, TagValue)
            _CacheRead = False

        End Sub

        Public Function IsShapeOnMaster() As Boolean

            Return _IsShapeOnMaster

        End Function

        Public Property DataConnectionID As Double
            Get
                ' Assigning to the property name inside Get sets the value it returns. A missing
                ' tag gives -1; otherwise the stored text is converted to Double, and the second
                ' ReadTag call is served from the cache the first one filled.
                If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXDATACONNECTIONID") Is Nothing Then
                    DataConnectionID = -1
                Else
                    DataConnectionID = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXDATACONNECTIONID")
                End If

            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXDATACONNECTIONID", value)
            End Set
        End Property

        Public Property Column As String
            Get
                ' String getters pass Nothing through when the tag is absent.
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXCOLUMN")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXCOLUMN", value)
            End Set
        End Property

        Public Property RowNumber As Double
            Get
                ' A missing tag comes back as Nothing, which converts to 0 for Double; the same
                ' holds for the other numeric getters that have no default of their own.
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXROWNUMBER")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXROWNUMBER", value)
            End Set
        End Property

        Public Property NoRowText As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXNOROWTEXT")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXNOROWTEXT", value)
            End Set
        End Property

        Public Property EmptyText As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXEMPTYTEXT")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXEMPTYTEXT", value)
            End Set
        End Property

        Public Property PrefixText As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXPREFIXTEXT")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXPREFIXTEXT", value)
            End Set
        End Property

        Public Property SuffixText As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXSUFFIXTEXT")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXSUFFIXTEXT", value)
            End Set
        End Property

        Public Property Alternate As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATE")
            End Get
            Set(value As Boolean)
                ' CInt turns True into -1 and False into 0, so the tag holds "-1" or "0"; the
                ' getter converts that text back, where any nonzero number reads as True and a
                ' missing tag reads as False.
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATE", CInt(value))
            End Set
        End Property

        Public Property AlternateInterval As Double
            Get

                Dim n As Double = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATEINTERVAL")

                ' A missing tag has already converted to 0, and comparing with Nothing compares
                ' with 0, so both an absent tag and a stored "0" give the default of 3, while a
                ' stored "5" gives 5.
                If n = Nothing Then
                    AlternateInterval = 3
                Else
                    AlternateInterval = n
                End If


            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATEINTERVAL", value)
            End Set
        End Property

        Public Property LimitTextLength As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITTEXTLENGTH")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITTEXTLENGTH", CInt(value))
            End Set
        End Property

        Public Property LimitTextMaximumLength As Double
            Get

                ' Both accessors must use this tag name exactly as written to find values already
                ' stored on shapes.
                Dim n As Double = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITEXTMAXIMUMLENGTH")

                ' As with AlternateInterval, an absent tag and a stored 0 both give the default,
                ' here 80.
                If n = Nothing Then
                    LimitTextMaximumLength = 80
                Else
                    LimitTextMaximumLength = n
                End If

            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITEXTMAXIMUMLENGTH", value)
            End Set
        End Property

        Public Property AutoAdjustFontSize As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXAUTOADJUSTFONTSIZE")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXAUTOADJUSTFONTSIZE", CInt(value))
            End Set
        End Property

        ''' <summary>
        ''' No default is applied here, so a shape without the tag reports 0.
        ''' </summary>
        Public Property DynamicFontSizeMinimumCharacters As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMCHARACTERS")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMCHARACTERS", value)
            End Set
        End Property

        Public Property DynamicFontSizeMaximumCharacters As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMCHARACTERS")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMCHARACTERS", value)
            End Set
        End Property

        Public Property DynamicFontSizeMinimumFont As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMFONT")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMFONT", value)
            End Set
        End Property

        Public Property DynamicFontSizeMaximumFont As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMFONT")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMFONT", value)
            End Set
        End Property

        Public Property IsTicker As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT ISTICKER")
            End Get
            Set(value As Boolean)
                ' Unlike the other Boolean setters, the value goes in without CInt, so the tag
                ' holds "True" or "False"; the getter converts either form back.
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT ISTICKER", value)
            End Set
        End Property

        Public Property TickerDuration As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDURATION")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDURATION", value)
            End Set
        End Property

        Public Property TickerDirection As enumTickerDirection
            Get
                ' The tag holds the enum's number, "0" for ToLeft or "1" for ToRight; a missing
                ' tag converts to 0 and so reads as ToLeft.
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDIRECTION")
            End Get
            Set(value As enumTickerDirection)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDIRECTION", value)
            End Set
        End Property

        Public Property TickerRepeatText As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERREPEATTEXT")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERREPEATTEXT", value)
            End Set
        End Property

        Public Property TickerInitialLeft As Double
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERINITIALLEFT")
            End Get
            Set(value As Double)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERINITIALLEFT", value)
            End Set
        End Property

        Public Property PlayNotification As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT PLAYNOTIFICATION")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT PLAYNOTIFICATION", CInt(value))
            End Set
        End Property

        Public Property NotificationSound As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT NOTIFICATIONSOUND")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT NOTIFICATIONSOUND", value)
            End Set
        End Property

        Public Property UseTextToSpeech As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT USETEXTTOSPEECH")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT USETEXTTOSPEECH", CInt(value))
            End Set
        End Property

        Public Property UseVoiceQueueNumbers As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT USEVOICEQUEUENUMBERS")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT USEVOICEQUEUENUMBERS", CInt(value))
            End Set
        End Property

        Public Property VoiceName As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICENAME")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICENAME", value)
            End Set
        End Property

        Public Property VoiceText As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICETEXT")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICETEXT", value)
            End Set
        End Property

        Public Property VoiceSayValue As Boolean
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPLAYVALUE")
            End Get
            Set(value As Boolean)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPLAYVALUE", CInt(value))
            End Set
        End Property

        Public Property VoicePrefix As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPREFIX")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPREFIX", value)
            End Set
        End Property

        Public Property VoiceSuffix As String
            Get
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICESUFFIX")
            End Get
            Set(value As String)
                WriteTag("PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICESUFFIX", value)
            End Set
        End Property

        Public Property Formatting As CellFormatting
            Get

                ' This tag uses the SHAPE FORMAT prefix rather than SHAPETEXT, and concatenating
                ' -1 twice makes its name end in " -1 -1".
                Dim t As String = ReadTag("PRESENTATIONPOINT DATAPOINT SHAPE FORMAT " & -1 & " " & -1)
                If Not t Is Nothing Then

                    ' CellFormatting is given the shape and the raw tag text to parse; a missing
                    ' tag makes the property return Nothing.
                    Formatting = New CellFormatting(_Shape, t)

                Else

                    Formatting = Nothing

                End If

            End Get
            Set(value As CellFormatting)
                ' value must not be Nothing. It is pointed at this shape before it writes its own
                ' tag without going through WriteTag, which is why _CacheRead is reset here, so
                ' the next read sees the change.
                value.Shape = _Shape
                value.WriteTag()
                _CacheRead = False
            End Set
        End Property

        Public Property Rules As List(Of Rule)

            Get

                Dim ltn As New List(Of Rule)

                ' Reads the live tags, not the cache, and builds one Rule per tag whose name
                ' starts with the rule prefix, in the order the shape lists its tags; with no such
                ' tags the list is empty.
                For i As Integer = 1 To _Shape.Tags.Count

                    If _Shape.Tags.Name(i).StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then

                        Dim td As String = _Shape.Tags.Value(i)
                        Dim rt As New Rule(td)
                        ltn.Add(rt)

                    End If

                Next

                Return ltn

            End Get

            Set(value As List(Of Rule))

                ' Remove all rules from shape
                Dim tn As String
                Dim td As String
                Dim rn As Integer = 0

                ' Walks down from the last tag because each Delete shifts later tags to lower
                ' indexes, and a forward loop would skip the tag after each deleted one.
                For i As Integer = _Shape.Tags.Count To 1 Step -1

                    tn = _Shape.Tags.Name(i)
                    td = _Shape.Tags.Value(i)

                    If tn.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPE RULE ") Then

                        _Shape.Tags.Delete(tn)

                    End If

                Next

                ' Add rules into active shape
                For Each rt As Rule In value

                    ' Rules are renumbered from 1 in list order, so three rules become tags ending
                    ' RULE 1, RULE 2 and RULE 3 whatever numbers they had before; an empty list
                    ' leaves the shape with no rule tags.
                    rn = rn + 1
                    tn = "PRESENTATIONPOINT DATAPOINT SHAPE RULE " & rn
                    td = rt.TagString
                    _Shape.Tags.Add(tn, td)

                Next

            End Set

        End Property

        ''' <summary>
        ''' TickerDirection stores these as their integer values, so reordering or renumbering the
        ''' members changes how existing tags are read.
        ''' </summary>
        Public Enum enumTickerDirection
            ToLeft
            ToRight
        End Enum

    End Class


End Namespace
