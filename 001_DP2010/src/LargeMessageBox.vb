''' <summary>
''' A message box for text too long for MsgBox (the list of upgrades made to a presentation): the
''' text scrolls in a read-only box that can be selected and copied.
''' </summary>
Public Class LargeMessageBox

    ''' <summary>
    ''' Sets the title and the text; line feeds on their own become line breaks in the box.
    ''' </summary>
    Public Sub Message(ByVal Title As String, ByVal Text As String)
        Me.Text = Title
        TextBoxMessage.Text = Replace(Replace(If(Text, ""), vbCrLf, vbLf), vbLf, vbCrLf)
        TextBoxMessage.SelectionStart = 0
        TextBoxMessage.SelectionLength = 0
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub LargeMessageBox_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
