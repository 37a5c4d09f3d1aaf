' Defines an annular-sector region of interest (a centre point, an inner and an outer radius, and
' a start and an end angle in degrees) and the mouse handlers that let an ImageViewer create and
' edit one interactively. Creation runs in order: MouseDown adds a zero-size annulus and raises
' IsAdding on both the item and the ROI collection, MouseMove grows it while those flags are set,
' and MouseUp clears them and discards it if it never grew. Editing runs in order: CheckEx
' hit-tests a handle into EditObj.PosNum, MouseDownSelection records the grab point or line for
' that handle, and MouseMoveSelection reshapes the annulus. Each shape change is reported through
' OnRoiChanged.
Imports System.Drawing

Namespace Vision
    Public NotInheritable Class AnnulusContour : Inherits Shape

        ''' <summary>圓心座標點物件。</summary>
        Public Property Center As New PointContour
        ''' <summary>內半徑長度。</summary>
        Public Property InnerRadius As Single
        ''' <summary>外半徑長度。</summary>
        Public Property OuterRadius As Single
        ''' <summary>起始角度，正東方為0度，單位：度(Degree)，順時針為正，逆時針為負。</summary>
        Public Property StartAngle As Single
        ''' <summary>結束角度，正東方為0度，單位：度(Degree)，順時針為正，逆時針為負。</summary>
        Public Property EndAngle As Single
        ''' <summary>角度間隔，用於創建連線之角度間隔度數</summary>
        Public Property IntervalAngle As Single = 10.0

        ''' <summary>依據圓心及內外半徑與夾角創建連續圓弧。</summary>
        Public Sub New()
            Center.X = 0.0
            Center.Y = 0.0
            InnerRadius = 50.0
            OuterRadius = 100.0
            StartAngle = 0.0
            EndAngle = 360.0
        End Sub
        ''' <summary>依據圓心及內外半徑與夾角創建連續圓弧。</summary>
        ''' <param name="center">圓心座標點。</param>
        ''' <param name="innerRadius">內半徑長度。</param>
        ''' <param name="outerRadius">外半徑長度。</param>
        ''' <param name="startAngle">起始角度，正東方為0度，單位：度(Degree)，順時針為正，逆時針為負。</param>
        ''' <param name="endAngle">結束角度，正東方為0度，單位：度(Degree)，順時針為正，逆時針為負。</param>
        Public Sub New(center As PointContour, innerRadius As Single, outerRadius As Single, startAngle As Single, endAngle As Single)
            ' The centre coordinates are copied one by one instead of assigning the caller's
            ' point, so later moves of this annulus do not change the caller's PointContour.
            Me.Center.X = center.X
            Me.Center.Y = center.Y
            Me.InnerRadius = innerRadius
            Me.OuterRadius = outerRadius
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub
        ''' <summary>依據圓心及內外半徑創建整圓環。</summary>
        ''' <param name="center">圓心座標點。</param>
        ''' <param name="innerRadius">內半徑長度。</param>
        ''' <param name="outerRadius">外半徑長度。</param>
        Public Sub New(center As PointContour, innerRadius As Single, outerRadius As Single)
            Me.Center.X = center.X
            Me.Center.Y = center.Y
            Me.InnerRadius = innerRadius
            Me.OuterRadius = outerRadius
            ' A full ring runs from 0 to 360 degrees, the same span the parameterless constructor
            ' uses.
            Me.StartAngle = 0
            Me.EndAngle = 360
        End Sub
        ''' <summary>從某一個已存在圓環創建一個新圓環。</summary>
        ''' <param name="Annulus">已存在之圓環物件。</param>
        Public Sub New(Annulus As AnnulusContour)
            Me.Center.X = Annulus.Center.X
            Me.Center.Y = Annulus.Center.Y
            Me.InnerRadius = Annulus.InnerRadius
            Me.OuterRadius = Annulus.OuterRadius
            Me.StartAngle = Annulus.StartAngle
            Me.EndAngle = Annulus.EndAngle
            Me.IntervalAngle = Annulus.IntervalAngle
        End Sub
        ''' <summary>將所有點物件依據傳入之X, Y值進行平移，若傳入負數時，會往反方向做平移運動。</summary>
        ''' <param name="dx">X軸方向平移值。</param>
        ''' <param name="dy">Y軸方向平移值。</param>
        Public Overrides Sub Move(dx As Single, dy As Single)
            ' Radii and angles are measured from the centre, so shifting the centre alone moves
            ' the whole annulus.
            Center.X += dx
            Center.Y += dy
        End Sub
        ''' <summary>直接移動到指定座標上。</summary>
        ''' <param name="dx">X軸指定平移座標點。</param>
        ''' <param name="dy">Y軸指定平移座標點。</param>
        Public Overrides Sub MoveTo(dx As Single, dy As Single)
            Center.X = dx
            Center.Y = dy
        End Sub
        ''' <summary>複製一個與此物件元件完全一樣的新圖形元件。</summary>
        ''' <returns>新圖形元件</returns>
        Public Overrides Function Clone() As Shape
            ' Goes through the copy constructor, so the clone gets its own centre point and keeps
            ' IntervalAngle.
            Return New AnnulusContour(Me)
        End Function

        Public Overrides Function ToString() As String
            Return "環型輪廓物件"
        End Function

        ''' <summary>
        ''' Returns the radial segment from the inner to the outer radius at StartAngle or EndAngle;
        ''' dividing by 180/π converts degrees to radians. For example, centre (0,0), inner 50,
        ''' outer 100 and StartAngle 90 give StartLine from about (0,50) to (0,100). Any other
        ''' PosType returns a new, unset LineContour.
        ''' </summary>
        Default Public ReadOnly Property Line(Type As PosType) As LineContour
            Get
                Dim result As New LineContour
                Select Case Type
                    Case PosType.StartLine
                        result.Start.X = CSng(Me.Center.X + Me.InnerRadius * Math.Cos(Me.StartAngle / (180 / Math.PI)))
                        result.Start.Y = CSng(Me.Center.Y + Me.InnerRadius * Math.Sin(Me.StartAngle / (180 / Math.PI)))
                        result.End.X = CSng(Me.Center.X + Me.OuterRadius * Math.Cos(Me.StartAngle / (180 / Math.PI)))
                        result.End.Y = CSng(Me.Center.Y + Me.OuterRadius * Math.Sin(Me.StartAngle / (180 / Math.PI)))
                    Case PosType.EndLine
                        result.Start.X = CSng(Me.Center.X + Me.InnerRadius * Math.Cos(Me.EndAngle / (180 / Math.PI)))
                        result.Start.Y = CSng(Me.Center.Y + Me.InnerRadius * Math.Sin(Me.EndAngle / (180 / Math.PI)))
                        result.End.X = CSng(Me.Center.X + Me.OuterRadius * Math.Cos(Me.EndAngle / (180 / Math.PI)))
                        result.End.Y = CSng(Me.Center.Y + Me.OuterRadius * Math.Sin(Me.EndAngle / (180 / Math.PI)))
                End Select
                Return result
            End Get
        End Property


        ''' <summary>
        ''' Identifies the handle under the mouse: the centre, the two radial lines, the four corner
        ''' points where each radius meets each angle, the inner and outer arcs, and Mid. The edit
        ''' handlers treat Mid the same as Center.
        ''' </summary>
        Enum PosType
            None
            Center
            StartLine
            EndLine
            InnerStart
            InnerEnd
            OuterStart
            OuterEnd
            Inner
            Outer
            Mid
        End Enum

        Friend Shared Sub MouseDown(View As ImageViewer)
            ' Creation needs a loaded image and a display buffer, and only one shape may be added
            ' at a time.
            If View.Image Is Nothing OrElse View.Image._image Is Nothing Then Exit Sub
            If (View.Panel1.ImgBuffer Is Nothing) Then Exit Sub
            If View.Roi.IsAdding Then Exit Sub
            ' Converts the panel mouse position to image coordinates: visible-region offset plus
            ' the mouse position divided by zoom. For example, imgRect.X 100, mouse X 40 and Zoom
            ' 2 give 120.
            Dim PosX As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim PosY As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            View.Roi.InitPoint.X = PosX
            View.Roi.InitPoint.Y = PosY
            ' Starts with both radii at zero and a full 360-degree span; MouseMove sets the radii
            ' while the button is held.
            Dim c As New AnnulusContour(View.Roi.InitPoint, 0, 0)

            View.Roi.Add(c)

            ' Count - 1 addresses the annulus just added, since Add appends it to the end.
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            ' Both flags must be set: MouseMove grows the item whose IsAdding is true, and MouseUp
            ' acts only while the collection flag is true.
            View.Roi.IsAdding = True
        End Sub

        ''' <summary>
        ''' Records where the grabbed handle starts, as a reference for the edit that follows.
        ''' </summary>
        Friend Shared Sub MouseDownSelection(View As ImageViewer, i As Integer)
            Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case AnnulusContour.PosType.InnerStart
                    ' The corner handles lie where a radius meets an angle; here dividing by 180
                    ' and multiplying by π is the same degree-to-radian conversion the Line
                    ' indexer uses.
                    Dim innerStartPoint As New PointContour With {
                        .X = obj.Center.X + obj.InnerRadius * Math.Cos(obj.StartAngle / 180.0 * Math.PI),
                        .Y = obj.Center.Y + obj.InnerRadius * Math.Sin(obj.StartAngle / 180.0 * Math.PI)
                    }
                    View.Roi.InitPoint.X = innerStartPoint.X
                    View.Roi.InitPoint.Y = innerStartPoint.Y
                Case AnnulusContour.PosType.InnerEnd
                    Dim innerEndPoint As New PointContour With {
                        .X = obj.Center.X + obj.InnerRadius * Math.Cos(obj.EndAngle / 180.0 * Math.PI),
                        .Y = obj.Center.Y + obj.InnerRadius * Math.Sin(obj.EndAngle / 180.0 * Math.PI)
                    }
                    View.Roi.InitPoint.X = innerEndPoint.X
                    View.Roi.InitPoint.Y = innerEndPoint.Y
                Case AnnulusContour.PosType.OuterStart
                    Dim outerStartPoint As New PointContour With {
                        .X = obj.Center.X + obj.OuterRadius * Math.Cos(obj.StartAngle / 180.0 * Math.PI),
                        .Y = obj.Center.Y + obj.OuterRadius * Math.Sin(obj.StartAngle / 180.0 * Math.PI)
                    }
                    View.Roi.InitPoint.X = outerStartPoint.X
                    View.Roi.InitPoint.Y = outerStartPoint.Y
                Case AnnulusContour.PosType.OuterEnd
                    Dim outerEndPoint As New PointContour With {
                        .X = obj.Center.X + obj.OuterRadius * Math.Cos(obj.EndAngle / 180.0 * Math.PI),
                        .Y = obj.Center.Y + obj.OuterRadius * Math.Sin(obj.EndAngle / 180.0 * Math.PI)
                    }
                    View.Roi.InitPoint.X = outerEndPoint.X
                    View.Roi.InitPoint.Y = outerEndPoint.Y
                ' The centre, both arcs and Mid all take the centre as their reference point.
                Case AnnulusContour.PosType.Center, AnnulusContour.PosType.Inner, AnnulusContour.PosType.Outer, AnnulusContour.PosType.Mid
                    View.Roi.InitPoint.X = obj.Center.X
                    View.Roi.InitPoint.Y = obj.Center.Y
                Case AnnulusContour.PosType.StartLine
                    ' A clone is stored, so later edits to the annulus do not change the recorded
                    ' start line.
                    View.Roi.InitLine = obj.Line(AnnulusContour.PosType.StartLine).Clone
                Case AnnulusContour.PosType.EndLine
                    View.Roi.InitLine = obj.Line(AnnulusContour.PosType.EndLine).Clone
            End Select
        End Sub

        Friend Shared Sub MouseUp(View As ImageViewer)
            If View.Image Is Nothing OrElse View.Image._image Is Nothing Then Exit Sub
            If (View.Panel1.ImgBuffer Is Nothing) Then Exit Sub
            ' Without a creation started by MouseDown there is nothing to finish.
            If View.Roi.IsAdding = False Then Exit Sub
            View.Roi.Item(View.Roi.Count - 1).IsAdding = False
            ' An outer radius still at zero means the mouse was released without dragging, so the
            ' empty annulus is removed instead of being kept as a point.
            If DirectCast(View.Roi.Item(View.Roi.Count - 1).Shape, AnnulusContour).OuterRadius = 0 Then
                View.Roi.Item.RemoveAt(View.Roi.Count - 1)
            End If
            ' Cleared in every case, so the next MouseDown can start a new shape.
            View.Roi.IsAdding = False
        End Sub

        Friend Shared Sub MouseMove(View As ImageViewer)
            ' Only the first item flagged as being added is examined; the loop exits there even if
            ' that item is not an annulus.
            For j = 0 To View.Roi.Count - 1
                If View.Roi.Item(j).IsAdding Then
                    If View.Roi.Item(j).Type = Contour.ContourType.Annulus Then
                        Dim annulusObj As AnnulusContour = View.Roi.Item(j).EditObj.obj
                        Dim p2 As PointContour = New PointContour With {
                            .X = View.Panel1.imgRect.X + CInt((View.LabelPoint.X + View.MouseOffset.X) / View.Zoom),
                            .Y = View.Panel1.imgRect.Y + CInt((View.LabelPoint.Y + View.MouseOffset.Y) / View.Zoom)
                        }
                        ' The drag sets the outer radius to the distance from the centre to the
                        ' mouse, and the inner radius follows at one third of it. For example, a
                        ' mouse 30 right and 40 below the centre gives an outer radius of 50 and
                        ' an inner radius of about 16.67.
                        annulusObj.OuterRadius = GetDistance(p2, annulusObj.Center)
                        annulusObj.InnerRadius = annulusObj.OuterRadius / 3
                        View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                    End If
                    Exit For
                End If
            Next
        End Sub

        Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
            Select Case View.Roi.Item(i).EditObj.PosNum
                ' Dragging the centre or Mid moves the whole annulus, because the centre is set to
                ' the mouse position mapped into image coordinates.
                Case AnnulusContour.PosType.Center, AnnulusContour.PosType.Mid'choose center
                    Dim Annulus As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    Annulus.Center.X = p1.X
                    Annulus.Center.Y = p1.Y
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.InnerStart
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    ' The angle from the centre to the mouse is converted from radians to degrees
                    ' and becomes the new start angle, and the distance becomes the new inner
                    ' radius.
                    obj.StartAngle = Overlay.Angle(obj.Center, p1) * (180 / Math.PI)
                    obj.InnerRadius = GetDistance(p1, obj.Center)
                    ' Keeps the inner radius no larger than the outer by pushing the outer radius
                    ' out. For example, inner 50 and outer 100 dragged to a distance of 120 give
                    ' 120 for both.
                    If obj.InnerRadius > obj.OuterRadius Then obj.OuterRadius = obj.InnerRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.InnerEnd
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    obj.EndAngle = Overlay.Angle(obj.Center, p1) * (180 / Math.PI)
                    obj.InnerRadius = GetDistance(p1, obj.Center)
                    If obj.InnerRadius > obj.OuterRadius Then obj.OuterRadius = obj.InnerRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.OuterStart
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    obj.StartAngle = Overlay.Angle(obj.Center, p1) * (180 / Math.PI)
                    obj.OuterRadius = GetDistance(p1, obj.Center)
                    ' When the outer handle is dragged inside the inner radius, the inner radius
                    ' shrinks to match, so the ring collapses to zero width instead of inverting.
                    If obj.OuterRadius < obj.InnerRadius Then obj.InnerRadius = obj.OuterRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.OuterEnd
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    obj.EndAngle = Overlay.Angle(obj.Center, p1) * (180 / Math.PI)
                    obj.OuterRadius = GetDistance(p1, obj.Center)
                    If obj.OuterRadius < obj.InnerRadius Then obj.InnerRadius = obj.OuterRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.Inner
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    ' The arc handles use LabelPoint without MouseOffset, unlike the corner and
                    ' line handles; only the radius changes, and the angles stay as they are.
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X, View.LabelPoint.Y, PointContour.PointSymbolType.Cross))
                    obj.InnerRadius = GetDistance(p1, obj.Center)
                    If obj.InnerRadius > obj.OuterRadius Then obj.OuterRadius = obj.InnerRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.Outer
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p1 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X, View.LabelPoint.Y, PointContour.PointSymbolType.Cross))
                    obj.OuterRadius = GetDistance(p1, obj.Center)
                    If obj.OuterRadius < obj.InnerRadius Then obj.InnerRadius = obj.OuterRadius
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.StartLine
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p2 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    ' Dragging a radial line only rotates it; both radii stay as they are.
                    obj.StartAngle = Overlay.Angle(obj.Center, p2) * (180 / Math.PI)
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
                Case AnnulusContour.PosType.EndLine
                    Dim obj As AnnulusContour = View.Roi.Item(i).EditObj.obj
                    Dim p2 As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    obj.EndAngle = Overlay.Angle(obj.Center, p2) * (180 / Math.PI)
                    View.OnRoiChanged(Contour.ContoursChangedAction.[Change])
            End Select
        End Sub

        Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
            ' CheckDistance decides which handle, if any, the point is on. The result stays in
            ' PosNum for the MouseDownSelection and MouseMoveSelection calls that follow.
            View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case AnnulusContour.PosType.Center, AnnulusContour.PosType.Mid
                    ' A hit is highlighted in the complementary colour of the image under the
                    ' shape. A move cursor marks translation, and a cross cursor marks handles
                    ' that resize or rotate.
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    View.Panel1.Cursor = Cursors.SizeAll
                    ' OnRefresh is ByRef and is only ever set to True, so the caller can gather
                    ' redraw requests across several shapes.
                    OnRefresh = True
                Case AnnulusContour.PosType.InnerStart, AnnulusContour.PosType.InnerEnd, AnnulusContour.PosType.OuterStart, AnnulusContour.PosType.OuterEnd, AnnulusContour.PosType.Inner, AnnulusContour.PosType.Outer, AnnulusContour.PosType.StartLine, AnnulusContour.PosType.EndLine
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    View.Panel1.Cursor = Cursors.Cross
                    OnRefresh = True
            End Select
            ' The return value is the item's IsScope flag, not whether a handle was hit.
            Return View.Roi.Item(i).IsScope
        End Function
    End Class
End Namespace
