' Stores a meter shape's settings as string tags on the PowerPoint shape. These cover the source
' column and row, a value range, an enum choosing among rotation, height and width, a multiplier,
' and minimum, maximum and size settings grouped per dimension. Every property reads through
' ReadTag and writes through WriteTag. ClearOtherTags removes tags left by other shape roles that
' share the same prefix. Here ReadTag returns Nothing for any error except a "retry later" one, so
' getters then fall back to their defaults or to 0, False or Nothing.
Imports Microsoft.Office.Interop

Namespace Design
Public Class Meter

  Private _Presentation As PowerPoint.Presentation
  Private _Shape As PowerPoint.Shape

  ''' <summary>
  ''' Leaves no shape attached, so the tag members need the constructor that takes one.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")

    _Presentation = Presentation
    _Shape = Shape

  End Sub

  ''' <summary>
  ''' Scans the tags for the uppercased name. A COM "retry later" error restarts the scan; any other
  ''' error returns Nothing, which callers handle like a missing tag.
  ''' </summary>
  Private Function ReadTag(ByVal TagName As String) As Object

    Do While True
      Try

        For TagNumber As Integer = 1 To _Shape.Tags.Count

          Dim tmpName As String = _Shape.Tags.Name(TagNumber)
          Dim tmpValue As String = _Shape.Tags.Value(TagNumber)

          If tmpName = TagName.ToUpper Then

            Return tmpValue

          End If

        Next

        Exit Do

      Catch eX As Exception

        If eX.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
        Else

          Return Nothing

        End If

      End Try

    Loop

    Return Nothing

  End Function

  ''' <summary>
  ''' Has no retry handling, so a busy-server error propagates through WriteTag.
  ''' </summary>
  Private Function TagExists(ByVal TagName As String) As Boolean

    For TagNumber As Integer = 1 To _Shape.Tags.Count

      Dim tmpName As String = _Shape.Tags.Name(TagNumber)
      Dim tmpValue As String = _Shape.Tags.Value(TagNumber)

      If tmpName = TagName.ToUpper Then

        Return True

      End If

    Next

    Return False

  End Function

  Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)

    ' Deleting before Add keeps a single entry for each name.
    If TagExists(TagName) Then _Shape.Tags.Delete(TagName)
    _Shape.Tags.Add(TagName, TagValue)

  End Sub

  ''' <summary>
  ''' Deletes every tag that carries the shared two-word prefix but not the meter's own third word.
  ''' For example, an image's column tag is removed while the meter's column tag stays. Tags without
  ''' the prefix are left untouched.
  ''' </summary>
  Public Sub ClearOtherTags()

    ' Walks backwards because each Delete shifts the indexes of the tags after it; a forward loop
    ' would skip the tag that follows each deleted one.
    For TagNumber As Integer = _Shape.Tags.Count To 1 Step -1

      Dim tmpName As String = _Shape.Tags.Name(TagNumber)
      If tmpName.StartsWith("PRESENTATIONPOINT DATAPOINT ") And Not tmpName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEMETER ") Then
        _Shape.Tags.Delete(tmpName)
      End If

    Next

  End Sub

#Region "Properties"

  Public Property DataConnectionID As Double
    Get
      ' A missing tag reads as -1.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER DATACONNECTIONID") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER DATACONNECTIONID")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER DATACONNECTIONID", value)
    End Set
  End Property

  Public Property Column As String
    Get
      ' There is no default here, so a missing tag reads as Nothing. Double getters without a
      ' default, such as RowNumber and the range properties below, read a missing tag as 0.
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER COLUMN")
    End Get
    Set(value As String)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER COLUMN", value)
    End Set
  End Property

  Public Property RowNumber As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROWNUMBER")
    End Get
    Set(value As Double)
      ' The Double reaches WriteTag as a string through implicit conversion, formatted in the
      ' current culture.
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROWNUMBER", value)
    End Set
  End Property

#Region "Generic"

  Public Property MinimumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MINIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MINIMUMVALUE", value)
    End Set
  End Property

  Public Property MaximumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MAXIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MAXIMUMVALUE", value)
    End Set
  End Property

  Public Enum enumMeterSetProperty
    ''' <summary>
    ''' The brackets let the keyword serve as a member name. Members are stored as their integer
    ''' values through CInt.
    ''' </summary>
    [Nothing] = 0
    Rotation = 1
    Height = 2
    Width = 3
  End Enum

  Public Property MeterSetProperty As enumMeterSetProperty
    Get
      ' -1 lies outside the four members and marks a choice that was never stored.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER SETPROPERTY") Is Nothing Then Return -1 Else Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER SETPROPERTY")
    End Get
    Set(value As enumMeterSetProperty)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER SETPROPERTY", CInt(value))
    End Set
  End Property

  Public Property Multiplier As Double
    Get
      ' This tag is written and parsed with the invariant culture, unlike the other numeric tags.
      ' So 2.5 is stored as "2.5" and reads back as 2.5 whatever the user's decimal separator is;
      ' a missing tag gives 1.
      If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MULTIPLIER") Is Nothing Then Return 1 Else Return Convert.ToDouble(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MULTIPLIER"), Globalization.CultureInfo.InvariantCulture)
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER MULTIPLIER", value.ToString(Globalization.CultureInfo.InvariantCulture))
    End Set
  End Property

  Public Property SetCaption As Boolean
    Get
      ' Stored as CInt of the Boolean, "-1" or "0". A missing tag or a read error converts from
      ' Nothing to False.
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER SETCAPTION")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER SETCAPTION", CInt(value))
    End Set
  End Property

#End Region

#Region "Width"

  ''' <summary>
  ''' Width range and size settings. Like the height and rotation groups below, a missing value
  ''' reads as 0 and a missing flag reads as False.
  ''' </summary>
  Public Property WidthMinimumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMINIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMINIMUMVALUE", value)
    End Set
  End Property

  Public Property WidthMaximumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMVALUE", value)
    End Set
  End Property

  Public Property WidthMaximumSize As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMSIZE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMSIZE", value)
    End Set
  End Property

  Public Property WidthSetCaption As Boolean
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHSETCAPTION")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHSETCAPTION", CInt(value))
    End Set
  End Property

#End Region

#Region "Height"

  Public Property HeightMinimumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMINIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMINIMUMVALUE", value)
    End Set
  End Property

  Public Property HeightMaximumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMVALUE", value)
    End Set
  End Property

  Public Property HeightMaximumSize As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMSIZE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMSIZE", value)
    End Set
  End Property

  Public Property HeightSetCaption As Boolean
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTSETCAPTION")
    End Get
    Set(value As Boolean)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTSETCAPTION", CInt(value))
    End Set
  End Property

#End Region

#Region "Rotation"

  Public Property RotationMinimumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMVALUE", value)
    End Set
  End Property

  Public Property RotationMaximumValue As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMVALUE")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMVALUE", value)
    End Set
  End Property

  ''' <summary>
  ''' Rotation bounds are kept alongside the rotation value bounds. Missing ones read as 0, so an
  ''' unset pair covers no rotation at all.
  ''' </summary>
  Public Property RotationMinimumRotation As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMROTATION")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMROTATION", value)
    End Set
  End Property

  Public Property RotationMaximumRotation As Double
    Get
      Return ReadTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMROTATION")
    End Get
    Set(value As Double)
      WriteTag("PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMROTATION", value)
    End Set
  End Property

#End Region

#End Region

End Class
End Namespace
