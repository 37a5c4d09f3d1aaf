Imports System.Reflection

Public Class ViewerTests
    Private Shared Sub Mouse(viewer As ImageViewer, name As String, x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left)
        GetType(Control).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer.Panel1, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    Private Shared Function NewViewer() As ImageViewer
        Dim image As New VisionImage
        image.SetSize(200, 150)
        image.FillImage(New PixelValue(Rgb32Value.BlackColor))
        Dim viewer As New ImageViewer With {.Size = New Size(200, 150)}
        viewer.Image = image
        Return viewer
    End Function

    <Fact>
    Public Sub DragReshapesRectangle()
        Dim viewer = NewViewer()
        Mouse(viewer, "MouseDown", 50, 50)
        Mouse(viewer, "MouseMove", 100, 90)
        Mouse(viewer, "MouseUp", 100, 90)
        Dim r = CType(viewer.Roi.Item(0).Shape, RectangleContour)
        Assert.Equal(50.0F, r.Width)
        Mouse(viewer, "MouseMove", 75, 70)
        Assert.Equal(5, viewer.Roi.Item(0).EditObj.PosNum)
        Mouse(viewer, "MouseMove", 100, 90)
        Assert.Equal(3, viewer.Roi.Item(0).EditObj.PosNum)
        Mouse(viewer, "MouseDown", 100, 90)
        Mouse(viewer, "MouseMove", 120, 110)
        Mouse(viewer, "MouseUp", 120, 110)
        Assert.Equal(70.0F, r.Width)
    End Sub
End Class
