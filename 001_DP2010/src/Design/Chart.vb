' Wraps a PowerPoint chart shape and stores its data-filling settings as named tags on that shape,
' so the settings are saved with the presentation. Each public property reads or writes one fixed
' tag name through ReadTag and WriteTag, and the getter returns a fixed default when the tag is
' absent. Values are kept as strings: numbers as their text, and Booleans as the text of CInt,
' which CBool turns back into a Boolean on read. The constructor also records the major version
' number of the host application.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports PresentationPoint


Namespace Design
Public Class Chart

    Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    ''' <summary>
    ''' The shape whose Tags collection holds every setting; all tag helpers assume it is not
    ''' Nothing.
    ''' </summary>
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    Private _PowerPointVersion As Integer

    Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Shape As Microsoft.Office.Interop.PowerPoint.Shape, Optional Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
        If Presentation IsNot Nothing Then
            ' A version string such as "16.0" splits on the dot into "16", which CInt turns into
            ' 16; when Presentation is Nothing the field stays 0.
            Dim str As String() = Presentation.Application.Version.Split(".")
            _PowerPointVersion = CInt(str(0))
        End If
    End Sub

#Region "Tag Functions"
    ''' <summary>
    ''' Scans the shape's tags by index, starting at 1 as PowerPoint collections do, and returns the
    ''' value of the first tag whose name equals the upper-cased argument, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Function ReadTag(TagName As String) As Object
        Dim IsTagNameFound As Boolean = True
        Do While IsTagNameFound
            Try
                For Count As Integer = 1 To _Shape.Tags.Count
                    Dim TagVariableName As String = _Shape.Tags.Name(Count)
                    Dim TagValue As String = _Shape.Tags.Value(Count)
                    If TagVariableName = TagName.ToUpper Then
                        Return TagValue
                    End If
                Next
                ' Reached only after a full scan with no match; ending the loop falls through to
                ' Return Nothing.
                IsTagNameFound = False
            Catch ex As Exception
                ' If a COM call fails with a message containing RPC_E_SERVERCALL_RETRYLATER,
                ' IsTagNameFound stays True and the whole scan starts again from the first tag;
                ' any other exception is rethrown to the caller.
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                Else
                    Throw ex
                End If
            End Try
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same name match as ReadTag but has no busy-retry, so any COM error reaches the
    ''' caller.
    ''' </summary>
    Private Function TagExists(TagName As String) As Boolean

        For Count As Integer = 1 To _Shape.Tags.Count
            Dim TagVariableName As String = _Shape.Tags.Name(Count)
            Dim TagValue As String = _Shape.Tags.Value(Count)
            If TagVariableName = TagName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Deletes an existing tag before adding, so the shape ends up with one tag under this name
    ''' holding the new value.
    ''' </summary>
    Private Sub WriteTag(TagName As String, TagValue As String)
        If TagExists(TagName) = True Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)
    End Sub

#End Region

    ''' <summary>
    ''' Returns -1 when the shape has no connection tag; the setter stores the number as text.
    ''' </summary>
    Public Property DataConnectionID() As Double
        Get
            ' Each getter reads the tag twice, once to test for absence and once to convert it.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART DATACONNECTIONID") Is Nothing Then
                Return -1
            Else
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART DATACONNECTIONID"))
            End If
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART DATACONNECTIONID", value)
        End Set
    End Property

    ''' <summary>
    ''' A missing tag gives 1 for both start positions.
    ''' </summary>
    Public Property StartFillingRowsAt() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGROWSAT") Is Nothing Then
                Return 1
            Else
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGROWSAT"))
            End If
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGROWSAT", value)
        End Set
    End Property

    Public Property StartFillingColumnsAt() As Double
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGCOLUMNSAT") Is Nothing Then
                Return 1
            Else
                Return CDbl(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGCOLUMNSAT"))
            End If
        End Get
        Set(value As Double)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGCOLUMNSAT", value)
        End Set
    End Property

    Public Property CopyColumnNameInFirstRow() As Boolean
        Get
            ' A missing tag means column names are copied.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART COPYCOLUMNNAMES") Is Nothing Then
                Return True
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART COPYCOLUMNNAMES"))
            End If
        End Get
        Set(value As Boolean)
            ' CInt(True) is -1, so True is stored as "-1" and False as "0"; CBool turns "-1" back
            ' into True and "0" into False.
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART COPYCOLUMNNAMES", CInt(value))
        End Set
    End Property

    Public Property AdjustNumberOfRows() As Boolean
        Get
            ' The row, column and switch flags default to False when their tags are absent.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFROWS") Is Nothing Then
                Return False
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFROWS"))
            End If
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFROWS", CInt(value))
        End Set
    End Property

    Public Property AdjustNumberOfColumns() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFCOLUMNS") Is Nothing Then
                Return False
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFCOLUMNS"))
            End If
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFCOLUMNS", CInt(value))
        End Set
    End Property

    Public Property SwitchRowsColumns() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART SWITCHROWSCOLUMNS") Is Nothing Then
                Return False
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART SWITCHROWSCOLUMNS"))
            End If
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART SWITCHROWSCOLUMNS", CInt(value))
        End Set
    End Property

    Public Property ActivateDataSheetWhenUpdating() As Boolean
        Get
            ' Defaults to True when the tag is absent.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ACTIVATEDATASHEETWHENUPDATING") Is Nothing Then
                Return True
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ACTIVATEDATASHEETWHENUPDATING"))
            End If
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART ACTIVATEDATASHEETWHENUPDATING", CInt(value))
        End Set
    End Property


    Public Property ManualDataSelection() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART MANUALDATASELECTION") Is Nothing Then
                Return False
            Else
                Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECHART MANUALDATASELECTION"))
            End If
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECHART MANUALDATASELECTION", CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' 0 when the object was built without a presentation.
    ''' </summary>
    Public ReadOnly Property PowerPointVersion() As Integer
        Get
            Return _PowerPointVersion
        End Get
    End Property
End Class
End Namespace
