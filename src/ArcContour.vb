' Defines an editable arc region stored as a centre, a radius, and a start and sweep angle in
' degrees, with the mouse handlers that create and edit it. MouseDown places a zero-radius arc
' with a 180-degree sweep at the click and flags it as adding. MouseMove sets the radius to the
' pointer's distance from the centre. MouseUp ends adding and drops the arc if the radius or sweep
' is zero. For existing arcs, CheckEx stores the handle under the pointer, MouseDownSelection
' records its position, and MouseMoveSelection moves the centre or re-aims one end while the other
' end angle stays fixed.
#Region "Imports"

Imports System.Drawing.Drawing2D
Imports OpenCvSharp
#End Region

Namespace Vision
Public NotInheritable Class ArcContour
    Inherits Shape
#Region "Declaration"
    ''' <summary>
    ''' PosNum codes: None=0, Center=1, Start=2, End=3. This order differs from Arc1Contour.PosType.
    ''' </summary>
    Public Enum PosType
        None
        Center
        Start
        [End]
    End Enum

    ''' <summary>
    ''' Angles are in degrees; the handlers convert them to radians by dividing by 180/π. Sweep may
    ''' be negative, and the edit handlers keep its magnitude below 360 with Mod.
    ''' </summary>
    Public SweepAngle As Single
    Public StartAngle As Single
    Public Radius As Single
    Public Center As PointContour
#End Region

#Region "Constructor And Destructor"
    Public Sub New()
        Center = New PointContour()
        SweepAngle = 0
        StartAngle = 0
        Radius = 0
        Center.X = 0
        Center.Y = 0
    End Sub

    ''' <summary>
    ''' Copies the centre coordinates into a new point, so the caller's point (View.Roi.InitPoint in
    ''' MouseDown) can change later without moving the arc.
    ''' </summary>
    Public Sub New(center As PointContour, radius As Single, startAngle As Single, sweepAngle As Single)
        Me.Center = New PointContour()
        Me.SweepAngle = sweepAngle
        Me.StartAngle = startAngle
        Me.Radius = radius
        Me.Center.X = center.X
        Me.Center.Y = center.Y
    End Sub
    Public Sub New(Arc As ArcContour)
        Center = New PointContour()
        SweepAngle = Arc.SweepAngle
        StartAngle = Arc.StartAngle
        Radius = Arc.Radius
        Center.X = Arc.Center.X
        Center.Y = Arc.Center.Y
    End Sub

#End Region

#Region "Public Methods"

    Public Overrides Sub Move(dx As Single, dy As Single)
        Center.X += dx
        Center.Y += dy
    End Sub

    ''' <summary>
    ''' Unlike Arc1Contour, MoveTo places the centre itself at (dx, dy).
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Center.X = dx
        Center.Y = dy
    End Sub

    Public Overrides Function Clone() As Shape
        Return New ArcContour(Me)
    End Function
    Public Overrides Function ToString() As String
        Return "弧度"
    End Function

#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Starts a new arc only when none is being added. The arc is appended last in Roi, where
    ''' MouseUp expects it.
    ''' </summary>
    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso
           View.Panel1.ImgBuffer IsNot Nothing Then
            If Not View.Roi.IsAdding Then
                Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
                Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)

                '创建圆弧
                View.Roi.InitPoint.X = x
                View.Roi.InitPoint.Y = y
                ' Arguments are radius 0, StartAngle 0 and SweepAngle 180; the half circle only
                ' gets a size once MouseMove sets the radius.
                Dim Arc As New ArcContour(View.Roi.InitPoint, 0, 0, 180)
                View.Roi.Add(Arc)
                View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
                View.Roi.Item(View.Roi.Count - 1).IsAdding = True
                View.Roi.IsAdding = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the grabbed handle's image position as InitPoint. Each end lies at centre +
    ''' radius·(cos, sin) of its angle. For example, centre (100,100), radius 50 and StartAngle 90
    ''' give about (100,150).
    ''' </summary>
    Friend Shared Sub MouseDownSelection(View As ImageViewer, i As Integer)
        Dim Arc As ArcContour = DirectCast(View.Roi.Item(i).EditObj.obj, ArcContour)

        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Start
                ' 起始点处理
                Dim StartPoint As New PointContour With {
                .X = CSng(Arc.Center.X + Arc.Radius * Math.Cos(Arc.StartAngle / (180 / Math.PI))),
                .Y = CSng(Arc.Center.Y + Arc.Radius * Math.Sin(Arc.StartAngle / (180 / Math.PI)))
                 }
                View.Roi.InitPoint.X = StartPoint.X
                View.Roi.InitPoint.Y = StartPoint.Y
            ' The end angle is StartAngle + SweepAngle. For example, 0 + 180 with radius 50 around
            ' (100,100) gives about (50,100).
            Case PosType.End
                ' 终点处理
                Dim EndPoint As New PointContour With {
                .X = CSng(Arc.Center.X + Arc.Radius * Math.Cos((Arc.StartAngle + Arc.SweepAngle) / (180 / Math.PI))),
                .Y = CSng(Arc.Center.Y + Arc.Radius * Math.Sin((Arc.StartAngle + Arc.SweepAngle) / (180 / Math.PI)))
                }
                View.Roi.InitPoint.X = EndPoint.X
                View.Roi.InitPoint.Y = EndPoint.Y

            ' Center and None both take the centre.
            Case Else
                View.Roi.InitPoint.X = Arc.Center.X
                View.Roi.InitPoint.Y = Arc.Center.Y
        End Select
    End Sub

    Friend Shared Sub MouseUp(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso
           View.Panel1.ImgBuffer IsNot Nothing Then
            If View.Roi.IsAdding Then
                View.Roi.Item(View.Roi.Count - 1).IsAdding = False
                Dim Arc As ArcContour = DirectCast(View.Roi.Item(View.Roi.Count - 1).Shape, ArcContour)
                ' A click without a drag leaves the radius at 0, so that empty arc is removed.
                If Arc.Radius = 0 OrElse Arc.SweepAngle = 0 Then
                    View.Roi.Item.RemoveAt(View.Roi.Count - 1)
                End If

                View.Roi.IsAdding = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first IsAdding item is handled, and then the loop stops.
    ''' </summary>
    Friend Shared Sub MouseMove(View As ImageViewer)
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type = Contour.ContourType.Arc Then
                    Dim arc As ArcContour = DirectCast(View.Roi.Item(i).EditObj.obj, ArcContour)
                    Dim PointR As New PointContour With {
                        .X = View.Panel1.imgRect.X + CInt((View.LabelPoint.X + View.MouseOffset.X) / View.Zoom),
                        .Y = View.Panel1.imgRect.Y + CInt((View.LabelPoint.Y + View.MouseOffset.Y) / View.Zoom)
                    }
                    ' The radius follows the pointer; the angles keep their MouseDown values.
                    arc.Radius =
                        GetDistance(PointR, arc.Center)
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
                Exit For
            End If
        Next
    End Sub

    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Center
                Dim Arc As ArcContour = DirectCast(View.Roi.Item(i).EditObj.obj, ArcContour)
                Dim Pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Arc.Center.X = Pt.X
                Arc.Center.Y = Pt.Y
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.Start
                ' 起始点处理
                Dim Arc As ArcContour = DirectCast(View.Roi.Item(i).EditObj.obj, ArcContour)
                Dim Pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                ' The pointer sets both the radius and the new start angle. Sweep shrinks by the
                ' start's change so the end stays put, and a change of 180 or more is wrapped by
                ' 360. For example, Start 10 and Sweep 100 with the pointer at 30 give Sweep 80
                ' and an end still at 110. Start 170 with the pointer at -170 gives a change of
                ' -340, which wraps to 20.
                Arc.Radius = GetDistance(Arc.Center, Pt)
                Dim Angle As Double = Overlay.Angle(New PointContour With {.X = Pt.X - Arc.Center.X, .Y = Pt.Y - Arc.Center.Y}) * (180 / Math.PI)
                If Math.Abs(Angle - Arc.StartAngle) < 180 Then
                    Arc.SweepAngle -= Angle - Arc.StartAngle
                Else
                    Arc.SweepAngle -= Angle - Arc.StartAngle - Math.Sign(Angle - Arc.StartAngle) * 360
                End If
                Arc.SweepAngle = Arc.SweepAngle Mod 360
                Arc.StartAngle = CSng(Angle)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.End
                ' 终点处理
                Dim Arc As ArcContour = DirectCast(View.Roi.Item(i).EditObj.obj, ArcContour)
                Dim Pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Arc.Radius = GetDistance(Arc.Center, Pt)
                Dim Angle As Double = Overlay.Angle(New PointContour With {.X = Pt.X - Arc.Center.X, .Y = Pt.Y - Arc.Center.Y}) * (180 / Math.PI)
                ' Measures the change from the current end angle to the pointer, wraps it by 360
                ' when its size is 180 or more, and adds it to Sweep. For example, Start 0 and
                ' Sweep 90 with the pointer at 100 give Sweep 100. With Sweep 350 and the pointer
                ' at 10, -340 becomes +20, and 370 Mod 360 gives 10.
                Angle -= (Arc.StartAngle + Arc.SweepAngle) Mod 360
                If Math.Abs(Angle) < 180 Then
                    Arc.SweepAngle += Angle
                ElseIf Angle > 0 Then
                    Arc.SweepAngle += Angle - 360
                Else
                    Arc.SweepAngle += Angle + 360
                End If
                Arc.SweepAngle = Arc.SweepAngle Mod 360
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub
    ''' <summary>
    ''' Sets the complementary colour and a cursor for a hit on the centre or an end. Other codes
    ''' change nothing, and the function returns IsScope.
    ''' </summary>
    Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)

        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Center
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
            Case PosType.Start, PosType.End
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
        End Select
        Return View.Roi.Item(i).IsScope
    End Function
#End Region
End Class
End Namespace
