Partial Class Ribbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Ribbon))
        Me.TabDataPoint = Me.Factory.CreateRibbonTab
        Me.GroupPresentation = Me.Factory.CreateRibbonGroup
        Me.ButtonPresentationProperties = Me.Factory.CreateRibbonButton
        Me.ButtonPresentationInspect = Me.Factory.CreateRibbonButton
        Me.ButtonPresentationSnapshot = Me.Factory.CreateRibbonButton
        Me.ButtonPresentationSnapshotSaveAs = Me.Factory.CreateRibbonButton
        Me.GroupDataConnections = Me.Factory.CreateRibbonGroup
        Me.ButtonConnections = Me.Factory.CreateRibbonButton
        Me.ButtonConnectionsRefreshData = Me.Factory.CreateRibbonButton
        Me.GroupSlide = Me.Factory.CreateRibbonGroup
        Me.ButtonSlideProperties = Me.Factory.CreateRibbonButton
        Me.ButtonSlideScrolling = Me.Factory.CreateRibbonButton
        Me.GroupShapes = Me.Factory.CreateRibbonGroup
        Me.ButtonShapesAudio = Me.Factory.CreateRibbonButton
        Me.ButtonShapesChart = Me.Factory.CreateRibbonButton
        Me.ButtonShapesClock = Me.Factory.CreateRibbonButton
        Me.ButtonShapesGraph = Me.Factory.CreateRibbonButton
        Me.ButtonShapesMeter = Me.Factory.CreateRibbonButton
        Me.ButtonShapesObject = Me.Factory.CreateRibbonButton
        Me.ButtonShapesPointer = Me.Factory.CreateRibbonButton
        Me.ButtonShapesImage = Me.Factory.CreateRibbonButton
        Me.ButtonShapesTable = Me.Factory.CreateRibbonButton
        Me.ButtonShapesTextbox = Me.Factory.CreateRibbonButton
        Me.ButtonShapesVideo = Me.Factory.CreateRibbonButton
        Me.Separator2 = Me.Factory.CreateRibbonSeparator
        Me.ButtonShapesClear = Me.Factory.CreateRibbonButton
        Me.ButtonShapesCopy = Me.Factory.CreateRibbonButton
        Me.ButtonShapesPaste = Me.Factory.CreateRibbonButton
        Me.Separator3 = Me.Factory.CreateRibbonSeparator
        Me.ButtonShapesPlus1 = Me.Factory.CreateRibbonButton
        Me.ButtonShapesMinus1 = Me.Factory.CreateRibbonButton
        Me.EditBoxRow = Me.Factory.CreateRibbonEditBox
        Me.Separator4 = Me.Factory.CreateRibbonSeparator
        Me.ButtonShapesColumnPlus1 = Me.Factory.CreateRibbonButton
        Me.ButtonShapesColumnMinus1 = Me.Factory.CreateRibbonButton
        Me.GroupMiscellaneous = Me.Factory.CreateRibbonGroup
        Me.ButtonDPSettings = Me.Factory.CreateRibbonButton
        Me.ButtonMiscWebsite = Me.Factory.CreateRibbonButton
        Me.ButtonMiscHelp = Me.Factory.CreateRibbonButton
        Me.ButtonMiscCheckForUpdates = Me.Factory.CreateRibbonButton
        Me.Separator1 = Me.Factory.CreateRibbonSeparator
        Me.ButtonMiscAbout = Me.Factory.CreateRibbonButton
        Me.TabInsertDataPoint = Me.Factory.CreateRibbonTab
        Me.GroupInsertDataPoint = Me.Factory.CreateRibbonGroup
        Me.ButtonInsertGraph = Me.Factory.CreateRibbonButton
        Me.ButtonShapesWebImage = Me.Factory.CreateRibbonButton
        Me.TabDataPoint.SuspendLayout()
        Me.GroupPresentation.SuspendLayout()
        Me.GroupDataConnections.SuspendLayout()
        Me.GroupSlide.SuspendLayout()
        Me.GroupShapes.SuspendLayout()
        Me.GroupMiscellaneous.SuspendLayout()
        Me.TabInsertDataPoint.SuspendLayout()
        Me.GroupInsertDataPoint.SuspendLayout()
        Me.SuspendLayout()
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
        Me.GroupPresentation.Items.Add(Me.ButtonPresentationSnapshotSaveAs)
        Me.GroupPresentation.Label = "Presentation"
        Me.GroupPresentation.Name = "GroupPresentation"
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
        'ButtonPresentationSnapshotSaveAs
        '
        Me.ButtonPresentationSnapshotSaveAs.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonPresentationSnapshotSaveAs.Label = "Snapshot Save As"
        Me.ButtonPresentationSnapshotSaveAs.Name = "ButtonPresentationSnapshotSaveAs"
        Me.ButtonPresentationSnapshotSaveAs.OfficeImageId = "FileSaveAs"
        Me.ButtonPresentationSnapshotSaveAs.ShowImage = True
        '
        'GroupDataConnections
        '
        Me.GroupDataConnections.Items.Add(Me.ButtonConnections)
        Me.GroupDataConnections.Items.Add(Me.ButtonConnectionsRefreshData)
        Me.GroupDataConnections.Label = "Connections"
        Me.GroupDataConnections.Name = "GroupDataConnections"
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
        'GroupSlide
        '
        Me.GroupSlide.Items.Add(Me.ButtonSlideProperties)
        Me.GroupSlide.Items.Add(Me.ButtonSlideScrolling)
        Me.GroupSlide.Label = "Slide"
        Me.GroupSlide.Name = "GroupSlide"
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
        'GroupShapes
        '
        Me.GroupShapes.Items.Add(Me.ButtonShapesAudio)
        Me.GroupShapes.Items.Add(Me.ButtonShapesChart)
        Me.GroupShapes.Items.Add(Me.ButtonShapesClock)
        Me.GroupShapes.Items.Add(Me.ButtonShapesGraph)
        Me.GroupShapes.Items.Add(Me.ButtonShapesMeter)
        Me.GroupShapes.Items.Add(Me.ButtonShapesObject)
        Me.GroupShapes.Items.Add(Me.ButtonShapesPointer)
        Me.GroupShapes.Items.Add(Me.ButtonShapesImage)
        Me.GroupShapes.Items.Add(Me.ButtonShapesTable)
        Me.GroupShapes.Items.Add(Me.ButtonShapesTextbox)
        Me.GroupShapes.Items.Add(Me.ButtonShapesVideo)
        Me.GroupShapes.Items.Add(Me.ButtonShapesWebImage)
        Me.GroupShapes.Items.Add(Me.Separator2)
        Me.GroupShapes.Items.Add(Me.ButtonShapesClear)
        Me.GroupShapes.Items.Add(Me.ButtonShapesCopy)
        Me.GroupShapes.Items.Add(Me.ButtonShapesPaste)
        Me.GroupShapes.Items.Add(Me.Separator3)
        Me.GroupShapes.Items.Add(Me.ButtonShapesPlus1)
        Me.GroupShapes.Items.Add(Me.ButtonShapesMinus1)
        Me.GroupShapes.Items.Add(Me.EditBoxRow)
        Me.GroupShapes.Items.Add(Me.Separator4)
        Me.GroupShapes.Items.Add(Me.ButtonShapesColumnPlus1)
        Me.GroupShapes.Items.Add(Me.ButtonShapesColumnMinus1)
        Me.GroupShapes.Label = "Shapes"
        Me.GroupShapes.Name = "GroupShapes"
        '
        'ButtonShapesAudio
        '
        Me.ButtonShapesAudio.Label = "Audio"
        Me.ButtonShapesAudio.Name = "ButtonShapesAudio"
        Me.ButtonShapesAudio.OfficeImageId = "AudioInsert"
        Me.ButtonShapesAudio.ShowImage = True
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
        'ButtonShapesGraph
        '
        Me.ButtonShapesGraph.Image = CType(resources.GetObject("ButtonShapesGraph.Image"), System.Drawing.Image)
        Me.ButtonShapesGraph.Label = "Graph"
        Me.ButtonShapesGraph.Name = "ButtonShapesGraph"
        Me.ButtonShapesGraph.ShowImage = True
        '
        'ButtonShapesMeter
        '
        Me.ButtonShapesMeter.Label = "Meter"
        Me.ButtonShapesMeter.Name = "ButtonShapesMeter"
        Me.ButtonShapesMeter.OfficeImageId = "AnimationTransitionSpeedGallery"
        Me.ButtonShapesMeter.ShowImage = True
        '
        'ButtonShapesObject
        '
        Me.ButtonShapesObject.Label = "Object"
        Me.ButtonShapesObject.Name = "ButtonShapesObject"
        Me.ButtonShapesObject.OfficeImageId = "OleObjectctInsert"
        Me.ButtonShapesObject.ShowImage = True
        '
        'ButtonShapesPointer
        '
        Me.ButtonShapesPointer.Label = "Pointer"
        Me.ButtonShapesPointer.Name = "ButtonShapesPointer"
        Me.ButtonShapesPointer.OfficeImageId = "SmartArtEditIn2D"
        Me.ButtonShapesPointer.ShowImage = True
        '
        'ButtonShapesImage
        '
        Me.ButtonShapesImage.Label = "Picture"
        Me.ButtonShapesImage.Name = "ButtonShapesImage"
        Me.ButtonShapesImage.OfficeImageId = "PictureInsertFromFilePowerPoint"
        Me.ButtonShapesImage.ShowImage = True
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
        'ButtonShapesVideo
        '
        Me.ButtonShapesVideo.Label = "Video"
        Me.ButtonShapesVideo.Name = "ButtonShapesVideo"
        Me.ButtonShapesVideo.OfficeImageId = "VideoInsert"
        Me.ButtonShapesVideo.ShowImage = True
        '
        'Separator2
        '
        Me.Separator2.Name = "Separator2"
        '
        'ButtonShapesClear
        '
        Me.ButtonShapesClear.Label = "Clear"
        Me.ButtonShapesClear.Name = "ButtonShapesClear"
        Me.ButtonShapesClear.OfficeImageId = "Clear"
        Me.ButtonShapesClear.ShowImage = True
        '
        'ButtonShapesCopy
        '
        Me.ButtonShapesCopy.Label = "Copy"
        Me.ButtonShapesCopy.Name = "ButtonShapesCopy"
        Me.ButtonShapesCopy.OfficeImageId = "Copy"
        Me.ButtonShapesCopy.ShowImage = True
        '
        'ButtonShapesPaste
        '
        Me.ButtonShapesPaste.Label = "Paste"
        Me.ButtonShapesPaste.Name = "ButtonShapesPaste"
        Me.ButtonShapesPaste.OfficeImageId = "Paste"
        Me.ButtonShapesPaste.ShowImage = True
        '
        'Separator3
        '
        Me.Separator3.Name = "Separator3"
        '
        'ButtonShapesPlus1
        '
        Me.ButtonShapesPlus1.Enabled = False
        Me.ButtonShapesPlus1.Label = "+1"
        Me.ButtonShapesPlus1.Name = "ButtonShapesPlus1"
        '
        'ButtonShapesMinus1
        '
        Me.ButtonShapesMinus1.Enabled = False
        Me.ButtonShapesMinus1.Label = "-1"
        Me.ButtonShapesMinus1.Name = "ButtonShapesMinus1"
        '
        'EditBoxRow
        '
        Me.EditBoxRow.Enabled = False
        Me.EditBoxRow.Label = " Row"
        Me.EditBoxRow.Name = "EditBoxRow"
        Me.EditBoxRow.ShowLabel = False
        Me.EditBoxRow.SizeString = "cccc"
        Me.EditBoxRow.Text = Nothing
        '
        'Separator4
        '
        Me.Separator4.Name = "Separator4"
        '
        'ButtonShapesColumnPlus1
        '
        Me.ButtonShapesColumnPlus1.Label = "+C"
        Me.ButtonShapesColumnPlus1.Name = "ButtonShapesColumnPlus1"
        '
        'ButtonShapesColumnMinus1
        '
        Me.ButtonShapesColumnMinus1.Label = "-C"
        Me.ButtonShapesColumnMinus1.Name = "ButtonShapesColumnMinus1"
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
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        '
        'ButtonMiscAbout
        '
        Me.ButtonMiscAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonMiscAbout.Image = CType(resources.GetObject("ButtonMiscAbout.Image"), System.Drawing.Image)
        Me.ButtonMiscAbout.Label = "About"
        Me.ButtonMiscAbout.Name = "ButtonMiscAbout"
        Me.ButtonMiscAbout.ShowImage = True
        '
        'TabInsertDataPoint
        '
        Me.TabInsertDataPoint.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.TabInsertDataPoint.ControlId.OfficeId = "TabInsert"
        Me.TabInsertDataPoint.Groups.Add(Me.GroupInsertDataPoint)
        Me.TabInsertDataPoint.Label = "TabInsert"
        Me.TabInsertDataPoint.Name = "TabInsertDataPoint"
        '
        'GroupInsertDataPoint
        '
        Me.GroupInsertDataPoint.Items.Add(Me.ButtonInsertGraph)
        Me.GroupInsertDataPoint.Label = "DataPoint"
        Me.GroupInsertDataPoint.Name = "GroupInsertDataPoint"
        '
        'ButtonInsertGraph
        '
        Me.ButtonInsertGraph.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonInsertGraph.Image = CType(resources.GetObject("ButtonInsertGraph.Image"), System.Drawing.Image)
        Me.ButtonInsertGraph.Label = "Graph"
        Me.ButtonInsertGraph.Name = "ButtonInsertGraph"
        Me.ButtonInsertGraph.OfficeImageId = "TableInsert"
        Me.ButtonInsertGraph.ShowImage = True
        '
        'ButtonShapesWebImage
        '
        Me.ButtonShapesWebImage.Label = "Web URL"
        Me.ButtonShapesWebImage.Name = "ButtonShapesWebImage"
        Me.ButtonShapesWebImage.OfficeImageId = "ViewWebLayoutView"
        Me.ButtonShapesWebImage.ShowImage = True
        '
        'Ribbon
        '
        Me.Name = "Ribbon"
        Me.RibbonType = "Microsoft.PowerPoint.Presentation"
        Me.Tabs.Add(Me.TabDataPoint)
        Me.Tabs.Add(Me.TabInsertDataPoint)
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
        Me.TabInsertDataPoint.ResumeLayout(False)
        Me.TabInsertDataPoint.PerformLayout()
        Me.GroupInsertDataPoint.ResumeLayout(False)
        Me.GroupInsertDataPoint.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TabDataPoint As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents GroupPresentation As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupDataConnections As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupSlide As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupShapes As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupMiscellaneous As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ButtonPresentationProperties As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonPresentationSnapshot As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonConnections As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonConnectionsRefreshData As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonSlideProperties As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonSlideScrolling As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesClock As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesTextbox As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesTable As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesImage As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesChart As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesObject As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonMiscWebsite As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonMiscHelp As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonMiscCheckForUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator1 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents ButtonMiscAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonDPSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesClear As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonPresentationInspect As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesMeter As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesAudio As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesVideo As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator2 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents ButtonShapesCopy As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesPaste As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesPlus1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesMinus1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesColumnPlus1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesColumnMinus1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator3 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents Separator4 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents EditBoxRow As Microsoft.Office.Tools.Ribbon.RibbonEditBox
    Friend WithEvents ButtonPresentationSnapshotSaveAs As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesPointer As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesGraph As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents TabInsertDataPoint As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents GroupInsertDataPoint As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ButtonInsertGraph As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonShapesWebImage As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
