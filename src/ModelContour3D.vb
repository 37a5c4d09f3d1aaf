' Wraps a 3D model file loaded through HelixToolkit's ModelImporter as a visual whose placement is
' held entirely in its Transform. Every loading constructor calls LoadModel first and then sets
' Transform. Point reads the current position back from that transform, and Move and MoveTo
' replace the transform with a plain translation.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports HelixToolkit.Wpf

Namespace Vision
<Serializable>
Public Class ModelContour3D
    Inherits ModelVisual3D


    Public Enum DirType
        West
        North
        East
        South
        Top
        Bottom
    End Enum

    ''' <summary>
    ''' Only Content is cloned. A Nothing Content stays Nothing, and the copy's Transform is not
    ''' taken from the source.
    ''' </summary>
    Public Sub New(ByVal Model As ModelContour3D)
        Me.Content = Model.Content?.Clone
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal model3DPath As String, Freeze As Boolean, brush As Brush,
                   Opacity As Double)
        MyBase.New()
        Me.LoadModel(model3DPath, Freeze, brush, Opacity)
    End Sub

    Public Sub New(ByVal model3DPath As String, Freeze As Boolean, brush As Brush,
                   Opacity As Double, Point As Point3D)
        MyBase.New()
        Me.LoadModel(model3DPath, Freeze, brush, Opacity)
        Me.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = Point.X, .OffsetY = Point.Y, .OffsetZ = Point.Z})
    End Sub

    Public Sub New(ByVal model3DPath As String, Freeze As Boolean, brush As Brush,
                   Opacity As Double, dx As Double, dy As Double, dz As Double, da As Double, db As Double, dc As Double) 'xyz原點位置 .  z軸原點位置

        MyBase.New()
        Me.LoadModel(model3DPath, Freeze, brush, Opacity)

        ' Both rotations pivot on (dx,dy,dz), so the origin still lands there. For example, with
        ' dx=1, dy=2, dz=3, Point returns (1,2,3) whatever db and dc are.
        Dim Move As New MatrixTransform3D(New Matrix3D With {.OffsetX = dx, .OffsetY = dy, .OffsetZ = dz})
        Dim yaw As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), -db), New Point3D(dx, dy, dz)) 'x軸 pitch
        Dim roll As New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), dc), New Point3D(dx, dy, dz))  'z軸 roll 
        Dim myTransform3DGroup As New Transform3DGroup()
        myTransform3DGroup.Children.Add(Move)
        myTransform3DGroup.Children.Add(yaw)
        myTransform3DGroup.Children.Add(roll)
        ' The group's combined matrix is baked into the single MatrixTransform3D, so Transform
        ' holds one matrix rather than a group.
        Move.Matrix = myTransform3DGroup.Value
        Me.Transform = Move
    End Sub

    Public ReadOnly Property Point As Point3D
        Get
            ' Maps the model origin through Transform, which gives the translation part of the
            ' placement.
            Return Me.Transform.Transform(New Point3D)
        End Get
    End Property

    Public Sub Move(dx As Double, dy As Double, dz As Double)
        ' The new transform is a pure translation, so any rotation set by the six-value
        ' constructor is replaced. For example, Point (1,2,3) with Move(1,0,0) gives (2,2,3).
        Me.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = Point.X + dx, .OffsetY = Point.Y + dy, .OffsetZ = Point.Z + dz})
    End Sub

    Public Sub MoveTo(dx As Double, dy As Double, dz As Double)
        Me.Transform = New MatrixTransform3D(New Matrix3D With {.OffsetX = dx, .OffsetY = dy, .OffsetZ = dz})
    End Sub

    Private Function Clone() As Visual3D
        Return New ModelContour3D(Me)
    End Function


    Public Overrides Function ToString() As String
        Return $"Contour3D"
    End Function
    Friend Sub Remove(Viewport As View3D)
        If Viewport.Viewport3D.Children.Contains(Me) Then
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub
    Public Sub LoadModel(ByVal model3DPath As String, freeze As Boolean, brush As Brush, Opacity As Double)
        ' The brush and opacity become the material for parts that the file does not give a
        ' material.
        Dim mymaterial = MaterialHelper.CreateMaterial(brush, Nothing, Nothing, Opacity, 70, True)
        Dim MI As New ModelImporter With {
            .DefaultMaterial = mymaterial
        }
        Dim uiDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Try
            ' The freeze path loads with no dispatcher. The other path passes the calling thread's
            ' dispatcher.
            If freeze Then
                Me.Content = MI.Load(model3DPath, Nothing, True)
            Else
                Me.Content = MI.Load(model3DPath, uiDispatcher, False)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
End Namespace
