' Defines a rotatable rectangle region of interest, stored as a center point, a width, a height
' and an angle in degrees kept in the center's C value. Corner, rotation-handle and side positions
' are computed on demand by turning local offsets around the center, and sides are built from
' those corners. Shared mouse handlers drive editing inside an ImageViewer: MouseDown starts a
' zero-size rectangle, MouseMove stretches it and MouseUp finishes or discards it. For an existing
' rectangle, CheckEx picks the handle under the cursor and sets PosNum, MouseDownSelection records
' the fixed geometry for that handle, and MouseMoveSelection resizes, rotates or moves the
' rectangle against it. The selection handlers communicate through View.Roi.InitPoint, InitLine
' and InitLine1, so MouseDownSelection must run before the drag's MouseMoveSelection calls.
Namespace Vision
''' <summary>
''' 旋转矩形
''' </summary>
Public NotInheritable Class RotatedRectangleContour
    Inherits Shape
    ''' <summary>
    ''' Names the grab points: four corners, four handles on the width and height axes that rotate
    ''' the shape, four sides that resize it, and WidthEdge and HeightEdge, the axis lines whose
    ''' drag moves the whole shape. None means no hit, and Point and Line return a result they have
    ''' not filled in for kinds they do not handle.
    ''' </summary>
    Public Enum PosType
        None
        LeftUp
        RightUp
        RightDown
        LeftDown
        WidthLeft
        WidthRight
        HeightUp
        HeightDown
        TopEdge
        RightEdge
        BottomEdge
        LeftEdge
        WidthEdge
        HeightEdge
    End Enum
    ''' <summary>
    ''' Holds the position in X and Y and the rotation in C. It is created with each instance, and
    ''' the constructors copy coordinates into it rather than keeping the caller's point.
    ''' </summary>
    Public Center As New PointContour

    ''' <summary>
    ''' Sizes along the rectangle's own axes before rotation; the drag code writes distances from
    ''' the fixed sides into them, and MouseUp treats a zero in either as an empty rectangle.
    ''' </summary>
    Public Width As Single
    Public Height As Single
    ''' <summary>
    ''' Degrees, kept in Center.C, so Move and MoveTo, which change only X and Y, leave the rotation
    ''' untouched. Every trigonometric use divides by 180 / PI to get radians, so 90 becomes 1.5708.
    ''' </summary>
    Public Property Angle As Single
        Get
            Return Center.C
        End Get
        Set(value As Single)
            Center.C = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a handle position in image coordinates. Each case builds the handle's offset from
    ''' the center in the unrotated frame, takes its direction with Overlay.Angle (used as radians)
    ''' and its length with GetDistance, then places the result at Center plus that length along the
    ''' direction turned by Angle. Negative Y offsets mean up. The result's C carries the
    ''' rectangle's angle.
    ''' </summary>
    Default Public ReadOnly Property Point([Type] As PosType) As PointContour
        Get
            Dim result As New PointContour
            Select Case [Type]
                Case PosType.LeftUp
                    ' Corner offsets are half the width and half the height, so for Width 80 and
                    ' Height 60 this offset is (-40, -30), whose length is 50; the four corners
                    ' differ only in direction.
                    Dim XY As New PointContour With {.X = -(Width) / 2, .Y = -(Height) / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    ' The offset is shifted to an absolute point only so GetDistance can measure
                    ' it from Center; its direction was already taken from the unshifted offset.
                    XY.X += Center.X
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    ' Adding Me.Angle in radians turns the offset around the center; with Angle 0
                    ' the point is simply Center plus the offset.
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.RightUp
                    Dim XY As New PointContour With {.X = Width / 2, .Y = -Height / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += Center.X
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.RightDown
                    Dim XY As New PointContour With {.X = Width / 2, .Y = Height / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += Center.X
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.LeftDown
                    Dim XY As New PointContour With {.X = -Width / 2, .Y = Height / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += Center.X
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.WidthLeft
                    ' The rotation handles sit beyond the sides: the extra 50 in the shift below
                    ' puts this handle at Width / 2 + 50 from the center along the width axis, 90
                    ' for Width 80, so it does not coincide with the left side's midpoint.
                    Dim XY As New PointContour With {.X = -Width / 2, .Y = 0}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += (Center.X - 50)
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.WidthRight
                    Dim XY As New PointContour With {.X = Width / 2, .Y = 0}
                    Dim vecAngle = Overlay.Angle(XY)
                    ' The same 50 margin applies on the right, so this handle lies Width / 2 + 50
                    ' from the center.
                    XY.X += (Center.X + 50)
                    XY.Y += Center.Y
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.HeightUp
                    Dim XY As New PointContour With {.X = 0, .Y = -Height / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += Center.X
                    ' Height handles use the same margin along the height axis, so before rotation
                    ' HeightUp lies Height / 2 + 50 above the center, 80 for Height 60.
                    XY.Y += Center.Y - 50
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
                Case PosType.HeightDown
                    Dim XY As New PointContour With {.X = 0, .Y = Height / 2}
                    Dim vecAngle = Overlay.Angle(XY)
                    XY.X += Center.X
                    ' HeightDown mirrors HeightUp below the center with the same margin.
                    XY.Y += Center.Y + 50
                    Dim dis = GetDistance(Center, XY)
                    result.X = Center.X + dis * Math.Cos(vecAngle + Me.Angle / (180 / Math.PI))
                    result.Y = Center.Y + dis * Math.Sin(vecAngle + Me.Angle / (180 / Math.PI))
                    result.C = Center.C
            End Select
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Builds a side from two corners computed by Point, so it follows the current rotation. Start
    ''' and End order matters: MouseMoveSelection anchors the center on InitLine.Start for TopEdge,
    ''' BottomEdge and RightEdge drags and on InitLine.End for LeftEdge drags.
    ''' </summary>
    Public ReadOnly Property Line([Type] As PosType) As LineContour
        Get
            Dim result As New LineContour
            Select Case [Type]
                Case PosType.TopEdge
                    result.Start = Me.Point(PosType.LeftUp)
                    result.End = Me.Point(PosType.RightUp)
                Case PosType.RightEdge
                    result.Start = Me.Point(PosType.RightUp)
                    result.End = Me.Point(PosType.RightDown)
                Case PosType.BottomEdge
                    result.Start = Me.Point(PosType.LeftDown)
                    result.End = Me.Point(PosType.RightDown)
                Case PosType.LeftEdge
                    result.Start = Me.Point(PosType.LeftUp)
                    result.End = Me.Point(PosType.LeftDown)
                ' These axis lines run between the rotation handles, so each is Width + 100 or
                ' Height + 100 long.
                Case PosType.WidthEdge
                    result.Start = Me.Point(PosType.WidthLeft)
                    result.End = Me.Point(PosType.WidthRight)
                Case PosType.HeightEdge
                    result.Start = Me.Point(PosType.HeightUp)
                    result.End = Me.Point(PosType.HeightDown)
            End Select
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Starts empty at the origin with no rotation; Angle writes through Center.C, which works
    ''' because the field initializer creates Center before the constructor body runs.
    ''' </summary>
    Public Sub New()
        Me.Width = 0
        Me.Height = 0
        Me.Angle = 0
        Me.Center.X = 0
        Me.Center.Y = 0
    End Sub
    ''' <summary>
    ''' Takes the axis-aligned rectangle's size and center with rotation 0, so the result covers the
    ''' same area.
    ''' </summary>
    Public Sub New(Rectangle As RectangleContour)
        Me.Width = Rectangle.Width
        Me.Height = Rectangle.Height
        Me.Angle = 0
        Me.Center.X = Rectangle.Center.X
        Me.Center.Y = Rectangle.Center.Y
    End Sub
    ''' <summary>
    ''' Copy constructor used by Clone; values go into this instance's own Center, so editing the
    ''' copy leaves the source unchanged.
    ''' </summary>
    Public Sub New(RotatedRectangle As RotatedRectangleContour)
        Me.Width = RotatedRectangle.Width
        Me.Height = RotatedRectangle.Height
        Me.Angle = RotatedRectangle.Angle
        Me.Center.X = RotatedRectangle.Center.X
        Me.Center.Y = RotatedRectangle.Center.Y
    End Sub
    ''' <summary>
    ''' Only X and Y are read from center; its C is ignored and the angle argument, in degrees,
    ''' becomes the rotation.
    ''' </summary>
    Public Sub New(center As PointContour, width As Single, height As Single, angle As Single)
        Me.Width = width
        Me.Height = height
        Me.Angle = angle
        Me.Center.X = center.X
        Me.Center.Y = center.Y
    End Sub
    ''' <summary>
    ''' Shifts the center only, so size and rotation are kept.
    ''' </summary>
    Public Overrides Sub Move(dx As Single, dy As Single)
        Me.Center.X += dx
        Me.Center.Y += dy
    End Sub
    ''' <summary>
    ''' Despite the parameter names, dx and dy are absolute coordinates for the new center; C, and
    ''' with it the angle, is left as it is.
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Me.Center.X = dx
        Me.Center.Y = dy
    End Sub
    Public Function GetBoundingRectangle() As RectangleContour
        Dim result As New RectangleContour
        result.Center.X = Me.Center.X
        result.Center.Y = Me.Center.Y
        result.Width = Me.Width
        result.Height = Me.Height
        Return result
    End Function

    ''' <summary>
    ''' Returns an independent copy through the copy constructor.
    ''' </summary>
    Public Overrides Function Clone() As Shape
        Return New RotatedRectangleContour(Me)
    End Function
    Public Overrides Function ToString() As String
        Return "RotatedRectangleConto"
    End Function

    ''' <summary>
    ''' Starts drawing a rectangle. It runs only with an image and buffer loaded and while no shape
    ''' is being added, so a second press during a drag is ignored. The press is converted from
    ''' panel to image coordinates: imgRect.X 100, mouse X 300 and Zoom 2 give 100 + 150 = 250.
    ''' </summary>
    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing AndAlso View.Roi.IsAdding = False Then
            ' CInt rounds to the nearest whole number, with halves going to the even one, so the
            ' start point lands on whole image pixels.
            Dim X As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim Y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            ' InitPoint becomes the new rectangle's center and stays as the fixed point that
            ' MouseMove measures from.
            View.Roi.InitPoint.X = X
            View.Roi.InitPoint.Y = Y
            ' Width and height 0 mark the shape as still empty; MouseUp removes it if the drag
            ' leaves either at 0.
            Dim Rectangle As New RotatedRectangleContour(View.Roi.InitPoint, 0, 0, 0)
            View.Roi.Add(Rectangle)
            ' The new shape is the last item. Roi.IsAdding gates MouseUp and blocks another
            ' MouseDown, while the item's own flag is what MouseMove looks for, so both must be
            ' set.
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
        End If
    End Sub
    ''' <summary>
    ''' Called when a press lands on handle i, whose kind CheckEx stored in PosNum. It saves what
    ''' must stay fixed during the drag: for a corner, the two sides not touching it in InitLine and
    ''' InitLine1 and the opposite corner in InitPoint; for a side, the opposite side; for a
    ''' rotation handle, the handle itself; for the axis lines, the center. Wherever InitPoint is
    ''' set, its C receives the angle.
    ''' </summary>
    Friend Shared Sub MouseDownSelection(View As ImageViewer, i As Integer)
        Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.LeftUp
                ' The lines are cloned, so the stored geometry is a separate copy that stays put
                ' while the rectangle changes.
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.RightEdge).Clone, LineContour)
                View.Roi.InitLine1 = DirectCast(Rectangle.Line(PosType.BottomEdge).Clone, LineContour)

                View.Roi.InitPoint.X = Rectangle.Point(PosType.RightDown).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.RightDown).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.RightUp
                ' For RightUp the fixed lines are the left and bottom sides, and the anchor is the
                ' opposite corner, LeftDown.
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.LeftEdge).Clone, LineContour)
                View.Roi.InitLine1 = DirectCast(Rectangle.Line(PosType.BottomEdge).Clone, LineContour)

                View.Roi.InitPoint.X = Rectangle.Point(PosType.LeftDown).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.LeftDown).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.RightDown
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.LeftEdge).Clone, LineContour)
                View.Roi.InitLine1 = DirectCast(Rectangle.Line(PosType.TopEdge).Clone, LineContour)

                View.Roi.InitPoint.X = Rectangle.Point(PosType.LeftUp).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.LeftUp).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.LeftDown
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.RightEdge).Clone, LineContour)
                View.Roi.InitLine1 = DirectCast(Rectangle.Line(PosType.TopEdge).Clone, LineContour)

                View.Roi.InitPoint.X = Rectangle.Point(PosType.RightUp).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.RightUp).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            ' Rotation handles need no fixed side; MouseMoveSelection turns the rectangle from the
            ' mouse direction around the center.
            Case PosType.WidthLeft
                View.Roi.InitPoint.X = Rectangle.Point(PosType.WidthLeft).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.WidthLeft).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.WidthRight
                View.Roi.InitPoint.X = Rectangle.Point(PosType.WidthRight).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.WidthRight).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.HeightUp
                View.Roi.InitPoint.X = Rectangle.Point(PosType.HeightUp).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.HeightUp).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            Case PosType.HeightDown
                View.Roi.InitPoint.X = Rectangle.Point(PosType.HeightDown).X
                View.Roi.InitPoint.Y = Rectangle.Point(PosType.HeightDown).Y
                View.Roi.InitPoint.C = Rectangle.Angle
            ' Side handles need only the opposite side: its distance gives the new size, and its
            ' Start or End anchors the new center.
            Case PosType.TopEdge
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.BottomEdge).Clone, LineContour)
            Case PosType.BottomEdge
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.TopEdge).Clone, LineContour)
            Case PosType.RightEdge
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.LeftEdge).Clone, LineContour)
            Case PosType.LeftEdge
                View.Roi.InitLine = DirectCast(Rectangle.Line(PosType.RightEdge).Clone, LineContour)
            ' Moving needs only a reference point; the move case in MouseMoveSelection places the
            ' center at the mouse and does not read InitPoint.
            Case PosType.WidthEdge, PosType.HeightEdge
                View.Roi.InitPoint.X = Rectangle.Center.X
                View.Roi.InitPoint.Y = Rectangle.Center.Y
                View.Roi.InitPoint.C = Rectangle.Angle
        End Select
    End Sub

    ''' <summary>
    ''' Ends drawing. The last item is taken as the rectangle being added, and if the drag left
    ''' Width or Height at 0, as a plain click does, it is removed. Roi.IsAdding is cleared last so
    ''' MouseDown can start a new shape.
    ''' </summary>
    Friend Shared Sub MouseUp(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing AndAlso View.Roi.IsAdding Then
            ' Clearing the item's flag stops MouseMove from resizing it, whether it is kept or
            ' removed.
            View.Roi.Item(View.Roi.Count - 1).IsAdding = False

            ' The shape is read through Shape here but through EditObj.obj in MouseMove; both are
            ' cast to this class.
            Dim Rectangle = DirectCast(View.Roi.Item(View.Roi.Count - 1).Shape, RotatedRectangleContour)
            If Rectangle.Width = 0 OrElse Rectangle.Height = 0 Then View.Roi.Item.RemoveAt(View.Roi.Count - 1)
            View.Roi.IsAdding = False
        End If
    End Sub
    ''' <summary>
    ''' Stretches the rectangle being drawn between InitPoint and the current mouse point. Only the
    ''' first item with IsAdding is handled, and the loop exits after it even if its type is not
    ''' RotatedRectangle.
    ''' </summary>
    Friend Shared Sub MouseMove(View As ImageViewer)
        For i = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type = Contour.ContourType.RotatedRectangle Then
                    Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                    ' The horizontal distance is scaled by the cosine of the angle, which is 1 for
                    ' a new rectangle since MouseDown creates it with angle 0, so Width equals the
                    ' mouse's horizontal distance from InitPoint.
                    Rectangle.Width = Math.Abs(View.MousePoint.X - View.Roi.InitPoint.X) * Math.Cos(Rectangle.Angle / (180 / Math.PI))
                    ' The center sits halfway between the two points whichever side the mouse is
                    ' on: start X 100 and mouse X 60 give Width 40 and center X 60 + 20 = 80,
                    ' while mouse X 140 gives center 100 + 20 = 120.
                    If View.MousePoint.X >= View.Roi.InitPoint.X Then
                        Rectangle.Center.X = View.Roi.InitPoint.X + Rectangle.Width / 2
                    Else
                        Rectangle.Center.X = View.MousePoint.X + Rectangle.Width / 2
                    End If

                    ' Height comes from the vertical distance in the same way, with the same
                    ' halfway placement of the center.
                    Rectangle.Height = Math.Abs(View.MousePoint.Y - View.Roi.InitPoint.Y) * Math.Cos(Rectangle.Angle / (180 / Math.PI))
                    If View.MousePoint.Y >= View.Roi.InitPoint.Y Then
                        Rectangle.Center.Y = View.Roi.InitPoint.Y + Rectangle.Height / 2
                    Else
                        Rectangle.Center.Y = View.MousePoint.Y + Rectangle.Height / 2
                    End If
                    ' Raised on every move, so listeners see the size change as it happens.
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies a drag of handle i using what MouseDownSelection stored. Corners and sides resize
    ''' against the fixed geometry and recenter so the fixed corner or side stays in place; rotation
    ''' handles set Angle from the mouse direction; the axis lines move the whole shape. If the
    ''' mouse passes a fixed side, PosNum switches to the mirrored handle and that move makes no
    ''' size change.
    ''' </summary>
    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        ' These flags record whether, in this call, the mouse has passed the fixed side along the
        ' width or the height direction.
        Dim widthCrossed As Boolean = False
        Dim heightCrossed As Boolean = False
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.WidthEdge, PosType.HeightEdge
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                ' The mouse position is LabelPoint plus MouseOffset, converted to image
                ' coordinates by ToVisionImage; every case starts this way.
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' The center jumps to that point while size and angle are kept.
                View.Roi.Item(i).Shape.MoveTo(mouse.X, mouse.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.LeftUp
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' dist1, from the mouse to the fixed right side, becomes Width; dist2, to the
                ' fixed bottom side, becomes Height.
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim dist2 = GetVerticalDistance(mouse, View.Roi.InitLine1)
                ' SideForPointToLine tells which side of each fixed line the mouse is on. The sign
                ' that means crossed depends on the line's direction, and here a result of 0 also
                ' counts as crossed.
                Dim Side1 As Integer = SideForPointToLine(mouse, View.Roi.InitLine)
                Dim Side2 As Integer = SideForPointToLine(mouse, View.Roi.InitLine1)
                If Side1 >= 0 Then widthCrossed = True
                If Side2 <= 0 Then heightCrossed = True
                ' The first Case whose condition is True runs. The both-crossed test must stay
                ' first, or a double crossing would be caught by a single-crossing case.
                Select Case True
                    Case widthCrossed AndAlso heightCrossed
                        ' Crossing both fixed lines turns the drag into the diagonally opposite
                        ' corner, RightDown.
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
                        Exit Sub
                    Case widthCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
                        Exit Sub
                    Case heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
                        Exit Sub
                    Case Else
                End Select
                ' With no crossing, the distances become the new size, and the center is placed
                ' from the fixed opposite corner in InitPoint.
                Rectangle.Width = dist1
                Rectangle.Height = dist2
                Dim halfSide = Rectangle.Height / 2
                ' halfDiagonal is the distance from a corner to the center: Width 80 and Height 60
                ' give 50, with halfSide 30.
                Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                ' If the mouse sits on the fixed corner, both distances are zero, halfDiagonal is
                ' zero, and halfSide / halfDiagonal is 0/0, which gives NaN.
                Dim centerAngle = Math.Asin(halfSide / halfDiagonal) + Math.PI
                ' For Width 80 and Height 60, asin(30 / 50) = 0.6435 and centerAngle = 3.7851,
                ' whose cosine and sine are -0.8 and -0.6, so at angle 0 the center lands at
                ' InitPoint plus (-40, -30), up and left of the fixed RightDown corner.
                Dim newCenter As New PointF
                ' Adding the angle in radians turns that offset with the rectangle, so the fixed
                ' point remains a corner after rotation.
                newCenter.X = View.Roi.InitPoint.X + (halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                newCenter.Y = View.Roi.InitPoint.Y + (halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.RightUp
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim dist2 = GetVerticalDistance(mouse, View.Roi.InitLine1)
                Dim Side1 As Integer = SideForPointToLine(mouse, View.Roi.InitLine)
                Dim Side2 As Integer = SideForPointToLine(mouse, View.Roi.InitLine1)
                ' For this corner the fixed lines are the left side and the bottom side, and both
                ' tests count 0 as crossed.
                If Side1 <= 0 Then widthCrossed = True
                If Side2 <= 0 Then heightCrossed = True
                Select Case True
                    Case widthCrossed AndAlso heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
                        Exit Sub
                    Case widthCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
                        Exit Sub
                    Case heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
                        Exit Sub
                    Case Else
                End Select
                Rectangle.Width = dist1
                Rectangle.Height = dist2
                Dim halfSide = Rectangle.Height / 2
                Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                ' The fixed corner is LeftDown, so the center is up and to the right. The vector
                ' (W/2, -H/2) has angle 2*pi - asin((H/2)/halfDiagonal).
                Dim centerAngle = Math.PI * 2 - Math.Asin(halfSide / halfDiagonal)
                ' With Width 80 and Height 60 at angle 0, the cosine and sine of 2*pi - 0.6435 are
                ' 0.8 and -0.6, so the center is InitPoint plus (40, -30).
                Dim newCenter As New PointF
                newCenter.X = View.Roi.InitPoint.X + (halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                newCenter.Y = View.Roi.InitPoint.Y + (halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.RightDown
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim dist2 = GetVerticalDistance(mouse, View.Roi.InitLine1)
                Dim Side1 As Integer = SideForPointToLine(mouse, View.Roi.InitLine)
                Dim Side2 As Integer = SideForPointToLine(mouse, View.Roi.InitLine1)
                ' Here the fixed lines are the left side and the top side.
                If Side1 <= 0 Then widthCrossed = True
                If Side2 >= 0 Then heightCrossed = True
                Select Case True
                    Case widthCrossed AndAlso heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
                        Exit Sub
                    Case widthCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftDown
                        Exit Sub
                    Case heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
                        Exit Sub
                    Case Else
                End Select
                Rectangle.Width = dist1
                Rectangle.Height = dist2
                Dim halfSide = Rectangle.Height / 2
                Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                ' The fixed corner is LeftUp, so the center is down and to the right. The vector
                ' (W/2, H/2) has angle asin((H/2)/halfDiagonal).
                Dim centerAngle = Math.Asin(halfSide / halfDiagonal)
                ' With Width 80 and Height 60 at angle 0, the center is InitPoint plus (40, 30).
                Dim newCenter As New PointF
                newCenter.X = View.Roi.InitPoint.X + (halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                newCenter.Y = View.Roi.InitPoint.Y + (halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.LeftDown
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim dist2 = GetVerticalDistance(mouse, View.Roi.InitLine1)
                Dim Side1 As Integer = SideForPointToLine(mouse, View.Roi.InitLine)
                Dim Side2 As Integer = SideForPointToLine(mouse, View.Roi.InitLine1)
                ' These tests are strict, so a mouse exactly on a fixed line does not switch
                ' handles.
                If Side1 > 0 Then widthCrossed = True
                If Side2 > 0 Then heightCrossed = True
                Select Case True
                    Case widthCrossed AndAlso heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightUp
                        Exit Sub
                    Case widthCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.RightDown
                        Exit Sub
                    Case heightCrossed
                        View.Roi.Item(i).EditObj.PosNum = PosType.LeftUp
                        Exit Sub
                    Case Else
                End Select
                Rectangle.Width = dist1
                Rectangle.Height = dist2
                Dim halfSide = Rectangle.Height / 2
                Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                ' The fixed corner is RightUp, so the center is down and to the left. The vector
                ' (-W/2, H/2) has angle pi - asin((H/2)/halfDiagonal).
                Dim centerAngle = Math.PI - Math.Asin(halfSide / halfDiagonal)
                ' With Width 80 and Height 60, the cosine and sine of pi - 0.6435 are -0.8 and
                ' 0.6, giving InitPoint plus (-40, 30) at angle 0.
                Dim newCenter As New PointF
                newCenter.X = View.Roi.InitPoint.X + (halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                newCenter.Y = View.Roi.InitPoint.Y + (halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.WidthLeft
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' locVector is the mouse direction from the center; the rotation handles change
                ' only Angle, not size or position.
                Dim locVector As New PointContour With {.X = mouse.X - Rectangle.Center.X, .Y = mouse.Y - Rectangle.Center.Y}
                ' The left handle lies on the negative width axis, so 180 is added: a mouse
                ' direction of 180 degrees gives (180 + 180) Mod 360 = 0. Mod keeps the sign of
                ' its left operand, so a negative sum stays negative.
                Rectangle.Angle = ((Overlay.Angle(locVector) * (180 / Math.PI)) + 180) Mod 360
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.WidthRight
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim locVector As New PointContour With {.X = mouse.X - Rectangle.Center.X, .Y = mouse.Y - Rectangle.Center.Y}
                ' The right handle lies on the positive width axis, so the mouse direction is the
                ' angle itself; * binds tighter than Mod, so the product in degrees is what gets
                ' reduced.
                Rectangle.Angle = (Overlay.Angle(locVector) * (180 / Math.PI) Mod 360)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.HeightUp
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim locVector As New PointContour With {.X = mouse.X - Rectangle.Center.X, .Y = mouse.Y - Rectangle.Center.Y}
                ' The up handle lies a quarter turn from the width axis, with Y growing downward,
                ' so 90 is added: a direction of -90 or 270 degrees gives 0.
                Rectangle.Angle = ((Overlay.Angle(locVector) * (180 / Math.PI)) + 90) Mod 360
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.HeightDown
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Dim locVector As New PointContour With {.X = mouse.X - Rectangle.Center.X, .Y = mouse.Y - Rectangle.Center.Y}
                ' The down handle lies a quarter turn the other way, so 270 is added: a direction
                ' of 90 gives 360 Mod 360 = 0.
                Rectangle.Angle = ((Overlay.Angle(locVector) * (180 / Math.PI)) + 270) Mod 360
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.TopEdge
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' Only the height changes: it becomes the distance from the mouse to the fixed
                ' bottom side, while Width is kept.
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim Side1 = SideForPointToLine(mouse, View.Roi.InitLine)
                If Side1 <= 0 Then
                    heightCrossed = True
                Else
                    Rectangle.Height = dist1
                    Dim halfSide = Rectangle.Width / 2
                    Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                    ' Dragging the top edge keeps the bottom edge fixed, and the center is
                    ' measured from its Start, which is LeftDown. The vector (W/2, -H/2) has angle
                    ' 2*pi - acos((W/2)/halfDiagonal). For example, W = 80 and H = 60 give acos(0.8) =
                    ' 0.6435.
                    Dim centerAngle = Math.PI * 2 - Math.Acos(halfSide / halfDiagonal)
                    ' At angle 0 with Width 80 and Height 60, this places the center at LeftDown
                    ' plus (40, -30), halfway up the new height.
                    Dim newCenter As New PointF
                    newCenter.X = View.Roi.InitLine.Start.X + halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    newCenter.Y = View.Roi.InitLine.Start.Y + halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                End If
                ' This branch runs only when the mouse crossed the fixed edge.
                If heightCrossed Then
                    ' Switching to BottomEdge without raising a change leaves the size from the
                    ' previous move.
                    View.Roi.Item(i).EditObj.PosNum = PosType.BottomEdge
                Else
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
            Case PosType.BottomEdge
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' Dragging the bottom side keeps the top side fixed and measures the height from
                ' it.
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim Side1 = SideForPointToLine(mouse, View.Roi.InitLine)
                If Side1 >= 0 Then
                    heightCrossed = True
                Else
                    Rectangle.Height = dist1
                    Dim halfSide = Rectangle.Width / 2
                    Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                    ' The center is reached from the top side's Start, LeftUp, along (W/2, H/2),
                    ' whose angle is acos((W/2) / halfDiagonal): Width 80 and Height 60 give
                    ' 0.6435 and an offset of (40, 30) at angle 0.
                    Dim centerAngle = Math.Acos(halfSide / halfDiagonal)
                    Dim newCenter As New PointF
                    newCenter.X = View.Roi.InitLine.Start.X + halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    newCenter.Y = View.Roi.InitLine.Start.Y + halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                End If
                If heightCrossed Then
                    ' Crossing the top side hands the drag to the TopEdge handle.
                    View.Roi.Item(i).EditObj.PosNum = PosType.TopEdge
                Else
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
            Case PosType.LeftEdge
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' Width becomes the distance from the mouse to the fixed right side, while Height
                ' is kept.
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim Side1 = SideForPointToLine(mouse, View.Roi.InitLine)
                If Side1 >= 0 Then
                    widthCrossed = True
                Else
                    Rectangle.Width = dist1
                    Dim halfSide = Rectangle.Height / 2
                    Dim halfDiagonal = Math.Sqrt((Rectangle.Width ^ 2) + (Rectangle.Height ^ 2)) / 2
                    ' Dragging the left edge keeps the right edge fixed, and the center is
                    ' measured from its End, which is RightDown. The vector (-W/2, -H/2) has angle
                    ' pi + asin((H/2)/halfDiagonal).
                    Dim centerAngle = Math.Asin(halfSide / halfDiagonal) + Math.PI
                    ' For Width 80 and Height 60 at angle 0, this gives RightDown plus (-40, -30).
                    Dim newCenter As New PointF
                    newCenter.X = View.Roi.InitLine.End.X + halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    newCenter.Y = View.Roi.InitLine.End.Y + halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI))
                    View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                End If
                If widthCrossed Then
                    ' Crossing the right side hands the drag to the RightEdge handle.
                    View.Roi.Item(i).EditObj.PosNum = PosType.RightEdge
                Else
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
            Case PosType.RightEdge
                Dim Rectangle = DirectCast(View.Roi.Item(i).EditObj.obj, RotatedRectangleContour)
                Dim mouse = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' Dragging the right side keeps the left side fixed; its Start is LeftUp.
                Dim dist1 = GetVerticalDistance(mouse, View.Roi.InitLine)
                Dim Side1 = SideForPointToLine(mouse, View.Roi.InitLine)
                If Side1 <= 0 Then
                    widthCrossed = True
                Else
                    Rectangle.Width = dist1
                    Dim halfSide = Rectangle.Height / 2
                    Dim halfDiagonal = Math.Sqrt(Rectangle.Width ^ 2 + Rectangle.Height ^ 2) / 2
                    ' The offset from LeftUp to the center is (W/2, H/2), with angle asin((H/2) /
                    ' halfDiagonal): Width 80 and Height 60 give 0.6435 and an offset of (40, 30)
                    ' at angle 0.
                    Dim centerAngle = Math.Asin(halfSide / halfDiagonal)
                    Dim newCenter As New PointF
                    newCenter.X = View.Roi.InitLine.Start.X + (halfDiagonal * Math.Cos(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                    newCenter.Y = View.Roi.InitLine.Start.Y + (halfDiagonal * Math.Sin(centerAngle + Rectangle.Angle / (180 / Math.PI)))
                    View.Roi.Item(i).Shape.MoveTo(newCenter.X, newCenter.Y)
                End If
                If widthCrossed Then
                    ' Crossing the left side hands the drag to the LeftEdge handle.
                    View.Roi.Item(i).EditObj.PosNum = PosType.LeftEdge
                Else
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Hit-tests Point against item i. Roi.CheckDistance yields the handle kind, which is stored in
    ''' PosNum for MouseDownSelection and MouseMoveSelection. On a hit, the handle takes the image's
    ''' complementary color, the cursor is chosen and OnRefresh is set; with no hit, OnRefresh,
    ''' color and cursor stay as they were.
    ''' </summary>
    Friend Shared Function CheckEx(View As ImageViewer, ByVal i As Integer, ByVal Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
        Dim Rectangle = DirectCast(View.Roi.Item(i).Shape, RotatedRectangleContour)
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
        Select Case View.Roi.Item(i).EditObj.PosNum
            ' Corners resize in two directions at once, so they use the cross cursor.
            Case PosType.LeftUp
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.RightUp
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.RightDown
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.LeftDown
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.WidthLeft
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                ' The cursor follows the handle's drag direction in 45-degree sectors whose bounds
                ' are odd multiples of 22.5; opposite sectors such as 0 and 180 share a cursor
                ' because each arrow points both ways. At angle 0 this rotation handle moves up
                ' and down as it swings, hence SizeNS.
                Dim Angle = Rectangle.Angle Mod 360
                ' Shared bounds such as 22.5 fall in two ranges, and the first matching branch
                ' wins. Mod keeps the sign, so a negative Angle such as -30 matches no range and
                ' the cursor stays unchanged.
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                End If
                OnRefresh = True
            Case PosType.WidthRight
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                End If
                OnRefresh = True
            Case PosType.HeightUp
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                ' Height handles lie a quarter turn from the width handles, so each sector's
                ' cursor is turned a quarter as well: SizeWE at angle 0.
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                End If
                OnRefresh = True
            Case PosType.HeightDown
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                End If
                OnRefresh = True
            ' The axis lines move the whole shape, so the cursor shows movement in every
            ' direction.
            Case PosType.WidthEdge, PosType.HeightEdge
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
            Case PosType.TopEdge
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                ' The top side moves along the height axis, so the cursor is SizeNS at angle 0.
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                End If
                OnRefresh = True
            Case PosType.RightEdge
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                ' The right side moves along the width axis: SizeWE at angle 0, turning with the
                ' angle through the same sectors.
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                End If
                OnRefresh = True
            Case PosType.BottomEdge
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                End If
                OnRefresh = True
            Case PosType.LeftEdge
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Dim Angle = Rectangle.Angle Mod 360
                If (Angle >= 22.5 * 15 AndAlso Angle <= 360) OrElse (Angle >= 0 AndAlso Angle <= 22.5) OrElse (Angle >= 22.5 * 7 AndAlso Angle <= 22.5 * 9) Then
                    View.Panel1.Cursor = Cursors.SizeWE
                ElseIf (Angle >= 22.5 AndAlso Angle <= 22.5 * 3) OrElse (Angle >= 22.5 * 9 AndAlso Angle <= 22.5 * 11) Then
                    View.Panel1.Cursor = Cursors.SizeNWSE
                ElseIf (Angle >= 22.5 * 3 AndAlso Angle <= 22.5 * 5) OrElse (Angle >= 22.5 * 11 AndAlso Angle <= 22.5 * 13) Then
                    View.Panel1.Cursor = Cursors.SizeNS
                ElseIf (Angle >= 22.5 * 5 AndAlso Angle <= 22.5 * 7) OrElse (Angle >= 22.5 * 13 AndAlso Angle <= 22.5 * 15) Then
                    View.Panel1.Cursor = Cursors.SizeNESW
                End If
                OnRefresh = True
        End Select
        ' IsScope is returned whatever PosNum came out, and the caller decides from it.
        Return View.Roi.Item(i).IsScope
    End Function
End Class
End Namespace
