' Hover hit-testing for a rectangle ROI: asks the ROI collection which handle of item i lies under
' the point, stores it in the item's PosNum and gives visual feedback for it. MouseDownSelection
' later reads that PosNum to fix an anchor, and MouseMoveSelection reads it to decide how a drag
' reshapes the rectangle, so this check has to run before a press on the item.
Namespace Vision
Partial Public NotInheritable Class RectangleContour

	Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
		View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
		' Every handle recolours the edit outline with the complementary colour and requests a
		' repaint. Only the cursor differs: Cross for corners, SizeAll for the centre, HSplit for
		' the top and bottom edges, VSplit for the left and right. Any other value leaves
		' OnRefresh as the caller passed it.
		Select Case View.Roi.Item(i).EditObj.PosNum
			Case PosType.LeftUp
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case PosType.RightUp
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case PosType.RightDown
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case PosType.LeftDown
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case PosType.Center
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.SizeAll
				OnRefresh = True
			Case PosType.TopEdge
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.HSplit
				OnRefresh = True
			Case PosType.RightEdge
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.VSplit
				OnRefresh = True
			Case PosType.BottomEdge
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.HSplit
				OnRefresh = True
			Case PosType.LeftEdge
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.VSplit
				OnRefresh = True
		End Select
		Return View.Roi.Item(i).IsScope
	End Function
End Class
End Namespace
