Imports Vision

''' <summary>
''' One named layer of an image's overlays: a list of shapes, each drawn in its own colour.
''' </summary>
Public Class Overlay
    ''' <summary>
    ''' The way a structure is drawn.
    ''' </summary>
    Public Enum DrawType
        Point
        Line
        Polyline
        Polygon
        Curve
        Rectangle
        RotatedRectangle
        Arc
        Arc1
        Oval
        Annulus
    End Enum

    ''' <summary>
    ''' The turning direction of an arc. CCW is the direction of increasing image angle.
    ''' </summary>
    Public Enum Direction
        CW = 0
        CCW = 1
    End Enum

    ''' <summary>
    ''' The direction of an Arc1Contour; each member has the value of its Direction.
    ''' </summary>
    Public Enum Arc_Dir
        顺时针 = Direction.CW
        逆时针 = Direction.CCW
    End Enum

    Public Enum DrawingMode
        none
    End Enum

    ''' <summary>
    ''' The circle through three points: its centre, radius R, the angle in degrees swept from the
    ''' first point to the third through the second, and the direction of that sweep.
    ''' </summary>
    Public Class ArcPass
        Public Center As New PointContour
        Public R As Double
        Public CenterAngle As Double
        Public Arc_Dir As Direction
    End Class

    ''' <summary>
    ''' One drawn item: the shape in obj, how it is drawn and in which colour.
    ''' </summary>
    Public Class OverlayStructure
        Public obj As Object
        Public Type As DrawType
        ''' <summary>
        ''' The handle that the mouse is on, 0 for none.
        ''' </summary>
        Public PosNum As Integer
        Public color As Rgb32Value
        Public Mode As DrawingMode

        Public Sub New(color As Rgb32Value)
            Me.color = color
        End Sub
    End Class

    Public ReadOnly Property Name As String
    Public Property Overlays As Overlays
    Public ReadOnly Property Item As New List(Of OverlayStructure)

    Public Sub New(name As String, overlays As Overlays)
        Me.Name = name
        Me.Overlays = overlays
    End Sub

    ''' <summary>
    ''' Empties the layer and repaints the viewers of its image.
    ''' </summary>
    Public Sub Clear()
        Item.Clear()
        If Overlays IsNot Nothing AndAlso Overlays.Image IsNot Nothing Then Overlays.OnRefreshImage()
    End Sub

#Region "Geometry"
    ''' <summary>
    ''' The direction of the vector v in image coordinates, in radians from 0 to 2π.
    ''' </summary>
    Public Shared Function Angle(v As PointContour) As Double
        Dim a = Math.Atan2(v.Y, v.X)
        Return If(a < 0, a + 2 * Math.PI, a)
    End Function

    ''' <summary>
    ''' The direction from center to p, in radians from 0 to 2π.
    ''' </summary>
    Public Shared Function Angle(center As PointContour, p As PointContour) As Double
        Return Angle(New PointContour(p.X - center.X, p.Y - center.Y))
    End Function

    ''' <summary>
    ''' The point at angle degrees on the oval inscribed in rect.
    ''' </summary>
    Public Shared Function GetArcPoint(rect As RectangleContour, angle As Double) As PointContour
        Dim a = angle * Math.PI / 180
        Return New PointContour(CSng(rect.Center.X + rect.Width / 2 * Math.Cos(a)), CSng(rect.Center.Y + rect.Height / 2 * Math.Sin(a)))
    End Function

    ''' <summary>
    ''' The circle through p1, p2 and p3. False when the points lie on one line.
    ''' </summary>
    Public Shared Function GetCenter(p1 As PointContour, p2 As PointContour, p3 As PointContour, ByRef info As ArcPass) As Boolean
        Dim d = 2 * (CDbl(p1.X) * (p2.Y - p3.Y) + CDbl(p2.X) * (p3.Y - p1.Y) + CDbl(p3.X) * (p1.Y - p2.Y))
        If Math.Abs(d) < 0.000001 Then Return False
        Dim s1 = CDbl(p1.X) ^ 2 + CDbl(p1.Y) ^ 2, s2 = CDbl(p2.X) ^ 2 + CDbl(p2.Y) ^ 2, s3 = CDbl(p3.X) ^ 2 + CDbl(p3.Y) ^ 2
        info.Center = New PointContour(CSng((s1 * (p2.Y - p3.Y) + s2 * (p3.Y - p1.Y) + s3 * (p1.Y - p2.Y)) / d),
                                       CSng((s1 * (p3.X - p2.X) + s2 * (p1.X - p3.X) + s3 * (p2.X - p1.X)) / d))
        info.R = GetDistance(info.Center, p1)
        Dim a1 = Angle(info.Center, p1) * 180 / Math.PI
        Dim toMid = (Angle(info.Center, p2) * 180 / Math.PI - a1 + 360) Mod 360
        Dim toEnd = (Angle(info.Center, p3) * 180 / Math.PI - a1 + 360) Mod 360
        If toMid <= toEnd Then
            info.Arc_Dir = Direction.CCW
            info.CenterAngle = toEnd
        Else
            info.Arc_Dir = Direction.CW
            info.CenterAngle = 360 - toEnd
        End If
        Return True
    End Function
#End Region

#Region "Draw"
    ''' <summary>
    ''' Draws item in its colour. (x, y) is the image point drawn at the origin of g, and zoom is
    ''' the number of g units to an image pixel.
    ''' </summary>
    Public Sub Draw(g As Graphics, item As OverlayStructure, x As Double, y As Double, zoom As Double)
        If item Is Nothing OrElse item.obj Is Nothing Then Return
        Dim map = Function(px As Double, py As Double) New PointF(CSng((px - x) * zoom), CSng((py - y) * zoom))
        Dim toPoints = Function(list As List(Of PointContour)) list.Select(Function(p) map(p.X, p.Y)).ToArray()
        Dim z = CSng(zoom)
        Using pen As New Pen(item.color.Color)
            Select Case item.Type
                Case DrawType.Point
                    Dim p As PointContour = item.obj
                    Dim c = map(p.X, p.Y)
                    Select Case p.symbol
                        Case PointContour.PointSymbolType.Pixel
                            Using brush As New SolidBrush(item.color.Color)
                                g.FillRectangle(brush, c.X, c.Y, Math.Max(z, 1), Math.Max(z, 1))
                            End Using
                        Case Else
                            g.DrawLine(pen, c.X - 5, c.Y, c.X + 5, c.Y)
                            g.DrawLine(pen, c.X, c.Y - 5, c.X, c.Y + 5)
                            If p.symbol = PointContour.PointSymbolType.Positioning Then g.DrawEllipse(pen, c.X - 4, c.Y - 4, 8, 8)
                    End Select
                Case DrawType.Line
                    Dim l As LineContour = item.obj
                    g.DrawLine(pen, map(l.Start.X, l.Start.Y), map(l.End.X, l.End.Y))
                Case DrawType.Polyline
                    Dim pts = toPoints(CType(item.obj, OpenClosedContour).Points)
                    If pts.Length > 1 Then g.DrawLines(pen, pts)
                Case DrawType.Polygon
                    Dim pts = toPoints(CType(item.obj, OpenClosedContour).Points)
                    If pts.Length > 1 Then g.DrawPolygon(pen, pts)
                Case DrawType.Curve
                    Dim pts = toPoints(CType(item.obj, OpenClosedContour).Points)
                    If pts.Length > 1 Then g.DrawCurve(pen, pts)
                Case DrawType.Rectangle
                    Dim r As RectangleContour = item.obj
                    Dim c = map(r.Left, r.Top)
                    g.DrawRectangle(pen, c.X, c.Y, r.Width * z, r.Height * z)
                Case DrawType.RotatedRectangle
                    Dim r As RotatedRectangleContour = item.obj
                    g.DrawPolygon(pen, toPoints(New List(Of PointContour) From {
                        r(RotatedRectangleContour.PosType.LeftUp), r(RotatedRectangleContour.PosType.RightUp),
                        r(RotatedRectangleContour.PosType.RightDown), r(RotatedRectangleContour.PosType.LeftDown)}))
                Case DrawType.Arc
                    Dim a As ArcContour = item.obj
                    Dim c = map(a.Center.X - a.Radius, a.Center.Y - a.Radius)
                    If a.Radius > 0 AndAlso a.SweepAngle <> 0 Then g.DrawArc(pen, c.X, c.Y, 2 * a.Radius * z, 2 * a.Radius * z, a.StartAngle, a.SweepAngle)
                Case DrawType.Arc1
                    Dim pts = toPoints(Arc1Points(item.obj))
                    If pts.Length > 1 Then g.DrawLines(pen, pts)
                Case DrawType.Oval
                    Dim o As OvalContour = item.obj
                    Dim c = map(o.Center.X - o.Width / 2, o.Center.Y - o.Height / 2)
                    g.DrawEllipse(pen, c.X, c.Y, o.Width * z, o.Height * z)
                Case DrawType.Annulus
                    Dim a As AnnulusContour = item.obj
                    ' The sweep runs from StartAngle to EndAngle, past 360 when EndAngle is below
                    ' StartAngle; equal angles give the full ring.
                    Dim sweep = (a.EndAngle - a.StartAngle + 360) Mod 360
                    If sweep = 0 Then sweep = 360
                    For Each radius In {a.InnerRadius, a.OuterRadius}
                        Dim c = map(a.Center.X - radius, a.Center.Y - radius)
                        If radius > 0 Then g.DrawArc(pen, c.X, c.Y, 2 * radius * z, 2 * radius * z, a.StartAngle, sweep)
                    Next
                    If sweep < 360 Then
                        For Each edge In {a.Line(AnnulusContour.PosType.StartLine), a.Line(AnnulusContour.PosType.EndLine)}
                            g.DrawLine(pen, map(edge.Start.X, edge.Start.Y), map(edge.End.X, edge.End.Y))
                        Next
                    End If
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' The points of an Arc1Contour, one a degree. The centre type turns about MidPoint from
    ''' StartPoint to EndPoint in its direction, its radius going from the start's to the end's;
    ''' the three-point type runs on the circle through its points. Circle adds whole turns.
    ''' </summary>
    Friend Shared Function Arc1Points(arc As Arc1Contour) As List(Of PointContour)
        Dim result As New List(Of PointContour)
        Dim center As PointContour, r1, r2, sweep As Double, dir As Direction
        If arc.Type = Arc1Contour.ArcType.Center Then
            center = arc.MidPoint
            r1 = GetDistance(center, arc.StartPoint)
            r2 = GetDistance(center, arc.EndPoint)
            dir = arc.ArcDir
            sweep = (Angle(center, arc.EndPoint) - Angle(center, arc.StartPoint)) * 180 / Math.PI
            If dir = Direction.CW Then sweep = -sweep
            sweep = (sweep + 360) Mod 360
        Else
            Dim info As New ArcPass
            If Not GetCenter(arc.StartPoint, arc.MidPoint, arc.EndPoint, info) Then
                result.AddRange({arc.StartPoint, arc.MidPoint, arc.EndPoint})
                Return result
            End If
            center = info.Center : r1 = info.R : r2 = info.R : sweep = info.CenterAngle : dir = info.Arc_Dir
        End If
        Dim a1 = Angle(center, arc.StartPoint) * 180 / Math.PI
        Dim total = sweep + arc.Circle * 360
        Dim steps = Math.Max(1, CInt(Math.Ceiling(total)))
        For i = 0 To steps
            Dim t = total * i / steps
            Dim r = If(t >= sweep, r2, r1 + (r2 - r1) * If(sweep = 0, 1, t / sweep))
            Dim a = (a1 + If(dir = Direction.CCW, t, -t)) * Math.PI / 180
            result.Add(New PointContour(CSng(center.X + r * Math.Cos(a)), CSng(center.Y + r * Math.Sin(a))))
        Next
        Return result
    End Function
#End Region
End Class
