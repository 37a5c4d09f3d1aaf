' Models an axis-aligned oval by its center, full width and full height, and supplies the mouse
' handling an image viewer uses to draw and edit such ovals as ROI items. MouseDown stores an
' image-space anchor in the viewer's InitPoint and appends a zero-size oval flagged as being
' added. MouseMove then stretches that oval so the anchor and the pointer become opposite corners
' of its bounding box, and MouseUp clears the flags and discards the oval if a side is still zero.
' For an existing oval, CheckEx records which handle is under the pointer, MouseDownSelection
' copies that handle's position into InitPoint, and MouseMoveSelection moves the center or resizes
' the oval symmetrically about it.
Namespace Vision
Public NotInheritable Class OvalContour
    Inherits Shape
    ''' <summary>
    ''' Each constructor creates a separate PointContour here, so a copied oval never shares its
    ''' center with its source. Move and MoveTo change this object in place.
    ''' </summary>
    Public Center As PointContour
    Public Width As Single
    Public Height As Single
    Public Sub New()
        'Default constructor
        Center = New PointContour
    End Sub

    ''' <summary>
    ''' x and y give the center, not the top-left corner. Left and Top subtract half of each extent
    ''' from them.
    ''' </summary>
    Public Sub New(x As Single, y As Single, Width As Single, Height As Single)
        'Constructor
        Center = New PointContour()
        Center.X = x
        Center.Y = y
        Me.Width = Width
        Me.Height = Height
    End Sub

    ''' <summary>
    ''' Only the coordinates are copied, so later changes to Point do not move this oval.
    ''' </summary>
    Public Sub New(Point As PointContour, Width As Single, Height As Single)
        'Constructor
        Center = New PointContour()
        Center.X = Point.X
        Center.Y = Point.Y
        Me.Width = Width
        Me.Height = Height
    End Sub

    ''' <summary>
    ''' Clone relies on this constructor, which gives the copy its own center instance.
    ''' </summary>
    Public Sub New(Oval As OvalContour)
        'Constructor
        Center = New PointContour()
        Center.X = Oval.Center.X
        Center.Y = Oval.Center.Y
        Me.Width = Oval.Width
        Me.Height = Oval.Height
    End Sub
    ''' <summary>
    ''' For example, with a center X of 100 and a Width of 40, Left returns 80.
    ''' </summary>
    Public ReadOnly Property Left As Single
        Get
            Return Center.X - Me.Width / 2
        End Get
    End Property
    Public ReadOnly Property Top As Single
        Get
            Return Center.Y - Me.Height / 2
        End Get
    End Property
    Public Enum PosType
        None
        Center
        LeftUp
        RightUp
        RightDown
        LeftDown
        Left
        Right
        Top
        Bottom
    End Enum
    ''' <summary>
    ''' Each handle lies half a width or half a height from the center. With a center of (100, 50),
    ''' Width 40 and Height 20, RightDown is (120, 60) and Top is (100, 40). PosType.None matches no
    ''' case and returns an untouched new PointContour.
    ''' </summary>
    Default Public ReadOnly Property Point(Type As PosType) As PointContour
        Get
            Dim Result As New PointContour
            Select Case Type
                Case PosType.Center
                    Result.X = Center.X
                    Result.Y = Center.Y
                Case PosType.LeftUp
                    Result.X = Center.X - Me.Width / 2
                    Result.Y = Center.Y - Me.Height / 2
                Case PosType.RightUp
                    Result.X = Center.X + Me.Width / 2
                    Result.Y = Center.Y - Me.Height / 2
                Case PosType.RightDown
                    Result.X = Center.X + Me.Width / 2
                    Result.Y = Center.Y + Me.Height / 2
                Case PosType.LeftDown
                    Result.X = Center.X - Me.Width / 2
                    Result.Y = Center.Y + Me.Height / 2
                Case PosType.Left
                    Result.X = Center.X - Me.Width / 2
                    Result.Y = Center.Y
                Case PosType.Right
                    Result.X = Center.X + Me.Width / 2
                    Result.Y = Center.Y
                Case PosType.Top
                    Result.X = Center.X
                    Result.Y = Center.Y - Me.Height / 2
                Case PosType.Bottom
                    Result.X = Center.X
                    Result.Y = Center.Y + Me.Height / 2
            End Select
            Return Result
        End Get
    End Property
    Public ReadOnly Property Rectangle As RectangleContour
        Get
            Return New RectangleContour(Center, Me.Width, Me.Height)
        End Get
    End Property
    ''' <summary>
    ''' Unlike the constructors, this keeps the existing Center instance and overwrites its
    ''' coordinates.
    ''' </summary>
    Public Sub Initialize(x As Double, y As Single, Width As Single, Height As Single)
        center.X = x
        center.Y = y
        Me.Width = Width
        Me.Height = Height
    End Sub
    ''' <summary>
    ''' Shifts only the center, so the size is kept.
    ''' </summary>
    Public Overrides Sub Move(dx As Single, dy As Single)
        Center.X += dx
        Center.Y += dy
    End Sub
    ''' <summary>
    ''' Despite the parameter names, the values are the new absolute center, not offsets.
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Center.X = dx
        Center.Y = dy
    End Sub
    Public Overrides Function Clone() As Shape
        Return New OvalContour(Me)
    End Function
    Public Overrides Function ToString() As String
        Return "Oval"
    End Function
#Region "MouseHandle"
    Friend Shared Sub MouseDown(View As Vision.ImageViewer)
        ' Does nothing until an image and its display buffer exist.
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing Then
            ' While an oval is already being drawn, a further press adds nothing.
            If View.Roi.IsAdding = False Then
                ' Converts panel pixels to image pixels by dividing by Zoom and adding the visible
                ' region's origin. With imgRect.X 10, a mouse X of 50 and Zoom 2, ix is 10 + 25 =
                ' 35.
                Dim ix As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
                Dim iy As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
                View.Roi.InitPoint.X = ix
                View.Roi.InitPoint.Y = iy
                ' Starts at zero size at the anchor, and MouseMove grows it from there.
                Dim oval As New OvalContour(View.Roi.InitPoint.X, View.Roi.InitPoint.Y, 0, 0)
                View.Roi.Add(oval)
                ' Using Count - 1 depends on Add placing the new item last.
                View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
                View.Roi.Item(View.Roi.Count - 1).IsAdding = True
                View.Roi.IsAdding = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only Center and the four edge handles set InitPoint. Corner or None values leave the
    ''' previous anchor unchanged.
    ''' </summary>
    Friend Shared Sub MouseDownSelection(View As Vision.ImageViewer, i As Integer)
        Dim Oval As OvalContour = CType(View.Roi.Item(i).EditObj.obj, OvalContour)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Center
                View.Roi.InitPoint.X = Oval.Center.X
                View.Roi.InitPoint.Y = Oval.Center.Y
            Case PosType.Left  '边界编辑-Left
                View.Roi.InitPoint.X = Oval.Point(OvalContour.PosType.Left).X
                View.Roi.InitPoint.Y = Oval.Point(OvalContour.PosType.Left).Y
            Case PosType.Right  '边界编辑-Right
                View.Roi.InitPoint.X = Oval.Point(OvalContour.PosType.Right).X
                View.Roi.InitPoint.Y = Oval.Point(OvalContour.PosType.Right).Y
            Case PosType.Top  '边界编辑-Top
                View.Roi.InitPoint.X = Oval.Point(OvalContour.PosType.Top).X
                View.Roi.InitPoint.Y = Oval.Point(OvalContour.PosType.Top).Y
            Case PosType.Bottom  '边界编辑-Bottom
                View.Roi.InitPoint.X = Oval.Point(OvalContour.PosType.Bottom).X
                View.Roi.InitPoint.Y = Oval.Point(OvalContour.PosType.Bottom).Y
        End Select
    End Sub
    Friend Shared Sub MouseUp(View As Vision.ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso View.Panel1.ImgBuffer IsNot Nothing Then
            ' Ends the drawing begun in MouseDown and targets the last item, which that call
            ' appended.
            If View.Roi.IsAdding = True Then
                View.Roi.Item(View.Roi.Count - 1).IsAdding = False
                Dim Oval As OvalContour = CType(View.Roi.Item(View.Roi.Count - 1).Shape, OvalContour)
                ' A click without a drag leaves a zero width or height, so that oval is removed
                ' instead of kept.
                If Oval.Width = 0 OrElse Oval.Height = 0 Then
                    View.Roi.Item.RemoveAt(View.Roi.Count - 1)
                End If
                View.Roi.IsAdding = False
            End If
        End If
    End Sub
    Friend Shared Sub MouseMove(View As Vision.ImageViewer)
        ' Only the first item flagged as adding is updated. If that item is not an oval, the
        ' method leaves without looking further.
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding = True Then
                If View.Roi.Item(i).Type <> Contour.ContourType.Oval Then
                    Exit Sub
                End If
                Dim Oval As OvalContour = CType(View.Roi.Item(i).EditObj.obj, OvalContour)
                Dim P As New PointContour
                P.X = View.Panel1.imgRect.X + CInt((View.LabelPoint.X + View.MouseOffset.X) / View.Zoom)
                P.Y = View.Panel1.imgRect.Y + CInt((View.LabelPoint.Y + View.MouseOffset.Y) / View.Zoom)
                ' The center is the midpoint of anchor and pointer, and Abs keeps the sizes
                ' positive for any drag direction. With an anchor of (10, 10) and a pointer at (4,
                ' 30), dx is -6 and dy is 20, giving a center of (7, 20), Width 6 and Height 20.
                Dim dx As Single = P.X - View.Roi.InitPoint.X
                Dim dy As Single = P.Y - View.Roi.InitPoint.Y
                Oval.Center.X = View.Roi.InitPoint.X + dx / 2
                Oval.Center.Y = View.Roi.InitPoint.Y + dy / 2
                Oval.Width = Math.Abs(dx)
                Oval.Height = Math.Abs(dy)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Exit Sub
            End If
        Next
    End Sub
    Friend Shared Sub MouseMoveSelection(View As Vision.ImageViewer, i As Integer)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Center
                Dim Oval As OvalContour = CType(View.Roi.Item(i).EditObj.obj, OvalContour)
                ' The Center handle sets the center straight to the pointer's image position.
                ' Because it uses the pointer position rather than an offset from InitPoint, the
                ' center jumps to the pointer.
                Dim mt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X,
                                                                                 View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Oval.Center.X = mt.X
                Oval.Center.Y = mt.Y
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.Left, PosType.Right
                Dim Oval As OvalContour = CType(View.Roi.Item(i).EditObj.obj, OvalContour)
                Dim mt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X,
                                                                                 View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' Resizing stays symmetric about the center. With a center X of 100 and the
                ' pointer at 130, Width becomes 60, and dragging past the center still yields a
                ' positive width.
                Oval.Width = Math.Abs(mt.X - Oval.Center.X) * 2
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.Top, PosType.Bottom
                Dim Oval As OvalContour = CType(View.Roi.Item(i).EditObj.obj, OvalContour)
                Dim mt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X,
                                                                                 View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Oval.Height = Math.Abs(mt.Y - Oval.Center.Y) * 2
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub
    Friend Shared Function CheckEx(View As Vision.ImageViewer, i As Integer, Point As PointContour,
                                       ByRef OnRefresh As Boolean) As Boolean
        ' PosNum is stored here so that MouseDownSelection and MouseMoveSelection later know which
        ' handle is being dragged.
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Center
                ' Each recognised handle gets the highlight color and a cursor, and OnRefresh is
                ' set. For any other position OnRefresh keeps the value the caller passed.
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
            Case PosType.Left, PosType.Right
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.Top, PosType.Bottom
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
        End Select
        ' The result is the item's IsScope flag, whether or not a handle was hit.
        Return View.Roi.Item(i).IsScope
    End Function
#End Region
End Class
End Namespace
