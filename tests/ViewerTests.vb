Imports System.Reflection

Public Class ViewerTests
    ''' <summary>
    ''' Calls the protected Control.OnMouseMove, OnMouseDown or OnMouseUp on the viewer's panel
    ''' through reflection, so the viewer's own handlers run with one click and no wheel delta.
    ''' </summary>
    Private Shared Sub Mouse(viewer As ImageViewer, name As String, x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left)
        GetType(Control).GetMethod("OnMouse" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer.Panel1, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    ''' <summary>Hovers at (x1, y1), presses, moves to (x2, y2) and releases there.</summary>
    Private Shared Sub Drag(viewer As ImageViewer, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Mouse(viewer, "Move", x1, y1)
        Mouse(viewer, "Down", x1, y1)
        Mouse(viewer, "Move", x2, y2)
        Mouse(viewer, "Up", x2, y2)
    End Sub

    ''' <summary>
    ''' The viewer has the same size as its 300 by 200 black image, so panel coordinates match image
    ''' pixels, as ViewerShowsImagePixels relies on.
    ''' </summary>
    Private Shared Function NewViewer(Optional tool As Contour.ContourType = Contour.ContourType.Rectangle) As ImageViewer
        Dim image As New VisionImage
        image.SetSize(300, 200)
        image.FillImage(New PixelValue(Rgb32Value.BlackColor))
        Return New ImageViewer With {.Size = New Size(300, 200), .Image = image, .Tool = tool}
    End Function

    <Fact>
    Public Sub ViewerShowsImagePixels()
        Dim viewer = NewViewer()
        ' Assigning Image registers the viewer in the image's ImageViewerList.
        Assert.Contains(viewer, viewer.Image.ImageViewerList)
        viewer.Image.SetPixel(New PointContour(10, 20), New PixelValue(Rgb32Value.WhiteColor))
        ' A pixel written to the image shows up in the panel's buffer at the same coordinates,
        ' with no explicit refresh call.
        Assert.Equal(Color.White.ToArgb(), viewer.Panel1.ImgBuffer.GetPixel(10, 20).ToArgb())
    End Sub

    <Fact>
    Public Sub DragDrawsShapes()
        For Each tool In {Contour.ContourType.Point, Contour.ContourType.Rectangle, Contour.ContourType.RotatedRectangle,
                          Contour.ContourType.Arc, Contour.ContourType.Arc1, Contour.ContourType.Oval, Contour.ContourType.Annulus}
            Dim viewer = NewViewer(tool)
            ' A single drag from (100, 100) to (160, 140) completes each of these shapes and
            ' leaves adding mode.
            Drag(viewer, 100, 100, 160, 140)
            Assert.Equal(tool, viewer.Roi.Item.Single().Type)
            Assert.False(viewer.Roi.IsAdding)
        Next
    End Sub

    <Fact>
    Public Sub ClicksDrawPointByPointShapes()
        For Each tool In {Contour.ContourType.Line, Contour.ContourType.Polyline, Contour.ContourType.Polygon, Contour.ContourType.Curve}
            Dim viewer = NewViewer(tool)
            ' A click at (10, 10) starts the shape and a click at (50, 20) adds a point; a right
            ' press after hovering at (60, 80) ends drawing.
            Drag(viewer, 10, 10, 10, 10)
            Mouse(viewer, "Move", 50, 20)
            Mouse(viewer, "Down", 50, 20)
            Mouse(viewer, "Up", 50, 20)
            Mouse(viewer, "Move", 60, 80)
            Mouse(viewer, "Down", 60, 80, MouseButtons.Right)
            Assert.False(viewer.Roi.IsAdding)
            Dim shape = viewer.Roi.Item.Single().Shape
            If tool = Contour.ContourType.Line Then
                ' A line is complete after its second click, so its end stays at x 50.
                Assert.Equal(50.0F, CType(shape, LineContour).End.X)
            Else
                ' The other shapes keep the right-press position as their last point: x 10, 50 and
                ' 60.
                Assert.Equal({10.0F, 50.0F, 60.0F}, CType(shape, OpenClosedContour).Points.Select(Function(p) p.X))
            End If
        Next
    End Sub

    <Fact>
    Public Sub FreehandDragsAddPoints()
        Dim counts As New List(Of Integer)
        For Each tool In {Contour.ContourType.FreehandRegion, Contour.ContourType.FreehandLine}
            Dim viewer = NewViewer(tool)
            ' There is no hover first: the press alone starts the freehand shape, followed by 20
            ' moves one pixel apart.
            Mouse(viewer, "Down", 10, 10)
            For x = 11 To 30
                Mouse(viewer, "Move", x, 10)
            Next
            Mouse(viewer, "Up", 30, 10)
            Assert.False(viewer.Roi.IsAdding)
            counts.Add(CType(viewer.Roi.Item.Single().Shape, OpenClosedContour).Points.Count)
        Next
        ' The region keeps one point for each x from 10 to 30, 21 in all; the line ends up with 3.
        Assert.Equal({21, 3}, counts)
    End Sub

    <Fact>
    Public Sub HandleDragsReshape()
        Dim viewer = NewViewer()
        ' Draws a rectangle from (50, 50) to (100, 90); the next drag grabs its corner at (100,
        ' 90).
        Drag(viewer, 50, 50, 100, 90)
        Dim r = CType(viewer.Roi.Item(0).Shape, RectangleContour)
        Drag(viewer, 100, 90, 120, 110)
        ' Width is 120 - 50 and height is 110 - 50.
        Assert.Equal({70.0F, 60.0F}, {r.Width, r.Height})
        ' The left edge dragged across the right one: no resize goes untold.
        Dim seen As Single
        ' Records the width as seen at the latest RoiChanged call.
        AddHandler viewer.RoiChanged, Sub(s, a) seen = r.Width
        Mouse(viewer, "Move", 50, 80)
        Mouse(viewer, "Down", 50, 80)
        Mouse(viewer, "Move", 60, 80)
        ' The move to x 150 passes the right edge at x 120.
        Mouse(viewer, "Move", 150, 80)
        ' Equal widths mean the final resize also raised RoiChanged.
        Assert.Equal(seen, r.Width)
        ' After the crossing, the handle being dragged is numbered 7.
        Assert.Equal(7, viewer.Roi.Item(0).EditObj.PosNum)
        Mouse(viewer, "Up", 150, 80)

        Dim line As New LineContour(New PointContour(200, 20), New PointContour(250, 30))
        viewer.Roi.Add(line)
        ' The press at (252, 31) is two and one pixels off the end point yet still grabs it. The
        ' end then moves by the drag's (20, 30), to (270, 60).
        Drag(viewer, 252, 31, 272, 61)
        Assert.Equal({270.0F, 60.0F}, {line.End.X, line.End.Y})

        ' Corner drags across both fixed edges, or across the top one only.
        For Each corner In {New Integer() {200, 160, 50, 50}, New Integer() {100, 160, 150, 50}}
            viewer.Roi.Clear()
            ' An unrotated 100 by 60 rectangle spanning x 100 to 200 and y 100 to 160.
            viewer.Roi.Add(New RotatedRectangleContour(New PointContour(150, 130), 100, 60, 0))
            ' (200, 160) to (50, 50) crosses both the fixed left and top edges; (100, 160) to
            ' (150, 50) crosses only the top edge.
            Drag(viewer, corner(0), corner(1), corner(2), corner(3))
            ' Both cases end with handle number 1.
            Assert.Equal(1, viewer.Roi.Item(0).EditObj.PosNum)
        Next

        ' The start handle dragged across 0 degrees keeps the end where it was.
        Dim arc As New ArcContour(New PointContour(150, 100), 100, 350, 20)
        viewer.Roi.Clear()
        viewer.Roi.Add(arc)
        ' (248, 83) is the start handle at 350 degrees: 150 + 100 cos 350 ≈ 248.5 and 100 + 100
        ' sin 350 ≈ 82.6. (250, 109) lies about 5 degrees past 0.
        Drag(viewer, 248, 83, 250, 109)
        Assert.Equal(5.0, arc.SweepAngle, 0)
        ' The start becomes about 5, not 365, and the sweep shrinks so the end stays at 10 degrees
        ' (350 + 20, wrapped).
        Assert.Equal(10.0, arc.StartAngle + arc.SweepAngle, 3)
    End Sub

    <Fact>
    Public Sub RoiChangedTellsActions()
        Dim viewer = NewViewer()
        Dim actions As New List(Of Contour.ContoursChangedAction)
        AddHandler viewer.RoiChanged, Sub(sender, action) actions.Add(action)
        Drag(viewer, 10, 10, 50, 50)
        Drag(viewer, 80, 80, 80, 80)
        viewer.Roi.Remove(0)
        viewer.Roi.Clear()
        ' The two drags give Add Change Add Change, and Remove(0) and Clear give the rest;
        ' String.Join writes each action by its enum name.
        Assert.Equal("Add Change Add Change Remove Remove Clear", String.Join(" ", actions))
    End Sub
End Class
