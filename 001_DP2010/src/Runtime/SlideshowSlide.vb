' Wraps one PowerPoint slide and decides, from the data connections its shapes use, whether the
' slide should be shown. The DataConnections setter keeps a copy of the connection list and scans
' the slide's shapes. Bind then walks every shape, including items inside groups, and records for
' each connection ID the lowest data row any data-enabled shape needs, or 0 when no shape uses
' that connection. The two Visible properties combine that map with the hide/show flags and the
' row counts of the connection data. Slide must be set before DataConnections, and Bind must run
' before either Visible property.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace Runtime

Public Class SlideShowSlide

    ''' <summary>
    ''' Passed with the connection ID to DataServer.GetData, so the data looked up is the data held
    ''' for this slide name.
    ''' </summary>
    Public Name As String
    Public DataServer As DataServer.Server
    ''' <summary>
    ''' Must be assigned before the DataConnections setter and before Bind, because both enumerate
    ''' Slide.Shapes.
    ''' </summary>
    Public Slide As PowerPoint.Slide

    ''' <summary>
    ''' Stays Nothing until the setter runs; Visible and DataConnectionRefreshRate enumerate it
    ''' without a null check, so reading them earlier throws.
    ''' </summary>
    Private _DataConnections As List(Of DataServer.DataConnection)
    Public WriteOnly Property DataConnections() As List(Of DataServer.DataConnection)
        Set(ByVal value As List(Of DataServer.DataConnection))
            ' The slide keeps its own list, so adding or removing items in the caller's list
            ' afterwards does not change this slide's connections; a value of Nothing throws at
            ' ToArray.
            _DataConnections = New List(Of DataServer.DataConnection)
            _DataConnections.AddRange(value.ToArray)

            Dim col As New Collection() ' verzameling van alle gebruikte dataconnectie-ID's

            ' Only one level of grouping is opened: a group shape itself is never inspected, only
            ' the shapes in its GroupItems.
            For Each sh As PowerPoint.Shape In Slide.Shapes
                If sh.Type = MsoShapeType.msoGroup Then
                    For Each sh1 As PowerPoint.Shape In sh.GroupItems
                        Call DataConnectionsPerShape(sh1, col)
                    Next

                Else
                    Call DataConnectionsPerShape(sh, col)
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Reads the data connection ID of one data-enabled shape and adds it to UsedConnections once;
    ''' shapes of any type not listed below contribute nothing.
    ''' </summary>
    Private Sub DataConnectionsPerShape(ByRef sh As PowerPoint.Shape, ByRef UsedConnections As Collection)
        ' The generic wrapper is read first only for DataPointEnabled and ShapeType; the
        ' type-specific wrapper built in each case is what supplies DataConnectionID.
        Dim r As New Design.Shape(Nothing, sh, "")

        If r.DataPointEnabled Then
            Select Case r.ShapeType
                Case Design.Shape.enumShapeType.Textbox
                    Dim r1 As New Design.Textbox(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    ' Collection keys are the string form of the ID, and Contains tests keys, so
                    ' an ID already present is skipped rather than making Add throw on a duplicate
                    ' key.
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Table
                    Dim r1 As New Design.Table(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Image
                    Dim r1 As New Design.Image(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Chart
                    Dim r1 As New Design.Chart(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Graph
                    Dim r1 As New Design.Graph(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Object
                    Dim r1 As New Design.Object(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Meter
                    Dim r1 As New Design.Meter(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Pointer
                    Dim r1 As New Design.Pointer(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Audio
                    Dim r1 As New Design.Audio(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Design.Shape.enumShapeType.Video
                    Dim r1 As New Design.Video(Nothing, sh, "")

                    Dim dcID As Integer = CInt(r1.DataConnectionID)
                    If UsedConnections.Contains(CStr(dcID)) = False Then UsedConnections.Add(dcID, CStr(dcID))

                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Visible tests these in a fixed order: HideWhenNoDataThisConnection, then HideWhenNoDataAll,
    ''' then ShowWhenNoDataThisConnection; only the first flag that is set decides the result.
    ''' </summary>
    Public HideWhenNoDataAll As Boolean
    Public HideWhenNoDataThisConnection As Boolean
    ''' <summary>
    ''' Compared directly with dc.ID, so it must equal the ID of one entry in the connection list to
    ''' have any effect.
    ''' </summary>
    Public HideWhenNoDataConnectionID As Double

    Public ShowWhenNoDataThisConnection As Boolean
    Public ShowWhenNoDataConnectionID As Double

    Public IsSlideDataScrolling As Boolean

    ''' <summary>
    ''' Keyed by CStr of the connection ID; during Bind the value is the lowest row number seen so
    ''' far, afterwards the lowest row needed or 0 for a connection no shape uses.
    ''' </summary>
    Private ConnectionInformation As Collections.SortedList  ' dictionary with connectionIDs and rows that need to be displayed

    ''' <summary>
    ''' Connection information could be used by developers directly in scheduled actions
    ''' </summary>
    Public Sub Bind()
        ' A new map is built on every call, so calling Bind again after shapes change recomputes
        ' the minimums from scratch.
        ConnectionInformation = New Collections.SortedList

        If _DataConnections IsNot Nothing Then
            For Each dc In _DataConnections
                ' Double.MaxValue is the starting value so the first real row number found is
                ' always lower; two connections with the same ID make SortedList.Add throw.
                ConnectionInformation.Add(CStr(dc.ID), Double.MaxValue)
            Next
        End If

        For Each sh As PowerPoint.Shape In Slide.Shapes
            ' Example: connections 1 and 2, a textbox on connection 1 at row 3 and a plain table
            ' on connection 1; the textbox lowers "1" to 3, the table lowers it to 1, and "2"
            ' stays at Double.MaxValue until the loop below.
            BindDoWork(sh, ConnectionInformation)
        Next

        If _DataConnections IsNot Nothing Then
            For Each dc In _DataConnections
                ' A value still at the sentinel means no data-enabled shape refers to this
                ' connection; 0 marks that case, and Visible treats it differently from a real row
                ' number.
                If ConnectionInformation(CStr(dc.ID)) = Double.MaxValue Then
                    ConnectionInformation(CStr(dc.ID)) = 0
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies BindShape to the shape, or to each item of a group, but only when the shape has
    ''' DataPointEnabled set.
    ''' </summary>
    Private Sub BindDoWork(ByRef sh As PowerPoint.Shape, ByRef ConnectionInformation As Collections.SortedList)
        If sh.Type = MsoShapeType.msoGroup Then
            For Each sh1 As PowerPoint.Shape In sh.GroupItems
                Dim shperties As New Design.Shape(Nothing, sh1, "")
                If shperties.DataPointEnabled = True Then ' dit moet natuurlijk ook voor images gelden
                    BindShape(sh1, shperties, ConnectionInformation)
                End If
            Next
        Else
            Dim shperties As New Design.Shape(Nothing, sh, "")
            If shperties.DataPointEnabled = True Then
                BindShape(sh, shperties, ConnectionInformation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each branch may only lower the stored value for the shape's connection, so the map ends
    ''' holding the minimum row across all shapes sharing that connection.
    ''' </summary>
    Private Sub BindShape(ByRef sh As PowerPoint.Shape, ByRef shapeprops As Design.Shape, ByRef ConnectionInformation As Collections.SortedList)
        Select Case shapeprops.ShapeType
            Case Design.Shape.enumShapeType.Textbox
                Dim r As New Design.Textbox(Nothing, sh, "")
                ' Shapes whose connection ID is not one of this slide's connections are ignored
                ' instead of being added.
                If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                    If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                End If

                ' in feite beter een ordered listlgetal

            Case Design.Shape.enumShapeType.Table, Design.Shape.enumShapeType.Image, Design.Shape.enumShapeType.Chart, Design.Shape.enumShapeType.Graph, Design.Shape.enumShapeType.Object, Design.Shape.enumShapeType.Meter, Design.Shape.enumShapeType.Pointer, Design.Shape.enumShapeType.Audio, Design.Shape.enumShapeType.Video
                ' The shape type is tested a second time here; a new type needs an entry both in
                ' the outer Case list and in this inner Select to be handled.
                Select Case shapeprops.ShapeType
                    Case Design.Shape.enumShapeType.Table
                        Dim r As New Design.Table(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If 1 < ConnectionInformation(CStr(r.DataConnectionID)) Then
                                ' A table without a special row selection is taken to need data
                                ' from row 1.
                                If r.SpecialRowSelection = False Then
                                    ConnectionInformation(CStr(r.DataConnectionID)) = 1
                                Else
                                    ' With a special row selection, the start position of that
                                    ' selection replaces the minimum only when it is lower.
                                    If r.RowSelectionStartPosition < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowSelectionStartPosition
                                End If
                            End If
                        End If

                    Case Design.Shape.enumShapeType.Image
                        Dim r As New Design.Image(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If

                    ' A chart is taken to need data from row 1, whatever row number its properties
                    ' hold.
                    Case Design.Shape.enumShapeType.Chart
                        Dim r As New Design.Chart(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If 1 < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = 1
                        End If

                    Case Design.Shape.enumShapeType.Graph
                        Dim r As New Design.Graph(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            ' A graph is taken to need data from row 1.
                            If 1 < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = 1
                        End If

                    Case Design.Shape.enumShapeType.Object
                        Dim r As New Design.Object(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If

                    Case Design.Shape.enumShapeType.Meter
                        Dim r As New Design.Meter(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If

                    Case Design.Shape.enumShapeType.Pointer
                        Dim r As New Design.Pointer(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If

                    Case Design.Shape.enumShapeType.Audio
                        Dim r As New Design.Audio(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If

                    Case Design.Shape.enumShapeType.Video
                        Dim r As New Design.Video(Nothing, sh, "")
                        If ConnectionInformation.Contains(CStr(r.DataConnectionID)) Then
                            If r.RowNumber < ConnectionInformation(CStr(r.DataConnectionID)) Then ConnectionInformation(CStr(r.DataConnectionID)) = r.RowNumber
                        End If
                End Select

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Returns the visibility that follows from the data DataServer currently holds for this slide,
    ''' writing progress markers to the log file as it goes.
    ''' </summary>
    Public ReadOnly Property Visible As Boolean
        Get
            modFunctions.LogMessageToFile("Slide visibility (A) " & Slide.SlideNumber.ToString)

            ' With no hide/show flag set the slide is always shown and no data is fetched.
            If HideWhenNoDataAll = False And HideWhenNoDataThisConnection = False And ShowWhenNoDataThisConnection = False Then
                modFunctions.LogMessageToFile("Slide visibility (B) ")
                Return True
            End If

            ' HIDEWHENNODATATHISCONNECTION
            If HideWhenNoDataThisConnection Then
                modFunctions.LogMessageToFile("Slide visibility (C) ")
                For Each dc In _DataConnections
                    If dc.ID = HideWhenNoDataConnectionID Then
                        Dim dt As DataTable = DataServer.GetData(Name, dc.ID)
                        If dt IsNot Nothing Then
                            ' Example: with a minimum of 0 a table of 2 rows shows the slide; with
                            ' a minimum of 3 the same table gives 2 >= 3, so the slide is hidden.
                            If ConnectionInformation(CStr(dc.ID)) = 0 Then
                                modFunctions.LogMessageToFile("Slide visibility (C1) " & dt.Rows.Count)
                                Return dt.Rows.Count > 0
                            Else
                                modFunctions.LogMessageToFile("Slide visibility (C2) " & dt.Rows.Count & " | " & ConnectionInformation(CStr(dc.ID)))
                                Return dt.Rows.Count >= ConnectionInformation(CStr(dc.ID))
                            End If
                        End If
                    End If
                Next
                ' Reached when no connection has the configured ID or GetData returns Nothing for
                ' it, and the slide is then hidden.
                Return False
            End If

            ' HIDEWHENNODATAALL
            If HideWhenNoDataAll = True Then
                modFunctions.LogMessageToFile("Slide visibility (D) ")
                ' Starts as True and is cleared by the first connection that has enough rows, so
                ' one connection with data is enough to keep the slide visible.
                Dim allNoData As Boolean = True
                For Each dc In _DataConnections
                    If ConnectionInformation.Contains(CStr(dc.ID)) Then
                        Dim dt As DataTable = DataServer.GetData(Name, dc.ID)
                        ' An unused connection has a minimum of 0. Such a connection keeps the
                        ' slide visible only when GetData returns a table with at least one row.
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Rows.Count >= ConnectionInformation(CStr(dc.ID)) Then
                            modFunctions.LogMessageToFile("Slide visibility (D1) " & dt.Rows.Count & " | " & ConnectionInformation(CStr(dc.ID)))
                            allNoData = False
                            Exit For
                        End If
                    End If
                Next
                Return If(allNoData, False, True)
            End If

            ' SHOWWHENNODATATHISCONNECTION
            If ShowWhenNoDataThisConnection Then
                modFunctions.LogMessageToFile("Slide visibility (E) ")
                For Each dc In _DataConnections
                    If dc.ID = ShowWhenNoDataConnectionID Then
                        Dim dt As DataTable = DataServer.GetData(Name, dc.ID)
                        If dt IsNot Nothing Then
                            modFunctions.LogMessageToFile("Slide visibility (F) " & dt.Rows.Count)
                            modFunctions.LogMessageToFile("Slide visibility (G) " & dt.Rows.Count)
                            ' The slide is shown only when the watched connection returns a table
                            ' with zero rows.
                            Return dt.Rows.Count = 0
                        End If
                    End If
                Next
            End If
            ' Reached when ShowWhenNoDataThisConnection is set but its connection is not found or
            ' GetData returns Nothing, so the slide is hidden.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Return visibility (True) and reasons when to get hidden.
    ''' </summary>
    ''' <param name="ConnectionID"></param>
    ''' <param name="NewData"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Visible(ByVal ConnectionID As Double, ByVal NewData As DataTable) As Object
        Get
            ' Returns True, False or Nothing; Nothing means this update cannot decide, so callers
            ' must test for Nothing before using the result as a Boolean.
            If HideWhenNoDataAll = False And HideWhenNoDataThisConnection = False And ShowWhenNoDataThisConnection = False Then
                Return True
            End If

            ' HIDEWHENNODATATHISCONNECTION
            If HideWhenNoDataThisConnection Then
                ' The watched ID must be in the map filled by Bind, and the update must be for
                ' that same connection, before NewData is judged.
                If ConnectionInformation.Contains(CStr(HideWhenNoDataConnectionID)) Then
                    For Each dc In _DataConnections
                        If dc.ID = HideWhenNoDataConnectionID And dc.ID = ConnectionID Then
                            If NewData IsNot Nothing Then
                                ' With a minimum of 0, for a connection used by no shape, any
                                ' non-null table, even an empty one, gives True here.
                                Return NewData.Rows.Count >= ConnectionInformation(CStr(dc.ID))
                            Else
                                ' er is datamanagement maar er is geen nieuwe data
                            End If
                        End If
                    Next
                End If
                ' Nothing is returned when the update belongs to a different connection, NewData
                ' is Nothing or the watched ID is not in the map.
                Return Nothing
            End If

            ' ANDERS
            If HideWhenNoDataAll = True Then
                ' Same rule as the parameterless Visible: one connection with enough rows keeps
                ' the slide visible.
                Dim allNoData As Boolean = True
                For Each dc In _DataConnections
                    If ConnectionInformation.Contains(CStr(dc.ID)) Then
                        ' NewData is tested for its own connection; other connections use the
                        ' data the server holds for them. An empty table never counts as data.
                        Dim dt As DataTable = If(dc.ID = ConnectionID, NewData, DataServer.GetData(Name, dc.ID))
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Rows.Count >= ConnectionInformation(CStr(dc.ID)) Then
                            allNoData = False
                            Exit For
                        End If
                    End If
                Next
                ' False only when no connection in the map passed the row test.
                Return If(allNoData, False, True)
            End If

            ' SHOWWHENNODATATHISCONNECTION
            If ShowWhenNoDataThisConnection Then
                If ConnectionInformation.Contains(CStr(ShowWhenNoDataConnectionID)) Then
                    LogMessageToFile("ShowWhenNoDataConnectionID: " & ShowWhenNoDataConnectionID)
                    For Each dc In _DataConnections
                        If dc.ID = ShowWhenNoDataConnectionID And dc.ID = ConnectionID Then
                            If NewData IsNot Nothing Then
                                ' Returns True when the update for the watched connection has no
                                ' rows, otherwise False.
                                Return NewData.Rows.Count = 0
                            Else
                                ' er is datamanagement maar er is geen nieuwe data
                            End If
                        End If
                    Next
                End If
                ' As in the hide case, Nothing leaves the decision open when this update does not
                ' concern the watched connection.
                Return Nothing
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Looks up the connection whose ID equals dcIndex and returns its RefreshRate multiplied by
    ''' 1000.
    ''' </summary>
    ReadOnly Property DataConnectionRefreshRate(ByVal dcIndex As Double) As Double
        Get
            For Each dc In _DataConnections
                ' Example: a connection with RefreshRate 5 returns 5000; the first matching ID
                ' wins.
                If dc.ID = dcIndex Then Return dc.RefreshRate * 1000
            Next
            ' Used when no connection has the requested ID.
            Return 1000
        End Get
    End Property
End Class

End Namespace
