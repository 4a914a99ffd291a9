''' <summary>
''' Ribbon for PowerPoint presentation windows, built by the designer. It keeps no state of its own,
''' and every Click handler below forwards to the member of the same name on EventHandler.
''' </summary>
Public Class Ribbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' Passing Nothing for container gives the same ribbon as the parameterless constructor, only
    ''' with no container that will later dispose it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass calls this class's own parameterless constructor, so the controls are created
        ' before the container takes the ribbon.
        MyClass.New()
        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            ' The container takes over disposal, so the ribbon is disposed together with the
            ' container.
            container.Add(Me)
        End If

    End Sub

    ''' <summary>
    ''' The other constructor chains here through MyClass.New, so this is the one place where the
    ''' factory is handed over and the controls are built.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' The base class must get the ribbon factory first, because InitializeComponent builds
        ' every tab, group and button through Me.Factory.
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the component list
        ' throws.
        Try
            ' When disposing is False, the call comes from a finalizer, and other managed objects
            ' must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The same disposing flag is passed on, so the base class also skips managed cleanup
            ' when it is called from a finalizer.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabDataPoint = Me.Factory.CreateRibbonTab
        Me.GroupPresentation = Me.Factory.CreateRibbonGroup
        Me.GroupDataConnections = Me.Factory.CreateRibbonGroup
        Me.GroupSlide = Me.Factory.CreateRibbonGroup
        Me.GroupShapes = Me.Factory.CreateRibbonGroup
        Me.GroupMiscellaneous = Me.Factory.CreateRibbonGroup
        Me.Separator1 = Me.Factory.CreateRibbonSeparator
        Me.ButtonPresentationProperties = Me.Factory.CreateRibbonButton
        Me.ButtonPresentationInspect = Me.Factory.CreateRibbonButton
        Me.ButtonPresentationSnapshot = Me.Factory.CreateRibbonButton
        Me.ButtonConnections = Me.Factory.CreateRibbonButton
        Me.ButtonConnectionsRefreshData = Me.Factory.CreateRibbonButton
        Me.ButtonSlideProperties = Me.Factory.CreateRibbonButton
        Me.ButtonSlideScrolling = Me.Factory.CreateRibbonButton
        Me.ButtonShapesChart = Me.Factory.CreateRibbonButton
        Me.ButtonShapesClock = Me.Factory.CreateRibbonButton
        Me.ButtonShapesImage = Me.Factory.CreateRibbonButton
        Me.ButtonShapesObject = Me.Factory.CreateRibbonButton
        Me.ButtonShapesTable = Me.Factory.CreateRibbonButton
        Me.ButtonShapesTextbox = Me.Factory.CreateRibbonButton
        Me.ButtonShapesClear = Me.Factory.CreateRibbonButton
        Me.ButtonShapesMeter = Me.Factory.CreateRibbonButton
        Me.ButtonDPSettings = Me.Factory.CreateRibbonButton
        Me.ButtonMiscWebsite = Me.Factory.CreateRibbonButton
        Me.ButtonMiscHelp = Me.Factory.CreateRibbonButton
        Me.ButtonMiscCheckForUpdates = Me.Factory.CreateRibbonButton
        Me.ButtonMiscAbout = Me.Factory.CreateRibbonButton
        Me.TabDataPoint.SuspendLayout()
        Me.GroupPresentation.SuspendLayout()
        Me.GroupDataConnections.SuspendLayout()
        Me.GroupSlide.SuspendLayout()
        Me.GroupShapes.SuspendLayout()
        Me.GroupMiscellaneous.SuspendLayout()
        '
        'TabDataPoint
        '
        Me.TabDataPoint.Groups.Add(Me.GroupPresentation)
        Me.TabDataPoint.Groups.Add(Me.GroupDataConnections)
        Me.TabDataPoint.Groups.Add(Me.GroupSlide)
        Me.TabDataPoint.Groups.Add(Me.GroupShapes)
        Me.TabDataPoint.Groups.Add(Me.GroupMiscellaneous)
        Me.TabDataPoint.Label = "DataPoint"
        Me.TabDataPoint.Name = "TabDataPoint"
        '
        'GroupPresentation
        '
        Me.GroupPresentation.Items.Add(Me.ButtonPresentationProperties)
        Me.GroupPresentation.Items.Add(Me.ButtonPresentationInspect)
        Me.GroupPresentation.Items.Add(Me.ButtonPresentationSnapshot)
        Me.GroupPresentation.Label = "Presentation"
        Me.GroupPresentation.Name = "GroupPresentation"
        '
        'GroupDataConnections
        '
        Me.GroupDataConnections.Items.Add(Me.ButtonConnections)
        Me.GroupDataConnections.Items.Add(Me.ButtonConnectionsRefreshData)
        Me.GroupDataConnections.Label = "Connections"
        Me.GroupDataConnections.Name = "GroupDataConnections"
        '
        'GroupSlide
        '
        Me.GroupSlide.Items.Add(Me.ButtonSlideProperties)
        Me.GroupSlide.Items.Add(Me.ButtonSlideScrolling)
        Me.GroupSlide.Label = "Slide"
        Me.GroupSlide.Name = "GroupSlide"
        '
        'GroupShapes
        '
        Me.GroupShapes.Items.Add(Me.ButtonShapesChart)
        Me.GroupShapes.Items.Add(Me.ButtonShapesClock)
        Me.GroupShapes.Items.Add(Me.ButtonShapesMeter)
        Me.GroupShapes.Items.Add(Me.ButtonShapesObject)
        Me.GroupShapes.Items.Add(Me.ButtonShapesImage)
        Me.GroupShapes.Items.Add(Me.ButtonShapesTable)
        Me.GroupShapes.Items.Add(Me.ButtonShapesTextbox)
        Me.GroupShapes.Items.Add(Me.ButtonShapesClear)
        Me.GroupShapes.Label = "Shapes"
        Me.GroupShapes.Name = "GroupShapes"
        '
        'GroupMiscellaneous
        '
        Me.GroupMiscellaneous.Items.Add(Me.ButtonDPSettings)
        Me.GroupMiscellaneous.Items.Add(Me.ButtonMiscWebsite)
        Me.GroupMiscellaneous.Items.Add(Me.ButtonMiscHelp)
        Me.GroupMiscellaneous.Items.Add(Me.ButtonMiscCheckForUpdates)
        Me.GroupMiscellaneous.Items.Add(Me.Separator1)
        Me.GroupMiscellaneous.Items.Add(Me.ButtonMiscAbout)
        Me.GroupMiscellaneous.Label = "Miscellaneous"
        Me.GroupMiscellaneous.Name = "GroupMiscellaneous"
        '
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        '
        'ButtonPresentationProperties
        '
        Me.ButtonPresentationProperties.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonPresentationProperties.Label = "Properties"
        Me.ButtonPresentationProperties.Name = "ButtonPresentationProperties"
        Me.ButtonPresentationProperties.OfficeImageId = "AdvancedFileProperties"
        Me.ButtonPresentationProperties.ShowImage = True
        '
        'ButtonPresentationInspect
        '
        Me.ButtonPresentationInspect.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonPresentationInspect.Label = "Inspect"
        Me.ButtonPresentationInspect.Name = "ButtonPresentationInspect"
        Me.ButtonPresentationInspect.OfficeImageId = "FileDocumentInspect"
        Me.ButtonPresentationInspect.ShowImage = True
        '
        'ButtonPresentationSnapshot
        '
        Me.ButtonPresentationSnapshot.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonPresentationSnapshot.Label = "Snapshot"
        Me.ButtonPresentationSnapshot.Name = "ButtonPresentationSnapshot"
        Me.ButtonPresentationSnapshot.OfficeImageId = "ExportSnapshot"
        Me.ButtonPresentationSnapshot.ShowImage = True
        '
        'ButtonConnections
        '
        Me.ButtonConnections.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonConnections.Label = "List"
        Me.ButtonConnections.Name = "ButtonConnections"
        Me.ButtonConnections.OfficeImageId = "GetExternalDataExistingConnections"
        Me.ButtonConnections.ShowImage = True
        '
        'ButtonConnectionsRefreshData
        '
        Me.ButtonConnectionsRefreshData.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonConnectionsRefreshData.Label = "Refresh"
        Me.ButtonConnectionsRefreshData.Name = "ButtonConnectionsRefreshData"
        Me.ButtonConnectionsRefreshData.OfficeImageId = "Refresh"
        Me.ButtonConnectionsRefreshData.ShowImage = True
        '
        'ButtonSlideProperties
        '
        Me.ButtonSlideProperties.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonSlideProperties.Label = "Properties"
        Me.ButtonSlideProperties.Name = "ButtonSlideProperties"
        Me.ButtonSlideProperties.OfficeImageId = "SlideMasterMasterLayout"
        Me.ButtonSlideProperties.ShowImage = True
        '
        'ButtonSlideScrolling
        '
        Me.ButtonSlideScrolling.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonSlideScrolling.Label = "Scrolling"
        Me.ButtonSlideScrolling.Name = "ButtonSlideScrolling"
        Me.ButtonSlideScrolling.OfficeImageId = "AccountMenu"
        Me.ButtonSlideScrolling.ShowImage = True
        '
        'ButtonShapesChart
        '
        Me.ButtonShapesChart.Label = "Chart"
        Me.ButtonShapesChart.Name = "ButtonShapesChart"
        Me.ButtonShapesChart.OfficeImageId = "Chart3DColumnChart"
        Me.ButtonShapesChart.ShowImage = True
        '
        'ButtonShapesClock
        '
        Me.ButtonShapesClock.Image = Global.DP2010.My.Resources.Resources.clock
        Me.ButtonShapesClock.Label = "Clock"
        Me.ButtonShapesClock.Name = "ButtonShapesClock"
        Me.ButtonShapesClock.ShowImage = True
        '
        'ButtonShapesImage
        '
        Me.ButtonShapesImage.Label = "Picture"
        Me.ButtonShapesImage.Name = "ButtonShapesImage"
        Me.ButtonShapesImage.OfficeImageId = "PictureInsertFromFilePowerPoint"
        Me.ButtonShapesImage.ShowImage = True
        '
        'ButtonShapesObject
        '
        Me.ButtonShapesObject.Label = "Object"
        Me.ButtonShapesObject.Name = "ButtonShapesObject"
        Me.ButtonShapesObject.OfficeImageId = "OleObjectctInsert"
        Me.ButtonShapesObject.ShowImage = True
        '
        'ButtonShapesTable
        '
        Me.ButtonShapesTable.Label = "Table"
        Me.ButtonShapesTable.Name = "ButtonShapesTable"
        Me.ButtonShapesTable.OfficeImageId = "TableInsert"
        Me.ButtonShapesTable.ShowImage = True
        '
        'ButtonShapesTextbox
        '
        Me.ButtonShapesTextbox.Label = "Text box"
        Me.ButtonShapesTextbox.Name = "ButtonShapesTextbox"
        Me.ButtonShapesTextbox.OfficeImageId = "TextBoxInsert"
        Me.ButtonShapesTextbox.ShowImage = True
        '
        'ButtonShapesClear
        '
        Me.ButtonShapesClear.Label = "Clear"
        Me.ButtonShapesClear.Name = "ButtonShapesClear"
        Me.ButtonShapesClear.OfficeImageId = "Clear"
        Me.ButtonShapesClear.ShowImage = True
        '
        'ButtonShapesMeter
        '
        Me.ButtonShapesMeter.Label = "Meter"
        Me.ButtonShapesMeter.Name = "ButtonShapesMeter"
        Me.ButtonShapesMeter.OfficeImageId = "AnimationTransitionSpeedGallery"
        Me.ButtonShapesMeter.ShowImage = True
        '
        'ButtonDPSettings
        '
        Me.ButtonDPSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonDPSettings.Label = "Settings"
        Me.ButtonDPSettings.Name = "ButtonDPSettings"
        Me.ButtonDPSettings.OfficeImageId = "ApplicationOptionsDialog"
        Me.ButtonDPSettings.ShowImage = True
        '
        'ButtonMiscWebsite
        '
        Me.ButtonMiscWebsite.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonMiscWebsite.Image = Global.DP2010.My.Resources.Resources.website2
        Me.ButtonMiscWebsite.Label = "Website"
        Me.ButtonMiscWebsite.Name = "ButtonMiscWebsite"
        Me.ButtonMiscWebsite.ShowImage = True
        '
        'ButtonMiscHelp
        '
        Me.ButtonMiscHelp.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonMiscHelp.Image = Global.DP2010.My.Resources.Resources.help2
        Me.ButtonMiscHelp.Label = "Help"
        Me.ButtonMiscHelp.Name = "ButtonMiscHelp"
        Me.ButtonMiscHelp.ShowImage = True
        '
        'ButtonMiscCheckForUpdates
        '
        Me.ButtonMiscCheckForUpdates.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonMiscCheckForUpdates.Image = Global.DP2010.My.Resources.Resources.checkforupdate2
        Me.ButtonMiscCheckForUpdates.Label = "Check for updates"
        Me.ButtonMiscCheckForUpdates.Name = "ButtonMiscCheckForUpdates"
        Me.ButtonMiscCheckForUpdates.ShowImage = True
        '
        'ButtonMiscAbout
        '
        Me.ButtonMiscAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonMiscAbout.Image = Global.DP2010.My.Resources.Resources.dp
        Me.ButtonMiscAbout.Label = "About"
        Me.ButtonMiscAbout.Name = "ButtonMiscAbout"
        Me.ButtonMiscAbout.ShowImage = True
        '
        'Ribbon
        '
        Me.Name = "Ribbon"
        Me.RibbonType = "Microsoft.PowerPoint.Presentation"
        Me.Tabs.Add(Me.TabDataPoint)
        Me.TabDataPoint.ResumeLayout(False)
        Me.TabDataPoint.PerformLayout()
        Me.GroupPresentation.ResumeLayout(False)
        Me.GroupPresentation.PerformLayout()
        Me.GroupDataConnections.ResumeLayout(False)
        Me.GroupDataConnections.PerformLayout()
        Me.GroupSlide.ResumeLayout(False)
        Me.GroupSlide.PerformLayout()
        Me.GroupShapes.ResumeLayout(False)
        Me.GroupShapes.PerformLayout()
        Me.GroupMiscellaneous.ResumeLayout(False)
        Me.GroupMiscellaneous.PerformLayout()

    End Sub

    ''' <summary>
    ''' The Handles clauses below need these WithEvents fields, so renaming a field means renaming
    ''' its Handles clause too. The order here does not matter. The order on screen comes from the
    ''' Items.Add calls in InitializeComponent.
    ''' </summary>
    Friend WithEvents TabDataPoint As Microsoft.Office.Tools.Ribbon.RibbonTab
    ''' <summary>
    ''' Groups.Add in InitializeComponent puts these on the tab in the order Presentation,
    ''' Connections, Slide, Shapes, Miscellaneous. Each group's Label, not its field name, is the
    ''' text shown.
    ''' </summary>
    Friend WithEvents GroupPresentation As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupDataConnections As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupSlide As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupShapes As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupMiscellaneous As Microsoft.Office.Tools.Ribbon.RibbonGroup
    ''' <summary>
    ''' The Presentation, Connections and Slide buttons are all set to RibbonControlSizeLarge and
    ''' draw built-in Office icons named by OfficeImageId, so they need no project resources.
    ''' </summary>
    Friend WithEvents ButtonPresentationProperties As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonPresentationSnapshot As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonConnections As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonConnectionsRefreshData As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonSlideProperties As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonSlideScrolling As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Clock is the only Shapes button whose picture comes from the project's resources instead of
    ''' an OfficeImageId. No Shapes button sets ControlSize, so all of them keep the default size.
    ''' </summary>
    Friend WithEvents ButtonShapesClock As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesTextbox As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesTable As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesImage As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesChart As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesObject As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Website, Help, Check for updates and About take their images from the project's resources,
    ''' so removing one of those resources stops the reference in InitializeComponent from
    ''' compiling.
    ''' </summary>
    Friend WithEvents ButtonMiscWebsite As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonMiscHelp As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonMiscCheckForUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Separator1 is added between Check for updates and About, which sets About apart from the
    ''' other Miscellaneous items. No Click event is handled for it.
    ''' </summary>
    Friend WithEvents Separator1 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents ButtonMiscAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Settings is the first item of the Miscellaneous group and, unlike the four buttons after it,
    ''' uses a built-in icon through OfficeImageId.
    ''' </summary>
    Friend WithEvents ButtonDPSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesClear As Microsoft.Office.Tools.Ribbon.RibbonButton
    ''' <summary>
    ''' Inspect is declared near the end but appears second in the Presentation group, between
    ''' Properties and Snapshot, as set by the Items.Add order.
    ''' </summary>
    Friend WithEvents ButtonPresentationInspect As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesMeter As Microsoft.Office.Tools.Ribbon.RibbonButton

    ''' <summary>
    ''' Neither sender nor e is passed on, so the handlers on EventHandler cannot tell which control
    ''' was clicked. Each button needs its own member there.
    ''' </summary>
    Private Sub ButtonPresentationProperties_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationProperties.Click
        ' No handler in this class catches exceptions, so anything thrown by an EventHandler
        ' member propagates out of the Click event.
        EventHandler.ButtonPresentationProperties()
    End Sub

    Private Sub ButtonPresentationSnapshot_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationSnapshot.Click
        EventHandler.ButtonPresentationSnapshot()
    End Sub

    Private Sub ButtonConnections_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonConnections.Click
        ' The button labelled List in the Connections group lands here. The handler takes its name
        ' from the field ButtonConnections, not from the label.
        EventHandler.ButtonConnections()
    End Sub

    Private Sub ButtonConnectionsRefreshData_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonConnectionsRefreshData.Click
        ' Refresh forwards at once with no check in this class, so any test of whether there is
        ' data to refresh is left to the EventHandler member.
        EventHandler.ButtonConnectionsRefreshData()
    End Sub

    Private Sub ButtonMiscWebsite_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscWebsite.Click
        EventHandler.ButtonMiscWebsite()
    End Sub

    Private Sub ButtonMiscHelp_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscHelp.Click
        EventHandler.ButtonMiscHelp()
    End Sub

    Private Sub ButtonMiscCheckForUpdates_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscCheckForUpdates.Click
        EventHandler.ButtonMiscCheckForUpdates()
    End Sub

    Private Sub ButtonMiscAbout_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonMiscAbout.Click
        EventHandler.ButtonMiscAbout()
    End Sub

    Private Sub ButtonSlideProperties_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonSlideProperties.Click
        ' Slide Properties and Presentation Properties share the label Properties, so only the
        ' field name tells which of the two handlers runs.
        EventHandler.ButtonSlideProperties()
    End Sub

    Private Sub ButtonSlideScrolling_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonSlideScrolling.Click
        ' Scrolling is the second Slide button. The class keeps no state, so nothing on the ribbon
        ' itself changes after the click.
        EventHandler.ButtonSlideScrolling()
    End Sub

    Private Sub ButtonShapesClock_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesClock.Click
        EventHandler.ButtonShapesClock()
    End Sub

    Private Sub ButtonShapesClear_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesClear.Click
        ' Clear is added last in the Shapes group, after Text box. The handler forwards straight
        ' away, so any confirmation has to come from EventHandler.
        EventHandler.ButtonShapesClear()
    End Sub

    Private Sub ButtonShapesTextbox_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesTextbox.Click
        EventHandler.ButtonShapesTextbox()
    End Sub

    Private Sub ButtonShapesChart_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesChart.Click
        EventHandler.ButtonShapesChart()
    End Sub

    Private Sub ButtonShapesTable_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesTable.Click
        EventHandler.ButtonShapesTable()
    End Sub

    Private Sub ButtonShapesImage_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesImage.Click
        EventHandler.ButtonShapesImage()
    End Sub

    Private Sub ButtonDPSettings_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonDPSettings.Click
        ' The handler is named after the field ButtonDPSettings, while the ribbon shows the button
        ' as Settings.
        EventHandler.ButtonDPSettings()
    End Sub

    Private Sub ButtonPresentationInspect_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonPresentationInspect.Click
        EventHandler.ButtonPresentationInspect()
    End Sub

    Private Sub ButtonShapesObject_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesObject.Click
        ' Object sits between Meter and Picture on screen, even though its handler is declared
        ' next to last here.
        EventHandler.ButtonShapesObject()
    End Sub

    ''' <summary>
    ''' The Meter button is declared last but is shown third in the Shapes group, after Clock,
    ''' because of where it is added in InitializeComponent.
    ''' </summary>
    Private Sub ButtonShapesMeter_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButtonShapesMeter.Click
        EventHandler.ButtonShapesMeter()
    End Sub
End Class
