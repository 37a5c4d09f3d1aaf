Imports System.Drawing.Imaging

Public Class VisionImageTests
    Private Shared ReadOnly Red As New PixelValue(New Rgb32Value(Color.Red))
    Private Shared ReadOnly Blue As New PixelValue(New Rgb32Value(Color.Blue))
    Private Shared ReadOnly Black As New PixelValue(Rgb32Value.BlackColor)

    Private Shared Function Argb(image As VisionImage, x As Double, y As Double) As Integer
        ' Reads a pixel through the coordinate overload and returns its ARGB, for exact comparison
        ' with Color values.
        Return image.GetPixel(x, y).Color.Color.ToArgb()
    End Function

    Private Shared Function NewImage(width As Integer, height As Integer) As VisionImage
        Dim image As New VisionImage
        image.SetSize(width, height)
        image.FillImage(Black)
        Return image
    End Function

    <Fact>
    Public Sub J1_ReadAndWriteFiles()
        ' Each run works in its own randomly named temp folder, so runs do not share files.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        Dim image As New VisionImage
        Assert.True(image.IsEmpty)
        ' The same VisionImage is reused, so each ReadFile must replace the previous file's size
        ' and pixels.
        For Each kind In {ImageFormat.Bmp, ImageFormat.Png, ImageFormat.Jpeg, ImageFormat.Gif, ImageFormat.Tiff}
            ' The files have no extension; the format is set only by the ImageFormat argument to
            ' Save.
            Dim file = IO.Path.Combine(folder, kind.ToString())
            Using source As New Bitmap(30, 20)
                Using g = Graphics.FromImage(source) : g.Clear(Color.Red) : End Using
                source.Save(file, kind)
            End Using
            image.ReadFile(file)
            Assert.Equal({30, 20}, {image.Width, image.Height})
            Assert.False(image.IsEmpty)
            ' Thresholds rather than exact red allow for lossy JPEG and palette formats.
            Assert.True(image.GetPixel(29, 19).Color.Color.R > 200 AndAlso image.GetPixel(29, 19).Color.Color.G < 50, kind.ToString())
        Next
        ' The last file read is the TIFF. It is written once without a format and once with
        ' ImageFormat.Bmp, and both files must load back red and at the same size.
        image.WriteFile(IO.Path.Combine(folder, "plain"))
        image.WriteFile(IO.Path.Combine(folder, "bmp"), ImageFormat.Bmp)
        For Each name In {"plain", "bmp"}
            Using written As New Bitmap(IO.Path.Combine(folder, name))
                Assert.True(written.GetPixel(5, 5).R > 200 AndAlso written.GetPixel(5, 5).G < 50)
                Assert.Equal({image.Width, image.Height}, {written.Width, written.Height})
                ' The reloaded file's RawFormat shows that the explicit format was used.
                If name = "bmp" Then Assert.Equal(ImageFormat.Bmp, written.RawFormat)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub J2_SetImageAndSetSize()
        Dim image As New VisionImage
        Using source As New Bitmap(40, 30)
            source.SetPixel(2, 2, Color.Blue)
            source.SetPixel(35, 25, Color.Red)
            ' SetImage returns True for a bitmap and takes on its size.
            Assert.True(image.SetImage(source))
            Assert.Equal({40, 30}, {image.Width, image.Height})
            ' Shrinking to 20 by 10 keeps (2, 2) and puts (35, 25) out of range, which reads
            ' white.
            image.SetSize(20, 10)
            Assert.Equal({20, 10}, {image.Width, image.Height})
            Assert.Equal(Color.Blue.ToArgb(), Argb(image, 2, 2))
            Assert.Equal(Color.White.ToArgb(), Argb(image, 35, 25))
            image.SetSize(50, 40)
            ' Growing back shows red at (35, 25) again, and the newly added area reads 0, which is
            ' transparent black.
            Assert.Equal(Color.Red.ToArgb(), Argb(image, 35, 25))
            Assert.Equal(0, Argb(image, 45, 35))
        End Using
        ' A Nothing bitmap makes SetImage return False, and the image becomes empty.
        Assert.False(image.SetImage(Nothing))
        Assert.True(image.IsEmpty)
    End Sub

    <Fact>
    Public Sub J3_GetAndSetPixels()
        Dim image = NewImage(10, 10)
        ' Reading at a negative coordinate gives white.
        Assert.Equal(Color.White.ToArgb(), Argb(image, -1, 3))
        Assert.True(image.GetPixel(New PointContour(10, 3)).Color = Rgb32Value.BlackColor)
        image.SetPixel(New PointContour(2, 3), Red)
        ' SetPixel accepts either a point or the ROI that the point converts to.
        image.SetPixel(New PointContour(4, 3).ConvertToRoi(), Blue)
        Assert.True(image.GetPixel(New PointContour(2, 3)).Color = Red.Color)
        Assert.Equal(Color.Blue.ToArgb(), Argb(image, 4, 3))
        image.SetRectanglePixels(New RectangleContour(1, 5, 3, 2), Red)
        ' Rectangle (1, 5, 3, 2) fills x 1 to 3 and y 5 to 6, so (4, 5) and (1, 7) stay black.
        Assert.Equal({Color.Red.ToArgb(), Color.Red.ToArgb(), Color.Black.ToArgb(), Color.Black.ToArgb()},
                     {Argb(image, 1, 5), Argb(image, 3, 6), Argb(image, 4, 5), Argb(image, 1, 7)})
        Dim line As New LineContour(New PointContour(0, 8), New PointContour(4, 8))
        image.SetLinePixels(line, Blue)
        ' The line from (0, 8) to (4, 8) covers 4 pixels, x 0 to 3; the end pixel is left out.
        Assert.Equal(Enumerable.Repeat(Color.Blue.ToArgb(), 4), image.GetLinePixels(line).Color.Select(Function(c) c.Color.ToArgb()))
        ' A two-colour list, red then black, is painted along a horizontal line and, through an
        ' ROI, along a vertical one; each line starts red.
        Dim pair As New PixelValue1D({Red.Color, Black.Color})
        image.SetLinePixels(New LineContour(New PointContour(0, 9), New PointContour(4, 9)), pair)
        image.SetLinePixels(New LineContour(New PointContour(0, 0), New PointContour(0, 4)).ConvertToRoi(), pair)
        Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb(), Color.Black.ToArgb(), Color.Red.ToArgb(), Color.Black.ToArgb()},
                     {Argb(image, 0, 9), Argb(image, 1, 8), Argb(image, 2, 9), Argb(image, 0, 0), Argb(image, 0, 2)})
        Dim across = image.GetLinePixels(New LineContour(New PointContour(8, 0), New PointContour(12, 0))).Color
        ' x 8 and 9 read the image's black, while x 10 and 11, past its width, read white.
        Assert.Equal({Color.Black.ToArgb(), Color.Black.ToArgb(), Color.White.ToArgb(), Color.White.ToArgb()}, across.Select(Function(c) c.Color.ToArgb()))
    End Sub

    <Fact>
    Public Sub J4_ImageToArrayAndBack()
        Dim image = NewImage(4, 3)
        image.SetPixel(New PointContour(2, 1), Red)
        Dim whole = image.ImageToArray().Color
        ' Arrays are indexed (row, column), that is (y, x), so a 4 by 3 image gives 3 rows of 4.
        Assert.Equal({3, 4}, {whole.GetLength(0), whole.GetLength(1)})
        ' whole(1, 2) is pixel (2, 1).
        Assert.True(whole(1, 2) = Red.Color)
        Dim part = image.ImageToArray(New RectangleContour(2, 1, 2, 2)).Color
        Assert.Equal({2, 2}, {part.GetLength(0), part.GetLength(1)})
        ' The sub-array starts at the rectangle's corner, so part(0, 0) is pixel (2, 1).
        Assert.True(part(0, 0) = Red.Color AndAlso part(1, 1) = Black.Color)
        ' With the ROI's origin at (1, 0), pixel (2, 1) lands at index (1, 1).
        Assert.True(image.ImageToArray(New RectangleContour(1, 0, 2, 2).ConvertToRoi()).Color(1, 1) = Red.Color)
        Dim array(1, 2) As Rgb32Value
        ' Fills 2 rows of 3 with black: i \ 3 picks the row and i Mod 3 the column.
        For Each i In Enumerable.Range(0, 6) : array(i \ 3, i Mod 3) = Black.Color : Next
        array(1, 2) = Blue.Color
        image.ArrayToImage(New PixelValue2D(array))
        ' ArrayToImage resizes the image to match the array, 3 columns wide and 2 rows high, and
        ' element (1, 2) lands on pixel (2, 1).
        Assert.Equal({3, 2}, {image.Width, image.Height})
        Assert.Equal(Color.Blue.ToArgb(), Argb(image, 2, 1))
    End Sub

    <Fact>
    Public Sub J5_FillImageAndFillWithMask()
        Dim image = NewImage(20, 20)
        image.FillImage(Blue)
        Assert.Equal(Color.Blue.ToArgb(), Argb(image, 19, 19))
        image.FillImage(Black)
        Dim mask = NewImage(10, 10)
        mask.SetPixel(New PointContour(0, 2), New PixelValue(Rgb32Value.WhiteColor))
        ' The mask is black except for the single white pixel at (0, 2).
        image.MaskOffset = New PointContour(5, 3)
        ' With this mask, only the image pixel over the white mask pixel takes the fill; (6, 6)
        ' maps to the black mask pixel (1, 3).
        image.FillImage(Red, mask)
        ' Image pixel (5, 5) reads mask pixel (0, 2); (5, 11) would read (0, 8).
        Assert.Equal({Color.Red.ToArgb(), Color.Black.ToArgb(), Color.Black.ToArgb()},
                     {Argb(image, 5, 5), Argb(image, 5, 11), Argb(image, 6, 6)})
    End Sub

    <Fact>
    Public Sub J7_CloneAndDispose()
        Dim image = NewImage(10, 8)
        image.SetPixel(New PointContour(1, 1), Red)
        image.MaskOffset = New PointContour(2, 3)
        ' One entry goes in the default layer and one in a layer named marks, so Clone must carry
        ' both layers.
        image.Overlays.Default.Item.Add(New Overlay.OverlayStructure(Red.Color) With {.obj = New PointContour(1, 1), .Type = Overlay.DrawType.Point})
        image.Overlays("marks").Item.Add(New Overlay.OverlayStructure(Red.Color))
        ' Clone copies the size, pixels, MaskOffset and overlay layers.
        Dim copy = image.Clone()
        Assert.Equal({10, 8}, {copy.Width, copy.Height})
        Assert.Equal(Color.Red.ToArgb(), Argb(copy, 1, 1))
        Assert.Equal({2.0F, 3.0F}, {copy.MaskOffset.X, copy.MaskOffset.Y})
        Assert.Equal(1, copy.Overlays.Default.Item.Count)
        Assert.Equal({"marks"}, copy.Overlays.OverlayList.Select(Function(o) o.Name))
        copy.SetPixel(New PointContour(1, 1), Blue)
        copy.MaskOffset.X = 7
        ' Edits to the copy's pixels and MaskOffset leave the original unchanged, so the two
        ' images share neither.
        Assert.Equal(Color.Red.ToArgb(), Argb(image, 1, 1))
        Assert.Equal(2.0F, image.MaskOffset.X)
        copy.Dispose()
        ' After Dispose, the copy's inner bitmap throws ArgumentException on Width, as a disposed
        ' System.Drawing image does.
        Assert.Throws(Of ArgumentException)(Function() copy._image.Width)
    End Sub
End Class
