' Lets a user draw, move and reshape a freehand point contour, derived from ClosedContour, on an
' ImageViewer. MouseDown adds a one-point contour to the viewer's Roi list and sets the adding
' flags. Each MouseMove then appends the pointer position to the contour being added, with no
' throttling, and MouseUp clears the flags. For an existing contour, CheckEx stores a hit-test
' code in EditObj.PosNum, which MouseMoveSelection uses to move the whole contour or drag one
' vertex.
Namespace Vision
#Region "Freehand Region Contour"
    Public NotInheritable Class FreehandRegionContour : Inherits ClosedContour
        ''' <summary>
        ''' PosNum codes: 0 is no hit and 1 is the body; values from 2 up address vertex PosNum - 2.
        ''' </summary>
        Enum PosType
            None
            FreehandRegion
        End Enum
        Public Sub New()
            MyBase.New()
            Points.Clear()
        End Sub

        ''' <summary>
        ''' Keeps the caller's PointContour instances; an empty array leaves Points untouched.
        ''' </summary>
        Public Sub New(ByVal Points As PointContour())
            MyBase.New()
            If Points.Length > 0 Then
                Me.Points.Clear()
                Me.Points.AddRange(Points)
            End If
        End Sub
        ''' <summary>
        ''' Deep copy: each point is rebuilt, so Clone's result shares no PointContour with the
        ''' source.
        ''' </summary>
        Public Sub New(ByVal FreehandRegion As FreehandRegionContour)
            MyBase.New()
            Points.Clear()
            Points.AddRange(FreehandRegion.Points.ConvertAll(Function(p) New PointContour(p)))
        End Sub
        ''' <summary>
        ''' Translates every vertex by (dx, dy); no points means nothing to do.
        ''' </summary>
        Public Overrides Sub Move(ByVal dx As Single, ByVal dy As Single)
            If Points.Count > 0 Then
                For idx As Integer = 0 To Points.Count - 1
                    Points(idx).X += dx
                    Points(idx).Y += dy
                Next
            End If
        End Sub

        ''' <summary>
        ''' Treats (dx, dy) as the target for the first vertex and keeps every other vertex's offset
        ''' from it.
        ''' </summary>
        Public Overrides Sub MoveTo(ByVal dx As Single, ByVal dy As Single)
            If Points.Count = 0 Then
                Return
            ElseIf Points.Count = 1 Then
                Points(0).X = dx
                Points(0).Y = dy
            Else
                ' Captured before the loop because Points(0) is changed on the first pass.
                ' Example: (0,0), (4,3) moved to (10,10) give (10,10), (14,13).
                Dim ptStart As New PointF(Points(0).X, Points(0).Y)
                For idx As Integer = 0 To Points.Count - 1
                    If idx = 0 Then
                        Points(idx).X = dx
                        Points(idx).Y = dy
                    Else
                        Points(idx).X = dx + (Points(idx).X - ptStart.X)
                        Points(idx).Y = dy + (Points(idx).Y - ptStart.Y)
                    End If
                Next
            End If
        End Sub

        Public Overrides Function Clone() As Shape
            Return New FreehandRegionContour(Me)
        End Function
        Public Overrides Function ToString() As String
            ' Localized display name from the language table.
            Return KT_Viewer_PropertyTools.Language.Literal(626)
        End Function
        Friend Shared Sub MouseDown(ByVal View As ImageViewer)
            If View.Image Is Nothing OrElse View.Image._image Is Nothing Then
                Return
            End If
            If View.Panel1.ImgBuffer Is Nothing Then
                Return
            End If
            ' A second press during an unfinished add is ignored.
            If View.Roi.IsAdding Then
                Return
            End If

            ' Control-to-image conversion: pointer / zoom, rounded by CInt, plus the visible
            ' origin; e.g. origin Y 40, pointer Y 90, zoom 3 give 40 + 30 = 70.
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            Dim pt As New PointContour(x, y, PointContour.PointSymbolType.Cross)
            Dim FreehandRegion As New FreehandRegionContour()
            FreehandRegion.Points.Add(pt)
            View.Roi.Add(FreehandRegion)
            ' The new contour is assumed to be the last Roi item, and its IsAdding flag is what
            ' MouseMove searches for.
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
        End Sub
        Friend Shared Sub MouseDownSelection(ByVal View As ImageViewer, ByVal i As Integer)

        End Sub
        Friend Shared Sub MouseUp(ByVal View As ImageViewer)
            If View.Roi.IsAdding Then
                ' Clears only the last item, matching what MouseDown set.
                View.Roi.Item(View.Roi.Count - 1).IsAdding = False
                View.Roi.IsAdding = False
            End If
        End Sub

        Friend Shared Sub MouseMove(ByVal View As ImageViewer)
            ' Every move event appends a point, so the point count grows with the number of
            ' events, not with the distance travelled.
            For idx As Integer = 0 To View.Roi.Count - 1
                If View.Roi.Item(idx).IsAdding Then
                    ' Stops at the first adding item even when it is another shape type, appending
                    ' nothing in that case.
                    If View.Roi.Item(idx).Type = Contour.ContourType.FreehandRegion Then
                        Dim _FreehandRegion As FreehandRegionContour = CType(View.Roi.Item(idx).EditObj.obj, FreehandRegionContour)
                        ' The point comes from LabelPoint through Roi.ToVisionImage rather than
                        ' the zoom arithmetic used in MouseDown.
                        Dim pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X, View.LabelPoint.Y, PointContour.PointSymbolType.Cross))
                        _FreehandRegion.Points.Add(pt)
                        View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                    End If
                    Exit For
                End If
            Next
        End Sub

        Friend Shared Sub MouseMoveSelection(ByVal View As ImageViewer, ByVal i As Integer)
            ' Reads the PosNum that CheckEx stored for item i.
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.FreehandRegion
                    ' Moving the body sends the offset pointer position to MoveTo, which anchors
                    ' the first vertex there.
                    Dim point As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.Roi.Item(i).Shape.MoveTo(point.X, point.Y)
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Case Is > 1
                    Dim FreehandRegion As FreehandRegionContour = CType(View.Roi.Item(i).EditObj.obj, FreehandRegionContour)
                    ' A vertex hit replaces the point object at index PosNum - 2, e.g. PosNum 2
                    ' replaces the first vertex.
                    FreehandRegion.Points.Item(View.Roi.Item(i).EditObj.PosNum - 2) = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            End Select
        End Sub

        Friend Shared Function CheckEx(ByVal View As ImageViewer, ByVal i As Integer, ByVal Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
            ' CheckDistance's code is saved for MouseMoveSelection; colour, cursor and OnRefresh
            ' change only on a body or vertex hit, and IsScope is returned either way.
            View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.FreehandRegion
                    ' Complementary colour of the current image when IsScope is set, otherwise the
                    ' default.
                    If View.Roi.Item(i).IsScope = True Then
                        View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    Else
                        View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                    End If
                    View.Panel1.Cursor = Cursors.SizeAll
                    OnRefresh = True
                Case Is > 1
                    If View.Roi.Item(i).IsScope = True Then
                        View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    Else
                        View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                    End If
                    ' A cross cursor marks a vertex, and SizeAll marks the body.
                    View.Panel1.Cursor = Cursors.Cross
                    OnRefresh = True
            End Select
            Return View.Roi.Item(i).IsScope
        End Function
    End Class

#End Region
End Namespace
