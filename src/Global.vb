' Declares shared Vision types: numeric result and status codes, and the Shape3D contract for 3D
' shapes that can be moved, cloned, removed from a View3D or turned into an Roi3D.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf
Imports Vision

Namespace Vision
''' <summary>
''' Members start at 1, so a Result left at its default value 0 matches no named member.
''' </summary>
Public Enum Result
    Success = 1
    FileErr = 2
    FileRWErr = 3
    [Error] = 4
End Enum

''' <summary>
''' Values run from 2 to 5, so the default 0 matches no named member.
''' </summary>
Public Enum StatusType
    Start = 2
    [End] = 3
    Mid = 4
    Pass = 5
End Enum

End Namespace

Namespace Vision
Public Interface Shape3D
    Property BaseColor As SolidColorBrush

    Function IsInViewport(Viewport As View3D) As Boolean

    Property IsRoi As Boolean

    Sub Move(dx As Double, dy As Double, dz As Double)

    Sub MoveTo(dx As Double, dy As Double, dz As Double)


    Function Clone() As Visual3D
    Function ConvertToRoi() As Roi3D

    Sub Remove(Viewport As View3D)
End Interface

End Namespace
