' Wraps a PowerPoint shape and works on the data settings stored as its tags. ShapeType reads the
' tag names to find which data element kind the shape holds. The row and column methods then build
' that kind's wrapper over the same presentation and shape and change its RowNumber or Column
' through it, so every change lands in the shape's tags. NextColumn and PreviousColumn step
' through a DataColumnCollection for the column methods. Clear removes all of these settings at
' once, after which ShapeType reports Nothing.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace Design
Public Class Shape
    Private _Presentation As PowerPoint.Presentation
    Private _Shape As PowerPoint.Shape
    Sub New(ByVal Presentation As PowerPoint.Presentation, ByVal Shape As PowerPoint.Shape, Optional ByVal Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
    End Sub

    ''' <summary>
    ''' Removes every tag whose name starts with the shared data prefix, which covers the settings
    ''' of all element kinds; other tags on the shape are kept.
    ''' </summary>
    Public Sub Clear()
        Dim TagName As String
        Dim c As Integer
        ' Walks from the highest index down because deleting a tag shifts the indices of the tags
        ' after it; counting upward would skip the tag that moves into the deleted slot.
        For c = _Shape.Tags.Count To 1 Step -1
            TagName = _Shape.Tags.Name(c)
            If TagName.StartsWith("PRESENTATIONPOINT DATAPOINT ") Then
                _Shape.Tags.Delete(TagName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Data element kinds a shape can carry; Nothing means no recognised settings tag was found.
    ''' </summary>
    Enum enumShapeType
        [Nothing]
        Chart
        Clock
        Image
        Table
        Textbox
        [Object]
        Meter
        Pointer
        Audio
        Video
        Graph
        WebsiteImage
    End Enum
    ''' <summary>
    ''' Returns the kind named by the first tag, in the shape's tag order, whose name starts with
    ''' one of the known kind prefixes. Each prefix ends in a space, so the SHAPEIMAGE prefix does
    ''' not match a SHAPEWEBIMAGE tag.
    ''' </summary>
    ReadOnly Property ShapeType() As enumShapeType
        Get
            Dim TagName As String = ""
            Dim c As Integer = _Shape.Tags.Count
            For i As Integer = 1 To c
                TagName = _Shape.Tags.Name(i)
                If TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPETEXT ") Then
                    ShapeType = enumShapeType.Textbox
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPECLOCK ") Then
                    ShapeType = enumShapeType.Clock
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEIMAGE ") Then
                    ShapeType = enumShapeType.Image
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ") Then
                    ShapeType = enumShapeType.WebsiteImage
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPECHART ") Then
                    ShapeType = enumShapeType.Chart
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ") Then
                    ShapeType = enumShapeType.Graph
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPETABLE ") Then
                    ShapeType = enumShapeType.Table
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEOBJECT ") Then
                    ShapeType = enumShapeType.Object
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEMETER ") Then
                    ShapeType = enumShapeType.Meter
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ") Then
                    ShapeType = enumShapeType.Pointer
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEAUDIO ") Then
                    ShapeType = enumShapeType.Audio
                    Exit Property
                ElseIf TagName.StartsWith("PRESENTATIONPOINT DATAPOINT SHAPEVIDEO ") Then
                    ShapeType = enumShapeType.Video
                    Exit Property
                End If
            Next
            ' Reached when no tag carries a known kind prefix, including when the shape has no
            ' tags at all.
            ShapeType = enumShapeType.Nothing
        End Get
    End Property


    ''' <summary>
    ''' True when the shape carries the settings of one of the data element kinds.
    ''' </summary>
    Public Function DataPointEnabled() As Boolean
        Return ShapeType <> enumShapeType.Nothing
    End Function

    ''' <summary>
    ''' Reports whether the shape's Rotation can be read: any exception from the interop call gives
    ''' false, otherwise true. The value read is not used.
    ''' </summary>
    Public Function CanBeMeter() As Boolean
        Try
            Dim rotation As Double = _Shape.Rotation
            CanBeMeter = True
        Catch ex As Exception
            CanBeMeter = False
        End Try
    End Function

    ''' <summary>
    ''' Each call reads ShapeType, which scans the tags, then creates a fresh wrapper of that kind
    ''' on the same shape. The wrapper keeps no copy, so the increment is read from and written back
    ''' to the shape's tag. Only Audio, Image, Meter, Pointer, Object, Textbox and Video are
    ''' changed; any other kind leaves the tags as they are.
    ''' </summary>
    Public Sub RowNumberPlusOne()
        Select Case ShapeType
            Case enumShapeType.Audio : Dim do1 As New Audio(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Image : Dim do1 As New Image(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Meter : Dim do1 As New Meter(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Pointer : Dim do1 As New Pointer(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Object : Dim do1 As New [Object](_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Textbox : Dim do1 As New Textbox(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.Video : Dim do1 As New Video(_Presentation, _Shape, "") : do1.RowNumber += 1
            Case enumShapeType.WebsiteImage
        End Select
    End Sub
    ''' <summary>
    ''' Lowers the row by one but never below 1: a row of 3 becomes 2, while a row of 1 or any lower
    ''' stored value stays unchanged. The same seven kinds as RowNumberPlusOne are handled.
    ''' </summary>
    Public Sub RowNumberMinusOne()
        Select Case ShapeType
            Case enumShapeType.Audio : Dim do1 As New Audio(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Image : Dim do1 As New Image(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Meter : Dim do1 As New Meter(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Pointer : Dim do1 As New Pointer(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Object : Dim do1 As New [Object](_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Textbox : Dim do1 As New Textbox(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.Video : Dim do1 As New Video(_Presentation, _Shape, "") : If do1.RowNumber > 1 Then do1.RowNumber = do1.RowNumber - 1
            Case enumShapeType.WebsiteImage
        End Select
    End Sub
    ''' <summary>
    ''' Writes Row as given, with no lower limit, to the kind found by ShapeType.
    ''' </summary>
    Public Sub SetRowNumber(Row As Double)
        Select Case ShapeType
            Case enumShapeType.Audio : Dim do1 As New Audio(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Image : Dim do1 As New Image(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Meter : Dim do1 As New Meter(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Pointer : Dim do1 As New Pointer(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Object : Dim do1 As New [Object](_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Textbox : Dim do1 As New Textbox(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.Video : Dim do1 As New Video(_Presentation, _Shape, "") : do1.RowNumber = Row
            Case enumShapeType.WebsiteImage
        End Select
    End Sub

    ''' <summary>
    ''' Moves the stored column to the next one in cols using NextColumn. A Pointer keeps two
    ''' columns and both are moved, each from its own current value.
    ''' </summary>
    Public Sub ColumnPlusOne(cols As System.Data.DataColumnCollection)
        Select Case ShapeType
            Case enumShapeType.Audio
                Dim do1 As New Audio(_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.Image
                Dim do1 As New Image(_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.Meter
                Dim do1 As New Meter(_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.Pointer
                Dim do1 As New Pointer(_Presentation, _Shape, "")
                do1.ColumnX = NextColumn(cols, do1.ColumnX)
                do1.ColumnY = NextColumn(cols, do1.ColumnY)
            Case enumShapeType.Object
                Dim do1 As New [Object](_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.Textbox
                Dim do1 As New Textbox(_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.Video
                Dim do1 As New Video(_Presentation, _Shape, "")
                do1.Column = NextColumn(cols, do1.Column)
            Case enumShapeType.WebsiteImage
        End Select
    End Sub
    ''' <summary>
    ''' Mirror of ColumnPlusOne using PreviousColumn, with the Pointer's X and Y columns each moved
    ''' back.
    ''' </summary>
    Public Sub ColumnMinusOne(cols As System.Data.DataColumnCollection)
        Select Case ShapeType
            Case enumShapeType.Audio
                Dim do1 As New Audio(_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.Image
                Dim do1 As New Image(_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.Meter
                Dim do1 As New Meter(_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.Pointer
                Dim do1 As New Pointer(_Presentation, _Shape, "")
                do1.ColumnX = PreviousColumn(cols, do1.ColumnX)
                do1.ColumnY = PreviousColumn(cols, do1.ColumnY)
            Case enumShapeType.Object
                Dim do1 As New [Object](_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.Textbox
                Dim do1 As New Textbox(_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.Video
                Dim do1 As New Video(_Presentation, _Shape, "")
                do1.Column = PreviousColumn(cols, do1.Column)
            Case enumShapeType.WebsiteImage
        End Select
    End Sub

    ''' <summary>
    ''' Returns the column after the one matching CurrentColumn, compared without regard to case;
    ''' when nothing is stored yet, the first column is returned. With columns A, B, C, a current
    ''' value of b gives C. C, being last, gives back CurrentColumn unchanged, and so does a name
    ''' not in cols.
    ''' </summary>
    Public Function NextColumn(cols As System.Data.DataColumnCollection, CurrentColumn As String) As String
        If CurrentColumn Is Nothing And cols.Count > 0 Then Return cols(0).ColumnName
        Dim bl As Boolean
        For Each c As System.Data.DataColumn In cols
            ' bl turns true at the match, so the next column the loop reaches is the one returned.
            If bl = False Then
                If c.ColumnName.ToUpper = CurrentColumn.ToUpper Then bl = True
            Else
                Return c.ColumnName
            End If
        Next
        Return CurrentColumn
    End Function
    ''' <summary>
    ''' Returns the column before the one matching CurrentColumn, without regard to case, or the
    ''' first column when nothing is stored. With columns A, B, C: B gives A; A gives A, since last
    ''' starts as the first column; a name not in cols gives C, the last column seen.
    ''' </summary>
    Public Function PreviousColumn(cols As System.Data.DataColumnCollection, CurrentColumn As String) As String
        If CurrentColumn Is Nothing And cols.Count > 0 Then Return cols(0).ColumnName
        Dim last As String = cols(0).ColumnName
        For Each column As System.Data.DataColumn In cols
            If column.ColumnName.ToUpper = CurrentColumn.ToUpper Then
                Return last
            End If
            ' last trails one step behind the loop, so at a match it holds the preceding column
            ' name.
            last = column.ColumnName
        Next
        Return last
    End Function
End Class
End Namespace
