Namespace Vision
Partial Public NotInheritable Class RectangleContour

	''' <summary>
	''' Hit-tests Point against item i and stores the handle in PosNum. Any handle 1 to 9 highlights
	''' the item in its complementary colour and sets a cursor: cross for corners, move for the
	''' centre, HSplit for top and bottom, VSplit for left and right edges.
	''' </summary>
	Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
		View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
		Select Case View.Roi.Item(i).EditObj.PosNum
			Case 1
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				' OnRefresh is only ever set to True here, so the caller must reset it.
				OnRefresh = True
			Case 2
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case 3
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case 4
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.Cross
				OnRefresh = True
			Case 5
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.SizeAll
				OnRefresh = True
			Case 6
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.HSplit
				OnRefresh = True
			Case 7
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.VSplit
				OnRefresh = True
			Case 8
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.HSplit
				OnRefresh = True
			Case 9
				View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
				View.Panel1.Cursor = System.Windows.Forms.Cursors.VSplit
				OnRefresh = True
		End Select
		Return View.Roi.Item(i).IsScope
	End Function
End Class
End Namespace
