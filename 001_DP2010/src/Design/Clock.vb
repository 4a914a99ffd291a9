' Stores clock display settings for a PowerPoint shape as tags on that shape, and formats the
' current time, optionally converted to another time zone. The properties read and write fixed tag
' names through tag helpers like the chart wrapper's. Here, though, a missing tag yields Nothing
' for strings and False for the Boolean rather than a chosen default. Every write also calls
' SetDataPointSignature on a Presentation wrapper. Translate uses no fields, so it also works on
' an instance built with the parameterless constructor.
Namespace Design
Public Class Clock

    Private _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape

    ''' <summary>
    ''' Leaves both fields Nothing, so the tag properties cannot be used on such an instance; only
    ''' Translate can.
    ''' </summary>
    Public Sub New()
    End Sub


    Public Sub New(Presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Shape As Microsoft.Office.Interop.PowerPoint.Shape, Optional Tag As String = "")
        _Presentation = Presentation
        _Shape = Shape
    End Sub

#Region "Tag Functions"
    ''' <summary>
    ''' Uses the same busy-retry lookup as the chart wrapper: it rescans while the error message
    ''' contains RPC_E_SERVERCALL_RETRYLATER and rethrows any other exception.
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
                IsTagNameFound = False
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") Then
                Else
                    Throw ex
                End If
            End Try
        Loop
        Return Nothing
    End Function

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
    ''' Replaces the tag, then builds a Presentation around the stored presentation and calls
    ''' SetDataPointSignature; failures in that second step are ignored, so the tag write still
    ''' stands.
    ''' </summary>
    Private Sub WriteTag(TagName As String, TagValue As String)
        If TagExists(TagName) = True Then
            _Shape.Tags.Delete(TagName)
        End If
        _Shape.Tags.Add(TagName, TagValue)

        Try
            Dim presentation As New Presentation(_Presentation, Nothing)
            presentation.SetDataPointSignature()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Public Property FormatCode() As String
        Get
            ' CStr of a missing tag gives Nothing.
            Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK FORMATCODE"))
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK FORMATCODE", value)
        End Set
    End Property

    Public Property CustomFormat() As String
        Get
            Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK CUSTOMFORMAT"))
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK CUSTOMFORMAT", value)
        End Set
    End Property

    Public Property ConvertToTimeZone() As Boolean
        Get
            ' CBool(Nothing) is False, so an absent tag reads as no conversion; the setter stores
            ' CInt(value), which is "-1" or "0".
            Return CBool(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK CONVERTTOTIMEZONE"))
        End Get
        Set(value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK CONVERTTOTIMEZONE", CInt(value))
        End Set
    End Property

    Public Property TimeZone() As String
        Get
            Return CStr(ReadTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK TIMEZONE"))
        End Get
        Set(value As String)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHAPECLOCK TIMEZONE", value)
        End Set
    End Property

    ''' <summary>
    ''' Looks for a system time zone whose DisplayName equals TimeZone exactly. On a match it
    ''' converts local Now into that zone and formats it with f using VB Format; if nothing matches,
    ''' it formats local Now. Any exception returns Nothing.
    ''' </summary>
    Public Function Translate(ByVal f As String, TimeZone As String) As String
        Try

            ' An empty TimeZone skips the search, so the result is simply local time formatted
            ' with f.
            If TimeZone <> "" Then
                For Each info As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones
                    If info.DisplayName = TimeZone Then
                        Return Format(TimeZoneInfo.ConvertTime(Now, info), f)
                    End If
                Next
            End If
            Return Format(Now, f)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
