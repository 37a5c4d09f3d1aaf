Imports System.Reflection

Namespace Vision
''' <summary>
''' The drawing surface of an ImageViewer: the bitmap shown and the part of the image in view.
''' </summary>
Public Class ImagePanel : Inherits Panel
    ''' <summary>
    ''' The image with its overlays, as last drawn by VisionImage.DrawImage.
    ''' </summary>
    Friend ImgBuffer As Bitmap
    ''' <summary>
    ''' The image area in view, in image pixels.
    ''' </summary>
    Friend imgRect As Rectangle

    Public Sub New()
        DoubleBuffered = True
    End Sub
End Class

''' <summary>
''' Shows a VisionImage at a zoom, with the image's overlays and the viewer's ROIs on top, and lets
''' the user draw ROIs with the Tool and edit them by their handles. A right-button press ends a
''' polyline, polygon or curve.
''' </summary>
Public Class ImageViewer : Inherits UserControl
    Public Event RoiChanged(sender As Object, action As Contour.ContoursChangedAction)

    Friend WithEvents Panel1 As New ImagePanel With {.Dock = DockStyle.Fill}
    Public ReadOnly Property Roi As ViewerRoi
    ''' <summary>
    ''' The shape that a press draws.
    ''' </summary>
    Public Property Tool As Contour.ContourType = Contour.ContourType.Rectangle

    ''' <summary>Mouse position at the press, in control pixels.</summary>
    Friend m_MousePos As Point
    ''' <summary>Mouse position now, in control pixels.</summary>
    Friend LabelPoint As Point
    ''' <summary>Control-pixel offset from the mouse to the grabbed handle; zero while adding.</summary>
    Friend MouseOffset As Point
    ''' <summary>Mouse position now, in image coordinates.</summary>
    Friend MousePoint As PointF
    Friend FreehandLineNum As Integer

    ''' <summary>The ROI whose handle is dragged, -1 for none.</summary>
    Private Selected As Integer = -1
    Private ImageT As VisionImage
    Private ZoomT As Single = 1

    ''' <summary>
    ''' The handler classes, in the order of Contour.ContourType.
    ''' </summary>
    Private Shared ReadOnly ShapeTypes As Type() = {GetType(PointContour), GetType(LineContour), GetType(PolylineContour),
        GetType(PolygonContour), GetType(CurveContour), GetType(RectangleContour), GetType(RotatedRectangleContour),
        GetType(ArcContour), GetType(Arc1Contour), GetType(OvalContour), GetType(AnnulusContour),
        GetType(FreehandRegionContour), GetType(FreehandLineContour)}

    Public Sub New()
        Roi = New ViewerRoi(Me)
        Controls.Add(Panel1)
    End Sub

    ''' <summary>
    ''' The image shown. The viewer joins its ImageViewerList and leaves the old image's.
    ''' </summary>
    Public Property Image As VisionImage
        Get
            Return ImageT
        End Get
        Set(value As VisionImage)
            If ImageT IsNot Nothing Then ImageT.ImageViewerList.Remove(Me)
            ImageT = value
            If value IsNot Nothing AndAlso Not value.ImageViewerList.Contains(Me) Then value.ImageViewerList.Add(Me)
            OnImageChange(value)
            OnRefreshImage()
        End Set
    End Property

    ''' <summary>
    ''' Control pixels to an image pixel.
    ''' </summary>
    Public Property Zoom As Single
        Get
            Return ZoomT
        End Get
        Set(value As Single)
            If value > 0 Then ZoomT = value
            UpdateImgRect()
            Panel1.Invalidate()
        End Set
    End Property

    Friend Sub OnRoiChanged(action As Contour.ContoursChangedAction)
        RaiseEvent RoiChanged(Me, action)
        Panel1.Invalidate()
    End Sub

    ''' <summary>
    ''' Redraws the buffer from the image's pixels and overlays.
    ''' </summary>
    Friend Sub OnRefreshImage()
        Dim old = Panel1.ImgBuffer
        Panel1.ImgBuffer = If(ImageT Is Nothing OrElse ImageT.IsEmpty, Nothing, ImageT.DrawImage())
        If old IsNot Nothing Then old.Dispose()
        Panel1.Invalidate()
    End Sub

    ''' <summary>
    ''' Fits the view to a new size. VisionImage refreshes the buffer just before it calls this.
    ''' </summary>
    Friend Sub OnImageChange(image As VisionImage)
        UpdateImgRect()
        Panel1.Invalidate()
    End Sub

    Private Sub UpdateImgRect()
        If ImageT Is Nothing Then Return
        Panel1.imgRect = New Rectangle(0, 0, Math.Min(ImageT.Width, CInt(Math.Ceiling(Panel1.Width / Zoom))), Math.Min(ImageT.Height, CInt(Math.Ceiling(Panel1.Height / Zoom))))
    End Sub

    Private Sub Panel1_Resize(sender As Object, e As EventArgs) Handles Panel1.Resize
        UpdateImgRect()
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        If Panel1.ImgBuffer Is Nothing Then Return
        Dim r = Panel1.imgRect
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        e.Graphics.DrawImage(Panel1.ImgBuffer, New RectangleF(0, 0, r.Width * Zoom, r.Height * Zoom), r, GraphicsUnit.Pixel)
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Default
        For Each c In Roi.Item
            ImageT.Overlays.Default.Draw(e.Graphics, c.EditObj, r.X, r.Y, Zoom)
        Next
    End Sub

#Region "Mouse"
    ''' <summary>
    ''' Calls the Friend Shared handler name of the shape class of type, if it has one.
    ''' </summary>
    Private Function Handler(type As Contour.ContourType, name As String, ParamArray args As Object()) As Object
        Dim m = ShapeTypes(type).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
        If m Is Nothing Then Return Nothing
        Dim all = New Object() {Me}.Concat(args).ToArray()
        Dim result = m.Invoke(Nothing, all)
        If args.Length > 0 Then Array.Copy(all, 1, args, 0, args.Length)
        Return result
    End Function

    Private Sub Track(location As Point)
        LabelPoint = location
        MousePoint = New PointF(Panel1.imgRect.X + location.X / Zoom, Panel1.imgRect.Y + location.Y / Zoom)
    End Sub

    Private Sub Panel1_MouseDown(sender As Object, e As MouseEventArgs) Handles Panel1.MouseDown
        m_MousePos = e.Location
        MouseOffset = Point.Empty
        Track(e.Location)
        If e.Button = MouseButtons.Right Then
            ' Ends a shape drawn point by point.
            If Roi.IsAdding Then
                Roi.Item(Roi.Count - 1).IsAdding = False
                Roi.IsAdding = False
                OnRoiChanged(Contour.ContoursChangedAction.Change)
            End If
            Return
        End If
        If e.Button <> MouseButtons.Left Then Return
        If Not Roi.IsAdding AndAlso HitTest() Then
            Selected = Roi.Count - 1
            While Roi.Item(Selected).EditObj.PosNum = 0
                Selected -= 1
            End While
            Dim c = Roi.Item(Selected)
            c.IsEdit = True
            Dim anchor = Roi.HandlePoint(Selected, c.EditObj.PosNum)
            If anchor IsNot Nothing Then MouseOffset = New Point(CInt((anchor.X - MousePoint.X) * Zoom), CInt((anchor.Y - MousePoint.Y) * Zoom))
            Handler(c.Type, "MouseDownSelection", Selected)
        Else
            Handler(If(Roi.IsAdding, Roi.Item(Roi.Count - 1).Type, Tool), "MouseDown")
        End If
        Panel1.Invalidate()
    End Sub

    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel1.MouseMove
        Track(e.Location)
        If Roi.IsAdding Then
            Handler(Roi.Item(Roi.Count - 1).Type, "MouseMove")
        ElseIf Selected >= 0 Then
            Handler(Roi.Item(Selected).Type, "MouseMoveSelection", Selected)
        Else
            HitTest()
        End If
    End Sub

    Private Sub Panel1_MouseUp(sender As Object, e As MouseEventArgs) Handles Panel1.MouseUp
        Track(e.Location)
        If e.Button <> MouseButtons.Left Then Return
        If Selected >= 0 Then
            Roi.Item(Selected).IsEdit = False
            Selected = -1
        ElseIf Roi.IsAdding Then
            Dim count = Roi.Count
            Handler(Roi.Item(count - 1).Type, "MouseUp")
            If Roi.Count < count Then OnRoiChanged(Contour.ContoursChangedAction.Remove)
        End If
        MouseOffset = Point.Empty
        Panel1.Invalidate()
    End Sub

    ''' <summary>
    ''' Hit-tests every ROI at the mouse, from the top one down: the first hit is highlighted and
    ''' sets the cursor, the others go back to the default colour. True when something was hit or
    ''' a colour changed.
    ''' </summary>
    Private Function HitTest() As Boolean
        Dim refresh As Boolean, hit As Boolean
        Dim point As New PointContour(MousePoint.X, MousePoint.Y)
        For i = Roi.Count - 1 To 0 Step -1
            Dim c = Roi.Item(i)
            Dim old = c.EditObj.color
            If hit Then
                c.EditObj.PosNum = 0
            ElseIf c.Type = Contour.ContourType.Point Then
                c.EditObj.PosNum = Roi.CheckDistance(i, point)
                If c.IsScope Then
                    c.EditObj.color = c(ImageT).ComplementaryColor
                    Panel1.Cursor = Cursors.SizeAll
                End If
            Else
                Dim args As Object() = {i, point, refresh}
                Handler(c.Type, "CheckEx", args)
                refresh = CBool(args(2))
            End If
            If c.IsScope Then
                hit = True
            Else
                c.EditObj.color = Roi.DefaultColor
            End If
            If c.EditObj.color <> old Then refresh = True
        Next
        If Not hit Then Panel1.Cursor = Cursors.Default
        If refresh Then Panel1.Invalidate()
        Return hit
    End Function
#End Region
End Class
End Namespace
