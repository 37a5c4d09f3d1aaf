' Holds a bitmap-backed image that has a logical width and height. Callers can load it, size it,
' paint it and sample its pixels, and the image keeps its attached viewers informed. The backing
' System.Drawing bitmap starts at 2600 by 2000 and is replaced only when a new logical size is
' larger than it, so Width and Height can be smaller than the bitmap, and the pixel methods bound
' their work by the logical size. Pixel reads and writes go through a PointBitmap that is locked
' around the access; afterwards OnRefreshImage asks viewers to repaint, and loading or resizing
' also calls OnImageChange. ROI-based methods dispatch on the runtime type of roi.obj and walk
' each shape's outline in steps of about one pixel or one degree, while DrawImage composes a copy
' of the bitmap with every overlay.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.ComponentModel

Namespace Vision
''' <summary>
'''  The memory image format definition
''' </summary>
Public NotInheritable Class VisionImage
    ''' <summary>
    ''' The last image given to ReadFile or SetImage. SetSize clears the bitmap and redraws from
    ''' this image, so it has to stay usable for as long as resizing may happen. SetImage stores the
    ''' caller's bitmap here by reference.
    ''' </summary>
    Private SourceImage As System.Drawing.Image
    ''' <summary>
    ''' Backing bitmap. It can be larger than Width by Height, because the loaders allocate a new
    ''' one only when the logical size grows past it. The pixel methods bound their loops by Width
    ''' and Height, not by the bitmap's own size.
    ''' </summary>
    Friend _image As System.Drawing.Bitmap
    ''' <summary>
    ''' Drawing surface bound to _image. Every method that replaces _image disposes this Graphics
    ''' and creates a new one from the new bitmap, because a Graphics keeps drawing into the bitmap
    ''' it was made from.
    ''' </summary>
    Friend _Graphics As System.Drawing.Graphics
    ''' <summary>
    ''' The list of imageView attached to the image.
    ''' </summary>
    Friend ImageViewerList As New List(Of ImageViewer)

    ''' <summary>
    ''' The information of the image.
    ''' </summary>
    Friend InfoTypesT As InfoTypes = InfoTypes.None
    ''' <summary>
    ''' Shift applied to the mask in FillImage(value, mask). It starts as a new PointContour, and
    ''' Clone carries it over through PointContour.Clone.
    ''' </summary>
    Private _MaskOffset As New PointContour

#Region "Vision Editor Tool =>Clone"
    ''' <summary>
    ''' Returned by LineWidthInBytes. Within this class only Clone writes it, copying the value from
    ''' the source image.
    ''' </summary>
    Private LineWidthInBytesT As ULong
#End Region

    ''' <summary>
    ''' Separate lock objects for the Height and Width getters. Each getter locks only its own
    ''' object.
    ''' </summary>
    Private ReadOnly Height_Sl As New Object, Width_Sl As New Object
    ''' <summary>
    ''' The height of the image.
    ''' </summary>
    Private HeightT As Integer
    ''' <summary>
    ''' The width of the image.
    ''' </summary>
    Private WidthT As Integer

    ''' <summary>
    ''' Releases all the resouces used by the <see cref="VisionImage"/> object.
    ''' </summary>
    Public Sub Dispose()
        ' The Graphics is released before the bitmap it draws on. SourceImage is dropped but not
        ' disposed, since after SetImage it is the caller's bitmap. The instance can't be drawn to
        ' afterwards.
        _Graphics.Dispose()
        _image.Dispose()
        SourceImage = Nothing
    End Sub 'Dispose

    ''' <summary>
    ''' Initializes a new instance of the <see cref="VisionImage"/> class.
    ''' </summary>
    Public Sub New()
        ' Every instance starts with a 2600 by 2000 backing bitmap while WidthT and HeightT stay
        ' zero. IsEmpty is therefore true until SetSize, ReadFile, SetImage or ArrayToImage sets a
        ' size.
        _image = New System.Drawing.Bitmap(2600, 2000)
        _Graphics = Graphics.FromImage(_image)
        ' The Overlays field initializer has already run before this body, so the collection
        ' exists here and gets a back-reference to this image.
        Overlays.Image = Me
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="VisionImage"/> class.
    ''' </summary>
    ''' <param name="type">The type of the image to be created.
    ''' <list type="bullet">
    ''' <item>
    ''' <term>Rgb32</term>
    ''' <description>32 bits RGB color format</description>
    ''' </item>
    ''' <item>
    ''' <term>Grayscale8</term>
    ''' <description>8 bits Grayscale format</description>
    ''' </item>
    ''' </list>
    ''' </param>
    Public Sub New(ByVal type As ImageType)
        ' Builds the same state as the parameterless constructor: a 2600 by 2000 backing bitmap,
        ' its Graphics and the overlay back-reference.
        _image = New System.Drawing.Bitmap(2600, 2000)
        _Graphics = Graphics.FromImage(_image)
        Overlays.Image = Me
    End Sub


    ''' <summary>
    ''' Gets whether the image has no width or no height.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' Comparing an Integer with Nothing compares it with zero, so this is true when either
            ' logical dimension is 0, as after construction or after SetImage(Nothing). Negative
            ' sizes stored by SetSize do not count as empty.
            Return (Width = Nothing OrElse Height = Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Gets the information of the image.
    ''' </summary>
    ''' <value>
    ''' <list type="bullet">
    ''' <item>
    ''' <term>None</term>
    ''' <description>There is no image.</description>
    ''' </item>
    ''' <item>
    ''' <term>Alpha</term>
    ''' <description>Image format includes alpha channel.</description>
    ''' </item>
    ''' <item>
    ''' <term>Palette</term>
    ''' <description>Image format includes pixel palette.</description>
    ''' </item>
    ''' <item>
    ''' <term>Mono8</term>
    ''' <description>The unsigned 8 bits grayscale image format,the value of the pixel is between 0 and 255,0 means black color.</description>
    ''' </item>
    ''' </list>
    ''' </value>
    Public ReadOnly Property InfoTypes() As InfoTypes
        Get
            Return InfoTypesT
        End Get
    End Property
    ''' <summary>
    ''' mask offset value
    ''' </summary>
    Public Property MaskOffset() As PointContour
        Get
            Return _MaskOffset
        End Get
        Set(ByVal value As PointContour)
            _MaskOffset = value
        End Set
    End Property
#Region "Vision Editor=>Clone"
    ''' <summary>
    ''' Gets the size in bytes of a line of pixels.
    ''' </summary>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property LineWidthInBytes() As ULong
        Get
            Return LineWidthInBytesT
        End Get
    End Property


    ''' <summary>
    ''' Gets the address of the first pixel.
    ''' </summary>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property StartPtr() As IntPtr
        Get
            ' An empty image yields IntPtr.Zero instead of a handle.
            If IsEmpty Then Return IntPtr.Zero
            ' GetHbitmap creates a new GDI bitmap from _image on every read and returns its
            ' handle, not the address of _image's pixel memory. The caller owns that handle, and
            ' the Win32 DeleteObject function releases it.
            Return _image.GetHbitmap()
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Gets the size of the image. 
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            ' Read under Height_Sl. Width uses a different lock object, so the two dimensions are
            ' read as two separate steps.
            SyncLock Height_Sl
                Return HeightT
            End SyncLock
        End Get
    End Property 'SizeY
    ''' <summary>
    ''' Gets the size of the image. 
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get
            SyncLock Width_Sl
                Return WidthT
            End SyncLock
        End Get
    End Property 'SizeX
    ''' <summary>
    ''' Gets the overlays.
    ''' </summary>
    Public ReadOnly Property Overlays() As Overlays
        Get
            Return _Overlays
        End Get
    End Property
    ''' <summary>
    ''' Created with the instance. Both constructors point its Image at this object, and Clone hands
    ''' its contents to the clone through CopyTo.
    ''' </summary>
    Private ReadOnly _Overlays As New Overlays
    ''' <summary>
    ''' Tells each attached viewer that the image was replaced or resized, not just repainted.
    ''' ArrayToImage, SetSize, ReadFile and SetImage call it after OnRefreshImage, while pixel edits
    ''' call only OnRefreshImage.
    ''' </summary>
    Private Sub OnImageChange(ByVal sender As Object)
        For i As Integer = 0 To ImageViewerList.Count - 1
            ImageViewerList(i).OnImageChange(Me)
        Next
    End Sub

    ''' <summary>
    ''' Fill the color of all the pixels.
    ''' </summary>
    Public Sub FillImage(ByVal value As PixelValue)
        ' Paints the logical Width by Height area of the backing bitmap with one solid brush; any
        ' larger part of the bitmap keeps its pixels. With a logical size of 0 the rectangle is
        ' empty and nothing is painted, but viewers are still refreshed.
        If _image IsNot Nothing Then
            Dim _r As New Rectangle(0, 0, Width, Height)
            Using _BrushT As New SolidBrush(value.Color.Color)
                _Graphics.FillRectangle(_BrushT, _r)
            End Using
            If ImageViewerList.Count > 0 Then
                For i As Integer = 0 To ImageViewerList.Count - 1
                    If ImageViewerList(i) Is Nothing Then
                        ImageViewerList.RemoveAt(i)
                        i -= 1
                    Else
                        ImageViewerList(i).OnRefreshImage()
                    End If
                Next
            End If
            OnRefreshImage()
        End If
    End Sub

    ''' <summary>
    ''' Fill the color of all the pixels.
    ''' </summary>
    Public Sub FillImage(ByVal value As PixelValue, ByVal mask As VisionImage)
        ' Both images must exist. The mask is sampled through its own GetPixel(Double, Double),
        ' which locks and unlocks the mask's bitmap on every call, while this image's bitmap stays
        ' locked for the whole double loop.
        If _image IsNot Nothing AndAlso mask IsNot Nothing Then
            Dim _bitmap As New PointBitmap(_image)
            _bitmap.LockBits()
            For x As Integer = 0 To Width - 1
                For y As Integer = 0 To Height - 1
                    ' The mask is read at (x - MaskOffset.X, y - MaskOffset.Y). With offset (5, 3), image
                    ' pixel (5, 5) uses mask pixel (0, 2). Mask positions off the mask come back white from
                    ' GetPixel(Double, Double). White is not black, so those image pixels are
                    ' painted.
                    If mask.GetPixel(x - MaskOffset.X, y - MaskOffset.Y).Grayscale > 0 Then
                        ' An image pixel keeps its old value only when the mask pixel has
                        ' Grayscale at most zero and also equals BlackColor. Any other mask value
                        ' paints it.
                        _bitmap.SetPixel(x, y, value.Color)
                    ElseIf mask.GetPixel(x - MaskOffset.X, y - MaskOffset.Y).Color <> Rgb32Value.BlackColor Then
                        _bitmap.SetPixel(x, y, value.Color)
                    End If
                Next
            Next
            _bitmap.UnlockBits()
            If ImageViewerList.Count > 0 Then
                For i As Integer = 0 To ImageViewerList.Count - 1
                    If ImageViewerList(i) Is Nothing Then
                        ImageViewerList.RemoveAt(i)
                        i -= 1
                    Else
                        ImageViewerList(i).OnRefreshImage()
                    End If
                Next
            End If
            OnRefreshImage()
        End If
    End Sub 'FillImage


    ''' <summary>
    ''' Draws pixels in the specific ROI.
    ''' </summary>
    ''' <param name="roi">The ROI used for drawing pixels.
    ''' <list type="bullet">
    ''' <item>
    ''' <term><see cref="LineContour"/></term>
    ''' <description>Draws pixels in a line<list type="table">
    '''                                    <listheader>
    '''                                        <term>Properties Values</term>
    '''                                        <description>Description</description>
    '''                                    </listheader>
    '''                                    <item>
    '''                                        <term>Start</term>
    '''                                        <description>Gets or sets the start point of a line by (x,y) coordinates relative to image (0,0) Start position.</description>
    '''                                    </item>
    '''                                    <item>
    '''                                        <term>End</term>
    '''                                        <description>Gets or sets the end point of a line by (x,y) coordinates relative to image (0,0) Start position.</description>
    '''                                    </item>
    '''                                </list></description>
    ''' </item>
    ''' <item>
    ''' <term><see cref="RectangleContour"/></term>
    ''' <description>Draws pixels in a rectangle<list type="table">
    '''                                    <listheader>
    '''                                        <term>Properties Values</term>
    '''                                        <description>Description</description>
    '''                                    </listheader>
    '''                                    <item>
    '''                                        <term>Left</term>
    '''                                        <description>Gets or sets the X coordinate of a rectangle left corner by (x,y) coordinates relative to image (0,0) Start position.</description>
    '''                                    </item>
    '''                                    <item>
    '''                                        <term>Top</term>
    '''                                        <description>Gets or sets the Y coordinate of a rectangle top corner by (x,y) coordinates relative to image (0,0) Start position.</description>
    '''                                    </item>
    '''                                    <item>
    '''                                        <term>Width</term>
    '''                                        <description>Gets or sets the width of a rectangle.</description>
    '''                                    </item>
    '''                                    <item>
    '''                                        <term>Height</term>
    '''                                        <description>Gets or sets the height of a rectangle.</description>
    '''                                    </item>
    '''                                </list></description>
    ''' </item>
    ''' </list>
    ''' </param>
    ''' <param name="value">The value for set the pixels.</param>
    Public Sub SetPixel(ByVal roi As Roi, ByVal value As PixelValue)
        ' Dispatches on the runtime type of roi.obj. Only points, lines and rectangles are drawn;
        ' any other contour type leaves the image and the viewers untouched.
        Select Case True
            Case TypeOf roi.obj Is PointContour
                SetPixel(CType(roi.obj, PointContour), value)
            Case TypeOf roi.obj Is LineContour
                SetLinePixels(CType(roi.obj, LineContour), value)
            Case TypeOf roi.obj Is RectangleContour
                SetRectanglePixels(CType(roi.obj, RectangleContour), value)
        End Select
    End Sub

    ''' <summary>
    ''' Draws pixel on the position specified.
    ''' </summary>
    ''' <param name="point">The position to draw pixel.</param>
    ''' <param name="value">The value to set the pixel.</param>
    ''' <remarks></remarks>
    Public Sub SetPixel(ByVal point As PointContour, ByVal value As PixelValue)
        ' CInt rounds to the nearest integer, with halves going to the even neighbour, so X = 2.5
        ' lands on column 2 and X = 3.5 on column 4. The rounded position must fall inside the
        ' logical size, or nothing happens, not even a refresh.
        If _image IsNot Nothing AndAlso _
            CInt(point.X) >= 0 AndAlso CInt(point.X) < Width AndAlso _
            CInt(point.Y) >= 0 AndAlso CInt(point.Y) < Height Then

            ' The bitmap is locked and unlocked for this single pixel, so drawing many points this
            ' way costs one lock per point. The line and rectangle methods lock once per call.
            Dim bitmap As New PointBitmap(_image)
            bitmap.LockBits()
            bitmap.SetPixel(CInt(point.X), CInt(point.Y), value.Color)
            bitmap.UnlockBits()

            OnRefreshImage()
        End If
    End Sub

    ''' <summary>
    ''' Draws pixel in a rectangle.
    ''' </summary>
    ''' <param name="Rectangle">Gets or sets the rectangle to draw pixel. </param>
    ''' <param name="value">Gets or sets value which set to the pixels.</param>
    ''' <remarks></remarks>
    Public Sub SetRectanglePixels(ByVal Rectangle As RectangleContour, ByVal value As PixelValue)
        If _image IsNot Nothing Then
            Dim _bitmap As New PointBitmap(_image)
            _bitmap.LockBits()

            ' Int floors both edges and the end is exclusive. Left 1.7 with Width 3.6 gives
            ' Int(1.7) = 1 to Int(5.3) - 1 = 4, so columns 1 to 4 are painted. The loop variables
            ' are Single, which holds whole numbers of this size exactly.
            For x As Single = Int(Rectangle.Left) To Int(Rectangle.Left + Rectangle.Width) - 1
                For y As Single = Int(Rectangle.Top) To Int(Rectangle.Top + Rectangle.Height) - 1
                    ' Cells outside the logical size are skipped one by one, so a rectangle that
                    ' lies partly off the image is clipped rather than rejected.
                    If x >= 0 AndAlso x < Width AndAlso y >= 0 AndAlso y < Height Then
                        _bitmap.SetPixel(CInt(x), CInt(y), value.Color)
                    End If
                Next
            Next
            _bitmap.UnlockBits()
            ' Viewers are refreshed even when no cell fell inside the image.
            OnRefreshImage()
        End If
    End Sub


    ''' <summary>
    ''' Draws pixels in the line and set the same value.
    ''' </summary>
    Public Sub SetLinePixels(ByVal line As LineContour, ByVal value As PixelValue)
        If _image IsNot Nothing Then
            ' The sample count is the line length rounded down, and samples run from i = 0 to
            ' _Count - 1, so the end point itself is never drawn. From (0,0) to (3,4) the length
            ' is 5 and the step is (0.6, 0.8), and CInt gives (0,0), (1,1), (1,2), (2,2), (2,3).
            Dim _Count As Integer = CInt(Int(GetDistance(line.Start, line.End)))
            ' For a line shorter than one pixel _Count is 0. Single division by zero gives
            ' infinity or NaN instead of throwing, and the test below skips the drawing.
            Dim _SetPosD_X As Single = (line.End.X - line.Start.X) / _Count
            Dim _SetPosD_Y As Single = (line.End.Y - line.Start.Y) / _Count

            If _Count > 0 Then
                Dim _bitmap As New PointBitmap(_image)
                _bitmap.LockBits()

                For i As Integer = 0 To _Count - 1
                    Dim _SetPosX As Integer = CInt(line.Start.X + _SetPosD_X * i)
                    Dim _SetPosY As Integer = CInt(line.Start.Y + _SetPosD_Y * i)

                    ' Each sample is clipped on its own, so a line that leaves the image keeps the
                    ' part that lies inside it.
                    If _SetPosX >= 0 AndAlso _SetPosX < Width AndAlso _SetPosY >= 0 AndAlso _SetPosY < Height Then _
                        _bitmap.SetPixel(_SetPosX, _SetPosY, value.Color)
                Next
                _bitmap.UnlockBits()
            End If

            OnRefreshImage()
        End If
    End Sub 'SetPixelLine

    ''' <summary>
    ''' Draws pixels in the line and set different value in the line.
    ''' </summary>
    Public Sub SetLinePixels(ByVal line As LineContour, ByVal pixels As PixelValue1D)
        If pixels IsNot Nothing AndAlso _image IsNot Nothing Then
            ' Here the sample count is the number of supplied values, not the line length, so the
            ' values are stretched or squeezed along the line. With 4 values from (0,0) to (8,0)
            ' the step is 2, the values land at x = 0, 2, 4 and 6, and the end point is not
            ' reached.
            Dim _Count As Integer = pixels.Color.Length
            Dim _SetPosD_X As Single = (line.End.X - line.Start.X) / _Count
            Dim _SetPosD_Y As Single = (line.End.Y - line.Start.Y) / _Count

            ' An empty array makes the divisions above divide by zero, which on Single yields
            ' infinity or NaN without throwing. This test then skips the drawing, though viewers
            ' are still refreshed.
            If pixels.Color.Length > 0 Then
                Dim _bitmap As New PointBitmap(_image)
                _bitmap.LockBits()

                For i As Integer = 0 To pixels.Color.Length - 1
                    Dim _SetPosX As Integer = CInt(line.Start.X + _SetPosD_X * i)
                    Dim _SetPosY As Integer = CInt(line.Start.Y + _SetPosD_Y * i)

                    If _SetPosX >= 0 AndAlso _SetPosX < Width AndAlso _SetPosY >= 0 AndAlso _SetPosY < Height Then
                        _bitmap.SetPixel(_SetPosX, _SetPosY, pixels.Color(i))
                    End If
                Next
                _bitmap.UnlockBits()
            End If

            OnRefreshImage()
        End If
    End Sub 'SetPixelLine


    ''' <summary>
    ''' Draws pixels in the line and set different value in the line.
    ''' </summary>
    ''' <param name="line">The line to draw pixel.</param>
    ''' <param name="pixels">The pixels value to draw pixels in number of the pixels.</param>
    Public Sub SetLinePixels(ByVal line As Roi, ByVal pixels As PixelValue1D)
        ' Only a LineContour ROI is drawn; other shapes are ignored without notice.
        If TypeOf line.obj Is LineContour Then
            SetLinePixels(CType(line.obj, LineContour), pixels)
        End If
    End Sub

    ''' <summary>
    ''' sets two-dimensional pixel value array to an image
    ''' </summary>
    Public Sub ArrayToImage(ByVal array As PixelValue2D)
        ' Nothing or a zero-length array leaves the image as it is and sends no notification.
        If array IsNot Nothing AndAlso array.Color.Length > 0 Then
            Dim _ArrayValue(,) As Rgb32Value = array.Color
            ' The array is indexed (row, column), so dimension 0 is the height and dimension 1 the
            ' width. A 2 by 3 array gives Height 2 and Width 3, and element (1, 2) becomes pixel x
            ' = 2, y = 1.
            WidthT = _ArrayValue.GetLength(1)
            HeightT = _ArrayValue.GetLength(0)

            ' The backing bitmap is replaced only when the new size exceeds it in either
            ' direction, and the replacement is exactly the new size. A smaller size keeps the
            ' larger bitmap, which is why the pixel methods bound themselves by Width and Height.
            If _image.Width < WidthT OrElse _image.Height < HeightT Then

                If _image IsNot Nothing Then
                    _image.Dispose()
                End If
                If _Graphics IsNot Nothing Then
                    _Graphics.Dispose()
                End If
                _image = New System.Drawing.Bitmap(Width, Height)
                _Graphics = Graphics.FromImage(_image)
            End If

            ' Clearing the whole bitmap removes anything a previous, larger image left outside the
            ' new logical area.
            _Graphics.Clear(Color.Transparent)

            Dim _BitmapT As New PointBitmap(_image)
            _BitmapT.LockBits()
            For y As Integer = 0 To Height - 1
                For x As Integer = 0 To Width - 1
                    _BitmapT.SetPixel(x, y, _ArrayValue(y, x))
                Next
            Next
            _BitmapT.UnlockBits()
            OnRefreshImage()
            ' The size can change here, so viewers get OnImageChange as well as the repaint.
            OnImageChange(Me)
        End If
    End Sub

    ''' <summary>
    ''' sets the size of the bitmap
    ''' </summary>
    Public Sub SetSize(ByVal width As Integer, ByVal height As Integer)
        ' The logical size is stored before any check, so zero or negative arguments still become
        ' Width and Height.
        WidthT = width
        HeightT = height

        If width > 0 AndAlso height > 0 Then

            ' Grows the backing bitmap only when needed. Starting from 2600 by 2000, SetSize(3000,
            ' 1000) allocates a 3000 by 1000 bitmap; a later SetSize(800, 600) keeps that bitmap
            ' and uses its top-left 800 by 600.
            If _image.Width < WidthT OrElse _image.Height < HeightT Then

                If _image IsNot Nothing Then
                    _image.Dispose()
                End If
                If _Graphics IsNot Nothing Then
                    _Graphics.Dispose()
                End If
                _image = New Bitmap(width, height)
                _Graphics = Graphics.FromImage(_image)
            End If

            _Graphics.Clear(Color.Transparent)

            ' The same rectangle is used as source and destination, so SourceImage is cropped at
            ' its top-left corner, not scaled. Growing past the source leaves the extra area
            ' transparent.
            If SourceImage IsNot Nothing Then _
                _Graphics.DrawImage(SourceImage, New Rectangle(0, 0, width, height), New Rectangle(0, 0, width, height), GraphicsUnit.Pixel)
        Else
            ' A non-positive size also forgets the source image, so growing again afterwards gives
            ' a transparent image rather than the old picture.
            SourceImage = Nothing
            _Graphics.Clear(Color.Transparent)
        End If
        OnRefreshImage()
        OnImageChange(Me)
    End Sub


    ''' <summary>
    ''' Reads a image file to the memory image object.
    ''' </summary>
    ''' <param name="fileName">The file name to be read.To do a read of image file if image type is BMP,GIF,JPEG,PNG,TIFF format.</param>
    Public Sub ReadFile(ByVal fileName As String)
        ' SourceImage is kept so that SetSize can redraw from it later. It is a copy, because
        ' Image.FromFile keeps the file open for as long as that image exists.
        Using fileImage As System.Drawing.Image = System.Drawing.Image.FromFile(fileName)
            SourceImage = New Bitmap(fileImage)
        End Using
        ' The logical size becomes the file's pixel size, replacing any earlier SetSize.
        WidthT = SourceImage.Width
        HeightT = SourceImage.Height

        If _image.Width < WidthT OrElse _image.Height < HeightT Then

            If _image IsNot Nothing Then
                _image.Dispose()
            End If
            If _Graphics IsNot Nothing Then
                _Graphics.Dispose()
            End If
            ' When the file is larger than the current bitmap, the new bitmap matches the file
            ' exactly; Width and Height already hold the file's size at this point.
            _image = New Bitmap(Width, Height)
            _Graphics = Graphics.FromImage(_image)
        End If

        _Graphics.Clear(Color.Transparent)
        ' The explicit width and height equal the source size, so the pixels map one to one
        ' whatever resolution the file records.
        _Graphics.DrawImage(SourceImage, 0, 0, SourceImage.Width, SourceImage.Height)

        OnRefreshImage()
        OnImageChange(Me)
    End Sub



    ''' <summary>
    ''' Sets a image directly to the memory image object.
    ''' </summary>
    ''' <param name="image">The orginal value of the memory image. </param>
    Public Function SetImage(ByVal image As System.Drawing.Bitmap) As Boolean
        ' The caller's bitmap is stored by reference, so a later SetSize redraws from whatever
        ' that bitmap holds at that time. The caller has to keep it undisposed for as long as this
        ' image may be resized.
        SourceImage = image
        If image IsNot Nothing Then
            WidthT = SourceImage.Width
            HeightT = SourceImage.Height
            If _image.Width < Width OrElse _image.Height < Height Then

                If _image IsNot Nothing Then
                    _image.Dispose()
                End If
                If _Graphics IsNot Nothing Then
                    _Graphics.Dispose()
                End If
                _image = New System.Drawing.Bitmap(Width, Height)
                _Graphics = Graphics.FromImage(_image)
            End If

            _Graphics.Clear(Color.Transparent)
            ' Width and Height equal the source size here, so the bitmap is drawn one to one.
            _Graphics.DrawImage(SourceImage, 0, 0, Width, Height)


            OnRefreshImage()
            OnImageChange(Me)
            Return True
        Else
            ' Nothing resets the logical size to zero, which makes IsEmpty true. The backing
            ' bitmap keeps its old pixels, and viewers are still notified before False is
            ' returned.
            WidthT = Nothing
            HeightT = Nothing

            OnRefreshImage()
            OnImageChange(Me)
            Return False
        End If
    End Function

    ''' <summary>
    ''' gets two-dimensional pixel value array from an image
    ''' </summary>
    Public Function ImageToArray() As PixelValue2D
        'getvalue
        If _image IsNot Nothing Then
            ' Covers the whole logical area, not the whole backing bitmap.
            Dim _Rectangle As New RectangleContour(0, 0, Width, Height)
            Return Me.ImageToArray(_Rectangle)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' gets two-dimensional pixel value array from an image specific rectangle
    ''' </summary>
    Public Function ImageToArray(ByVal rectangle As Roi) As PixelValue2D
        ' Any ROI whose obj is not a RectangleContour gives Nothing.
        If TypeOf rectangle.obj Is RectangleContour Then
            Return Me.ImageToArray(CType(rectangle.obj, RectangleContour))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' gets two-dimensional pixel value array from an image specific rectangle
    ''' </summary>
    Public Function ImageToArray(ByVal rectangle As RectangleContour) As PixelValue2D
        If _image IsNot Nothing Then
            ' The array is sized (height, width) after both dimensions are floored, so a rectangle
            ' 2.9 high gives 2 rows. Fractional Left and Top are kept, and GetPixel rounds each
            ' position.
            Dim _PixelValue(CInt(Int(rectangle.Height) - 1), CInt(Int(rectangle.Width) - 1)) As Rgb32Value

            For y As Single = 0 To Int(rectangle.Height) - 1
                For x As Single = 0 To Int(rectangle.Width) - 1
                    ' Reads go through GetPixel(Double, Double), so positions outside the logical
                    ' image come back as WhiteColor, and the bitmap is locked and unlocked once
                    ' for every element.
                    Dim _Value As PixelValue = GetPixel(rectangle.Left + x, rectangle.Top + y)

                    _PixelValue(CInt(y), CInt(x)) = _Value.Color
                Next
            Next
            Return New PixelValue2D(_PixelValue)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' gets pixels values in the line
    ''' </summary>
    Public Function GetLinePixels(ByVal line As LineContour) As PixelValue1D
        If _image IsNot Nothing Then
            ' Sampling matches SetLinePixels: the length is floored to get the sample count, and
            ' the samples start at Start and stop one step short of End. A line shorter than one
            ' pixel gives a zero-length array, because _Count - 1 is -1.
            Dim _Count As Integer = CInt(Int(GetDistance(line.Start, line.End)))
            Dim _PosD_X As Single = (line.End.X - line.Start.X) / _Count
            Dim _PosD_Y As Single = (line.End.Y - line.Start.Y) / _Count
            Dim _List_PixelValue(_Count - 1) As Rgb32Value
            For i As Integer = 0 To _List_PixelValue.Length - 1
                Dim _Value As PixelValue
                ' The bounds test here uses the same rounding as GetPixel. Off-image samples
                ' become WhiteColor instead of the viewer background or black that
                ' GetPixel(PointContour) would return.
                If CInt(line.Start.X + _PosD_X * i) >= 0 AndAlso _
                    CInt(line.Start.X + _PosD_X * i) < Width AndAlso _
                    CInt(line.Start.Y + _PosD_Y * i) >= 0 AndAlso _
                     CInt(line.Start.Y + _PosD_Y * i) < Height Then
                    _Value = GetPixel(New PointContour(line.Start.X + _PosD_X * i, line.Start.Y + _PosD_Y * i, PointContour.PointSymbolType.Cross))
                Else
                    _Value = New PixelValue(Rgb32Value.WhiteColor)
                End If
                _List_PixelValue(i) = _Value.Color
            Next
            Return New PixelValue1D(_List_PixelValue)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' gets pixels values in the line
    ''' </summary>
    Public Function GetPixels(ByVal roi As Roi) As PixelValue1D
        ' Nothing is returned when there is no bitmap, or when roi.obj is none of the handled
        ' types.
        Dim _PixelValue1D As PixelValue1D = Nothing

        If _image IsNot Nothing Then
            Select Case True
                Case TypeOf roi.obj Is PointContour
                    Dim point As PointContour = CType(roi.obj, PointContour)
                    ' A point ROI yields a one-element array holding whatever
                    ' GetPixel(PointContour) returns, including its off-image fallback color.
                    Dim _List_PixelValue As New List(Of Rgb32Value) From {New Rgb32Value(GetPixel(point))}
                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D
                Case TypeOf roi.obj Is LineContour
                    Dim line As LineContour = CType(roi.obj, LineContour)
                    ' Works like GetLinePixels, but off-image samples are left to
                    ' GetPixel(PointContour). They therefore take the first viewer's BackColor or
                    ' black rather than white.
                    Dim _Count As Integer = CInt(Int(GetDistance(line.Start, line.End)))
                    Dim _PosD_X As Single = (line.End.X - line.Start.X) / _Count
                    Dim _PosD_Y As Single = (line.End.Y - line.Start.Y) / _Count
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    For i As Integer = 0 To _Count - 1
                        Dim _Value As PixelValue = GetPixel(New PointContour(line.Start.X + _PosD_X * i, line.Start.Y + _PosD_Y * i, PointContour.PointSymbolType.Cross))
                        _List_PixelValue.Add(_Value.Color)
                    Next
                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D
                Case TypeOf roi.obj Is PolylineContour
                    Dim polyline As PolylineContour = CType(roi.obj, PolylineContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    ' Each segment is sampled from its first vertex up to one step before the next
                    ' vertex, so inner vertices appear once and the last vertex is not sampled. A
                    ' polyline with no points matches no case, and Nothing is returned.
                    Select Case polyline.Points.Count
                        Case 1
                            _List_PixelValue.Add(GetPixel(polyline.Points(0)).Color)
                            _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                        Case Is > 1
                            For i As Integer = 1 To polyline.Points.Count - 1
                                Dim _Count As Integer = CInt(Int(GetDistance(polyline.Points.Item(i - 1), polyline.Points.Item(i))))
                                Dim _PosD_X As Single = (polyline.Points.Item(i).X - polyline.Points.Item(i - 1).X) / _Count
                                Dim _PosD_Y As Single = (polyline.Points.Item(i).Y - polyline.Points.Item(i - 1).Y) / _Count

                                For j As Integer = 0 To _Count - 1
                                    Dim _Value As PixelValue = GetPixel(New PointContour(polyline.Points.Item(i - 1).X + _PosD_X * j, polyline.Points.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                                    _List_PixelValue.Add(_Value.Color)
                                Next
                            Next
                            _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    End Select

                    Return _PixelValue1D

                Case TypeOf roi.obj Is PolygonContour
                    ' The closing point is appended to the object returned by Clone rather than to
                    ' roi.obj itself, so the walk can return to the first vertex.
                    Dim polygon As PolygonContour = CType(roi.obj.Clone, PolygonContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    polygon.Points.Add(polygon.Points.Item(0))
                    Select Case polygon.Points.Count
                        Case 1
                            _List_PixelValue.Add(GetPixel(polygon.Points(0)).Color)
                            _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                        Case Is > 1
                            For i As Integer = 1 To polygon.Points.Count - 1
                                Dim _Count As Integer = CInt(Int(GetDistance(polygon.Points.Item(i - 1), polygon.Points.Item(i))))
                                Dim _PosD_X As Single = (polygon.Points.Item(i).X - polygon.Points.Item(i - 1).X) / _Count
                                Dim _PosD_Y As Single = (polygon.Points.Item(i).Y - polygon.Points.Item(i - 1).Y) / _Count

                                For j As Integer = 0 To _Count - 1
                                    Dim _Value As PixelValue = GetPixel(New PointContour(polygon.Points.Item(i - 1).X + _PosD_X * j, polygon.Points.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                                    _List_PixelValue.Add(_Value.Color)
                                Next
                            Next
                            _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    End Select

                    Return _PixelValue1D

                Case TypeOf roi.obj Is RectangleContour
                    Dim rect As RectangleContour = CType(roi.obj, RectangleContour)
                    Dim _List_RectanglePoint As New List(Of PointContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    ' Corners go Left-Top, Right-Top, Right-Bottom, Left-Bottom and back to
                    ' Left-Top, and the four edges are walked in that order. A 10 by 5 rectangle
                    ' gives 10 + 5 + 10 + 5 = 30 samples.
                    _List_RectanglePoint.Add(New PointContour(rect.Left, rect.Top, PointContour.PointSymbolType.Cross))
                    _List_RectanglePoint.Add(New PointContour(rect.Left + rect.Width, rect.Top, PointContour.PointSymbolType.Cross))
                    _List_RectanglePoint.Add(New PointContour(rect.Left + rect.Width, rect.Top + rect.Height, PointContour.PointSymbolType.Cross))
                    _List_RectanglePoint.Add(New PointContour(rect.Left, rect.Top + rect.Height, PointContour.PointSymbolType.Cross))
                    _List_RectanglePoint.Add(New PointContour(rect.Left, rect.Top, PointContour.PointSymbolType.Cross))
                    For i As Integer = 1 To _List_RectanglePoint.Count - 1
                        Dim _Count As Integer = CInt(Int(GetDistance(_List_RectanglePoint.Item(i - 1), _List_RectanglePoint.Item(i))))
                        Dim _PosD_X As Single = (_List_RectanglePoint.Item(i).X - _List_RectanglePoint.Item(i - 1).X) / _Count
                        Dim _PosD_Y As Single = (_List_RectanglePoint.Item(i).Y - _List_RectanglePoint.Item(i - 1).Y) / _Count

                        For j As Integer = 0 To _Count - 1
                            Dim _Value As PixelValue = GetPixel(New PointContour(_List_RectanglePoint.Item(i - 1).X + _PosD_X * j, _List_RectanglePoint.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                            _List_PixelValue.Add(_Value.Color)
                        Next
                    Next

                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D
                Case TypeOf roi.obj Is RotatedRectangleContour
                    Dim rect As RotatedRectangleContour = CType(roi.obj, RotatedRectangleContour)
                    Dim _List_RectanglePoint As New List(Of PointContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    ' The same corner walk as the rectangle case, but the corners come from the
                    ' contour's indexer, so the edges follow the rotation.
                    _List_RectanglePoint.Add(rect(RotatedRectangleContour.PosType.LeftUp))
                    _List_RectanglePoint.Add(rect(RotatedRectangleContour.PosType.RightUp))
                    _List_RectanglePoint.Add(rect(RotatedRectangleContour.PosType.RightDown))
                    _List_RectanglePoint.Add(rect(RotatedRectangleContour.PosType.LeftDown))
                    _List_RectanglePoint.Add(rect(RotatedRectangleContour.PosType.LeftUp))
                    For i As Integer = 1 To _List_RectanglePoint.Count - 1
                        Dim _Count As Integer = CInt(Int(GetDistance(_List_RectanglePoint.Item(i - 1), _List_RectanglePoint.Item(i))))
                        Dim _PosD_X As Single = (_List_RectanglePoint.Item(i).X - _List_RectanglePoint.Item(i - 1).X) / _Count
                        Dim _PosD_Y As Single = (_List_RectanglePoint.Item(i).Y - _List_RectanglePoint.Item(i - 1).Y) / _Count

                        For j As Integer = 0 To _Count - 1
                            Dim _Value As PixelValue = GetPixel(New PointContour(_List_RectanglePoint.Item(i - 1).X + _PosD_X * j, _List_RectanglePoint.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                            _List_PixelValue.Add(_Value.Color)
                        Next
                    Next

                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D


                Case TypeOf roi.obj Is ArcContour
                    Dim arc As ArcContour = CType(roi.obj, ArcContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    ' Angles are in degrees, and dividing by 180 / PI turns them into radians. A
                    ' sweep of more than one degree is sampled once per degree, starting from the
                    ' lower angle. StartAngle 30 with SweepAngle 90 gives angles 30 to 119, which
                    ' is 90 samples; SweepAngle -90 gives -60 to 29, also ascending.
                    If Math.Abs(arc.SweepAngle) > 1 Then
                        If arc.SweepAngle >= 0 Then
                            For i As Single = arc.StartAngle To arc.StartAngle + arc.SweepAngle - 1
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(arc.Center.X + arc.Radius * Math.Cos(i / (180 / Math.PI))), CSng(arc.Center.Y + arc.Radius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                            Next
                        Else
                            For i As Single = arc.StartAngle + arc.SweepAngle To arc.StartAngle - 1
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(arc.Center.X + arc.Radius * Math.Cos(i / (180 / Math.PI))), CSng(arc.Center.Y + arc.Radius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                            Next
                        End If
                    Else
                        ' A sweep of one degree or less yields a single sample at StartAngle.
                        _List_PixelValue.Add(GetPixel(New PointContour(CSng(arc.Center.X + arc.Radius * Math.Cos(arc.StartAngle / (180 / Math.PI))), CSng(arc.Center.Y + arc.Radius * Math.Sin(arc.StartAngle / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                    End If

                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D
                Case TypeOf roi.obj Is Arc1Contour
                    Dim arc As Arc1Contour = CType(roi.obj, Arc1Contour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)

                    ' For this type MidPoint is the centre, and R1 and R2 are its distances to
                    ' StartPoint and EndPoint. The radius is interpolated between them as the
                    ' angle moves, so unequal distances trace a spiral segment.
                    If arc.Type = Arc1Contour.ArcType.Center Then
                        Dim R1 As Double = GetDistance(arc.StartPoint, arc.MidPoint)
                        Dim R2 As Double = GetDistance(arc.EndPoint, arc.MidPoint)
                        Dim A1 As Double = Overlay.Angle(arc.MidPoint, arc.StartPoint) * (180 / Math.PI)
                        Dim A2 As Double = Overlay.Angle(arc.MidPoint, arc.EndPoint) * (180 / Math.PI)
                        Dim RA As Double
                        Dim StepA As Double
                        If arc.ArcDir = Overlay.Direction.CCW Then
                            ' RA is the counter-clockwise angle from A1 to A2, brought into the
                            ' range 0 to 360. A1 = 350 and A2 = 80 give 80 - 350 + 360 = 90
                            ' degrees.
                            If A2 >= A1 Then
                                RA = A2 - A1
                            Else
                                RA = A2 - A1 + 360
                            End If

                            Dim dR As Double = (R2 - R1) / Int(RA)
                            ' StepA is the angle step. RA is split into Int(RA) equal steps, each
                            ' slightly over one degree, so stepping ends on A1 + RA exactly. For
                            ' RA = 90.5 the step is 90.5 / 90, about 1.0056 degrees. dR spreads R2
                            ' - R1 over the same 90 steps, so the radius moves from R1 at the
                            ' start point to R2 at the end point.
                            StepA = RA / Int(RA)


                            ' arc.Circle adds whole turns beyond the end angle, and once i reaches
                            ' A1 + RA those extra turns use the fixed radius R2. Points with a NaN
                            ' coordinate are skipped. When RA is under one degree, Int(RA) is 0,
                            ' and the divisions for StepA and dR give infinity or NaN rather than
                            ' throwing.
                            For i As Double = A1 To A1 + RA + arc.Circle * 360 Step StepA
                                Dim polypoint As New PointContour
                                If i >= A1 + RA Then
                                    polypoint.X = CSng(arc.MidPoint.X + R2 * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arc.MidPoint.Y + R2 * Math.Sin(i / (180 / Math.PI)))
                                Else
                                    polypoint.X = CSng(arc.MidPoint.X + (R1 + dR * ((i - A1) / StepA)) * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arc.MidPoint.Y + (R1 + dR * ((i - A1) / StepA)) * Math.Sin(i / (180 / Math.PI)))
                                End If
                                If Not (Single.IsNaN(polypoint.X) OrElse Single.IsNaN(polypoint.Y)) Then _List_PixelValue.Add(GetPixel(polypoint).Color)
                            Next

                        Else
                            ' Clockwise mirror of the branch above. RA is measured from A1 down to
                            ' A2, so A1 = 80 and A2 = 350 give 80 - 350 + 360 = 90, and StepA is
                            ' negative so that i counts downward.
                            If A2 >= A1 Then
                                RA = A1 - A2 + 360
                            Else
                                RA = A1 - A2
                            End If

                            Dim dR As Double = (R2 - R1) / Int(RA)
                            StepA = -RA / Int(RA)

                            For i As Double = A1 To A1 - RA - arc.Circle * 360 Step StepA
                                Dim polypoint As New PointContour
                                If i <= A1 - RA Then
                                    polypoint.X = CSng(arc.MidPoint.X + R2 * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arc.MidPoint.Y + R2 * Math.Sin(i / (180 / Math.PI)))
                                Else
                                    ' Math.Abs turns the negative step ratio into the number of
                                    ' steps taken, so the radius still moves from R1 toward R2.
                                    polypoint.X = CSng(arc.MidPoint.X + (R1 + dR * Math.Abs((i - A1) / StepA)) * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arc.MidPoint.Y + (R1 + dR * Math.Abs((i - A1) / StepA)) * Math.Sin(i / (180 / Math.PI)))
                                End If
                                If Not (Single.IsNaN(polypoint.X) OrElse Single.IsNaN(polypoint.Y)) Then _List_PixelValue.Add(GetPixel(polypoint).Color)
                            Next
                        End If

                    Else

                        Dim arcinfo As New Overlay.ArcPass

                        ' For the three-point type, Overlay.GetCenter fills arcinfo with the
                        ' centre, radius, angle span and direction. When it returns False, nothing
                        ' is sampled and an empty array is returned.
                        If Overlay.GetCenter(arc.StartPoint, arc.MidPoint, arc.EndPoint, arcinfo) Then


                            Dim A1 As Double = Overlay.Angle(arcinfo.Center, arc.StartPoint) * (180 / Math.PI)

                            Dim RA As Double = arcinfo.CenterAngle
                            Dim StepA As Double

                            If arcinfo.Arc_Dir = Overlay.Direction.CCW Then
                                ' The radius is fixed here, and RA is split into Int(RA) equal
                                ' steps, as in the centre-based branch.
                                StepA = RA / Int(RA)

                                For i As Double = A1 To A1 + RA + arc.Circle * 360 Step StepA
                                    Dim polypoint As New PointContour
                                    polypoint.X = CSng(arcinfo.Center.X + arcinfo.R * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arcinfo.Center.Y + arcinfo.R * Math.Sin(i / (180 / Math.PI)))
                                    If Not (Single.IsNaN(polypoint.X) OrElse Single.IsNaN(polypoint.Y)) Then _List_PixelValue.Add(GetPixel(polypoint).Color)
                                Next
                            Else
                                StepA = -RA / Int(RA)

                                For i As Double = A1 To A1 - RA - arc.Circle * 360 Step StepA
                                    Dim polypoint As New PointContour
                                    polypoint.X = CSng(arcinfo.Center.X + arcinfo.R * Math.Cos(i / (180 / Math.PI)))
                                    polypoint.Y = CSng(arcinfo.Center.Y + arcinfo.R * Math.Sin(i / (180 / Math.PI)))
                                    If Not (Single.IsNaN(polypoint.X) OrElse Single.IsNaN(polypoint.Y)) Then _List_PixelValue.Add(GetPixel(polypoint).Color)
                                Next
                            End If
                        End If
                    End If

                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D


                Case TypeOf roi.obj Is OvalContour
                    Dim oval As OvalContour = CType(roi.obj, OvalContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    Dim _PointContourT As PointContour
                    ' Takes 360 samples, one for each integer passed to Overlay.GetArcPoint, so
                    ' the count doesn't depend on the oval's size.
                    For i As Integer = 0 To 359
                        _PointContourT = Overlay.GetArcPoint(oval.Rectangle, i)
                        _List_PixelValue.Add(GetPixel(_PointContourT).Color)
                    Next
                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D

                Case TypeOf roi.obj Is AnnulusContour
                    Dim an As AnnulusContour = CType(roi.obj, AnnulusContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    Select Case True
                        ' Each angle adds two values, inner radius first and then outer, so the
                        ' result interleaves the two circles. Both ends are included: StartAngle 0
                        ' and EndAngle 90 give 91 angles and 182 values.
                        Case an.EndAngle > an.StartAngle
                            For i As Single = an.StartAngle To an.EndAngle
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.InnerRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.InnerRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.OuterRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.OuterRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                            Next
                        Case an.EndAngle < an.StartAngle
                            ' The end expression reduces to EndAngle + 360, so the walk wraps
                            ' forward. StartAngle 300 and EndAngle 30 go from 300 to 390, which
                            ' again is 91 angles.
                            For i As Single = an.StartAngle To an.StartAngle + an.EndAngle - an.StartAngle + 360
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.InnerRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.InnerRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.OuterRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.OuterRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                            Next

                        Case Else
                            ' Equal angles are read as a full circle: 360 angles, 720 values.
                            For i As Single = an.StartAngle To an.StartAngle + 359
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.InnerRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.InnerRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                                _List_PixelValue.Add(GetPixel(New PointContour(CSng(an.Center.X + an.OuterRadius * Math.Cos(i / (180 / Math.PI))), CSng(an.Center.Y + an.OuterRadius * Math.Sin(i / (180 / Math.PI))), PointContour.PointSymbolType.Cross)).Color)
                            Next

                    End Select

                    _PixelValue1D = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _PixelValue1D


                Case TypeOf roi.obj Is FreehandRegionContour
                    Dim freehand As FreehandRegionContour = CType(roi.obj, FreehandRegionContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    Dim _Vector_PixelValue As PixelValue1D
                    ' Consecutive points are joined, but the last point is not joined back to the
                    ' first, so the edge that would close the region is not sampled.
                    For i As Integer = 1 To freehand.Points.Count - 1
                        Dim _Count As Integer = CInt(Int(GetDistance(freehand.Points.Item(i - 1), freehand.Points.Item(i))))
                        Dim _PosD_X As Single = (freehand.Points.Item(i).X - freehand.Points.Item(i - 1).X) / _Count
                        Dim _PosD_Y As Single = (freehand.Points.Item(i).Y - freehand.Points.Item(i - 1).Y) / _Count

                        For j As Integer = 0 To _Count - 1
                            Dim _Value As PixelValue = GetPixel(New PointContour(freehand.Points.Item(i - 1).X + _PosD_X * j, freehand.Points.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                            _List_PixelValue.Add(_Value.Color)
                        Next
                    Next
                    _Vector_PixelValue = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _Vector_PixelValue

                Case TypeOf roi.obj Is FreehandLineContour, TypeOf roi.obj Is CurveContour
                    ' Both types are read through their shared OpenClosedContour base and walked
                    ' in the same way as the freehand region.
                    Dim freehand As OpenClosedContour = CType(roi.obj, OpenClosedContour)
                    Dim _List_PixelValue As New List(Of Rgb32Value)
                    Dim _Vector_PixelValue As PixelValue1D
                    For i As Integer = 1 To freehand.Points.Count - 1
                        Dim _Count As Integer = CInt(Int(GetDistance(freehand.Points.Item(i - 1), freehand.Points.Item(i))))
                        Dim _PosD_X As Single = (freehand.Points.Item(i).X - freehand.Points.Item(i - 1).X) / _Count
                        Dim _PosD_Y As Single = (freehand.Points.Item(i).Y - freehand.Points.Item(i - 1).Y) / _Count

                        For j As Integer = 0 To _Count - 1
                            Dim _Value As PixelValue = GetPixel(New PointContour(freehand.Points.Item(i - 1).X + _PosD_X * j, freehand.Points.Item(i - 1).Y + _PosD_Y * j, PointContour.PointSymbolType.Cross))
                            _List_PixelValue.Add(_Value.Color)
                        Next
                    Next
                    _Vector_PixelValue = New PixelValue1D(_List_PixelValue.ToArray)
                    Return _Vector_PixelValue
            End Select


            Return _PixelValue1D
        End If
        Return _PixelValue1D
    End Function


    ''' <summary>
    ''' gets pixel values of assigned position
    ''' </summary>
    Public Function GetPixel(ByVal point As PointContour) As PixelValue
        If _image IsNot Nothing Then
            Dim _Value As Rgb32Value
            ' Out-of-range positions don't throw. They return the BackColor of the first attached
            ' viewer, or BlackColor when no viewer is attached. GetPixel(Double, Double) returns
            ' WhiteColor instead, so the two overloads differ outside the image.
            If CInt(point.X) >= 0 AndAlso _
                CInt(point.X) < Width AndAlso _
                CInt(point.Y) >= 0 AndAlso _
                CInt(point.Y) < Height Then

                ' The bitmap is locked and unlocked for this one pixel, so callers that loop over
                ' this method pay one lock per pixel.
                Dim _bitmap As New PointBitmap(_image)
                _bitmap.LockBits()
                _Value = _bitmap.GetPixel(CInt(point.X), CInt(point.Y))
                _bitmap.UnlockBits()
            Else
                If ImageViewerList.Count > 0 Then
                    _Value = New Rgb32Value(ImageViewerList(0).BackColor)
                Else
                    _Value = Rgb32Value.BlackColor
                End If
            End If
            Return New PixelValue(_Value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' gets pixel values of assigned position
    ''' </summary>
    Public Function GetPixel(ByVal x As Double, ByVal y As Double) As PixelValue
        If _image IsNot Nothing Then
            Dim _Value As Rgb32Value
            ' Uses the same round-to-nearest bounds test as the PointContour overload. FillImage
            ' and ImageToArray rely on its white result for positions off the image.
            If CInt(x) >= 0 AndAlso _
                CInt(x) < Width AndAlso _
                CInt(y) >= 0 AndAlso _
                CInt(y) < Height Then
                Dim _bitmap As New PointBitmap(_image)
                _bitmap.LockBits()
                _Value = _bitmap.GetPixel(CInt(x), CInt(y))
                _bitmap.UnlockBits()
            Else
                _Value = Rgb32Value.WhiteColor
            End If
            Return New PixelValue(_Value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    '''  That performs a deep copy of the current instance.
    ''' </summary>
    Public Function Clone() As VisionImage
        ' The new instance's own 2600 by 2000 bitmap and its Graphics are disposed and replaced by
        ' a copy of this bitmap, so the clone keeps this image's backing size.
        Dim _CloneImage As New VisionImage
        If _image IsNot Nothing Then
            If _CloneImage._image IsNot Nothing Then
                _CloneImage._image.Dispose()
            End If
            If _CloneImage._Graphics IsNot Nothing Then
                _CloneImage._Graphics.Dispose()
            End If
            _CloneImage._image = DirectCast(_image.Clone(), Bitmap)
            _CloneImage._Graphics = Graphics.FromImage(_CloneImage._image)
        End If
        _CloneImage.MaskOffset = DirectCast(MaskOffset.Clone(), PointContour)
        _CloneImage.InfoTypesT = InfoTypesT
        _CloneImage.LineWidthInBytesT = LineWidthInBytesT
        _CloneImage.WidthT = Width
        _CloneImage.HeightT = Height
        ' Overlays are handed over through CopyTo. SourceImage and ImageViewerList are not carried
        ' over, so SetSize on the clone has no source to redraw from, and no viewer is told about
        ' the clone's changes until one attaches.
        Overlays.CopyTo(_CloneImage)
        Return _CloneImage
    End Function 'Clone
    Public Overrides Function ToString() As String
        ' Returns a string looked up by key in the RM resource set; the text does not depend on
        ' the image's contents.
        Return My.Resources.RM.GetString("Overlay.Visible")
    End Function
    ''' <summary>
    ''' Draw image object
    ''' </summary>
    ''' <returns></returns>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Friend Function DrawImage() As System.Drawing.Bitmap
        Dim _BitmapT As System.Drawing.Bitmap = Nothing
        Try

            If _image IsNot Nothing Then
                _BitmapT = DirectCast(_image.Clone(), System.Drawing.Bitmap)

                ' The overlays are drawn into the copy _BitmapT, so _image keeps its own pixels.
                Dim _GraphicsT As Graphics = Graphics.FromImage(_BitmapT)
                ' Default overlay items are drawn first, then each overlay in OverlayList in turn,
                ' so later overlays paint over earlier ones.
                If Overlays.OverlayDefault.Item.Count > 0 Then
                    For j As Integer = 0 To Overlays.OverlayDefault.Item.Count - 1
                        Overlays.OverlayDefault.Draw(_GraphicsT, Overlays.OverlayDefault.Item.Item(j), 0, 0, 1.0)
                    Next
                End If


                For i As Integer = 0 To Overlays.OverlayList.Count - 1
                    If Overlays.OverlayList(i).Item.Count > 0 Then
                        For j As Integer = 0 To Overlays.OverlayList(i).Item.Count - 1
                            Overlays.OverlayList(i).Draw(_GraphicsT, Overlays.OverlayList(i).Item.Item(j), 0, 0, 1.0)
                        Next
                    End If
                Next i
                _GraphicsT.Dispose()

            End If
            ' A clone is returned because Finally disposes _BitmapT, and returning _BitmapT itself
            ' would hand the caller a disposed bitmap; the caller owns the returned bitmap. With
            ' no backing bitmap _BitmapT is Nothing, the Clone call throws, and the Catch returns
            ' Nothing.
            Return DirectCast(_BitmapT.Clone, System.Drawing.Bitmap)
        Catch ex As Exception
            Return Nothing

        Finally
            If _BitmapT IsNot Nothing Then
                _BitmapT.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Asks every attached viewer to repaint from the current pixels. It runs after each pixel edit
    ''' and after each size or content replacement.
    ''' </summary>
    Private Sub OnRefreshImage()
        If ImageViewerList.Count > 0 Then
            For i As Integer = 0 To ImageViewerList.Count - 1
                If ImageViewerList(i) Is Nothing Then
                    ImageViewerList.RemoveAt(i)
                    ' RemoveAt shifts the later entries down, so i is stepped back to read the
                    ' entry that moved into slot i.
                    i -= 1
                Else
                    ImageViewerList(i).OnRefreshImage()
                End If
            Next
        End If
    End Sub
    Public Sub WriteFile(ByVal fileName As String)
        If _image IsNot Nothing Then
            ' Only the logical Width by Height area is saved, because the backing bitmap may be
            ' larger. Save without a format argument does not choose the format from the file
            ' name's extension.
            Using _ImageT As System.Drawing.Image = _image.Clone(New Rectangle(0, 0, Width, Height), _image.PixelFormat)
                _ImageT.Save(fileName)
            End Using
        End If
    End Sub
    Public Sub WriteFile(ByVal fileName As String, ByVal format As Imaging.ImageFormat)
        If _image IsNot Nothing Then
            ' Same crop as the overload above, written in the given format whatever the file name
            ' says.
            Using _ImageT As System.Drawing.Image = _image.Clone(New Rectangle(0, 0, Width, Height), _image.PixelFormat)
                _ImageT.Save(fileName, format)
            End Using
        End If
    End Sub
End Class
End Namespace
