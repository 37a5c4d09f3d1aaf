' Lets a user draw, move and reshape a freehand polyline region of interest on an ImageViewer. The
' shared mouse handlers work as a sequence. MouseDown adds a one-point contour to the viewer's Roi
' list and sets the adding flags, MouseMove appends sampled pointer positions to it, and MouseUp
' clears the flags. For an existing contour, CheckEx hit-tests the pointer into EditObj.PosNum,
' and MouseMoveSelection reads that value to move the whole contour or drag one vertex. The
' View.FreehandLineNum counter is shared by these handlers and throttles how often points are
' appended.
Namespace Vision
#Region "Freehand Line Contour"
    Public NotInheritable Class FreehandLineContour : Inherits ClosedContour
        ''' <summary>
        ''' Hit-test codes stored in EditObj.PosNum: None (0) is no hit and FreehandLine (1) is the
        ''' body; CheckEx and MouseMoveSelection treat any value above 1 as a vertex whose index is
        ''' PosNum - 2.
        ''' </summary>
        Enum PosType
            None
            FreehandLine
        End Enum
        Public Sub New()
            MyBase.New()
            Points.Clear()
        End Sub
        ''' <summary>
        ''' Stores the given PointContour instances themselves; an empty array leaves Points as the
        ''' base constructor set it.
        ''' </summary>
        Public Sub New(ByVal Points As PointContour())
            MyBase.New()
            If Points.Length > 0 Then
                Me.Points.Clear()
                Me.Points.AddRange(Points)
            End If
        End Sub
        ''' <summary>
        ''' Builds a new PointContour for each source point, so the copy returned by Clone can be
        ''' moved or edited without changing this contour.
        ''' </summary>
        Public Sub New(ByVal FreehandLine As FreehandLineContour)
            MyBase.New()
            Points.Clear()
            Points.AddRange(FreehandLine.Points.ConvertAll(Function(p) New PointContour(p)))
        End Sub
        ''' <summary>
        ''' Shifts every vertex by the same offset; an empty contour is left unchanged.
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
        ''' Despite the parameter names, (dx, dy) is an absolute position for the first vertex, and
        ''' every other vertex keeps its offset from that vertex.
        ''' </summary>
        Public Overrides Sub MoveTo(ByVal dx As Single, ByVal dy As Single)
            If Points.Count = 0 Then
                Return
            ElseIf Points.Count = 1 Then
                Points(0).X = dx
                Points(0).Y = dy
            Else
                ' The first point is saved before the loop because index 0 is overwritten first
                ' and later points are placed relative to its old position. Example: points
                ' (10,10) and (20,15) with MoveTo(100,50) become (100,50) and (110,55).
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
            Return New FreehandLineContour(Me)
        End Function
        Public Overrides Function ToString() As String
            ' Display name from the language table; it carries no coordinates.
            Return KT_Viewer_PropertyTools.Language.Literal(606)
        End Function
        Friend Shared Sub MouseDown(ByVal View As ImageViewer)
            If View.Image Is Nothing OrElse View.Image._image Is Nothing Then
                Return
            End If
            If View.Panel1.ImgBuffer Is Nothing Then
                Return
            End If
            ' While a contour is still being added, a further press is ignored rather than
            ' starting a second one.
            If View.Roi.IsAdding Then
                Return
            End If

            ' Converts the pointer from control to image coordinates: divide by zoom, round with
            ' CInt (ties go to even) and add the visible image origin. Example: imgRect.X 100,
            ' pointer X 250 and zoom 2 give 100 + 125 = 225.
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            Dim pt As New PointContour(x, y, PointContour.PointSymbolType.Cross)
            Dim freehandline As New FreehandLineContour()
            freehandline.Points.Add(pt)
            View.Roi.Add(freehandline)
            ' Relies on the new contour being the last Roi item; MouseMove looks for its IsAdding
            ' flag and MouseUp clears it.
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
            ' Resetting the counter means the first appended point comes only on the tenth
            ' MouseMove call.
            View.FreehandLineNum = 0
        End Sub

        Friend Shared Sub MouseUp(ByVal View As ImageViewer)
            If View.Roi.IsAdding Then
                ' Only the last Roi item is cleared, on the assumption that it is the one
                ' MouseDown added.
                View.Roi.Item(View.Roi.Count - 1).IsAdding = False
                View.Roi.IsAdding = False
                View.FreehandLineNum = 0
            End If
        End Sub

        Friend Shared Sub MouseMove(ByVal View As ImageViewer)
            ' Calls 1 to 9 return early, and the tenth resets the counter and appends one point,
            ' so about one point per ten move events is kept.
            View.FreehandLineNum += 1
            If View.FreehandLineNum < 10 Then
                Return
            Else
                View.FreehandLineNum = 0
                ' Only the first item flagged as adding is considered; if it is not a freehand
                ' line, the loop still exits without appending.
                For idx As Integer = 0 To View.Roi.Count - 1
                    If View.Roi.Item(idx).IsAdding Then
                        If View.Roi.Item(idx).Type = Contour.ContourType.FreehandLine Then
                            Dim _freehandline As FreehandLineContour = CType(View.Roi.Item(idx).EditObj.obj, FreehandLineContour)
                            ' Unlike MouseDown, this position comes from LabelPoint passed through
                            ' Roi.ToVisionImage.
                            Dim pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X, View.LabelPoint.Y, PointContour.PointSymbolType.Cross))
                            _freehandline.Points.Add(pt)
                            View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                        End If
                        Exit For
                    End If
                Next
            End If
        End Sub
        Friend Shared Sub MouseMoveSelection(ByVal View As ImageViewer, ByVal i As Integer)
            ' Depends on CheckEx having set PosNum for item i.
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.FreehandLine
                    ' Body drag: MoveTo puts the first vertex at the pointer plus MouseOffset, and
                    ' the rest of the polyline follows rigidly.
                    Dim point As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.Roi.Item(i).Shape.MoveTo(point.X, point.Y)
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)

                Case Is > 1
                    Dim FreehandLine As FreehandLineContour = CType(View.Roi.Item(i).EditObj.obj, FreehandLineContour)
                    ' Vertex drag: PosNum 4, for example, replaces Points(2) with a new
                    ' PointContour at the offset pointer position.
                    FreehandLine.Points.Item(View.Roi.Item(i).EditObj.PosNum - 2) = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            End Select
        End Sub

        Friend Shared Function CheckEx(ByVal View As ImageViewer, ByVal i As Integer, ByVal Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
            ' Only a body or vertex hit changes the colour and cursor and sets OnRefresh; with no
            ' hit, all three keep their previous values. The result is IsScope in every case, not
            ' whether the pointer hit.
            View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.FreehandLine
                    If View.Roi.Item(i).IsScope = True Then
                        ' With IsScope set, the edit colour is the complementary colour for the
                        ' current image; otherwise it is the Roi default.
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
                    ' Vertex hits show a cross cursor, while body hits show the move cursor.
                    View.Panel1.Cursor = Cursors.Cross
                    OnRefresh = True
            End Select
            Return View.Roi.Item(i).IsScope
        End Function
    End Class
#End Region
End Namespace
