''' <summary>
''' Dialog for a shape that shows the file the data names: the connection, column and row of the
''' value, and how the file name is completed (Design.Object).
''' </summary>
Public Class ShapeObject
    Inherits ShapeFile

    Public Sub New()
        MyBase.New()
        Me.Name = "ShapeObject"
        Me.Text = "Object"
    End Sub

    Public Property ObjectColumnContains() As Design.Object.enumObjectColumnContains
        Get
            Return CType(ColumnContains, Design.Object.enumObjectColumnContains)
        End Get
        Set(ByVal value As Design.Object.enumObjectColumnContains)
            ColumnContains = value
        End Set
    End Property

    Public Property ObjectColumnContainsFolder() As String
        Get
            Return ColumnContainsFolder
        End Get
        Set(ByVal value As String)
            ColumnContainsFolder = value
        End Set
    End Property

    Public Property ObjectColumnContainsExtension() As String
        Get
            Return ColumnContainsExtension
        End Get
        Set(ByVal value As String)
            ColumnContainsExtension = value
        End Set
    End Property

    Protected Overrides Function Translate(ByVal Value As String) As String
        Return New Design.Object().Translate(Value, ObjectColumnContains, ObjectColumnContainsFolder, ObjectColumnContainsExtension)
    End Function

    Protected Overrides Sub ShowTip()
        ' The tip is shown at most once a session, and never again once the user asks so.
        If modVersionSpecific._ProductCapabilities_ShowFormTips AndAlso My.Settings.ShowTipShapeObject AndAlso modVariables.Instance_ShowTipShapeObject Then
            modVariables.Instance_ShowTipShapeObject = False
            Dim _FormTip As New FormTip
            _FormTip.Tip = "A real-time object shows the file that the value at the data connection names, such as a picture or a document."
            If _FormTip.ShowDialog(Me) = DialogResult.OK AndAlso _FormTip.DoNotShowAnymore Then
                My.Settings.ShowTipShapeObject = False
                My.Settings.Save()
            End If
            _FormTip.Dispose()
        End If
    End Sub

End Class
