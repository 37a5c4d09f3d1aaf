' Wraps SurfacePlotVisual3D as a Shape3D, so that a surface read from a TIFF image can be moved,
' cloned, converted to a region and removed like the other contours. The file constructor hands
' all its loading parameters to ReadTiff_CV. Color is kept directly in the base SurfaceBrush, and
' position is a translation-only Transform.
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Namespace Vision
<Serializable>
Public Class SurfacePlotContour3D
    Inherits SurfacePlotVisual3D
    Implements Shape3D
    Public Sub New()
    End Sub
    Public Sub New(Cloud As SurfacePlotContour3D)
        ' Only the Points value is taken from the source; the brush and the Transform are not
        ' carried over.
        MyBase.Points = Cloud.Points
    End Sub
    Public Sub New(filename As String, Dir As SurfacePlotVisual3D.DirType,
                   Length As Double, Width As Double, Height As Double, X As Double, Y As Double, Z As Double, XYZ_OffSet As System.Windows.Media.Media3D.Point3D, RatioX As Double, RatioY As Double, RotateCode As OpenCvSharp.RotateFlags, LeftRightImage As Boolean, UpDownImage As Boolean, Optional ColorRange() As Double = Nothing, Optional [Step] As Integer = 1)

        ' All arguments are passed unchanged. ColorRange may be Nothing, and Step defaults to 1.
        ReadTiff_CV(filename, Dir, Length, Width, Height, X, Y, Z, XYZ_OffSet, RatioX, RatioY, RotateCode,
                    LeftRightImage, UpDownImage, ColorRange, [Step])
    End Sub
    Public Property IsRoi As Boolean Implements Shape3D.IsRoi
    Private MyIsMove As Boolean
    Public Property IsMove As Boolean
        Friend Set(value As Boolean)
        End Set
        Get
            Return MyIsMove
        End Get
    End Property

    ReadOnly Property Point As System.Windows.Media.Media3D.Point3D
        Get
            ' Returns the translation set by Move or MoveTo, since the origin is mapped through
            ' the Transform.
            Return MyBase.Transform.Transform(New Point3D())
        End Get
    End Property

    ''' <summary>
    ''' No separate field is kept: the base SurfaceBrush is the stored color, and it is replaced
    ''' only when a different brush object is given.
    ''' </summary>
    Public Property BaseColor As SolidColorBrush Implements Shape3D.BaseColor
        Set(value As SolidColorBrush)
            If MyBase.SurfaceBrush IsNot value Then
                MyBase.SurfaceBrush = value
            End If
        End Set
        Get
            Return MyBase.SurfaceBrush
        End Get
    End Property

    Public Function IsInViewport(Viewport As View3D) As Boolean Implements Shape3D.IsInViewport
        Return Viewport.Viewport3D.Children.Contains(Me)
    End Function
    Public Sub Move(dx As Double, dy As Double, dz As Double) Implements Shape3D.Move
        ' Adds the delta to the current offset. For example, Point (0, 0, 0) with Move(2, 0, 1)
        ' becomes (2, 0, 1).
        MyBase.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = Point.X + dx, .OffsetY = Point.Y + dy, .OffsetZ = Point.Z + dz})
    End Sub
    Public Sub MoveTo(dx As Double, dy As Double, dz As Double) Implements Shape3D.MoveTo
        ' The arguments are the absolute new offset.
        MyBase.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = dx, .OffsetY = dy, .OffsetZ = dz})
    End Sub
    Private Function Clone() As System.Windows.Media.Media3D.Visual3D Implements Shape3D.Clone
        ' Cloning goes through the copy constructor, which carries over only Points.
        Return New SurfacePlotContour3D(Me)
    End Function

    Public Function ConvertToRoi() As Roi3D Implements Shape3D.ConvertToRoi
        Return New Roi3D(Me)
    End Function
    Public Overrides Function ToString() As String
        Return MLANG.Get("MEASUREMENT_SURFACEPLOT")
    End Function

    Friend Sub Remove(Viewport As View3D) Implements Shape3D.Remove
        ' The surface has no child points, so only the visual itself is taken out of the viewport.
        If Viewport.Viewport3D.Children.Contains(Me) Then
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub
End Class
End Namespace
