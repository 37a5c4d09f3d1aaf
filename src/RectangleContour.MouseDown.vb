' Mouse-press handling for rectangle ROIs: MouseDown starts drawing a new rectangle at the pressed
' point, and MouseDownSelection fixes the anchor that a later drag of an existing rectangle's
' handle is measured against.
Namespace Vision
Partial Public NotInheritable Class RectangleContour

	Friend Shared Sub MouseDown(View As ImageViewer)
		If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing Then
			If View.Roi.IsAdding = False Then
				' The visible image offset plus the panel position divided by the zoom gives image
				' coordinates. For example, offset 10, mouse 45 and zoom 2 give 10 + CInt(22.5) =
				' 32, because CInt rounds halves to even.
				Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
				Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
				View.Roi.InitPoint.X = x
				View.Roi.InitPoint.Y = y
				' The rectangle starts at zero size; MouseMove grows it and MouseUp drops it if it
				' stays empty.
				Dim o As New RectangleContour(View.Roi.InitPoint.X, View.Roi.InitPoint.Y, 0, 0)
				View.Roi.Add(o)
				View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
				View.Roi.Item(View.Roi.Count - 1).IsAdding = True
				View.Roi.IsAdding = True
			End If
		End If
	End Sub
	Friend Shared Sub MouseDownSelection(View As ImageViewer, i As Integer)
		Dim rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RectangleContour)
		' The anchor is the side opposite the grabbed handle, so it stays fixed while the handle
		' follows the pointer. Edge handles set only the axis they resize.
		Select Case View.Roi.Item(i).EditObj.PosNum
			Case PosType.LeftUp
				View.Roi.InitPoint.X = rectangle.Right
				View.Roi.InitPoint.Y = rectangle.Bottom
			Case PosType.RightUp
				View.Roi.InitPoint.X = rectangle.Left
				View.Roi.InitPoint.Y = rectangle.Bottom
			Case PosType.RightDown
				View.Roi.InitPoint.X = rectangle.Left
				View.Roi.InitPoint.Y = rectangle.Top
			Case PosType.LeftDown
				View.Roi.InitPoint.X = rectangle.Right
				View.Roi.InitPoint.Y = rectangle.Top
			Case PosType.Center
				View.Roi.InitPoint.X = rectangle.Center.X
				View.Roi.InitPoint.Y = rectangle.Center.Y
			Case PosType.TopEdge
				View.Roi.InitPoint.Y = rectangle.Bottom
			Case PosType.RightEdge
				View.Roi.InitPoint.X = rectangle.Left
			Case PosType.BottomEdge
				View.Roi.InitPoint.Y = rectangle.Top
			Case PosType.LeftEdge
				View.Roi.InitPoint.X = rectangle.Right
		End Select
	End Sub
End Class
End Namespace
