' Places a PowerPoint shape on its slide from X and Y values in a DataTable, scaled to the slide
' size, and can also set its caption, rotation, font colour and fill colour from other columns.
' While designing, only the original shape shows the current row. In a running show each further
' row gets a duplicate of the shape, kept in a collection keyed by row index, created on demand
' and deleted once no longer shown or when Alive is set False. Setting Alive True creates that
' collection, so it must come before a runtime Apply. The timer handler, Alive and ScrollNext
' share one lock around Apply so duplicates are never created and deleted at once.
Imports System.ComponentModel
Imports DP2010.Design
Imports Microsoft.Office.Interop


Namespace Runtime
Public Class Pointer
	Private WithEvents _tmr As Timers.Timer
	Dim _Shape As PowerPoint.Shape
	Dim _Alive As Boolean
	Dim _SlideNumber As Double
	Dim _Designing As Boolean
	Dim _ActivePresentationFilename As String
	Dim _SlideProperties As DP2010.Slide
	Dim _DataConnectionID As Double
	Dim _ColumnX As String
	Dim _ColumnY As String
	Dim _RowNumber As Double
	Dim _ScaleX As Double
	Dim _ScaleY As Double
	Dim _Rotation As String
	Dim _FontColor As String
	Dim _FillColor As String
	Dim _Caption As String
	Dim _DataTable As DataTable
	Dim _WillScroll As Boolean = False
	Dim _ScrollWaited As Integer
	Dim _ScrollTime As Integer
	Dim _ScrollPosition As Double
	Dim _ScrollSize As Double
	''' <summary>
	''' Slide size in points, cached by ActivePresentation and used to turn scaled X and Y values
	''' into positions.
	''' </summary>
	Dim _PageSetupSlideWidth As Double
	Dim _PageSetupSlideHeight As Double
	Dim _FirstShapeOnSlideOfMasterScrollingConnection As Boolean
	Dim _activepresentation As PowerPoint.Presentation
	Dim _SlideShowWindow As PowerPoint.SlideShowWindow
	Dim _AutoRefreshRate As Double = 1000
	''' <summary>
	''' Duplicate shapes keyed by the string of their absolute row index, row number plus scroll
	''' offset; Nothing until Alive is set True.
	''' </summary>
	Dim _Duplicates As Collection
	Dim _IntelligentRefreshing As Boolean = True
	Dim _ScrollNextThread As Threading.Thread
	''' <summary>
	''' Shared by the timer handler, Alive and ScrollNextWorker; Monitor locks are re-entrant, so
	''' Alive can call Apply while holding it.
	''' </summary>
	Private ReadOnly _ApplyLock As New Object
	Public Sub New(Designing As Boolean, PresentationFileName As String, Shape As PowerPoint.Shape, DataConnectionID As Double, ColumnX As String, ColumnY As String, RowNumber As Double, ScaleX As Double, ScaleY As Double, Rotation As String, FontColor As String, FillColor As String, Caption As String, DataTable As DataTable)
		_Designing = Designing
		_ActivePresentationFilename = PresentationFileName
		_Shape = Shape
		_DataConnectionID = DataConnectionID
		_ColumnX = ColumnX
		_ColumnY = ColumnY
		_RowNumber = RowNumber
		_ScaleX = ScaleX
		_ScaleY = ScaleY
		_Rotation = Rotation
		_FontColor = FontColor
		_FillColor = FillColor
		_Caption = Caption
		_DataTable = DataTable
		' The row number arrives 1-based and is kept 0-based, so row 1 reads Rows(0).
		_RowNumber -= 1

		' record slide number for later use
		Dim Slide As PowerPoint.Slide = _Shape.Parent
		_SlideNumber = Slide.SlideIndex

		Dim presFile As PowerPoint.Presentation = _Shape.Parent.parent
		Dim objPres As New Presentation(presFile, Nothing)
		_IntelligentRefreshing = objPres.IntelligentRefreshing

	End Sub

	Public WriteOnly Property ActivePresentation As PowerPoint.Presentation
		Set(value As PowerPoint.Presentation)
			_activepresentation = value
			' The slide size is read once here; setting SlideShowWindow also sets this, so the
			' window alone is enough.
			_PageSetupSlideWidth = value.PageSetup.SlideWidth
			_PageSetupSlideHeight = value.PageSetup.SlideHeight
		End Set
	End Property
	Public WriteOnly Property SlideProperties As Slide
		Set(value As Slide)
			_SlideProperties = value
		End Set
	End Property
	Public WriteOnly Property SlideShowWindow As PowerPoint.SlideShowWindow
		Set(value As PowerPoint.SlideShowWindow)
			_SlideShowWindow = value
			Me.ActivePresentation = value.Presentation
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
			If _AutoRefreshRate = 0 Then _AutoRefreshRate = 1000
		End Set
		Get
			Return _AutoRefreshRate
		End Get
	End Property
	Public Property AutoRefresh As Boolean
		Set(value As Boolean)
			If value Then
				' The old timer is stopped and disposed first so only one fires; the interval is
				' read now, so set AutoRefreshRate before.
				If _tmr IsNot Nothing Then
					_tmr.Stop()
					_tmr.Dispose()
				End If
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

		If _Designing = True Then
			' only set the first row
			ApplyShape(_Shape, _RowNumber + _ScrollPosition)
			If _Shape.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then
				_Shape.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
			End If

		Else
			' runtime
			' show the rows just as you would design it, but as many as the table has rows
			'	e.g. if it's all the rows in the table, even if 1 row has to be plotted, set each row
			'	but if it's a scrolling data connection, still use duplicates

			If _Shape.Visible <> (_DataTable.Rows.Count > 0) Then
				' msoTrue=-1 and True=-1
				' msoFalse=0 and False=0
				_Shape.Visible = (_DataTable.Rows.Count > 0)
			End If

			' If a data connection with only 1 row of data is linked to a shape,
			' and a scrolling data connection is linked to the same shape,
			' now by default we expect to plot the single row for the first row returned by the scrolling data connection

			' now by default we plot them in a logical sequence
			For aa As Double = 0 To (_DataTable.Rows.Count - 1)
				' Row 0 uses the original shape; while a snapshot is generated every pass
				' reapplies the first row to it and no duplicates are made.
				If aa = 0 Or GeneratingSnapShotPresentation Then
					ApplyShape(_Shape, _RowNumber + _ScrollPosition)
				Else
					Dim Sh As PowerPoint.Shape
					' Example: row number 0, scroll 0 and 3 rows give keys 1 and 2; after
					' scrolling by 2 the keys become 3 and 4.
					Dim RowNumber As Double = aa + _RowNumber + _ScrollPosition
					If _Duplicates.Contains(RowNumber.ToString) = False Then
						Sh = _Shape.Duplicate()(1)
						Dim P As New DP2010.Design.Pointer(_activepresentation, Sh, "")
						P.RowNumber += aa ' need to change pointer so apply sets for the row we want
					Else
						Sh = _Duplicates(RowNumber.ToString)
					End If
					' A shape taken from the collection is reused, so a row already shown only
					' moves or recolours its existing duplicate.
					ApplyShape(Sh, aa + _RowNumber + _ScrollPosition)
					If _Duplicates.Contains(RowNumber.ToString) = False Then
						_Duplicates.Add(Sh, RowNumber.ToString)
					End If

				End If
			Next
			If GeneratingSnapShotPresentation = False Then
				' remove duplicates not needed
				Dim Needed As New System.Collections.Generic.List(Of Object)
				' Starts at 1 because row 0 is the original shape, never in the collection; the
				' keys gathered are those the loop above just used.
				For aa As Double = 1 To (_DataTable.Rows.Count - 1)
					Dim Key As String = (aa + _RowNumber + _ScrollPosition).ToString
					If _Duplicates.Contains(Key) Then Needed.Add(_Duplicates(Key))
				Next
				' Walks backwards because Remove by index shifts later items, and Collection
				' indexes are 1-based; in the example, keys 1 and 2 are deleted after the scroll.
				For aa As Integer = _Duplicates.Count To 1 Step -1
					If Not Needed.Contains(_Duplicates(aa)) Then
						CType(_Duplicates(aa), PowerPoint.Shape).Delete()
						_Duplicates.Remove(aa)
					End If
				Next
			End If
		End If

	End Sub

	Private Sub ApplyShape(sh As PowerPoint.Shape, Row As Double)

		' Any failure stops the update silently, leaving what was already written: position first,
		' then caption, rotation and colours.
		Try

			Dim X As Double = 0
			Dim Y As Double = 0
			Dim R As Double = 0
			Dim FC As String = ""
			Dim FI As String = ""

			' A row outside the table or a missing column leaves the value at 0.
			If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 _
				AndAlso _DataTable.Columns.Contains(_ColumnX) _
				AndAlso Row <= _DataTable.Rows.Count - 1 Then
				Dim Xv As Object = _DataTable.Rows(Row)(_ColumnX)
				If Not IsDBNull(Xv) Then X = CDbl(Xv)
			End If
			' The value over its scale is a fraction of the slide: X 50 with ScaleX 100 on a
			' 960-point slide gives 480, and a 40-point-wide shape gets Left 460 so its centre
			' sits on the point.
			Dim XP As Double = X / _ScaleX
			Dim XW As Double = _PageSetupSlideWidth * XP
			Dim XL As Double = XW
			If sh.Width > 0 Then XL = XW - (sh.Width / 2)

			If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 _
				AndAlso _DataTable.Columns.Contains(_ColumnY) _
				AndAlso Row <= _DataTable.Rows.Count - 1 Then

				Dim Yv As Object = _DataTable.Rows(Row)(_ColumnY)
				If Not IsDBNull(Yv) Then Y = CDbl(Yv)
			End If
			Dim YP As Double = Y / _ScaleY
			Dim YH As Double = _PageSetupSlideHeight * YP
			Dim YT As Double = YH
			' Same for Y, centring the shape vertically on the scaled height.
			If sh.Height > 0 Then YT = YH - (sh.Height / 2)

			If _Caption IsNot Nothing AndAlso _Caption <> "" AndAlso _DataTable.Columns.Contains(_Caption) AndAlso Row <= _DataTable.Rows.Count - 1 Then
				Dim v As Object = _DataTable.Rows(Row)(_Caption)
			End If
			If _Rotation IsNot Nothing AndAlso _Rotation <> "" AndAlso _DataTable.Columns.Contains(_Rotation) AndAlso Row <= _DataTable.Rows.Count - 1 Then
				Dim Rv As Object = _DataTable.Rows(Row)(_Rotation)
				If Not IsDBNull(Rv) Then R = CDbl(Rv)
			End If

			If _FontColor IsNot Nothing AndAlso _FontColor <> "" AndAlso _DataTable.Columns.Contains(_FontColor) AndAlso Row <= _DataTable.Rows.Count - 1 Then
				Dim FCv As Object = _DataTable.Rows(Row)(_FontColor)
				If Not IsDBNull(FCv) Then FC = CStr(FCv)
			End If
			If _FillColor IsNot Nothing AndAlso _FillColor <> "" AndAlso _DataTable.Columns.Contains(_FillColor) AndAlso Row <= _DataTable.Rows.Count - 1 Then
				Dim FIv As Object = _DataTable.Rows(Row)(_FillColor)
				If Not IsDBNull(FIv) Then FI = CStr(FIv)
			End If

			' Properties are written only when they differ, avoiding needless updates of the
			' slide.
			If sh.Left <> XL Then sh.Left = XL
			If sh.Top <> YT Then sh.Top = YT

			If _Caption IsNot Nothing AndAlso sh.HasTextFrame AndAlso _DataTable.Columns.Contains(_Caption) AndAlso Row <= _DataTable.Rows.Count - 1 Then
				sh.TextFrame.TextRange.Text = CStr(_DataTable.Rows(Row)(_Caption))
			End If

			If _Rotation IsNot Nothing AndAlso sh.Rotation <> R Then sh.Rotation = R

			If _FontColor IsNot Nothing Then
				' Colours are read as three comma-separated numbers, such as 255,0,0; any other
				' count of parts leaves the colour unchanged.
				Dim FCc As String() = FC.Split(",")
				If FCc.GetUpperBound(0) = 2 Then
					Dim fR As Single = FCc(0)
					Dim fG As Single = FCc(1)
					Dim fB As Single = FCc(2)

					If sh.TextFrame.TextRange.Font.Color.RGB <> RGB(fR, fG, fB) Then sh.TextFrame.TextRange.Font.Color.RGB = RGB(fR, fG, fB)
				End If
			End If
			If _FillColor IsNot Nothing Then
				Dim FIc As String() = FI.Split(",")
				If FIc.GetUpperBound(0) = 2 Then
					Dim fR As Single = FIc(0)
					Dim fG As Single = FIc(1)
					Dim fB As Single = FIc(2)

					If sh.Fill.ForeColor.RGB <> RGB(fR, fG, fB) Then sh.Fill.ForeColor.RGB = RGB(fR, fG, fB)
				End If
			End If

		Catch ex As Exception

		End Try


	End Sub

	Public Sub BlankOnSave_Set()

		' Clears only the original shape's text; duplicates are not touched.
		_Shape.TextFrame.TextRange.Text = ""

	End Sub

	Public Sub Apply(ByRef Caption As Double)

		If _Shape IsNot Nothing Then
			If _DataTable IsNot Nothing Then
				If _DataTable.Columns.Contains(_ColumnX) And _DataTable.Columns.Contains(_ColumnY) Then

					Dim Row As String = ""
					If _RowNumber + _ScrollPosition <= _DataTable.Rows.Count - 1 Then
						Row = CStr(_DataTable.Rows(_RowNumber + _ScrollPosition)(_ColumnX) & "," & _DataTable.Rows(_RowNumber + _ScrollPosition)(_ColumnY))
					End If
					If IsNumeric(Row) Then
						Dim RowIndex As Double = CInt(Row)
					End If
				End If
			End If
		End If

	End Sub
	Private Sub _tmr_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmr.Elapsed
		' The slide test runs outside the lock; only Apply is serialised, and it is tried a second
		' time if the first attempt throws.
		Dim Change As Boolean = False
		Try
			If _SlideShowWindow IsNot Nothing Then
				If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
					Change = True
				ElseIf NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then
					Change = True
				End If
			End If
		Catch ex As Exception
		End Try
		SyncLock _ApplyLock
		Try
			If Change Then Apply()
		Catch ex As Exception
			Try
				If Change Then Apply()
			Catch
			End Try
		End Try
		End SyncLock

	End Sub

	''' <summary>
	''' False deletes every duplicate so none stay on the slide after the show, then drops the
	''' collection. True creates the empty collection Apply needs; a matching connection leaves
	''' the loop, and Apply runs in either case.
	''' </summary>
	Public WriteOnly Property Alive As Boolean
		Set(value As Boolean)
			' Holding the lock stops a timer tick from running Apply while duplicates are deleted
			' or the collection is replaced.
			SyncLock _ApplyLock
			_Alive = value
			_WillScroll = value
			If value = False Then
				_ScrollPosition = 0
				' being set not alive - dispose duplicates. Now the slideshow is not running
				Try
					If _Duplicates IsNot Nothing Then
						For aa As Integer = 1 To _Duplicates.Count
							CType(_Duplicates(aa), PowerPoint.Shape).Delete()
						Next
					End If
					_Duplicates = Nothing
				Catch
				End Try
			Else
				_WillScroll = False
				If _Duplicates Is Nothing Then
					_Duplicates = New Collection
				End If
				' modified 31/12/20 to allow for scroll step to be bigger than draw window, expressed as #rows/refresh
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
			End SyncLock
		End Set
	End Property
	Public Sub ScrollNext()
		If _Alive Then ScrollNextWorker()
	End Sub
	Sub ScrollNextWorker()
		Try
			' alive if the timing is right
			_ScrollWaited += 1000 ' 1 second has elapsed
			If _ScrollWaited >= _ScrollTime Then
				' indeed there is another slideshow showing a shape that is scrolling
				_ScrollWaited = 0
				' Scroll fields change outside the lock; only the Apply below is serialised with
				' the timer and Alive.
				_ScrollPosition += _ScrollSize
				If _DataTable IsNot Nothing Then
					' Example: 10 rows and step 4 give offsets 0, 4, 8, then 12 passes 9 and
					' returns to 0; only the shape flagged first advances the show.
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
				SyncLock _ApplyLock
					Apply()
				End SyncLock
			End If
		Catch
		End Try
	End Sub
End Class
End Namespace
