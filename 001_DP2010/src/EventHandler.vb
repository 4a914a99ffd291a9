Imports System.Reflection
Imports DP2010.DataPointFramework.Utils

''' <summary>
''' What the ribbon's buttons do. Each button opens the dialog or runs the action it names;
''' EventHandler.Dialogs.vb holds that work, and a button whose work is not in the build says so.
''' </summary>
Partial Friend Module EventHandler

    ''' <summary>
    ''' For a button whose dialog is not part of this build.
    ''' </summary>
    Private Sub NotAvailable(ByVal What As String)
        ' Shown only when the matching Show call leaves Done False. That happens when no body for
        ' that partial method is declared, because calling a partial method without a body does
        ' nothing.
        MsgBox(What & " is not available in this build: its dialog or action is not part of it yet.", MsgBoxStyle.Information, _ProgramName)
    End Sub

    ''' <summary>
    ''' The selected shape, or Nothing after telling the user to select one.
    ''' </summary>
    ''' <summary>
    ''' The properties an object declares itself, and for a dialog also those of the dialog bases it
    ''' derives from (ShapeFile), but never the Form's own.
    ''' </summary>
    Private Function OwnProperties(ByVal T As Type) As List(Of PropertyInfo)
        ' Public instance properties declared on T alone. Inherited ones come only from the loop
        ' below.
        Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
        Dim Properties As New List(Of PropertyInfo)(T.GetProperties(Flags))
        ' Walks up while the base type is a Form subclass other than Form itself. For a dialog D
        ' deriving from B deriving from Form, the list is D's own properties followed by B's, and
        ' Form's are never included. A settings class, whose base is not a Form, yields only its
        ' own declared properties. A property declared in both D and B appears twice, and Find
        ' returns D's.
        Do While GetType(Form).IsAssignableFrom(T.BaseType) AndAlso T.BaseType IsNot GetType(Form)
            T = T.BaseType
            Properties.AddRange(T.GetProperties(Flags))
        Loop
        Return Properties
    End Function

    ''' <summary>
    ''' Copies each property that Source and Target both declare, by name. A value one side refuses
    ''' is skipped.
    ''' </summary>
    Private Sub CopyProperties(ByVal Source As Object, ByVal Target As Object)
        ' The source list is read once. The loop goes over the target's properties, so a property
        ' that only the source has is ignored.
        Dim SourceProperties As List(Of PropertyInfo) = OwnProperties(Source.GetType)
        For Each TargetProperty As PropertyInfo In OwnProperties(Target.GetType)
            ' Names match ignoring case, so Filename on one side pairs with FileName on the other.
            ' EditShape's input lookup uses a plain string equality instead.
            Dim SourceProperty As PropertyInfo = SourceProperties.Find(Function(p) String.Equals(p.Name, TargetProperty.Name, StringComparison.OrdinalIgnoreCase))
            ' A property the source cannot read or the target cannot set is skipped. So is any
            ' indexed property, because GetValue and SetValue are called with no index.
            If SourceProperty Is Nothing OrElse Not SourceProperty.CanRead OrElse Not TargetProperty.CanWrite Then Continue For
            If SourceProperty.GetIndexParameters.Length > 0 OrElse TargetProperty.GetIndexParameters.Length > 0 Then Continue For
            Try
                ' The value is passed as it is, without conversion. A getter or setter that
                ' throws, or a type SetValue rejects, is logged and only that property is lost;
                ' the rest are still copied.
                TargetProperty.SetValue(Target, SourceProperty.GetValue(Source, Nothing), Nothing)
            Catch ex As Exception
                LogMessageToFile("EventHandler: " & TargetProperty.Name & " not copied: " & ex.Message)
            End Try
        Next
    End Sub

    Private Function ShapeToEdit() As PowerPoint.Shape
        Dim Shp As PowerPoint.Shape = SelectedShape()
        ' Every shape action that needs a selection goes through this, so the message is written
        ' in one place and callers only check for Nothing.
        If Shp Is Nothing Then MsgBox("Select one shape on the slide first.", MsgBoxStyle.Information, _ProgramName)
        Return Shp
    End Function

    Private Function NoPresentation() As Boolean
        ' True means the caller must stop, and the user has already been told.
        If ActivePresentation() Is Nothing Then
            MsgBox("Open a presentation first.", MsgBoxStyle.Information, _ProgramName)
            Return True
        End If
        Return False
    End Function

    Partial Private Sub ShowPresentationProperties(ByRef Done As Boolean)
    End Sub

    ''' <summary>
    ''' Done starts False and is set True only by a ShowPresentationProperties body. Without one,
    ''' the call does nothing and the user is told the action is unavailable. Every Button sub with
    ''' a Done flag follows this pattern.
    ''' </summary>
    Public Sub ButtonPresentationProperties()
        Dim Done As Boolean = False
        ShowPresentationProperties(Done)
        If Not Done Then NotAvailable("Presentation properties")
    End Sub

    Partial Private Sub ShowPresentationInspect(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonPresentationInspect()
        Dim Done As Boolean = False
        ShowPresentationInspect(Done)
        If Not Done Then NotAvailable("Inspect")
    End Sub

    Partial Private Sub ShowPresentationSnapshot(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonPresentationSnapshot()
        Dim Done As Boolean = False
        ShowPresentationSnapshot(Done)
        If Not Done Then NotAvailable("Snapshot")
    End Sub

    Partial Private Sub ShowPresentationSnapshotSaveAs(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonPresentationSnapshotSaveAs()
        Dim Done As Boolean = False
        ShowPresentationSnapshotSaveAs(Done)
        If Not Done Then NotAvailable("Snapshot Save As")
    End Sub

    Partial Private Sub ShowConnections(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonConnections()
        Dim Done As Boolean = False
        ShowConnections(Done)
        ' The text passed to NotAvailable becomes the subject of its sentence, for example "The
        ' connections list is not available in this build".
        If Not Done Then NotAvailable("The connections list")
    End Sub

    Partial Private Sub ShowConnectionsRefreshData(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonConnectionsRefreshData()
        Dim Done As Boolean = False
        ShowConnectionsRefreshData(Done)
        If Not Done Then NotAvailable("Refresh")
    End Sub

    Partial Private Sub ShowSlideProperties(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonSlideProperties()
        Dim Done As Boolean = False
        ShowSlideProperties(Done)
        If Not Done Then NotAvailable("Slide properties")
    End Sub

    Partial Private Sub ShowSlideScrolling(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonSlideScrolling()
        Dim Done As Boolean = False
        ShowSlideScrolling(Done)
        If Not Done Then NotAvailable("Slide scrolling")
    End Sub

    Partial Private Sub ShowShapesTable(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesTable()
        Dim Done As Boolean = False
        ShowShapesTable(Done)
        If Not Done Then NotAvailable("Table")
    End Sub

    Partial Private Sub ShowShapesChart(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesChart()
        Dim Done As Boolean = False
        ShowShapesChart(Done)
        If Not Done Then NotAvailable("Chart")
    End Sub

    Partial Private Sub ShowShapesGraph(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesGraph()
        Dim Done As Boolean = False
        ShowShapesGraph(Done)
        If Not Done Then NotAvailable("Graph")
    End Sub

    ''' <summary>
    ''' The Graph button of the Insert tab edits the selected shape as the Shapes group's does.
    ''' </summary>
    Public Sub ButtonInsertGraph()
        ' Calls the Shapes group's wrapper, so the Done check and its message come along.
        ButtonShapesGraph()
    End Sub

    Partial Private Sub ShowShapesImage(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesImage()
        Dim Done As Boolean = False
        ShowShapesImage(Done)
        If Not Done Then NotAvailable("Picture")
    End Sub

    Partial Private Sub ShowShapesWebImage(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesWebImage()
        Dim Done As Boolean = False
        ShowShapesWebImage(Done)
        If Not Done Then NotAvailable("Web URL")
    End Sub

    Partial Private Sub ShowShapesMeter(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesMeter()
        Dim Done As Boolean = False
        ShowShapesMeter(Done)
        If Not Done Then NotAvailable("Meter")
    End Sub

    Partial Private Sub ShowShapesPointer(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesPointer()
        Dim Done As Boolean = False
        ShowShapesPointer(Done)
        If Not Done Then NotAvailable("Pointer")
    End Sub

    Partial Private Sub ShowShapesTextbox(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesTextbox()
        Dim Done As Boolean = False
        ShowShapesTextbox(Done)
        If Not Done Then NotAvailable("Text box")
    End Sub

    Partial Private Sub ShowShapesClock(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesClock()
        Dim Done As Boolean = False
        ShowShapesClock(Done)
        If Not Done Then NotAvailable("Clock")
    End Sub

    Partial Private Sub ShowShapesObject(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesObject()
        Dim Done As Boolean = False
        ShowShapesObject(Done)
        If Not Done Then NotAvailable("Object")
    End Sub

    Partial Private Sub ShowShapesAudio(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesAudio()
        Dim Done As Boolean = False
        ShowShapesAudio(Done)
        If Not Done Then NotAvailable("Audio")
    End Sub

    Partial Private Sub ShowShapesVideo(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesVideo()
        Dim Done As Boolean = False
        ShowShapesVideo(Done)
        If Not Done Then NotAvailable("Video")
    End Sub

    ''' <summary>
    ''' Copy keeps the DataPoint information of the selected shape in the session's Copy dialog;
    ''' Paste shows what it holds and, on OK, writes it onto the selected shape.
    ''' </summary>
    Public Sub ButtonShapesCopy()
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        ' FrmCopyDataPointInformation is one object used by both Copy and Paste, so what CopyFrom
        ' keeps is what a later Paste shows.
        FrmCopyDataPointInformation.CopyFrom(Shp)
    End Sub

    Public Sub ButtonShapesPaste()
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        ' PasteTo runs only on OK. The dialog is not disposed, so what it holds is still there for
        ' another Paste.
        If FrmCopyDataPointInformation.ShowDialog() = DialogResult.OK Then FrmCopyDataPointInformation.PasteTo(Shp)
    End Sub

    ''' <summary>
    ''' Removes the DataPoint settings from the selected shape.
    ''' </summary>
    Public Sub ButtonShapesClear()
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        ' A settings object is built for the selected shape only to run Clear on it. There is no
        ' confirmation.
        Call New Design.Shape(ActivePresentation(), Shp, "").Clear()
    End Sub

    Public Sub ButtonShapesPlus1()
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        ' Row stepping is passed nothing here, unlike the column buttons, which first read the
        ' connection's columns through ShapeColumns.
        Call New Design.Shape(ActivePresentation(), Shp, "").RowNumberPlusOne()
    End Sub

    Public Sub ButtonShapesMinus1()
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        Call New Design.Shape(ActivePresentation(), Shp, "").RowNumberMinusOne()
    End Sub

    Public Sub ButtonShapesSetRowNumber(ByVal Row As Double)
        ' Uses SelectedShape directly, not ShapeToEdit, so with no shape selected it returns
        ' without any message.
        Dim Shp As PowerPoint.Shape = SelectedShape()
        If Shp Is Nothing Then Exit Sub
        Call New Design.Shape(ActivePresentation(), Shp, "").SetRowNumber(Row)
    End Sub

    Partial Private Sub ShowShapesColumnPlus1(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesColumnPlus1()
        Dim Done As Boolean = False
        ShowShapesColumnPlus1(Done)
        ' The label is the button's own text, so the message reads "+C is not available in this
        ' build".
        If Not Done Then NotAvailable("+C")
    End Sub

    Partial Private Sub ShowShapesColumnMinus1(ByRef Done As Boolean)
    End Sub

    Public Sub ButtonShapesColumnMinus1()
        Dim Done As Boolean = False
        ShowShapesColumnMinus1(Done)
        If Not Done Then NotAvailable("-C")
    End Sub

    ''' <summary>
    ''' The Settings dialog saves the add-in's settings itself on OK.
    ''' </summary>
    Public Sub ButtonDPSettings()
        ' Its result is not read here.
        Dim f As New Settings
        f.ShowDialog()
        f.Dispose()
    End Sub

    Public Sub ButtonMiscAbout()
        Dim f As New About
        f.ShowDialog()
        f.Dispose()
    End Sub

    ''' <summary>
    ''' The web pages are those the edition names; an edition without them says so.
    ''' </summary>
    Private Sub OpenWebsite(ByVal Address As String)
        ' Both checks must pass. An edition not enabled for OEM, or one whose address for this
        ' button is empty, gets the message instead. Process.Start with a web address opens it in
        ' the system's default handler.
        If _OEM_Enabled AndAlso Address <> "" Then
            Process.Start(Address)
        Else
            MsgBox("This edition names no web page for this button.", MsgBoxStyle.Information, _ProgramName)
        End If
    End Sub

    Public Sub ButtonMiscWebsite()
        ' Each Misc button passes the edition's address for it, and OpenWebsite decides whether it
        ' can be opened.
        OpenWebsite(_OEM_GeneralWebsite)
    End Sub

    Public Sub ButtonMiscHelp()
        OpenWebsite(_OEM_SupportWebsite)
    End Sub

    Public Sub ButtonMiscCheckForUpdates()
        OpenWebsite(_OEM_CheckForUpdates)
    End Sub

End Module
