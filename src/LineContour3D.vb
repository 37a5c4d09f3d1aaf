' Draws a 3D line segment through HelixToolkit's LinesVisual3D, with two PointContour3D children,
' Start and End, serving as its end handles. Points(0) and Points(1) mirror the positions of Start
' and End. When either end raises PointChangedEvent, the handler copies its new position into the
' matching slot and raises the line's own event. Each constructor follows the same steps: set
' thickness and color, load both slots, mark the ends as ROI, hide them, parent and add them as
' children, then subscribe to their events. IsMove shows the handles and hides the direction arrow
' while moving, then restores the arrow afterward.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf
Imports Vision
Imports Point3D = System.Windows.Media.Media3D.Point3D

Namespace Vision
<Serializable>
Public NotInheritable Class LineContour3D
    Inherits LinesVisual3D
    Implements Shape3D

    Public Event PointChangedEvent(sender As LineContour3D)

    ''' <summary>
    ''' Only the sender's identity is checked, so a point that is neither Start nor End changes
    ''' nothing. Slot 0 always belongs to Start and slot 1 to End.
    ''' </summary>
    Private Sub PointChangedEventHandler(sender As PointContour3D)
        Select Case sender Is Start
            Case True
                Points(0) = Start.Point.Position
                RaiseEvent PointChangedEvent(Me)
            Case False
                If sender Is [End] Then
                    Points(1) = [End].Point.Position
                    RaiseEvent PointChangedEvent(Me)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Uses the two ends already created by the property initializers, which run before this body.
    ''' </summary>
    Sub New()
        Thickness = Overlay3D.LineSize
        Color = BaseColor.Color

        Start.Fill = BaseColor
        [End].Fill = BaseColor

        ' Clearing first leaves exactly two entries, Start then End, which is the index order the
        ' change handler writes to.
        Points.Clear()
        Points.Add(Start.Point.Position)
        Points.Add([End].Point.Position)

        Start.IsRoi = True
        [End].IsRoi = True

        Start.Visible = False
        [End].Visible = False

        Start.Parent = Me
        [End].Parent = Me

        Children.Add(Start)
        Children.Add([End])

        AddHandler Start.PointChangedEvent, AddressOf PointChangedEventHandler
        AddHandler [End].PointChangedEvent, AddressOf PointChangedEventHandler
    End Sub

    ''' <summary>
    ''' The supplied points replace the ends made by the initializers. Those replaced ends were
    ''' never added as children or subscribed.
    ''' </summary>
    Sub New(start As PointContour3D, [End] As PointContour3D)
        Thickness = Overlay3D.LineSize
        Color = BaseColor.Color

        start.Fill = BaseColor
        [End].Fill = BaseColor

        Me.Start = start
        Me.End = [End]

        Points.Clear()
        Points.Add(Me.Start.Point.Position)
        Points.Add(Me.End.Point.Position)

        Me.Start.IsRoi = True
        Me.End.IsRoi = True

        Me.Start.Visible = False
        Me.End.Visible = False

        Me.Start.Parent = Me
        Me.End.Parent = Me

        Children.Add(start)
        Children.Add([End])

        AddHandler Me.Start.PointChangedEvent, AddressOf PointChangedEventHandler
        AddHandler Me.End.PointChangedEvent, AddressOf PointChangedEventHandler
    End Sub

    ''' <summary>
    ''' Copies thickness and color from the source line rather than taking the overlay defaults.
    ''' </summary>
    Sub New(Line As LineContour3D)
        Thickness = Line.Thickness
        Color = Line.Color

        ' The copy gets its own end points at the source's positions, since a point can be the
        ' child of one line only.
        Start = New PointContour3D(Line.Start.Point.Position)
        [End] = New PointContour3D(Line.End.Point.Position)

        ' The ends take the source's base color, while this copy's own BaseColor field keeps its
        ' green default.
        Start.Fill = Line.BaseColor
        [End].Fill = Line.BaseColor

        Points.Clear()
        Points.Add(Start.Point.Position)
        Points.Add([End].Point.Position)

        Start.IsRoi = True
        [End].IsRoi = True

        Start.Visible = False
        [End].Visible = False

        Start.Parent = Me
        [End].Parent = Me

        Children.Add(Start)
        Children.Add([End])

        AddHandler Start.PointChangedEvent, AddressOf PointChangedEventHandler
        AddHandler [End].PointChangedEvent, AddressOf PointChangedEventHandler
    End Sub

    Public Property IsRoi As Boolean Implements Shape3D.IsRoi
    ''' <summary>
    ''' Works in radians from atan2, in the range -π to π, and ignores Z. The Y difference is taken
    ''' as start minus end. For example, start (0,0) and end (1,-1) give atan2(1,1) ≈ 0.785, which
    ''' is 45 degrees in Angle_A.
    ''' </summary>
    Public ReadOnly Property Angle() As Single
        Get
            Return Math.Atan2(Start.Point.Position.Y - [End].Point.Position.Y, [End].Point.Position.X - Start.Point.Position.X)
        End Get
    End Property
    ''' <summary>
    ''' Full 3D Euclidean distance, narrowed to Single. For example, (0,0,0) to (3,4,0) gives 5.
    ''' </summary>
    Public ReadOnly Property Length() As Single
        Get
            Return GetDistance(Start.Point.Position, [End].Point.Position)
        End Get
    End Property

    Public ReadOnly Property Angle_A As Double
        Get
            Return Angle * (180.0 / Math.PI)
        End Get
    End Property

    Public Property ShowPoint As Boolean
        Get
            ' Reports Start only. The setter below keeps both ends equal by writing both whenever
            ' either one differs.
            Return Start.Visible
        End Get
        Set(value As Boolean)
            If Start.Visible <> value OrElse [End].Visible <> value Then
                Start.Visible = value
                [End].Visible = value
            End If
        End Set
    End Property

    Public Property ShowDirArrow As Boolean
        Get
            ' The direction arrow is read from and written to Start only; End's arrow is left
            ' untouched.
            Return Start.ShowDirArrow
        End Get
        Set(value As Boolean)
            If Start.ShowDirArrow <> value Then Start.ShowDirArrow = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the arrow state saved when moving begins, so that it can be put back when moving ends.
    ''' </summary>
    Dim OldShowDirArrow As Boolean
    Dim MyIsMove As Boolean

    Public Property IsMove As Boolean
        Get
            Return MyIsMove
        End Get
        Friend Set(value As Boolean)
            If MyIsMove <> value Then
                MyIsMove = value
                ' Reads the value just stored. Ending a move restores the arrow and hides the
                ' handles; starting one saves the arrow, hides it, and shows both handles.
                If Not IsMove Then
                    If OldShowDirArrow <> ShowDirArrow Then ShowDirArrow = OldShowDirArrow
                    Start.Visible = False
                    [End].Visible = False
                Else
                    OldShowDirArrow = ShowDirArrow
                    ShowDirArrow = False
                    Start.Visible = True
                    [End].Visible = True
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Point As Point3D
        Get
            ' Maps Start's Center through this line's own Transform, so the result includes any
            ' transform applied to the line.
            Return Me.Transform.Transform(Start.Center)
        End Get
    End Property

    Dim MyBaseColor As SolidColorBrush = Brushes.Green
    Public Property BaseColor As SolidColorBrush Implements Shape3D.BaseColor
        Get
            Return MyBaseColor
        End Get
        Set(value As SolidColorBrush)
            If MyBaseColor IsNot value Then
                MyBaseColor = value
                ' Pushes the new brush into the line color and both end fills through the
                ' FillColor setter.
                FillColor = BaseColor
                Start.BaseColor = value
                [End].BaseColor = value
            End If
        End Set
    End Property

    Public Property FillColor As SolidColorBrush
        Get
            ' Builds a new brush on every read. This means the reference test in the setter is
            ' true for any value passed in, so the setter's assignments always run.
            Return New SolidColorBrush(Color)
        End Get
        Set(value As SolidColorBrush)
            If New SolidColorBrush(Color) IsNot value Then
                Color = value.Color
                Start.FillColor = value
                [End].FillColor = value
            End If
        End Set
    End Property

    Public Property Start As New PointContour3D
    Public Property [End] As New PointContour3D

    Public Function IsInViewport(Viewport As View3D) As Boolean Implements Shape3D.IsInViewport
        ' Tests only whether the line itself is a direct child of the viewport; its ends are not
        ' checked.
        Return Viewport.Viewport3D.Children.Contains(Me)
    End Function

    Public Sub Move(dx As Double, dy As Double, dz As Double) Implements Shape3D.Move
        Start.Move(dx, dy, dz)
        [End].Move(dx, dy, dz)
    End Sub

    Public Sub MoveTo(dx As Double, dy As Double, dz As Double) Implements Shape3D.MoveTo
        Start.MoveTo(dx, dy, dz)
        [End].MoveTo(dx, dy, dz)
    End Sub

    ''' <summary>
    ''' Reachable only through the Shape3D interface. The copy gets new end points, so moving it
    ''' leaves this line unchanged.
    ''' </summary>
    Private Function Clone() As Visual3D Implements Shape3D.Clone
        Return New LineContour3D(Me)
    End Function

    Public Function ConvertToRoi() As Roi3D Implements Shape3D.ConvertToRoi
        Return New Roi3D(Me)
    End Function

    Public Overrides Function ToString() As String
        Return "line"
    End Function

    Private Function GetDistance(p1 As Point3D, p2 As Point3D) As Double
        Return Math.Sqrt((p1.X - p2.X) * (p1.X - p2.X) + (p1.Y - p2.Y) * (p1.Y - p2.Y) + (p1.Z - p2.Z) * (p1.Z - p2.Z))
    End Function

    Friend Sub Remove(Viewport As View3D)
        ' Each end is removed only if it sits directly in the viewport.
        If Viewport.Viewport3D.Children.Contains(Start) Then Start.Remove(Viewport)
        If Viewport.Viewport3D.Children.Contains([End]) Then [End].Remove(Viewport)

        If Viewport.Viewport3D.Children.Contains(Me) Then
            ' Rendering is switched off before the line is detached. A line that is not in the
            ' viewport is left as it is.
            IsRendering = False
            Viewport.Viewport3D.Children.Remove(Me)
        End If
    End Sub

    ''' <summary>
    ''' The interface member forwards to the Friend Remove above.
    ''' </summary>
    Private Sub Shape3D_Remove(Viewport As View3D) Implements Shape3D.Remove
        Me.Remove(Viewport)
    End Sub
End Class
End Namespace
