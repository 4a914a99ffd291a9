Imports System.Reflection
Imports DP2010.DataPointFramework.Utils

''' <summary>
''' The rest of EventHandler: each dialog is filled from the settings class it edits (the
''' presentation, the slide or the selected shape, all kept in tags), shown, and on OK its values
''' are written back to that class.
''' </summary>
Partial Friend Module EventHandler

    ''' <summary>
    ''' Shows a shape dialog over the settings of the selected shape: the data inputs first, then
    ''' the shape's settings, then Loaded. On OK the settings go back into the shape's tags.
    ''' </summary>
    Private Sub EditShape(ByVal Dialog As Form, ByVal Settings As Object)
        ' Works for any shape dialog by reflection. Inputs are set by property name, the settings
        ' object is copied on by CopyProperties, and a public Loaded with no parameters is called
        ' if the dialog has one. A new dialog therefore needs only matching property names.
        Dim Pres As PowerPoint.Presentation = ActivePresentation()
        Dim PresProps As New Presentation(Pres, DPFW.DataServer)
        ' The presentation is registered with the shared data server under its name before the
        ' dialog gets the server, so the dialog can look it up by DataServerName. A presentation
        ' that is already registered is not added again.
        If Not DPFW.DataServer.Exists(PresProps.Name) Then DPFW.DataServer.AddServer(PresProps)
        ' Each key must equal the name of a public writable property on the dialog or one of its
        ' Form-derived bases. A dialog without a matching property just does not receive that
        ' value, so a dialog can take only the inputs it uses.
        Dim Inputs As New Dictionary(Of String, Object) From {
            {"DataServer", DPFW.DataServer}, {"DataServerName", PresProps.Name},
            {"DataConnections", PresProps.DataQueries}, {"Shape", SelectedShape()}}
        For Each Input As KeyValuePair(Of String, Object) In Inputs
            Dim P As PropertyInfo = OwnProperties(Dialog.GetType).Find(Function(p1) p1.Name = Input.Key)
            If Not P Is Nothing AndAlso P.CanWrite Then P.SetValue(Dialog, Input.Value, Nothing)
        Next
        ' Settings are copied after the inputs, so a settings property named like an input wins.
        ' Only properties declared on the settings class itself are read, because OwnProperties
        ' walks base types only for Forms. A property inherited from a base settings class is
        ' therefore copied neither way.
        CopyProperties(Settings, Dialog)
        ' GetMethod with Type.EmptyTypes finds only a public Loaded that takes no arguments. It
        ' runs last, so it sees both the inputs and the copied settings. A dialog without one is
        ' shown as filled.
        Dim Loaded As MethodInfo = Dialog.GetType.GetMethod("Loaded", Type.EmptyTypes)
        If Not Loaded Is Nothing Then Loaded.Invoke(Dialog, Nothing)
        ' Only OK writes back, under the same name-matching rules in reverse. Cancel or closing
        ' leaves the settings object untouched.
        If Dialog.ShowDialog() = DialogResult.OK Then CopyProperties(Dialog, Settings)
        ' A form shown with ShowDialog is hidden, not disposed, when it closes, so it is disposed
        ' here once its values have been read.
        Dialog.Dispose()
    End Sub

    ''' <summary>
    ''' Index of the slide shown in the active window's view. The slide dialogs use it to pick the
    ''' slide whose settings they edit.
    ''' </summary>
    Private Function ActiveSlideIndex() As Integer
        Return Globals.DataPoint.Application.ActiveWindow.View.Slide.SlideIndex
    End Function

    Private Sub ShowPresentationProperties(ByRef Done As Boolean)
        ' Done is set before any check. The button wrapper then counts the action as present even
        ' when it stops because no presentation is open, so its "not available" message appears
        ' only when no body exists.
        Done = True
        If NoPresentation() Then Exit Sub
        Dim PresProps As New Presentation(ActivePresentation(), DPFW.DataServer)
        Dim f As New PresentationProperties
        ' Properties are matched by name between the Presentation object and the dialog. OK copies
        ' them back the same way.
        CopyProperties(PresProps, f)
        If f.ShowDialog() = DialogResult.OK Then CopyProperties(f, PresProps)
        f.Dispose()
    End Sub

    Private Sub ShowPresentationInspect(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim f As New PresentationInspect
        ' The dialog receives the presentation and the server before it is shown. Its result is
        ' not read and nothing is written back.
        f.Inspect(ActivePresentation(), DPFW.DataServer)
        f.ShowDialog()
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Saves a copy of the presentation with its data filled in.
    ''' </summary>
    Private Sub ShowPresentationSnapshot(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Try
            Dim Snap As New Runtime.Snapshot
            ' Any exception from the generation is written to the log file and shown to the user.
            ' Done stays True, so the button adds no "not available" message on top.
            Snap.GenerateSnapshot(Globals.DataPoint.Application, ActivePresentation(), DPFW.DataServer, False, True)
        Catch ex As Exception
            LogMessageToFile("Snapshot error: " & ex.Message)
            MsgBox("Snapshot failed: " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub ShowPresentationSnapshotSaveAs(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim f As New SnapshotGenerationSaveAs
        ' The dialog gets the server and the application but not the presentation. Its result is
        ' not read here.
        f.DataServer = DPFW.DataServer : f.ActiveApplication = Globals.DataPoint.Application
        f.ShowDialog()
        f.Dispose()
    End Sub

    Private Sub ShowConnections(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim PresProps As New Presentation(ActivePresentation(), DPFW.DataServer)
        Dim f As New Connections
        ' This dialog works on DataConnections, whereas the refresh and shape dialogs are given
        ' DataQueries.
        f.DataConnections = PresProps.DataConnections
        ' In a single-line If, every statement after Then is conditional. Both the assignment and
        ' AddServer therefore run only on OK, and AddServer hands the presentation with its
        ' changed connections to the server again.
        If f.ShowDialog() = DialogResult.OK Then PresProps.DataConnections = f.DataConnections : DPFW.DataServer.AddServer(PresProps)
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the progress dialog for the presentation's connections: once it is up, the data server
    ''' reads each connection again and its work events drive the rows; OK then updates the shapes.
    ''' </summary>
    Private Sub ShowConnectionsRefreshData(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim PresProps As New Presentation(ActivePresentation(), DPFW.DataServer)
        ' As in EditShape, the presentation must be known to the server before Refresh is asked
        ' for it by name.
        If Not DPFW.DataServer.Exists(PresProps.Name) Then DPFW.DataServer.AddServer(PresProps)
        Dim f As New OpenConnections
        f.DataServer = DPFW.DataServer
        f.DataConnections = PresProps.DataQueries
        ' Refresh starts from the Shown event, not before ShowDialog. The dialog is then on
        ' screen, and the four work handlers below are already attached when the first event is
        ' raised.
        AddHandler f.Shown, Sub() DPFW.DataServer.Refresh(PresProps.Name, True)
        ' The server's work events are routed to the dialog's own methods, which update its
        ' progress rows.
        AddHandler DPFW.DataServer.WorkStarts, AddressOf f.WorkStarts
        AddHandler DPFW.DataServer.WorkStopsWithSuccess, AddressOf f.WorkStopsWithSuccess
        AddHandler DPFW.DataServer.WorkStopsWithError, AddressOf f.WorkStopsWithError
        AddHandler DPFW.DataServer.Busy, AddressOf f.Busy
        Try
            f.ShowDialog()
        Finally
            RemoveHandler DPFW.DataServer.WorkStarts, AddressOf f.WorkStarts
            RemoveHandler DPFW.DataServer.WorkStopsWithSuccess, AddressOf f.WorkStopsWithSuccess
            RemoveHandler DPFW.DataServer.WorkStopsWithError, AddressOf f.WorkStopsWithError
            RemoveHandler DPFW.DataServer.Busy, AddressOf f.Busy
            f.Dispose()
        End Try
    End Sub

    Private Sub ShowSlideProperties(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim SlideProps As New Slide(ActivePresentation(), ActiveSlideIndex(), "")
        Dim f As New SlideProperties
        ' DataConnections is set before the settings are copied and before Loaded runs, so Loaded
        ' already has the list of connections.
        f.DataConnections = New Presentation(ActivePresentation(), DPFW.DataServer).DataQueries
        CopyProperties(SlideProps, f)
        ' Loaded is called directly here, not looked up as in EditShape. It comes after
        ' CopyProperties, so it sees the slide's values.
        f.Loaded()
        If f.ShowDialog() = DialogResult.OK Then CopyProperties(f, SlideProps)
        f.Dispose()
    End Sub

    Private Sub ShowSlideScrolling(ByRef Done As Boolean)
        Done = True
        If NoPresentation() Then Exit Sub
        Dim SlideProps As New Slide(ActivePresentation(), ActiveSlideIndex(), "")
        Dim f As New SlideScrolling
        ' Besides the settings, the dialog gets the PowerPoint slide from the active view, and
        ' OnSlideMaster is set to False.
        f.Slide = Globals.DataPoint.Application.ActiveWindow.View.Slide
        f.OnSlideMaster = False
        f.DataConnections = New Presentation(ActivePresentation(), DPFW.DataServer).DataQueries
        f.SlideDataConnections = SlideProps.SlideDataConnections
        f.Loaded()
        ' Only SlideDataConnections is written back on OK. No other slide setting changes through
        ' this dialog.
        If f.ShowDialog() = DialogResult.OK Then SlideProps.SlideDataConnections = f.SlideDataConnections
        f.Dispose()
    End Sub

    Private Sub ShowShapesTable(ByRef Done As Boolean)
        Done = True
        ' ShapeToEdit has already told the user when no shape is selected. Done stays True, so no
        ' second message follows. Each shape button pairs a dialog with the settings class of its
        ' kind and leaves the rest to EditShape.
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeTable, New Design.Table(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesChart(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeChart, New Design.Chart(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesGraph(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeGraph, New Design.Graph(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesImage(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeImage, New Design.Image(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesWebImage(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeWebImage, New Design.WebsiteImage(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesMeter(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        ' The check runs on the general Shape settings before any meter settings are built. A
        ' shape that fails it gets a message and no dialog.
        If Not New Design.Shape(ActivePresentation(), Shp, "").CanBeMeter() Then
            MsgBox("This shape cannot be turned into a meter.", MsgBoxStyle.Information, _ProgramName)
            Exit Sub
        End If
        EditShape(New ShapeMeter, New Design.Meter(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesPointer(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapePointer, New Design.Pointer(ActivePresentation(), Shp, ""))
    End Sub

    ''' <summary>
    ''' Steps the shape's column through the columns of its connection's data.
    ''' </summary>
    Private Function ShapeColumns(ByVal Shp As PowerPoint.Shape) As DataColumnCollection
        ' Returns the columns of the data the server holds for the shape's connection. Any shape
        ' type not named in the cases below returns Nothing, and the column buttons then do
        ' nothing.
        Dim Pres As PowerPoint.Presentation = ActivePresentation()
        ' Declared As Object, so DataConnectionID below is resolved late-bound at run time on
        ' whichever settings class was built. Each class in the cases must expose a member of that
        ' name.
        Dim Settings As Object
        Select Case New Design.Shape(Pres, Shp, "").ShapeType
            Case Design.Shape.enumShapeType.Audio : Settings = New Design.Audio(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Image : Settings = New Design.Image(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Meter : Settings = New Design.Meter(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Pointer : Settings = New Design.Pointer(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Object : Settings = New Design.Object(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Textbox : Settings = New Design.Textbox(Pres, Shp, "")
            Case Design.Shape.enumShapeType.Video : Settings = New Design.Video(Pres, Shp, "")
            Case Else : Return Nothing
        End Select
        Dim PresProps As New Presentation(Pres, DPFW.DataServer)
        ' The presentation is registered with the server first, as in EditShape, so GetData can
        ' find it by name.
        If Not DPFW.DataServer.Exists(PresProps.Name) Then DPFW.DataServer.AddServer(PresProps)
        ' GetData is asked for the shape's connection id under this presentation's name. The
        ' columns returned are what ColumnPlusOne and ColumnMinusOne step through.
        Return DPFW.DataServer.GetData(PresProps.Name, Settings.DataConnectionID).Columns
    End Function

    ''' <summary>
    ''' A clock reads no data: its dialog edits the format only.
    ''' </summary>
    Private Sub ShowShapesClock(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        Dim Settings As New Design.Clock(ActivePresentation(), Shp, "")
        Dim f As New ShapeClock
        ' The clock dialog does not go through EditShape. It gets no server, connection or shape
        ' inputs and no Loaded call. Only the clock settings are copied to it by name and, on OK,
        ' copied back.
        CopyProperties(Settings, f)
        If f.ShowDialog() = DialogResult.OK Then CopyProperties(f, Settings)
        f.Dispose()
    End Sub

    Private Sub ShowShapesTextbox(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeTextbox, New Design.Textbox(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesObject(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeObject, New Design.Object(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesAudio(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeAudio, New Design.Audio(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesVideo(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        EditShape(New ShapeVideo, New Design.Video(ActivePresentation(), Shp, ""))
    End Sub

    Private Sub ShowShapesColumnPlus1(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        Dim Columns As DataColumnCollection = ShapeColumns(Shp)
        ' When ShapeColumns returns Nothing for an unsupported shape type, the action ends
        ' silently, since Done is already True. Otherwise a new Shape settings object is built for
        ' the call, and its ColumnPlusOne receives the columns.
        If Not Columns Is Nothing Then Call New Design.Shape(ActivePresentation(), Shp, "").ColumnPlusOne(Columns)
    End Sub

    Private Sub ShowShapesColumnMinus1(ByRef Done As Boolean)
        Done = True
        Dim Shp As PowerPoint.Shape = ShapeToEdit()
        If Shp Is Nothing Then Exit Sub
        Dim Columns As DataColumnCollection = ShapeColumns(Shp)
        ' Same as the +C action, but steps the other way.
        If Not Columns Is Nothing Then Call New Design.Shape(ActivePresentation(), Shp, "").ColumnMinusOne(Columns)
    End Sub

End Module
