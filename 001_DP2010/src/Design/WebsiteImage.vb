Imports System.Data.CData.Facebook
Imports nsoftware.IPWorksSSL
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace Design
''' <summary>
''' Settings for a web page snapshot are stored as shape tags named "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE
''' ...". Each getter returns a fixed default while its tag is missing.
''' </summary>
Public Class WebsiteImage
    Private _Presentation As PowerPoint.Presentation
    ''' <summary>
    ''' The shape whose tag collection holds every setting; all reads and writes below go through
    ''' its Tags.
    ''' </summary>
    Private _Shape As PowerPoint.Shape
    Private _IsShapeOnMaster As Boolean

    ''' <summary>
    ''' Leaves _Shape unset, so any property access reaches _Shape.Tags with nothing to read; only
    ''' the three-argument constructor makes the object usable.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, ByVal Tag As String)
        _Presentation = Presentation
        _Shape = Shape
        ' Worked out once here; IsShapeOnMaster later returns this stored value without checking
        ' the shape again.
        _IsShapeOnMaster = modFunctions.IsShapeOnMaster(_Shape)
    End Sub

#Region "Read/Write Tags"
    ''' <summary>
    ''' Unlike the Video version, errors other than RPC_E_SERVERCALL_RETRYLATER are thrown to the
    ''' caller instead of being read as a missing tag.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        Dim Finished As Boolean = False
        ' On a retry-later error the loop starts the scan again from the first tag, with no pause
        ' and no limit on attempts; it ends only by finding the tag, completing a scan, or
        ' throwing.
        While Finished = False
            Try
                Dim TagNameTemp As String
                Dim TagValue As String
                ' Tags are numbered from 1, so the loop runs 1 to Count; with zero tags it does
                ' not run and the function returns Nothing.
                Dim c As Integer = _Shape.Tags.Count
                For i As Integer = 1 To c
                    TagNameTemp = _Shape.Tags.Name(i)
                    TagValue = _Shape.Tags.Value(i)
                    ' Only the requested name is uppercased, so "url" and "URL" look up the same
                    ' stored tag; the first match by position wins.
                    If TagNameTemp = TagName.ToUpper Then
                        Return TagValue
                    End If
                Next
                ' Reached only after a full scan with no match, which ends the loop so the
                ' function returns Nothing.
                Finished = True
            Catch ex As Exception
                ' The error is recognised only by this text in its message; any other failure
                ' leaves ReadTag at once.
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then

                Else
                    Throw ex
                End If
            End Try
        End While
        ' Nothing here means the tag is absent, and each getter checks for it to choose its
        ' default.
        Return Nothing
    End Function
    ''' <summary>
    ''' Same scan as ReadTag but without the retry loop, so a retry-later error here goes straight
    ''' to the caller of WriteTag.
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
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        ' The old tag is removed first so that afterwards the name holds just the new value.
        If TagExists(TagName) Then _Shape.Tags.Delete(TagName)
        _Shape.Tags.Add(TagName, TagValue)
    End Sub
#End Region

    Public Function IsShapeOnMaster() As Boolean
        Return _IsShapeOnMaster
    End Function


    Public Property URL As String
        Get
            ' When the tag exists, ReadTag runs twice, scanning the tags again for the value it
            ' has just found; the same holds for every getter below.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE URL") Is Nothing Then Return "https://www.slideware.example" Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE URL")
        End Get
        Set(ByVal Value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE URL", Value)
        End Set
    End Property


    ''' <summary>
    ''' While no name is stored, every read makes a new random name, so two reads give different
    ''' files until the setter stores one. If the temp folder is missing or WebURL cannot be made,
    ''' the getter returns Nothing.
    ''' </summary>
    Public Property PictureFilename As String
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE PICTUREFILENAME") Is Nothing Then
                Dim myTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp
                If System.IO.Directory.Exists(myTemp) Then
                    ' The folder is kept per application title, giving <Temp>\<Title>\WebURL;
                    ' CreateDirectory also makes the title folder if it is missing.
                    myTemp = myTemp & "\" & My.Application.Info.Title & "\WebURL"
                    If Not System.IO.Directory.Exists(myTemp) Then System.IO.Directory.CreateDirectory(myTemp)
                    ' Checked again because creation may not have produced the folder; if it is
                    ' still missing, the getter falls through and returns Nothing.
                    If System.IO.Directory.Exists(myTemp) Then
                        Dim RandomString As String = Path.GetRandomFileName()
                        ' The random name's own extension is dropped and ".jpg" is used instead,
                        ' so "abc12def.xyz" becomes "abc12def.jpg".
                        Return System.IO.Path.Combine(myTemp, Path.GetFileNameWithoutExtension(RandomString) & ".jpg")
                    End If
                End If
            Else
                ' A stored name is returned as it is, without checking that its folder or file
                ' exists.
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE PICTUREFILENAME")
            End If
        End Get
        Set(ByVal Value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE PICTUREFILENAME", Value)
        End Set
    End Property
    Public Property FullSize As Boolean
        Get
            ' The stored text converts to Boolean on return, so "-1" gives True and "0" gives
            ' False.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE FULLSIZE") Is Nothing Then Return True Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE FULLSIZE")
        End Get
        Set(ByVal Value As Boolean)
            ' True is stored as "-1" and False as "0". On read, any non-zero number converts back
            ' to True.
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE FULLSIZE", CInt(Value))
        End Set
    End Property
    Public Property ImageWidth As Single
        Get
            ' The default snapshot size is 1280 by 800 when no width or height tag is stored.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE WIDTH") Is Nothing Then Return 1280 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE WIDTH")
        End Get
        Set(ByVal Value As Single)
            ' The Single is passed on as text and the getter converts it back, so 1024 is stored
            ' as "1024" and read as 1024.
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE WIDTH", Value)
        End Set
    End Property
    Public Property ImageHeight As Single
        Get
            ' With no tag the height is 800, which pairs with the 1280 default width.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE HEIGHT") Is Nothing Then Return 800 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE HEIGHT")
        End Get
        Set(ByVal Value As Single)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE HEIGHT", Value)
        End Set
    End Property
    Public Property Timeout As Single
        Get
            ' The default of 30 here and the default of 3 for Delay apply only until a value is
            ' written; the setter stores the number as text.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE TIMEOUT") Is Nothing Then Return 30 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE TIMEOUT")
        End Get
        Set(ByVal Value As Single)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE TIMEOUT", Value)
        End Set
    End Property
    Public Property Delay As Single
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE DELAY") Is Nothing Then Return 3 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE DELAY")
        End Get
        Set(ByVal Value As Single)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE DELAY", Value)
        End Set
    End Property
    Public Property EnableScripts As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLESCRIPTS") Is Nothing Then Return True Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLESCRIPTS")
        End Get
        Set(ByVal Value As Boolean)
            ' Uses the same "-1" and "0" encoding as FullSize, and each of the three Enable flags
            ' defaults to True when untagged.
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLESCRIPTS", CInt(Value))
        End Set
    End Property
    Public Property EnableJava As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEJAVA") Is Nothing Then Return True Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEJAVA")
        End Get
        Set(ByVal Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEJAVA", CInt(Value))
        End Set
    End Property
    Public Property EnableActiveX As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEACTIVEX") Is Nothing Then Return True Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEACTIVEX")
        End Get
        Set(ByVal Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEACTIVEX", CInt(Value))
        End Set
    End Property
    Public Property RefreshContinuously As Boolean
        Get
            ' Defaults to True, so an untagged shape is treated as refreshing continuously, at the
            ' default RefreshRate of 30.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHCONTINUOUSLY") Is Nothing Then Return True Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHCONTINUOUSLY")
        End Get
        Set(ByVal Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHCONTINUOUSLY", CInt(Value))
        End Set
    End Property
    Public Property RefreshRate As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHRATE") Is Nothing Then Return 30 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHRATE")
        End Get
        Set(ByVal Value As Double)
            ' The Double is stored as text and converted back on read, so 60 is written as "60"
            ' and read as 60.
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHRATE", Value)
        End Set
    End Property

    Enum enumImageColumnContains
        FolderFilenameExtension
        FolderFilename
        FilenameExtension
        FilenameOnly
    End Enum

End Class
End Namespace
