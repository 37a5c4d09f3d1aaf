''' <summary>
''' Checks shape geometry and editing without any image: derived angles, lengths, corners and edges,
''' and how Move and MoveTo place each kind. It also checks that Clone gives independent copies that
''' keep every setting, the ToString names, and the ROI type and draw type that ConvertToRoi
''' produces for each shape.
''' </summary>
Public Class ShapeTests
    ''' <summary>
    ''' Compares both coordinates to three decimal places.
    ''' </summary>
    Private Shared Sub AssertPoint(x As Double, y As Double, p As PointContour)
        Assert.Equal(x, p.X, 3)
        Assert.Equal(y, p.Y, 3)
    End Sub

    <Fact>
    Public Sub J9_Geometry()
        Dim line As New LineContour(New PointContour(0, 0), New PointContour(10, -10))
        ' The end (10, -10) lies up and to the right on screen, yet Angle is +π/4, so the angle is
        ' measured with y inverted. The length is 10√2, and Angle_A gives the same angle in
        ' degrees.
        Assert.Equal(Math.PI / 4, line.Angle, 5)
        Assert.Equal(14.1421, line.Length, 3)
        Assert.Equal(45, line.Angle_A, 3)
        Dim rect As New RectangleContour(10, 20, 30, 40)
        ' The arguments are left, top, width and height: Right = 10 + 30 and Bottom = 20 + 40.
        Assert.Equal({10.0F, 40.0F, 20.0F, 60.0F}, {rect.Left, rect.Right, rect.Top, rect.Bottom})
        AssertPoint(40, 60, rect(RectangleContour.PosType.RightDown))
        AssertPoint(10, 60, rect.Line(RectangleContour.PosType.BottomEdge).Start)
        AssertPoint(40, 60, rect.Line(RectangleContour.PosType.BottomEdge).End)
        Assert.Equal(New RectangleF(10, 20, 30, 40), rect.GetBoundingRectangle())
        ' Angle 90 turns clockwise on screen: LeftUp offset (-50, -30) becomes (30, -50).
        Dim rotated As New RotatedRectangleContour(New PointContour(200, 100), 100, 60, 90)
        AssertPoint(230, 50, rotated(RotatedRectangleContour.PosType.LeftUp))
        ' The RightDown offset (50, 30) turns to (-30, 50), giving (170, 150). The top edge ends
        ' at RightUp, whose offset (50, -30) turns to (30, 50).
        AssertPoint(170, 150, rotated(RotatedRectangleContour.PosType.RightDown))
        AssertPoint(230, 150, rotated.Line(RotatedRectangleContour.PosType.TopEdge).End)
        ' The bounding box of the turned rectangle stays centred on (200, 100).
        AssertPoint(200, 100, rotated.GetBoundingRectangle().Center)
        Dim oval As New OvalContour(100, 50, 40, 20)
        ' OvalContour takes centre x, centre y, width and height, so left is 100 - 20 and top is
        ' 50 - 10.
        Assert.Equal({80.0F, 40.0F}, {oval.Left, oval.Top})
        AssertPoint(120, 60, oval(OvalContour.PosType.RightDown))
        Assert.Equal({80.0F, 40.0F, 120.0F}, {oval.Rectangle.Left, oval.Rectangle.Top, oval.Rectangle.Right})
        Dim annulus As New AnnulusContour(New PointContour(0, 0), 50, 100, 90, 180)
        ' With y growing downward, 90 degrees on the inner radius 50 is (0, 50); the EndLine sits
        ' at 180 degrees and reaches the outer radius at (-100, 0).
        AssertPoint(0, 50, annulus(AnnulusContour.PosType.StartLine).Start)
        AssertPoint(-100, 0, annulus(AnnulusContour.PosType.EndLine).End)
        Dim center As New PointContour(5, 5)
        Dim arc As New ArcContour(center, 50, 30, -90)
        ' Changing center afterwards leaves arc.Center.X at 5, so the arc does not share that
        ' PointContour; the negative sweep is kept as given.
        center.X = 0
        Assert.Equal({5.0F, 50.0F, 30.0F, -90.0F}, {arc.Center.X, arc.Radius, arc.StartAngle, arc.SweepAngle})
    End Sub

    <Fact>
    Public Sub J9_MoveCloneNamesAndRoi()
        Dim line As New LineContour(New PointContour(10, 10), New PointContour(30, 20))
        line.Move(1, 2)
        AssertPoint(31, 22, line.End)
        line.MoveTo(0, 0)
        ' MoveTo puts the start point at (0, 0) and keeps the end's offset of (20, 10).
        AssertPoint(20, 10, line.End)
        Dim freehand As New FreehandLineContour({New PointContour(10, 20), New PointContour(15, 25)})
        freehand.MoveTo(100, 100)
        ' For a freehand line the first point goes to (100, 100) and the rest follow: (15, 25)
        ' becomes (105, 105).
        AssertPoint(105, 105, freehand.Points(1))
        Dim arc1 As New Arc1Contour(New PointContour(5, 5), New PointContour(8, 9), New PointContour(9, 5), Arc1Contour.ArcType.Center, Overlay.Arc_Dir.逆时针) With {.Circle = 2}
        arc1.MoveTo(0, 0)
        ' Arc1 moves by its first point: (5, 5) going to (0, 0) shifts MidPoint from (8, 9) to (3,
        ' 4).
        AssertPoint(3, 4, arc1.MidPoint)
        Dim rect As New RectangleContour(0, 0, 10, 10)
        rect.MoveTo(50, 60)
        ' A rectangle's MoveTo places its centre, not its corner.
        AssertPoint(50, 60, rect.Center)

        Dim copy = DirectCast(rect.Clone(), RectangleContour)
        copy.Move(5, 5)
        ' Moving the clone leaves the original's centre at x 50.
        Assert.Equal({50.0F, 10.0F}, {rect.Center.X, copy.Width})
        Dim annulus = DirectCast(New AnnulusContour With {.IntervalAngle = 5, .StartAngle = 30}.Clone(), AnnulusContour)
        Assert.Equal({5.0F, 30.0F}, {annulus.IntervalAngle, annulus.StartAngle})
        Dim arc1Copy = DirectCast(arc1.Clone(), Arc1Contour)
        Assert.Equal({Overlay.Arc_Dir.逆时针, Arc1Contour.ArcType.Center, 2}, {arc1Copy.ArcDir, arc1Copy.Type, arc1Copy.Circle})
        AssertPoint(3, 4, arc1Copy.MidPoint)
        Dim point = DirectCast(New PointContour(1, 2, PointContour.PointSymbolType.Pixel).Clone(), PointContour)
        Assert.Equal(PointContour.PointSymbolType.Pixel, point.symbol)
        Dim pair = Function() {New PointContour(1, 2), New PointContour(3, 4)}
        ' Each point-list shape's clone owns its points: moving the copy by (5, 5) leaves the
        ' original's second point at (3, 4).
        For Each pointsShape As OpenClosedContour In {New PolylineContour(pair()), New PolygonContour(pair()), New CurveContour(pair()),
                New FreehandRegionContour(pair()), New FreehandLineContour(pair())}
            Dim pointsCopy = DirectCast(pointsShape.Clone(), OpenClosedContour)
            pointsCopy.Move(5, 5)
            AssertPoint(3, 4, pointsShape.Points(1))
            AssertPoint(8, 9, pointsCopy.Points(1))
        Next
        Dim rotated = DirectCast(New RotatedRectangleContour(New PointContour(1, 2), 3, 4, 30).Clone(), RotatedRectangleContour)
        Assert.Equal({1.0F, 2.0F, 3.0F, 4.0F, 30.0F}, {rotated.Center.X, rotated.Center.Y, rotated.Width, rotated.Height, rotated.Angle})

        Assert.Equal({"Line", "Freehand Line", "Freehand Region", "Rectangle"},
                     {line.ToString(), freehand.ToString(), New FreehandRegionContour().ToString(), rect.ToString()})

        ' The shapes are listed in the order of the Contour.ContourType values, so index i is also
        ' the expected type.
        Dim shapes As Shape() = {point, line, New PolylineContour(), New PolygonContour(), New CurveContour(), rect, rotated,
            New ArcContour(), arc1, New OvalContour(), annulus, New FreehandRegionContour(), freehand}
        ' Freehand region outlines use DrawType Curve, and freehand lines use Polyline.
        Dim draws = {Overlay.DrawType.Point, Overlay.DrawType.Line, Overlay.DrawType.Polyline, Overlay.DrawType.Polygon, Overlay.DrawType.Curve,
            Overlay.DrawType.Rectangle, Overlay.DrawType.RotatedRectangle, Overlay.DrawType.Arc, Overlay.DrawType.Arc1, Overlay.DrawType.Oval,
            Overlay.DrawType.Annulus, Overlay.DrawType.Curve, Overlay.DrawType.Polyline}
        For i = 0 To shapes.Length - 1
            Dim roi = shapes(i).ConvertToRoi()
            ' ConvertToRoi keeps the very same shape object, not a copy.
            Assert.Same(shapes(i), roi.obj)
            Assert.Equal(CType(i, Contour.ContourType), roi.Item(0).Type)
            Assert.Equal(draws(i), roi.Item(0).EditObj.Type)
        Next
    End Sub
End Class
