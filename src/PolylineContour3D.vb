' Draws a polyline as a HelixToolkit LinesVisual3D whose segments are rebuilt from an ordered list
' of PointContour3D key points. The key point list is a ContourList bound to this polyline. When a
' key point reports a change, PointChangedEventHandler rebuilds the segment list through Updata
' and then raises PointChangedEvent. The display switches (ShowPoint, ShowDirArrow, IsMove) and
' the colors are pushed down to every key point. Placement is a translation-only transform, which
' Point reads and which Move and MoveTo replace.
Imports System.Runtime.InteropServices.Marshal
Imports HelixToolkit.Wpf
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Collections.Generic

Namespace Vision
<Serializable()>
Public NotInheritable Class PolylineContour3D
    Inherits LinesVisual3D
    Implements Shape3D
    ''' <summary>
    ''' Raised after Updata has rebuilt Points, so handlers already see the new segment positions.
    ''' </summary>
    Public Event PointChangedEvent(sender As PolylineContour3D)
    ''' <summary>
    ''' A sender that is not in KeyPoints is ignored, so a point that belongs elsewhere or was
    ''' already taken out causes no rebuild and no event.
    ''' </summary>
    Friend Sub PointChangedEventHandler(sender As PointContour3D)
        If Not KeyPoints.Contains(sender) Then Exit Sub
        Dim index As Integer = KeyPoints.IndexOf(sender)
        Updata()
        RaiseEvent PointChangedEvent(Me)
    End Sub
    ''' <summary>
    ''' Thickness comes from Overlay3D.LineSize and the color from the default green BaseColor; with
    ''' no key points there are no segments yet.
    ''' </summary>
    Public Sub New()
        KeyPoints = New ContourList(Of PointContour3D)(Me)
        Me.Thickness = Overlay3D.LineSize
        Me.Color = BaseColor.Color
    End Sub
    ''' <summary>
    ''' Each Point3D is wrapped in a new PointContour3D, and the inherited line list is emptied
    ''' before the points are added.
    ''' </summary>
    Public Sub New(Points() As System.Windows.Media.Media3D.Point3D)
        KeyPoints = New ContourList(Of PointContour3D)(Me)
        Me.Thickness = Overlay3D.LineSize
        Me.Color = BaseColor.Color
        Me.Points.Clear()
        If Points.Length > 0 Then
            For i As Integer = 0 To Points.Length - 1
                KeyPoints.Add(New PointContour3D(Points(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' The given PointContour3D objects are adopted rather than copied. Each one takes this
    ''' polyline's IsRoi, which is still False at this point in construction.
    ''' </summary>
    Public Sub New(Points() As PointContour3D)
        KeyPoints = New ContourList(Of PointContour3D)(Me)
        Me.Thickness = Overlay3D.LineSize
        Me.Color = BaseColor.Color
        KeyPoints.Clear()
        If Points.Length > 0 Then
            For i As Integer = 0 To Points.Length - 1
                Points(i).IsRoi = IsRoi
                KeyPoints.Add(Points(i))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Thickness and color come from the source, and key points are rebuilt from their positions.
    ''' IsRoi, the display flags and the Transform are not carried over, so the copy starts at the
    ''' origin offset.
    ''' </summary>
    Public Sub New(Polyline As PolylineContour3D)
        KeyPoints = New ContourList(Of PointContour3D)(Me)
        Me.Thickness = Polyline.Thickness
        Me.Color = Polyline.Color
        KeyPoints.Clear()
        If Polyline.KeyPoints.Count > 0 Then
            For i As Integer = 0 To Polyline.KeyPoints.Count - 1
                ' Copies are added, since a point can be the child of one polyline only.
                KeyPoints.Add(New PointContour3D(Polyline.KeyPoints(i).Point.Position))
            Next
        End If

    End Sub


    ''' <summary>
    ''' Each constructor replaces this initial list with a new ContourList bound to Me.
    ''' </summary>
    Public Property KeyPoints As ContourList(Of PointContour3D) = New ContourList(Of PointContour3D)(Me)
    Public Property IsRoi As Boolean Implements Shape3D.IsRoi
    '顯示所有的實際構成點(KeyPoint)
    Private MyShowPoint As Boolean
    ''' <summary>
    ''' The setter acts only on a real change. It casts each key point to MeshElement3D to switch
    ''' its Visible flag.
    ''' </summary>
    Public Property ShowPoint As Boolean
        Set(value As Boolean)
            If MyShowPoint <> value Then
                MyShowPoint = value
                If KeyPoints.Count > 0 Then
                    For i = 0 To KeyPoints.Count - 1
                        CType(KeyPoints(i), MeshElement3D).Visible = value
                    Next
                End If
            End If
        End Set
        Get
            Return MyShowPoint
        End Get
    End Property
    Private MyShowDirArrow As Boolean
    ''' <summary>
    ''' The setter acts only on a real change and forwards the value to each key point's own
    ''' ShowDirArrow.
    ''' </summary>
    Public Property ShowDirArrow As Boolean
        Set(value As Boolean)
            If MyShowDirArrow <> value Then
                MyShowDirArrow = value
                If KeyPoints.Count > 0 Then
                    For i = 0 To KeyPoints.Count - 1
                        KeyPoints(i).ShowDirArrow = value
                    Next
                End If
            End If
        End Set
        Get
            Return MyShowDirArrow
        End Get
    End Property
    ''' <summary>
    ''' Holds the arrow state from the moment move mode was entered, so that leaving move mode can
    ''' restore it.
    ''' </summary>
    Private OldShowDirArrow As Boolean

    Private MyIsMove As Boolean
    ''' <summary>
    ''' While moving, key points are shown and direction arrows are hidden. On leaving move mode the
    ''' previous arrow state comes back, and points are shown again only if ShowPoint is True.
    ''' </summary>
    Public Property IsMove As Boolean
        Friend Set(value As Boolean)
            If MyIsMove <> value Then
                MyIsMove = value
                If IsMove Then
                    OldShowDirArrow = ShowDirArrow
                    ' The value goes through the ShowDirArrow property rather than the field, so
                    ' that every key point also hides its arrow.
                    ShowDirArrow = False
                    If KeyPoints.Count > 0 Then
                        For i = 0 To KeyPoints.Count - 1
                            CType(KeyPoints(i), MeshElement3D).Visible = value

                        Next
                    End If
                Else
                    If OldShowDirArrow <> ShowDirArrow Then
                        ShowDirArrow = OldShowDirArrow
                    End If
                    If KeyPoints.Count > 0 Then
                        For i = 0 To KeyPoints.Count - 1
                            CType(KeyPoints(i), MeshElement3D).Visible = ShowPoint
                        Next
                    End If
                End If
            End If
        End Set
        Get
            Return MyIsMove
        End Get
    End Property
    ''' <summary>
    ''' The origin is mapped through Transform. Because Move and MoveTo set only offsets, this
    ''' equals the current translation; after MoveTo(5, 0, 2) it is (5, 0, 2).
    ''' </summary>
    ReadOnly Property Point As System.Windows.Media.Media3D.Point3D
        Get
            Return MyBase.Transform.Transform(New Point3D())
        End Get
    End Property

    Private MyBaseColor As SolidColorBrush = Brushes.Green
    Public Property BaseColor As SolidColorBrush Implements Shape3D.BaseColor
        Set(value As SolidColorBrush)
            ' This is a reference comparison: assigning the same brush object does nothing. The
            ' line color and every key point's BaseColor follow the new brush.
            If MyBaseColor IsNot value Then
                MyBaseColor = value
                FillColor = BaseColor
                For i = 0 To KeyPoints.Count - 1
                    KeyPoints(i).BaseColor = value
                Next
            End If
        End Set
        Get
            Return MyBaseColor
        End Get
    End Property

    Public Property FillColor As SolidColorBrush
        Set(value As SolidColorBrush)
            If New System.Windows.Media.SolidColorBrush(Me.Color) IsNot value Then
                ' Only the brush's Color is kept on the line itself; the brush object is passed on
                ' to the key points.
                Me.Color = value.Color
                For i = 0 To KeyPoints.Count - 1
                    KeyPoints(i).FillColor = value
                Next
            End If

        End Set
        Get
            ' A new brush is built from Color on each read, so two reads return different objects.
            Return New System.Windows.Media.SolidColorBrush(Me.Color)
        End Get
    End Property
    Public Function IsInViewport(Viewport As View3D) As Boolean Implements Shape3D.IsInViewport
        Return Viewport.Viewport3D.Children.Contains(Me)
    End Function
    Public Sub Move(dx As Double, dy As Double, dz As Double) Implements Shape3D.Move
        ' Adds the delta to the current offset. For example, Point (1, 2, 3) with Move(1, 0, -1)
        ' becomes (2, 2, 2). Any other part of the previous Transform is replaced.
        MyBase.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = Point.X + dx, .OffsetY = Point.Y + dy, .OffsetZ = Point.Z + dz})
    End Sub
    Public Sub MoveTo(dx As Double, dy As Double, dz As Double) Implements Shape3D.MoveTo
        ' Despite the parameter names, the values are the absolute new offset, not a delta.
        MyBase.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = dx, .OffsetY = dy, .OffsetZ = dz})
    End Sub
    Private Function Clone() As System.Windows.Media.Media3D.Visual3D Implements Shape3D.Clone
        ' Cloning goes through the copy constructor, so the clone gets its own key point objects.
        Return New PolylineContour3D(Me)
    End Function

    Public Function ConvertToRoi() As Roi3D Implements Shape3D.ConvertToRoi
        Return New Roi3D(Me)
    End Function
    Public Overrides Function ToString() As String
        Return MLANG.Get("MEASUREMENT_POLYLINE")
    End Function

    Friend Sub Remove(Viewport As View3D) Implements Shape3D.Remove
        ' Child key points present in the viewport are removed first, then the polyline itself.
        For i = 0 To MyBase.Children.Count - 1
            If Viewport.Viewport3D.Children.Contains(MyBase.Children(i)) Then
                CType(MyBase.Children(i), PointContour3D).Remove(Viewport)
            End If
        Next
        If Viewport.Viewport3D.Children.Contains(Me) Then
            ' Rendering is switched off before the visual leaves the viewport's children.
            MyBase.IsRendering = False
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub
    ''' <summary>
    ''' LinesVisual3D draws each consecutive pair of positions as one segment. So that neighbouring
    ''' segments join, every inner key point is written twice.
    ''' </summary>
    Friend Sub Updata()
        Dim NewPtr As New Point3DCollection
        For i = 0 To KeyPoints.Count - 1
            Select Case i
                ' With key points A, B and C the list is A, B, B, C, giving segments AB and BC. A
                ' single key point matches Case 0 and yields one position; no key points yield an
                ' empty list.
                Case 0, KeyPoints.Count - 1
                    NewPtr.Add(KeyPoints(i).Point.Position)

                Case Else
                    NewPtr.Add(KeyPoints(i).Point.Position)
                    NewPtr.Add(KeyPoints(i).Point.Position)
            End Select
            '所有建構點,考量到首尾的關系,重複使用中段點:0,1,1,2,2.....,n-1,n-1,n
        Next
        ' A new collection is assigned in one step rather than editing the existing Points in
        ' place.
        MyBase.Points = NewPtr
    End Sub
End Class
End Namespace
