' Binds a PowerPoint shape to an image chosen from a data column, storing the binding settings as
' string tags on the shape through ReadTag, TagExists and WriteTag. Translate turns a raw cell
' value into an image path by adding an optional folder and extension, depending on which parts
' the column already holds. The constructor works out once whether the shape sits on a master, and
' IsShapeOnMaster returns that result.
Imports Microsoft.Office.Interop

Namespace Design
Public Class Image

  Private _Presentation As PowerPoint.Presentation
  Private _Shape As PowerPoint.Shape
  Private _IsShapeOnMaster As Boolean

  ''' <summary>
  ''' Leaves no shape attached, so the tag-backed members need an instance made with the other
  ''' constructor.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")

    _Presentation = Presentation
    _Shape = Shape
    ' Computed once here; IsShapeOnMaster returns this cached result unchanged.
    _IsShapeOnMaster = modFunctions.IsShapeOnMaster(_Shape)

  End Sub

#Region "Tags"

  ''' <summary>
  ''' Returns the first tag value whose name equals the uppercased request, or Nothing. A COM "retry
  ''' later" error restarts the scan; any other exception is rethrown to the property caller.
  ''' </summary>
  Private Function ReadTag(ByVal TagName As String) As Object

    Do While True
      Try

        For TagNumber As Integer = 1 To _Shape.Tags.Count

          Dim tmpName As String = _Shape.Tags.Name(TagNumber)
          Dim tmpValue As String = _Shape.Tags.Value(TagNumber)

          If tmpName = TagName.ToUpper() Then

            Return tmpValue

          End If

        Next

        Exit Do

      Catch eX As Exception

        If eX.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
        Else

          Throw eX

        End If

      End Try

    Loop

    Return Nothing

  End Function

  Private Function TagExists(ByVal TagName As String) As Boolean

    For TagNumber As Integer = 1 To _Shape.Tags.Count

      Dim tmpName As String = _Shape.Tags.Name(TagNumber)
      Dim tmpValue As String = _Shape.Tags.Value(TagNumber)

      If tmpName = TagName.ToUpper() Then

        Return True

      End If

    Next

    Return False

  End Function

  ''' <summary>
  ''' Removes any tag with that name before adding, so exactly one value remains for it.
  ''' </summary>
  Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)

    If TagExists(TagName) Then _Shape.Tags.Delete(TagName)
    _Shape.Tags.Add(TagName, TagValue)

  End Sub

#End Region

  Public Function IsShapeOnMaster() As Boolean

    Return _IsShapeOnMaster

  End Function

#Region "Properties"

  Public Property DataConnectionID As Double
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE DATACONNECTIONID") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE DATACONNECTIONID")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE DATACONNECTIONID", value)
    End Set
  End Property

  Public Property Column As String
    Get
      ' A missing column reads as an empty string, and a missing row number reads as -1.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMN") Is Nothing Then Return "" Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMN")
    End Get
    Set(value As String)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMN", value)
    End Set
  End Property

  Public Property RowNumber As Double
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE ROWNUMBER") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE ROWNUMBER")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE ROWNUMBER", value)
    End Set
  End Property

  Public Enum enumImageColumnContains
    FolderFilenameExtension = 0
    FolderFilename = 1
    FilenameExtension = 2
    FilenameOnly = 3
  End Enum

  Public Property ImageColumnContains As enumImageColumnContains
    Get
      ' -1 matches none of the four enum members and marks that no choice is stored. If it is
      ' passed to Translate, no case matches and the result is Nothing.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINS") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINS")
    End Get
    Set(value As enumImageColumnContains)
      ' Enum members are stored as their integer values, from "0" to "3".
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINS", CInt(value))
    End Set
  End Property

  Public Property ImageColumnContainsFolder As String
    Get
      ' There is no default, so a missing tag returns Nothing. Translate treats Nothing the same
      ' as an empty folder and adds no prefix.
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSFOLDER")
    End Get
    Set(value As String)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSFOLDER", value)
    End Set
  End Property

  Public Property ImageColumnContainsExtension As String
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSEXTENSION")
    End Get
    Set(value As String)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSEXTENSION", value)
    End Set
  End Property

  Public Property ResizeAfterUpdate As Boolean
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE RESIZEAFTERUPDATE") Is Nothing Then Return False Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE RESIZEAFTERUPDATE")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE RESIZEAFTERUPDATE", CInt(value))
    End Set
  End Property

  Public Property PlayNotification As Boolean
    Get
      ' A missing tag converts from Nothing to False, and a stored "-1" converts to True.
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE PLAYNOTIFICATION")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE PLAYNOTIFICATION", CInt(value))
    End Set
  End Property

  Public Property NotificationSound As String
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE NOTIFICATIONSOUND")
    End Get
    Set(value As String)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE NOTIFICATIONSOUND", value)
    End Set
  End Property

  ''' <summary>
  ''' Builds a full image path from a cell value. Folder and extension are normalised first, then
  ''' the mode decides which of them to add. Any exception, or a mode outside the four members,
  ''' gives Nothing.
  ''' </summary>
  Public Function Translate(ByVal Value As String, ByVal ImageColumnContains As enumImageColumnContains, ByVal ImageColumnContainsFolder As String, ByVal ImageColumnContainsExtension As String) As String

    Try

      ' A hyperlink value is replaced by its display text before any path is built.
      If IsHyperlink(Value) Then Value = HyperlinkDisplayText(Value)

      ' Appends a backslash only when the folder is non-empty, the folder ends with no separator
      ' and the value starts with none. So "img" with "logo.png" becomes "img\logo.png", while
      ' "img/" is left as it is.
      If ImageColumnContainsFolder IsNot Nothing _
      AndAlso ImageColumnContainsFolder <> "" _
      AndAlso (Not ImageColumnContainsFolder.EndsWith("\") _
      And Not ImageColumnContainsFolder.EndsWith("/") _
      And Not Value.StartsWith("\") _
      And Not Value.StartsWith("/")) Then ImageColumnContainsFolder &= "\"

      ' Adds a missing leading dot, so "png" becomes ".png" and ".png" stays unchanged.
      If ImageColumnContainsExtension IsNot Nothing _
      AndAlso ImageColumnContainsExtension <> "" _
      AndAlso Not ImageColumnContainsExtension.StartsWith(".") Then ImageColumnContainsExtension = "." & ImageColumnContainsExtension

      Select Case ImageColumnContains

        Case enumImageColumnContains.FolderFilenameExtension
          Return Value
        Case enumImageColumnContains.FilenameExtension
          Return ImageColumnContainsFolder & Value
        ' With folder "img", value "logo" and extension "png", the result is "img\logo.png".
        Case enumImageColumnContains.FilenameOnly
          Return ImageColumnContainsFolder & Value & ImageColumnContainsExtension
        ' The value already carries its folder, so only the extension is added: "img\logo" becomes
        ' "img\logo.png".
        Case enumImageColumnContains.FolderFilename
          Return Value & ImageColumnContainsExtension

      End Select

    Catch eX As Exception

      Return Nothing

    End Try

    Return Nothing

  End Function

  Public Function Translate(ByVal DataConnectionID As Double, ByVal Column As String, ByVal RowNumber As Double, ByVal ImageColumnContains As enumImageColumnContains, ByVal ImageColumnContainsFolder As String, ByVal ImageColumnContainsExtension As String) As String

    Try

    Catch eX As Exception

      Return Nothing

    End Try

    Return Nothing

  End Function

#End Region

End Class
End Namespace
