' Captures a web page as a JPEG file and shows it in PowerPoint by replacing a picture shape with
' a linked picture of that file. The constructor stores the capture settings and finds the shape's
' slide. When the target file or its folder is missing, it switches to a random temp file and
' relinks the shape to it. Apply runs CaptureWebpageThread on the caller's thread, while
' ApplyAsync and timer ticks run it on new threads. Each capture writes the file and then rebuilds
' _Shape through PrepareImage. The Alive and AutoRefresh setters create or dispose the one shared
' timer whose ticks start captures.
Imports System.Drawing.Imaging
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Namespace Runtime
Public Class WebsiteImage
    ''' <summary>
    ''' In design mode Apply forces the shape visible, and SetPicture hides an empty picture only
    ''' outside design mode or while a snapshot presentation is being generated.
    ''' </summary>
    Private _Designing As Boolean
    ''' <summary>
    ''' Holds the slide index of the shape, or -1 when the shape does not sit on a slide.
    ''' </summary>
    Private _SlideNumber As Double
    Private _ActivePresentationFilename As String
    ''' <summary>
    ''' Replaced by PrepareImage after every picture capture, so callers must read the Shape
    ''' property again afterwards instead of keeping the old reference.
    ''' </summary>
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    ''' <summary>
    ''' Because the field is WithEvents, assigning a new timer rewires the Handles clause, so timers
    ''' built by AutoRefresh and by Alive both drive _tmr_Elapsed.
    ''' </summary>
    Private WithEvents _tmr As System.Timers.Timer

    Public Sub New(Designing As Boolean, PresentationFileName As String, Shape As Microsoft.Office.Interop.PowerPoint.Shape,
                   url As String, PictureFilename As String, FullScreen As Boolean,
                   Width As Single, Height As Single, Timeout As Single, Delay As Single, EnableScripts As Boolean, EnableJava As Boolean, EnableActiveX As Boolean,
                   RefreshContinuously As Boolean, RefreshRate As Double)
        Dim p As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim pw As Presentation
        Dim s As Microsoft.Office.Interop.PowerPoint.Slide

        _Designing = Designing
        _ActivePresentationFilename = PresentationFileName
        _Shape = Shape
        _URL = url
        _PictureFilename = PictureFilename
        _FullScreen = FullScreen
        _Width = Width
        _Height = Height
        _Timeout = Timeout
        _Delay = Delay
        _EnableScripts = EnableScripts
        _EnableJava = EnableJava
        _EnableActiveX = EnableActiveX
        _RefreshContinuously = RefreshContinuously
        _RefreshRate = RefreshRate

        ' _ParentSlide is set only here; when it stays Nothing, PrepareImage adds the new picture
        ' to the shape's own parent instead.
        If IsShapeOnSlide(_Shape) Then
            s = _Shape.Parent
            _SlideNumber = s.SlideIndex
            _ParentSlide = s
        Else
            _SlideNumber = -1
        End If

        ' The shape's grandparent is the presentation, and its IntelligentRefreshing setting is
        ' copied onto this object.
        p = _Shape.Parent.parent
        pw = New Presentation(p, Nothing)
        _IntelligentRefreshing = pw.IntelligentRefreshing

        ' A temp file is used whenever the named file does not exist yet, even when its folder
        ' does; OrElse keeps GetDirectoryName from being called with an empty name.
        Dim UseTemp As Boolean
        Try
            If System.IO.File.Exists(PictureFilename) = False Then
                UseTemp = True
            End If

            If String.IsNullOrEmpty(PictureFilename) OrElse System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(PictureFilename)) = False Then
                UseTemp = True
            End If

            If UseTemp Then
                ' The temp folder is the user's Temp path plus the application title and WebURL,
                ' created on first use.
                Dim folder As String = My.Computer.FileSystem.SpecialDirectories.Temp
                If System.IO.Directory.Exists(folder) Then
                    folder += "\" + My.Application.Info.Title + "\" + "WebURL"
                    If System.IO.Directory.Exists(folder) = False Then System.IO.Directory.CreateDirectory(folder)
                    If System.IO.Directory.Exists(folder) Then
                        ' The random name keeps only its base part with a .jpg extension, so
                        ' "k3j2x9qa.tmz" becomes "k3j2x9qa.jpg".
                        Dim rfn As String = System.IO.Path.GetRandomFileName()
                        Dim fn As String = System.IO.Path.Combine(folder, System.IO.Path.GetFileNameWithoutExtension(rfn) + ".jpg")
                        _PictureFilename = fn
                        ' The link points at a file that is not written yet;
                        ' _UpdateLinkFormatAfterUpdate makes the first capture call Update again
                        ' once the file exists.
                        _Shape.LinkFormat.SourceFullName = _PictureFilename
                        _Shape.LinkFormat.Update()
                        _UpdateLinkFormatAfterUpdate = True

                        ' The design-side object for the same shape is given the new filename as
                        ' well.
                        Dim WI As New DP2010.Design.WebsiteImage(p, Shape, "")
                        WI.PictureFilename = _PictureFilename
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure here is only logged, leaving _PictureFilename as passed in.
            LogMessageToFile("Web URL new error: " & ex.Message)
        End Try
    End Sub

    Private _SlideShowWindow As SlideShowWindow
#Disable Warning IDE1006 ' Naming Styles
    Public WriteOnly Property SlideShowWindow As SlideShowWindow
#Enable Warning IDE1006 ' Naming Styles
        Set(value As SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    Private _URL As String

    Private _PictureFilename As String

    Private _FullScreen As Boolean

    Private _Width As Single

    Private _Height As Single

    Private _Timeout As Single

    Private _Delay As Single

    Private _EnableScripts As Boolean

    Private _EnableJava As Boolean

    Private _EnableActiveX As Boolean

    Private _RefreshContinuously As Boolean

    Private _RefreshRate As Double

    Private _UpdateLinkFormatAfterUpdate As Boolean


    ''' <summary>
    ''' The value is in milliseconds; zero is turned back into 1000 because a System.Timers.Timer
    ''' rejects a zero interval.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
#Disable Warning IDE1006 ' Naming Styles
    Public Property AutoRefreshRate As Double
#Enable Warning IDE1006 ' Naming Styles
        Get
            Return _AutoRefreshRate
        End Get
        Set(value As Double)
            _AutoRefreshRate = value
            If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
        End Set
    End Property

    ''' <summary>
    ''' SetPicture reloads the fill only when the lowercased filename or its timestamp differs from
    ''' these cached values.
    ''' </summary>
    Private _CachedFilename As String = ""
    Private _CachedTimeStamp As Date
    Private _IntelligentRefreshing As Boolean = True
    Private _ParentSlide As PowerPoint.Slide

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Setting True always disposes any running timer and starts a fresh one at AutoRefreshRate, so
    ''' set the rate first; setting False drops the timer, which also stops one started by Alive.
    ''' </summary>
    Public Property AutoRefresh As Boolean
#Enable Warning IDE1006 ' Naming Styles
        Get
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(value As Boolean)
            If value Then
                If _tmr IsNot Nothing Then _tmr.Dispose()
                _tmr = New System.Timers.Timer(AutoRefreshRate)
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

    ''' <summary>
    ''' Runs synchronously: the call returns only after the page is captured, the file is written
    ''' and the shape is replaced.
    ''' </summary>
    Public Sub Apply()
        LogMessageToFile("Web URL Apply ")
        If _Shape IsNot Nothing Then
            If _Designing Then
                If _Shape.Visible <> MsoTriState.msoTrue Then _Shape.Visible = MsoTriState.msoTrue
            End If
            CaptureWebpageThread()
        End If
    End Sub

    ''' <summary>
    ''' Each call starts a new thread that is not tracked, so it does not block timer ticks. Only
    ''' errors raised while starting the thread reach the caller; capture errors are logged inside
    ''' CaptureWebpageThread.
    ''' </summary>
    Public Sub ApplyAsync()
        Try
            If _Shape IsNot Nothing Then
                If _Designing Then
                    If _Shape.Visible <> MsoTriState.msoTrue Then _Shape.Visible = MsoTriState.msoTrue
                End If

                Dim thrd As System.Threading.Thread

                thrd = New System.Threading.Thread(AddressOf CaptureWebpageThread)
                thrd.Start()
            End If
        Catch ex As Exception
            LogMessageToFile("Web URL ApplyAsync error:" & ex.Message)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The declarations use Object, so the converter calls are late bound.
    ''' </summary>
    Private Sub CaptureWebpageThread()
        Dim converter As Object
        Dim wkhtmltopdf As String
        Dim byteArray As Object

        Try
            LogMessageToFile("CaptureWebpageThread saving as " & _PictureFilename)

            Console.WriteLine(Environment.Is64BitProcess)

            NReco.ImageGenerator.License.SetLicenseKey("YOUR_LICENSE_OWNER", "YOUR_LICENSE_KEY")

            ' to use NReco converter we need to specify path to the wkhtmltopdf binary:
            converter = New NReco.ImageGenerator.HtmlToImageConverter
            ' Delay is in seconds and is multiplied by 1000 to make whole milliseconds, so a Delay
            ' of 2 gives "--javascript-delay 2000".
            converter.CustomArgs = "--javascript-delay " & CInt(_Delay * 1000) & "    --debug-javascript"

            ' The tool folder is resolved from the assembly's CodeBase URI, converted to a local
            ' path. The Tools subfolder is then chosen by process bitness.
            wkhtmltopdf = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)

            If Environment.Is64BitProcess Then
                wkhtmltopdf = System.IO.Path.Combine(wkhtmltopdf, "Tools\wkhtmltopdf64")
            Else
                wkhtmltopdf = System.IO.Path.Combine(wkhtmltopdf, "Tools\wkhtmltopdf")
            End If
            converter.ToolPath = wkhtmltopdf

            ' _URL is passed straight to the converter as its input, and the JPEG comes back as a
            ' byte array.
            byteArray = converter.GenerateImageFromFile(_URL, "jpg")

            ' Each capture overwrites the same file, which a linked picture then shows after its
            ' link is updated.
            IO.File.WriteAllBytes(_PictureFilename, byteArray)

            ' This is a one-time relink after the constructor switched to a temp file; clearing
            ' the flag makes later captures skip it.
            If _UpdateLinkFormatAfterUpdate Then
                LogMessageToFile("Web URL " & _URL & " relinking to new filename ")
                _Shape.LinkFormat.Update()
                _UpdateLinkFormatAfterUpdate = False
            End If

            LogMessageToFile("Web URL " & _URL & " saved as temporary image " & _PictureFilename)

            If _Shape IsNot Nothing Then
                ' Only pictures and picture placeholders are rebuilt. For any other shape type,
                ' the file is written but the shape is left as it is.
                If _Shape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Or
                    (_Shape.Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder AndAlso _Shape.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderPicture) Then
                    Dim nv As New System.Collections.Specialized.NameValueCollection
                    Dim cnt As Integer
                    Dim i As Integer

                    ' Tags are indexed from 1 and copied out before PrepareImage deletes the old
                    ' shape. They are then added onto the new one.
                    cnt = _Shape.Tags.Count
                    For i = 1 To cnt
                        Dim key As String
                        Dim value As String
                        key = _Shape.Tags.Name(i)
                        value = _Shape.Tags.Value(i)
                        nv.Add(key, value)
                    Next

                    _Shape = PrepareImage(_PictureFilename)

                    For Each key As String In nv.Keys
                        _Shape.Tags.Add(key, nv.Item(key))
                    Next
                End If
            End If
        Catch ex As Exception
            ' The error is logged under the current shape's name.
            LogMessageToFile("Website URL " & _Shape.Name & " error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the old shape through the Shape property and adds the new picture above it. It copies
    ''' formatting and animation, deletes the old shape and gives the new one the old name and
    ''' stacking position.
    ''' </summary>
    Private Function PrepareImage(fn As String) As Microsoft.Office.Interop.PowerPoint.Shape
        Dim name As String = Shape.Name
        Dim pos As Integer = Shape.ZOrderPosition
        Dim sh As Microsoft.Office.Interop.PowerPoint.Shape

        ' The picture is linked, not embedded, and placed on the old shape's bounds. Without a
        ' parent slide, the shape's own parent (a layout or master) receives it.
        If _ParentSlide IsNot Nothing Then
            sh = _ParentSlide.Shapes.AddPicture(fn, MsoTriState.msoTrue, MsoTriState.msoFalse, Shape.Left, Shape.Top, Shape.Width, Shape.Height)
        Else
            sh = Shape.Parent.Shapes.AddPicture(fn, MsoTriState.msoTrue, MsoTriState.msoFalse, Shape.Left, Shape.Top, Shape.Width, Shape.Height)
        End If

        Try
            ' PickUp/Apply and PickupAnimation/ApplyAnimation can fail for some shape pairs, so
            ' each is tried on its own and a failure is ignored.
            Shape.PickUp()
            sh.Apply()
        Catch
        End Try

        Try
            Shape.PickupAnimation()
            sh.ApplyAnimation()
        Catch
        End Try

        sh.Line.Visible = MsoTriState.msoFalse
        sh.Select(MsoTriState.msoTrue)
        Shape.Delete()
        Shape = sh
        Shape.Name = name
        Try
            ' A new picture lands on top; with old position 3 of 5, it is added at 6 and becomes 5
            ' after the delete. Two sends backward then bring it to 3.
            Do While Shape.ZOrderPosition > pos
                Shape.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendBackward)
            Loop
        Catch ex As Exception

        End Try
        Return Shape
    End Function

    ''' <summary>
    ''' Fills the shape with a picture file or URL. ValueChanged is only ever set to True, so the
    ''' caller must start it at False.
    ''' </summary>
    Private Sub SetPicture(NewValue As String, ByRef ValueChanged As Boolean)
        Try
            LogMessageToFile("Picture " & _Shape.Name & " apply:  becomes " & NewValue)
            If NewValue = "" Then
                If (_Designing = False) Or (GeneratingSnapShotPresentation) Then _Shape.Visible = MsoTriState.msoFalse
                _CachedFilename = ""
                _CachedTimeStamp = #1/1/2000#
            Else
                Dim ts As Date

                ts = #1/1/2000#
                Try
                    ' A URL's timestamp is always the current time, so a URL is reloaded on every
                    ' call. A local file is reloaded only when its last write time changes.
                    If NewValue.ToLower.StartsWith("http://") Or NewValue.ToLower.StartsWith("https://") Then
                        ts = Now.ToUniversalTime
                    Else
                        ts = System.IO.File.GetLastWriteTimeUtc(NewValue)
                    End If
                Catch ex As Exception
                    ' The 1999 value differs from the 2000 reset value, so a file whose time
                    ' cannot be read still loads once after a reset.
                    ts = #1/1/1999#
                End Try

                LogMessageToFile(NewValue.ToLower + " " + _CachedFilename + " " + _CachedTimeStamp.ToString + " " + ts.ToString)
                If NewValue.ToLower <> _CachedFilename Or _CachedTimeStamp <> ts Then
                    _Shape.Fill.UserPicture(NewValue)
                    _CachedFilename = NewValue.ToLower
                    _CachedTimeStamp = ts
                    ValueChanged = True
                    If _Designing = False Then
                        If _Shape.Visible <> MsoTriState.msoTrue Then _Shape.Visible = MsoTriState.msoTrue
                    End If
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Picture " & _Shape.Name & " error: " & ex.Message)
            ' Outside design mode a failed load hides the shape and clears the cache, so the next
            ' call tries again.
            If _Designing = False Then
                _Shape.Visible = MsoTriState.msoFalse
                _CachedFilename = ""
                _CachedTimeStamp = #1/1/2000#
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Breaking the link makes PowerPoint embed the current picture; any error, for example on a
    ''' shape that is not linked, is ignored.
    ''' </summary>
    Public Sub BreakLink()
        Try
            If _Shape IsNot Nothing Then
                _Shape.LinkFormat.BreakLink()
            End If
        Catch
        End Try
    End Sub


#Disable Warning IDE1006 ' Naming Styles
    Public Property Shape As Microsoft.Office.Interop.PowerPoint.Shape
#Enable Warning IDE1006 ' Naming Styles
        Get
            Return _Shape
        End Get
        Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Shape)
            _Shape = value
        End Set
    End Property


    ''' <summary>
    ''' Clears the link source and updates the link on the current shape; the shape must have a
    ''' LinkFormat.
    ''' </summary>
    Public Sub BlankOnSave_Set()

        If _Shape IsNot Nothing Then
                _Shape.LinkFormat.SourceFullName = Nothing
                _Shape.LinkFormat.Update()
            End If
    End Sub
    Private _CaptureThread As System.Threading.Thread
    ''' <summary>
    ''' Every tick starts its own capture thread, unless the previous tick's capture has not finished
    ''' yet: that tick is skipped, so two captures never write the file and replace the shape at once.
    ''' </summary>
    Private Sub _tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmr.Elapsed
        Try
            Dim thrd As System.Threading.Thread

            If _CaptureThread IsNot Nothing AndAlso _CaptureThread.IsAlive Then Exit Sub
            thrd = New System.Threading.Thread(AddressOf CaptureWebpageThread)
            _CaptureThread = thrd
            thrd.Start()
        Catch ex As Exception
                LogMessageToFile("Website URL timer error: " & ex.Message)
        End Try
    End Sub


    Private _Alive As Boolean

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Setting True with continuous refresh replaces any timer with one ticking every RefreshRate
    ''' seconds, so 2.5 gives 2500 ms. Setting False stops and drops the timer, including one
    ''' started by AutoRefresh.
    ''' </summary>
    Public WriteOnly Property Alive As Boolean
#Enable Warning IDE1006 ' Naming Styles
        Set(value As Boolean)
            _Alive = value
            If _Alive Then
                If _RefreshContinuously Then
                    If _tmr IsNot Nothing Then
                        _tmr.Stop()
                        _tmr.Dispose()
                    End If
                    _tmr = New System.Timers.Timer
                    _tmr.Interval = _RefreshRate * 1000
                    _tmr.AutoReset = True
                    _tmr.Start()
                Else
                    ' everything is done when the change happens....these are transitions that change the image
                End If
            Else
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property
End Class
End Namespace
