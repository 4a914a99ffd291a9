''' <summary>
''' The program's name, version and maker, and, where the edition shows it, whether this copy is
''' licensed (as the library's licence check answers; nothing here changes that answer).
''' </summary>
Public Class About

    Private Sub About_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
        PictureBoxProductIcon.Image = My.Resources.ProductIcon.ToBitmap
        Me.Text = "About " & _ProgramName
        LabelProgramName.Text = _ProgramName
        LabelVersion.Text = "Version " & GetType(About).Assembly.GetName.Version.ToString
        LabelCompany.Text = _ProgramCompany
        LabelLicense.Visible = _ProductCapabilities_DisplayLicenseInfo
        LabelLicense.Text = If(PPLIB IsNot Nothing AndAlso PPLIB.Licensing.IsLicensed, "Licensed copy", "Evaluation copy")
        LabelLogFolder.Text = If(PPLIB Is Nothing, "", "Log folder: " & PPLIB.Logging.LogFolder)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
