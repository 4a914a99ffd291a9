''' <summary>
''' Dialog for a shape that plays the video file the data names: the connection, column and row of
''' the value, and how the file name is completed (Design.Video).
''' </summary>
Public Class ShapeVideo
    Inherits ShapeFile

    Public Sub New()
        MyBase.New()
        Me.Name = "ShapeVideo"
        Me.Text = "Video"
    End Sub

    Public Property VideoColumnContains() As Design.Video.enumVideoColumnContains
        Get
            Return CType(ColumnContains, Design.Video.enumVideoColumnContains)
        End Get
        Set(ByVal value As Design.Video.enumVideoColumnContains)
            ColumnContains = value
        End Set
    End Property

    Public Property VideoColumnContainsFolder() As String
        Get
            Return ColumnContainsFolder
        End Get
        Set(ByVal value As String)
            ColumnContainsFolder = value
        End Set
    End Property

    Public Property VideoColumnContainsExtension() As String
        Get
            Return ColumnContainsExtension
        End Get
        Set(ByVal value As String)
            ColumnContainsExtension = value
        End Set
    End Property

    Protected Overrides Function Translate(ByVal Value As String) As String
        Return New Design.Video().Translate(Value, VideoColumnContains, VideoColumnContainsFolder, VideoColumnContainsExtension)
    End Function

    Protected Overrides Sub ShowTip()
        ' The tip is shown at most once a session, and never again once the user asks so.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipShapeVideo AndAlso modVariables.Instance_ShowTipShapeVideo Then
            modVariables.Instance_ShowTipShapeVideo = False
            Dim _FormTip As New FormTip
            _FormTip.Tip = "A real-time video shape plays the video file that the value at the data connection names."
            If _FormTip.ShowDialog(Me) = DialogResult.OK AndAlso _FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeVideo = False
                My.Settings.Save()
            End If
            _FormTip.Dispose()
        End If
    End Sub

End Class
