' Relays PowerPoint add-in lifecycle and application events to one DataPointFramework instance
' held in DPFW, which is declared outside this class. Startup creates and starts that instance.
' Each event handler then passes its PowerPoint arguments to the matching PowerPoint_ method on
' DPFW. Every handler first checks DPFW for Nothing, so events that arrive before Startup has
' assigned it are dropped. Shutdown is forwarded, but DPFW is never cleared here.
Imports DP2010.DataPointFramework.Utils
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Microsoft.VisualStudio.Tools.Applications
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Interop

Public NotInheritable Class DataPoint

    ''' <summary>
    ''' The instance is built only when DPFW is still Nothing, so an existing framework is reused
    ''' rather than replaced. DPFW is assigned before its Startup runs, so it is already non-null
    ''' while that Startup executes.
    ''' </summary>
    Private Sub DataPoint_Startup() Handles Me.Startup
        If DPFW Is Nothing Then
            DPFW = New DataPointFramework
            DPFW.Startup()
        End If

    End Sub

    ''' <summary>
    ''' Only the framework's own Shutdown is called. DPFW keeps its reference, so a later Startup in
    ''' the same process would find it set and would not create or start a new instance.
    ''' </summary>
    Private Sub DataPoint_Shutdown() Handles Me.Shutdown
        If Not DPFW Is Nothing Then DPFW.Shutdown()


    End Sub

    ''' <summary>
    ''' This handler shows the pattern every handler below follows: forward the event arguments
    ''' unchanged when DPFW exists, otherwise do nothing.
    ''' </summary>
    Private Sub Application_AfterNewPresentation(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.AfterNewPresentation

        If Not DPFW Is Nothing Then DPFW.PowerPoint_AfterNewPresentation(Pres)


    End Sub

    Private Sub Application_AfterPresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.AfterPresentationOpen

        If Not DPFW Is Nothing Then DPFW.PowerPoint_AfterPresentationOpen(Pres)


    End Sub

    Private Sub Application_NewPresentation(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.NewPresentation

        If Not DPFW Is Nothing Then DPFW.PowerPoint_NewPresentation(Pres)


    End Sub

    Private Sub Application_PresentationClose(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.PresentationClose

        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationClose(Pres)


    End Sub

    Private Sub Application_PresentationCloseFinal(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.PresentationCloseFinal

        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationCloseFinal(Pres)


    End Sub

    Private Sub Application_PresentationNewSlide(ByVal Sld As Microsoft.Office.Interop.PowerPoint.Slide) Handles Application.PresentationNewSlide

        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationNewSlide(Sld)


    End Sub

    Private Sub Application_PresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.PresentationOpen

        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationOpen(Pres)


    End Sub

    ''' <summary>
    ''' Window activation events pass both the presentation and its document window, so the
    ''' framework can tell which window of which presentation changed.
    ''' </summary>
    Private Sub Application_WindowActivate(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Wn As Microsoft.Office.Interop.PowerPoint.DocumentWindow) Handles Application.WindowActivate

        If Not DPFW Is Nothing Then DPFW.PowerPoint_WindowActivate(Pres, Wn)


    End Sub

    Private Sub Application_WindowDeactivate(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Wn As Microsoft.Office.Interop.PowerPoint.DocumentWindow) Handles Application.WindowDeactivate

        If Not DPFW Is Nothing Then DPFW.PowerPoint_WindowDeactivate(Pres, Wn)


    End Sub


    ''' <summary>
    ''' Only the new Selection is forwarded, without the window or presentation it belongs to.
    ''' </summary>
    Private Sub Application_WindowSelectionChange(ByVal Sel As Microsoft.Office.Interop.PowerPoint.Selection) Handles Application.WindowSelectionChange

        If Not DPFW Is Nothing Then DPFW.PowerPoint_WindowSelectionChange(Sel)


    End Sub

    Private Sub Application_SlideShowBegin(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow) Handles Application.SlideShowBegin

        If Not DPFW Is Nothing Then DPFW.PowerPoint_SlideShowBegin(Wn)


    End Sub

    Private Sub Application_SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.SlideShowEnd

        If Not DPFW Is Nothing Then DPFW.PowerPoint_SlideShowEnd(Pres)


    End Sub

    Private Sub Application_SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow) Handles Application.SlideShowNextSlide

        If Not DPFW Is Nothing Then DPFW.PowerPoint_SlideShowNextSlide(Wn)


    End Sub

    ''' <summary>
    ''' Only Pres is forwarded, not the ByRef Cancel flag. The framework therefore cannot cancel the
    ''' save, and Cancel keeps the value PowerPoint supplied.
    ''' </summary>
    Private Sub Application_PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef Cancel As Boolean) Handles Application.PresentationBeforeSave
        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationBeforeSave(Pres)
    End Sub

    ''' <summary>
    ''' This runs after the save, so the framework sees the presentation both before and after each
    ''' save.
    ''' </summary>
    Private Sub Application_PresentationSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles Application.PresentationSave
        If Not DPFW Is Nothing Then DPFW.PowerPoint_PresentationSave(Pres)

    End Sub

End Class
