' Defines an editable open polyline region held in the inherited Points list, with the mouse
' handlers that draw and edit it. The first MouseDown creates a curve with two points on the click
' and marks it as adding. Each later MouseDown while adding appends a vertex, and MouseMove keeps
' the last vertex under the pointer, so the trailing segment follows the mouse. For existing
' curves, CheckEx stores a code where 1 is the body and 2 or more is a vertex, and
' MouseMoveSelection moves the whole curve or replaces that vertex.
#Region "Imports"

Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports OpenCvSharp
Imports OpenCvSharp.Internal
#End Region
Namespace Vision
Public NotInheritable Class CurveContour
    Inherits OpenContour
#Region "Declaration"
    ''' <summary>
    ''' Only None=0 and Curve=1 are named. CheckDistance codes above 1 select vertex PosNum-2.
    ''' </summary>
    Public Enum PosType
        None
        Curve
    End Enum
#End Region

#Region "Constructor And Destructor"
    Public Sub New()
        Points.Clear()
    End Sub
    ''' <summary>
    ''' An empty array leaves Points untouched. Otherwise the array elements are added as they are,
    ''' without the per-point copy the copy constructor makes.
    ''' </summary>
    Public Sub New(Points As PointContour())
        If Points.Length > 0 Then
            Me.Points.Clear()
            Me.Points.AddRange(Points)
        End If
    End Sub
    Public Sub New(Curve As CurveContour)
        Me.Points.Clear()
        ' Builds a new PointContour for each point, so the clone's list does not hold the source's
        ' point objects.
        Me.Points.AddRange(Curve.Points.ConvertAll(Function(p) New PointContour(p)))
    End Sub
#End Region

#Region "Public Methods"

    Public Overrides Sub Move(dx As Single, dy As Single)
        If Points.Count > 0 Then
            For i As Integer = 0 To Points.Count - 1
                Points(i).X += dx
                Points(i).Y += dy
            Next
        End If
    End Sub
    ''' <summary>
    ''' Moves the first vertex to (dx, dy) and keeps every other vertex's offset from it. point0 is
    ''' saved first because the loop overwrites Points(0) on its first pass. For example,
    ''' (0,0),(10,5) moved to (100,100) give (100,100),(110,105).
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Select Case Points.Count
            Case 0
            Case 1
                Points(0).X = dx
                Points(0).Y = dy
            Case Else
                Dim point0 As New PointF(Points(0).X, Points(0).Y)
                For i As Integer = 0 To Points.Count - 1
                    If i = 0 Then
                        Points(i).X = dx
                        Points(i).Y = dy
                    Else
                        Points(i).X = dx + (Points(i).X - point0.X)
                        Points(i).Y = dy + (Points(i).Y - point0.Y)
                    End If
                Next

        End Select
    End Sub

    Public Overrides Function Clone() As Shape
        Return New CurveContour(Me)
    End Function
    Public Overrides Function ToString() As String
        Return "曲线"
    End Function

#End Region

#Region "Friend Methods"
    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image IsNot Nothing AndAlso View.Image._image IsNot Nothing AndAlso
           View.Panel1.ImgBuffer IsNot Nothing _
                Then
            ' While adding, each click appends a vertex to the last Roi item, which MouseDown
            ' created there.
            If View.Roi.IsAdding Then
                Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
                Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
                Dim Pt As New PointContour(x, y, PointContour.PointSymbolType.Cross)

                DirectCast(View.Roi.Item(View.Roi.Count - 1).EditObj.obj, CurveContour).Points.Add(Pt)
            Else
                Dim X As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
                Dim Y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
                ' Two identical points: the first is the fixed start, and the second is the vertex
                ' that MouseMove drags.
                Dim pts(1) As PointContour
                pts(0) = New PointContour(X, Y, PointContour.PointSymbolType.Cross)
                pts(1) = New PointContour(X, Y, PointContour.PointSymbolType.Cross)

                Dim Curve As New CurveContour(pts)
                View.Roi.Add(Curve)
                View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
                View.Roi.Item(View.Roi.Count - 1).IsAdding = True
                View.Roi.IsAdding = True
            End If
        End If
    End Sub
    Friend Shared Sub MouseMove(View As ImageViewer)
        For i As Integer = 0 To View.Roi.Count - 1
            If View.Roi.Item(i).IsAdding Then
                If View.Roi.Item(i).Type = Contour.ContourType.Curve Then
                    Dim Curve As CurveContour = DirectCast(View.Roi.Item(i).EditObj.obj, CurveContour)

                    ' Uses View.MousePoint directly, whereas the other handlers convert LabelPoint
                    ' plus MouseOffset.
                    Curve.Points(Curve.Points.Count - 1).X = View.MousePoint.X
                    Curve.Points(Curve.Points.Count - 1).Y = View.MousePoint.Y
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                End If
                Exit For
            End If
        Next
    End Sub
    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Curve
                Dim pt As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.Roi.Item(i).Shape.MoveTo(pt.X, pt.Y)
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            ' Vertex codes start at 2. For example, PosNum 3 replaces Points(1) with the converted
            ' pointer position.
            Case Is > 1
                Dim curve As CurveContour = DirectCast(View.Roi.Item(i).EditObj.obj, CurveContour)
                curve.Points(View.Roi.Item(i).EditObj.PosNum - 2) = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                View.OnRoiChanged(Contour.ContoursChangedAction.Change)
        End Select
    End Sub
    ''' <summary>
    ''' The colour depends on IsScope: complementary when true, the default colour otherwise. The
    ''' body gets a SizeAll cursor and a vertex gets a Cross cursor; None changes nothing.
    ''' </summary>
    Friend Shared Function CheckEx(View As ImageViewer, i As Integer, Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
        View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)

        Select Case View.Roi.Item(i).EditObj.PosNum
            Case PosType.Curve
                If View.Roi.Item(i).IsScope Then
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Else
                    View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                End If
                View.Panel1.Cursor = Cursors.SizeAll
                OnRefresh = True
            Case Is > 1
                If View.Roi.Item(i).IsScope Then
                    View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                Else
                    View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                End If
                View.Panel1.Cursor = Cursors.Cross
                OnRefresh = True
        End Select
        Return View.Roi.Item(i).IsScope
    End Function
#End Region
End Class
End Namespace
