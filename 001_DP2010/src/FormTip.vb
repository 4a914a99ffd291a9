''' <summary>
''' Dialog that shows a tip, resizes itself to fit the text, and closes with an OK result so the
''' caller can then read whether the "do not show anymore" box was ticked.
''' </summary>
Public Class FormTip
    Public Property Tip() As String
        Get
            Return Me.LabelTip.Text
        End Get
        Set(ByVal value As String)
            ' The old height is taken before AutoSize and the new text apply, so the form changes
            ' by exactly the label's growth; a label going from 20 to 50 pixels makes the form 30
            ' pixels taller.
            Dim h As Integer = Me.LabelTip.Height
            Me.LabelTip.AutoSize = True
            Me.LabelTip.Text = value
            Me.Height = Me.Height + (Me.LabelTip.Height - h)
        End Set
    End Property

    Public ReadOnly Property DoNotShowAnymore() As Boolean
        Get
            Return Me.CheckBoxDoNotShowAnymore.Checked
        End Get
    End Property


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub FormTip_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub
End Class
