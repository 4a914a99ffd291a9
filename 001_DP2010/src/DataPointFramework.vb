Imports Microsoft.Office.Core
Imports DP2010.DataServer

''' <summary>
''' The add-in's framework object. DataPoint creates it at Startup and hands it every host event.
''' It holds the vendor library (PPLIB), the one data server of the session and the running slide
''' show.
''' </summary>
Public Module modDataPointFramework
    Public DPFW As DataPointFramework
End Module

Public Class DataPointFramework

    Friend DataServer As Server
    Friend SlideShow As Runtime.Slideshow

    ''' <summary>
    ''' Helpers the event handlers and the ribbon share.
    ''' </summary>
    Public NotInheritable Class Utils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The host's active presentation, or Nothing when no presentation is open.
        ''' </summary>
        Public Shared Function ActivePresentation() As Microsoft.Office.Interop.PowerPoint.Presentation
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
                Dim Sel As Microsoft.Office.Interop.PowerPoint.Selection = Globals.DataPoint.Application.ActiveWindow.Selection
                If Sel.Type = Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionShapes AndAlso Sel.ShapeRange.Count = 1 Then Return Sel.ShapeRange(1)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

    End Class

    Public Sub Startup()
        PPLIB = New PresentationPoint.Library.Application(_ProgramGroupName)
        SyncLock (PPLIB.Logging)
            LogMessageToFile("Startup " & _ProgramName & " in host version " & Globals.DataPoint.Application.Version)
        End SyncLock
        DataServer = New Server
    End Sub

    Public Sub Shutdown()
        SyncLock (PPLIB.Logging)
            LogMessageToFile("Shutdown " & _ProgramName)
        End SyncLock
        If Not SlideShow Is Nothing Then SlideShow = Nothing
        DataServer = Nothing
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

    ''' <summary>
    ''' An opened DataPoint presentation is brought to the current structure, asks for its variables
    ''' when AutoOpenVariables is set and, when its properties ask for it, is refreshed at once, with
    ''' the progress dialog when ShowOpenDialog is set.
    ''' </summary>
    Public Sub PowerPoint_AfterPresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            LogMessageToFile("AfterPresentationOpen " & Pres.FullName)
            Dim PresProps As New Presentation(Pres, DataServer)
            If Not PresProps.DataPointEnabled() Then Exit Sub
            PresProps.CheckForPresentationUpdates()
            If PresProps.AutoOpenVariables Then
                Dim f As New PresentationVariables
                f.Variables = PresProps.Variables
                f.AutoOpenVariables = True
                If f.ShowDialog() = DialogResult.OK Then
                    PresProps.Variables = f.Variables
                    PresProps.AutoOpenVariables = f.AutoOpenVariables
                End If
            End If
            If PresProps.RefreshAfterOpening Then
                DataServer.AddServer(PresProps)
                If PresProps.ShowOpenDialog Then
                    EventHandler.ButtonConnectionsRefreshData()
                Else
                    PresProps.Refresh()
                End If
            End If
        Catch ex As Exception
            LogMessageToFile("Error AfterPresentationOpen: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Before a save the DataPoint signature is written, and the data shapes are blanked when
    ''' BlankOnSave is set; PowerPoint_PresentationSave fills them again.
    ''' </summary>
    Public Sub PowerPoint_PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            Dim PresProps As New Presentation(Pres, DataServer)
            If PresProps.DataPointUsed() Then PresProps.SetDataPointSignature()
            If PresProps.BlankOnSave Then PresProps.BlankOnSave_Set()
        Catch ex As Exception
            LogMessageToFile("Error PresentationBeforeSave: " & ex.Message)
        End Try
    End Sub

    Public Sub PowerPoint_PresentationSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            LogMessageToFile("PresentationSave " & Pres.FullName)
            Dim PresProps As New Presentation(Pres, DataServer)
            If PresProps.BlankOnSave Then PresProps.BlankOnSave_Restore()
        Catch ex As Exception
            LogMessageToFile("Error PresentationSave: " & ex.Message)
        End Try
    End Sub

    Public Sub PowerPoint_PresentationClose(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        LogMessageToFile("PresentationClose " & Pres.FullName)
    End Sub

    ''' <summary>
    ''' The presentation's data is dropped from the data server once it is really closed.
    ''' </summary>
    Public Sub PowerPoint_PresentationCloseFinal(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            LogMessageToFile("PresentationCloseFinal " & Pres.FullName)
            DataServer.RemoveServer(New Presentation(Pres, DataServer).Name)
        Catch ex As Exception
            LogMessageToFile("Error PresentationCloseFinal: " & ex.Message)
        End Try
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
    ''' single DataPoint shape is selected.
    ''' </summary>
    Public Sub PowerPoint_WindowSelectionChange(ByVal Sel As Microsoft.Office.Interop.PowerPoint.Selection)
        Try
            Dim Shp As Microsoft.Office.Interop.PowerPoint.Shape = Utils.SelectedShape()
            Dim IsDataPointShape As Boolean = False
            If Not Shp Is Nothing Then
                IsDataPointShape = (New Design.Shape(Utils.ActivePresentation(), Shp, "").ShapeType <> Design.Shape.enumShapeType.[Nothing])
            End If
            With Globals.Ribbons.Ribbon1
                .ButtonShapesPlus1.Enabled = IsDataPointShape
                .ButtonShapesMinus1.Enabled = IsDataPointShape
                .EditBoxRow.Enabled = IsDataPointShape
            End With
        Catch ex As Exception
            LogMessageToFile("Error WindowSelectionChange: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A slide show gets its own runtime object, which binds the data shapes to the data server.
    ''' </summary>
    Public Sub PowerPoint_SlideShowBegin(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        Try
            SlideShow = New Runtime.Slideshow
            SlideShow.StartSlideShow(Wn, DataServer)
        Catch ex As Exception
            LogMessageToFile("Error SlideShowBegin: " & ex.Message)
        End Try
    End Sub

    Public Sub PowerPoint_SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        If Not SlideShow Is Nothing Then SlideShow.SlideShowNextSlide(Wn)
    End Sub

    Public Sub PowerPoint_SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            If Not SlideShow Is Nothing Then SlideShow.StopSlideShow(Pres)
        Catch ex As Exception
            LogMessageToFile("Error SlideShowEnd: " & ex.Message)
        Finally
            SlideShow = Nothing
        End Try
    End Sub

End Class
