' Represents a closed polygon as an ordered list of PointContour vertices and handles its
' interactive editing in an ImageViewer. MouseDown starts a polygon with two coincident vertices
' and, while the Roi is in adding mode, appends one vertex per click. MouseMove drags the last
' vertex so it follows the cursor. For a finished polygon, CheckEx records in EditObj.PosNum
' whether the cursor hits the whole shape or a vertex. MouseMoveSelection later reads that code to
' translate the polygon or move one vertex, so CheckEx must run first for the code to be current.
Imports System.Numerics
Imports System.Windows.Forms

Namespace Vision
Public NotInheritable Class PolygonContour : Inherits ClosedContour
    Enum PosType As Integer
        None
        Polygon
    End Enum
#Region "Constructors"
    Public Sub New()
        Points.Clear()
    End Sub

    ''' <summary>
    ''' The given point objects are stored as they are, so later changes made to them through the
    ''' caller's array also change this polygon.
    ''' </summary>
    Public Sub New(ByVal Points As PointContour())
        Me.Points.Clear()
        Me.Points.AddRange(Points)
    End Sub

    Public Sub New(Polygon As PolygonContour)
        Points.Clear()
        ' Each vertex is copied through the PointContour copy constructor, so the clone and the
        ' original can be edited separately.
        Points.AddRange(Polygon.Points.ConvertAll(Function(p) New PointContour(p)))
    End Sub
#End Region

#Region "Graphic methods"
    Public Overrides Sub Move(dx As Single, dy As Single)
        If Points.Count > 0 Then
            For i As Integer = 0 To Points.Count - 1
                Points(i).X += dx
                Points(i).Y += dy
            Next
        End If
    End Sub

    ''' <summary>
    ''' Places the first vertex at (dx, dy) and keeps every other vertex at its offset from the old
    ''' first vertex. With vertices (10,10) and (20,15), MoveTo(0,0) gives (0,0) and (10,5).
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Select Case Points.Count
            Case 0
            Case 1
                Points(0).X = dx
                Points(0).Y = dy
            Case Else
                ' The old first vertex must be saved before the loop, because index 0 is
                ' overwritten first and the offsets of the other vertices are measured from it.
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
        Return New PolygonContour(Me)
    End Function

    Public Overrides Function ToString() As String
        Return "Polygone"
    End Function

    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image Is Nothing OrElse View.Image._image Is Nothing OrElse View.Panel1.ImgBuffer Is Nothing Then Exit Sub
        ' While a polygon is being added, each click appends a vertex at the clicked image
        ' position to the polygon at the end of the Roi list.
        If View.Roi.IsAdding = True Then
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            Dim point2 As PointContour = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            DirectCast(View.Roi.Item(View.Roi.Count - 1).EditObj.obj, PolygonContour).Points.Add(point2)
        Else
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            ' A new polygon starts with two separate point objects at the click. The first stays
            ' as the anchor, and the second is the moving vertex that MouseMove drags to the
            ' cursor.
            Dim points As PointContour() = New PointContour(1) {}
            points(0) = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            points(1) = New PointContour(x, y, PointContour.PointSymbolType.Cross)
            Dim contourPoly As New PolygonContour(points)
            View.Roi.Add(contourPoly)
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).EditObj.Mode = Overlay.DrawingMode.none
            ' Marking both the item and the Roi as adding makes later clicks take the append
            ' branch above.
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
        End If
    End Sub

    Friend Shared Sub MouseMove(View As ImageViewer)
        ' Only the first item flagged as adding is updated; if that item is not a polygon, the
        ' method returns without changes.
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type <> Contour.ContourType.Polygon Then
                    Return
                End If
                With DirectCast(View.Roi.Item(i).EditObj.obj, PolygonContour)
                    .Points.Item(.Points.Count - 1).X = View.MousePoint.X
                    .Points.Item(.Points.Count - 1).Y = View.MousePoint.Y
                End With
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Return
            End If
        Next
    End Sub

    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        ' PosNum is the hit code stored by CheckEx: 0 means no hit, 1 means the whole shape, and
        ' any n above 1 means vertex n - 2.
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.None
            Case PosType.Polygon
                Dim Point As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.Roi.Item(i).Shape.MoveTo(Point.X, Point.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case > 1
                ' The vertex is replaced by a new point at the dragged position, so it gets C = 0
                ' and the Cross symbol. For example, PosNum 3 replaces Points(1).
                DirectCast(View.Roi.Item(i).EditObj.obj, PolygonContour).Points(View.Roi.Item(i).EditObj.PosNum - 2) = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub

    Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean

        ' The hit code comes from the Roi's distance check for this item and is kept on EditObj
        ' for the next MouseMoveSelection.
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.None
            Case PosType.Polygon
                If View.Roi.Item(i).IsScope Then
                    ' Scoped items are highlighted with the complementary colour of the item for
                    ' the viewer's image; other items use the Roi default colour.
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Else
                    View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                End If
                ' The cursor shows SizeAll over the whole shape and Cross over a vertex.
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
        ' Returns the item's IsScope flag whether or not anything was hit; OnRefresh is only ever
        ' set to True here and never reset.
        Return View.Roi.Item(i).IsScope
    End Function
#End Region

End Class
End Namespace
