' Plain record tying a shape and its type to a presentation and slide.
Namespace Runtime
Public Class SlideShowControl
	Public Key As String
	Public PresentationName As String
	Public Property ShapeType As DP2010.Design.Shape.enumShapeType
	Public Shape As Object
	Public SlideNumber As Double
End Class
End Namespace
