' Finishes drawing a new rectangle: clears both adding flags and drops the rectangle if the press
' ended without a drag.
Namespace Vision
Partial Public NotInheritable Class RectangleContour

	Friend Shared Sub MouseUp(View As ImageViewer)
		If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing Then
			If View.Roi.IsAdding = True Then
				View.Roi.Item(View.Roi.Count - 1).IsAdding = False
				Dim rect = CType(View.Roi.Item(View.Roi.Count - 1).Shape, RectangleContour)
				' A zero width or height means no area, as from a plain click.
				If rect.Width = 0 OrElse rect.Height = 0 Then View.Roi.Item.RemoveAt(View.Roi.Count - 1)
				View.Roi.IsAdding = False
			End If
		End If
	End Sub
End Class
End Namespace
