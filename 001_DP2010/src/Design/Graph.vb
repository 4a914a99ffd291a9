' Keeps a chart shape's data-binding settings as string tags on the PowerPoint shape, so they are
' saved with the presentation rather than held in this object. Each property getter reads through
' ReadTag and each setter writes through WriteTag, which calls TagExists to clear an old value
' first. Getters return a fixed default when the tag is absent and otherwise rely on implicit
' conversion back to Double or Boolean.
Imports Microsoft.Office.Interop

Namespace Design
Public Class Graph

  Private _Presentation As PowerPoint.Presentation
  Private _Shape As PowerPoint.Shape
  Private _PowerPointVersion As Integer

  Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")

    _Presentation = Presentation
    _Shape = Shape

    ' Keeps only the major part of the version string, so "16.0" splits to "16" and becomes 16;
    ' without a presentation the version stays 0.
    If Presentation IsNot Nothing Then _PowerPointVersion = CInt(Presentation.Application.Version().Split(".")(0))

  End Sub

#Region "Tags"

  ''' <summary>
  ''' Returns the value of the first tag whose name equals the uppercased request, or Nothing if
  ''' none matches. A COM "retry later" error, raised while the application is busy, restarts the
  ''' scan from the first tag; any other exception is rethrown.
  ''' </summary>
  Private Function ReadTag(ByVal TagName As String) As Object

    Do While True
      Try

        For TagNumber As Integer = 1 To _Shape.Tags.Count

          Dim tmpName As String = _Shape.Tags.Name(TagNumber)
          Dim tmpValue As String = _Shape.Tags.Value(TagNumber)

          ' Only the requested name is uppercased, so the name returned by Tags.Name must already
          ' be uppercase to match.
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

  ''' <summary>
  ''' Uses the same scan as ReadTag but has no retry handling, so a busy-server error reaches the
  ''' caller of WriteTag.
  ''' </summary>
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

  Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)

    ' Deleting first means the name holds only the new value once Add runs.
    If TagExists(TagName) Then _Shape.Tags.Delete(TagName)
    _Shape.Tags.Add(TagName, TagValue)

  End Sub

#End Region

#Region "Properties"

  Public Property DataConnectionID As Double
    Get
      ' An absent tag reads as -1; otherwise the stored string converts to Double. ReadTag runs
      ' twice when the tag exists.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH DATACONNECTIONID") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH DATACONNECTIONID")
    End Get
    Set(value As Double)
      ' The Double reaches WriteTag as a string through implicit conversion, which uses the
      ' current culture's number format.
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH DATACONNECTIONID", value)
    End Set
  End Property

  Public Property StartFillingRowsAt As Double
    Get
      ' Start positions default to 1 when unset.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGROWSAT") Is Nothing Then Return 1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGROWSAT")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGROWSAT", value)
    End Set
  End Property

  Public Property StartFillingColumnsAt As Double
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGCOLUMNSAT") Is Nothing Then Return 1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGCOLUMNSAT")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGCOLUMNSAT", value)
    End Set
  End Property

  Public Property CopyColumnNameInFirstRow As Boolean
    Get
      ' Boolean setters store CInt(value), so True is saved as "-1" and False as "0". Reading
      ' converts "-1" back to True, "0" to False, and a missing tag to False.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH COPYCOLUMNNAMES") Is Nothing Then Return False Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH COPYCOLUMNNAMES")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH COPYCOLUMNNAMES", CInt(value))
    End Set
  End Property

  Public Property AdjustNumberOfRows As Boolean
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFROWS") Is Nothing Then Return False Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFROWS")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFROWS", CInt(value))
    End Set
  End Property

  Public Property AdjustNumberOfColumns As Boolean
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFCOLUMNS") Is Nothing Then Return False Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFCOLUMNS")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFCOLUMNS", CInt(value))
    End Set
  End Property

  Public Property SwitchRowsColumns As Boolean
    Get
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH SWITCHROWSCOLUMNS") Is Nothing Then Return False Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH SWITCHROWSCOLUMNS")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH SWITCHROWSCOLUMNS", CInt(value))
    End Set
  End Property

#End Region

#Region "ReadOnly Properties"

  Public ReadOnly Property PowerPointVersion As Integer
    Get
      Return _PowerPointVersion
    End Get
  End Property

#End Region

End Class
End Namespace
