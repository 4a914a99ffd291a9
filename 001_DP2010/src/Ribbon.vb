Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon
Imports System.Windows.Forms
Imports System.Resources
Imports Microsoft.VisualBasic

''' <summary>
''' The designer half of this partial class builds the tabs and controls. This half only forwards
''' each ribbon event to EventHandler, so the button logic stays out of the ribbon.
''' </summary>
Public Class Ribbon

    ''' <summary>
    ''' Each Handles clause binds to a WithEvents field declared in Ribbon.Designer.vb. If a control
    ''' is renamed in the designer, its Handles clause here must be renamed too, or the file will
    ''' not compile.
    ''' </summary>
    Private Sub ButtonPresentationProperties_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationProperties.Click
        EventHandler.ButtonPresentationProperties()
    End Sub

    Private Sub ButtonPresentationSnapshot_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationSnapshot.Click
        EventHandler.ButtonPresentationSnapshot()
    End Sub

    Private Sub ButtonConnections_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonConnections.Click
        EventHandler.ButtonConnections()
    End Sub

    Private Sub ButtonConnectionsRefreshData_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonConnectionsRefreshData.Click
        EventHandler.ButtonConnectionsRefreshData()
    End Sub

    Private Sub ButtonMiscWebsite_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscWebsite.Click
        EventHandler.ButtonMiscWebsite()
    End Sub

    Private Sub ButtonMiscHelp_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscHelp.Click
        EventHandler.ButtonMiscHelp()
    End Sub

    Private Sub ButtonMiscCheckForUpdates_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscCheckForUpdates.Click
        EventHandler.ButtonMiscCheckForUpdates()
    End Sub

    Private Sub ButtonMiscAbout_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscAbout.Click
        EventHandler.ButtonMiscAbout()
    End Sub

    Private Sub ButtonSlideProperties_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonSlideProperties.Click
        EventHandler.ButtonSlideProperties()
    End Sub

    Private Sub ButtonSlideScrolling_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonSlideScrolling.Click
        EventHandler.ButtonSlideScrolling()
    End Sub

    Private Sub ButtonShapesClock_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesClock.Click
        EventHandler.ButtonShapesClock()
    End Sub

    Private Sub ButtonShapesClear_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesClear.Click
        EventHandler.ButtonShapesClear()
    End Sub

    Private Sub ButtonShapesTextbox_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesTextbox.Click
        EventHandler.ButtonShapesTextbox()
    End Sub

    Private Sub ButtonShapesChart_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesChart.Click
        EventHandler.ButtonShapesChart()
    End Sub

    Private Sub ButtonShapesTable_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesTable.Click
        EventHandler.ButtonShapesTable()
    End Sub

    Private Sub ButtonShapesImage_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesImage.Click
        EventHandler.ButtonShapesImage()
    End Sub

    Private Sub ButtonShapesPointer_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesPointer.Click
        EventHandler.ButtonShapesPointer()
    End Sub

    Private Sub ButtonDPSettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonDPSettings.Click
        EventHandler.ButtonDPSettings()
    End Sub

    Private Sub ButtonPresentationInspect_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationInspect.Click
        EventHandler.ButtonPresentationInspect()
    End Sub

    Private Sub ButtonShapesObject_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesObject.Click
        EventHandler.ButtonShapesObject()
    End Sub

    Private Sub ButtonShapesMeter_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesMeter.Click
        EventHandler.ButtonShapesMeter()
    End Sub

    Private Sub ButtonShapesAudio_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesAudio.Click
        EventHandler.ButtonShapesAudio()
    End Sub

    Private Sub ButtonShapesVideo_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesVideo.Click
        EventHandler.ButtonShapesVideo()
    End Sub

    Private Sub ButtonShapesCopy_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesCopy.Click
        EventHandler.ButtonShapesCopy()
    End Sub

    Private Sub ButtonShapesPaste_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesPaste.Click
        EventHandler.ButtonShapesPaste()
    End Sub

    ''' <summary>
    ''' This button starts with Enabled = False in the designer. Clicks only reach this handler
    ''' after something sets Enabled to True.
    ''' </summary>
    Private Sub ButtonShapesPlus1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesPlus1.Click
        EventHandler.ButtonShapesPlus1()
    End Sub

    ''' <summary>
    ''' Like +1, this button starts disabled, so it fires only after being enabled.
    ''' </summary>
    Private Sub ButtonShapesMinus1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesMinus1.Click
        EventHandler.ButtonShapesMinus1()
    End Sub

    Private Sub ButtonShapesColumnPlus1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesColumnPlus1.Click
        EventHandler.ButtonShapesColumnPlus1()
    End Sub

    Private Sub ButtonShapesColumnMinus1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesColumnMinus1.Click
        EventHandler.ButtonShapesColumnMinus1()
    End Sub

    ''' <summary>
    ''' TextChanged fires on every edit, so each accepted value is passed on immediately. Empty or
    ''' non-numeric text, such as "" or "abc", is ignored, and the last number that was set stays in
    ''' effect.
    ''' </summary>
    Private Sub EditBoxRow_TextChanged(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles EditBoxRow.TextChanged
        ' IsNumeric and CDbl both parse with the current culture. Text that passes this check will
        ' therefore convert on the next line without throwing.
        If IsNumeric(EditBoxRow.Text) Then
            ' The value goes through as a Double and is not rounded here. "12" arrives as 12.0,
            ' and "2.5" arrives as 2.5.
            EventHandler.ButtonShapesSetRowNumber(CDbl(EditBoxRow.Text))
        End If
    End Sub

    Private Sub ButtonPresentationSnapshotSaveAs_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationSnapshotSaveAs.Click
        EventHandler.ButtonPresentationSnapshotSaveAs()
    End Sub

    ''' <summary>
    ''' This button sits in a DataPoint group on the built-in Insert tab, which the designer reaches
    ''' through OfficeId "TabInsert". It calls a different method from the Graph button on the
    ''' DataPoint tab, so a change to graph insertion may need to touch both.
    ''' </summary>
    Private Sub ButtonInsertGraph_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonInsertGraph.Click
        EventHandler.ButtonInsertGraph()
    End Sub

    ''' <summary>
    ''' This is the Graph button in the Shapes group. It is separate from ButtonInsertGraph on the
    ''' Insert tab.
    ''' </summary>
    Private Sub ButtonShapesGraph_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonShapesGraph.Click
        EventHandler.ButtonShapesGraph()
    End Sub

    Private Sub ButtonShapesWebImage_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonShapesWebImage.Click
        EventHandler.ButtonShapesWebImage()
    End Sub

End Class
