Public Class VisionImageTests
    <Fact>
    Public Sub Smoke()
        Dim image As New VisionImage
        image.SetSize(10, 10)
        image.SetPixel(New PointContour(2, 3), New PixelValue(New Rgb32Value(Color.Red)))
        Assert.True(image.GetPixel(2, 3).Color = New Rgb32Value(Color.Red))
        Assert.Equal("Visible", image.ToString())
    End Sub
End Class
