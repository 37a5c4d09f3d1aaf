' Keeps an ordered list of Roi3D entries and mirrors their shapes into the Viewport3D children of
' the owning View3D. Each scene change is reported through OnRoiChanged as Add, Remove, Clear or
' Change. The Add overloads mark a contour and its points as ROI, apply DefaultColor, put the
' shape at the front of the children, and subscribe to point events so that later edits raise
' Change. SetIsMove and UnIsMove attach and detach manipulators so that at most one point contour
' is movable at a time. All methods work through the view reference given to the Friend
' constructor.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace Vision
Public NotInheritable Class ViewerRoi3D
    ''' <summary>
    ''' Set only by the constructor; every scene update and change notification in this class goes
    ''' through it.
    ''' </summary>
    Friend Viewport As View3D
    ''' <summary>
    ''' Each Add overload copies this into the contour's BaseColor, so changing it affects only
    ''' contours added afterwards.
    ''' </summary>
    Public DefaultColor As SolidColorBrush = Brushes.LimeGreen
    Friend Sub New(ByRef Viewport As View3D)
        Me.Viewport = Viewport
    End Sub
    ''' <summary>
    ''' List order is what RemoveAt and InsertAt index by; it does not match the order of
    ''' Viewport3D.Children, where Add puts new shapes at position 0.
    ''' </summary>
    Public Property Item As New List(Of Roi3D)
    Public ReadOnly Property Count As Integer
        Get
            Return Item.Count
        End Get
    End Property
    Public Sub Clear()
        If Item.Count > 0 Then
            Dim IsClearRoi As Boolean
            For index As Integer = 0 To Item.Count - 1
                ' When Viewport is Nothing the condition evaluates to Nothing, which If treats as
                ' False, so the list is still emptied but no notification is raised.
                If Viewport?.Viewport3D.Children.Contains(Item(index).Shape) Then
                    Item(index).Shape.Remove(Viewport)
                    IsClearRoi = True
                End If
            Next
            Item.Clear()

            ' A single Clear notification is raised, and only if at least one shape was actually
            ' taken out of the scene.
            If IsClearRoi Then
                Viewport?.OnRoiChanged(Roi3D.ContoursChangedAction.Clear)
            End If


        End If
    End Sub
    ''' <summary>
    ''' Only an index below Count passes this check; a negative index reaches the list and throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub RemoveAt(index As Integer)
        If Item.Count > index Then
            If Viewport?.Viewport3D.Children.Contains(Item(index).Shape) Then
                Item(index).Shape.Remove(Viewport)
                Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Remove)
            End If
            Item.RemoveAt(index)
        End If
    End Sub
    Public Sub InsertAt(index As Integer, obj As Roi3D)
        obj.Shape.IsRoi = True
        Item.Insert(index, obj)
        ' Nothing = False is Nothing, so with no view the shape is listed but not shown. Unlike
        ' Add, the shape is appended at the end of the children, and neither DefaultColor nor a
        ' point subscription is applied.
        If Viewport?.Viewport3D.Children.Contains(obj.Shape) = False Then
            Viewport.Viewport3D.Children.Add(obj.Shape)
            Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Add)
        End If
    End Sub
    ''' <summary>
    ''' Acts only when obj is a PointContour3D that is not already movable and is the same instance
    ''' as FindObj.
    ''' </summary>
    Public Sub SetIsMove(obj As Visual3D, FindObj As Visual3D)
        If TypeOf obj Is PointContour3D Then
            Dim Shape As PointContour3D = obj
            If Shape.IsMove = False AndAlso obj Is FindObj Then
                'FindObj 是当前选择的 要设置为isMove为True   
                For Each child In Viewport.Viewport3D.Children.ToArray
                    UnIsMove(child, FindObj)
                Next
                Shape.IsMove = True
                ' The manipulators are created once per shape and reused; UnIsMove only takes them
                ' out of the scene.
                If Shape.Translate Is Nothing Then
                    Shape.Translate = New HelixToolkit.Wpf.CombinedManipulator With {.Diameter = 1, .CanTranslateZ = False}
                    Shape.Translate.Bind(Shape)
                End If
                If Viewport?.Viewport3D.Children.Contains(Shape.Translate) = False Then
                    ' Rotation is allowed only when both the view and the shape permit it, and
                    ' this is re-read each time the manipulator is shown again.
                    Shape.Translate.CanRotateX = Viewport.CanRotate AndAlso Shape.CanRotate
                    Shape.Translate.CanRotateY = Viewport.CanRotate AndAlso Shape.CanRotate
                    Shape.Translate.CanRotateZ = Viewport.CanRotate AndAlso Shape.CanRotate
                    If Viewport.Viewport3D.Children.Count > 0 Then
                        Viewport.Viewport3D.Children.Insert(0, Shape.Translate)
                    Else
                        Viewport.Viewport3D.Children.Add(Shape.Translate)
                    End If
                End If
                If Viewport?.Viewport3D.Children.Contains(Shape.TranslateZ) = False Then
                    If Shape.TranslateZ Is Nothing Then
                        ' The Z handle points along (0,0,-1), with its size and length taken from
                        ' the Overlay3D settings.
                        Shape.TranslateZ = New HelixToolkit.Wpf.TranslateManipulator With {.Diameter = Overlay3D.PointSize / 4, .Direction = New System.Windows.Media.Media3D.Vector3D(0, 0, -1), .Length = Overlay3D.DirLineLength, .Color = Colors.Blue}
                        Shape.TranslateZ.Bind(Shape)
                    End If
                    If Viewport.Viewport3D.Children.Count > 0 Then
                        Viewport.Viewport3D.Children.Insert(0, Shape.TranslateZ)
                    Else
                        Viewport.Viewport3D.Children.Add(Shape.TranslateZ)
                    End If

                End If
            End If
        End If
    End Sub
    Public Sub UnIsMove(obj As Visual3D, FindObj As Visual3D)
        If TypeOf obj Is PointContour3D Then
            Dim Shape As PointContour3D = obj
            ' The manipulators stay attached to the shape, so the next SetIsMove can show them
            ' again without rebinding.
            If Shape.IsMove Then
                Shape.IsMove = False
                If Viewport?.Viewport3D.Children.Contains(Shape.Translate) Then
                    Viewport.Viewport3D.Children.Remove(Shape.Translate)
                End If
                If Viewport?.Viewport3D.Children.Contains(Shape.TranslateZ) Then
                    Viewport.Viewport3D.Children.Remove(Shape.TranslateZ)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared handler for every subscribed point, so any point edit raises a Change notification.
    ''' </summary>
    Private Sub PointChanged(sender As PointContour3D)
        Viewport?.OnRoiChanged(Roi3D.ContoursChangedAction.Change)
    End Sub
    Public Sub Add(Point As PointContour3D)
        Point.IsRoi = True
        Point.BaseColor = DefaultColor
        ' For example, a PointSize of 6 gives a radius of 4.
        Point.Radius = Overlay3D.PointSize / 1.5

        Dim Roi = New Roi3D(Point)
        Item.Add(Roi)

        ' The notification and the handler subscription happen only when the shape is newly placed
        ' in the scene. With no view, the entry is listed but gets neither.
        If Viewport?.Viewport3D.Children.Contains(Roi.Shape) = False Then
            If Viewport.Viewport3D.Children.Count = 0 Then
                Viewport.Viewport3D.Children.Add(Roi.Shape)
            Else
                Viewport.Viewport3D.Children.Insert(0, Roi.Shape)
            End If

            Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Add)
            AddHandler Point.PointChangedEvent, AddressOf PointChanged
        End If
    End Sub
    Public Sub Add(Line As LineContour3D)
        Line.IsRoi = True
        Line.Start.IsRoi = True
        Line.End.IsRoi = True
        Line.BaseColor = DefaultColor
        Dim Roi = New Roi3D(Line)
        Item.Add(Roi)
        If Viewport?.Viewport3D.Children.Contains(Roi.Shape) = False Then
            If Viewport.Viewport3D.Children.Count = 0 Then
                Viewport.Viewport3D.Children.Add(Roi.Shape)
            Else
                Viewport.Viewport3D.Children.Insert(0, Roi.Shape)
            End If

            Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Add)

            ' Both end points are subscribed, so moving either one raises Change.
            AddHandler Line.Start.PointChangedEvent, AddressOf PointChanged
            AddHandler Line.End.PointChangedEvent, AddressOf PointChanged
        End If
    End Sub

    Public Sub Add(Polyline As PolylineContour3D)
        Polyline.IsRoi = True
        For i As Integer = 0 To Polyline.Children.Count - 1
            ' Every child is cast to PointContour3D, so a child of any other type throws
            ' InvalidCastException.
            CType(Polyline.Children(i), PointContour3D).IsRoi = True
        Next
        Polyline.BaseColor = DefaultColor
        Dim Roi = New Roi3D(Polyline)
        Item.Add(Roi)
        If Viewport?.Viewport3D.Children.Contains(Roi.Shape) = False Then
            If Viewport.Viewport3D.Children.Count = 0 Then
                Viewport.Viewport3D.Children.Add(Roi.Shape)
            Else
                Viewport.Viewport3D.Children.Insert(0, Roi.Shape)
            End If
            Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Add)
            ' Only KeyPoints are subscribed, while IsRoi above was set on all Children.
            For i As Integer = 0 To Polyline.KeyPoints.Count - 1
                AddHandler Polyline.KeyPoints(i).PointChangedEvent, AddressOf PointChanged
            Next
        End If
    End Sub
    Public Sub Add(Curve As CurveContour3D)
        Curve.IsRoi = True
        For i As Integer = 0 To Curve.Children.Count - 1
            CType(Curve.Children(i), PointContour3D).IsRoi = True
        Next
        Curve.BaseColor = DefaultColor

        Dim Roi = New Roi3D(Curve)
        Item.Add(Roi)

        If Viewport?.Viewport3D.Children.Contains(Roi.Shape) = False Then
            If Viewport.Viewport3D.Children.Count = 0 Then
                Viewport.Viewport3D.Children.Add(Roi.Shape)
            Else
                Viewport.Viewport3D.Children.Insert(0, Roi.Shape)
            End If
            Viewport.OnRoiChanged(Roi3D.ContoursChangedAction.Add)
            ' Same pattern as the polyline overload: all children are flagged, and only key points
            ' raise Change.
            For i As Integer = 0 To Curve.KeyPoints.Count - 1
                AddHandler Curve.KeyPoints(i).PointChangedEvent, AddressOf PointChanged
            Next
        End If
    End Sub
End Class
End Namespace
