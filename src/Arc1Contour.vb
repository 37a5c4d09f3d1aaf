' Defines an editable image-viewer region shaped as an arc through a start, mid and end point, and
' the mouse handlers that create and edit it. MouseDown puts all three points on the click and
' flags the new item and the region list as adding. MouseMove then drags the end point and keeps
' the mid point on the chord. MouseUp ends adding and drops the arc if start and end still
' coincide. For an existing arc, CheckEx stores the handle under the pointer in PosNum,
' MouseDownSelection records that handle in View.Roi.InitPoint, and MouseMoveSelection moves the
' handle or the whole arc.
#Region "Imports"
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports PropertyTools.DataAnnotations
Imports OpenCvSharp

#End Region
Namespace Vision
Public NotInheritable Class Arc1Contour
    Inherits Shape
#Region "Declaration"
    ''' <summary>
    ''' Type defaults to Three, and MouseDown creates arcs as Center. This class only copies Type
    ''' and never reads it otherwise.
    ''' </summary>
    Public Enum ArcType
        Three
        Center
    End Enum
    ''' <summary>
    ''' Handle codes compared with the PosNum that View.Roi.CheckDistance returns: None=0, Start=1,
    ''' Mid=2, End=3, Center=4. Center drags the whole arc rather than a single point.
    ''' </summary>
    Public Enum PosType
        None
        Start
        Mid
        [End]
        Center
    End Enum
    Public Type As ArcType = ArcType.Three
    ''' <summary>
    ''' Each point is a separate instance. The constructors copy X and Y into these points, so
    ''' passing View.Roi.InitPoint three times in MouseDown still gives three independent points.
    ''' </summary>
    Public StartPoint As PointContour = New PointContour()
    Public EndPoint As PointContour = New PointContour()
    Public MidPoint As PointContour = New PointContour()
    ''' <summary>
    ''' Only the copy constructor copies Circle; the point constructor leaves it at 0.
    ''' </summary>
    Public Circle As Integer
    Public ArcDir As Overlay.Arc_Dir
#End Region

#Region "Constructor And Destructor"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the coordinates, so later changes to the arguments do not move the arc. ArcDir
    ''' defaults to 顺时针, while MouseDown passes 逆时针.
    ''' </summary>
    Public Sub New(StartPoint As PointContour, MidPoint As PointContour, EndPoint As PointContour, Type As ArcType, Optional ArcDir As Overlay.Arc_Dir = Overlay.Arc_Dir.顺时针)
        Me.Type = Type
        Me.StartPoint.X = StartPoint.X
        Me.StartPoint.Y = StartPoint.Y
        Me.MidPoint.X = MidPoint.X
        Me.MidPoint.Y = MidPoint.Y
        Me.EndPoint.X = EndPoint.X
        Me.EndPoint.Y = EndPoint.Y
        Me.ArcDir = ArcDir
    End Sub
    Public Sub New(Arc As Arc1Contour)
        Type = Arc.Type
        Me.StartPoint.X = Arc.StartPoint.X
        Me.StartPoint.Y = Arc.StartPoint.Y
        Me.MidPoint.X = Arc.MidPoint.X
        Me.MidPoint.Y = Arc.MidPoint.Y
        Me.EndPoint.X = Arc.EndPoint.X
        Me.EndPoint.Y = Arc.EndPoint.Y
        Me.ArcDir = Arc.ArcDir
        Me.Circle = Arc.Circle
    End Sub

#End Region

#Region "Public Methods"

    Public Overrides Sub Move(dx As Single, dy As Single)
        StartPoint.X += dx
        StartPoint.Y += dy
        MidPoint.X += dx
        MidPoint.Y += dy
        EndPoint.X += dx
        EndPoint.Y += dy
    End Sub
    ''' <summary>
    ''' Anchors the arc on StartPoint and shifts the other points by the same offset. For example,
    ''' start (10,20) and mid (30,30) with MoveTo(50,60) give an offset of (40,40), so start becomes
    ''' (50,60) and mid becomes (70,70).
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Dim OffsetX As Double = dx - Me.StartPoint.X
        Dim OffsetY As Double = dy - Me.StartPoint.Y
        Me.StartPoint.X += OffsetX
        Me.StartPoint.Y += OffsetY
        Me.MidPoint.X += OffsetX
        Me.MidPoint.Y += OffsetY
        Me.EndPoint.X += OffsetX
        Me.EndPoint.Y += OffsetY
    End Sub

    Public Overrides Function Clone() As Shape
        Return New Arc1Contour(Me)
    End Function

    Public Overrides Function ToString() As String
        Return "弧度"
    End Function

#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Ignored while another region is being added. The pointer maps from panel to image
    ''' coordinates: imgRect.X=100, m_MousePos.X=250 and Zoom=2 give 100+CInt(125)=225.
    ''' </summary>
    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso
           View.Panel1.ImgBuffer IsNot Nothing AndAlso Not View.Roi.IsAdding Then
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            View.Roi.InitPoint.X = x
            View.Roi.InitPoint.Y = y
            ' The arc becomes the last Roi item, which is where MouseUp looks for it.
            Dim Arc As New Arc1Contour(View.Roi.InitPoint, View.Roi.InitPoint, View.Roi.InitPoint, ArcType.Center, Overlay.Arc_Dir.逆时针)
            View.Roi.Add(Arc)
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True

        End If
    End Sub
    Friend Shared Sub MouseDownSelection(View As ImageViewer, i As Integer)
        Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(i).EditObj.obj, Arc1Contour)

        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Start
                ' 起始点处理
                View.Roi.InitPoint.X = Arc.StartPoint.X
                View.Roi.InitPoint.Y = Arc.StartPoint.Y
            Case PosType.Mid
                ' 中点处理

                View.Roi.InitPoint.X = Arc.MidPoint.X
                View.Roi.InitPoint.Y = Arc.MidPoint.Y
            Case PosType.End
                ' 终点处理
                View.Roi.InitPoint.X = Arc.EndPoint.X
                View.Roi.InitPoint.Y = Arc.EndPoint.Y
            ' Whole-arc drags reference StartPoint because MoveTo anchors the shape there.
            Case PosType.Center
                View.Roi.InitPoint.X = Arc.StartPoint.X
                View.Roi.InitPoint.Y = Arc.StartPoint.Y
        End Select
    End Sub

    Friend Shared Sub MouseUp(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso
           View.Panel1.ImgBuffer IsNot Nothing _
              AndAlso View.Roi.IsAdding Then

            View.Roi.Item(View.Roi.Count - 1).IsAdding = False
            Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(View.Roi.Count - 1).Shape, Arc1Contour)
            ' A click without a drag leaves end equal to start, so that zero-length arc is
            ' removed.
            If Arc.StartPoint.X = Arc.EndPoint.X AndAlso Arc.StartPoint.Y = Arc.EndPoint.Y Then
                View.Roi.Item.RemoveAt(View.Roi.Count - 1)
            End If
            View.Roi.IsAdding = False
        End If
    End Sub

    ''' <summary>
    ''' Handles only the first item flagged IsAdding and then stops, whatever that item's type.
    ''' </summary>
    Friend Shared Sub MouseMove(View As ImageViewer)
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type = Contour.ContourType.Arc1 Then
                    Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(i).EditObj.obj, Arc1Contour)
                    Dim PointR As New PointContour With {
                        .X = View.Panel1.imgRect.X + CInt((View.LabelPoint.X + View.MouseOffset.X) / View.Zoom),
                        .Y = View.Panel1.imgRect.Y + CInt((View.LabelPoint.Y + View.MouseOffset.Y) / View.Zoom)
                    }
                    Arc.EndPoint.X = PointR.X
                    Arc.EndPoint.Y = PointR.Y


                    ' While drawing, mid sits on the chord midpoint. For example, start (0,0) and
                    ' end (10,4) give mid (5,2), so a new arc stays straight until the mid handle
                    ' is dragged.
                    Arc.MidPoint.X = (Arc.EndPoint.X + Arc.StartPoint.X) / 2
                    Arc.MidPoint.Y = (Arc.EndPoint.Y + Arc.StartPoint.Y) / 2
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Maps the pointer through ToVisionImage and writes it to the handle that CheckEx stored in
    ''' PosNum. Each branch raises a Change notification.
    ''' </summary>
    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Start
                ' 起始点处理
                Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(i).EditObj.obj, Arc1Contour)
                Dim StartPt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Arc.StartPoint.X = StartPt.X
                Arc.StartPoint.Y = StartPt.Y
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.Mid
                ' 中点处理
                Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(i).EditObj.obj, Arc1Contour)
                Dim MidPt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Arc.MidPoint.X = MidPt.X
                Arc.MidPoint.Y = MidPt.Y
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            Case PosType.End
                ' 终点处理
                Dim Arc As Arc1Contour = DirectCast(View.Roi.Item(i).EditObj.obj, Arc1Contour)
                Dim EndPt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                Arc.EndPoint.X = EndPt.X
                Arc.EndPoint.Y = EndPt.Y
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            ' MoveTo puts StartPoint on the pointer and carries the mid and end points along.
            Case PosType.Center
                Dim Pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.Roi.Item(i).Shape.MoveTo(Pt.X, Pt.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub
    ''' <summary>
    ''' Stores the hit handle code for the selection handlers. Handles get the complementary colour
    ''' and a Cross cursor; the body gets a SizeAll cursor. None leaves colour, cursor and OnRefresh
    ''' untouched. The function returns the item's IsScope.
    ''' </summary>
    Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)

        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Start, PosType.Mid, PosType.End
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
            Case PosType.Center
                View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
        End Select
        Return View.Roi.Item(i).IsScope
    End Function
#End Region
End Class

End Namespace
