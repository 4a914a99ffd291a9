' Declares a public class, Action, that has no members.
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop.PowerPoint

Public Class Action
End Class
