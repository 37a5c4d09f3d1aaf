' Drag handling for rectangle ROIs. MouseMove stretches the rectangle being drawn between the
' pointer and the InitPoint that MouseDown set. MouseMoveSelection reshapes or moves an existing
' rectangle according to the handle stored in its PosNum, measuring against the anchor that
' MouseDownSelection put in InitPoint. Each change to the shape is reported through OnRoiChanged
' with the Change action.
Namespace Vision
Partial Public NotInheritable Class RectangleContour

	Friend Shared Sub MouseMove(View As ImageViewer)
		' Only the first item flagged IsAdding is handled; the loop exits after it even when its
		' type is not a rectangle.
		For i = 0 To View.Roi.Count - 1
			If View.Roi.Item(i).IsAdding Then
				Select Case View.Roi.Item(i).Type
					Case Contour.ContourType.Rectangle
						Dim rect = DirectCast(View.Roi.Item(i).EditObj.obj, RectangleContour)
						' Width is the distance from the anchor, and the centre sits half a width
						' past whichever of anchor and pointer is smaller, so dragging in any
						' direction gives a non-negative width. For example, anchor X 100 and
						' pointer X 60 give width 40 and centre 60 + 20 = 80.
						rect.Width = Math.Abs(View.MousePoint.X - View.Roi.InitPoint.X)
						If View.MousePoint.X >= View.Roi.InitPoint.X Then
							rect.Center.X = View.Roi.InitPoint.X + rect.Width / 2
						Else
							rect.Center.X = View.MousePoint.X + rect.Width / 2
						End If
						rect.Height = Math.Abs(View.MousePoint.Y - View.Roi.InitPoint.Y)
						If View.MousePoint.Y >= View.Roi.InitPoint.Y Then
							rect.Center.Y = View.Roi.InitPoint.Y + rect.Height / 2
						Else
							rect.Center.Y = View.MousePoint.Y + rect.Height / 2
						End If
						View.OnRoiChanged(Contour.ContoursChangedAction.Change)
					Case Else
				End Select
				Exit For
			End If
		Next
	End Sub
	Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
		' The crossed flags are fresh locals on each call, so they describe only the current
		' event.
		Dim widthCrossed As Boolean, heightCrossed As Boolean
		Dim edWidth As Single, edHeight As Single
		Dim rectangle As RectangleContour, pt As PointContour
		Select Case View.Roi.Item(i).EditObj.PosNum
			Case PosType.LeftUp
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				' The pointer is the label position plus the grab offset, converted to image
				' coordinates by the ROI collection.
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' Crossing means the pointer has passed the fixed anchor on that axis. The
				' comparisons are strict, so reaching the anchor exactly gives a zero size instead
				' of a switch.
				If pt.X > View.Roi.InitPoint.X Then
					widthCrossed = True
				End If
				If pt.Y > View.Roi.InitPoint.Y Then
					heightCrossed = True
				End If
				' On a crossing the handle is swapped for its mirror image and the rectangle is
				' left unchanged for this event. The anchor in InitPoint stays valid, because the
				' new handle's opposite corner is the same fixed point, so the next move resizes
				' normally.
				If widthCrossed AndAlso heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
				Else
					If widthCrossed Then
						View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
					Else
						If heightCrossed Then
							View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
						Else
							' Signed offsets from the anchor give the size by absolute value and
							' the centre as the midpoint of pointer and anchor. For example,
							' anchor (200, 150) and pointer (120, 90) give edWidth -80, width 80
							' and centre X 120 + 40 = 160.
							edWidth = (pt.X - View.Roi.InitPoint.X)
							edHeight = (pt.Y - View.Roi.InitPoint.Y)
							rectangle.Width = Math.Abs(edWidth)
							rectangle.Height = Math.Abs(edHeight)
							rectangle.Center.X = pt.X - edWidth / 2
							rectangle.Center.Y = pt.Y - edHeight / 2
							View.OnRoiChanged(Contour.ContoursChangedAction.Change)
						End If
					End If
				End If
			Case PosType.RightUp
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' For this handle the anchor is the left-bottom corner, so crossing means moving
				' left of or below it.
				If pt.X < View.Roi.InitPoint.X Then
					widthCrossed = True
				End If
				If pt.Y > View.Roi.InitPoint.Y Then
					heightCrossed = True
				End If
				If widthCrossed AndAlso heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
				Else
					If widthCrossed Then
						View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
					Else
						If heightCrossed Then
							View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
						Else
							edWidth = (pt.X - View.Roi.InitPoint.X)
							edHeight = (pt.Y - View.Roi.InitPoint.Y)
							rectangle.Width = Math.Abs(edWidth)
							rectangle.Height = Math.Abs(edHeight)
							rectangle.Center.X = pt.X - edWidth / 2
							rectangle.Center.Y = pt.Y - edHeight / 2
							View.OnRoiChanged(Contour.ContoursChangedAction.Change)
						End If
					End If
				End If
			Case PosType.RightDown
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' Here the anchor is the left-top corner, so crossing means moving left of or
				' above it.
				If pt.X < View.Roi.InitPoint.X Then
					widthCrossed = True
				End If
				If pt.Y < View.Roi.InitPoint.Y Then
					heightCrossed = True
				End If
				If widthCrossed AndAlso heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
				Else
					If widthCrossed Then
						View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
					Else
						If heightCrossed Then
							View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
						Else
							edWidth = (pt.X - View.Roi.InitPoint.X)
							edHeight = (pt.Y - View.Roi.InitPoint.Y)
							rectangle.Width = Math.Abs(edWidth)
							rectangle.Height = Math.Abs(edHeight)
							rectangle.Center.X = pt.X - edWidth / 2
							rectangle.Center.Y = pt.Y - edHeight / 2
							View.OnRoiChanged(Contour.ContoursChangedAction.Change)
						End If
					End If
				End If
			Case PosType.LeftDown
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' Here the anchor is the right-top corner, so crossing means moving right of or
				' above it.
				If pt.X > View.Roi.InitPoint.X Then
					widthCrossed = True
				End If
				If pt.Y < View.Roi.InitPoint.Y Then
					heightCrossed = True
				End If
				If widthCrossed AndAlso heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
				Else
					If widthCrossed Then
						View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
					Else
						If heightCrossed Then
							View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
						Else
							edWidth = (pt.X - View.Roi.InitPoint.X)
							edHeight = (pt.Y - View.Roi.InitPoint.Y)
							rectangle.Width = Math.Abs(edWidth)
							rectangle.Height = Math.Abs(edHeight)
							rectangle.Center.X = pt.X - edWidth / 2
							rectangle.Center.Y = pt.Y - edHeight / 2
							View.OnRoiChanged(Contour.ContoursChangedAction.Change)
						End If
					End If
				End If
			Case PosType.Center
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' The shape's MoveTo sets an absolute position, so the rectangle's centre lands on
				' the pointer.
				View.Roi.Item(i).Shape.MoveTo(pt.X, pt.Y)
				View.OnRoiChanged(Contour.ContoursChangedAction.Change)
			Case PosType.TopEdge
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' Edge handles work on one axis only. Crossing the opposite edge swaps to the
				' mirrored edge handle; otherwise the height and centre Y follow the same midpoint
				' rule as the corners.
				If pt.Y > View.Roi.InitPoint.Y Then heightCrossed = True
				If heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.BottomEdge
				Else
					edHeight = (pt.Y - View.Roi.InitPoint.Y)
					rectangle.Height = Math.Abs(edHeight)
					rectangle.Center.Y = pt.Y - edHeight / 2
					View.OnRoiChanged(Contour.ContoursChangedAction.Change)
				End If
			Case PosType.RightEdge
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				' The anchor is the left side, so moving left of it swaps to the left-edge handle.
				If pt.X < View.Roi.InitPoint.X Then widthCrossed = True
				If widthCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.LeftEdge
				Else
					edWidth = (pt.X - View.Roi.InitPoint.X)
					rectangle.Width = Math.Abs(edWidth)
					rectangle.Center.X = pt.X - edWidth / 2
					View.OnRoiChanged(Contour.ContoursChangedAction.Change)
				End If
			Case PosType.BottomEdge
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				If pt.Y < View.Roi.InitPoint.Y Then heightCrossed = True
				If heightCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.TopEdge
				Else
					edHeight = (pt.Y - View.Roi.InitPoint.Y)
					rectangle.Height = Math.Abs(edHeight)
					rectangle.Center.Y = pt.Y - edHeight / 2
					View.OnRoiChanged(Contour.ContoursChangedAction.Change)
				End If
			Case PosType.LeftEdge
				rectangle = CType(View.Roi.Item(i).EditObj.obj, RectangleContour)
				pt = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
				If pt.X > View.Roi.InitPoint.X Then widthCrossed = True
				If widthCrossed Then
					View.Roi.Item(i).EditObj.PosNum = PosType.RightEdge
				Else
					edWidth = (pt.X - View.Roi.InitPoint.X)
					rectangle.Width = Math.Abs(edWidth)
					rectangle.Center.X = pt.X - edWidth / 2
					View.OnRoiChanged(Contour.ContoursChangedAction.Change)
				End If
		End Select
	End Sub
End Class
End Namespace
