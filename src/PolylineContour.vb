' Represents an open polyline as an ordered list of PointContour vertices, with the same
' interactive editing as the polygon shape. A first click creates a polyline of two coincident
' vertices and switches the Roi into adding mode, later clicks append vertices, and MouseMove
' keeps the last vertex under the cursor. CheckEx stores a hit code in EditObj.PosNum and picks
' the highlight colour and cursor. MouseMoveSelection reads that code to translate the whole
' polyline or replace one vertex, so the hit test has to come before the drag.
Imports System.Numerics
Imports System.Windows.Forms

Namespace Vision
Public NotInheritable Class PolylineContour : Inherits OpenContour
    Enum PosType As Integer
        None
        Polyline
    End Enum
#Region "Constructors"
    Public Sub New()
        Points.Clear()
    End Sub

    Public Sub New(ByVal Points As PointContour())
        ' An empty array leaves Points untouched instead of clearing it; a non-empty array stores
        ' the caller's point objects themselves, not copies.
        If Points.Length > 0 Then
            Me.Points.Clear()
            Me.Points.AddRange(Points)
        End If
    End Sub

    Public Sub New(Polyline As PolylineContour)
        Points.Clear()
        ' ConvertAll with the copy constructor gives the clone its own vertex objects.
        Points.AddRange(Polyline.Points.ConvertAll(Function(p) New PointContour(p)))
    End Sub
#End Region

#Region "Graphic methods"
    ''' <summary>
    ''' Shifts each vertex by the same offset; nothing happens when there are no vertices.
    ''' </summary>
    Public Overrides Sub Move(dx As Single, dy As Single)
        If Points.Count > 0 Then
            For i As Integer = 0 To Points.Count - 1
                Points(i).X += dx
                Points(i).Y += dy
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves the first vertex to the absolute position (dx, dy) and moves the rest by the same
    ''' displacement. With vertices (5,5) and (8,9), MoveTo(10,0) gives (10,0) and (13,4).
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Select Case Points.Count
            Case 0
            Case 1
                Points(0).X = dx
                Points(0).Y = dy
            Case Else
                ' Captures the first vertex before the loop overwrites it, since the other
                ' vertices' offsets are measured from its old position.
                Dim p As PointF = New PointF(Points(0).X, Points(0).Y)
                For i As Integer = 0 To Points.Count - 1
                    If i = 0 Then
                        Points(i).X = dx
                        Points(i).Y = dy
                    Else
                        Points(i).X = dx + (Points(i).X - p.X)
                        Points(i).Y = dy + (Points(i).Y - p.Y)
                    End If
                Next
        End Select
    End Sub

    Public Overrides Function Clone() As Shape
        Return New PolylineContour(Me)
    End Function

    Public Overrides Function ToString() As String
        Return "Polyline"
    End Function

    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image Is Nothing OrElse View.Image._image Is Nothing OrElse View.Panel1.ImgBuffer Is Nothing Then Exit Sub
        ' In adding mode, a click appends one more vertex at the clicked image position to the
        ' polyline at the end of the Roi list.
        If View.Roi.IsAdding = True Then
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            Dim point2 As PointContour = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            DirectCast(View.Roi.Item(View.Roi.Count - 1).EditObj.obj, PolylineContour).Points.Add(point2)
        Else
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            ' Two distinct points are created at the click: the first is fixed, and the second is
            ' the loose end that MouseMove drags until the next click adds another vertex.
            Dim points As PointContour() = New PointContour(1) {}
            points(0) = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            points(1) = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            Dim contourPoly As New PolylineContour(points)
            View.Roi.Add(contourPoly)
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            ' Setting the adding flags on the item and on the Roi routes the next click to the
            ' append branch.
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
        End If
    End Sub

    Friend Shared Sub MouseMove(View As ImageViewer)
        ' Returns after the first item being added; if that item is another contour type, the
        ' method stops without changes.
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type <> Contour.ContourType.Polyline Then
                    Return
                End If
                With DirectCast(View.Roi.Item(i).EditObj.obj, PolylineContour)
                    .Points.Item(.Points.Count - 1).X = View.MousePoint.X
                    .Points.Item(.Points.Count - 1).Y = View.MousePoint.Y
                End With
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Return
            End If
        Next
    End Sub

    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        ' Codes from CheckEx: 0 means no hit, 1 means drag the whole polyline, and values above 1
        ' select vertex PosNum - 2, so PosNum 2 is the first vertex.
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.None
            Case PosType.Polyline
                Dim Point As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.Roi.Item(i).Shape.MoveTo(Point.X, Point.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case > 1
                ' Assigns a fresh point at the dragged image position, so the vertex's C and
                ' symbol become 0 and Cross.
                DirectCast(View.Roi.Item(i).EditObj.obj, PolylineContour).Points(View.Roi.Item(i).EditObj.PosNum - 2) = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub

    Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean

        ' Saving the hit code on EditObj lets the following MouseMoveSelection act on what was hit
        ' here.
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.None
            Case PosType.Polyline
                ' Scoped items use the complementary colour of the item for the current image;
                ' other items use the Roi default colour.
                If View.Roi.Item(i).IsScope Then
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Else
                    View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                End If
                ' The cursor shows SizeAll when the whole polyline is hit and Cross when a single
                ' vertex is.
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
            Case > 1
                If View.Roi.Item(i).IsScope Then
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Else
                    View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                End If

                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
        End Select
        ' Returns IsScope even when nothing was hit; OnRefresh is only set to True and is never
        ' cleared here.
        Return View.Roi.Item(i).IsScope
    End Function
#End Region

End Class
End Namespace
