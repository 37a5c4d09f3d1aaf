' Base types for point-list shapes: OpenClosedContour owns the Points list and its constructors,
' and OpenContour adds only a protected constructor.
Imports System.ComponentModel

Namespace Vision
#Region "Open Contours Base"
    Public MustInherit Class OpenClosedContour : Inherits Shape
        ''' <summary>
        ''' Points of the contour
        ''' </summary>
        Public ReadOnly Property Points As New List(Of PointContour)
        Public Sub New()
            MyBase.New()
            Points.Clear()
        End Sub
        Public Sub New(ByVal Points As PointContour())
            MyBase.New()
            If Points.Length > 0 Then
                Me.Points.Clear()
                Me.Points.AddRange(Points)
            End If
        End Sub

        ''' <summary>
        ''' The new list holds the source's own PointContour objects, unlike the freehand copy
        ''' constructors, which build a new point for each; an empty source adds nothing.
        ''' </summary>
        Public Sub New(ByVal OpenClosedContour As OpenClosedContour)
            MyBase.New()
            If OpenClosedContour.Points.Count > 0 Then
                Points.Clear()
                Points.AddRange(OpenClosedContour.Points.ToArray)
            End If
        End Sub
    End Class
#End Region

#Region "Open Contours"
    Public MustInherit Class OpenContour : Inherits OpenClosedContour
        ''' <summary>
        ''' Protected, so only derived classes can create one.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

    End Class

#End Region
End Namespace
