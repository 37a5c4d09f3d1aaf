' A rectangle contour stored as a centre point plus width and height, from which its sides, corner
' points and edge lines are derived on demand. The mouse handlers work on this centre form, using
' the corner and edge handles named by PosType.
Imports System.Drawing

Namespace Vision
Partial Public NotInheritable Class RectangleContour
	Inherits Shape

	Public Enum PosType
		None = 0
		LeftUp = 1
		RightUp = 2
		RightDown = 3
		LeftDown = 4

		Center = 5

		TopEdge = 6
		RightEdge = 7
		BottomEdge = 8
		LeftEdge = 9
	End Enum


#Region "Public Field"
	''' <summary>
	''' Center is a mutable public point and the sides are not stored, so changing Center or the
	''' size moves every side at once.
	''' </summary>
	Public Center As PointContour
	Public Width, Height As Single
#End Region

#Region "Constructor"
	Public Sub New()
		Center = New PointContour
		Width = 0
		Height = 0
		Center.X = 0
		Center.Y = 0
	End Sub
	''' <summary>
	''' Values are copied into a new centre point, so the copy does not share Center with the
	''' source; Clone relies on this.
	''' </summary>
	Public Sub New(Rectangle As RectangleContour)
		Center = New PointContour
		Width = Rectangle.Width
		Height = Rectangle.Height
		Center.X = Rectangle.Center.X
		Center.Y = Rectangle.Center.Y
	End Sub
	Public Sub New(center As PointContour, width As Single, height As Single)
		Me.Center = New PointContour
		Me.Width = width
		Me.Height = height
		Me.Center.X = center.X
		Me.Center.Y = center.Y
	End Sub
	''' <summary>
	''' Takes the top-left corner. For example, (10, 20, 30, 40) gives centre (25, 40), with Left
	''' 10, Right 40, Top 20 and Bottom 60.
	''' </summary>
	Public Sub New(x As Single, y As Single, width As Single, height As Single)
		Center = New PointContour
		Me.Width = width
		Me.Height = height
		Center.X = x + width / 2.0F
		Center.Y = y + height / 2.0F
	End Sub
#End Region

#Region "Public Property"
	Public ReadOnly Property Left() As Single
		Get
			Return Center.X - Width / 2.0F
		End Get
	End Property
	Public ReadOnly Property Right() As Single
		Get
			Return Center.X + Width / 2.0F
		End Get
	End Property
	Public ReadOnly Property Top() As Single
		Get
			Return Center.Y - Height / 2.0F
		End Get
	End Property
	Public ReadOnly Property Bottom() As Single
		Get
			Return Center.Y + Height / 2.0F
		End Get
	End Property


	''' <summary>
	''' Only corner types set coordinates; any other type returns a new PointContour as constructed.
	''' </summary>
	Default Public ReadOnly Property Point(Type As PosType) As PointContour
		Get
			Dim pt As New PointContour
			Select Case Type
				Case PosType.LeftUp
					pt.X = Left
					pt.Y = Top
				Case PosType.RightUp
					pt.X = Right
					pt.Y = Top
				Case PosType.RightDown
					pt.X = Right
					pt.Y = Bottom
				Case PosType.LeftDown
					pt.X = Left
					pt.Y = Bottom
			End Select
			Return pt
		End Get
	End Property
	''' <summary>
	''' Edges are built from the corner points and run left to right or top to bottom; other types
	''' return a new LineContour as constructed.
	''' </summary>
	Public ReadOnly Property Line(Type As PosType) As LineContour
		Get
			Dim ln As New LineContour
			Select Case Type
				Case PosType.TopEdge
					ln.Start = Point(PosType.LeftUp)
					ln.[End] = Point(PosType.RightUp)
				Case PosType.RightEdge
					ln.Start = Point(PosType.RightUp)
					ln.[End] = Point(PosType.RightDown)
				Case PosType.BottomEdge
					ln.Start = Point(PosType.LeftDown)
					ln.[End] = Point(PosType.RightDown)
				Case PosType.LeftEdge
					ln.Start = Point(PosType.LeftUp)
					ln.[End] = Point(PosType.LeftDown)
			End Select
			Return ln
		End Get
	End Property
#End Region

#Region "Public Mehtod"
	Overrides Sub Move(dx As Single, dy As Single)
		Center.X += dx
		Center.Y += dy
	End Sub
	''' <summary>
	''' Sets the centre absolutely, whereas Move adds offsets.
	''' </summary>
	Overrides Sub MoveTo(dx As Single, dy As Single)
		Center.X = dx
		Center.Y = dy
	End Sub


	Overrides Function Clone() As Shape
		Return New RectangleContour(Me)
	End Function

	Function GetBoundingRectangle() As RectangleF
		Dim rect As New RectangleF
		rect.X = Center.X - Width / 2.0F
		rect.Y = Center.Y - Height / 2.0F
		rect.Width = Width
		rect.Height = Height
		Return rect
	End Function

	Public Overrides Function ToString() As String
		Return LanguageModule.AddRectangle
	End Function
#End Region

End Class
End Namespace
