Imports Microsoft.Office.Core
Imports DP2010.DataServer

''' <summary>
''' The rest of DataPointFramework: the data server of the session, the running slide show, and
''' what the host events do with them.
''' </summary>
Partial Public Class DataPointFramework

    Friend DataServer As Server
    Friend SlideShow As Runtime.Slideshow

    Private Sub StartDataServer()
        DataServer = New Server
    End Sub

    Private Sub StopDataServer()
        SlideShow = Nothing
        DataServer = Nothing
    End Sub

    ''' <summary>
    ''' An opened DataPoint presentation is brought to the current structure, asks for its variables
    ''' when AutoOpenVariables is set and, when its properties ask for it, is refreshed at once, with
    ''' the progress dialog when ShowOpenDialog is set.
    ''' </summary>
    Private Sub AfterPresentationOpen(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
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
                f.Dispose()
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
    Private Sub PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            Dim PresProps As New Presentation(Pres, DataServer)
            If PresProps.DataPointUsed() Then PresProps.SetDataPointSignature()
            If PresProps.BlankOnSave Then PresProps.BlankOnSave_Set()
        Catch ex As Exception
            LogMessageToFile("Error PresentationBeforeSave: " & ex.Message)
        End Try
    End Sub

    Private Sub PresentationSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            Dim PresProps As New Presentation(Pres, DataServer)
            If PresProps.BlankOnSave Then PresProps.BlankOnSave_Restore()
        Catch ex As Exception
            LogMessageToFile("Error PresentationSave: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The presentation's data is dropped from the data server once it is really closed.
    ''' </summary>
    Private Sub PresentationCloseFinal(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            DataServer.RemoveServer(New Presentation(Pres, DataServer).Name)
        Catch ex As Exception
            LogMessageToFile("Error PresentationCloseFinal: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A slide show gets its own runtime object, which binds the data shapes to the data server.
    ''' </summary>
    Private Sub SlideShowBegin(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        Try
            SlideShow = New Runtime.Slideshow
            SlideShow.StartSlideShow(Wn, DataServer)
        Catch ex As Exception
            LogMessageToFile("Error SlideShowBegin: " & ex.Message)
        End Try
    End Sub

    Private Sub SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        If Not SlideShow Is Nothing Then SlideShow.SlideShowNextSlide(Wn)
    End Sub

    Private Sub SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Try
            If Not SlideShow Is Nothing Then SlideShow.StopSlideShow(Pres)
        Catch ex As Exception
            LogMessageToFile("Error SlideShowEnd: " & ex.Message)
        Finally
            SlideShow = Nothing
        End Try
    End Sub

End Class
