' Handles the Shutdown event of the partial Globals class with an empty body.
Option Compare Text
Option Strict On
Imports System
Imports System.Windows.Forms
Imports System.Data.OleDb

Partial Class Globals

    Private Sub Me_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown

    End Sub

End Class
