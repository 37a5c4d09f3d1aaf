Namespace Vision
''' <summary>
''' The ROIs of an ImageViewer, with the state of the shape being drawn or dragged. Every Add,
''' Remove and Clear reaches the viewer's RoiChanged listeners.
''' </summary>
Public Class ViewerRoi : Inherits Roi
    Private ReadOnly View As ImageViewer

    ''' <summary>
    ''' True while a shape is being drawn; it is the last item.
    ''' </summary>
    Public Property IsAdding As Boolean
    Public Property DefaultColor As Rgb32Value = Rgb32Value.GreenColor
    ''' <summary>
    ''' The drag anchor, in image coordinates.
    ''' </summary>
    Friend InitPoint As New PointContour
    Friend InitLine As New LineContour, InitLine1 As New LineContour

    Friend Sub New(view As ImageViewer)
        MyBase.New()
        Me.View = view
    End Sub

    ''' <summary>
    ''' Appends one new Contour holding this same shape.
    ''' </summary>
    Public Sub Add(shape As Shape)
        Item.Add(New Contour(shape))
        View.OnRoiChanged(Contour.ContoursChangedAction.Add)
    End Sub

    Public Sub Remove(index As Integer)
        Item.RemoveAt(index)
        View.OnRoiChanged(Contour.ContoursChangedAction.Remove)
    End Sub

    Public Sub Clear()
        Item.Clear()
        IsAdding = False
        View.OnRoiChanged(Contour.ContoursChangedAction.Clear)
    End Sub

    ''' <summary>
    ''' A control-pixel point in image coordinates, unrounded.
    ''' </summary>
    Friend Function ToVisionImage(p As PointContour) As PointContour
        Return New PointContour(View.Panel1.imgRect.X + p.X / View.Zoom, View.Panel1.imgRect.Y + p.Y / View.Zoom, p.symbol)
    End Function

    ''' <summary>
    ''' The handle of item i under p (image coordinates), in the numbering of the shape's mouse
    ''' handlers; 0 when p is on none. Point handles come before edges and bodies.
    ''' </summary>
    Friend Function CheckDistance(i As Integer, p As PointContour) As Integer
        Dim tolerance = 6 / View.Zoom
        Dim shape = Item(i).Shape
        For Each code In PointCodes(shape)
            If GetDistance(p, HandlePoint(i, code)) <= tolerance Then Return code
        Next
        Select Case True
            Case TypeOf shape Is LineContour
                If SegmentDistance(p, shape) <= tolerance Then Return 3
            Case TypeOf shape Is RectangleContour
                Dim r As RectangleContour = shape
                For code = 6 To 9
                    If SegmentDistance(p, r.Line(code)) <= tolerance Then Return code
                Next
            Case TypeOf shape Is RotatedRectangleContour
                Dim r As RotatedRectangleContour = shape
                For code = 9 To 14
                    If SegmentDistance(p, r.Line(code)) <= tolerance Then Return code
                Next
            Case TypeOf shape Is Arc1Contour
                If PathDistance(p, Overlay.Arc1Points(shape), False) <= tolerance Then Return 4
            Case TypeOf shape Is AnnulusContour
                Dim a As AnnulusContour = shape
                If SegmentDistance(p, a.Line(AnnulusContour.PosType.StartLine)) <= tolerance Then Return 2
                If SegmentDistance(p, a.Line(AnnulusContour.PosType.EndLine)) <= tolerance Then Return 3
                Dim sweep = (a.EndAngle - a.StartAngle + 360) Mod 360
                If sweep > 0 AndAlso (Overlay.Angle(a.Center, p) * 180 / Math.PI - a.StartAngle + 720) Mod 360 > sweep Then Return 0
                Dim d = GetDistance(p, a.Center)
                If Math.Abs(d - a.InnerRadius) <= tolerance Then Return 8
                If Math.Abs(d - a.OuterRadius) <= tolerance Then Return 9
                If d > a.InnerRadius AndAlso d < a.OuterRadius Then Return 10
            Case TypeOf shape Is OpenClosedContour
                If PathDistance(p, CType(shape, OpenClosedContour).Points, TypeOf shape Is PolygonContour) <= tolerance Then Return 1
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The codes of the point handles of a shape, in the order they are tested.
    ''' </summary>
    Private Shared Function PointCodes(shape As Shape) As IEnumerable(Of Integer)
        Select Case True
            Case TypeOf shape Is PointContour : Return {1}
            Case TypeOf shape Is LineContour : Return {1, 2}
            Case TypeOf shape Is RectangleContour : Return {1, 2, 3, 4, 5}
            Case TypeOf shape Is RotatedRectangleContour : Return {1, 2, 3, 4, 5, 6, 7, 8}
            Case TypeOf shape Is ArcContour : Return {2, 3, 1}
            Case TypeOf shape Is Arc1Contour : Return {1, 2, 3}
            Case TypeOf shape Is OvalContour : Return {6, 7, 8, 9, 1}
            Case TypeOf shape Is AnnulusContour : Return {4, 5, 6, 7, 1}
            Case TypeOf shape Is OpenClosedContour : Return Enumerable.Range(2, CType(shape, OpenClosedContour).Points.Count)
        End Select
        Return {}
    End Function

    ''' <summary>
    ''' Where the handle code of item i stands, in image coordinates: the point that its drag puts
    ''' under the mouse. Nothing for an edge or a rim.
    ''' </summary>
    Friend Function HandlePoint(i As Integer, code As Integer) As PointContour
        Dim shape = Item(i).Shape
        Select Case True
            Case TypeOf shape Is PointContour
                Return shape
            Case TypeOf shape Is LineContour
                Dim l As LineContour = shape
                Return If(code = 2, l.End, If(code <= 3, l.Start, Nothing))
            Case TypeOf shape Is RectangleContour
                Dim r As RectangleContour = shape
                Return If(code = 5, r.Center, If(code <= 4, r(code), Nothing))
            Case TypeOf shape Is RotatedRectangleContour
                Dim r As RotatedRectangleContour = shape
                Return If(code >= 13, r.Center, If(code <= 8, r(code), Nothing))
            Case TypeOf shape Is ArcContour
                Dim a As ArcContour = shape
                If code = 1 Then Return a.Center
                Dim angle = (a.StartAngle + If(code = 3, a.SweepAngle, 0)) * Math.PI / 180
                Return New PointContour(CSng(a.Center.X + a.Radius * Math.Cos(angle)), CSng(a.Center.Y + a.Radius * Math.Sin(angle)))
            Case TypeOf shape Is Arc1Contour
                Dim a As Arc1Contour = shape
                Return If(code = 2, a.MidPoint, If(code = 3, a.EndPoint, a.StartPoint))
            Case TypeOf shape Is OvalContour
                Return CType(shape, OvalContour)(code)
            Case TypeOf shape Is AnnulusContour
                Dim a As AnnulusContour = shape
                If code = 1 OrElse code = 10 Then Return a.Center
                If code < 4 OrElse code > 7 Then Return Nothing
                ' InnerStart and OuterStart end the start line, InnerEnd and OuterEnd the end line.
                Dim edge = a.Line(If(code Mod 2 = 0, AnnulusContour.PosType.StartLine, AnnulusContour.PosType.EndLine))
                Return If(code <= 5, edge.Start, edge.End)
            Case TypeOf shape Is OpenClosedContour
                Dim points = CType(shape, OpenClosedContour).Points
                Return If(code = 1, points(0), points(code - 2))
        End Select
        Return Nothing
    End Function

    Private Shared Function SegmentDistance(p As PointContour, line As LineContour) As Double
        Dim dx = CDbl(line.End.X) - line.Start.X, dy = CDbl(line.End.Y) - line.Start.Y
        Dim length2 = dx * dx + dy * dy
        Dim t = If(length2 = 0, 0, Math.Max(0, Math.Min(1, ((p.X - line.Start.X) * dx + (p.Y - line.Start.Y) * dy) / length2)))
        Return Math.Sqrt((line.Start.X + t * dx - p.X) ^ 2 + (line.Start.Y + t * dy - p.Y) ^ 2)
    End Function

    Private Shared Function PathDistance(p As PointContour, points As List(Of PointContour), closed As Boolean) As Double
        Dim best = Double.MaxValue
        For k = 1 To points.Count - If(closed, 0, 1)
            best = Math.Min(best, SegmentDistance(p, New LineContour(points(k - 1), points(k Mod points.Count))))
        Next
        Return best
    End Function
End Class
End Namespace
