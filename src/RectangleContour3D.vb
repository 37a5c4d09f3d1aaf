' Represents a box shape on top of HelixToolkit's BoxVisual3D and exposes the same Shape3D
' operations as the other contours. Length runs along X, Width along Y and Height along Z.
' Depending on the constructor, the position is held either in Center or in a translation-only
' Transform. Left, Right, Top and Bottom are derived from Center and half the extents, and
' BaseColor and FillColor both end up as the box's Fill.
Imports System.Windows.Media
Namespace Vision
<Serializable()> Public NotInheritable Class RectangleContour3D
    Inherits HelixToolkit.Wpf.BoxVisual3D
    Implements Shape3D
    ''' <summary>
    ''' A unit cube at the origin, filled with the default green brush.
    ''' </summary>
    Public Sub New()
        Me.Fill = BaseColor
        Me.Length = 1
        Me.Width = 1
        Me.Height = 1
        Me.Center = New System.Windows.Media.Media3D.Point3D(0, 0, 0)
    End Sub
    Public Sub New(Rectangle As RectangleContour3D)
        ' The fill brush is cloned so that the two boxes do not share one brush object. The
        ' position is copied through Center only; Transform is not copied.
        Me.Fill = Rectangle.Fill.Clone
        Me.Length = Rectangle.Length
        Me.Width = Rectangle.Width
        Me.Height = Rectangle.Height
        Me.Center = Rectangle.Center
    End Sub
    Public Sub New(center As System.Windows.Media.Media3D.Point3D, length As Double, width As Double, height As Double)
        Me.Fill = BaseColor
        Me.Length = length
        Me.Width = width
        Me.Height = height
        ' Center is left at its default, and the position is carried by the Transform offset
        ' instead.
        Me.Transform = New System.Windows.Media.Media3D.MatrixTransform3D(New System.Windows.Media.Media3D.Matrix3D With {.OffsetX = center.X, .OffsetY = center.Y, .OffsetZ = center.Z})
    End Sub

    Public Sub New(Left As Double, Top As Double, dz As Double, length As Double, width As Double, height As Double)
        Me.Fill = BaseColor
        Me.Length = length
        Me.Width = width
        Me.Height = height
        ' Left, Top and dz are treated as the minimum corner, so half of each size is added. For
        ' example, Left 0, Top 0, dz 0 with sizes 4, 2, 6 gives an offset of (2, 1, 3).
        Me.Transform = New System.Windows.Media.Media3D.MatrixTransform3D(New System.Windows.Media.Media3D.Matrix3D With {.OffsetX = Left + Me.Length / 2.0, .OffsetY = Top + Me.Width / 2.0, .OffsetZ = dz + Me.Height / 2.0})
    End Sub
    Public Property IsRoi As Boolean Implements Shape3D.IsRoi
    Private MyIsMove As Boolean
    Public Property IsMove As Boolean
        Friend Set(value As Boolean)
            If MyIsMove <> value Then
                MyIsMove = value
            End If
        End Set
        Get
            Return MyIsMove
        End Get
    End Property
    ReadOnly Property Point As System.Windows.Media.Media3D.Point3D
        Get
            Return MyBase.Transform.Transform(New System.Windows.Media.Media3D.Point3D())
        End Get
    End Property
    Private MyBaseColor As Brush = Brushes.Green
    Public Property BaseColor As SolidColorBrush Implements Shape3D.BaseColor
        Set(value As SolidColorBrush)
            ' Reference check: only a different brush object is stored and then applied as the
            ' fill.
            If MyBaseColor IsNot value Then
                MyBaseColor = value
                FillColor = value
            End If
        End Set
        Get
            Return MyBaseColor
        End Get
    End Property
    Public Property FillColor As SolidColorBrush
        Set(value As SolidColorBrush)
            ' Fill is replaced only when a different brush object is given.
            If MyBase.Fill IsNot value Then
                MyBase.Fill = value
            End If
        End Set
        Get
            Return MyBase.Fill
        End Get
    End Property

    Public ReadOnly Property Left As Single
        Get
            ' Edges use Center and not the Transform offset. With Center X 0 and Length 4, Left is
            ' -2 and Right is 2; the results are narrowed to Single.
            Return MyBase.Center.X - MyBase.Length / 2.0
        End Get
    End Property
    Public ReadOnly Property Right As Single
        Get
            Return MyBase.Center.X + MyBase.Length / 2.0
        End Get
    End Property
    Public ReadOnly Property Top As Single
        Get
            ' Top and Bottom use Y and half of Width. With Center Y 1 and Width 2, Top is 0 and
            ' Bottom is 2.
            Return MyBase.Center.Y - MyBase.Width / 2.0
        End Get
    End Property
    Public ReadOnly Property Bottom As Single
        Get
            Return MyBase.Center.Y + MyBase.Width / 2.0
        End Get
    End Property
    Public Function IsInViewport(Viewport As View3D) As Boolean Implements Shape3D.IsInViewport
        Return Viewport.Viewport3D.Children.Contains(Me)
    End Function
    Public Sub Move(dx As Double, dy As Double, dz As Double) Implements Shape3D.Move
        ' Adds the delta to the current transform offset, and any other part of the previous
        ' Transform is replaced.
        MyBase.Transform = New System.Windows.Media.Media3D.MatrixTransform3D(New System.Windows.Media.Media3D.Matrix3D With {.OffsetX = Point.X + dx, .OffsetY = Point.Y + dy, .OffsetZ = Point.Z + dz})
    End Sub
    Public Sub MoveTo(dx As Double, dy As Double, dz As Double) Implements Shape3D.MoveTo
        ' The arguments are the absolute new offset.
        MyBase.Transform = New System.Windows.Media.Media3D.MatrixTransform3D(New System.Windows.Media.Media3D.Matrix3D With {.OffsetX = dx, .OffsetY = dy, .OffsetZ = dz})
    End Sub
    Private Function Clone() As System.Windows.Media.Media3D.Visual3D Implements Shape3D.Clone
        ' Cloning goes through the copy constructor, so the fill brush is cloned as well.
        Return New RectangleContour3D(Me)
    End Function

    Public Function ConvertToRoi() As Roi3D Implements Shape3D.ConvertToRoi
        Return New Roi3D(Me)
    End Function
    Public Overrides Function ToString() As String
        Return MLANG.Get("MEASUREMENT_RECTANGLE")
    End Function

    Friend Sub Remove(Viewport As View3D) Implements Shape3D.Remove
        ' Child points present in the viewport are removed before the box itself.
        For i = 0 To MyBase.Children.Count - 1
            If Viewport.Viewport3D.Children.Contains(MyBase.Children(i)) Then
                CType(MyBase.Children(i), PointContour3D).Remove(Viewport)
            End If
        Next
        If Viewport.Viewport3D.Children.Contains(Me) Then
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub
End Class
End Namespace
