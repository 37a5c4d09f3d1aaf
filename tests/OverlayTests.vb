''' <summary>
''' Tests how VisionImage samples and draws every shape kind. GradientImage stores each pixel's
''' position in its colour, so Samples can turn the colours that GetPixels returns for a shape's ROI
''' back into the points visited, in order. The assertions then fix each outline's sample count,
''' first point and last point. Item wraps a shape in a red overlay entry for the DrawImage test.
''' The last test checks the colour a Contour reads from an image.
''' </summary>
Public Class OverlayTests
    ' An image whose pixel (x, y) has red x and green y, so each sample tells where it was read.
    Private Shared Function GradientImage() As VisionImage
        ' At 256 by 256, every coordinate fits in the 0 to 255 range of one colour channel.
        Dim bitmap As New Bitmap(256, 256)
        For x = 0 To 255
            For y = 0 To 255
                bitmap.SetPixel(x, y, Color.FromArgb(x, y, 0))
            Next
        Next
        Dim image As New VisionImage
        image.SetImage(bitmap)
        Return image
    End Function

    Private Shared Function Samples(image As VisionImage, shape As Shape) As Point()
        ' ConvertToRoi gives the region that GetPixels walks; the red and green of each returned
        ' colour become the point it was read from, in sampling order.
        Return image.GetPixels(shape.ConvertToRoi()).Color.Select(Function(c) New Point(c.Color.R, c.Color.G)).ToArray()
    End Function

    Private Shared Function P(x As Single, y As Single) As PointContour
        Return New PointContour(x, y)
    End Function

    <Fact>
    Public Sub GetPixelsSamplesEveryShapeOutline()
        Dim image = GradientImage()
        ' A point samples only itself.
        Assert.Equal({New Point(10, 20)}, Samples(image, P(10, 20)))
        Dim line = Samples(image, New LineContour(P(10, 10), P(50, 10)))
        Assert.Equal(40, line.Length) : Assert.Equal(New Point(49, 10), line.Last())
        ' 10 samples on the first segment plus 20 on the second; as with the line, each segment
        ' leaves out its own end point.
        Assert.Equal(30, Samples(image, New PolylineContour({P(10, 10), P(20, 10), P(20, 30)})).Length)
        ' The polygon is closed back to its first point on a copy: 20 + 20 + 28 samples.
        Dim polygon As New PolygonContour({P(10, 10), P(30, 10), P(30, 30)})
        Dim closed = Samples(image, polygon)
        ' The last sample (11, 11) is one step short of the first point on the closing diagonal,
        ' and Points still holds three entries afterwards.
        Assert.Equal(68, closed.Length) : Assert.Equal(New Point(11, 11), closed.Last()) : Assert.Equal(3, polygon.Points.Count)
        ' The perimeter of a 10 by 5 rectangle is 2 * (10 + 5) = 30.
        Assert.Equal(30, Samples(image, New RectangleContour(10, 20, 10, 5)).Length)
        Dim rotated = Samples(image, New RotatedRectangleContour(P(100, 100), 40, 20, 90))
        ' A 40 by 20 box turned 90 degrees about (100, 100) spans x 90 to 110 and y 80 to 120. Its
        ' perimeter of 120 is sampled from the turned LeftUp corner, where offset (-20, -10)
        ' becomes (10, -20).
        Assert.Equal(120, rotated.Length) : Assert.Equal(New Point(110, 80), rotated(0))
        Assert.All(rotated, Sub(s) Assert.True(s.X = 90 OrElse s.X = 110 OrElse s.Y = 80 OrElse s.Y = 120))
        ' Issue 7 slip 2: a negative sweep samples -60 to 29 degrees; a short arc samples StartAngle.
        Dim arc = Samples(image, New ArcContour(P(100, 100), 50, 30, -90))
        ' The first sample is at -60 degrees: (100 + 50 * 0.5, 100 - 50 * 0.866) rounds to (125,
        ' 57). The last is at 29 degrees and rounds to (144, 124), so y grows downward as the
        ' angle grows.
        Assert.Equal(90, arc.Length) : Assert.Equal(New Point(125, 57), arc(0)) : Assert.Equal(New Point(144, 124), arc.Last())
        ' A sweep of 0.5 still yields one sample, at 90 degrees: (100, 150).
        Assert.Equal({New Point(100, 150)}, Samples(image, New ArcContour(P(100, 100), 50, 90, 0.5)))
        ' Centre type: about MidPoint from StartPoint to EndPoint, a quarter turn one way, three the other.
        Dim ccw = Samples(image, New Arc1Contour(P(150, 100), P(100, 100), P(100, 150), Arc1Contour.ArcType.Center, Overlay.Arc_Dir.逆时针))
        ' With 逆时针 the samples run from 0 to 90 degrees inclusive, 91 in all, and end on EndPoint.
        Assert.Equal(91, ccw.Length) : Assert.Equal(New Point(100, 150), ccw.Last())
        Dim cw = Samples(image, New Arc1Contour(P(150, 100), P(100, 100), P(100, 150), Arc1Contour.ArcType.Center, Overlay.Arc_Dir.顺时针))
        ' With 顺时针 they run from 0 down to -270 degrees, 271 samples; index 90 falls at -90
        ' degrees, (100, 50).
        Assert.Equal(271, cw.Length) : Assert.Equal(New Point(100, 50), cw(90))
        ' A whole turn more, in the arc's own direction.
        Assert.Equal(631, Samples(image, New Arc1Contour(P(150, 100), P(100, 100), P(100, 150), Arc1Contour.ArcType.Center, Overlay.Arc_Dir.顺时针) With {.Circle = 1}).Length)
        ' Three-point type: the circle through the points, turning through the middle point.
        For Each middle In {P(100, 150), P(100, 50)}
            ' All three points lie on the circle of radius 50 about (100, 100). Either middle
            ' point gives 181 samples, half a turn inclusive, with the middle point at index 90.
            Dim three = Samples(image, New Arc1Contour(P(150, 100), middle, P(50, 100), Arc1Contour.ArcType.Three))
            Assert.Equal(181, three.Length) : Assert.Equal(New Point(100, CInt(middle.Y)), three(90)) : Assert.Equal(New Point(50, 100), three.Last())
        Next
        ' Three collinear points define no circle, so nothing is sampled.
        Assert.Empty(Samples(image, New Arc1Contour(P(10, 10), P(20, 10), P(30, 10), Arc1Contour.ArcType.Three)))
        Dim oval = Samples(image, New OvalContour(100, 100, 100, 60))
        ' OvalContour takes centre, width and height, so the radii are 50 and 30. There is one
        ' sample per degree: 0 degrees at (150, 100) and 90 degrees at (100, 130).
        Assert.Equal(360, oval.Length) : Assert.Equal(New Point(150, 100), oval(0)) : Assert.Equal(New Point(100, 130), oval(90))
        Dim annulus = Samples(image, New AnnulusContour(P(100, 100), 20, 40, 0, 90))
        ' The first two samples are the inner and outer radius points at 0 degrees.
        Assert.Equal({New Point(120, 100), New Point(140, 100)}, annulus.Take(2))
        ' Skipping 180 leaves exactly the last two, the inner and outer points at 90 degrees, so
        ' there are 182 samples.
        Assert.Equal({New Point(100, 120), New Point(100, 140)}, annulus.Skip(180))
        ' 30 + 40 samples for the two segments, the same count as the freehand line below.
        Assert.Equal(70, Samples(image, New FreehandRegionContour({P(10, 10), P(40, 10), P(40, 50)})).Length)
        Dim freehand = Samples(image, New FreehandLineContour({P(10, 10), P(40, 10), P(40, 50)}))
        ' The end point (40, 50) is left out, as with LineContour.
        Assert.Equal(70, freehand.Length) : Assert.Equal(New Point(40, 49), freehand.Last())
    End Sub

    ''' <summary>
    ''' Builds a red overlay entry holding the shape in obj, paired with the DrawType under test.
    ''' </summary>
    Private Shared Function Item(shape As Shape, type As Overlay.DrawType) As Overlay.OverlayStructure
        Return New Overlay.OverlayStructure(New Rgb32Value(Color.Red)) With {.obj = shape, .Type = type}
    End Function

    <Fact>
    Public Sub DrawImageDrawsEveryLayerAndDrawType()
        Dim image As New VisionImage
        image.SetSize(300, 200)
        image.FillImage(New PixelValue(Rgb32Value.WhiteColor))
        ' The Default layer gets the point, line, polyline, polygon, curve and rectangle; the
        ' named layer marks gets the rest, so both layers must be drawn.
        image.Overlays.Default.Item.AddRange({Item(New PointContour(5, 5, PointContour.PointSymbolType.Pixel), Overlay.DrawType.Point),
            Item(P(20, 5), Overlay.DrawType.Point), Item(New LineContour(P(10, 20), P(60, 20)), Overlay.DrawType.Line),
            Item(New PolylineContour({P(10, 30), P(60, 30), P(60, 50)}), Overlay.DrawType.Polyline),
            Item(New PolygonContour({P(10, 60), P(60, 60), P(10, 90)}), Overlay.DrawType.Polygon),
            Item(New CurveContour({P(70, 10), P(90, 30), P(110, 10)}), Overlay.DrawType.Curve),
            Item(New RectangleContour(70, 40, 40, 20), Overlay.DrawType.Rectangle)})
        image.Overlays("marks").Item.AddRange({Item(New RotatedRectangleContour(P(150, 30), 40, 20, 90), Overlay.DrawType.RotatedRectangle),
            Item(New ArcContour(P(200, 30), 20, 0, 90), Overlay.DrawType.Arc),
            Item(New Arc1Contour(P(260, 30), P(240, 30), P(240, 50), Arc1Contour.ArcType.Center, Overlay.Arc_Dir.逆时针), Overlay.DrawType.Arc1),
            Item(New Arc1Contour(P(130, 100), P(150, 120), P(170, 100), Arc1Contour.ArcType.Three), Overlay.DrawType.Arc1),
            Item(New OvalContour(220, 100, 40, 20), Overlay.DrawType.Oval),
            Item(New AnnulusContour(P(150, 160), 10, 20, 0, 90), Overlay.DrawType.Annulus)})
        ' Each point lies on one shape. For example, (254, 44) is the 逆时针 Arc1 at 45 degrees about
        ' (240, 30), and (10, 75) is on the polygon's closing edge. (24, 5) shows the default
        ' point symbol reaching four pixels right of (20, 5).
        Dim drawn = {New Point(5, 5), New Point(24, 5), New Point(35, 20), New Point(60, 40), New Point(10, 75), New Point(90, 30),
            New Point(110, 50), New Point(160, 30), New Point(150, 10), New Point(200, 50), New Point(254, 44), New Point(150, 120),
            New Point(240, 100), New Point(165, 160), New Point(150, 180)}
        ' Points near shapes that must stay white: (6, 6) beside the Pixel-symbol point, (35, 40)
        ' inside the open polyline's bend, and (130, 160) outside the annulus's 0 to 90 degree
        ' sweep.
        Dim blank = {New Point(6, 6), New Point(35, 40), New Point(180, 30), New Point(240, 10), New Point(130, 160)}
        ' Issue 7 slip 3: the returned bitmap shows the overlays, the image keeps its own pixels.
        Dim bitmap = image.DrawImage()
        Assert.All(drawn, Sub(d) Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(d.X, d.Y).ToArgb()))
        Assert.All(blank, Sub(d) Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(d.X, d.Y).ToArgb()))
        ' (35, 20) is red in the returned bitmap but white in the image itself.
        Assert.True(image.GetPixel(35, 20).Color = Rgb32Value.WhiteColor)
        ' CopyTo replaces the destination's layers with the source's.
        Dim copy As New VisionImage
        copy.SetSize(300, 200)
        copy.FillImage(New PixelValue(Rgb32Value.WhiteColor))
        copy.Overlays.Default.Item.Add(Item(New LineContour(P(10, 195), P(60, 195)), Overlay.DrawType.Line))
        image.Overlays.CopyTo(copy)
        Dim copied = copy.DrawImage()
        Assert.Equal(Color.White.ToArgb(), copied.GetPixel(35, 195).ToArgb())
        ' Shapes from both source layers appear on the copy.
        Assert.All(drawn, Sub(d) Assert.Equal(Color.Red.ToArgb(), copied.GetPixel(d.X, d.Y).ToArgb()))
    End Sub

    <Fact>
    Public Sub ContourColourIsThePixelOrTheOutlineAverage()
        ' Left half (200, 50, 0), right half (100, 50, 0), a blue square inside the oval's outline.
        Dim image As New VisionImage
        image.SetSize(40, 40)
        image.FillImage(New PixelValue(New Rgb32Value(Color.FromArgb(100, 50, 0))))
        image.SetRectanglePixels(New RectangleContour(0, 0, 20, 40), New PixelValue(New Rgb32Value(Color.FromArgb(200, 50, 0))))
        image.SetRectanglePixels(New RectangleContour(15, 15, 10, 10), New PixelValue(New Rgb32Value(Color.Blue)))
        ' Indexing a Contour with the image returns an Rgb32Value; for a point, that is the single
        ' pixel's colour.
        Dim point = (New Contour(P(5, 5)))(image)
        Assert.True(point = New Rgb32Value(Color.FromArgb(200, 50, 0)))
        ' ComplementaryColor subtracts each channel from 255: 255 - 200 = 55, 255 - 50 = 205 and
        ' 255 - 0 = 255.
        Assert.True(point.ComplementaryColor = New Rgb32Value(Color.FromArgb(55, 205, 255)))
        Dim line = (New Contour(New LineContour(P(0, 5), P(40, 5))))(image)
        ' The line's 40 samples split into 20 at x 0 to 19 (red 200) and 20 at x 20 to 39 (red
        ' 100), which average 150.
        Assert.True(line = New Rgb32Value(Color.FromArgb(150, 50, 0)))
        Assert.True(line.ComplementaryColor = New Rgb32Value(Color.FromArgb(105, 205, 255)))
        ' A two-point curve samples the same pixels as the line.
        Assert.True((New Contour(New CurveContour({P(0, 5), P(40, 5)})))(image) = line)
        ' 177 of the oval's 360 samples fall left of x 19.5: (177 * 200 + 183 * 100) / 360 = 149; no blue.
        Assert.True((New Contour(New OvalContour(20, 20, 30, 30)))(image) = New Rgb32Value(Color.FromArgb(149, 50, 0)))
    End Sub
End Class
