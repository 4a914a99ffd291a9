Imports Microsoft.Office.Core

''' <summary>
''' The add-in's framework object. DataPoint creates it at Startup and hands it every host event.
''' It holds the vendor library (PPLIB); DataPointFramework.DataServerAndSlideShow.vb adds the
''' data server of the session and the running slide show, and each handler's work on them.
''' </summary>
Public Module modDataPointFramework
    ''' <summary>
    ''' Module-level, so the event wiring and the ribbon reach the framework object through this one
    ''' name instead of passing it around.
    ''' </summary>
    Public DPFW As DataPointFramework
End Module

Partial Public Class DataPointFramework

    ''' <summary>
    ''' Helpers the event handlers and the ribbon share.
    ''' </summary>
    Public NotInheritable Class Utils

        ''' <summary>
        ''' The private constructor keeps Utils from being instantiated; it is used only through its
        ''' shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The host's active presentation, or Nothing when no presentation is open.
        ''' </summary>
        Public Shared Function ActivePresentation() As Microsoft.Office.Interop.PowerPoint.Presentation
            ' Reading ActivePresentation raises a COM error when no presentation is open; the
            ' catch turns that into Nothing, so callers test for Nothing instead of handling
            ' exceptions.
            Try
                Return Globals.DataPoint.Application.ActivePresentation
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The single shape selected in the active window, or Nothing.
        ''' </summary>
        Public Shared Function SelectedShape() As Microsoft.Office.Interop.PowerPoint.Shape
            Try
                ' ActiveWindow can also throw, for example with no document window open; the empty
                ' catch below maps that to Nothing as well.
                Dim Sel As Microsoft.Office.Interop.PowerPoint.Selection = Globals.DataPoint.Application.ActiveWindow.Selection
                ' Only exactly one selected shape qualifies. Two shapes, a slide selection, or
                ' text being edited inside a shape (ppSelectionText) all fall through to Nothing.
                If Sel.Type = Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionShapes AndAlso Sel.ShapeRange.Count = 1 Then Return Sel.ShapeRange(1)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

    End Class

    Partial Private Sub StartDataServer()
    End Sub
    Partial Private Sub StopDataServer()
    End Sub
    Partial Private Sub AfterPresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub
    Partial Private Sub PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub
    Partial Private Sub PresentationSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub
    Partial Private Sub PresentationCloseFinal(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub
    Partial Private Sub SlideShowBegin(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
    End Sub
    Partial Private Sub SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
    End Sub
    Partial Private Sub SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub

    Public Sub Startup()
        ' PPLIB must exist before anything logs, because the SyncLock below locks on PPLIB.Logging
        ' and a SyncLock on Nothing throws.
        PPLIB = New PresentationPoint.Library.Application(_ProgramGroupName)
        SyncLock (PPLIB.Logging)
            LogMessageToFile("Startup " & _ProgramName & " in host version " & Globals.DataPoint.Application.Version)
        End SyncLock
        ' Runs after the library and logging are ready. The open, save and close handlers pass the
        ' server created here into each Presentation they build.
        StartDataServer()
    End Sub

    Public Sub Shutdown()
        ' Shutdown assumes Startup has run: PPLIB is not checked for Nothing before its Logging
        ' object is locked.
        SyncLock (PPLIB.Logging)
            LogMessageToFile("Shutdown " & _ProgramName)
        End SyncLock
        ' StopDataServer clears the slide show before the data server, so no runtime object is
        ' left holding a server that is gone.
        StopDataServer()
    End Sub

    Public Sub PowerPoint_NewPresentation(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("NewPresentation " & Pres.Name)
    End Sub

    Public Sub PowerPoint_AfterNewPresentation(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("AfterNewPresentation " & Pres.Name)
    End Sub

    Public Sub PowerPoint_PresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationOpen " & Pres.FullName)
    End Sub

    Public Sub PowerPoint_AfterPresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("AfterPresentationOpen " & Pres.FullName)
        ' Each host event is logged first and then handed to a partial method. A partial method
        ' with no implementing part compiles to no call at all.
        AfterPresentationOpen(Pres)
    End Sub

    Public Sub PowerPoint_PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationBeforeSave " & Pres.FullName)
        PresentationBeforeSave(Pres)
    End Sub

    Public Sub PowerPoint_PresentationSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationSave " & Pres.FullName)
        PresentationSave(Pres)
    End Sub

    ''' <summary>
    ''' Only logged here. The presentation's data stays on the data server until
    ''' PresentationCloseFinal.
    ''' </summary>
    Public Sub PowerPoint_PresentationClose(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationClose " & Pres.FullName)
    End Sub

    Public Sub PowerPoint_PresentationCloseFinal(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationCloseFinal " & Pres.FullName)
        PresentationCloseFinal(Pres)
    End Sub

    Public Sub PowerPoint_PresentationNewSlide(ByVal Sld As Microsoft.Office.Interop.PowerPoint.Slide)
        LogMessageToFile("PresentationNewSlide " & Sld.SlideIndex)
    End Sub

    Public Sub PowerPoint_WindowActivate(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Wn As Microsoft.Office.Interop.PowerPoint.DocumentWindow)
        LogMessageToFile("WindowActivate " & Pres.FullName)
    End Sub

    Public Sub PowerPoint_WindowDeactivate(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Wn As Microsoft.Office.Interop.PowerPoint.DocumentWindow)
        LogMessageToFile("WindowDeactivate " & Pres.FullName)
    End Sub

    ''' <summary>
    ''' The ribbon's row buttons (+1, -1 and the row box) start disabled; they are enabled while a
    ''' single DataPoint shape of a kind with a row number is selected.
    ''' </summary>
    Public Sub PowerPoint_WindowSelectionChange(ByVal Sel As Microsoft.Office.Interop.PowerPoint.Selection)
        Try
            ' No selection, several shapes or an error all give Nothing, which leaves HasRow False
            ' and disables the row controls.
            Dim Shp As Microsoft.Office.Interop.PowerPoint.Shape = Utils.SelectedShape()
            Dim HasRow As Boolean = False
            If Not Shp Is Nothing Then
                ' Any shape type not listed in this Case, or a shape that is not a DataPoint
                ' shape, leaves HasRow False.
                Select Case New Design.Shape(Utils.ActivePresentation(), Shp, "").ShapeType
                    Case Design.Shape.enumShapeType.Audio, Design.Shape.enumShapeType.Image, Design.Shape.enumShapeType.Meter,
                         Design.Shape.enumShapeType.Pointer, Design.Shape.enumShapeType.Object, Design.Shape.enumShapeType.Textbox,
                         Design.Shape.enumShapeType.Video
                        HasRow = True
                End Select
            End If
            ' All three row controls are set from the one flag, so they never disagree. If an
            ' exception occurs before this point, they keep their previous state and only a log
            ' line is written.
            With Globals.Ribbons.Ribbon1
                .ButtonShapesPlus1.Enabled = HasRow
                .ButtonShapesMinus1.Enabled = HasRow
                .EditBoxRow.Enabled = HasRow
            End With
        Catch ex As Exception
            LogMessageToFile("Error WindowSelectionChange: " & ex.Message)
        End Try
    End Sub

    Public Sub PowerPoint_SlideShowBegin(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        ' A new Slideshow object replaces any earlier one.
        SlideShowBegin(Wn)
    End Sub

    Public Sub PowerPoint_SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        ' Ignored when SlideShowBegin did not leave a slide show, for instance after it failed.
        SlideShowNextSlide(Wn)
    End Sub

    Public Sub PowerPoint_SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        ' The slide show reference is cleared even if stopping fails, so a later NextSlide event
        ' does nothing.
        SlideShowEnd(Pres)
    End Sub

End Class
