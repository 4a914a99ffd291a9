''' <summary>
''' Dialog for a shape that plays the sound file the data names: the connection, column and row of
''' the value, and how the file name is completed (Design.Audio).
''' </summary>
Public Class ShapeAudio
    Inherits ShapeFile

    Public Sub New()
        MyBase.New()
        Me.Name = "ShapeAudio"
        Me.Text = "Audio"
    End Sub

    Public Property AudioColumnContains() As Design.Audio.enumAudioColumnContains
        Get
            Return CType(ColumnContains, Design.Audio.enumAudioColumnContains)
        End Get
        Set(ByVal value As Design.Audio.enumAudioColumnContains)
            ColumnContains = value
        End Set
    End Property

    Public Property AudioColumnContainsFolder() As String
        Get
            Return ColumnContainsFolder
        End Get
        Set(ByVal value As String)
            ColumnContainsFolder = value
        End Set
    End Property

    Public Property AudioColumnContainsExtension() As String
        Get
            Return ColumnContainsExtension
        End Get
        Set(ByVal value As String)
            ColumnContainsExtension = value
        End Set
    End Property

    Protected Overrides Function Translate(ByVal Value As String) As String
        Return New Design.Audio().Translate(Value, AudioColumnContains, AudioColumnContainsFolder, AudioColumnContainsExtension)
    End Function

    Protected Overrides Sub ShowTip()
        ' The tip is shown at most once a session, and never again once the user asks so.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipShapeAudio AndAlso modVariables.Instance_ShowTipShapeAudio Then
            modVariables.Instance_ShowTipShapeAudio = False
            Dim _FormTip As New FormTip
            _FormTip.Tip = "A real-time audio shape plays the sound file that the value at the data connection names."
            If _FormTip.ShowDialog(Me) = DialogResult.OK AndAlso _FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeAudio = False
                My.Settings.Save()
            End If
            _FormTip.Dispose()
        End If
    End Sub

End Class
