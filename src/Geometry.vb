Namespace Vision
''' <summary>
''' Plane geometry on image coordinates (y grows downward).
''' </summary>
Friend Module Geometry
    Friend Function GetDistance(a As PointContour, b As PointContour) As Double
        Return Math.Sqrt(CDbl(a.X - b.X) ^ 2 + CDbl(a.Y - b.Y) ^ 2)
    End Function

    ''' <summary>
    ''' The perpendicular distance from p to the infinite line through line.Start and line.End.
    ''' </summary>
    Friend Function GetVerticalDistance(p As PointContour, line As LineContour) As Double
        Dim length = GetDistance(line.Start, line.End)
        If length = 0 Then Return GetDistance(p, line.Start)
        Return Math.Abs(Cross(p, line)) / length
    End Function

    ''' <summary>
    ''' 1, -1 or 0: the sign of the cross product of (End - Start) and (p - Start), turned so that it
    ''' is positive on the left-hand side of Start to End as seen on screen.
    ''' </summary>
    Friend Function SideForPointToLine(p As PointContour, line As LineContour) As Integer
        Return Math.Sign(Cross(p, line))
    End Function

    Private Function Cross(p As PointContour, line As LineContour) As Double
        Return CDbl(p.X - line.Start.X) * (line.End.Y - line.Start.Y) - CDbl(p.Y - line.Start.Y) * (line.End.X - line.Start.X)
    End Function
End Module
End Namespace
