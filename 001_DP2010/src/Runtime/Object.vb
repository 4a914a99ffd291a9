' Keeps a linked PowerPoint shape pointing at a file whose path comes from one cell of a
' DataTable, and refreshes it during a slide show. The constructor records the shape's slide index
' and the presentation's intelligent-refreshing setting. The caller then supplies the slide
' settings, show window and table through the write-only properties, and work is skipped while
' these are Nothing. Each AutoRefresh timer tick and each due ScrollNext call ends in Apply, which
' turns the row at the current scroll offset into a full path.
Imports System.ComponentModel
Imports DP2010.Design
Imports Microsoft.Office.Interop

Namespace Runtime
Public Class [Object]
	Private WithEvents _tmr As Timers.Timer
	Dim _Shape As PowerPoint.Shape
	Dim _Alive As Boolean
	''' <summary>
	''' Index of the shape's slide, compared with the show's CurrentShowPosition on every timer
	''' tick.
	''' </summary>
	Dim _SlideNumber As Double
	Dim _Designing As Boolean
	Dim _ActivePresentationFilename As String
	Dim _SlideProperties As DP2010.Slide
	Dim _DataConnectionID As Double
	Dim _Column As String
	Dim _RowNumber As Double
	Dim _ObjectColumnContains As DP2010.Design.Object.enumObjectColumnContains
	Dim _ObjectColumnContainsFolder As String
	Dim _ObjectColumnContainsExtension As String
	Dim _DataTable As DataTable
	Dim _WillScroll As Boolean = False
	Dim _ScrollWaited As Integer
	Dim _ScrollTime As Integer
	''' <summary>
	''' Rows added to _RowNumber when reading the table; back to 0 when Alive is set False or the
	''' scroll passes the last row.
	''' </summary>
	Dim _ScrollPosition As Double
	Dim _ScrollSize As Double
	Dim _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
	Dim _SlideShowWindow As PowerPoint.SlideShowWindow
	Dim _AutoRefreshRate As Double = 1000
	Dim _IntelligentRefreshing As Boolean = True
	Dim _ScrollNextThread As Threading.Thread
	Public Sub New(Designing As Boolean, PresentationFileName As String, Shape As PowerPoint.Shape, DataConnectionID As Double, Column As String, RowNumber As Double, ObjectColumnContains As DP2010.Design.Object.enumObjectColumnContains, ObjectColumnContainsFolder As String, ObjectColumnContainsExtension As String, DataTable As DataTable)
		_Designing = Designing
		_ActivePresentationFilename = PresentationFileName
		_Shape = Shape
		_DataConnectionID = DataConnectionID
		_Column = Column
		_RowNumber = RowNumber
		_ObjectColumnContains = ObjectColumnContains
		_ObjectColumnContainsFolder = ObjectColumnContainsFolder
		_ObjectColumnContainsExtension = ObjectColumnContainsExtension
		_DataTable = DataTable
		' The row number arrives 1-based and is kept 0-based for DataTable indexing, so row 1
		' reads Rows(0).
		_RowNumber -= 1

		' record slide number for later use
		Dim Slide As PowerPoint.Slide = _Shape.Parent
		_SlideNumber = Slide.SlideIndex

		' Shape.Parent is the slide and its parent the presentation; the Presentation wrapper is
		' built here only to read IntelligentRefreshing.
		Dim presFile As PowerPoint.Presentation = _Shape.Parent.parent
		Dim objPres As New Presentation(presFile, Nothing)
		_IntelligentRefreshing = objPres.IntelligentRefreshing

	End Sub

	Public WriteOnly Property SlideProperties As Slide
		Set(value As Slide)
			_SlideProperties = value
		End Set
	End Property
	Public WriteOnly Property SlideShowWindow As PowerPoint.SlideShowWindow
		Set(value As PowerPoint.SlideShowWindow)
			_SlideShowWindow = value
		End Set
	End Property

	ReadOnly Property DataConnectionID As Double
		Get
			Return _DataConnectionID
		End Get
	End Property
	Public WriteOnly Property DataTable As DataTable
		Set(value As DataTable)
			_DataTable = value
		End Set
	End Property
	Public Property Shape As PowerPoint.Shape
		Set(value As PowerPoint.Shape)
			_Shape = value
		End Set
		Get
			Return _Shape
		End Get
	End Property
	Public Property AutoRefreshRate As Double
		Set(value As Double)
			_AutoRefreshRate = value
			' Zero falls back to 1000 ms, since a System.Timers.Timer interval must be positive.
			If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
		End Set
		Get
			Return _AutoRefreshRate
		End Get
	End Property
	Public Property AutoRefresh As Boolean
		Set(value As Boolean)
			If value Then
				' Turning it on again replaces the old timer so only one fires; the interval is
				' read now, so set AutoRefreshRate first.
				If _tmr IsNot Nothing Then _tmr.Dispose()
				_tmr = New Timers.Timer(Me.AutoRefreshRate)
				_tmr.AutoReset = True
				_tmr.Start()
			Else
				If _tmr IsNot Nothing Then
					_tmr.Stop()
					_tmr.Dispose()
					_tmr = Nothing
				End If
			End If
		End Set
		Get
			Return _tmr IsNot Nothing AndAlso _tmr.Enabled
		End Get
	End Property

	Public Property FirstShapeOnSlideOfMasterScrollingConnection As Boolean
		Get
			Return _FirstShapeOnSlideOfMasterScrollingConnection
		End Get
		Set(value As Boolean)
			_FirstShapeOnSlideOfMasterScrollingConnection = value
		End Set
	End Property


	Public Sub Apply()

		If _Shape IsNot Nothing Then
			If _DataTable IsNot Nothing Then
				If _DataTable.Columns.Contains(_Column) Then
					Dim ObjectFile As String = ""
					' Example: row number 2 becomes 1; with a scroll of 3 and 5 rows, index 4 is
					' read, but a scroll of 4 gives 5, past the last row, and the path stays
					' empty.
					If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
						' Concatenating with an empty string turns a DBNull cell into an empty
						' string before CStr.
						ObjectFile = CStr(_DataTable.Rows(_RowNumber + _ScrollPosition)(_Column) & "")
					End If

					If ObjectFile <> "" Then

						' The fields are normalised in place, so the folder gains its trailing
						' backslash and the extension its leading dot once, and later calls find
						' them done.
						If _ObjectColumnContainsFolder IsNot Nothing AndAlso _ObjectColumnContainsFolder <> "" Then
							If _ObjectColumnContainsFolder.EndsWith("\") = False Then
								_ObjectColumnContainsFolder = _ObjectColumnContainsFolder & "\"
							End If
						End If
						If _ObjectColumnContainsExtension IsNot Nothing AndAlso _ObjectColumnContainsExtension <> "" Then
							If _ObjectColumnContainsExtension.StartsWith(".") = False Then
								_ObjectColumnContainsExtension = "." & _ObjectColumnContainsExtension
							End If
						End If

						' The setting says which parts the cell holds and the rest are added: with
						' FilenameOnly, folder C:\img, extension png and cell a, the path is
						' C:\img\a.png.
						Select Case _ObjectColumnContains
							Case DP2010.Design.Object.enumObjectColumnContains.FolderFilenameExtension
								ObjectFile = ObjectFile
							Case DP2010.Design.Object.enumObjectColumnContains.FilenameExtension
								ObjectFile = _ObjectColumnContainsFolder & ObjectFile
							Case DP2010.Design.Object.enumObjectColumnContains.FilenameOnly
								ObjectFile = _ObjectColumnContainsFolder & ObjectFile & _ObjectColumnContainsExtension
							Case DP2010.Design.Object.enumObjectColumnContains.FolderFilename
								ObjectFile = ObjectFile & _ObjectColumnContainsExtension
						End Select
						ObjectFile = ReplaceSystemFolders(ObjectFile, _ActivePresentationFilename)
					End If
					' The link changes only when the path differs, so steady ticks cost one
					' comparison; an empty path from a missing row or blank cell also replaces the
					' source, and Update runs even if the assignment failed.
					If _Shape.LinkFormat.SourceFullName <> ObjectFile Then
						LogMessageToFile("Object " & _Shape.Name & " apply: " & _Shape.LinkFormat.SourceFullName & " becomes " & ObjectFile)
						Try
							_Shape.LinkFormat.SourceFullName = ObjectFile
						Catch ex As Exception
							LogMessageToFile("Failed to update source of " & _Shape.Name & " apply: " & ex.Message)
						End Try
						_Shape.LinkFormat.Update()

					End If

				End If

			End If
		End If
	End Sub

	Public Sub BlankOnSave_Set()
		If _Shape IsNot Nothing Then
			If _DataTable IsNot Nothing Then
				_Shape.LinkFormat.SourceFullName = ""
			End If
		End If
	End Sub
	Private Sub _tmr_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmr.Elapsed
		Try
			If _SlideShowWindow IsNot Nothing Then
				' Refreshes while the show is on this slide, when NextVisibleSlide for the current
				' position gives this slide, or on every tick once intelligent refreshing is off;
				' exceptions are swallowed so the timer thread never throws.
				If (_SlideShowWindow.View.CurrentShowPosition = _SlideNumber) Then
					Apply()
				ElseIf NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
					Apply()
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' False resets the scroll state. True looks up this shape's connection: a matching ID,
	''' scrolling or not, leaves the loop, and the Apply below runs in either case.
	''' </summary>
	Public WriteOnly Property Alive As Boolean
		Set(value As Boolean)
			_Alive = value
			_WillScroll = value
			If value = False Then
				_ScrollPosition = 0
				_ScrollWaited = 0
			Else
				_WillScroll = False
				If _SlideProperties IsNot Nothing Then
					If _SlideProperties.SlideDataConnections IsNot Nothing Then
						For Each sdc As SlideDataConnection In _SlideProperties.SlideDataConnections
							If _DataConnectionID = sdc.ID Then
								If sdc.ScrollEnabled = True Then
									_WillScroll = True
									' ScrollTime is in seconds and stored in milliseconds; a
									' running refresh timer is retimed to the scroll interval.
									_ScrollTime = sdc.ScrollTime * 1000
									_ScrollSize = sdc.ScrollStep
									_ScrollPosition = 0
									If _tmr IsNot Nothing Then
										_tmr.Interval = _ScrollTime
									End If
								End If
								Exit For
							End If
						Next
						Apply()
					End If
				End If
			End If
		End Set
	End Property

	Public Sub ScrollNext()
		' Calls are ignored until Alive has been set True.
		If _Alive Then ScrollNextWorker()
	End Sub
	Sub ScrollNextWorker()
		Try
			' alive if the timing is right
			_ScrollWaited += 1000 ' 1 second has elapsed
			If _ScrollWaited >= _ScrollTime Then
				' indeed there is another slideshow showing a shape that is scrolling
				_ScrollWaited = 0
				_ScrollPosition += _ScrollSize
				If _DataTable IsNot Nothing Then
					' Example: 10 rows and step 4 give offsets 0, 4, 8, then 12 exceeds 9 and
					' returns to 0. Only the shape flagged first advances the show, so a wrap
					' moves one slide, not one per shape.
					If _ScrollPosition > (_DataTable.Rows.Count - 1) Then
						_ScrollPosition = 0
						If _FirstShapeOnSlideOfMasterScrollingConnection Then
							Try
								If _SlideShowWindow IsNot Nothing Then
									_SlideShowWindow.View.Next()
								End If
							Catch ex As Exception
							End Try
						End If
					End If
				End If
				' this one is also scrolling. So update content
				Apply()
			End If
		Catch
		End Try
	End Sub
End Class
End Namespace
