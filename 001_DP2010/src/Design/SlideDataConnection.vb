' Stores one set of scrolling, slide-advance and grouping settings for either a single slide or a
' whole presentation, and saves them in a PowerPoint tag. The settings are written as one string
' with a line feed between fields, and the Tag setter reads that same string back into the fields.
' The field order used by the public WriteTag must match the order the Tag setter reads, so the
' two must change together. ReadTag and the private WriteTag look up and replace a named tag on
' the slide.
Imports System
Imports DP2010.Data
Imports DP2010.Scripting
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Tools
Imports Microsoft.VisualStudio.Tools.Applications
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports System.Windows.Forms
Imports System.Xml.XPath
Namespace Design

    Public Class SlideDataConnection


        ''' <summary>
        ''' Each constructor sets only one of these two; when _Slide is Nothing, every write goes to
        ''' the presentation's tags instead.
        ''' </summary>
        Private _Slide As PowerPoint.Slide
        Private _Presentation As PowerPoint.Presentation
        ''' <summary>
        ''' Appended to the tag name by WriteTag, so slides with different IDs keep separate tags;
        ''' the presentation constructor uses 0.
        ''' </summary>
        Private _ID As Double
        Private _ScrollEnabled As Boolean
        Private _ScrollStep As Double
        Private _AdvanceSlideOnMouseClick As Boolean
        Private _AdvanceSlideAfter As Boolean
        Private _ScrollTime As Double
        Private _MasterScroll As Boolean
        Private _ScrollOverPages As Double
        Private _GroupBy As Boolean
        Private _GroupByColumn As String

        Public Sub New(ByVal Slide As PowerPoint.Slide, ByVal SlideID As Double)
            _Slide = Slide
            _ID = SlideID
        End Sub

        Public Sub New(ByVal p As PowerPoint.Presentation)
            _Presentation = p
            _ID = 0
        End Sub

        Public WriteOnly Property Tag() As String
            Set(value As String)
                ' An empty value is ignored, so all fields keep their current values; a shorter
                ' value fills fields in order and leaves the rest unchanged.
                If value.Length > 0 Then
                    Dim s() As String = Split(value, vbLf)
                    ' The counter starts at -1 and is raised before each field, so the fields read
                    ' indexes 0 through 8 in the order WriteTag writes them.
                    Dim c As Integer = -1
                    c += 1
                    ' Each assignment relies on implicit conversion: "-1" or any other nonzero
                    ' number becomes True, "0" becomes False, and numbers are parsed in the
                    ' current culture.
                    If s.GetUpperBound(0) >= c Then _ScrollEnabled = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _ScrollStep = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _AdvanceSlideOnMouseClick = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _AdvanceSlideAfter = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _ScrollTime = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _MasterScroll = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _ScrollOverPages = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _GroupBy = s(c)
                    c += 1
                    If s.GetUpperBound(0) >= c Then _GroupByColumn = s(c)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Scans the slide's tags for a name equal to TagName in upper case and returns its value,
        ''' or Nothing if there is none. A COM error whose message contains
        ''' RPC_E_SERVERCALL_RETRYLATER restarts the whole scan; any other error is rethrown.
        ''' </summary>
        Private Function ReadTag(ByVal TagName As String) As Object
            Dim RetryTag As Boolean = True
            While RetryTag
                Try
                    For i = 1 To _Slide.Tags.Count
                        Dim tn As String = _Slide.Tags.Name(i)
                        Dim tv As String = _Slide.Tags.Value(i)
                        If tn = TagName.ToUpper Then
                            Return tv
                        End If
                    Next
                    RetryTag = False
                Catch Ex As Exception
                    If Not Ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                        Throw Ex
                    End If
                End Try
            End While
            Return Nothing
        End Function

        ' Checks if the tag already exists
        Private Function TagExists(TagName As String) As Boolean
            For i = 1 To _Slide.Tags.Count
                Dim tn As String = _Slide.Tags.Name(i)
                Dim tv As String = _Slide.Tags.Value(i)
                If tn = TagName.ToUpper Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Deletes a matching slide tag before adding the new one. When there is no slide, the
        ''' value is added to the presentation tags with no check for an existing tag.
        ''' </summary>
        Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
            If _Slide IsNot Nothing AndAlso TagExists(TagName) Then
                _Slide.Tags.Delete(TagName)
            End If
            If _Slide Is Nothing Then
                _Presentation.Tags.Add(TagName, TagValue)
            Else
                _Slide.Tags.Add(TagName, TagValue)
            End If
        End Sub


        ''' <summary>
        ''' Builds the tag name from _ID and joins the nine fields with line feeds. For example,
        ''' scrolling on, step 2.5, click advance off, advance after on, time 10, master scroll off,
        ''' 1 page, grouping on by column Region gives "-1", "2.5", "0", "-1", "10", "0", "1", "-1",
        ''' "Region" on separate lines.
        ''' </summary>
        Public Sub WriteTag()
            Dim TagName As String = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION " & _ID.ToString
            ' CInt turns True into -1 and False into 0, which the Tag setter converts back to the
            ' same Boolean.
            Dim TagValue As String = CInt(_ScrollEnabled) & vbLf & CStr(_ScrollStep) & vbLf & CInt(_AdvanceSlideOnMouseClick) & vbLf & CInt(_AdvanceSlideAfter) & vbLf & CStr(_ScrollTime) & vbLf & CInt(_MasterScroll) & vbLf & CStr(_ScrollOverPages) & vbLf & CInt(_GroupBy) & vbLf & _GroupByColumn
            If _Slide Is Nothing Then
                _Presentation.Tags.Add(TagName, TagValue)
            Else
                _Slide.Tags.Add(TagName, TagValue)
            End If
        End Sub

        ''' <summary>
        ''' Changing the ID changes the tag name that the next WriteTag call writes to.
        ''' </summary>
        Public Property ID() As Double
            Get
                Return _ID
            End Get
            Set(value As Double)
                _ID = value
            End Set
        End Property

        Public Property ScrollEnabled() As Boolean
            Get
                Return _ScrollEnabled
            End Get
            Set(value As Boolean)
                _ScrollEnabled = value
            End Set
        End Property

        Public Property ScrollStep() As Double
            Get
                Return _ScrollStep
            End Get
            Set(value As Double)
                _ScrollStep = value
            End Set
        End Property

        Public Property AdvanceSlideOnMouseClick() As Boolean
            Get
                Return _AdvanceSlideOnMouseClick
            End Get
            Set(value As Boolean)
                _AdvanceSlideOnMouseClick = value
            End Set
        End Property

        Public Property AdvanceSlideAfter() As Boolean
            Get
                Return _AdvanceSlideAfter
            End Get
            Set(value As Boolean)
                _AdvanceSlideAfter = value
            End Set
        End Property

        Public Property ScrollTime() As Double
            Get
                Return _ScrollTime
            End Get
            Set(value As Double)
                _ScrollTime = value
            End Set
        End Property

        Public Property MasterScroll() As Boolean
            Get
                Return _MasterScroll
            End Get
            Set(value As Boolean)
                _MasterScroll = value
            End Set
        End Property

        Public Property ScrollOverPages() As Double
            Get
                Return _ScrollOverPages
            End Get
            Set(value As Double)
                _ScrollOverPages = value
            End Set
        End Property

        Public Property GroupBy() As Boolean
            Get
                Return _GroupBy
            End Get
            Set(value As Boolean)
                _GroupBy = value
            End Set
        End Property

        ''' <summary>
        ''' This is the last serialized field, so any line feed inside it splits it, and the Tag
        ''' setter keeps only the text before the first line feed.
        ''' </summary>
        Public Property GroupByColumn() As String
            Get
                Return _GroupByColumn
            End Get
            Set(value As String)
                _GroupByColumn = value
            End Set
        End Property
    End Class
End Namespace
