' Attaches an empty handler to the Ribbon's Load event, so loading the ribbon runs no code of its
' own here.
Imports Microsoft.Office.Tools.Ribbon
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class Ribbon

    Private Sub Ribbon_Load(ByVal sender As System.Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load

    End Sub

End Class
