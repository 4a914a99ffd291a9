''' <summary>
''' Holds the DataPoint information (the shape's "PRESENTATIONPOINT DATAPOINT " tags) copied from
''' one shape, so that it can be pasted onto another. One instance lives for the whole session
''' (modVariables.FrmCopyDataPointInformation); shown as a dialog, it lists what Paste will write.
''' </summary>
Public Class Copy

    Private Const ccDataPointTagPrefix As String = "PRESENTATIONPOINT DATAPOINT "

    Private ReadOnly _Tags As New List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' True once a shape with DataPoint information has been copied.
    ''' </summary>
    Public ReadOnly Property HasInformation() As Boolean
        Get
            Return _Tags.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Takes the DataPoint tags of Shape, in their order, replacing any earlier copy. A shape
    ''' without DataPoint information leaves nothing to paste.
    ''' </summary>
    Public Sub CopyFrom(ByVal Shape As PowerPoint.Shape)
        _Tags.Clear()
        ListBoxInformation.Items.Clear()
        For i As Integer = 1 To Shape.Tags.Count
            If Shape.Tags.Name(i).StartsWith(ccDataPointTagPrefix) Then
                _Tags.Add(New KeyValuePair(Of String, String)(Shape.Tags.Name(i), Shape.Tags.Value(i)))
                ListBoxInformation.Items.Add(Shape.Tags.Name(i).Substring(ccDataPointTagPrefix.Length))
            End If
        Next
        If HasInformation Then
            LabelCopiedFrom.Text = "DataPoint information copied from " & Shape.Name & ":"
        Else
            LabelCopiedFrom.Text = "No DataPoint information has been copied yet."
        End If
    End Sub

    ''' <summary>
    ''' Replaces the DataPoint information of Shape with the copied tags.
    ''' </summary>
    Public Sub PasteTo(ByVal Shape As PowerPoint.Shape)
        For i As Integer = Shape.Tags.Count To 1 Step -1
            If Shape.Tags.Name(i).StartsWith(ccDataPointTagPrefix) Then Shape.Tags.Delete(Shape.Tags.Name(i))
        Next
        For Each Tag As KeyValuePair(Of String, String) In _Tags
            Shape.Tags.Add(Tag.Key, Tag.Value)
        Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Nothing copied means nothing to paste: the dialog stays open.
        If Not HasInformation Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Copy the DataPoint information of a shape first.", MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Copy_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
