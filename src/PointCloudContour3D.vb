' Holds a point cloud that can be loaded from a TIFF through ReadTiff_CV or built from another
' instance's points, and exposes it to a View3D viewport through the Shape3D contract. Position
' lives only in Transform: Point reads the transformed origin, Move adds an offset to it and
' MoveTo replaces it, each rebuilding the transform as a pure translation.
Imports System.Windows.Media.Media3D
Imports OpenCvSharp

Namespace Vision
<Serializable()>
Public Class PointCloudContour3D
    Inherits PointCloudVisual3D
    Implements Shape3D

    Private MyIsMove As Boolean

    Sub New()

    End Sub

    Sub New(ByVal Cloud As PointCloudContour3D)
        ' Only Points is taken from the source; its transform, brush and flags are not set here.
        Me.Points = Cloud.Points
    End Sub

    Sub New(ByVal filename As String, ByVal Dir As DirType, ByVal Length As Double, ByVal Width As Double, ByVal Height As Double, ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByVal XYZ_OffSet As Point3D, ByVal RatioX As Double, ByVal RatioY As Double, ByVal RotateCode As RotateFlags, ByVal LeftRightImage As Boolean, ByVal UpDownImage As Boolean, Optional ByVal ColorRange() As Double = Nothing, Optional ByVal [Step] As Integer = 1)
        ' ColorRange may be Nothing and Step defaults to 1; both are passed straight to
        ' ReadTiff_CV.
        ReadTiff_CV(filename, Dir, Length, Width, Height, X, Y, Z, XYZ_OffSet, RatioX, RatioY, RotateCode, LeftRightImage, UpDownImage, ColorRange, [Step])
    End Sub

    Public Property IsRoi As Boolean Implements Shape3D.IsRoi

    ''' <summary>
    ''' 获取或设置是否允许用户拖动图形
    ''' </summary>
    Public Property IsMove As Boolean
        Get
            Return MyIsMove
        End Get
        Friend Set(ByVal value As Boolean)
            MyIsMove = value
        End Set
    End Property

    ''' <summary>
    ''' 获取图形中点
    ''' </summary>
    Public ReadOnly Property Point As Point3D
        Get
            ' Transforming the origin yields the translation part of the current transform, so
            ' after MoveTo(5, 0, 2) this returns (5, 0, 2).
            Return Transform.Transform(New Point3D())
        End Get
    End Property

    ''' <summary>
    ''' 获取或设置图形的基础颜色
    ''' </summary>
    Public Property BaseColor As System.Windows.Media.SolidColorBrush Implements Shape3D.BaseColor
        Get
            Return SurfaceBrush
        End Get
        Set(ByVal value As System.Windows.Media.SolidColorBrush)
            ' Compares by reference, so assigning the same brush instance again leaves
            ' SurfaceBrush untouched.
            If SurfaceBrush Is value Then Return
            SurfaceBrush = value
        End Set
    End Property

    ''' <summary>
    ''' 返回图形或者标记是否存在于视图中
    ''' </summary>
    ''' <returns></returns>
    Public Function IsInViewport(ByVal Viewport As View3D) As Boolean Implements Shape3D.IsInViewport
        Return Viewport.Viewport3D.Children.Contains(Me)
    End Function

    Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double) Implements Shape3D.Move
        ' The new matrix has an identity linear part, so any earlier rotation or scale is dropped;
        ' from Point (1, 2, 3), Move(1, 0, -1) gives (2, 2, 2).
        Transform = New MatrixTransform3D(
            New Matrix3D() With {
                .OffsetX = Me.Point.X + dx,
                .OffsetY = Me.Point.Y + dy,
                .OffsetZ = Me.Point.Z + dz
            }
        )
    End Sub

    ''' <summary>
    ''' 移动到世界坐标系下的(dx,dy,dz)
    ''' </summary>
    Public Sub MoveTo(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double) Implements Shape3D.MoveTo
        Transform = New MatrixTransform3D(
            New Matrix3D() With {
                .OffsetX = dx,
                .OffsetY = dy,
                .OffsetZ = dz
            })
    End Sub

    Private Shadows Function Clone() As Visual3D Implements Shape3D.Clone
        ' Goes through the copy constructor, so the clone carries only the points.
        Return New PointCloudContour3D(Me)
    End Function

    Public Function ConvertToRoi() As Roi3D Implements Shape3D.ConvertToRoi
        Return New Roi3D(Me)
    End Function

    Public Overrides Function ToString() As String 'Needed when dimension
        Return "Pointline"
    End Function

    ''' <summary>移除视图中的图形</summary>
    Friend Sub Remove(ByVal Viewport As View3D) Implements Shape3D.Remove
        ' Acts only when the visual is a child of the viewport, clearing IsRendering before
        ' detaching it.
        If Viewport.Viewport3D.Children.Contains(Me) = True Then
            Me.IsRendering = False
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub


End Class

End Namespace
