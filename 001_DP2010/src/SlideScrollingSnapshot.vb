' Dialog form whose OK and Cancel buttons each set the matching DialogResult and then close, so a
' caller using ShowDialog gets back the button pressed.
Imports System.Windows.Forms

Public Class SlideScrollingSnapshot

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub SlideScrollingSnapshot_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The window icon is taken from the project's resources each time the form loads.
        Me.Icon = My.Resources.ProductIcon
    End Sub
End Class
