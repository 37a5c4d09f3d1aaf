' Builds a rounded corner between two line segments as a list of points with angles, and turns one
' such point into a WPF 3D transform. GetRAngle fits an arc of the given radius tangent to both
' segments meeting at the middle point and samples it evenly. It then fills in angles by slerping
' between the start and end orientations, converting Euler angles to quaternions and back.
' TransformFunc turns a point's Euler angles into an axis and angle through a product of
' homogeneous rotation matrices, then rotates, places and offsets the model along a direction
' derived from A and C. A small index-based enumerator over a List closes the file.
Imports MathNet.Numerics.LinearAlgebra
Imports System.Math
Imports System.Windows.Media.Media3D
Imports Vision.EnumProject.ProjectClass
Imports MathNet.Numerics

Namespace Vision
Public Class RAngle
    ''' <summary>
    ''' Create an arc within 2 segment from base
    ''' </summary>
    ''' <param name="start"></param>
    ''' <param name="middle"></param>
    ''' <param name="end"></param>
    ''' <param name="numDivision"></param>
    ''' <param name="Radius"></param>
    ''' <returns></returns>
    Public Shared Function GetRAngle(start As XYZABC, middle As XYZABC, [end] As XYZABC, numDivision As Integer, Radius As Double) As List(Of XYZABC)
        ' A radius or division count of zero or less yields Nothing rather than an empty list, so
        ' callers must check for it.
        If numDivision <= 0 OrElse Radius <= 0 Then Return Nothing
        Dim v1 = Vector(Of Double).Build.DenseOfArray({(middle - start).X, (middle - start).Y, (middle - start).Z})
        Dim v2 = Vector(Of Double).Build.DenseOfArray({(middle - [end]).X, (middle - [end]).Y, (middle - [end]).Z})
        ' ang is the angle between the two segments at middle, taken as atan2 of the cross-product
        ' length and the dot product.
        Dim ang = Atan2(Cross(v1, v2, 3).Norm(2), v1 * v2)
        Dim alpha = PI - ang
        ' Worked example: middle (0,0,0), start (-2,0,0), end (0,-2,0) and Radius 1 give ang =
        ' PI/2, rLen = 1/sin 45° ≈ 1.414 from middle to the center, distance = 1 from middle to
        ' each tangent point, and alpha = PI/2 of arc.
        Dim rLen = Radius / Sin(ang / 2)
        Dim distance = rLen * Cos(ang / 2)
        ' Pmove1 and Pmove2 are the tangent points, each lying distance short of middle along its
        ' segment; in the example they are (-1,0,0) and (0,-1,0).
        Dim Pmove1 = (v1.Norm(2) - distance) * v1.Normalize(2) + Vector(Of Double).Build.DenseOfArray({start.X, start.Y, start.Z})
        Dim Pmove2 = (v2.Norm(2) - distance) * v2.Normalize(2) + Vector(Of Double).Build.DenseOfArray({[end].X, [end].Y, [end].Z})
        Dim centerdir = (Pmove1 + Pmove2) / 2 - Vector(Of Double).Build.DenseOfArray({middle.X, middle.Y, middle.Z})
        ' The center lies on the line from middle through the midpoint of the tangent points, rLen
        ' away from middle: (-1,-1,0) in the example.
        Dim center = centerdir / centerdir.Norm(2) * rLen + Vector(Of Double).Build.DenseOfArray({middle.X, middle.Y, middle.Z})
        Dim n = Cross(v1, v2, 3).Normalize(2)
        Dim u = (Pmove1 - center).Normalize(2)
        ' u points from the center to the first tangent point and v completes the in-plane basis;
        ' in the example u = (0,1,0) and v = (1,0,0), so sweeping from 0 to alpha ends at
        ' (0,-1,0), the second tangent point.
        Dim v = Cross(u, n, 3).Normalize(2)
        ' numDivision points include both ends, hence numDivision - 1 steps; with numDivision = 1
        ' only the first tangent point is produced.
        Dim ang_step = alpha / (numDivision - 1)
        Dim cur_ang = 0.0
        Dim pointRes As List(Of XYZABC) = New List(Of XYZABC)
        Dim coo() As XYZABC
        ' One slot keeps coo(0) in range when numDivision is 1, because the interpolation then
        ' leaves the array as passed.
        ReDim coo(0)
        ' Asking for numDivision - 1 intervals makes the interpolation return numDivision
        ' orientations, one per arc point.
        InterPolationWithQuaternion(start, [end], coo, numDivision - 1)
        For i = 0 To numDivision - 1
            Dim nP = center + u * Cos(cur_ang) * Radius + v * Sin(cur_ang) * Radius
            ' Only A and C come from the interpolated orientation; the fifth and seventh arguments
            ' are passed as 0.
            pointRes.Add(New XYZABC(nP(0), nP(1), nP(2), coo(i).A, 0, coo(i).C, 0))
            cur_ang += ang_step
        Next
        Return pointRes
    End Function

    ''' <summary>
    ''' Replaces coordinates with numDivision + 1 entries whose angles, in degrees, run from the
    ''' start orientation to the end orientation by spherical interpolation at ratio i /
    ''' numDivision; a count of zero or less leaves the array untouched.
    ''' </summary>
    Private Shared Sub InterPolationWithQuaternion(pointStart As XYZABC, pointEnd As XYZABC, ByRef coordinates As XYZABC(), numDivision As Integer)
        ' C, B and A are passed as the z, y and x angles.
        Dim startQua As Quaternion = EulerToQuaterion(pointStart.C, pointStart.B, pointStart.A)
        Dim endQua As Quaternion = EulerToQuaterion(pointEnd.C, pointEnd.B, pointEnd.A)
        If numDivision > 0 Then
            ReDim coordinates(numDivision)
            For i = 0 To numDivision
                Dim ratio As Double = i * 1.0 / numDivision
                Dim interpolateQua As Quaternion = Quaternion.Slerp(startQua, endQua, ratio)
                Dim euler As Double() = QuaterionToEuler(interpolateQua)
                coordinates(i).C = euler(0) * 180 / Math.PI
                coordinates(i).B = euler(1) * 180 / Math.PI
                coordinates(i).A = euler(2) * 180 / Math.PI
            Next
        End If
    End Sub
    ''' <summary>
    ''' Angles are in degrees, as the WPF Quaternion axis-angle constructor expects; qz * qy * qx
    ''' applies the x rotation first, then y, then z.
    ''' </summary>
    Private Shared Function EulerToQuaterion(alpha As Double, beta As Double, gamma As Double) As Quaternion 'alpha beta gamma = z y x
        Dim qx As New Quaternion(New Vector3D(1, 0, 0), gamma)
        Dim qy As New Quaternion(New Vector3D(0, 1, 0), beta)
        Dim qz As New Quaternion(New Vector3D(0, 0, 1), alpha)
        Dim q As Quaternion = qz * qy * qx
        q.Normalize()
        Return q
    End Function
    ' this is calculated to Euler angle of G code, not Mitsu RE: In Radian
    Private Shared Function QuaterionToEuler(q As Quaternion) As Double() 'alpha beta gamma = z y x
        Dim r = New Double(2) {}

        ' test is half of sin(y angle); beyond ±0.4999999999 the y angle is within a hair of ±90°,
        ' where the z and x rotations share an axis, so x is set to 0 and the whole turn goes into
        ' z.
        Dim test = q.W * q.Y - q.X * q.Z
        If test < -0.4999999999 OrElse test > 0.4999999999 Then
            Dim sign = Math.Sign(test)
            r(0) = -2 * sign * Math.Atan2(q.X, q.W)
            r(1) = sign * Math.PI / 2
            r(2) = 0
        Else
            ' In this branch cos of the y angle is positive, so dividing both atan2 arguments by
            ' it leaves the x angle unchanged; the identity quaternion gives (0, 0, 0).
            r(1) = Math.Asin(2 * q.W * q.Y - 2 * q.X * q.Z)
            r(0) = Math.Atan2(2 * q.W * q.Z + 2 * q.X * q.Y, 1 - 2 * q.Y * q.Y - 2 * q.Z * q.Z)
            r(2) = Math.Atan2((2 * q.W * q.X + 2 * q.Y * q.Z) / Math.Cos(r(1)), (1 - 2 * q.X ^ 2 - 2 * q.Y ^ 2) / Math.Cos(r(1)))
        End If
        ' Only the z angle is wrapped into 0 to 2π; the y and x angles keep their signed ranges.
        If r(0) < 0 Then
            r(0) += 2 * PI
        ElseIf r(0) > 2 * PI Then
            r(0) -= 2 * PI
        End If
        Return r
    End Function
    ''' <summary>
    ''' Returns p1 × p2; n sizes the result, but only the first three entries are written.
    ''' </summary>
    Private Shared Function Cross(p1 As Vector(Of Double), p2 As Vector(Of Double), Optional n As Integer = 3) As Vector(Of Double)
        If p1.Count <> 3 OrElse p2.Count <> 3 Then Throw New Exception("Coordinate dimension is not compatibility")
        Dim result = Vector(Of Double).Build.Dense(n)
        result(0) = p1(1) * p2(2) - p1(2) * p2(1)
        result(1) = p2(0) * p1(2) - p2(2) * p1(0)
        result(2) = p1(0) * p2(1) - p1(1) * p2(0)
        Return result
    End Function
    Private Shared Sub EulerToAxisAndAngle(alpha As Double, beta As Double, gamma As Double, ByRef axis As Vector3D, ByRef angle As Double)
        ' Degrees are converted to radians and composed as Rz·Ry·Rx, in the same order as
        ' EulerToQuaterion.
        Dim q = RotateMatrixByAxis("Z", alpha * PI / 180) * RotateMatrixByAxis("Y", beta * PI / 180) * RotateMatrixByAxis("X", gamma * PI / 180)
        ' R minus its transpose gives the rotation axis scaled by 2 sin(angle); the axis is left
        ' unnormalized.
        Dim x = q(2, 1) - q(1, 2)
        Dim y = q(0, 2) - q(2, 0)
        Dim z = q(1, 0) - q(0, 1)
        axis = New Vector3D(x, y, z)
        ' The 4x4 trace is the 3x3 trace plus the homogeneous 1, so one extra 1 is subtracted
        ' before the usual (trace - 1) / 2.
        angle = Acos((q.Trace() - 1 - 1) / 2)
        ' At 180° the skew part vanishes; the axis is then the column of R + I with the largest diagonal.
        If axis.Length < 0.000001 AndAlso angle > PI / 2 Then
            Dim k = If(q(0, 0) >= q(1, 1) AndAlso q(0, 0) >= q(2, 2), 0, If(q(1, 1) >= q(2, 2), 1, 2))
            axis = New Vector3D(q(0, k) + If(k = 0, 1, 0), q(1, k) + If(k = 1, 1, 0), q(2, k) + If(k = 2, 1, 0))
        End If
    End Sub
    Public Shared Function TransformFunc(point As XYZABC, offsetLen As Double) As Transform3DGroup
        Dim vect3d = New Vector3D()
        Dim angel As Double = 0
        ' A is negated before use, so both the rotation and the offset direction see the flipped
        ' angle.
        point.A *= -1
        EulerToAxisAndAngle(point.C, point.B, point.A, vect3d, angel)
        Dim posDir = PosAng2PosDir(point.A, point.C)
        ' Transform3DGroup applies its children in order: rotate about the origin first, then move
        ' to the point, then shift offsetLen along the direction; translating before rotating
        ' would swing the model around the origin.
        Dim tfGroup As New Transform3DGroup With {
            .Children = New Transform3DCollection From {New RotateTransform3D(New AxisAngleRotation3D(vect3d, angel * 180 / Math.PI)),
                        New TranslateTransform3D(point.X, point.Y, point.Z),
                        New TranslateTransform3D(posDir(0) * offsetLen, posDir(1) * offsetLen, posDir(2) * offsetLen)
                        }
        }
        Return tfGroup
    End Function
    ''' <summary>
    ''' Construct a 4x4 matrix that represent a rotate matrix with a specific axis and angle
    ''' </summary>
    ''' <param name="axis"></param>
    ''' <param name="angle"></param>
    ''' <returns></returns>
    Private Shared Function RotateMatrixByAxis(axis As String, angle As Double) As Matrix(Of Double)
        If angle = Double.NaN OrElse angle = Double.PositiveInfinity OrElse angle = Double.NegativeInfinity Then Return Nothing
        Dim res = Matrix(Of Double).Build.DenseIdentity(4, 4)
        ' Any axis string other than X, Y or Z returns the identity; each case writes a
        ' right-handed rotation into the upper-left 3x3 and leaves the homogeneous row and column
        ' alone.
        Select Case axis
            Case "X"
                res(1, 1) = Cos(angle)
                res(1, 2) = -Sin(angle)
                res(2, 1) = Sin(angle)
                res(2, 2) = Cos(angle)
            Case "Y"
                res(0, 0) = Cos(angle)
                res(0, 2) = Sin(angle)
                res(2, 0) = -Sin(angle)
                res(2, 2) = Cos(angle)
            Case "Z"
                res(0, 0) = Cos(angle)
                res(0, 1) = -Sin(angle)
                res(1, 0) = Sin(angle)
                res(1, 1) = Cos(angle)
        End Select
        Return res
    End Function
    ' not that right
    Private Shared Function PosAng2PosDir(B As Double, C As Double) As Double()
        ' Unit vector tilted B degrees from +Z and turned by C about Z: B = 0 gives (0,0,1), while
        ' B = 90 and C = 0 give (0,-1,0).
        Return {Math.Sin(B * Math.PI / 180) * Math.Sin(C * Math.PI / 180),
                -Math.Sin(B * Math.PI / 180) * Math.Cos(C * Math.PI / 180),
                Math.Cos(B * Math.PI / 180)
               }
    End Function
End Class

''' <summary>
''' This class presents an custom iterator of a list.
''' Much simpler than foreach, which reduce allocation
''' </summary>
''' <typeparam name="T"></typeparam>
Public NotInheritable Class RunnelTEnum(Of T)
    Implements IEnumerator
    ''' <summary>
    ''' This is the caller's list itself, read by index on every call, so changes made while
    ''' iterating show up in later results.
    ''' </summary>
    Private alist As List(Of T)
    ''' <summary>
    ''' -1 sits before the first element; Current is valid only after MoveNext has returned True,
    ''' otherwise the list index is out of range.
    ''' </summary>
    Private position As Integer = -1
    Public Sub New(ByVal thelist As List(Of T))
        alist = thelist
    End Sub
    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            Return alist(position)
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        position += 1
        ' Returns False once position passes the last element, and on the first call for an empty
        ' list.
        Return (position < alist.Count)
    End Function
    Public Sub Reset() Implements IEnumerator.Reset
        position = -1
    End Sub
End Class
End Namespace
